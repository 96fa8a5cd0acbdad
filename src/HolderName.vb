Option Explicit On
Option Strict On

''' <summary>
''' Holds the 72-byte holder name field, which is two 36-byte Name parts.
''' </summary>
Public Class HolderName

	Private myBuffer() As Byte = Nothing 'Rohdaten Dekodiert
	Private meStatus As Enumerations.Status = Enumerations.Status.Null 'Status, welcher der Rohdaten

	' Dekodierte Daten
	Private moHolderSurename As Name = Nothing
	Private moHolderFirstNames As Name = Nothing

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
		' Exactly 72 bytes are required; any other length gives status Invalid and leaves both
		' names Nothing.
		If Buffer.Length = 72 Then
			myBuffer = Buffer
			meStatus = Enumerations.Status.Init
		Else
			myBuffer = Nothing
			meStatus = Enumerations.Status.Invalid
		End If

		' Both names are cleared so that a new buffer never returns names decoded from the
		' previous one.
		moHolderSurename = Nothing
		moHolderFirstNames = Nothing
	End Sub

	''' <summary>Dekodiert die Daten aus dem internen Buffer, sofern noch nicht geschehen</summary>
	Private Sub Expand()
		If meStatus = Enumerations.Status.Init Then 'Es sind Daten vorhanden
			moHolderSurename = New Name
			' Bytes 0 to 35 are the surname and bytes 36 to 71 the first names; each part
			' carries its own code page byte.
			moHolderSurename.Buffer = ByteConverter.SubArray(myBuffer, 0, 36)
			moHolderFirstNames = New Name
			moHolderFirstNames.Buffer = ByteConverter.SubArray(myBuffer, 36, 36)

			meStatus = Enumerations.Status.Expanded
		End If
	End Sub
#End Region

#Region "Data-Properties"
	Public ReadOnly Property HolderSurename() As Name
		Get
			Call Expand()
			Return moHolderSurename
		End Get
	End Property
	Public ReadOnly Property HolderFirstNames() As Name
		Get
			Call Expand()
			Return moHolderFirstNames
		End Get
	End Property
#End Region

End Class
