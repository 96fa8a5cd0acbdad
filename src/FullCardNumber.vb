Option Explicit On
Option Strict On

''' <summary>
''' 18-byte full card number: card type (1), issuing member state (1) and card number (16); split into its parts the first time a data property is read.
''' </summary>
Public Class FullCardNumber

	Private myBuffer() As Byte = Nothing 'Rohdaten Dekodiert
	Private meStatus As Enumerations.Status = Enumerations.Status.Null 'Status, welcher der Rohdaten

	' Dekodierte Daten
	Private moCardType As EquipmentType
	Private moCardIssuingMemberState As NationNumeric
	Private moCardNumber As CardNumber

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
		' Exactly 18 bytes; any other length gives status Invalid.
		If Buffer.Length = 18 Then
			myBuffer = Buffer
			meStatus = Enumerations.Status.Init
		Else
			myBuffer = Nothing
			meStatus = Enumerations.Status.Invalid
		End If
	End Sub

	''' <summary>Dekodiert die Daten aus dem internen Buffer, sofern noch nicht geschehen</summary>
	Private Sub Expand()
		If meStatus = Enumerations.Status.Init Then 'Es sind Daten vorhanden
			moCardType = New EquipmentType(ByteConverter.SubArray(myBuffer, 0, 1))
			moCardIssuingMemberState = New NationNumeric(ByteConverter.SubArray(myBuffer, 1, 1))
			moCardNumber = New CardNumber(ByteConverter.SubArray(myBuffer, 2, 16))
			meStatus = Enumerations.Status.Expanded
		End If
	End Sub
#End Region

#Region "Data-Properties"
	Public ReadOnly Property CardType() As EquipmentType
		Get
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
#End Region

End Class
