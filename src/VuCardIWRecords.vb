''' <summary>
''' Represents VuCardIWRecords.
''' Length: (129 * records) + 2 bytes (max 280 * 129 + 2 bytes = 36122 bytes). 
''' </summary>
''' <remarks></remarks>
Public Class VuCardIWRecords
    ''' <summary>
    ''' Records stay in the order they were added, which is the order of their offsets in the parent
    ''' buffer.
    ''' </summary>
    Private moVuCardIWRecords As Collection

    Public Sub New()
        moVuCardIWRecords = New Collection()
    End Sub

    Public Sub Add(ByVal VuCardIWRecord As VuCardIWRecord)
        moVuCardIWRecords.Add(VuCardIWRecord)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Count = moVuCardIWRecords.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As VuCardIWRecord
        Get
            ' Valid indexes run from 1 to Count, as in a Visual Basic Collection.
            Item = moVuCardIWRecords.Item(Index)
        End Get
    End Property
End Class
