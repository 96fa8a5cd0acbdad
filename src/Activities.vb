''' <summary>
''' Represents the VuActivities with all activity records.
''' Length: 17 up to 35547 bytes / 0x0011 - 0x8AFB
''' </summary>
''' <remarks></remarks>
Public Class Activities
    ''' <summary>
    ''' Copied onto each activity in Add, so TrepID must be set before adding; activities already in
    ''' the collection keep the value they were given.
    ''' </summary>
    Private miTrepID As Enumerations.DigitalTREP
    Private moActivities As Collection

    Public Sub New()
        moActivities = New Collection()
    End Sub

    Public Sub Add(ByVal Activity As Tacho.Activity)
        Activity.TrepID = miTrepID
        moActivities.Add(Activity)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Count = moActivities.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As Tacho.Activity
        Get
            ' Valid indexes run from 1 to Count, as in a Visual Basic Collection. The stored
            ' Object is handed back as a Tacho.Activity.
            Item = moActivities.Item(Index)
        End Get
    End Property

Public Property TrepID() As Enumerations.DigitalTREP
Get
Return miTrepID
End Get

Set(ByVal Value As Enumerations.DigitalTREP)
miTrepID = Value
End Set
End Property
End Class
