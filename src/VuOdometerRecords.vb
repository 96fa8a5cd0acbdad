''' <summary>
''' Keeps odometer records in the order added; VuOdometerData.Expand fills it in buffer order.
''' </summary>
Public Class VuOdometerRecords
    Private moVuOdometerRecords As Collection

    Public Sub New()
        moVuOdometerRecords = New Collection
    End Sub

    Public Sub Add(ByVal VuOdometerRecord As VuOdometerRecord)
        moVuOdometerRecords.Add(VuOdometerRecord)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return moVuOdometerRecords.Count
        End Get
    End Property

    ''' <summary>
    ''' Collection indexing is 1-based, so index 1 returns the first record added.
    ''' </summary>
    Public Default ReadOnly Property VuOdometerRecord(ByVal Index As Integer) As VuOdometerRecord
        Get
            Return moVuOdometerRecords(Index)
        End Get
    End Property
End Class
