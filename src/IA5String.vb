''' <summary>
''' Holds a text field of any non-empty length and converts it with ByteConverter.ToString the first
''' time ToString is called. Expand caches the string and moves the status from Valid to Parsed.
''' Assigning a new buffer clears the cache so that the next call decodes again.
''' </summary>
Public Class IA5String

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
    ' Any non-empty buffer counts as valid; an empty array sets Invalid, and the cached string is
    ' cleared in both cases.
    If Buffer.Length > 0 Then
      myBuffer = Buffer
      meStatus = Enumerations.Status.Valid
    Else
      myBuffer = Nothing
      meStatus = Enumerations.Status.Invalid
    End If
    'Erzwingt Dekodierung beim nächsten ToString()
    msIA5String = Nothing
  End Sub

#End Region

#Region "Public Procedures "

  Private msIA5String As String = Nothing
  Private Sub Expand()
    ' Only a Valid status triggers decoding, so a Parsed instance returns the cached string
    ' without converting the bytes again.
    If meStatus = Enumerations.Status.Valid Then
      'Dekodierung
      msIA5String = ByteConverter.ToString(myBuffer)
      'Setzt Status auf Geparst
      meStatus = Enumerations.Status.Parsed
    End If
  End Sub

  Public Overrides Function ToString() As String
    Expand()
    Return msIA5String
  End Function

#End Region

End Class
