' Splits the place records of daily work periods out of a vehicle unit buffer into
' VuPlaceDailyWorkPeriodRecord items, and waits until VuPlaceDailyWorkPeriodRecords is read to do
' so. TrepID chooses between 40-byte second-generation records and 28-byte first-generation ones,
' so it must be set before that read.
Option Strict On

Imports GARTENIA.Tacho.Enumerations

Public Class VuPlaceDailyWorkPeriodData

    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status
    Private miTrepID As DigitalTREP
    Private moVuPlaceDailyWorkPeriodRecords As VuPlaceDailyWorkPeriodRecords

    Public Sub New()
        myBuffer = Nothing
        meStatus = Status.None
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property TrepID() As DigitalTREP
        Get
            Return miTrepID
        End Get
        Set(ByVal Value As DigitalTREP)
            miTrepID = Value
        End Set
    End Property

    Public Overloads Property Buffer() As Byte()
        Get
            Buffer = myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    Public ReadOnly Property Status() As Status
        Get
            Status = meStatus
        End Get
    End Property

    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Status.SetBuffer
        Else
            myBuffer = Nothing
            meStatus = Status.Error_BufferLength
        End If
        moVuPlaceDailyWorkPeriodRecords = Nothing
    End Sub

    Private Sub Expand()

        If meStatus = Status.SetBuffer Then

            moVuPlaceDailyWorkPeriodRecords = New VuPlaceDailyWorkPeriodRecords

            ' Second-generation buffers start at offset 0 with 40-byte records and are parsed only
            ' when longer than one byte; otherwise the collection stays empty.
            If miTrepID = DigitalTREP.VU_2ndGen_Activities Then

                If myBuffer.Length > 1 Then
                    For liOffset As Integer = 0 To myBuffer.Length - 1 Step 40
                        Dim loVuPlaceDailyWorkPeriodRecords As New VuPlaceDailyWorkPeriodRecord(ByteConverter.SubArray(myBuffer, liOffset, 40))
                        moVuPlaceDailyWorkPeriodRecords.Add(loVuPlaceDailyWorkPeriodRecords)
                    Next
                End If

            Else

                ' First-generation data skips byte 0 and takes 28-byte records whose start must
                ' not pass Length - 2. Example: a 57-byte buffer gives records at offsets 1 and
                ' 29.
                For liOffset As Integer = 1 To myBuffer.Length - 2 Step 28
                    Dim loVuPlaceDailyWorkPeriodRecords As New VuPlaceDailyWorkPeriodRecord(ByteConverter.SubArray(myBuffer, liOffset, 28))
                    moVuPlaceDailyWorkPeriodRecords.Add(loVuPlaceDailyWorkPeriodRecords)
                Next

            End If

            meStatus = Status.Expand

        End If

    End Sub


    Public ReadOnly Property VuPlaceDailyWorkPeriodRecords() As VuPlaceDailyWorkPeriodRecords
        Get
            Call Expand()
            Return moVuPlaceDailyWorkPeriodRecords
        End Get
    End Property

End Class
