''' <summary>
''' Splits a signed detailed-speed block into its speed data and an optional trailing signature, and
''' verifies the signature in Check. Buffer, status and signature storage come from TachoSignature.
''' SetBuffer clears the parsed parts. Expand, called by any getter or by Check, parses them once
''' while the status is Raw.
''' </summary>
Public Class VuQuarterSpeed
    Inherits TachoSignature

    Private moVuQuarterSpeedData As VuQuarterSpeedData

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
        moVuQuarterSpeedData = Nothing
        moSignature = Nothing
    End Sub

    Private Overloads Sub Expand()
        If meStatus = Enumerations.Status.Raw Then
            Dim Position As New Integer
            Dim RecordNumber As Integer
            Dim RecordSize As Integer
            Position = 2
            ' The block count is one byte at offset 2. A buffer of 2 bytes or fewer gets -1
            ' instead, which the check below turns into Bad.
            RecordNumber = If(myBuffer.Length > Position, ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, Position, 1)), -1)
            ' Each block is 485 bytes, plus the single count byte. Example: a count of 2 gives 1 +
            ' 2 × 485 = 971 bytes, spanning 2 to 972, so the signature is looked for at 973.
            RecordSize = 1 + (RecordNumber * 485)
            ' A count larger than the remaining bytes, or a buffer too short to hold the count,
            ' marks the block Bad, with no data and no signature.
            If RecordNumber < 0 OrElse RecordSize > myBuffer.Length - Position Then
                meStatus = Enumerations.Status.Bad
                Exit Sub
            End If
            ' The slice starts at the count byte. This matches the layout VuQuarterSpeedData walks
            ' when its TrepID is not DetailedSpeedGen2. TrepID is not set here.
            moVuQuarterSpeedData = _
                New VuQuarterSpeedData(ByteConverter.SubArray(myBuffer, Position, RecordSize))
            Position = Position + RecordSize
            ' The signature is optional. If there is no room for it, it stays Nothing and Check
            ' reports Unsigned.
            If Position + cn_Signature_Length <= myBuffer.Length Then
                moSignature = New Signature(ByteConverter.SubArray(myBuffer, Position, cn_Signature_Length))
            End If
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Public ReadOnly Property VuQuarterSpeedData() As VuQuarterSpeedData
        Get
            Expand()
            VuQuarterSpeedData = moVuQuarterSpeedData
        End Get
    End Property

    Public Overrides Property Signature() As Signature
        Get
            Expand()
            Signature = MyBase.Signature
        End Get
        Set(ByVal Value As Signature)
            ' A value set here survives only if Expand has already run, or if Expand finds no room
            ' for a signature in the buffer.
            moSignature = Value
        End Set
    End Property

    Public Overrides Sub Check(ByVal MemberStateCertificate As Certificate, ByVal EquipmentCertificate As Certificate)
        Expand()
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.Unsigned
        Else
            If moSignature.Check(ByteConverter.SubArray(myBuffer, 2, myBuffer.Length - cn_Signature_Length - 2), _
                MemberStateCertificate, EquipmentCertificate) Then
                meStatus = Enumerations.Status.Verified
            Else
                meStatus = Enumerations.Status.Tampered
            End If
        End If
    End Sub

End Class
