''' <summary>
''' Is used to identify the slot in which the card is inserted:
'''   0	"Driver Card Slot"
'''   1	"Codriver Card Slot"
''' </summary>
''' <remarks></remarks>
Public Class CardSlotNumber
    ''' <summary>
    ''' Holds the single slot byte; a buffer of any other length leaves this Nothing and the status
    ''' Invalid_Buffer.
    ''' </summary>
    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status

    Public Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Null_Byte_Array
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

	Public Property Buffer() As Byte()
		Get
			Return myBuffer
		End Get

		Set(ByVal Value() As Byte)
			SetBuffer(Value)
		End Set
	End Property

	Public ReadOnly Property Status() As Enumerations.Status
		Get
			Status = meStatus
		End Get
	End Property

	Private Sub SetBuffer(ByVal Buffer() As Byte)
		' Exactly one byte is accepted. Any other length is rejected, so ToInt32 and ToString fall
		' back to their empty results.
		If (Buffer.Length = 1) Then
			myBuffer = Buffer
			meStatus = Enumerations.Status.Valid_Data_Set
		Else
            myBuffer = Nothing
			meStatus = Enumerations.Status.Invalid_Buffer
		End If
	End Sub

	''' <summary>
	''' Returns the slot number as integer.
	''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
	Public Function ToInt32() As Integer
		' Without valid data this returns Nothing, which is 0 for an Integer, the same value as
		' slot 0; check Status to tell the two apart.
		If (meStatus > 0) Then
			ToInt32 = ByteConverter.ToInt32(myBuffer)
		Else
			ToInt32 = Nothing
		End If
	End Function

	''' <summary>
	''' Returns the slot number as string.
	''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
	Public Overloads Overrides Function ToString() As String
		If (meStatus > 0) Then
			Dim loSlotNumber As Integer = ToInt32()

			Select Case loSlotNumber
				Case 0, 1
                    ' The resource key uses two hex digits, so slot 1 looks up "SlotNumber_01".
                    ToString = Definitions.foStrings.GetString("SlotNumber_" + loSlotNumber.ToString("X2"))
				Case Else
                    ToString = Definitions.foStrings.GetString("SlotNumber_Else")
			End Select
		Else
			ToString = vbNullString
		End If
	End Function

	''' <summary>
	''' Returns the slot number as string.
	''' </summary>
	''' <param name="Language">two character language ISO639. The language must be loaded before.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
	Public Overloads Function ToString(ByVal Language As String) As String
		Dim lcCurrentLanguage As String = Definitions.foStrings.Language

		' foStrings.Language is shared. It is switched for this one lookup and then set back to
		' the previous language.
		Definitions.foStrings.Language = Language
		ToString = ToString()
		Definitions.foStrings.Language = lcCurrentLanguage
	End Function
End Class
