' Holds a 15-byte table of vehicle-speed range bounds, one byte each, and returns them through the
' default indexer. The length is the only check, and values are read from the buffer on every
' access.
Option Strict Off
Option Explicit On

Public Class VuRangeVehicleSpeedData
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
        If Buffer.Length = 15 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Raw
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Bad
        End If
    End Sub

    ''' <summary>
    ''' Index 0 to 14 returns the byte at that offset. Index 15 lies past the buffer and returns the
    ''' fixed 221 instead, so indexes 0 to 15 give sixteen bounds. Before any buffer is set, every
    ''' index returns 0.
    ''' </summary>
    Default Public ReadOnly Property RangeSpeedValue(ByVal Index As Integer) As Integer
        Get
            If meStatus > Enumerations.Status.Unknown Then
                If Index = 15 Then
                    RangeSpeedValue = 221
                Else
                    RangeSpeedValue = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, Index, 1))
                End If
            Else
                RangeSpeedValue = 0
            End If
        End Get
    End Property

End Class
