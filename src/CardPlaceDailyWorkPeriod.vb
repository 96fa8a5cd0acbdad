''' <summary>
''' Parses a card's place records into a PlaceRecords list. They are stored as fixed-size slots
''' after a leading slot index, and the list is in ring order: the slots after the indexed one
''' first, ending with the indexed one. The Generation2 flag picks the layout: a 1-byte index and
''' 10-byte records, or a 2-byte index and 21-byte records. Expand runs once, on the first read of
''' PlaceRecords or on Check, so Generation2 must be set before either; changing it later does not
''' reparse.
''' </summary>
Public Class CardPlaceDailyWorkPeriod
    Inherits GARTENIA.Tacho.TachoSignature

    Private moPlaceRecords As PlaceRecords
    Private mbGeneration2 As Boolean

    Public Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.StatusNULL
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Overloads Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    Public Property Generation2() As Boolean
        Get
            Return mbGeneration2
        End Get
        Set(ByVal value As Boolean)
            mbGeneration2 = value
        End Set
    End Property

    ''' <summary>
    ''' Any non-empty buffer is accepted; record bounds are handled by the loop limits in Expand.
    ''' </summary>
    Private Overloads Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.StatusOK
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.StatusMissing
        End If

        moPlaceRecords = Nothing
        moSignature = Nothing
    End Sub

    Private Overloads Sub Expand()
        If meStatus = Enumerations.Status.StatusOK Then

            moPlaceRecords = New PlaceRecords
            Dim iPointer As Integer = 0
            Dim iStep As Integer = 0

            If Me.mbGeneration2 Then
                ' Generation 2 ring, as in generation 1: the records after the newest come first,
                ' then those from offset 2 up to and including the newest. With index 4, iPointer
                ' = 5*21+2 = 107, the limit is 105, and the second loop reads 2, 23, 44, 65 and 86.
                Dim iIndexMax As Integer = GARTENIA.Tacho.ByteConverter.ToInt32(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 0, 2))
                iStep = 21
                ' iPointer is the start of the slot after the indexed record.
                iPointer = (iIndexMax + 1) * iStep + 2

                ' The loop stops at the last offset that still leaves a whole record, so a short
                ' tail is skipped. When the indexed slot is the last one, this loop reads nothing.
                For i As Integer = iPointer To Me.myBuffer.Length - iStep Step iStep
                    Dim oPlaceRecord As New GARTENIA.Tacho.PlaceRecord(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, i, iStep))
                    moPlaceRecords.Add(oPlaceRecord)
                Next
                For i As Integer = 2 To Math.Min(iPointer - 2, Me.myBuffer.Length - iStep) Step iStep
                    Dim oPlaceRecord As New GARTENIA.Tacho.PlaceRecord(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, i, iStep))
                    moPlaceRecords.Add(oPlaceRecord)
                Next
            Else
                ' Generation 1 uses a 1-byte index and 10-byte records from offset 1. With index
                ' 4, iPointer is 5*10+1 = 51. The first loop reads from 51 to the end, and the
                ' second reads 1, 11, 21, 31 and 41.
                Dim iIndexMax As Integer = GARTENIA.Tacho.ByteConverter.ToInt32(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 0, 1))
                iStep = 10
                iPointer = (iIndexMax + 1) * iStep + 1

                For i As Integer = iPointer To Me.myBuffer.Length - iStep Step iStep
                    Dim oPlaceRecord As New GARTENIA.Tacho.PlaceRecord(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, i, iStep))
                    moPlaceRecords.Add(oPlaceRecord)
                Next
                ' Math.Min keeps the last slice inside the buffer when the index points past the
                ' stored records.
                For i As Integer = 1 To Math.Min(iPointer - 2, Me.myBuffer.Length - iStep) Step iStep
                    Dim oPlaceRecord As New GARTENIA.Tacho.PlaceRecord(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, i, iStep))
                    moPlaceRecords.Add(oPlaceRecord)
                Next
            End If

            meStatus = Enumerations.Status.StatusExpanded


        End If
    End Sub

    Public ReadOnly Property PlaceRecords() As PlaceRecords
        Get
            Call Expand()
            Return moPlaceRecords
        End Get
    End Property

    Public Overrides Property Signature() As GARTENIA.Tacho.Signature
        Get
            Return moSignature
        End Get
        Set(ByVal Value As GARTENIA.Tacho.Signature)
            moSignature = Value
        End Set
    End Property

    Public Overrides Sub Check(ByVal MemberStateCertificate As GARTENIA.Tacho.Certificate, ByVal EquipmentCertificate As GARTENIA.Tacho.Certificate)
        Call Expand()
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            Dim bCheck As Boolean = False
            ' The check generation follows the certificate length, not the Generation2 flag.
            If MemberStateCertificate.Buffer.Length > cn_Certificate_Length Then
                bCheck = moSignature.Check2Gen(myBuffer, MemberStateCertificate, EquipmentCertificate)
            Else
                bCheck = moSignature.Check(myBuffer, MemberStateCertificate, EquipmentCertificate)
            End If
            If bCheck Then meStatus = Enumerations.Status.SignatureOK Else meStatus = Enumerations.Status.SignatureFault
        End If
    End Sub

End Class
