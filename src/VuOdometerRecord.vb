''' <summary>
''' Wraps one 8-byte record: bytes 0 to 3 become a TimeReal and bytes 4 to 7 an OdometerLong.
''' Reading either property builds both objects together and keeps them until a new buffer is set.
''' </summary>
Public Class VuOdometerRecord
    Private myBuffer As Byte() = Nothing
    Private meStatus As Enumerations.Status = 0
    Private moOdometerTime As TimeReal
    Private moOdometerValue As OdometerLong

    Public Sub New()

    End Sub

    Public Sub New(ByVal Buffer As Byte())
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    ' status of structure
    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property

    ' set buffer
    Private Sub SetBuffer(ByVal Buffer As Byte())
        ' Any length other than exactly 8 gives NotValid, and both properties then return Nothing.
        If Buffer.Length = 8 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Valid
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.NotValid
        End If
        moOdometerTime = Nothing
        moOdometerValue = Nothing
    End Sub

    Private Sub Expand()
        ' Moving to DataAvailable means the time and odometer objects are built only once per
        ' buffer.
        If meStatus = Enumerations.Status.Valid Then
            moOdometerTime = New TimeReal(ByteConverter.SubArray(myBuffer, 0, 4))
            moOdometerValue = New OdometerLong(ByteConverter.SubArray(myBuffer, 4, 4))
            meStatus = Enumerations.Status.DataAvailable
        End If
    End Sub

    Public ReadOnly Property OdometerTime() As TimeReal
        Get
            Expand()
            Return moOdometerTime
        End Get
    End Property

    Public ReadOnly Property OdometerValue() As OdometerLong
        Get
            Expand()
            Return moOdometerValue
        End Get
    End Property
End Class
