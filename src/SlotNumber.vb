''' <summary>
''' Reads one flag, bit &amp;H8000, from the value that ByteConverter.ToInt32 builds out of a
''' two-byte field, and maps it to a localized text. The status is set by the length check on
''' assignment and gates both accessors, which give 0 or Nothing while it is not above Unknown.
''' ToString(Language) performs the lookup under a temporarily switched shared language and then
''' restores the previous one.
''' </summary>
Public Class SlotNumber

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
    ' Exactly two bytes are accepted; other lengths clear the buffer and set Invalid.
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
      ' For example, &H8123 masks to &H8000 and gives 1, while &H7FFF masks to 0.
      Return (ByteConverter.ToInt32(myBuffer) And &H8000) \ &H8000
    Else
      Return 0
    End If
  End Function

  Public Overrides Function ToString() As String
    If meStatus > Enumerations.Status.Unknown Then
      Dim oInt32 As Integer = ToInt32()
      Select Case oInt32
        Case &H0 To &H1
          ' The flag formatted with X2 selects the key SlotNumber_00 or SlotNumber_01.
          Return Definitions.foStrings.GetString("SlotNumber_" & oInt32.ToString("X2"))
        Case Else
          Return Definitions.foStrings.GetString("SlotNumber_Else")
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
