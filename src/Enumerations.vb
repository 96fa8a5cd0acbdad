''' <summary>
''' The enumerations shared by every record class. A Module, so that Status, Enumerations.Status,
''' Tacho.Status and GARTENIA.Tacho.Enumerations.Status all name the same type.
''' </summary>
Public Module Enumerations

  ''' <summary>
  ''' State of a record. 0: nothing yet; below 0: a rejected buffer or a failed parse; above 0:
  ''' accepted or decoded data, and the results of a signature check.
  ''' </summary>
  Public Enum Status As Integer
    ' Nothing yet
    Unknown = 0
    Null = 0
    Empty = 0
    Unset = 0
    None = 0
    Undefined = 0
    NotSet = 0
    not_set = 0
    StatusNULL = 0
    Null_Byte_Array = 0

    ' Rejected buffer or failed parse
    Invalid = -1
    BufferError = -2
    InvalidLength = -3
    LengthError = -4
    InvalidBuffer = -5
    Invalid_Buffer = -6
    Error_BufferLength = -7
    ErrorInitial = -8
    ParseError = -9
    ExpandError = -10
    Validation_Error = -11
    Error_CorruptData = -12
    ErrorUnknownFormat = -13
    Bad = -14
    Failed = -15
    StatusMissing = -16
    BufferNotLoaded = -17
    NotValid = -18

    ' Accepted or decoded data
    Unchecked = 1
    Raw = 2
    Init = 3
    [Set] = 4
    IsSet = 5
    SetBuffer = 6
    Parsed = 7
    Expand = 8
    Expanded = 9
    Expandet = 10
    StatusExpanded = 11
    [Partial] = 12
    Parital = 13
    Valid = 14
    Valid_Data_Set = 15
    StatusOK = 16
    OK = 17
    Initialized = 18
    Loaded = 19
    BufferExpanded = 20
    TrepOK = 21
    VUTrepsOK = 22
    DataAvailable = 23

    ' Signature results
    NoSignature = 101
    SignatureMissing = 102
    Unsigned = 103
    ErrorNoSignature = 104
    Verify_No_Signature_Exists = 105
    Check_SignatureNotAvailable = 106
    NotCheckable = 107
    Verified = 111
    SignatureOK = 112
    CheckOK = 113
    Signed = 114
    Checked = 115
    Signature_Successfully_Verified = 116
    SignCheckOK = 117
    Check_SuccessOK = 118
    SignatureValid = 119
    VerifyError = 121
    SignatureInvalid = 122
    SignatureFault = 123
    CheckFailed = 124
    Tampered = 125
    Signature_Error = 126
    SignCheckError = 127
    ErrorInvalidSignature = 128
    Check_ErrorSignatureInvalid = 129
    SignatureNotValid = 130
  End Enum

  ''' <summary>
  ''' The block id that follows &amp;H76 in a vehicle-unit download.
  ''' </summary>
  Public Enum DigitalTREP As Byte
    TrepID_Overview = 1
    TrepID_Activities = 2
    TrepID_EventsFaults = 3
    TrepID_DetailedSpeed = 4
    TrepID_TechnicalData = 5
    VuTransferRecord = 2
    VU_1_BlackBox = 3
    DetailedSpeedGen1 = 4
    TechnicalDataGen1 = 5

    TrepID_VuVehicleSpeedHistogram = &H11
    TrepID_VuQuarterSpeed = &H12
    TrepID_VuEngineSpeedHistogram = &H13
    TrepID_VuD1D2Status = &H14
    TrepID_VuLastCardDownload = &H15
    TrepID_VuPowerSupplyInterruptionRecord = &H16
    TrepID_VuExtraOdometer = &H17
    TrepID_VuExtraSpeed = &H18

    TrepID_Overview2 = &H21
    TrepID_Activities2 = &H22
    TrepID_EventsFaults2 = &H23
    TrepID_DetailedSpeed2 = &H24
    TrepID_TechnicalData2 = &H25
    VuCompanyLocksData = &H21
    VuCardIWData = &H22
    VU_2ndGen_Activities = &H22
    VU_2ndGen = &H23
    ControlCardBorder = &H23
    DetailedSpeed = &H24
    DetailedSpeedGen2 = &H24
    TechnicalData = &H25
  End Enum

  ''' <summary>
  ''' The type byte at the head of a second-generation record array (Annex 1C, Appendix 1).
  ''' </summary>
  Public Enum RecordType As Byte
    VuActivityDailyData = &H1
    CardSlots = &H2
    TimeReal = &H3
    Certificate = &H4
    EF_Km_Driver = &H5
    EF_Date_Of_Day_Downloaded = &H6
    Signature = &H8
    Sign = &H8
    VuSignature = &H8
    VuSpecificConditionData = &H9
    VIN = &HA
    VRN = &HB
    VuCalibrationData = &HC
    VuCardIWData = &HD
    Certificate1 = &HF
    VuCompanyLocklist = &H10
    VuControlAvtivity = &H11
    DetailedSpeedData = &H12
    VuDownloadablePeriod = &H13
    VuDownloadActivityData = &H14
    EventsCV = &H15
    VuGNSSCDData = &H16
    FaultsCV = &H18
    VUIdentification = &H19
    OverSpeedingControlCV = &H1A
    OverSpeedEventsCV = &H1B
    VuPlaceDailyWorkPeriodData = &H1C
    TimeAdjustmentCV = &H1E
    SensorPaired = &H20
    SensorExternalGNSSCooped = &H21
    ExtendedCV = &HF1
    VuCalibrationChecking = &HF2
    DeviceRelatedData = &HF3
    SimpleCibrationData = &HF4
    ServDescrByte = &HF5
  End Enum

End Module
