''' <summary>
''' Ordered wrapper over a Visual Basic Collection of engine-speed histogram records, filled by Add
''' in buffer order. The Collection indexes from 1, so Item accepts 1 through Count.
''' </summary>
Public Class VuEngineSpeedHistogramRecords
    Private moVuEngineSpeedHistogramRecords As New Collection

    Public Sub Add(ByVal VuEngineSpeedHistogramRecord As VuEngineSpeedHistogramRecord)
        moVuEngineSpeedHistogramRecords.Add(VuEngineSpeedHistogramRecord)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Count = moVuEngineSpeedHistogramRecords.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As VuEngineSpeedHistogramRecord
        Get
            Item = moVuEngineSpeedHistogramRecords.Item(Index)
        End Get
    End Property

End Class
