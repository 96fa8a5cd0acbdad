Option Explicit On
Option Strict On

''' <summary>
''' GNSS place record: time stamp (TimeReal, 4), GNSS accuracy (1), latitude (3) and longitude (3), 11 bytes; 14 bytes where the vehicle odometer value (OdometerShort, 3) follows.
''' </summary>
Public Class GNSSPlaceRecord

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
		' 11 or 14 bytes; any other length gives status Invalid.
		If Buffer.Length = 11 Or Buffer.Length = 14 Then
			myBuffer = Buffer
			meStatus = Enumerations.Status.Init
		Else
			myBuffer = Nothing
			meStatus = Enumerations.Status.Invalid
		End If
	End Sub
#End Region

#Region "Data-Properties"
	Public ReadOnly Property TimeStamp() As TimeReal
		Get
			If meStatus > 0 Then Return New TimeReal(ByteConverter.SubArray(myBuffer, 0, 4))
			Return Nothing
		End Get
	End Property
	Public ReadOnly Property GNSSAccuracy() As Integer
		Get
			If meStatus > 0 Then Return myBuffer(4)
			Return 0
		End Get
	End Property
	''' <summary>Latitude as the regulation codes it, ±DDMM.M times 10</summary>
	Public ReadOnly Property Latitude() As Integer
		Get
			Return GeoCoordinate(5)
		End Get
	End Property
	''' <summary>Longitude as the regulation codes it, ±DDDMM.M times 10</summary>
	Public ReadOnly Property Longitude() As Integer
		Get
			Return GeoCoordinate(8)
		End Get
	End Property
	''' <summary>Nothing for an 11-byte record</summary>
	Public ReadOnly Property VehicleOdometerValue() As OdometerShort
		Get
			If meStatus > 0 AndAlso myBuffer.Length = 14 Then Return New OdometerShort(ByteConverter.SubArray(myBuffer, 11, 3))
			Return Nothing
		End Get
	End Property
#End Region

	''' <summary>A signed 3-byte value in two's complement</summary>
	Private Function GeoCoordinate(ByVal Offset As Integer) As Integer
		If meStatus <= 0 Then Return 0
		Dim iValue As Integer = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, Offset, 3))
		If iValue >= &H800000 Then iValue -= &H1000000
		Return iValue
	End Function

End Class
