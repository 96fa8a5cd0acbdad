' - B2 (11 bytes)
'   - type        (1 byte)
'   - B2 (10 bytes)
'     - B2 (2 bytes)
'       - manufacturer code (1 byte)
'       - device code     (1 byte)
'     - serial number     (4 bytes)
'     - B2 (4 bytes)
'       - month and year  (2 bytes)
'       - equipment type  (1 byte)
'       - manufacturer    (1 byte)
Public Class SealRecord

    Private myBuffer As Byte() = Nothing
    Private meStatus As Status = Status.Unset

    Private moType As EquipmentType = Nothing
    Private moExtendedSerialIdentifier As ExtendedSerialIdentifier = Nothing

    Sub New()
    End Sub

    Sub New(Buffer As Byte())
        SetBuffer(Buffer)
    End Sub

    ''' <summary>Raw data.</summary>
    Public Property Buffer As Byte()
        Get
            Return myBuffer
        End Get
        Set(value As Byte())
            SetBuffer(value)
        End Set
    End Property

    ''' <summary>Data status.</summary>
    Public ReadOnly Property Status As Status
        Get
            Return meStatus
        End Get
    End Property

    Private Sub SetBuffer(Buffer As Byte())
        ' Requires exactly 11 bytes: one type byte followed by the 10-byte extended serial
        ' identifier.
        If Buffer.Length = 11 Then
            Me.myBuffer = Buffer
            meStatus = Status.Parital
        Else
            Me.myBuffer = Nothing
            meStatus = Tacho.Status.InvalidLength
        End If
        Me.moType = Nothing
        Me.moExtendedSerialIdentifier = Nothing
    End Sub

    Private Sub Expand()
        ' Builds both parts on first access. Setting a new valid buffer returns the status to
        ' Parital, so the next access rebuilds both parts from it.
        If meStatus = Status.Parital Then
            Me.moType = New EquipmentType(ByteConverter.SubArray(myBuffer, 0, 1))
            ' Bytes 1 to 10 supply exactly the 10 bytes that ExtendedSerialIdentifier
            ' requires. A slice of any other size would leave it InvalidLength.
            Me.moExtendedSerialIdentifier = New ExtendedSerialIdentifier(ByteConverter.SubArray(myBuffer, 1, 10))
            meStatus = Status.Expanded
        End If
    End Sub

    ''' <summary>Type of seal record.</summary>
    ''' <returns>Type.</returns>
    Public ReadOnly Property Type As EquipmentType
        Get
            Expand()
            Return moType
        End Get
    End Property

    ''' <summary>Extended serial identifier.</summary>
    ''' <returns>Extended serial identifier.</returns>
    Public ReadOnly Property ExtendedSerialIdentifier As ExtendedSerialIdentifier
        Get
            Expand()
            Return moExtendedSerialIdentifier
        End Get
    End Property

End Class
