' Typed wrapper around a Microsoft.VisualBasic.Collection of VuGNSSCDRecord items, which are
' appended in order and read back by a 1-based index.
Option Strict On

Public Class VuGNSSCDRecords

    Private moVuGNSSCDRecords As Microsoft.VisualBasic.Collection

    Public Sub New()
        moVuGNSSCDRecords = New Microsoft.VisualBasic.Collection
    End Sub

    Public Sub Add(ByVal VuGNSSCDRecord As VuGNSSCDRecord)
        moVuGNSSCDRecords.Add(VuGNSSCDRecord)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return moVuGNSSCDRecords.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As VuGNSSCDRecord
        Get
            Return CType(moVuGNSSCDRecords.Item(Index), VuGNSSCDRecord)
        End Get
    End Property

End Class
