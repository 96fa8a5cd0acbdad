''' <summary>
''' Parses a card's vehicle-units-used area into a CardVehicleUnitRecords list; the area is a 2-byte
''' index followed by 10-byte records from offset 2. Unlike the other ring sections, Expand reads
''' only from the start up to the indexed record and does not wrap round to later slots. Expand runs
''' once, on the first read of CardVehicleUnitRecords or on Check. Check always uses the
''' second-generation signature check and then replaces the parse status with its result.
''' </summary>
Public Class CardVehicleUnitsUsed
    Inherits GARTENIA.Tacho.TachoSignature

    Private moCardVehicleUnitRecords As CardVehicleUnitRecords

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

    Private Overloads Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.StatusOK
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.StatusMissing
        End If
        moCardVehicleUnitRecords = Nothing
        moSignature = Nothing
    End Sub

    Private Overloads Sub Expand()
        If meStatus = Enumerations.Status.StatusOK Then
            moCardVehicleUnitRecords = New CardVehicleUnitRecords
            Dim iPointer As Integer = 0
            Dim iStep As Integer = 0

            Dim iIndexMax As Integer = GARTENIA.Tacho.ByteConverter.ToInt32(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 0, 2))
            iStep = 10
            ' The bound is the last byte of the indexed record, capped so that a whole record
            ' still fits. With index 3 the bound is 4*10+2-1 = 41, so the records at 2, 12, 22 and
            ' 32 are read.
            iPointer = Math.Min((iIndexMax + 1) * iStep + 2 - 1, myBuffer.Length - iStep)

            ' The end value is evaluated once before iPointer is reset to 2, so reusing the
            ' variable as the loop counter keeps the computed bound.
            For iPointer = 2 To iPointer Step iStep
                Dim oCardVehicleUnitRecord As New GARTENIA.Tacho.CardVehicleUnitRecord(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, iPointer, iStep))
                moCardVehicleUnitRecords.Add(oCardVehicleUnitRecord)
            Next


            meStatus = Enumerations.Status.StatusExpanded
        End If
    End Sub

    Public ReadOnly Property CardVehicleUnitRecords() As CardVehicleUnitRecords
        Get
            Call Expand()
            Return moCardVehicleUnitRecords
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
            If moSignature.Check2Gen(myBuffer, MemberStateCertificate, EquipmentCertificate) Then
                meStatus = Enumerations.Status.SignatureOK
            Else
                meStatus = Enumerations.Status.SignatureFault
            End If
        End If
    End Sub

End Class
