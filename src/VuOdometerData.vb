''' <summary>
''' Splits a run of bytes into 8-byte VuOdometerRecord objects on the first read of
''' VuOdometerRecords. It caches the list until a new buffer is set.
''' </summary>
Public Class VuOdometerData
    Private myBuffer As Byte() = Nothing
    Private meStatus As Enumerations.Status = 0
    Private moVuOdometerRecords As VuOdometerRecords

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
        ' An empty buffer gives NotValid. VuOdometerRecords then returns Nothing, not an empty
        ' list.
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Valid
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.NotValid
        End If
        moVuOdometerRecords = Nothing
    End Sub

    Private Sub Expand()
        If meStatus = Enumerations.Status.Valid Then
            moVuOdometerRecords = New VuOdometerRecords
            Dim oVuOdometerRecord As VuOdometerRecord
            ' VuExtraOdometer passes a whole number of 8-byte records. For example, 40 bytes give
            ' starts at 0, 8, 16, 24 and 32, which is five records.
            For i As Integer = 0 To myBuffer.Length - 1 Step 8
                oVuOdometerRecord = New VuOdometerRecord(ByteConverter.SubArray(myBuffer, i, 8))
                moVuOdometerRecords.Add(oVuOdometerRecord)
            Next
            ' Moving to DataAvailable means the list is built only once per buffer.
            meStatus = Enumerations.Status.DataAvailable
        End If
    End Sub

    Public ReadOnly Property VuOdometerRecords() As VuOdometerRecords
        Get
            Expand()
            Return moVuOdometerRecords
        End Get
    End Property
End Class
