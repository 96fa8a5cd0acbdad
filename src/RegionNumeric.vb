Option Explicit On
Option Strict On

''' <summary>
''' One-byte region code whose text depends on the nation code passed in.
''' </summary>
Public Class RegionNumeric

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
			' 0 is also returned for invalid data; use Status to tell it apart from region
			' 0x00.
			Return myBuffer(0)
		Else
			Return 0
		End If
	End Function

	Public Overloads Function ToString(ByVal Nation As Integer) As String
		If meStatus > 0 Then
			' Region 0x00 gets the same text whatever the nation.
			If myBuffer(0) = &H0 Then
				Return Definitions.foStrings.GetString("Region_00") 'Text aus der String-Table holen
			Else
				Select Case Nation
					' Only nation 0x0F has region texts. Regions 0x01 to 0x11 map to keys such
					' as "Region_0F_0A" for byte 0x0A; every other pairing gives
					' "Region_Else".
					Case &HF
						Select Case myBuffer(0)
							Case &H1 To &H11
								Return Definitions.foStrings.GetString("Region_0F_" & myBuffer(0).ToString("X2")) 'Text aus der String-Table holen
							Case Else
								Return Definitions.foStrings.GetString("Region_Else") 'Text aus der String-Table holen
						End Select
					Case Else
						Return Definitions.foStrings.GetString("Region_Else") 'Text aus der String-Table holen
				End Select
			End If
		Else
			Return Nothing
		End If
	End Function

	Public Overloads Function ToString(ByVal Nation As Integer, ByVal Language As String) As String
		' The shared string table's language is switched for this one call and then set back
		' to the old value.
		Dim sOldLanguage As String = Definitions.foStrings.Language
		Definitions.foStrings.Language = Language
		Dim sReturn As String = ToString(Nation)
		Definitions.foStrings.Language = sOldLanguage
		Return sReturn
	End Function

End Class
