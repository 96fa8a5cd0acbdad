''' <summary>
''' Holds place records in the order they were added, which is the ring order the place parser
''' produces. Count and 1-based indexed access are backed by a VB Collection.
''' </summary>
Public Class PlaceRecords

    Private moPlaceRecords As Collection

    Public Sub New()
        moPlaceRecords = New Collection
    End Sub

    Public Sub Add(ByVal PlaceRecord As PlaceRecord)
        moPlaceRecords.Add(PlaceRecord)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return moPlaceRecords.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As PlaceRecord
        Get
            Return moPlaceRecords.Item(Index)
        End Get
    End Property

End Class
