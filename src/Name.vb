Option Explicit On
Option Strict On

''' <summary>
''' 36-byte name field: byte 0 selects the code page and bytes 1 to 35 hold the text.
''' </summary>
Public Class Name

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
		' Exactly 36 bytes. There is no separate decode step, so the members below check for a
		' status above zero.
		If Buffer.Length = 36 Then
			myBuffer = Buffer
			meStatus = Enumerations.Status.Init
		Else
			myBuffer = Nothing
			meStatus = Enumerations.Status.Invalid
		End If
	End Sub

#End Region

#Region "Data-Properties"
	Public ReadOnly Property CodePage() As CodePage
		Get
			If meStatus > 0 Then
				' A new CodePage object is built on every read.
				Return New CodePage(ByteConverter.SubArray(myBuffer, 0, 1))
			Else
				Return Nothing
			End If
		End Get
	End Property
#End Region

	Public Overrides Function ToString() As String
		If meStatus > 0 Then
			' NUL characters are removed before Trim, because String.Trim does not treat them
			' as white space.
			Return Functions.GetString(myBuffer(0), ByteConverter.SubArray(myBuffer, 1, 35)).Replace(Chr(0), "").Trim
		Else
			Return Nothing
		End If
	End Function

	Public Overloads Function ToString(ByVal CodePage As Integer) As String
		If meStatus > 0 Then
			' The given code page replaces the one in byte 0; the text is still taken from
			' bytes 1 to 35.
			Return Functions.GetString(CodePage, ByteConverter.SubArray(myBuffer, 1, 35)).Replace(Chr(0), "").Trim
		Else
			Return Nothing
		End If
	End Function

End Class
