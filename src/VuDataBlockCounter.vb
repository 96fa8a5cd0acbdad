''' <summary>
''' Holds a two-byte counter that is decoded lazily into a BCDString. Expand performs the decoding
''' only while the status is Valid and then sets it to Parsed, so each assigned buffer is decoded
''' once. SetBuffer clears the cached BCDString and resets the status, so the next call decodes the
''' new bytes. Both accessors check the cache before delegating to it.
''' </summary>
Public Class VuDataBlockCounter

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
    moVuDataBlockCounter = Nothing
  End Sub

#End Region

#Region "Public Procedures "

  Private moVuDataBlockCounter As BCDString = Nothing
  Private Sub Expand()
    ' A Parsed status skips decoding and reuses the cached BCDString until SetBuffer sets Valid
    ' again.
    If meStatus = Enumerations.Status.Valid Then
      'Dekodierung
      moVuDataBlockCounter = New BCDString(myBuffer)
      'Setzt Status auf Geparst
      meStatus = Enumerations.Status.Parsed
    End If
  End Sub

  ''' <summary>
  ''' Without a valid buffer there is no decoded value: ToInt32 gives 0 and ToString Nothing.
  ''' </summary>
  Public Function ToInt32() As Integer
    Expand()
    If moVuDataBlockCounter Is Nothing Then Return 0
    Return moVuDataBlockCounter.ToInt32
  End Function

  Public Overrides Function ToString() As String
    Expand()
    If moVuDataBlockCounter Is Nothing Then Return Nothing
    ' Both ToInt32 and ToString delegate to the same cached BCDString, so the numeric and text
    ' forms always describe the same decoded bytes.
    Return moVuDataBlockCounter.ToString
  End Function

#End Region

End Class
