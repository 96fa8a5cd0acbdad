''' <summary>
''' Wraps a 2-byte card structure version, stores it after a length check and renders it as
''' hexadecimal text.
''' </summary>
Public Class CardStructureVersion
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status

    Public Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Empty
    End Sub

    Public Sub New(Buffer As Byte())
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer As Byte()
        Get
            Return myBuffer
        End Get
        Set(value As Byte())
            SetBuffer(value)
        End Set
    End Property


    Public ReadOnly Property Status As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property

    Private Sub SetBuffer(Buffer As Byte())
        ' Exactly 2 bytes are stored with status Parsed; any other length stores nothing and gives
        ' ParseError. Buffer must not be Nothing.
        If Buffer.Length = 2 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Parsed
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.ParseError
        End If
    End Sub

    Public Overrides Function ToString() As String
        ' Hex text is returned for every status ordered after Empty in Enumerations.Status; an
        ' object made with the parameterless constructor returns Nothing.
        If meStatus > Enumerations.Status.Empty Then
            Return ByteConverter.ToHex(myBuffer)
        Else
            Return Nothing
        End If
    End Function
End Class
