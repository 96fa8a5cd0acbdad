''' <summary>
''' Keeps VuUnknownTrep objects in the order added. Each VuUnknownTrep only stores its bytes and a
''' status and does no parsing.
''' </summary>
Public Class VuUnknownTreps
    Private moVuUnknownTreps As Collection

    Public Sub New()
        moVuUnknownTreps = New Collection
    End Sub

    Public Sub Add(ByVal VuUnknownTrep As VuUnknownTrep)
        moVuUnknownTreps.Add(VuUnknownTrep)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return moVuUnknownTreps.Count
        End Get
    End Property

    ''' <summary>
    ''' Collection indexing is 1-based, so index 1 returns the first item added.
    ''' </summary>
    Public Default ReadOnly Property VuUnknownTrep(ByVal Index As Integer) As VuUnknownTrep
        Get
            Return moVuUnknownTreps(Index)
        End Get
    End Property
End Class

''' <summary>
''' Stores a byte array as it is, with no fields read out of it.
''' </summary>
Public Class VuUnknownTrep
    Private myBuffer As Byte() = Nothing
    Private meStatus As Enumerations.Status = 0

    Public Sub New()

    End Sub

    Public Sub New(ByVal Buffer As Byte())
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    ' status of structure
    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property

    ' set buffer
    Private Sub SetBuffer(ByVal Buffer As Byte())
        ' Any non-empty array is accepted whatever its length; an empty one clears the buffer.
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Valid
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.NotValid
        End If
    End Sub

End Class
