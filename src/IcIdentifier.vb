Option Explicit On
Option Strict On

''' <summary>
''' Two-byte IC identifier, given only as hex text.
''' </summary>
Public Class IcIdentifier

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
		' Exactly 2 bytes, otherwise status Invalid. The bytes are never decoded further, so
		' validity is simply a status above zero.
		If Buffer.Length = 2 Then
			myBuffer = Buffer
			meStatus = Enumerations.Status.Init
		Else
			myBuffer = Nothing
			meStatus = Enumerations.Status.Invalid
		End If
	End Sub

#End Region

	Public Overrides Function ToString() As String
		If meStatus > 0 Then
			' Returns Nothing instead of hex text when the length was wrong.
			Return ByteConverter.ToHex(myBuffer)
		Else
			Return Nothing
		End If
	End Function

End Class
