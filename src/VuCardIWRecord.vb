''' <summary>
''' Holds a VuCardIWDat.
''' Lenght: 1. Generation: 129, 2. Generation: 131 Bytes
''' </summary>
''' <remarks></remarks>
Public Class VuCardIWRecord
    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status

    Private moCardHolderName As HolderName
    ''' <summary>
    ''' Read from bytes 72-89 for both lengths. In a 131-byte record this is only the first 18 bytes
    ''' of the 19-byte number-with-generation field.
    ''' </summary>
    Private moFullCardNumber As FullCardNumber
    ''' <summary>
    ''' Filled only for 131-byte records and stays Nothing for 129-byte ones.
    ''' </summary>
    Private moFullCardNumberAndGeneration As FullCardNumberAndGeneration
    Private moCardExpiryDate As TimeReal
    Private moCardInsertionTime As TimeReal
    Private moVehicleOdometerValueAtInsertion As OdometerShort
    Private moCardSlotNumber As CardSlotNumber
    Private moCardWithdrawalTime As TimeReal
    Private moVehicleOdometerValueAtWithdrawal As OdometerShort
    Private moPreviousVehicleInfo As PreviousVehicleInfo
    Private moManualInputFlag As ManualInputFlag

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
        ' Only the two record sizes are accepted. Any other length leaves status Invalid_Buffer,
        ' so Expand never runs and every field property returns Nothing.
        If (Buffer.Length = 129) Or (Buffer.Length = 131) Then
myBuffer = Buffer
meStatus = Enumerations.Status.Valid_Data_Set
Else
            myBuffer = Nothing
meStatus = Enumerations.Status.Invalid_Buffer
End If

        ' Clearing the cached fields ensures that a replaced buffer is parsed afresh instead of
        ' exposing fields from the previous record.
        moCardHolderName = Nothing
        moFullCardNumber = Nothing
        moFullCardNumberAndGeneration = Nothing
        moCardExpiryDate = Nothing
        moCardInsertionTime = Nothing
        moVehicleOdometerValueAtInsertion = Nothing
        moCardSlotNumber = Nothing
        moCardWithdrawalTime = Nothing
        moVehicleOdometerValueAtWithdrawal = Nothing
        moPreviousVehicleInfo = Nothing
        moManualInputFlag = Nothing
    End Sub

