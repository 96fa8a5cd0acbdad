''' <summary>
''' Parses one 58-byte vehicle-speed histogram entry: a driver card number, the card insertion and
''' withdrawal times, and a table of 2-byte range values. The first getter call cuts out the card
''' and time fields. The indexed range values are decoded straight from the buffer on each read.
''' </summary>
Public Class VuVehicleSpeedHistogramRecord
    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status

    Private moDriverCardNumber As FullCardNumber
    Private moCardInsertionTime As TimeReal
    Private moCardWithdrawalTime As TimeReal

    Public Sub New()
        MyBase.New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Unknown
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        MyBase.New()
        SetBuffer(Buffer)
    End Sub

    ''' <summary>
    ''' The "real" data of this attribute
    ''' </summary>
    Public Property Buffer() As Byte()
        Get
            Buffer = myBuffer
        End Get
        Set(ByVal Buffer() As Byte)
            SetBuffer(Buffer)
        End Set
    End Property

    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Status = meStatus
        End Get
    End Property

    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length = 58 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Raw
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Bad
        End If
        moDriverCardNumber = Nothing
        moCardInsertionTime = Nothing
        moCardWithdrawalTime = Nothing
    End Sub

    Private Sub Expand()
        If meStatus = Enumerations.Status.Raw Then
            ' Layout: card number at bytes 0 to 17, insertion time at 18 to 21, and withdrawal
            ' time at 22 to 25. The 32 bytes from 26 to 57 hold sixteen range values.
            moDriverCardNumber = New FullCardNumber(ByteConverter.SubArray(myBuffer, 0, 18))
            moCardInsertionTime = New TimeReal(ByteConverter.SubArray(myBuffer, 18, 4))
            moCardWithdrawalTime = New TimeReal(ByteConverter.SubArray(myBuffer, 22, 4))
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Public ReadOnly Property DriverCardNumber() As FullCardNumber
        Get
            Expand()
            DriverCardNumber = moDriverCardNumber
        End Get
    End Property

    Public ReadOnly Property CardInsertionTime() As TimeReal
        Get
            Expand()
            CardInsertionTime = moCardInsertionTime
        End Get
    End Property

    Public ReadOnly Property CardWithdrawalTime() As TimeReal
        Get
            Expand()
            CardWithdrawalTime = moCardWithdrawalTime
        End Get
    End Property

    ''' <summary>
    ''' Index 0 to 15 reads the 2 bytes at 26 + 2 × Index and multiplies the value by 3. For
    ''' example, Index 15 reads offsets 56 and 57, and a raw 40 yields 120. This property does not
    ''' call Expand, and it returns 0 while the status is Unknown.
    ''' </summary>
    Default Public ReadOnly Property TimeSpeedRange(ByVal Index As Integer) As Integer
        Get
            If meStatus > Enumerations.Status.Unknown Then
                TimeSpeedRange = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, 26 + (2 * Index), 2)) * 3
            Else
                TimeSpeedRange = 0
            End If
        End Get
    End Property

End Class
