''' <summary>
''' Extracts a two-bit activity code from a two-byte field, namely the bits under &amp;H1800 of the
''' value that ByteConverter.ToInt32 builds, so the code lies between 0 and 3. ToString maps the
''' code to a localized text. The status set by the length check on assignment gates both methods.
''' ToString(Language) repeats the lookup under a temporarily switched shared language.
''' </summary>
Public Class CurrentActivity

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
    ' Only two-byte buffers are accepted; any other length clears the buffer and sets Invalid.
    If Buffer.Length = 2 Then
      myBuffer = Buffer
      meStatus = Enumerations.Status.Valid
    Else
      myBuffer = Nothing
      meStatus = Enumerations.Status.Invalid
    End If
  End Sub

#End Region

#Region "Public Procedures "

  Public Function ToInt32() As Integer
    If meStatus > Enumerations.Status.Unknown Then
      ' Dividing by &H800 shifts the masked bits down by eleven places: &H1000 masks to &H1000 and
      ' gives 2, and &H1FFF masks to &H1800 and gives 3.
      Return (ByteConverter.ToInt32(myBuffer) And &H1800) \ &H800
    Else
      Return 0
    End If
  End Function

  Public Overrides Function ToString() As String
    If meStatus > Enumerations.Status.Unknown Then
      Dim oInt32 As Integer = ToInt32()
      Select Case oInt32
        Case &H0 To &H3
          ' Codes 0 to 3 produce the keys CurrentActivity_00 through CurrentActivity_03.
          Return Definitions.foStrings.GetString("CurrentActivity_" & oInt32.ToString("X2"))
        Case Else
          Return Definitions.foStrings.GetString("CurrentActivity_Else")
      End Select
    Else
      Return Nothing
    End If
  End Function

  Public Overloads Function ToString(ByVal Language As String) As String
    'Language speichern und umstellen
    Dim sTempLanguage As String = Definitions.foStrings.Language
    Definitions.foStrings.Language = Language
    'ToString mit der neuen Sprache
    Dim sResult As String = ToString()
    'Language wiederherstellen
    Definitions.foStrings.Language = sTempLanguage
    'Übergabe
    Return sResult
  End Function

#End Region

End Class
