Option Explicit On
Option Strict On

''' <summary>
''' One-byte card personaliser code, given either as a number or as hex text.
''' </summary>
Public Class CardPersonaliserID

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
		' Exactly 1 byte, otherwise status Invalid. There is no decode step, so the methods check
		' for a status above zero.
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
			' Range is 0 to 255; 0 is also returned for invalid data.
			Return myBuffer(0)
		Else
			Return 0
		End If
	End Function

	Public Overrides Function ToString() As String
		If meStatus > 0 Then
			' Returns Nothing when the length was wrong.
			Return ByteConverter.ToHex(myBuffer)
		Else
			Return Nothing
		End If
	End Function

End Class
