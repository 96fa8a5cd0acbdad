' Splits a vehicle unit's daily activity bytes into 2-byte ActivityChangeInfo entries collected in
' an ActivityChangeData. Parsing runs once, on the first read of ActivityChangeData. The
' write-only TrepID selects the layout and has to be set before that read.
Option Strict On

Imports GARTENIA.Tacho.Enumerations

Public Class VuActivityDailyData

    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status
    Private miTrepID As DigitalTREP
    Private moActivityChangeData As ActivityChangeData

    Public Sub New()
        myBuffer = Nothing
        meStatus = Status.None
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Overloads Property Buffer() As Byte()
        Get
            Buffer = myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    Public WriteOnly Property TrepID() As DigitalTREP
        Set(ByVal Value As DigitalTREP)
            miTrepID = Value
        End Set
    End Property

    Public ReadOnly Property Status() As Status
        Get
            Status = meStatus
        End Get
    End Property

    ''' <summary>
    ''' An empty buffer sets Error_BufferLength, and ActivityChangeData then returns Nothing.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Status.SetBuffer
        Else
            myBuffer = Nothing
            meStatus = Status.Error_BufferLength
        End If
        moActivityChangeData = Nothing
    End Sub

    Private Sub Expand()

        If meStatus = Status.SetBuffer Then

            moActivityChangeData = New ActivityChangeData
            Dim liStartOffset As Integer = 2
            ' Second-generation activity data starts its entries at offset 0, and any other TrepID
            ' skips the first two bytes. Example: a 6-byte first-generation buffer yields entries
            ' at offsets 2 and 4.
            If miTrepID = DigitalTREP.VU_2ndGen_Activities Then liStartOffset = 0
            For liOffset As Integer = liStartOffset To myBuffer.Length - 1 Step 2
                Dim loActivityChangeInfo As New ActivityChangeInfo(ByteConverter.SubArray(myBuffer, liOffset, 2))
                moActivityChangeData.Add(loActivityChangeInfo)
            Next

            meStatus = Status.Expand

        End If

    End Sub


    Public ReadOnly Property ActivityChangeData() As ActivityChangeData
        Get
            Call Expand()
            Return moActivityChangeData
        End Get
    End Property

End Class
