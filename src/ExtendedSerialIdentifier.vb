' - B6 (10 bytes)
'   - B2 (2 bytes)
'     - manufacturer code (1 byte)
'     - device code     (1 byte)
'   - serial number     (4 bytes)
'   - B2 (4 bytes)
'     - month and year  (2 bytes)
'     - equipment type  (1 byte)
'     - manufacturer    (1 byte)
Public Class ExtendedSerialIdentifier

    Private myBuffer As Byte() = Nothing
    Private meStatus As Status = Status.Unset

    Private msSealIdentifier As String = Nothing
    Private msManufacturerCode As String = Nothing
    Private msShortManufacturerCode As String = Nothing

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
        ' Requires exactly 10 bytes; any other length clears the buffer. All three cached
        ' strings are dropped either way, so values from an earlier buffer never come back.
        If Buffer.Length = 10 Then
            Me.myBuffer = Buffer
            meStatus = Status.Parital
        Else
            Me.myBuffer = Nothing
            meStatus = Tacho.Status.InvalidLength
        End If
        msSealIdentifier = Nothing
        msManufacturerCode = Nothing
        msShortManufacturerCode = Nothing
    End Sub

    Private Sub Expand()
        ' Runs once for each valid buffer. After that the status is Expanded, and both
        ' properties read the cached strings.
        If meStatus = Status.Parital Then
            ' Bytes 0 and 1 are read as a two-character text code. ManufacturerCode looks this
            ' code up.
            Me.msShortManufacturerCode = ByteConverter.ToString(ByteConverter.SubArray(myBuffer, 0, 2))
            ' Bytes 2 to 9, eight bytes in all, are read as text for the seal identifier.
            Me.msSealIdentifier = ByteConverter.ToString(ByteConverter.SubArray(myBuffer, 2, 8))
            meStatus = Status.Expanded
        End If
    End Sub

    ''' <summary>Returns the seal identifier.</summary>
    ''' <returns>Seal identifier string.</returns>
    Public ReadOnly Property SealIdentifier As String
        Get
            Expand()
            Return msSealIdentifier
        End Get
    End Property

    ''' <summary>Returns the manufacturer code short.</summary>
    ''' <returns>Manufacturer code short</returns>
    Public ReadOnly Property ManufacturerCodeShort As String
        Get
            Expand()
            Return msShortManufacturerCode
        End Get
    End Property

    ''' <summary>Returns the manufacturer code as string if available, otherwise the short version (ManufacturerCodeShort)</summary>
    ''' <returns>Manufacturer code or short version of manufacturer code.</returns>
    Public ReadOnly Property ManufacturerCode As String
        Get
            Expand()
            ' Recomputed on every read. Known two-letter codes map to a full name, and three
            ' of the codes share one name. Any other code is returned unchanged. Before a
            ' valid buffer is set, the short code is Nothing, matches no case, and Nothing is
            ' returned.
            Select Case msShortManufacturerCode
                Case "RP" : msManufacturerCode = "Royal Pack"
                Case "PR" : msManufacturerCode = "Precintia International"
                Case "UN" : msManufacturerCode = "Unisto AG"
                Case "BP" : msManufacturerCode = "Bednorz GmbH"
                Case "KE" : msManufacturerCode = "KISSLING ELEKTROTECHNIK GMBH"
                Case "DL" : msManufacturerCode = "Dilogics Europa S.L."
                Case "ZZ", "ZX", "TC" : msManufacturerCode = "Semmler GmbH TachoControl"
                Case Else : msManufacturerCode = msShortManufacturerCode
            End Select
            Return msManufacturerCode
        End Get
    End Property

End Class
