Option Explicit On
Option Strict On

''' <summary>
''' Packed BCD digits, two a byte, read as one number.
''' </summary>
Public Class BCDString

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
		' At least 1 byte; any other length gives status Invalid.
		If Buffer.Length > 0 Then
			myBuffer = Buffer
			meStatus = Enumerations.Status.Init
		Else
			myBuffer = Nothing
			meStatus = Enumerations.Status.Invalid
		End If
	End Sub
#End Region

	Public Function ToInt32() As Integer
		Dim iValue As Integer = 0
		If meStatus > 0 Then
			For Each b As Byte In myBuffer
				iValue = iValue * 100 + (b >> 4) * 10 + (b And &HF)
			Next
		End If
		Return iValue
	End Function

	Public Overrides Function ToString() As String
		If meStatus > 0 Then
			Return ByteConverter.ToHex(myBuffer)
		Else
			Return Nothing
		End If
	End Function

End Class