''' <summary>
''' Parses every field at once by slicing the buffer at fixed offsets, then marks the record
''' Expanded. Later property reads return the cached objects without reparsing.
''' </summary>
Private Sub Expand()
        If (meStatus = Enumerations.Status.Valid_Data_Set) Then
            moCardHolderName = New HolderName(ByteConverter.SubArray(myBuffer, 0, 72))
            moFullCardNumber = New FullCardNumber(ByteConverter.SubArray(myBuffer, 72, 18))
            ' The length test goes through the Buffer property, which returns myBuffer. The
            ' 129-byte layout packs fields from byte 90: expiry 90-93, insertion 94-97, insertion
            ' odometer 98-100, slot 101, withdrawal 102-105, withdrawal odometer 106-108, previous
            ' vehicle 109-127, and the manual flag at 128, the last byte.
            If Buffer.Length = 129 Then
                moCardExpiryDate = New TimeReal(ByteConverter.SubArray(myBuffer, 90, 4))
                moCardInsertionTime = New TimeReal(ByteConverter.SubArray(myBuffer, 94, 4))
                moVehicleOdometerValueAtInsertion = New OdometerShort(ByteConverter.SubArray(myBuffer, 98, 3))
                ' CardSlotNumber accepts exactly one byte, so this slice always gives it a valid
                ' buffer.
                moCardSlotNumber = New CardSlotNumber(ByteConverter.SubArray(myBuffer, 101, 1))
                moCardWithdrawalTime = New TimeReal(ByteConverter.SubArray(myBuffer, 102, 4))
                moVehicleOdometerValueAtWithdrawal = New OdometerShort(ByteConverter.SubArray(myBuffer, 106, 3))
                moPreviousVehicleInfo = New PreviousVehicleInfo(ByteConverter.SubArray(myBuffer, 109, 19))
                moManualInputFlag = New ManualInputFlag(ByteConverter.SubArray(myBuffer, 128, 1))
            Else
                ' The card number with generation spans bytes 72-90 and is set only for
                ' 131-byte records. The extra byte moves every later field one on; the previous
                ' vehicle info also carries the VU generation at 129, so the manual flag is at 130.
                moFullCardNumberAndGeneration = New FullCardNumberAndGeneration(ByteConverter.SubArray(myBuffer, 72, 19))
                moCardExpiryDate = New TimeReal(ByteConverter.SubArray(myBuffer, 91, 4))
                moCardInsertionTime = New TimeReal(ByteConverter.SubArray(myBuffer, 95, 4))
                moVehicleOdometerValueAtInsertion = New OdometerShort(ByteConverter.SubArray(myBuffer, 99, 3))
                moCardSlotNumber = New CardSlotNumber(ByteConverter.SubArray(myBuffer, 102, 1))
                moCardWithdrawalTime = New TimeReal(ByteConverter.SubArray(myBuffer, 103, 4))
                moVehicleOdometerValueAtWithdrawal = New OdometerShort(ByteConverter.SubArray(myBuffer, 107, 3))
                moPreviousVehicleInfo = New PreviousVehicleInfo(ByteConverter.SubArray(myBuffer, 110, 19))
                moManualInputFlag = New ManualInputFlag(ByteConverter.SubArray(myBuffer, 130, 1))
            End If
            ' Reached only from Valid_Data_Set, so an Invalid_Buffer record never becomes
            ' Expanded.
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

''' <summary>
''' Every getter calls Expand first, so reading any single property parses the whole record.
''' </summary>
Public ReadOnly Property CardHolderName() As HolderName
Get
Expand()
            CardHolderName = moCardHolderName
        End Get
    End Property

    ''' <summary>
    ''' Nothing for 129-byte records, because only the 131-byte branch of Expand sets it.
    ''' </summary>
    Public ReadOnly Property FullCardNumberAndGeneration() As FullCardNumberAndGeneration
        Get
            Expand()
            FullCardNumberAndGeneration = moFullCardNumberAndGeneration
        End Get
    End Property

    Public ReadOnly Property FullCardNumber() As FullCardNumber
Get
Expand()
            FullCardNumber = moFullCardNumber
        End Get
    End Property

    Public ReadOnly Property CardExpiryDate() As TimeReal
        Get
            Expand()
            CardExpiryDate = moCardExpiryDate
        End Get
    End Property

    Public ReadOnly Property CardInsertionTime() As TimeReal
Get
Expand()
            CardInsertionTime = moCardInsertionTime
        End Get
    End Property

    Public ReadOnly Property VehicleOdometerValueAtInsertion() As OdometerShort
        Get
            Expand()
            VehicleOdometerValueAtInsertion = moVehicleOdometerValueAtInsertion
        End Get
    End Property

Public ReadOnly Property CardSlotNumber() As CardSlotNumber
Get
Expand()
            CardSlotNumber = moCardSlotNumber
        End Get
    End Property

    Public ReadOnly Property CardWithdrawalTime() As TimeReal
Get
Expand()
            CardWithdrawalTime = moCardWithdrawalTime
        End Get
    End Property

    Public ReadOnly Property VehicleOdometerValueAtWithdrawal() As OdometerShort
        Get
            Expand()
            VehicleOdometerValueAtWithdrawal = moVehicleOdometerValueAtWithdrawal
        End Get
    End Property

    Public ReadOnly Property PreviousVehicleInfo() As PreviousVehicleInfo
Get
Expand()
            PreviousVehicleInfo = moPreviousVehicleInfo
        End Get
    End Property

Public ReadOnly Property ManualInputFlag() As ManualInputFlag
Get
Expand()
            ManualInputFlag = moManualInputFlag
        End Get
    End Property
End Class
