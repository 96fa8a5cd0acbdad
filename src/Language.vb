Option Explicit On
Option Strict On

''' <summary>
''' Two-byte language code, decoded to lower-case text and shown as a localized name from the
''' string table.
''' </summary>
Public Class Language

	Private myBuffer() As Byte = Nothing 'Rohdaten Dekodiert
	Private meStatus As Enumerations.Status = Enumerations.Status.Null 'Status, welcher der Rohdaten

	' Dekodierte Daten
	Private msLanguage As String = Nothing

#Region "Konstruktoren"
	Public Sub New()
		' nur zur Initialisierung, damit man einer Variablen ohne eigenen Buffer 
		' einen Wert zuweisen kann
	End Sub

	Public Sub New(ByVal Buffer() As Byte)
		SetBuffer(Buffer)
	End Sub
#End Region

#Region "Dekodierung"
	''' <summary>Public-Property für einen Zugriff auf den internen Buffer</summary>
	Public Property Buffer() As Byte()
		Get
			Return myBuffer
		End Get
		Set(ByVal Value() As Byte)
			SetBuffer(Value)
		End Set
	End Property

	''' <summary>Public-Property für einen Zugriff auf den Status der Dekodierung</summary>
	Public ReadOnly Property Status() As Enumerations.Status
		Get
			Return meStatus
		End Get
	End Property

	''' <summary>Kopiert die Daten in den internen Buffer und setzt den Status auf Init</summary>
	''' <param name="Buffer">Rohdaten, welche der Property zugewiesen werden sollen</param>
	Private Sub SetBuffer(ByVal Buffer() As Byte)
		' Exactly 2 bytes; any other length gives status Invalid, and ToCode and ToString then
		' return Nothing.
		If Buffer.Length = 2 Then
			myBuffer = Buffer
			meStatus = Enumerations.Status.Init
		Else
			myBuffer = Nothing
			meStatus = Enumerations.Status.Invalid
		End If

		msLanguage = Nothing
	End Sub

	''' <summary>Dekodiert die Daten aus dem internen Buffer, sofern noch nicht geschehen</summary>
	Private Sub Expand()
		If meStatus = Enumerations.Status.Init Then 'Es sind Daten vorhanden
			' The code is lower-cased so that the table key does not depend on the case stored
			' on the card; for example "AB" becomes the key "Language_ab".
			msLanguage = ByteConverter.ToString(myBuffer).ToLower
			meStatus = Enumerations.Status.Expanded
		End If
	End Sub
#End Region

#Region "Data-Properties"
	Public ReadOnly Property ToCode() As String
		Get
			Call Expand()
			Return msLanguage
		End Get
	End Property
#End Region

	Public Overrides Function ToString() As String
		Call Expand()

		If meStatus = Enumerations.Status.Expanded Then
			Dim sText As String = Definitions.foStrings.GetString("Language_" & msLanguage) 'Text aus der String-Table holen
			If sText Is Nothing Then 'Text wurde nicht gefunden
				' A code with no table entry is shown in angle brackets, for example "<ab>",
				' instead of being returned as Nothing.
				Return "<" & msLanguage & ">"
			Else 'Text wurde gefunden
				Return sText
			End If
		Else 'Keine String-Generierung wegen fehlerhafter Daten
			Return Nothing
		End If
	End Function

	Public Overloads Function ToString(ByVal Language As String) As String
		' The shared string table's language is switched for this one call and then set back
		' to the old value.
		Dim sOldLanguage As String = Definitions.foStrings.Language
		Definitions.foStrings.Language = Language
		Dim sReturn As String = ToString()
		Definitions.foStrings.Language = sOldLanguage
		Return sReturn
	End Function

End Class
