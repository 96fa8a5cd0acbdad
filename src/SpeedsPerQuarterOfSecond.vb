''' <summary>
''' Holds one 480-byte block of per-quarter-second speed values and returns each byte as a Speed
''' through the default indexer. The only check is the buffer length, and there is no expansion
''' step, so the status never moves past Raw.
''' </summary>
Public Class SpeedsPerQuarterOfSecond
    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status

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

    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Status = meStatus
        End Get
    End Property

    Private Sub SetBuffer(ByVal Buffer() As Byte)
        ' Only an array of exactly 480 bytes is kept. Any other length drops the data and marks
        ' the object Bad.
        If Buffer.Length = 480 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Raw
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Bad
        End If
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Integer) As Speed
        Get
            If meStatus > Enumerations.Status.Unknown Then
                ' Each index maps to the single byte at that offset, so valid indexes run from 0
                ' to 479.
                Item = New Speed(ByteConverter.SubArray(myBuffer, Index, 1))
            Else
                Item = Nothing
            End If
        End Get
    End Property

End Class
