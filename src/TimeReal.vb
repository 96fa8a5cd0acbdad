Option Explicit On
Option Strict On

''' <summary>
''' Four-byte count of seconds since 1970-01-01 00:00:00 UTC.
''' </summary>
Public Class TimeReal

	Private myBuffer() As Byte = Nothing 'Rohdaten Dekodiert
	Private meStatus As Enumerations.Status = Enumerations.Status.Null 'Status, welcher der Rohdaten

	' Dekodierte Daten
	Private miTimeReal As UInt32 = 0
	Private mdTimeReal As DateTime = Nothing ' DateTime.MinValue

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
		' Exactly 4 bytes. The cached values are reset so that a new buffer is always decoded
		' afresh.
		If Buffer.Length = cn_TimeReal_Length Then
			myBuffer = Buffer
			meStatus = Enumerations.Status.Init
		Else
			myBuffer = Nothing
			meStatus = Enumerations.Status.Invalid
		End If

		miTimeReal = 0
		mdTimeReal = Nothing 'DateTime.MinValue
	End Sub

	''' <summary>Dekodiert die Daten aus dem internen Buffer, sofern noch nicht geschehen</summary>
	Private Sub Expand()
		If meStatus = Enumerations.Status.Init Then 'Es sind Daten vorhanden
			miTimeReal = ByteConverter.ToUInt32(myBuffer)
			' The result is in UTC; for example, a count of 86400 gives 1970-01-02 00:00:00
			' UTC.
			mdTimeReal = New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
			mdTimeReal = mdTimeReal.AddSeconds(miTimeReal)

			meStatus = Enumerations.Status.Expanded
		End If
	End Sub
#End Region

	''' <summary>Minimal zulässiges Datum im Code</summary>
	Public ReadOnly Property MinDate() As DateTime
		Get
			Return New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
		End Get
	End Property

	''' <summary>Maximal zulässiges Datum im Code</summary>
	Public ReadOnly Property MaxDate() As DateTime
		Get
			' This is 1970-01-01 plus UInt32.MaxValue, which is 4294967295 seconds.
			Return New Date(2106, 2, 7, 6, 28, 15, DateTimeKind.Utc)
		End Get
	End Property

	Public Function ToUInt32() As UInt32
		Call Expand()

		Return miTimeReal
	End Function
	''' <summary>
	''' For invalid data this returns the DateTime default of 0001-01-01, not MinDate. ToUInt32
	''' returns 0 in that case, the same value as a valid count of 0.
	''' </summary>
	Public Function ToDate() As DateTime
		Call Expand()

		Return mdTimeReal
	End Function

End Class
