Option Explicit On
Option Strict On

''' <summary>
''' One-byte nation code, available as a number, a localized name or a three-letter alpha code.
''' </summary>
Public Class NationNumeric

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
		' Exactly 1 byte; any other length gives status Invalid.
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
			' 0 is returned both for code 0x00 and for invalid data; use Status to tell them
			' apart.
			Return myBuffer(0)
		Else
			Return 0
		End If
	End Function

	Public Overrides Function ToString() As String
		If meStatus > 0 Then
			Select Case myBuffer(0)
				' Only these codes have their own table entry. The key uses two upper-case hex
				' digits, so byte 0x0D gives "Nation_0D"; every other code shares
				' "Nation_Else".
				Case &H0 To &H37, &HFC To &HFF, &HEE
					Return Definitions.foStrings.GetString("Nation_" & myBuffer(0).ToString("X2")) 'Text aus der String-Table holen
				Case Else
					Return Definitions.foStrings.GetString("Nation_Else") 'Text aus der String-Table holen
			End Select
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

	Public Function ToAlpha() As String
		' The status is not checked here, so a valid 1-byte buffer is required; without one
		' myBuffer is Nothing and indexing it throws.
		Select Case myBuffer(0)
			' Codes are padded with spaces to three characters, except 0xEE, which gives an
			' empty string; unlisted codes give "!  ".
			Case &H0 : Return "?  "
			Case &H1 : Return "A  "
			Case &H2 : Return "AL "
			Case &H3 : Return "AND"
			Case &H4 : Return "ARM"
			Case &H5 : Return "AZ "
			Case &H6 : Return "B  "
			Case &H7 : Return "BG "
			Case &H8 : Return "BIH"
			Case &H9 : Return "BY "
			Case &HA : Return "CH "
			Case &HB : Return "CY "
			Case &HC : Return "CZ "
			Case &HD : Return "D  "
			Case &HE : Return "DK "
			Case &HF : Return "E  "
			Case &H10 : Return "EST"
			Case &H11 : Return "F  "
			Case &H12 : Return "FIN"
			Case &H13 : Return "FL "
			Case &H14 : Return "FO "
			Case &H15 : Return "UK "
			Case &H16 : Return "GE "
			Case &H17 : Return "GR "
			Case &H18 : Return "H  "
			Case &H19 : Return "HR "
			Case &H1A : Return "I  "
			Case &H1B : Return "IRL"
			Case &H1C : Return "IS "
			Case &H1D : Return "KZ "
			Case &H1E : Return "L  "
			Case &H1F : Return "LT "
			Case &H20 : Return "LV "
			Case &H21 : Return "M  "
			Case &H22 : Return "MC "
			Case &H23 : Return "MD "
			Case &H24 : Return "MK "
			Case &H25 : Return "N  "
			Case &H26 : Return "NL "
			Case &H27 : Return "P  "
			Case &H28 : Return "PL "
			Case &H29 : Return "RO "
			Case &H2A : Return "RSM"
			Case &H2B : Return "RUS"
			Case &H2C : Return "S  "
			Case &H2D : Return "SK "
			Case &H2E : Return "SLO"
			Case &H2F : Return "TM "
			Case &H30 : Return "TR "
			Case &H31 : Return "UA "
			Case &H32 : Return "V  "
			Case &H33 : Return "YU "
			Case &H34 : Return "MNE"
			Case &H35 : Return "SRB"
			Case &H36 : Return "UZ "
			Case &H37 : Return "TJ "
			Case &HEE : Return ""
			Case &HFD : Return "EC "
			Case &HFE : Return "EUR"
			Case &HFF : Return "WLD"
			Case Else : Return "!  "
		End Select
	End Function

End Class
