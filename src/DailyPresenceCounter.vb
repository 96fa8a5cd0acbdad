''' <summary>
''' Holds a two-byte counter that is decoded lazily into a BCDString on the first call to ToInt32 or
''' ToString. Expand moves the status from Valid to Parsed, so a buffer is decoded at most once.
''' SetBuffer resets both the status and the cached BCDString, so a new buffer is always decoded
''' again.
''' </summary>
Public Class DailyPresenceCounter

#Region " Constructors "

  Public Sub New()

  End Sub

  Public Sub New(ByVal Buffer As Byte())
    SetBuffer(Buffer)
  End Sub

#End Region

#Region " Public Properties "

  Private myBuffer As Byte() = Nothing
  Public Property Buffer() As Byte()
    Get
      Return myBuffer
    End Get
    Set(ByVal Value As Byte())
      SetBuffer(Value)
    End Set
  End Property

  Private meStatus As Enumerations.Status = Enumerations.Status.Unknown
  Public ReadOnly Property Status() As Enumerations.Status
    Get
      Return meStatus
    End Get
  End Property

#End Region

#Region " Private Procedures "

  Private Sub SetBuffer(ByVal Buffer As Byte())
    ' Exactly two bytes are accepted; the cache is cleared afterwards whether or not the length
    ' matched.
    If Buffer.Length = 2 Then
      myBuffer = Buffer
      meStatus = Enumerations.Status.Valid
    Else
      myBuffer = Nothing
      meStatus = Enumerations.Status.Invalid
    End If
    'Erzwingt Dekodierung beim nächsten ToString()
    moDailyPresenceCounter = Nothing
  End Sub

#End Region

#Region "Public Procedures "

  Private moDailyPresenceCounter As BCDString = Nothing
  Private Sub Expand()
    ' Decoding runs only while the status is Valid; once it is Parsed, later calls reuse the
    ' cached BCDString until SetBuffer sets Valid again.
    If meStatus = Enumerations.Status.Valid Then
      'Dekodierung
      moDailyPresenceCounter = New BCDString(myBuffer)
      'Setzt Status auf Geparst
      meStatus = Enumerations.Status.Parsed
    End If
  End Sub

  Public Function ToInt32() As Integer
    Expand()
    ' Both ToInt32 and ToString delegate to the cached BCDString, so they always report the same
    ' decoded value.
    Return moDailyPresenceCounter.ToInt32
  End Function

  Public Overrides Function ToString() As String
    Expand()
    Return moDailyPresenceCounter.ToString
  End Function

#End Region

End Class
