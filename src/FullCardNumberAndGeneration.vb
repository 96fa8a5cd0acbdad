Option Explicit On
Option Strict On

''' <summary>
''' Holds the 19-byte full card number field and splits it into its parts the first time a data
''' property is read.
''' </summary>
Public Class FullCardNumberAndGeneration

	Private myBuffer() As Byte = Nothing 'Rohdaten Dekodiert
	Private meStatus As Enumerations.Status = Enumerations.Status.Null 'Status, welcher der Rohdaten

	' Dekodierte Daten
	Private moCardType As EquipmentType
	Private moCardIssuingMemberState As NationNumeric
	Private moCardNumber As CardNumber
	Private moGeneration As Generation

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
		' Only exactly 19 bytes are accepted. The array is kept by reference, not copied, so
		' later changes by the caller show up here. A Nothing argument throws, because Length
		' is read first.
		If Buffer.Length = 19 Then
			myBuffer = Buffer
			meStatus = Enumerations.Status.Init
		Else
			myBuffer = Nothing
			' Invalid marks a wrong length, so Expand decodes nothing.
			meStatus = Enumerations.Status.Invalid
		End If
		moCardType = Nothing
		moCardIssuingMemberState = Nothing
		moCardNumber = Nothing
		moGeneration = Nothing
	End Sub

	''' <summary>Dekodiert die Daten aus dem internen Buffer, sofern noch nicht geschehen</summary>
	Private Sub Expand()
		If meStatus = Enumerations.Status.Init Then 'Es sind Daten vorhanden

			' Layout: byte 0 card type, byte 1 issuing nation, bytes 2 to 17 card number, byte
			' 18 generation; 1 + 1 + 16 + 1 = 19 bytes.
			moCardType = New EquipmentType(ByteConverter.SubArray(myBuffer, 0, 1))
			moCardIssuingMemberState = New NationNumeric(ByteConverter.SubArray(myBuffer, 1, 1))
			moCardNumber = New CardNumber(ByteConverter.SubArray(myBuffer, 2, 16))
			moGeneration = New Generation(ByteConverter.SubArray(myBuffer, 18, 1))

			meStatus = Enumerations.Status.Expanded
		End If
	End Sub
#End Region

#Region "Data-Properties"

	Public ReadOnly Property CardType() As EquipmentType
		Get
			' Decoding runs once per buffer; afterwards the status is Expanded and the cached
			' parts are returned.
			Call Expand()
			Return moCardType
		End Get
	End Property
	Public ReadOnly Property CardIssuingMemberState() As NationNumeric
		Get
			Call Expand()
			Return moCardIssuingMemberState
		End Get
	End Property
	Public ReadOnly Property CardNumber() As CardNumber
		Get
			Call Expand()
			Return moCardNumber
		End Get
	End Property
	Public ReadOnly Property Generation() As Generation
		Get
			Call Expand()
			Return moGeneration
		End Get
	End Property
#End Region

End Class
