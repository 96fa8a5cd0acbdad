''' <summary>
''' Holds a one-byte work-period type code. ToInt32 returns the raw byte, and ToString maps codes 0
''' to 5 to their own localized texts and every other code to a shared fallback text. A length check
''' on assignment sets the status that gates both methods. ToString(Language) repeats the lookup
''' under a temporarily switched shared language.
''' </summary>
Public Class EntryTypeDailyWorkPeriod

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
    ' Only a single byte is accepted; any other length clears the buffer and sets Invalid.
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
      ' The byte is returned as it is, giving a value from 0 to 255, with no call to
      ' ByteConverter.
      Return myBuffer(0)
    Else
      Return 0
    End If
  End Function

  Public Overrides Function ToString() As String
    If meStatus > Enumerations.Status.Unknown Then
      Select Case myBuffer(0)
        Case &H0 To &H5
          ' The key prefix is TypeWorkPeriod_ rather than the class name; for example, a byte of 3
          ' gives TypeWorkPeriod_03, and 6 through 255 fall through to TypeWorkPeriod_Else.
          Return Definitions.foStrings.GetString("TypeWorkPeriod_" & myBuffer(0).ToString("X2"))
        Case Else
          Return Definitions.foStrings.GetString("TypeWorkPeriod_Else")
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
