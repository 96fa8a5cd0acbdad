' - SealRecord x (1 - 10)
Public Class SealRecords

    ''' <summary>
    ''' This is a Visual Basic Collection, so items are numbered from 1, not 0.
    ''' </summary>
    Private moSealRecords As New Collection

    Sub New()
    End Sub

    ''' <summary>Adds a seal record to the collection.</summary>
    ''' <param name="SealRecord">Seal record of type SealRecord.</param>
    Sub Add(SealRecord As SealRecord)
        moSealRecords.Add(SealRecord)
    End Sub

    ''' <summary>Count seal records.</summary>
    ''' <returns>Number of seal records in the collection.</returns>
    Public ReadOnly Property Count As Integer
        Get
            Return moSealRecords.Count
        End Get
    End Property

    ''' <summary>Returns the seal record of type SealRecord specified by the index.</summary>
    ''' <param name="Index">Number of record - whereby the number starts with 1,2..</param>
    ''' <returns>Seal record of type SealRecord.</returns>
    Default Public ReadOnly Property Item(Index As Integer) As SealRecord
        Get
            ' Index runs from 1 to Count, and other values make Collection.Item throw. The
            ' cast holds because Add accepts only SealRecord.
            Return DirectCast(moSealRecords.Item(Index), SealRecord)
        End Get
    End Property

End Class
