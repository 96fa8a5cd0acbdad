''' <summary>
''' Represents the VuControlActivities with all activity records.
''' Length: 31 or 32 ("...-Generation") * 1 + 1 byte (max 50 *(31 or 32)+1 bytes = 1551 or 1601 bytes) / 0x001E - 0x060C
''' </summary>
''' <remarks></remarks>
Public Class VuControlActivityRecords
    ''' <summary>
    ''' VB Collection: indices are 1-based, and records stay in the order they were added.
    ''' </summary>
    Private moVuControlActivityRecords As Collection

    Public Sub New()
        moVuControlActivityRecords = New Collection()
    End Sub

    Public Sub Add(ByVal VuControlActivityRecord As VuControlActivityRecord)
        'Das Datensatzobjekt wird mit der Methode Add() dem Objekt 'Collection VuControlActivityRecords' hinzugefügt.
        moVuControlActivityRecords.Add(VuControlActivityRecord)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Count = moVuControlActivityRecords.Count
        End Get
    End Property

    ''' <summary>
    ''' Valid indices run from 1 to Count; an index outside that range makes the Collection
    ''' throw.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As VuControlActivityRecord
        Get
            Item = moVuControlActivityRecords.Item(Index)
        End Get
    End Property

End Class
