' Decodes the raw bytes of a card download into typed record objects, and only when they are first
' asked for. Setting the buffer, through the constructor or the Buffer property, stores the bytes,
' sets Status and clears the cached records. The first read of any record property calls Expand,
' which walks the buffer block by block. For each block it builds the object for the tag, or
' attaches a signature block to the object built earlier for the same tag. Expand works only while
' Status is Loaded and then moves it to BufferExpanded or BufferError, so a buffer is decoded once
' until a new one is set.
Option Explicit On
Option Strict On
Imports GARTENIA.Strings
Imports GARTENIA.Tacho.Enumerations

''' <summary>
''' A record field stays Nothing until Expand meets a matching block. A card without that file, a
''' card type whose branch stores nothing, or a decode that stopped early all leave the property
''' returning Nothing, so callers must check each result.
''' </summary>
Public Class Card

#Region "Private declarations"
    'Identification tags as defined in 03.58 - A-2
    Private Enum EF As Int32
        ICC = &H2
        IC = &H5
        Extended_Length = &H6
        DIR = &H2F00
        ATR_INFO = &H2F01
        Application_Identification = &H501
        Events_Data = &H502
        Faults_Data = &H503
        Driver_Activity_Data = &H504
        Vehicles_Used = &H505
        Places = &H506
        Current_Usage = &H507
        Control_Activity_Data = &H508
        Card_Download_WC = &H509
        Calibration = &H50A
        Sensor_Installation_Data = &H50B
        Controller_Activity_Data = &H50C
        Company_Activity_Data = &H50D
        Card_Download_DC = &H50E
        Identification = &H520
        Driving_Licence_Info = &H521
        Specific_Contitions = &H522
        Card_Certifcate = &HC100
        CA_Certificate = &HC108
        VehicleUnits_Used = &H523
        GNSS_Places = &H524
        CARD_SIGNCERTIFICATE = &HC101
        LINK_CERTIFICATE = &HC109
    End Enum

    ''' <summary>
    ''' One-byte block kind read from the header. Data and Signature mark first-generation blocks,
    ''' and Data2 and ECCSignature mark second-generation ones. Any Data2 or ECCSignature block
    ''' makes Expand set mbGen2. Byte values outside these four reach the inner Case Else of the tag
    ''' and set BufferError.
    ''' </summary>
    Private Enum ID As Int32
        Data = 0
        Signature = 1
        Data2 = 2
        ECCSignature = 3
    End Enum

    ''' <summary>
    ''' The raw download image exactly as given. It is Nothing after the parameterless constructor
    ''' or after a zero-length array.
    ''' </summary>
    Private myBuffer As Byte()
    ''' <summary>
    ''' Moves from Empty or BufferNotLoaded, or from Loaded after a buffer is set, to BufferExpanded
    ''' or BufferError once Expand has run. Expand acts only on Loaded.
    ''' </summary>
    Private meStatus As Enumerations.Status

    ''' <summary>
    ''' Built from the first data byte of the Application_Identification block. The
    ''' Application_Identification signature branch and both Identification branches read it to pick
    ''' which of the four card-specific fields to fill.
    ''' </summary>
    Private moCardType As EquipmentType = Nothing
    Private moCardIccIdentification As CardIccIdentification = Nothing
    Private moCardChipIdentification As CardChipIdentification = Nothing
    Private moCardCertificate As Certificate = Nothing
    Private moMemberStateCertificate As Certificate = Nothing
    Private moECCCardCertificate As Certificate = Nothing
    Private moECCMemberStateCertificate As Certificate = Nothing
    Private moDriverCardApplicationIdentification As DriverCardApplicationIdentification = Nothing
    Private moWorkshopCardApplicationIdentification As WorkshopCardApplicationIdentification = Nothing
    Private moControlCardApplicationIdentification As ControlCardApplicationIdentification = Nothing
    Private moCompanyCardApplicationIdentification As CompanyCardApplicationIdentification = Nothing
    Private moDriverCardIdentification As DriverCardIdentification = Nothing
    Private moWorkshopCardIdentification As WorkshopCardIdentification = Nothing
    Private moControlCardIdentification As ControlCardIdentification = Nothing
    Private moCompanyCardIdentification As CompanyCardIdentification = Nothing
    Private moLastCardDownload As LastCardDownload = Nothing
    Private moCardDrivingLicenceInformation As CardDrivingLicenceInformation = Nothing
    Private moCardEventData As CardEventData = Nothing
    Private moCardFaultData As CardFaultData = Nothing
    Private moCardDriverActivity As CardDriverActivity = Nothing
    Private moCardVehiclesUsed As CardVehiclesUsed = Nothing
    Private moCardPlaceDailyWorkPeriod As CardPlaceDailyWorkPeriod = Nothing
    ''' <summary>
    ''' Filled from blocks tagged GNSS_Places, not from a tag of the same name.
    ''' </summary>
    Private moGNSSContinuousDriving As GNSSContinuousDriving = Nothing
    Private moGNSSAccumulatedDriving As GNSSAccumulatedDriving = Nothing
    Private moCardCurrentUse As CardCurrentUse = Nothing
    Private moCardControlActivityDataRecord As CardControlActivityDataRecord = Nothing
    Private moSpecificConditions As SpecificConditions = Nothing
    Private moGNSSPlaces As GNSSPlaceRecord = Nothing
    Private moNoOfCalibrationsSinceDownload As NoOfCalibrationsSinceDownload = Nothing
    Private moWorkshopCardCalibrationData As WorkshopCardCalibrationData = Nothing
    Private moSensorInstallationSecData As SensorInstallationSecData = Nothing
    Private moControlCardControlActivityData As ControlCardControlActivityData = Nothing
    Private moCompanyActivityData As CompanyActivityData = Nothing
    Private moCardVehicleUnitsUsed As CardVehicleUnitsUsed = Nothing
    ''' <summary>
    ''' Recomputed by each Expand run: reset to False, then set True by the first Data2 or
    ''' ECCSignature block header.
    ''' </summary>
    Private mbGen2 As Boolean = False
#End Region

#Region "Constructors / Destructor"
    ''' <summary>
    ''' With Status Empty, Expand returns at once and every record property yields Nothing until
    ''' Buffer is assigned.
    ''' </summary>
    Sub New()
        myBuffer = Nothing
        meStatus = Status.Empty
    End Sub

    ''' <summary>
    ''' Same path as assigning the Buffer property. Decoding is deferred until a record property is
    ''' read.
    ''' </summary>
    Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

#End Region

#Region "Public properties"
    ''' <summary>
    ''' Assigning goes through SetBuffer, which replaces the bytes, resets Status and drops the
    ''' previously decoded records, so the next property read decodes the new data.
    ''' </summary>
    Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value() As Byte)
            SetBuffer(Value)
        End Set
    End Property

    ''' <summary>
    ''' Reading does not call Expand, so the value reflects the buffer only after some record
    ''' property has been read. A value set here is overwritten when Expand next runs on a Loaded
    ''' buffer.
    ''' </summary>
    Public Property Generation2() As Boolean
        Get
            Return mbGen2
        End Get
        Set(ByVal Value As Boolean)
            mbGen2 = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading Status does not trigger decoding. It stays Loaded after a buffer is set until a
    ''' record property is first read.
    ''' </summary>
    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property

