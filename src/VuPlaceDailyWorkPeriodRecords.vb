' Typed wrapper around a Microsoft.VisualBasic.Collection of VuPlaceDailyWorkPeriodRecord items,
' which are added in order and read back through the default Item property.
Option Strict On

Public Class VuPlaceDailyWorkPeriodRecords

    Private moVuPlaceDailyWorkPeriodRecords As Microsoft.VisualBasic.Collection

    Public Sub New()
        moVuPlaceDailyWorkPeriodRecords = New Collection
    End Sub

    Public Sub Add(ByVal VuPlaceDailyWorkPeriodRecord As VuPlaceDailyWorkPeriodRecord)
        moVuPlaceDailyWorkPeriodRecords.Add(VuPlaceDailyWorkPeriodRecord)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return moVuPlaceDailyWorkPeriodRecords.Count
        End Get
    End Property

    ''' <summary>
    ''' Index is 1-based, following the underlying Collection.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As VuPlaceDailyWorkPeriodRecord
        Get
            Return CType(moVuPlaceDailyWorkPeriodRecords.Item(Index), VuPlaceDailyWorkPeriodRecord)
        End Get
    End Property

End Class
