''' <summary>
''' Splits a signed vehicle-speed histogram block into three parts: a 15-byte range table, a counted
''' list of 58-byte records, and an optional trailing signature. It also verifies that signature.
''' The buffer, the status and the signature slot come from TachoSignature. SetBuffer resets the
''' parsed parts. Expand, called by any getter or by Check, cuts them out once while the status is
''' Raw.
''' </summary>
Public Class VuVehicleSpeedHistogram
    Inherits TachoSignature

    Private moVuRangeVehicleSpeedData As VuRangeVehicleSpeedData
    Private moVuVehicleSpeedHistogramData As VuVehicleSpeedHistogramData

    Public Sub New()
        MyBase.New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Unknown
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        MyBase.New()
        SetBuffer(Buffer)
    End Sub

    ''' <summary>
    ''' The "real" data of this attribute
    ''' </summary>
    Public Property Buffer() As Byte()
        Get
            Buffer = myBuffer
        End Get
        Set(ByVal Buffer() As Byte)
            SetBuffer(Buffer)
        End Set
    End Property

    Private Overloads Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Raw
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Bad
        End If
        moVuRangeVehicleSpeedData = Nothing
        moVuVehicleSpeedHistogramData = Nothing
        moSignature = Nothing
    End Sub

    Private Overloads Sub Expand()
        If meStatus = Enumerations.Status.Raw Then
            Dim Position As New Integer
            Dim RecordNumber As Integer
            Dim RecordSize As Integer
            ' Parsing starts at offset 2. The first two bytes are left out here and from the
            ' signed range in Check.
            Position = 2
            RecordSize = 15
            moVuRangeVehicleSpeedData = _
                New VuRangeVehicleSpeedData(ByteConverter.SubArray(myBuffer, Position, RecordSize))
            Position = Position + RecordSize
            ' The 2-byte count follows the range table at offset 17. Example: a count of 2 gives 2
            ' + 2 × 58 = 118 bytes, spanning 17 to 134, so the signature is looked for at 135.
            RecordNumber = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, Position, 2))
            RecordSize = 2 + (RecordNumber * 58)
            ' A negative count, or a block that would run past the buffer end, marks the whole
            ' object Bad. The histogram data and the signature are then left unset.
            If RecordNumber < 0 OrElse RecordSize > myBuffer.Length - Position Then
                meStatus = Enumerations.Status.Bad
                Exit Sub
            End If
            moVuVehicleSpeedHistogramData = _
                New VuVehicleSpeedHistogramData(ByteConverter.SubArray(myBuffer, Position, RecordSize))
            Position = Position + RecordSize
            ' The signature is optional. If fewer bytes than its length remain, it stays Nothing
            ' and Check reports Unsigned.
            If Position + cn_Signature_Length <= myBuffer.Length Then
                moSignature = New Signature(ByteConverter.SubArray(myBuffer, Position, cn_Signature_Length))
            End If
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Public ReadOnly Property VuRangeVehicleSpeedData() As VuRangeVehicleSpeedData
        Get
            Expand()
            VuRangeVehicleSpeedData = moVuRangeVehicleSpeedData
        End Get
    End Property

    Public ReadOnly Property VuVehicleSpeedHistogramData() As VuVehicleSpeedHistogramData
        Get
            Expand()
            VuVehicleSpeedHistogramData = moVuVehicleSpeedHistogramData
        End Get
    End Property

    Public Overrides Property Signature() As Signature
        Get
            Expand()
            Signature = MyBase.Signature
        End Get
        Set(ByVal Value As Signature)
            ' Setting the signature bypasses parsing. If Expand has not yet run, it later
            ' overwrites this value whenever the buffer has room for a signature.
            moSignature = Value
        End Set
    End Property

    Public Overrides Sub Check(ByVal MemberStateCertificate As Certificate, ByVal EquipmentCertificate As Certificate)
        Expand()
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.Unsigned
        Else
            ' The signed range runs from offset 2 up to the last cn_Signature_Length bytes. That
            ' end is measured from the buffer end, not from where Expand found the signature.
            If moSignature.Check(ByteConverter.SubArray(myBuffer, 2, myBuffer.Length - cn_Signature_Length - 2), _
                MemberStateCertificate, EquipmentCertificate) Then
                meStatus = Enumerations.Status.Verified
            Else
                meStatus = Enumerations.Status.Tampered
            End If
        End If
    End Sub

End Class
