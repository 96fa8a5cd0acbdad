''' <summary>
''' Keeps status records in the order added; VuD1D2Status.Expand fills it in buffer order.
''' </summary>
Public Class VuD1D2StatusRecords
    Private moVuD1D2StatusRecords As Collection

    Public Sub New()
        moVuD1D2StatusRecords = New Collection
    End Sub

    Public Sub Add(ByVal VuD1D2StatusRecord As VuD1D2StatusRecord)
        moVuD1D2StatusRecords.Add(VuD1D2StatusRecord)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return moVuD1D2StatusRecords.Count
        End Get
    End Property

    ''' <summary>
    ''' Collection indexing is 1-based, so index 1 returns the first record added.
    ''' </summary>
    Public Default ReadOnly Property VuD1D2StatusRecord(ByVal Index As Integer) As VuD1D2StatusRecord
        Get
            Return moVuD1D2StatusRecords(Index)
        End Get
    End Property

End Class
