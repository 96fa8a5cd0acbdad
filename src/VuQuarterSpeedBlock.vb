''' <summary>
''' Parses one fixed 485-byte detailed-speed block into a 4-byte middle time and a 480-byte
''' SpeedsPerQuarterOfSecond table. A wrong length gives Bad, and the getters then return Nothing.
''' Otherwise the first getter call expands both parts once.
''' </summary>
Public Class VuQuarterSpeedBlock
    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status

    Private moSpeedBlockMiddleDate As TimeReal
    Private moSpeedsPerQuarterOfSecond As SpeedsPerQuarterOfSecond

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
        If Buffer.Length = 485 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Raw
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Bad
        End If
        moSpeedBlockMiddleDate = Nothing
        moSpeedsPerQuarterOfSecond = Nothing
    End Sub

    Private Sub Expand()
        If meStatus = Enumerations.Status.Raw Then
            ' Byte 0 is not parsed. The time takes bytes 1 to 4 and the speed table bytes 5 to
            ' 484, so 1 + 4 + 480 = 485 covers the block exactly.
            moSpeedBlockMiddleDate = New TimeReal(ByteConverter.SubArray(myBuffer, 1, 4))
            moSpeedsPerQuarterOfSecond = New SpeedsPerQuarterOfSecond(ByteConverter.SubArray(myBuffer, 5, 480))
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Public ReadOnly Property SpeedBlockMiddleDate() As TimeReal
        Get
            Expand()
            SpeedBlockMiddleDate = moSpeedBlockMiddleDate
        End Get
    End Property

    Public ReadOnly Property SpeedsPerQuarterOfSecond() As SpeedsPerQuarterOfSecond
        Get
            Expand()
            SpeedsPerQuarterOfSecond = moSpeedsPerQuarterOfSecond
        End Get
    End Property

End Class
