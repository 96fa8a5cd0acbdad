''' <summary>
''' Turns a vehicle-speed histogram data area into a VuVehicleSpeedHistogramRecords collection on
''' first access. The area is a 2-byte count followed by 58-byte entries. The count bytes are
''' skipped, not read, and the number of entries follows from the buffer length.
''' </summary>
Public Class VuVehicleSpeedHistogramData
    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status

    Private moVuVehicleSpeedHistogramRecords As VuVehicleSpeedHistogramRecords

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
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Raw
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Bad
        End If
        moVuVehicleSpeedHistogramRecords = Nothing
    End Sub

    Private Sub Expand()
        If meStatus = Enumerations.Status.Raw Then
            Dim Pos As Integer
            moVuVehicleSpeedHistogramRecords = New VuVehicleSpeedHistogramRecords
            ' Entries start at offset 2, each 58 bytes after the previous one. Example: 118 bytes
            ' gives starts at 2 and 60, and the next start, 118, is past the limit of 116, so
            ' there are two records. A 2-byte buffer (count zero) yields an empty collection.
            For Pos = 2 To myBuffer.Length - 2 Step 58
                Dim Record As New VuVehicleSpeedHistogramRecord(ByteConverter.SubArray(myBuffer, Pos, 58))
                moVuVehicleSpeedHistogramRecords.Add(Record)
            Next
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Public ReadOnly Property VuVehicleSpeedHistogramRecords() As VuVehicleSpeedHistogramRecords
        Get
            Expand()
            VuVehicleSpeedHistogramRecords = moVuVehicleSpeedHistogramRecords
        End Get
    End Property

End Class
