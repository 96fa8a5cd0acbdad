'********************************************************************
'*  Fehlerbehandlung                                                *
'********************************************************************
Public Class SpecificConditionRecordException
    Inherits System.Exception

    ''' <summary>
    ''' Every constructor leaves ContainerID at 0, so code that throws this exception has to
    ''' assign it afterwards.
    ''' </summary>
    Public ContainerID As Integer = 0

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    Public Sub New(ByVal Message As String, _
                   ByVal ex As System.Exception)
        MyBase.New(Message, ex)
    End Sub

End Class
