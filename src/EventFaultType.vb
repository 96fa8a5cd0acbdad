''' <summary>
''' Holds a one-byte event or fault code and turns it into a localized text. Codes in the listed
''' ranges each get their own key, codes from &amp;H80 to &amp;HFF share one key that receives the
''' code as an argument, and all remaining codes use a fallback key. The status set by the length
''' check on assignment gates both methods. ToString(Language) performs the lookup under a
''' temporarily switched shared language.
''' </summary>
Public Class EventFaultType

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
    If Buffer.Length = 1 Then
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
      ' Returns the raw byte from 0 to 255, unlike ToString, which groups the codes into ranges.
      Return myBuffer(0)
    Else
      Return 0
    End If
  End Function

  Public Overrides Function ToString() As String
    If meStatus > Enumerations.Status.Unknown Then
      Select Case myBuffer(0)
        ' For example, &H31 gives EventFault_31, while &H0C, &H19 and &H41 match none of the
        ' listed values and fall to EventFault_Else.
        Case &H0 To &HB, &H10 To &H18, &H20 To &H25, &H30 To &H35, &H40, &H50 To &H56, &H60 To &H62, &H70
          Return Definitions.foStrings.GetString("EventFault_" & myBuffer(0).ToString("X2"))
        Case &H80 To &HFF
          ' All codes from &H80 upward share the EventFault_FF key, with the code's two hex
          ' digits, such as 9A, passed as an extra argument to GetString.
          Return Definitions.foStrings.GetString("EventFault_FF", myBuffer(0).ToString("X2"))
        Case Else
          Return Definitions.foStrings.GetString("EventFault_Else")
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
