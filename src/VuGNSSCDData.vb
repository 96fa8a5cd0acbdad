' Cuts a GNSS data buffer into 56-byte VuGNSSCDRecord items held in a VuGNSSCDRecords collection.
' The work happens once, on the first read of VuGNSSCDRecords.
Option Strict On

Imports GARTENIA.Tacho.Enumerations

Public Class VuGNSSCDData

    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status
    Private moVuGNSSCDRecords As VuGNSSCDRecords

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

    Public ReadOnly Property Status() As Status
        Get
            Status = meStatus
        End Get
    End Property

    Private Sub SetBuffer(ByVal Buffer() As Byte)
        ' Buffers of one byte or fewer are rejected with Error_BufferLength, so VuGNSSCDRecords
        ' then returns Nothing.
        If Buffer.Length > 1 Then
            myBuffer = Buffer
            meStatus = Status.SetBuffer
        Else
            myBuffer = Nothing
            meStatus = Status.Error_BufferLength
        End If
        moVuGNSSCDRecords = Nothing
    End Sub

    Private Sub Expand()

        If meStatus = Status.SetBuffer Then

            moVuGNSSCDRecords = New VuGNSSCDRecords

            ' Records start at offset 0 with no header; a 112-byte buffer gives records at offsets
            ' 0 and 56.
            For liOffset As Integer = 0 To myBuffer.Length - 1 Step 56
                Dim loVuGNSSCDRecords As New VuGNSSCDRecord(ByteConverter.SubArray(myBuffer, liOffset, 56))
                moVuGNSSCDRecords.Add(loVuGNSSCDRecords)
            Next

            meStatus = Status.Expand

        End If

    End Sub

    Public ReadOnly Property VuGNSSCDRecords() As VuGNSSCDRecords
        Get
            Call Expand()
            Return moVuGNSSCDRecords
        End Get
    End Property

End Class
