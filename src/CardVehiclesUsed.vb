''' <summary>
''' Parses a card's vehicles-used area into a CardVehicleRecords list in ring order. The area is a
''' 2-byte slot index followed by fixed-size records from offset 2. Generation2 selects 48-byte
''' records and the second-generation signature check; otherwise records are 31 bytes and the
''' first-generation check is used. The flag must be set before the first read of CardVehicleRecords
''' or Check, because Expand runs only once and does not reparse when the flag changes.
''' </summary>
Public Class CardVehiclesUsed
    Inherits GARTENIA.Tacho.TachoSignature

    Private moCardVehicleRecords As CardVehicleRecords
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

    Private Overloads Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.StatusOK
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.StatusMissing
        End If

        moCardVehicleRecords = Nothing
        moSignature = Nothing
    End Sub

    Private Overloads Sub Expand()
        If meStatus = Enumerations.Status.StatusOK Then

            moCardVehicleRecords = New CardVehicleRecords
            Dim iStep As Integer = 31
            If (mbGeneration2) Then
                iStep = 48
            End If
            ' i is the last byte of the indexed record, so iStart is the start of the slot after
            ' it.
            Dim i As Integer = (GARTENIA.Tacho.ByteConverter.ToInt32(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 0, 2))) * iStep + 2 + iStep - 1
            Dim iStart As Integer = i + 1
            ' The slots after the indexed one are read first, then the second loop wraps to offset
            ' 2 and reads up to and including the indexed slot. With 31-byte records and index 2,
            ' iStart is 3*31+2 = 95, and the second loop reads 2, 33 and 64.
            For iPointer As Integer = iStart To Me.myBuffer.Length - iStep Step iStep
                Dim oCardVehicleRecord As New GARTENIA.Tacho.CardVehicleRecord(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, iPointer, iStep))
                moCardVehicleRecords.Add(oCardVehicleRecord)
            Next
            ' Math.Min keeps the last slice inside the buffer when the index points beyond the
            ' stored records.
            For iPointer As Integer = 2 To Math.Min(iStart - 1, Me.myBuffer.Length - iStep) Step iStep
                Dim oCardVehicleRecord As New GARTENIA.Tacho.CardVehicleRecord(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, iPointer, iStep))
                moCardVehicleRecords.Add(oCardVehicleRecord)
            Next

            meStatus = Enumerations.Status.StatusExpanded

        End If
    End Sub

    Public ReadOnly Property CardVehicleRecords() As CardVehicleRecords
        Get
            Call Expand()
            Return moCardVehicleRecords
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
            If Me.mbGeneration2 Then
                bCheck = moSignature.Check2Gen(myBuffer, MemberStateCertificate, EquipmentCertificate)
            Else
                bCheck = moSignature.Check(myBuffer, MemberStateCertificate, EquipmentCertificate)
            End If
            If bCheck Then meStatus = Enumerations.Status.SignatureOK Else meStatus = Enumerations.Status.SignatureFault
        End If
    End Sub

End Class
