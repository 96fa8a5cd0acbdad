' Cuts a detailed-speed data area into consecutive 485-byte VuQuarterSpeedBlock entries on first
' access. The caller-set TrepID chooses the layout. For DetailedSpeedGen2, blocks start at offset
' 0. Otherwise a leading count byte is skipped and blocks start at 1. The count byte is never
' read, and the number of blocks follows from the buffer length.
Option Strict Off
Option Explicit On

Public Class VuQuarterSpeedData
    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status

    ''' <summary>
    ''' Read only inside Expand, so it must be set before the first read of VuQuarterSpeedBlocks.
    ''' SetBuffer does not reset it, and changing it after expansion has no effect until a buffer is
    ''' set again.
    ''' </summary>
    Private miTrepID As Enumerations.DigitalTREP
    Private moVuQuarterSpeedBlocks As VuQuarterSpeedBlocks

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

    Public Property TrepID() As Enumerations.DigitalTREP
        Get
            TrepID = miTrepID
        End Get
        Set(ByVal Value As Enumerations.DigitalTREP)
            miTrepID = Value
        End Set
    End Property

    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Status = meStatus
        End Get
    End Property

    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Raw
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Bad
        End If
        moVuQuarterSpeedBlocks = Nothing
    End Sub

    Private Sub Expand()
        If meStatus = Enumerations.Status.Raw Then
            Dim Pos As Integer
            moVuQuarterSpeedBlocks = New VuQuarterSpeedBlocks
            If miTrepID = Enumerations.DigitalTREP.DetailedSpeedGen2 Then
                ' A Gen2 buffer of a single byte yields no blocks, leaving an empty collection.
                If myBuffer.Length > 1 Then
                    For Pos = 0 To myBuffer.Length - 1 Step 485
                        Dim QuarterSpeedBlock As New VuQuarterSpeedBlock(ByteConverter.SubArray(myBuffer, Pos, 485))
                        moVuQuarterSpeedBlocks.Add(QuarterSpeedBlock)
                    Next
                End If
            Else
                ' Example: a 971-byte buffer gives starts at 1 and 486. The next start, 971, is
                ' past the limit of 970, so there are two blocks.
                For Pos = 1 To myBuffer.Length - 1 Step 485
                    Dim QuarterSpeedBlock As New VuQuarterSpeedBlock(ByteConverter.SubArray(myBuffer, Pos, 485))
                    moVuQuarterSpeedBlocks.Add(QuarterSpeedBlock)
                Next
            End If
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Public ReadOnly Property VuQuarterSpeedBlocks() As VuQuarterSpeedBlocks
        Get
            Expand()
            VuQuarterSpeedBlocks = moVuQuarterSpeedBlocks
        End Get
    End Property

End Class
