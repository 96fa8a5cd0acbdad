Option Explicit On
Option Strict On

''' <summary>
''' Approval number stored as 8 or 16 bytes and turned into text on first use.
''' </summary>
Public Class ApprovalNumber

	Private myBuffer() As Byte = Nothing 'Rohdaten Dekodiert
	Private meStatus As Enumerations.Status = Enumerations.Status.Null 'Status, welcher der Rohdaten

	' Dekodierte Daten
	Private msApprovalNumber As String = Nothing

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
		' Only these two lengths are accepted; anything else gives status Invalid.
		If Buffer.Length = 8 Or Buffer.Length = 16 Then
			myBuffer = Buffer
			meStatus = Enumerations.Status.Init
		Else
			myBuffer = Nothing
			meStatus = Enumerations.Status.Invalid
		End If

		' The text is cleared so that text from an earlier buffer is never returned for a new
		' one.
		msApprovalNumber = Nothing
	End Sub

	''' <summary>Dekodiert die Daten aus dem internen Buffer, sofern noch nicht geschehen</summary>
	Private Sub Expand()
		If meStatus = Enumerations.Status.Init Then 'Es sind Daten vorhanden

			msApprovalNumber = ByteConverter.ToString(myBuffer)

			meStatus = Enumerations.Status.Expanded
		End If
	End Sub
#End Region

	Public Overrides Function ToString() As String
		' Returns Nothing when the length was rejected, because Expand then leaves the text
		' unset.
		Call Expand()
		Return msApprovalNumber
	End Function

End Class
