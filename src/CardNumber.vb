Option Explicit On
Option Strict On

''' <summary>
''' 16-byte card number in IA5 characters: driver identification (14), replacement and renewal index, or owner identification (13), consecutive, replacement and renewal index.
''' </summary>
Public Class CardNumber

	Private myBuffer() As Byte = Nothing 'Rohdaten Dekodiert
	Private meStatus As Enumerations.Status = Enumerations.Status.Null 'Status, welcher der Rohdaten

#Region "Konstruktoren"
	Public Sub New()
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
	Private Sub SetBuffer(ByVal Buffer() As Byte)
		' Exactly 16 bytes; any other length gives status Invalid.
		If Buffer.Length = 16 Then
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
			Return ByteConverter.ToString(myBuffer)
		Else
			Return Nothing
		End If
	End Function

End Class
