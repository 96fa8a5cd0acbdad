''' <summary>
''' Parses one 58-byte record: an 18-byte card number, then 4-byte insertion and withdrawal times,
''' then 2-byte values read by index. The three objects are built together on the first property
''' read and cached. The indexed values are read from the buffer on every call.
''' </summary>
Public Class VuEngineSpeedHistogramRecord
    Private myBuffer As Byte() = Nothing
    Private meStatus As Enumerations.Status = 0
    Private moDriverCardNumber As FullCardNumber
    Private moCardInsertionTime As TimeReal
    Private moCardWithdrawalTime As TimeReal

    Public Sub New()

    End Sub

    Public Sub New(ByVal Buffer As Byte())
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property

    Private Sub SetBuffer(ByVal Buffer As Byte())
        ' Only exactly 58 bytes is accepted. Any other length clears the buffer, and the object
        ' properties then return Nothing.
        If Buffer.Length = 58 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Valid
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.NotValid
        End If
        moDriverCardNumber = Nothing
        moCardInsertionTime = Nothing
        moCardWithdrawalTime = Nothing
    End Sub

    Private Sub Expand()
        ' Moving to DataAvailable means the card number and both times are built only once per
        ' buffer.
        If meStatus = Enumerations.Status.Valid Then
            moDriverCardNumber = New FullCardNumber(ByteConverter.SubArray(myBuffer, 0, 18))
            moCardInsertionTime = New TimeReal(ByteConverter.SubArray(myBuffer, 18, 4))
            moCardWithdrawalTime = New TimeReal(ByteConverter.SubArray(myBuffer, 22, 4))
            meStatus = Enumerations.Status.DataAvailable
        End If
    End Sub

    Public ReadOnly Property DriverCardNumber() As FullCardNumber
        Get
            Expand()
            Return moDriverCardNumber
        End Get
    End Property

    Public ReadOnly Property CardInsertionTime() As TimeReal
        Get
            Expand()
            Return moCardInsertionTime
        End Get
    End Property

    Public ReadOnly Property CardWithdrawalTime() As TimeReal
        Get
            Expand()
            Return moCardWithdrawalTime
        End Get
    End Property

    Public Default ReadOnly Property TimeRPMRange(ByVal Index As Integer) As Integer
        Get
            ' Reads straight from the buffer without Expand, so it gives the same value in both
            ' the Valid and DataAvailable states.
            If meStatus > 0 Then
                ' Index 0 to 15 stay inside the 58 bytes. For example, Index 3 reads bytes 32 and
                ' 33.
                Return ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, 26 + 2 * Index, 2))
            Else
                Return 0
            End If
        End Get
    End Property

End Class