#End Region

#Region "Private functions"

    ''' <summary>
    ''' Methode setzt aus dem übergebenen Puffer die Struktur-Objekte zusammen. Es wire auch überprüft, ob der Puffer überhaupt üfer Daten verfügt, die dekodiert werden können.
    ''' </summary>
    ''' <param name="Buffer">Datenpuffer, der von der Karte ausgelesen und dekodiert werden muss.</param>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        ' A Nothing argument makes this Length read throw a NullReferenceException. A zero-length
        ' array is stored as Nothing with BufferNotLoaded, so Expand will skip it.
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Status.Loaded
        Else
            myBuffer = Nothing
            meStatus = Status.BufferNotLoaded
        End If
        ' Clearing the decoded records keeps results from an earlier buffer from being returned
        ' for the new one, because Expand only assigns the fields whose tags it finds.
        moCardType = Nothing
        moCardIccIdentification = Nothing
        moCardChipIdentification = Nothing
        moCardCertificate = Nothing
        moMemberStateCertificate = Nothing
        moECCCardCertificate = Nothing
        moECCMemberStateCertificate = Nothing
        moDriverCardApplicationIdentification = Nothing
        moWorkshopCardApplicationIdentification = Nothing
        moControlCardApplicationIdentification = Nothing
        moCompanyCardApplicationIdentification = Nothing
        moDriverCardIdentification = Nothing
        moWorkshopCardIdentification = Nothing
        moControlCardIdentification = Nothing
        moCompanyCardIdentification = Nothing
        moLastCardDownload = Nothing
        moCardDrivingLicenceInformation = Nothing
        moCardEventData = Nothing
        moCardFaultData = Nothing
        moCardDriverActivity = Nothing
        moCardVehiclesUsed = Nothing
        moCardPlaceDailyWorkPeriod = Nothing
        moCardCurrentUse = Nothing
        moCardControlActivityDataRecord = Nothing
        moSpecificConditions = Nothing
        moNoOfCalibrationsSinceDownload = Nothing
        moWorkshopCardCalibrationData = Nothing
        moSensorInstallationSecData = Nothing
        moControlCardControlActivityData = Nothing
        moCompanyActivityData = Nothing
        moCardVehicleUnitsUsed = Nothing
        moGNSSContinuousDriving = Nothing
    End Sub

    Private Sub Expand()

        ' Because Expand always leaves Loaded behind, by promoting to BufferExpanded or setting
        ' BufferError, later property reads skip the scan until SetBuffer sets Loaded again.
        If meStatus = Status.Loaded Then
            Try
                Dim i As Int32
                Dim eTag As EF
                Dim eID As ID
                Dim iLength As Int32
                ' Cleared before scanning so the flag depends only on the headers of the current
                ' buffer.
                mbGen2 = False
                With myBuffer
                    ' i is the read cursor. Each pass advances it by 5 header bytes plus the block
                    ' length. For example, a block at 0 with length 10 puts the next header at 15.
                    i = 0
                    ' Each block is a 5-byte header followed by iLength data bytes. The header
                    ' holds a 2-byte tag, a 1-byte ID and a 2-byte length. The loop stops once
                    ' fewer than two bytes are left, so a single trailing byte is never read as a
                    ' tag.
                    Do Until i >= .Length - 1
                        ' The 2-byte value is cast straight to EF without a membership check, and
                        ' the byte order is the one ByteConverter.ToInt32 applies.
                        eTag = CType(ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i, 2)), EF)
                        i += 2
                        eID = CType(ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i, 1)), ID)
                        i += 1
                        ' MySubArray is used here so a length field cut off by the end of the
                        ' buffer yields the bytes that remain instead of an out-of-range slice.
                        iLength = ByteConverter.ToInt32(MySubArray(myBuffer, i, 2))
                        i += 2
                        ' Tested before the tag is examined, so a second-generation ID marks the
                        ' card as Generation2 even when its tag later ends in BufferError.
                        If eID = ID.Data2 Or eID = ID.ECCSignature Then mbGen2 = True
                        Select Case eTag
                            Case EF.ICC
                                Select Case eID
                                    Case ID.Data, ID.Data2
                                        moCardIccIdentification = New CardIccIdentification(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case ID.Signature, ID.ECCSignature
                                        ' The Signature object is attached to the record built by
                                        ' an earlier Data block. If no such block came first, the
                                        ' field is Nothing and this assignment throws, which the
                                        ' outer Catch turns into BufferError.
                                        moCardIccIdentification.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.IC
                                Select Case eID
                                    Case ID.Data, ID.Data2
                                        moCardChipIdentification = New CardChipIdentification(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case ID.Signature, ID.ECCSignature
                                        moCardChipIdentification.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.Application_Identification
                                Select Case eID
                                    Case ID.Data, ID.Data2
                                        ' Only the first byte decides the card type. The full
                                        ' block, including that byte, is then passed to the
                                        ' matching application identification constructor.
                                        moCardType = New EquipmentType(ByteConverter.SubArray(myBuffer, i, 1)) 'KartenTyp feststellen
                                        ' A card type other than the four listed sets only
                                        ' moCardType, and the application identification fields
                                        ' stay Nothing.
                                        Select Case moCardType.ToInt32
                                            Case Equipment.DriverCard
                                                moDriverCardApplicationIdentification = New DriverCardApplicationIdentification(ByteConverter.SubArray(myBuffer, i, iLength))
                                            Case Equipment.WorkshopCard
                                                moWorkshopCardApplicationIdentification = New WorkshopCardApplicationIdentification(ByteConverter.SubArray(myBuffer, i, iLength))
                                            Case Equipment.ControlCard
                                                moControlCardApplicationIdentification = New ControlCardApplicationIdentification(ByteConverter.SubArray(myBuffer, i, iLength))
                                            Case Equipment.CompanyCard
                                                moCompanyCardApplicationIdentification = New CompanyCardApplicationIdentification(ByteConverter.SubArray(myBuffer, i, iLength))
                                            Case Else
                                                'nothing to do
                                        End Select
                                    Case ID.Signature, ID.ECCSignature
                                        ' Depends on moCardType from an earlier
                                        ' Application_Identification data block. Without that
                                        ' block, moCardType is Nothing, the ToInt32 call throws,
                                        ' and decoding ends with BufferError.
                                        Select Case moCardType.ToInt32
                                            Case Equipment.DriverCard
                                                moDriverCardApplicationIdentification.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                            Case Equipment.WorkshopCard
                                                moWorkshopCardApplicationIdentification.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                            Case Equipment.ControlCard
                                                moControlCardApplicationIdentification.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                            Case Equipment.CompanyCard
                                                moCompanyCardApplicationIdentification.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                            Case Else
                                                'nothing to do
                                        End Select
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.Card_Certifcate
                                Select Case eID
                                    ' Signature blocks for the card certificate are accepted but
                                    ' not decoded; only the cursor moves past them. A Data2 or
                                    ' ECCSignature block under this tag sets BufferError.
                                    Case ID.Signature
                                    Case ID.Data
                                        ' A certificate block of exactly 195 bytes is passed on as
                                        ' 194. Because the cursor advances by the trimmed
                                        ' iLength, the dropped byte is read as the first byte
                                        ' of the next header.
                                        If iLength = 195 Then iLength -= 1
                                        moCardCertificate = New Certificate(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.CA_Certificate
                                Select Case eID
                                    Case ID.Signature
                                    Case ID.Data
                                        ' Same one-byte trim as the card certificate. For example,
                                        ' a 195-byte block is passed as 194 bytes, and the next
                                        ' header is read one byte earlier.
                                        If iLength = 195 Then iLength -= 1
                                        moMemberStateCertificate = New Certificate(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case ID.Data2
                                        ' For the second-generation member state certificate, the
                                        ' trim applies at 206: a 206-byte block is passed as 205
                                        ' bytes.
                                        If iLength = 206 Then iLength -= 1
                                        moECCMemberStateCertificate = New Certificate(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.CARD_SIGNCERTIFICATE
                                Select Case eID
                                    Case ID.Signature
                                    ' The ECC card certificate comes only from Data2 blocks. A
                                    ' first-generation Data block with this tag falls to Case Else
                                    ' and sets BufferError.
                                    Case ID.Data2
                                        moECCCardCertificate = New Certificate(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.LINK_CERTIFICATE
                                Select Case eID
                                    ' Link certificate blocks are skipped without decoding. Only
                                    ' Data and ECCSignature IDs under this tag set BufferError.
                                    Case ID.Signature, ID.Data2
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.Identification
                                Select Case eID
                                    Case ID.Data, ID.Data2
                                        ' Both generations are trimmed at 144: a 144-byte block
                                        ' becomes 143, and the following header starts one byte
                                        ' earlier.
                                        If iLength = 144 Then iLength -= 1
                                        ' The Identification block must come after
                                        ' Application_Identification in the buffer. Otherwise
                                        ' moCardType is Nothing, the call throws, and the Catch
                                        ' sets BufferError.
                                        Select Case moCardType.ToInt32
                                            Case Equipment.DriverCard
                                                moDriverCardIdentification = New DriverCardIdentification(ByteConverter.SubArray(myBuffer, i, iLength))
                                            Case Equipment.WorkshopCard
                                                moWorkshopCardIdentification = New WorkshopCardIdentification(ByteConverter.SubArray(myBuffer, i, iLength))
                                            Case Equipment.ControlCard
                                                moControlCardIdentification = New ControlCardIdentification(ByteConverter.SubArray(myBuffer, i, iLength))
                                            Case Equipment.CompanyCard
                                                moCompanyCardIdentification = New CompanyCardIdentification(ByteConverter.SubArray(myBuffer, i, iLength))
                                            Case Else
                                                'nothing to do
                                        End Select
                                    Case ID.Signature, ID.ECCSignature
                                        Select Case moCardType.ToInt32
                                            Case Equipment.DriverCard
                                                moDriverCardIdentification.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                            Case Equipment.WorkshopCard
                                                moWorkshopCardIdentification.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                            Case Equipment.ControlCard
                                                moControlCardIdentification.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                            Case Equipment.CompanyCard
                                                moCompanyCardIdentification.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                            Case Else
                                                'nothing to do
                                        End Select
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.Card_Download_DC
                                Select Case eID
                                    Case ID.Data, ID.Data2
                                        ' Card_Download_DC data is passed at its declared length
                                        ' with no trimming, into the LastCardDownload record.
                                        moLastCardDownload = New LastCardDownload(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case ID.Signature, ID.ECCSignature
                                        moLastCardDownload.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.Driving_Licence_Info
                                Select Case eID
                                    Case ID.Data, ID.Data2
                                        ' A 54-byte licence block is passed as 53 bytes. Other
                                        ' lengths are passed unchanged.
                                        If iLength = 54 Then iLength -= 1
                                        moCardDrivingLicenceInformation = New CardDrivingLicenceInformation(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case ID.Signature, ID.ECCSignature
                                        moCardDrivingLicenceInformation.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.Events_Data
                                Select Case eID
                                    Case ID.Data, ID.Data2
                                        ' Lengths one above a multiple of 24 lose their last byte.
                                        ' For example, 145 = 6 × 24 + 1 becomes 144, while 144
                                        ' itself is left as is.
                                        If iLength Mod 24 = 1 Then iLength -= 1
                                        moCardEventData = New CardEventData(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case ID.Signature, ID.ECCSignature
                                        moCardEventData.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.Faults_Data
                                Select Case eID
                                    Case ID.Data, ID.Data2
                                        ' Same rule as the event data: for example, a 49-byte
                                        ' fault block is passed as 48 bytes.
                                        If iLength Mod 24 = 1 Then iLength -= 1
                                        moCardFaultData = New CardFaultData(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case ID.Signature, ID.ECCSignature
                                        moCardFaultData.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.Driver_Activity_Data
                                Select Case eID
                                    Case ID.Data
                                        ' Odd lengths are made even: for example, 13773 becomes
                                        ' 13772. MySubArray is used so a length running past the
                                        ' buffer end takes the remaining bytes instead of
                                        ' throwing.
                                        If iLength Mod 2 = 1 Then iLength -= 1
                                        moCardDriverActivity = New CardDriverActivity(MySubArray(myBuffer, i, iLength))
                                    Case ID.Data2
                                        ' The second-generation branch applies the same
                                        ' even-length rule and builds the same record type.
                                        If iLength Mod 2 = 1 Then iLength -= 1
                                        moCardDriverActivity = New CardDriverActivity(MySubArray(myBuffer, i, iLength))
                                    Case ID.Signature
                                        moCardDriverActivity.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case ID.ECCSignature
                                        moCardDriverActivity.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.Vehicles_Used
                                Select Case eID
                                    Case ID.Data
                                        ' The rule counts from 2 bytes in. For example, 96 = 2 + 3
                                        ' × 31 + 1 gives (96 - 2) Mod 31 = 1 and becomes 95.
                                        If (iLength - 2) Mod 31 = 1 Then iLength -= 1
                                        moCardVehiclesUsed = New CardVehiclesUsed(ByteConverter.SubArray(myBuffer, i, iLength))
                                        ' The Generation2 flag on the record is set from this
                                        ' block's ID, independently of the card-level mbGen2.
                                        moCardVehiclesUsed.Generation2 = False
                                    Case ID.Data2
                                        ' The second-generation step is 48. For example, 51 = 2 +
                                        ' 48 + 1 becomes 50.
                                        If (iLength - 2) Mod 48 = 1 Then iLength -= 1
                                        moCardVehiclesUsed = New CardVehiclesUsed(ByteConverter.SubArray(myBuffer, i, iLength))
                                        moCardVehiclesUsed.Generation2 = True
                                    Case ID.Signature
                                        moCardVehiclesUsed.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case ID.ECCSignature
                                        moCardVehiclesUsed.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.Places
                                Select Case eID
                                    Case ID.Data
                                        ' The first-generation rule counts from 1 byte in with
                                        ' step 10. For example, 12 gives (12 - 1) Mod 10 = 1 and
                                        ' becomes 11.
                                        If (iLength - 1) Mod 10 = 1 Then iLength -= 1
                                        moCardPlaceDailyWorkPeriod = New CardPlaceDailyWorkPeriod(ByteConverter.SubArray(myBuffer, i, iLength))
                                        moCardPlaceDailyWorkPeriod.Generation2 = False
                                    Case ID.Data2
                                        ' The second-generation rule counts from 2 bytes in with
                                        ' step 21. For example, 24 gives (24 - 2) Mod 21 = 1 and
                                        ' becomes 23.
                                        If (iLength - 2) Mod 21 = 1 Then iLength -= 1
                                        moCardPlaceDailyWorkPeriod = New CardPlaceDailyWorkPeriod(ByteConverter.SubArray(myBuffer, i, iLength))
                                        moCardPlaceDailyWorkPeriod.Generation2 = True
                                    Case ID.Signature
                                        moCardPlaceDailyWorkPeriod.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case ID.ECCSignature
                                        moCardPlaceDailyWorkPeriod.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.Current_Usage
                                Select Case eID
                                    Case ID.Data, ID.Data2
                                        ' A 20-byte block is passed as 19 bytes, and the next
                                        ' header is read one byte earlier.
                                        If iLength = 20 Then iLength -= 1
                                        moCardCurrentUse = New CardCurrentUse(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case ID.Signature, ID.ECCSignature
                                        moCardCurrentUse.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.Control_Activity_Data
                                Select Case eID
                                    Case ID.Data, ID.Data2
                                        ' A 47-byte block is passed as 46 bytes. Other lengths
                                        ' pass unchanged.
                                        If iLength = 47 Then iLength -= 1
                                        moCardControlActivityDataRecord = New CardControlActivityDataRecord(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case ID.Signature, ID.ECCSignature
                                        moCardControlActivityDataRecord.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.Specific_Contitions
                                Select Case eID
                                    Case ID.Data, ID.Data2
                                        ' A 281-byte block is passed as 280 bytes.
                                        If iLength = 281 Then iLength -= 1
                                        moSpecificConditions = New SpecificConditions(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case ID.Signature, ID.ECCSignature
                                        moSpecificConditions.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.Card_Download_WC
                                Select Case eID
                                    Case ID.Data, ID.Data2
                                        ' Card_Download_WC blocks feed
                                        ' NoOfCalibrationsSinceDownload, untrimmed.
                                        moNoOfCalibrationsSinceDownload = New NoOfCalibrationsSinceDownload(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case ID.Signature, ID.ECCSignature
                                        moNoOfCalibrationsSinceDownload.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.Calibration
                                Select Case eID
                                    Case ID.Data
                                        ' The record's Generation2 flag follows the ID of this
                                        ' block: False for Data, True for Data2.
                                        moWorkshopCardCalibrationData = New WorkshopCardCalibrationData(ByteConverter.SubArray(myBuffer, i, iLength))
                                        moWorkshopCardCalibrationData.Generation2 = False
                                    Case ID.Data2
                                        moWorkshopCardCalibrationData = New WorkshopCardCalibrationData(ByteConverter.SubArray(myBuffer, i, iLength))
                                        moWorkshopCardCalibrationData.Generation2 = True
                                    Case ID.Signature, ID.ECCSignature
                                        moWorkshopCardCalibrationData.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.Sensor_Installation_Data
                                Select Case eID
                                    Case ID.Data, ID.Data2
                                        ' Sensor installation data is stored untrimmed for either
                                        ' generation.
                                        moSensorInstallationSecData = New SensorInstallationSecData(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case ID.Signature, ID.ECCSignature
                                        moSensorInstallationSecData.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.Controller_Activity_Data
                                Select Case eID
                                    Case ID.Data, ID.Data2
                                        ' Controller activity blocks are stored untrimmed for
                                        ' either generation.
                                        moControlCardControlActivityData = New ControlCardControlActivityData(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case ID.Signature, ID.ECCSignature
                                        moControlCardControlActivityData.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.Company_Activity_Data
                                Select Case eID
                                    Case ID.Data, ID.Data2
                                        ' Company activity blocks are stored untrimmed for either
                                        ' generation.
                                        moCompanyActivityData = New CompanyActivityData(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case ID.Signature, ID.ECCSignature
                                        moCompanyActivityData.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.VehicleUnits_Used
                                Select Case eID
                                    ' Only second-generation IDs are accepted under this tag. Data
                                    ' or Signature blocks set BufferError.
                                    Case ID.Data2
                                        ' For example, 13 gives (13 - 2) Mod 10 = 1 and becomes
                                        ' 12.
                                        If (iLength - 2) Mod 10 = 1 Then iLength -= 1
                                        moCardVehicleUnitsUsed = New CardVehicleUnitsUsed(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case ID.ECCSignature
                                        moCardVehicleUnitsUsed.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case EF.GNSS_Places
                                Select Case eID
                                    ' GNSS_Places data fills moGNSSContinuousDriving. For example,
                                    ' 21 = 2 + 18 + 1 becomes 20. As with VehicleUnits_Used,
                                    ' first-generation IDs set BufferError.
                                    Case ID.Data2
                                        If (iLength - 2) Mod 18 = 1 Then iLength -= 1
                                        moGNSSContinuousDriving = New GNSSContinuousDriving(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case ID.ECCSignature
                                        moGNSSContinuousDriving.Signature = New Signature(ByteConverter.SubArray(myBuffer, i, iLength))
                                    Case Else
                                        meStatus = Status.BufferError
                                End Select
                            Case Else
                                ' An unhandled tag marks the decode as failed, but the loop
                                ' continues past the block using its declared length. Later blocks
                                ' are still decoded and the final status stays BufferError.
                                meStatus = Status.BufferError
                        End Select
                        ' The cursor advances by iLength after any trimming above. A trimmed
                        ' block therefore moves the next header one byte earlier. If iLength
                        ' overruns the buffer, i passes the end and the loop stops.
                        i += iLength
                    Loop
                End With
            Catch ex As Exception
                ' Any exception, such as an out-of-range slice or a signature with no record
                ' before it, ends the scan. Records already built stay in their fields and are
                ' still returned by the properties.
                meStatus = Status.BufferError
            End Try
            ' Only a run that stayed Loaded is promoted. A BufferError set anywhere above persists
            ' until a new buffer is assigned.
            If meStatus = Status.Loaded Then meStatus = Status.BufferExpanded
        End If
    End Sub

    ''' <summary>
    ''' Returns the requested slice or, if that throws, the bytes from Index to the end. For
    ''' example, with a 100-byte buffer, Index 90 and Length 20, it returns 10 bytes. When Index is
    ''' at or past the end, l is zero or negative, and any exception from the fallback call
    ''' propagates to Expand's Catch.
    ''' </summary>
    Private Function MySubArray(ByVal Buffer() As Byte, ByVal Index As Integer, ByVal Length As Integer) As Byte()
        Try
            Return ByteConverter.SubArray(Buffer, Index, Length)
        Catch ex As Exception
            Dim l As Integer = Buffer.Length - Index
            Return ByteConverter.SubArray(Buffer, Index, l)
        End Try
    End Function

#End Region

#Region "Public properties"

    ''' <summary>
    ''' Gets the card holders type.
    ''' </summary>
    Public ReadOnly Property CardType() As EquipmentType
        Get
            ' Each getter calls Expand first, so the first read of any property decodes the whole
            ' buffer and later reads return the cached fields.
            Expand()
            Return moCardType
        End Get
    End Property

    ''' <summary>
    ''' File containing data specifying the card issuer's identification data.
    ''' </summary>
    Public ReadOnly Property CardIccIdentification() As CardIccIdentification
        Get
            Expand()
            ' Holds only what an ICC-tagged Data or Data2 block provided. A signature attached to
            ' it comes from a later block with the same tag.
            Return moCardIccIdentification
        End Get
    End Property

    ''' <summary>
    ''' File containing general data specifying the card's physical characteristics.
    ''' </summary>
    Public ReadOnly Property CardChipIdentification() As CardChipIdentification
        Get
            Expand()
            ' Built from IC-tagged blocks. It stays Nothing if the scan stopped before reaching
            ' them.
            Return moCardChipIdentification
        End Get
    End Property

    ''' <summary>
    ''' File containing the certificate of the public key of the card it authenticates. 
    ''' </summary>
    Public ReadOnly Property CardCertificate() As Certificate
        Get
            Expand()
            ' Comes only from a first-generation Data block of the card certificate tag, after the
            ' 195-byte trim.
            Return moCardCertificate
        End Get
    End Property

    ''' <summary>
    ''' File containing the certificate of the public key of the member state authority that issued the card.
    ''' </summary>
    Public ReadOnly Property MemberStateCertificate() As Certificate
        Get
            Expand()
            ' Filled by a CA_Certificate Data block. The second-generation variant goes to
            ' ECCMemberStateCertificate instead.
            Return moMemberStateCertificate
        End Get
    End Property

    Public ReadOnly Property ECCCardCertificate() As Certificate
        Get
            Expand()
            ' Filled only by a Data2 block tagged CARD_SIGNCERTIFICATE.
            Return moECCCardCertificate
        End Get
    End Property

    Public ReadOnly Property ECCMemberStateCertificate() As Certificate
        Get
            Expand()
            ' Filled only by a Data2 block tagged CA_Certificate, after the 206-byte trim.
            Return moECCMemberStateCertificate
        End Get
    End Property

    ''' <summary>
    ''' File containing data describing the application including infomations on card validity.
    ''' </summary>
    Public ReadOnly Property DriverCardApplicationIdentification() As DriverCardApplicationIdentification
        Get
            Expand()
            ' Set only when the card type byte selects the driver branch. For other card types
            ' this stays Nothing.
            Return moDriverCardApplicationIdentification
        End Get
    End Property

    ''' <summary>
    ''' File containing data describing the application including infomations on card validity.
    ''' </summary>
    Public ReadOnly Property WorkshopCardApplicationIdentification() As WorkshopCardApplicationIdentification
        Get
            Expand()
            ' Non-Nothing only when the card type byte selected the workshop branch.
            Return moWorkshopCardApplicationIdentification
        End Get
    End Property

    ''' <summary>
    ''' File containing data describing the application including infomations on card validity.
    ''' </summary>
    Public ReadOnly Property ControlCardApplicationIdentification() As ControlCardApplicationIdentification
        Get
            Expand()
            ' Non-Nothing only when the card type byte selected the control branch.
            Return moControlCardApplicationIdentification
        End Get
    End Property

    ''' <summary>
    ''' File containing data describing the application including infomations on card validity.
    ''' </summary>
    Public ReadOnly Property CompanyCardApplicationIdentification() As CompanyCardApplicationIdentification
        Get
            Expand()
            ' Non-Nothing only when the card type byte selected the company branch.
            Return moCompanyCardApplicationIdentification
        End Get
    End Property

    ''' <summary>
    ''' File containing personal informations on the driver holding the card.
    ''' </summary>
    Public ReadOnly Property DriverCardIdentification() As DriverCardIdentification
        Get
            Expand()
            ' Requires the Identification block to follow Application_Identification with a driver
            ' card type.
            Return moDriverCardIdentification
        End Get
    End Property

    ''' <summary>
    ''' File containing personal informations on the driver holding the card.
    ''' </summary>
    Public ReadOnly Property WorkshopCardIdentification() As WorkshopCardIdentification
        Get
            Expand()
            ' Filled from the Identification block when the card type is workshop.
            Return moWorkshopCardIdentification
        End Get
    End Property

    ''' <summary>
    ''' File containing personal informations on the driver holding the card.
    ''' </summary>
    Public ReadOnly Property ControlCardIdentification() As ControlCardIdentification
        Get
            Expand()
            ' Filled from the Identification block when the card type is control.
            Return moControlCardIdentification
        End Get
    End Property

    ''' <summary>
    ''' File containing personal informations on the driver holding the card.
    ''' </summary>
    Public ReadOnly Property CompanyCardIdentification() As CompanyCardIdentification
        Get
            Expand()
            ' Filled from the Identification block when the card type is company.
            Return moCompanyCardIdentification
        End Get
    End Property

    ''' <summary>
    ''' Date and time of the last card download.
    ''' </summary>
    Public ReadOnly Property LastCardDownload() As LastCardDownload
        Get
            Expand()
            ' Decoded from Card_Download_DC blocks.
            Return moLastCardDownload
        End Get
    End Property

    ''' <summary>
    ''' File containing data specifying driving licence informations of the driver. 
    ''' </summary>
    Public ReadOnly Property CardDrivingLicenceInformation() As CardDrivingLicenceInformation
        Get
            Expand()
            ' Returns the record built after the 54-byte trim, if a licence block was present.
            Return moCardDrivingLicenceInformation
        End Get
    End Property

    ''' <summary>
    ''' File containing data about driver and co-driver card events. 
    ''' </summary>
    Public ReadOnly Property CardEventData() As CardEventData
        Get
            Expand()
            ' Returns the record built from Events_Data after the 24-step trim.
            Return moCardEventData
        End Get
    End Property

    ''' <summary>
    ''' File containing data about driver and co-driver card faults.
    ''' </summary>
    Public ReadOnly Property CardFaultData() As CardFaultData
        Get
            Expand()
            ' Returns the record built from Faults_Data after the 24-step trim.
            Return moCardFaultData
        End Get
    End Property

    ''' <summary>
    ''' File recording the days during which the driver has inserted the card.
    ''' </summary>
    Public ReadOnly Property CardDriverActivity() As CardDriverActivity
        Get
            Expand()
            ' The only record whose data slice is taken with MySubArray, so it may hold fewer
            ' bytes than the header declared.
            Return moCardDriverActivity
        End Get
    End Property

    ''' <summary>
    ''' Information on up to the 200 most recently used vehicles.
    ''' </summary>
    Public ReadOnly Property CardVehiclesUsed() As CardVehiclesUsed
        Get
            Expand()
            ' Its Generation2 flag tells which trimming rule and layout were applied.
            Return moCardVehiclesUsed
        End Get
    End Property

    ''' <summary>
    ''' Information on where the driver started/ended his daily work or rest periods.
    ''' </summary>
    Public ReadOnly Property CardPlaceDailyWorkPeriod() As CardPlaceDailyWorkPeriod
        Get
            Expand()
            ' Its Generation2 flag records whether the 10-step or 21-step trim was used.
            Return moCardPlaceDailyWorkPeriod
        End Get
    End Property

    ''' <summary>
    ''' Information on beginning of the current or last daily working period. 
    ''' </summary>
    Public ReadOnly Property CardCurrentUse() As CardCurrentUse
        Get
            Expand()
            ' Decoded from Current_Usage blocks after the 20-byte trim.
            Return moCardCurrentUse
        End Get
    End Property

    ''' <summary>
    ''' File recording insertion/withdrawal of control cards.
    ''' </summary>
    Public ReadOnly Property CardControlActivityDataRecord() As CardControlActivityDataRecord
        Get
            Expand()
            ' Decoded from Control_Activity_Data blocks after the 47-byte trim.
            Return moCardControlActivityDataRecord
        End Get
    End Property

    ''' <summary>
    ''' File recording infos about the conditions of the time of the last insertions. 
    ''' </summary>
    Public ReadOnly Property SpecificConditions() As SpecificConditions
        Get
            Expand()
            ' Decoded from Specific_Contitions blocks after the 281-byte trim.
            Return moSpecificConditions
        End Get
    End Property

    ''' <summary>
    ''' The number of calibrations since download data identifier.
    ''' </summary>
    Public ReadOnly Property NoOfCalibrationsSinceDownload() As NoOfCalibrationsSinceDownload
        Get
            Expand()
            ' Decoded from Card_Download_WC blocks.
            Return moNoOfCalibrationsSinceDownload
        End Get
    End Property

    ''' <summary>
    ''' File containing data about workshop card calibrations.
    ''' </summary>
    Public ReadOnly Property WorkshopCardCalibrationData() As WorkshopCardCalibrationData
        Get
            Expand()
            ' Decoded from Calibration blocks, with the record's Generation2 flag taken from the
            ' block ID.
            Return moWorkshopCardCalibrationData
        End Get
    End Property

    ''' <summary>
    ''' File containing data about the sensor installation.
    ''' </summary>
    Public ReadOnly Property SensorInstallationSecData() As SensorInstallationSecData
        Get
            Expand()
            ' Decoded from Sensor_Installation_Data blocks.
            Return moSensorInstallationSecData
        End Get
    End Property

    ''' <summary>
    ''' File recording insertion/withdrawal of control cards.
    ''' </summary>
    Public ReadOnly Property ControlCardControlActivityData() As ControlCardControlActivityData
        Get
            Expand()
            ' Decoded from Controller_Activity_Data blocks.
            Return moControlCardControlActivityData
        End Get
    End Property

    ''' <summary>
    ''' File containing data of the last actions taken by the company.
    ''' </summary>
    Public ReadOnly Property CompanyActivityData() As CompanyActivityData
        Get
            Expand()
            ' Decoded from Company_Activity_Data blocks.
            Return moCompanyActivityData
        End Get
    End Property

    ''' <summary>
    ''' Information on the last used vehicle units.
    ''' </summary>
    Public ReadOnly Property CardVehicleUnitsUsed() As CardVehicleUnitsUsed
        Get
            Expand()
            ' Present only for buffers carrying a Data2 VehicleUnits_Used block.
            Return moCardVehicleUnitsUsed
        End Get
    End Property

    ''' <summary>
    ''' Calls Expand like every other getter before returning the field.
    ''' </summary>
    Public ReadOnly Property GNSSAccumulatedDriving As GNSSAccumulatedDriving
        Get
            Expand()
            Return moGNSSAccumulatedDriving
        End Get
    End Property

    ''' <summary>
    ''' Returns the record that Expand builds from GNSS_Places blocks, present only for
    ''' second-generation data.
    ''' </summary>
    Public ReadOnly Property GNSSContinuousDriving As GNSSContinuousDriving
        Get
            Expand()
            Return moGNSSContinuousDriving
        End Get
    End Property
#End Region


End Class
