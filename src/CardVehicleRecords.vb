''' <summary>
''' Collects vehicle records in the order they are added, in the ring order the vehicles-used parser
''' produces. Count and indexed access are backed by a VB Collection whose indexes start at 1.
''' </summary>
Public Class CardVehicleRecords

    Private moCardVehicleRecords As Collection

    Public Sub New()
        moCardVehicleRecords = New Collection
    End Sub

    Public Sub Add(ByVal CardVehicleRecord As CardVehicleRecord)
        moCardVehicleRecords.Add(CardVehicleRecord)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return moCardVehicleRecords.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As CardVehicleRecord
        Get
            Return moCardVehicleRecords.Item(Index)
        End Get
    End Property
End Class
