''' <summary>
''' Collects vehicle unit records in insertion order, which is the storage order the units-used
''' parser reads them in. Count and 1-based indexed access are backed by a VB Collection.
''' </summary>
Public Class CardVehicleUnitRecords

    Private moCardVehicleUnitRecords As Collection

    Public Sub New()
        moCardVehicleUnitRecords = New Collection
    End Sub

    Public Sub Add(ByVal CardVehicleRecord As CardVehicleUnitRecord)
        moCardVehicleUnitRecords.Add(CardVehicleRecord)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return moCardVehicleUnitRecords.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As CardVehicleUnitRecord
        Get
            Return moCardVehicleUnitRecords.Item(Index)
        End Get
    End Property

End Class
