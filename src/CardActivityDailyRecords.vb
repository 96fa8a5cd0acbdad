''' <summary>
''' Holds parsed activity daily records in the order they were added. The driver-activity parser
''' adds them from the header's oldest offset to its newest. The class exposes count, enumeration
''' and indexed access over a VB Collection.
''' </summary>
Public Class CardActivityDailyRecords

    Private moCardActivityDailyRecords As Collection

    Public Sub New()
        moCardActivityDailyRecords = New Collection
    End Sub

    Public Sub Add(ByVal CardActivityDailyRecord As CardActivityDailyRecord)
        moCardActivityDailyRecords.Add(CardActivityDailyRecord)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return moCardActivityDailyRecords.Count
        End Get
    End Property

    Public Overloads Function GetEnumerator() As IEnumerator
        Return moCardActivityDailyRecords.GetEnumerator
    End Function

    ''' <summary>
    ''' The index is 1-based, as in the underlying Collection.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As CardActivityDailyRecord
        Get
            Return moCardActivityDailyRecords.Item(Index)
        End Get
    End Property

End Class
