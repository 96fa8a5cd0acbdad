''' <summary>
''' Ordered wrapper over a Visual Basic Collection of detailed-speed blocks, added in buffer order.
''' Indexing is 1-based, from 1 to Count.
''' </summary>
Public Class VuQuarterSpeedBlocks
    Private moVuQuarterSpeedBlocks As New Collection

    Public Sub Add(ByVal VuQuarterSpeedBlock As VuQuarterSpeedBlock)
        moVuQuarterSpeedBlocks.Add(VuQuarterSpeedBlock)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Count = moVuQuarterSpeedBlocks.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As VuQuarterSpeedBlock
        Get
            Item = moVuQuarterSpeedBlocks.Item(Index)
        End Get
    End Property

End Class
