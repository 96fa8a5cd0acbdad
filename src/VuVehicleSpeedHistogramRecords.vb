''' <summary>
''' Ordered wrapper over a Visual Basic Collection of vehicle-speed histogram records, filled by Add
''' in buffer order. The Collection indexes from 1, so Item accepts 1 through Count.
''' </summary>
Public Class VuVehicleSpeedHistogramRecords
    Private moVuVehicleSpeedHistogramRecords As New Collection

    Public Sub Add(ByVal VuVehicleSpeedHistogramRecord As VuVehicleSpeedHistogramRecord)
        moVuVehicleSpeedHistogramRecords.Add(VuVehicleSpeedHistogramRecord)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Count = moVuVehicleSpeedHistogramRecords.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As VuVehicleSpeedHistogramRecord
        Get
            Item = moVuVehicleSpeedHistogramRecords.Item(Index)
        End Get
    End Property

End Class
