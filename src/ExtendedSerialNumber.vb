Option Explicit On
Option Strict On

''' <summary>
''' 8-byte extended serial number: serial number (4), month and year of manufacture (2, BCD mmyy), equipment type (1) and manufacturer code (1).
''' </summary>
Public Class ExtendedSerialNumber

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
		' Exactly 8 bytes; any other length gives status Invalid.
		If Buffer.Length = 8 Then
			myBuffer = Buffer
			meStatus = Enumerations.Status.Init
		Else
			myBuffer = Nothing
			meStatus = Enumerations.Status.Invalid
		End If
	End Sub
#End Region

#Region "Data-Properties"
	Public ReadOnly Property SerialNumber() As UInt32
		Get
			If meStatus > 0 Then Return ByteConverter.ToUInt32(ByteConverter.SubArray(myBuffer, 0, 4))
			Return 0
		End Get
	End Property
	''' <summary>Month of manufacture, 1 to 12</summary>
	Public ReadOnly Property Month() As Integer
		Get
			If meStatus > 0 Then Return New BCDString(ByteConverter.SubArray(myBuffer, 4, 1)).ToInt32()
			Return 0
		End Get
	End Property
	''' <summary>The last two digits of the year of manufacture</summary>
	Public ReadOnly Property Year() As Integer
		Get
			If meStatus > 0 Then Return New BCDString(ByteConverter.SubArray(myBuffer, 5, 1)).ToInt32()
			Return 0
		End Get
	End Property
	Public ReadOnly Property Type() As EquipmentType
		Get
			If meStatus > 0 Then Return New EquipmentType(ByteConverter.SubArray(myBuffer, 6, 1))
			Return Nothing
		End Get
	End Property
	Public ReadOnly Property ManufacturerCode() As ManufacturerCode
		Get
			If meStatus > 0 Then Return New ManufacturerCode(ByteConverter.SubArray(myBuffer, 7, 1))
			Return Nothing
		End Get
	End Property
#End Region

End Class
