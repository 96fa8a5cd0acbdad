Option Explicit On
Option Strict On

''' <summary>
''' One-byte manufacturer code, shown as a localized name from the string table.
''' </summary>
Public Class ManufacturerCode

	Private myBuffer() As Byte = Nothing 'Rohdaten Dekodiert
	Private meStatus As Enumerations.Status = Enumerations.Status.Null 'Status, welcher der Rohdaten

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
		' Exactly 1 byte; any other length gives status Invalid, and ToString then returns Nothing.
		If Buffer.Length = 1 Then
			myBuffer = Buffer
			meStatus = Enumerations.Status.Init
		Else
			myBuffer = Nothing
			meStatus = Enumerations.Status.Invalid
		End If
	End Sub

#End Region

	Public Function ToInt32() As Integer
		If meStatus > 0 Then
			' 0 also stands for invalid data; use Status to tell them apart.
			Return myBuffer(0)
		Else
			Return 0
		End If
	End Function

	Public Overrides Function ToString() As String
		If meStatus > 0 Then
			' The key is "Manufacturer_" plus two upper-case hex digits; for example, byte
			' 0x1A gives "Manufacturer_1A".
			Dim sText As String = Definitions.foStrings.GetString("Manufacturer_" & myBuffer(0).ToString("X2")) 'Text aus der String-Table holen
			If sText Is Nothing Then 'Text wurde nicht gefunden
				' A code with no table entry comes back as its hex value in angle brackets,
				' for example "<1A>".
				Return "<" & myBuffer(0).ToString("X2") & ">"
			Else 'Text wurde gefunden
				Return sText
			End If
		Else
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
