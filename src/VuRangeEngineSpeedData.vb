' Holds a 30-byte table of fifteen 2-byte engine-speed range bounds and returns them through the
' default indexer. The length is the only check. Values are decoded on each read, with no
' expansion step.
Option Strict Off
Option Explicit On

Public Class VuRangeEngineSpeedData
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
        If Buffer.Length = 30 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Raw
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Bad
        End If
    End Sub

    ''' <summary>
    ''' Index 0 to 14 reads the 2 bytes at 2 × Index and divides by 8, with CInt rounding halves to
    ''' even. For example, a raw 16000 gives 2000. Index 15 returns the fixed 8191 without touching
    ''' the buffer. Before any buffer is set, every index returns 0.
    ''' </summary>
    Default Public ReadOnly Property RangeRPMValue(ByVal Index As Integer) As Integer
        Get
            If meStatus > Enumerations.Status.Unknown Then
                If Index = 15 Then
                    RangeRPMValue = 8191
                Else
                    RangeRPMValue = CInt(ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, 2 * Index, 2)) / 8)
                End If
            Else
                RangeRPMValue = 0
            End If
        End Get
    End Property

End Class
