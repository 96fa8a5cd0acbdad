' Decodes two fixed-size fields from raw bytes. One is a 19-byte block split into a vehicle
' registration identification and a card withdrawal time. The other is a one-byte manual input
' flag, turned into an integer or a localized text. Both classes follow one pattern: the
' constructor or the Buffer setter checks the length and records a status, and parsing waits until
' a property needs it.
Option Strict On

Imports GARTENIA.Tacho.Enumerations

Public Class PreviousVehicleInfo

    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status

    Private moVehicleRegistrationIdentification As VehicleRegistrationIdentification
    Private moCardWithdrawalTime As TimeReal

    Public Sub New()
        myBuffer = Nothing
        meStatus = Status.None
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Overloads Property Buffer() As Byte()
        Get
            Buffer = myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    Public ReadOnly Property Status() As Status
        Get
            Status = meStatus
        End Get
    End Property

    ''' <summary>
    ''' Only a buffer of exactly 19 bytes is kept; any other length stores Nothing and sets
    ''' Error_BufferLength, so both properties later return Nothing. The cached parts are cleared so
    ''' that a new buffer is parsed again.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length = 19 Then
            myBuffer = Buffer
            meStatus = Status.SetBuffer
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Error_BufferLength
        End If
        moVehicleRegistrationIdentification = Nothing
        moCardWithdrawalTime = Nothing
    End Sub

    Private Sub Expand()
        ' Runs once per buffer, because moving the status to Expand stops later property reads
        ' from parsing again. Bytes 0-14 become the registration identification and bytes 15-18
        ' the withdrawal time.
        If meStatus = Status.SetBuffer Then
            moVehicleRegistrationIdentification = New VehicleRegistrationIdentification(ByteConverter.SubArray(myBuffer, 0, 15))
            moCardWithdrawalTime = New TimeReal(ByteConverter.SubArray(myBuffer, 15, 4))
            meStatus = Status.Expand
        End If
    End Sub


    Public ReadOnly Property VehicleRegistrationIdentification() As VehicleRegistrationIdentification
        Get
            Call Expand()
            Return moVehicleRegistrationIdentification
        End Get
    End Property


    Public ReadOnly Property CardWithdrawalTime() As TimeReal
        Get
            Call Expand()
            Return moCardWithdrawalTime
        End Get
    End Property
End Class

Public Class ManualInputFlag

    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status

    Public Sub New()
        myBuffer = Nothing
        meStatus = Status.None
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Overloads Property Buffer() As Byte()
        Get
            Buffer = myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    Public ReadOnly Property Status() As Status
        Get
            Status = meStatus
        End Get
    End Property

    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length = 1 Then
            myBuffer = Buffer
            meStatus = Status.SetBuffer
        Else
            myBuffer = Nothing
            meStatus = Status.Error_BufferLength
        End If
    End Sub

    Public Function ToInt32() As Integer
        ' When the status is not above None, the function ends without an assignment and returns
        ' the Integer default of 0.
        If meStatus > Status.None Then
            ToInt32 = ByteConverter.ToInt32(myBuffer)
        End If
    End Function


    Public Overloads Overrides Function ToString() As String
        If meStatus > Status.None Then
            Dim liContent As Integer = ToInt32()
            ' Values 0 and 1 map to keys formatted as two hex digits, so a value of 1 gives the
            ' key "ManualInput_01"; every other value uses ManualInput_Else. With no usable buffer
            ' the function returns Nothing.
            Select Case liContent
                Case 0 To 1
                    Return Definitions.foStrings.GetString("ManualInput_" & liContent.ToString("X2"))
                Case Else
                    Return Definitions.foStrings.GetString("ManualInput_Else")
            End Select
        End If
    End Function

    ''' <summary>
    ''' Switches the shared string table to the requested language, formats with the parameterless
    ''' overload, then puts the previous language back.
    ''' </summary>
    Public Overloads Function ToString(ByVal Language As String) As String
        Dim lsLanguage As String = Definitions.foStrings.Language
        Definitions.foStrings.Language = Language
        ToString = ToString()
        Definitions.foStrings.Language = lsLanguage
    End Function

End Class
