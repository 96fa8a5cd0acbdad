' Parses one calibration record into typed fields. The record is 167 bytes, or 222 when a trailing
' seal block is present. Construction and the Buffer setter only check the length and clear every
' cached field. The fields are cut from the buffer on the first property read, which calls Expand
' and moves the status from Raw to Expanded, so later reads return the same objects. With a Bad
' buffer Expand does nothing, and every property returns Nothing.
Option Strict Off
Option Explicit On

Public Class VuCalibrationRecord
    ''' <summary>
    ''' The array passed in is stored by reference, not copied. Changes the caller makes to it
    ''' before the first property read show up in the parsed fields.
    ''' </summary>
    Private myBuffer() As Byte
    ''' <summary>
    ''' Unknown until a buffer is set, then Raw or Bad, then Expanded after the first property read.
    ''' </summary>
    Private meStatus As Enumerations.Status

    ''' <summary>
    ''' Cached field objects. Each stays Nothing until Expand fills it from myBuffer.
    ''' </summary>
    Private moCalibrationPurpose As CalibrationPurpose
    Private moWorkshopName As Name
    Private moWorkshopAddress As Address
    Private moWorkshopCardNumber As FullCardNumber
    Private moWorkshopCardExpiryDate As TimeReal
    Private moVehicleIdentificationNumber As VehicleIdentificationNumber
    Private moVehicleRegistrationIdentification As VehicleRegistrationIdentification
    Private moWVehicleCharacteristicConstant As WVehicleCharacteristicConstant
    Private moKConstantOfRecordingEquipment As KConstantOfRecordingEquipment
    Private moLTyreCircumference As LTyreCircumference
    Private moTyreSize As TyreSize
    Private moAuthorisedSpeed As Speed
    Private moOldOdometerValue As OdometerShort
    Private moNewOdometerValue As OdometerShort
    Private moOldTimeValue As TimeReal
    Private moNewTimeValue As TimeReal
    Private moNextCalibrationDate As TimeReal
    Private moSealDataVu As SealDataVU

    Public Sub New()
        MyBase.New()
        myBuffer = Nothing
        ' With no buffer the status stays Unknown, which Expand ignores, so every property returns
        ' Nothing.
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

    ''' <summary>
    ''' Buffer must not be Nothing, because its Length is read without a check.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        ' The two accepted lengths are 167, where the record ends after the next-calibration date
        ' (163 + 4), and 222, which adds the 55-byte seal block at 167.
        If Buffer.Length = 167 Or Buffer.Length = 222 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Raw
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Bad
        End If
        ' Clearing the caches keeps a replaced buffer from being shown through objects cut from
        ' the old one. With the status back at Raw, the next read expands again.
        moCalibrationPurpose = Nothing
        moWorkshopName = Nothing
        moWorkshopAddress = Nothing
        moWorkshopCardNumber = Nothing
        moWorkshopCardExpiryDate = Nothing
        moVehicleIdentificationNumber = Nothing
        moVehicleRegistrationIdentification = Nothing
        moWVehicleCharacteristicConstant = Nothing
        moKConstantOfRecordingEquipment = Nothing
        moLTyreCircumference = Nothing
        moTyreSize = Nothing
        moAuthorisedSpeed = Nothing
        moOldOdometerValue = Nothing
        moNewOdometerValue = Nothing
        moOldTimeValue = Nothing
        moNewTimeValue = Nothing
        moNextCalibrationDate = Nothing
        moSealDataVu = Nothing
    End Sub

    Private Sub Expand()
        ' Parsing runs once per buffer, because Raw is the only state that parses and the last
        ' step sets Expanded.
        If meStatus = Enumerations.Status.Raw Then
            ' The offsets are contiguous: each field starts where the previous one ends. For
            ' example, the name starts at 1 and is 36 bytes, so the address starts at 1 + 36 = 37.
            ' The address is 36 bytes, so the card number starts at 37 + 36 = 73, and its 18 bytes
            ' put the expiry date at 73 + 18 = 91.
            moCalibrationPurpose = New CalibrationPurpose(ByteConverter.SubArray(myBuffer, 0, 1))
            moWorkshopName = New Name(ByteConverter.SubArray(myBuffer, 1, 36))
            moWorkshopAddress = New Address(ByteConverter.SubArray(myBuffer, 37, 36))
            moWorkshopCardNumber = New FullCardNumber(ByteConverter.SubArray(myBuffer, 73, 18))
            moWorkshopCardExpiryDate = New TimeReal(ByteConverter.SubArray(myBuffer, 91, 4))
            moVehicleIdentificationNumber = New VehicleIdentificationNumber(ByteConverter.SubArray(myBuffer, 95, 17))
            ' The chain continues: 95 + 17 = 112 for the registration, then 112 + 15 = 127, where
            ' three 2-byte values follow at 127, 129 and 131.
            moVehicleRegistrationIdentification = New VehicleRegistrationIdentification(ByteConverter.SubArray(myBuffer, 112, 15))
            moWVehicleCharacteristicConstant = New WVehicleCharacteristicConstant(ByteConverter.SubArray(myBuffer, 127, 2))
            moKConstantOfRecordingEquipment = New KConstantOfRecordingEquipment(ByteConverter.SubArray(myBuffer, 129, 2))
            moLTyreCircumference = New LTyreCircumference(ByteConverter.SubArray(myBuffer, 131, 2))
            moTyreSize = New TyreSize(ByteConverter.SubArray(myBuffer, 133, 15))
            ' The speed is the single byte at 148. The two 3-byte odometer values follow at 149
            ' and 152, then three 4-byte times at 155, 159 and 163, ending exactly at 167.
            moAuthorisedSpeed = New Speed(ByteConverter.SubArray(myBuffer, 148, 1))
            moOldOdometerValue = New OdometerShort(ByteConverter.SubArray(myBuffer, 149, 3))
            moNewOdometerValue = New OdometerShort(ByteConverter.SubArray(myBuffer, 152, 3))
            moOldTimeValue = New TimeReal(ByteConverter.SubArray(myBuffer, 155, 4))
            moNewTimeValue = New TimeReal(ByteConverter.SubArray(myBuffer, 159, 4))
            moNextCalibrationDate = New TimeReal(ByteConverter.SubArray(myBuffer, 163, 4))
            ' The seal block is read only from the 222-byte form. For a 167-byte record,
            ' SealDataVU stays Nothing even after expansion.
            If myBuffer.Length = 222 Then
                moSealDataVu = New SealDataVU(ByteConverter.SubArray(myBuffer, 167, 55))
            End If
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    ''' <summary>
    ''' Every getter expands first, so reading any one property parses all fields at once.
    ''' </summary>
    Public ReadOnly Property CalibrationPurpose() As CalibrationPurpose
        Get
            Expand()
            CalibrationPurpose = moCalibrationPurpose
        End Get
    End Property

    Public ReadOnly Property WorkshopName() As Name
        Get
            Expand()
            WorkshopName = moWorkshopName
        End Get
    End Property

    Public ReadOnly Property WorkshopAddress() As Address
        Get
            Expand()
            WorkshopAddress = moWorkshopAddress
        End Get
    End Property

    Public ReadOnly Property WorkshopCardNumber() As FullCardNumber
        Get
            Expand()
            WorkshopCardNumber = moWorkshopCardNumber
        End Get
    End Property

    Public ReadOnly Property WorkshopCardExpiryDate() As TimeReal
        Get
            Expand()
            WorkshopCardExpiryDate = moWorkshopCardExpiryDate
        End Get
    End Property

    Public ReadOnly Property VehicleIdentificationNumber() As VehicleIdentificationNumber
        Get
            Expand()
            VehicleIdentificationNumber = moVehicleIdentificationNumber
        End Get
    End Property

    Public ReadOnly Property VehicleRegistrationIdentification() As VehicleRegistrationIdentification
        Get
            Expand()
            VehicleRegistrationIdentification = moVehicleRegistrationIdentification
        End Get
    End Property

    Public ReadOnly Property WVehicleCharacteristicConstant() As WVehicleCharacteristicConstant
        Get
            Expand()
            WVehicleCharacteristicConstant = moWVehicleCharacteristicConstant
        End Get
    End Property

    Public ReadOnly Property KConstantOfRecordingEquipment() As KConstantOfRecordingEquipment
        Get
            Expand()
            KConstantOfRecordingEquipment = moKConstantOfRecordingEquipment
        End Get
    End Property

    Public ReadOnly Property LTyreCircumference() As LTyreCircumference
        Get
            Expand()
            LTyreCircumference = moLTyreCircumference
        End Get
    End Property

    Public ReadOnly Property TyreSize() As TyreSize
        Get
            Expand()
            TyreSize = moTyreSize
        End Get
    End Property

    Public ReadOnly Property AuthorisedSpeed() As Speed
        Get
            Expand()
            AuthorisedSpeed = moAuthorisedSpeed
        End Get
    End Property

    Public ReadOnly Property OldOdometerValue() As OdometerShort
        Get
            Expand()
            OldOdometerValue = moOldOdometerValue
        End Get
    End Property

    Public ReadOnly Property NewOdometerValue() As OdometerShort
        Get
            Expand()
            NewOdometerValue = moNewOdometerValue
        End Get
    End Property

    Public ReadOnly Property OldTimeValue() As TimeReal
        Get
            Expand()
            OldTimeValue = moOldTimeValue
        End Get
    End Property

    Public ReadOnly Property NewTimeValue() As TimeReal
        Get
            Expand()
            NewTimeValue = moNewTimeValue
        End Get
    End Property

    Public ReadOnly Property NextCalibrationDate() As TimeReal
        Get
            Expand()
            NextCalibrationDate = moNextCalibrationDate
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for a 167-byte record or for a Bad buffer.
    ''' </summary>
    Public ReadOnly Property SealDataVU() As SealDataVU
        Get
            Expand()
            SealDataVU = moSealDataVu
        End Get
    End Property

End Class
