''' <summary>
''' Represents the VuCompanyLocks.
''' Length: records * 99 bytes (max 50*99 bytes = 4950 bytes) / 0x0012 - 0x1343
''' </summary>
''' <remarks></remarks>
Public Class VuCompanyLocksRecords

    ''' <summary>
    ''' This is a VB Collection, so indices are 1-based and Item(1) is the first record.
    ''' </summary>
    Private moVuCompanyLocksRecords As Collection

    Public Sub New()
        moVuCompanyLocksRecords = New Collection()
    End Sub

    ''' <summary>
    ''' Records keep the order they were added in, which is their order in the buffer.
    ''' </summary>
    Public Sub Add(ByVal VuCompanyLocksRecord As VuCompanyLocksRecord)
        'Das Datensatzobjekt wird mit der Methode Add() dem Objekt 'Collection VuCompanyLocksRecord' Hinzugefügt
        moVuCompanyLocksRecords.Add(VuCompanyLocksRecord)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Count = moVuCompanyLocksRecords.Count
        End Get
    End Property

    ''' <summary>
    ''' Valid indices run from 1 to Count.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As VuCompanyLocksRecord
        Get
            Item = moVuCompanyLocksRecords.Item(Index)
        End Get
    End Property
End Class
