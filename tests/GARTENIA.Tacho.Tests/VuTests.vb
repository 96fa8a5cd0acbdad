''' <summary>
''' Vehicle-unit downloads read through Container: the first-generation blocks 76 01 to 05 with an
''' additional and an unknown block, the second-generation record arrays of 76 21 to 25, and the
''' error paths of the walk over them. No byte of the data is 76, so a tag is only ever found where
''' a block starts.
''' </summary>
Public Class VuTests

  ' Two days apart by exactly one day: 2020-09-13 12:26:40 and 2020-09-14 12:26:40 UTC.
  Private Const T1 As Long = &H5F5E1000
  Private Const T2 As Long = &H5F5F6180
  Private Const VIN As String = "WDB9066351S123456"
  Private Const Driver As String = "D000000123456789"
  Private Const CoDriver As String = "D000000987654321"

  Private Shared Function T(ByVal Value As Long) As Byte()
    Return BigEndian(Value, 4)
  End Function

  Private Shared Function Utc(ByVal Value As Long) As DateTime
    Return DateTime.UnixEpoch.AddSeconds(Value)
  End Function

  ''' <summary>FullCardNumber (type 1, nation 0D, 16 characters), with the generation byte 2 when Gen2.</summary>
  Private Shared Function Cn(ByVal Number As String, ByVal Gen2 As Boolean) As Byte()
    Return Join(Hex("01 0D"), Text(Number, 16), If(Gen2, Hex("02"), Hex("")))
  End Function

  ''' <summary>Name: code page 1 and 35 characters.</summary>
  Private Shared Function Nm(ByVal Value As String) As Byte()
    Return Join(Hex("01"), Text(Value, 35))
  End Function

  ''' <summary>VehicleRegistrationIdentification: nation 0D, code page 1 and 13 characters.</summary>
  Private Shared Function Vri(ByVal Number As String) As Byte()
    Return Join(Hex("0D 01"), Text(Number, 13))
  End Function

  ''' <summary>ExtendedSerialNumber: serial, March 2021, equipment type 6, manufacturer A1.</summary>
  Private Shared Function Esn(ByVal Serial As Long) As Byte()
    Return Join(BigEndian(Serial, 4), Hex("03 21 06 A1"))
  End Function

  ''' <summary>Second-generation record array: type, record size, number of records, records.</summary>
  Private Shared Function Arr(ByVal Type As Byte, ByVal ParamArray Records As Byte()()) As Byte()
    Return Join(New Byte() {Type}, BigEndian(Records(0).Length, 2), BigEndian(Records.Length, 2), Join(Records))
  End Function

  Private Shared ReadOnly Sig1 As Byte() = Fill(128, &H5A)
  Private Shared ReadOnly Sig2 As Byte() = Arr(8, Fill(64, &H5A))

  ' The records of both generations; Gen2 selects the second-generation layout.

  Private Shared Function Lock(ByVal Gen2 As Boolean) As Byte()
    Return Join(T(T1), T(T2), Nm("Spedition Muster"), Nm("Hauptstr 1"), Cn("C000000123456700", Gen2))
  End Function

  Private Shared Function Control(ByVal Gen2 As Boolean) As Byte()
    Return Join(Hex("02"), T(T2), Cn("K000000123456700", Gen2), T(T1), T(T2))
  End Function

  Private Shared Function CardIW(ByVal Gen2 As Boolean) As Byte()
    ' Slot 1, odometer 1000 to 1100, previous vehicle B-AB 99; Gen2 adds the previous VU's
    ' generation before the manual input flag 1.
    Return Join(Nm("Muster"), Nm("Max"), Cn(Driver, Gen2), T(T2), T(T1), BigEndian(1000, 3), Hex("01"),
                T(T1 + 3600), BigEndian(1100, 3), Vri("B-AB 99"), T(T1 - 3600), If(Gen2, Hex("02"), Hex("")), Hex("01"))
  End Function

  Private Shared Function Gnss() As Byte()
    ' Accuracy 5, latitude 52°31.0', longitude 13°24.0'.
    Return Join(T(T1), Hex("05"), BigEndian(52310, 3), BigEndian(13240, 3))
  End Function

  Private Shared Function Place(ByVal Gen2 As Boolean) As Byte()
    ' Entry type 1, country 0D, region 05, odometer 1000.
    Return Join(Cn(Driver, Gen2), T(T1), Hex("01 0D 05"), BigEndian(1000, 3), If(Gen2, Gnss(), Hex("")))
  End Function

  Private Shared Function Fault(ByVal Gen2 As Boolean) As Byte()
    Return Join(Hex("11 03"), T(T1), T(T2), Cn(Driver, Gen2), Cn(CoDriver, Gen2), Cn(Driver, Gen2), Cn(CoDriver, Gen2),
                If(Gen2, Hex("A1 00 00 01"), Hex("")))
  End Function

  Private Shared Function EventRecord(ByVal Gen2 As Boolean) As Byte()
    Return Join(Hex("05 02"), T(T1), T(T2), Cn(Driver, Gen2), Cn(CoDriver, Gen2), Cn(Driver, Gen2), Cn(CoDriver, Gen2),
                Hex("03"), If(Gen2, Hex("A1 00 00 02"), Hex("")))
  End Function

  Private Shared ReadOnly OverSpeedControl As Byte() = Join(T(T2), T(T1), Hex("04"))

  Private Shared Function OverSpeedEvent(ByVal Gen2 As Boolean) As Byte()
    ' Maximum 110 and average 90 km/h, 2 similar events.
    Return Join(Hex("07 01"), T(T1), T(T2), Hex("6E 5A"), Cn(Driver, Gen2), Hex("02"))
  End Function

  Private Shared Function TimeAdjustment(ByVal Gen2 As Boolean) As Byte()
    Return Join(T(T1), T(T2), Nm("Werkstatt"), Nm("Hauptstr 1"), Cn("W000000123456700", Gen2))
  End Function

  ''' <summary>Detailed speed block: begin time and speeds 50 to 109.</summary>
  Private Shared ReadOnly SpeedBlock As Byte() = Join(T(T1), Enumerable.Range(50, 60).Select(Function(i) CByte(i)).ToArray())

  Private Shared Function VuIdent(ByVal Gen2 As Boolean) As Byte()
    Return Join(Nm("Hersteller"), Nm("Industriestr 5"), Text("PART-4711", 16), Esn(1234567), Text("0312", 4), T(T1), T(T2),
                If(Gen2, Join(Text("e1-84 0001", 16), Hex("02 00")), Text("e1-84", 8)))
  End Function

  Private Shared Function Sensor(ByVal Gen2 As Boolean) As Byte()
    Return Join(Esn(7654321), Text("e1-42", If(Gen2, 16, 8)), T(T1))
  End Function

  Private Shared Function Calibration(ByVal Gen2 As Boolean) As Byte()
    ' Purpose 3, w 8000, k 8000, l 3200, authorised speed 90, odometer 1000 to 1001; Gen2 adds
    ' five seal records.
    Return Join(Hex("03"), Nm("Werkstatt"), Nm("Hauptstr 1"), Cn("W000000123456700", False), T(T2), Text(VIN, 17),
                Vri("B-XY 123"), BigEndian(8000, 2), BigEndian(8000, 2), BigEndian(3200, 2), Text("315/70R22.5", 15),
                Hex("5A"), BigEndian(1000, 3), BigEndian(1001, 3), T(T1), T(T1), T(T2), If(Gen2, Fill(55, 1), Hex("")))
  End Function

  ' First-generation blocks: fixed fields, counts and a 128-byte signature.

  Private Shared Function Overview1() As Byte()
    Return Join(Hex("76 01"), Fill(194, 1), Fill(194, 2), Text(VIN, 17), Vri("B-XY 123"), T(T2), T(T1), T(T2), Hex("21"),
                T(T1), Cn(Driver, False), Nm("Werkstatt"), Hex("01"), Lock(False), Hex("01"), Control(False), Sig1)
  End Function

  Private Shared Function Activity1(ByVal Day As Long, ByVal Km As Integer) As Byte()
    ' Two activity changes: break at 00:00 and driving at 08:00 (19 E0).
    Return Join(Hex("76 02"), T(Day), BigEndian(Km, 3), BigEndian(1, 2), CardIW(False), BigEndian(2, 2), Hex("00 00 19 E0"),
                Hex("01"), Place(False), BigEndian(1, 2), T(Day + 3600), Hex("01"), Sig1)
  End Function

  Private Shared Function Events1() As Byte()
    Return Join(Hex("76 03"), Hex("01"), Fault(False), Hex("01"), EventRecord(False), OverSpeedControl,
                Hex("01"), OverSpeedEvent(False), Hex("01"), TimeAdjustment(False), Sig1)
  End Function

  Private Shared Function Technical1() As Byte()
    Return Join(Hex("76 05"), VuIdent(False), Sensor(False), Hex("01"), Calibration(False), Sig1)
  End Function

  ' Second-generation blocks: record arrays closed by a signature array.

  Private Shared Function Overview2(ByVal WithRegistration As Boolean) As Byte()
    Return Join(Hex("76 21"), Arr(4, Fill(204, 1)), Arr(&HF, Fill(204, 2)), Arr(&HA, Text(VIN, 17)),
                If(WithRegistration, Arr(&HB, Vri("B-XY 123")), Hex("")), Arr(3, T(T2)), Arr(&H13, Join(T(T1), T(T2))),
                Arr(2, Hex("21")), Arr(&H14, Join(T(T1), Cn(Driver, True), Nm("Werkstatt"))), Arr(&H10, Lock(True)),
                Arr(&H11, Control(True)), Sig2)
  End Function

  Private Shared Function Activity2(ByVal Day As Long, ByVal Km As Integer) As Byte()
    Dim aGnss As Byte() = Join(T(T1), Cn(Driver, True), Cn(CoDriver, True), Gnss(), BigEndian(1050, 3))
    Return Join(Hex("76 22"), Arr(6, T(Day)), Arr(5, BigEndian(Km, 3)), Arr(&HD, CardIW(True)),
                Arr(1, Hex("00 00"), Hex("19 E0")), Arr(&H1C, Place(True)), Arr(&H16, aGnss),
                Arr(9, Join(T(Day + 3600), Hex("01"))), Sig2)
  End Function

  Private Shared Function Events2() As Byte()
    Return Join(Hex("76 23"), Arr(&H18, Fault(True)), Arr(&H15, EventRecord(True)), Arr(&H1A, OverSpeedControl),
                Arr(&H1B, OverSpeedEvent(True)), Arr(&H1E, TimeAdjustment(True)), Sig2)
  End Function

  Private Shared Function Technical2(ByVal ParamArray Extra As Byte()()) As Byte()
    Return Join(Hex("76 25"), Arr(&H19, VuIdent(True)), Arr(&H20, Sensor(True)),
                Arr(&H21, Join(Esn(555), Text("e1-55", 16), T(T2))), Arr(&HC, Calibration(True)), Join(Extra), Sig2)
  End Function

  ''' <summary>Additional block D1/D2 status: one record, status 1 at T1.</summary>
  Private Shared ReadOnly D1D2 As Byte() = Join(Hex("76 14"), BigEndian(1, 2), Hex("01"), T(T1))

  <Fact>
  Public Sub FirstGenerationDownloadIsReadDownToItsRecords()
    Dim aOverview As Byte() = Overview1()
    Dim aBlocks As Byte()() = {aOverview, Activity1(T1, 4000), Activity1(T2, 4500), Events1(),
                               Join(Hex("76 04"), BigEndian(1, 2), SpeedBlock, Sig1), Technical1(), D1D2, Hex("76 16 00 00")}
    ' The overview comes behind a 4-byte length prefix, so Container finds 76 01 at byte 4.
    Dim oVu As VU = New Container(Join(BigEndian(aOverview.Length, 4), Join(aBlocks))).VU
    Assert.False(oVu.Generation2)
    Assert.Equal(String.Concat(aBlocks.Select(Function(b) String.Format("Trep{0:X2} Length = {1}", b(1), b.Length) & Environment.NewLine)),
                 oVu.TestTreps())

    Dim oOverview As Overview = oVu.Overview
    Assert.Equal(VIN, oOverview.VehicleIdentificationNumber.ToString())
    Assert.Equal("B-XY 123", oOverview.VehicleRegistrationIdentification.VehicleRegistrationNumber.ToString())
    Assert.Equal(Utc(T2), oOverview.CurrentDateTime.ToDate())
    Assert.Equal(Utc(T1), oOverview.VuDownloadablePeriod.MinDownloadableTime.ToDate())
    Assert.Equal(&H21, oOverview.CardSlotsStatus.ToInt32())
    Assert.Equal(Driver, oOverview.VuDownloadActivityData.FullCardNumber.CardNumber.ToString())
    Assert.Equal("Werkstatt", oOverview.VuDownloadActivityData.CompanyOrWorkshopName.ToString())
    Assert.Equal("Spedition Muster", oOverview.VuCompanyLocksData.VuCompanyLocksRecords(1).CompanyName.ToString())
    Dim oControl As VuControlActivityRecord = oOverview.VuControlActivityData.VuControlActivityRecords(1)
    Assert.Equal(2, oControl.ControlType.ToInt32())
    Assert.Equal(Utc(T2), oControl.DownloadPeriodEndTime.ToDate())

    Assert.Equal(2, oVu.Activities.Count)
    Assert.Equal(Utc(T2), oVu.Activities(2).TimeReal.ToDate())
    Assert.Equal(4500, oVu.Activities(2).OdometerValueMidnight.ToInt32())
    Dim oDay As Activity = oVu.Activities(1)
    Dim oCard As VuCardIWRecord = oDay.VuCardIWData.VuCardIWRecords(1)
    Assert.Equal("Muster", oCard.CardHolderName.HolderSurename.ToString())
    Assert.Equal(1, oCard.CardSlotNumber.ToInt32())
    Assert.Equal(1100, oCard.VehicleOdometerValueAtWithdrawal.ToInt32())
    Assert.Equal("B-AB 99", oCard.PreviousVehicleInfo.VehicleRegistrationIdentification.VehicleRegistrationNumber.ToString())
    Assert.Equal(1, oCard.ManualInputFlag.ToInt32())
    Assert.Equal(2, oDay.VuActivityDailyData.ActivityChangeData.Count)
    Assert.Equal(3, oDay.VuActivityDailyData.ActivityChangeData(2).CurrentActivity.ToInt32())
    Assert.Equal(480, oDay.VuActivityDailyData.ActivityChangeData(2).TimeOfChange.ToInt32())
    Dim oPlace As VuPlaceDailyWorkPeriodRecord = oDay.VuPlaceDailyWorkPeriodData.VuPlaceDailyWorkPeriodRecords(1)
    Assert.Equal(Driver, oPlace.FullCardNumber.CardNumber.ToString())
    Assert.Equal(5, oPlace.PlaceRecord.DailyWorkPeriodRegion.ToInt32())
    Assert.Equal(1000, oPlace.PlaceRecord.VehicleOdometerValue.ToInt32())
    Assert.Equal(Utc(T1 + 3600), oDay.VuSpecificConditionData.SpecificConditionRecords(1).EntryTime.ToDate())

    Dim oEvents As EventsAndFaults = oVu.EventsAndFaults
    Assert.Equal(&H11, oEvents.VuFaultData.VuFaultRecords(1).FaultType.ToInt32())
    Assert.Equal(CoDriver, oEvents.VuFaultData.VuFaultRecords(1).CardNumberCodriverSlotEnd.CardNumber.ToString())
    Assert.Equal(3, oEvents.VuEventData.VuEventRecords(1).SimilarEventsNumber.ToInt32())
    Assert.Equal(4, oEvents.VuOverSpeedingControlData.NumberOfOverspeedSince.ToInt32())
    Assert.Equal(110, oEvents.VuOverSpeedingEventData.VuOverSpeedingEventRecords(1).MaxSpeedValue.ToInt32())
    Assert.Equal(2, oEvents.VuOverSpeedingEventData.VuOverSpeedingEventRecords(1).SimilarEventsNumber.ToInt32())
    Assert.Equal(Utc(T2), oEvents.VuTimeAdjustmentData.VuTimeAdjustmentRecords(1).NewTimeValue.ToDate())
    Assert.Equal("W000000123456700", oEvents.VuTimeAdjustmentData.VuTimeAdjustmentRecords(1).WorkshopCardNumber.CardNumber.ToString())

    Dim oSpeed As VuDetailedSpeedBlock = oVu.DetailedSpeed.VuDetailedSpeedData.VuDetailedSpeedBlocks(1)
    Assert.Equal(Utc(T1), oSpeed.SpeedBlockBeginDate.ToDate())
    Assert.Equal(109, oSpeed.SpeedsPerSecond(59).ToInt32())

    Dim oTechnical As TechnicalData = oVu.TechnicalData
    Assert.Equal("PART-4711", oTechnical.VuIdentification.VuPartNumber.ToString().Trim())
    Assert.Equal(1234567UI, oTechnical.VuIdentification.VuSerialNumber.SerialNumber)
    Assert.Equal("0312", oTechnical.VuIdentification.VuSoftwareIdentification.VuSoftwareVersion.ToString())
    Assert.Equal("e1-84", oTechnical.VuIdentification.VuApprovalNumber.ToString().Trim())
    Assert.Equal(7654321UI, oTechnical.SensorPaired.SensorSerialNumber.SerialNumber)
    Assert.Equal(Utc(T1), oTechnical.SensorPaired.SensorPairingDateFirst.ToDate())
    Dim oCalibration As VuCalibrationRecord = oTechnical.VuCalibrationData.VuCalibrationRecords(1)
    Assert.Equal(3, oCalibration.CalibrationPurpose.ToInt32())
    Assert.Equal("315/70R22.5", oCalibration.TyreSize.ToString().Trim())
    Assert.Equal(1001, oCalibration.NewOdometerValue.ToInt32())
    Assert.Equal(Utc(T2), oCalibration.NextCalibrationDate.ToDate())

    Assert.Equal(1, oVu.VuD1D2Status.VuD1D2StatusRecords(1).D1D2Status.ToInt32())
    Assert.Equal(Utc(T1), oVu.VuD1D2Status.VuD1D2StatusRecords(1).DateTimeOfStateChange.ToDate())
    Assert.Equal(1, oVu.VuUnknownTreps.Count)
    Assert.Equal(Hex("76 16 00 00"), oVu.VuUnknownTreps(1).Buffer)
    Assert.Equal(Enumerations.Status.VUTrepsOK, oVu.Status)
  End Sub

  <Fact>
  Public Sub SecondGenerationDownloadIsReadDownToItsRecords()
    Dim oVu As VU = New Container(Join(Overview2(True), Activity2(T1, 4000), Activity2(T2, 4500), Events2(),
                                       Join(Hex("76 24"), Arr(&H12, SpeedBlock), Sig2), Technical2(), D1D2,
                                       Join(Hex("76 17 00 01"), T(T2), BigEndian(800000, 4)))).VU
    Assert.True(oVu.Generation2)

    Dim oOverview As Overview = oVu.Overview
    Assert.Equal(VIN, oOverview.VehicleIdentificationNumber.ToString())
    Assert.Equal("B-XY 123", oOverview.VehicleRegistrationIdentification.VehicleRegistrationNumber.ToString())
    Assert.Equal(Utc(T2), oOverview.CurrentDateTime.ToDate())
    Assert.Equal(Utc(T2), oOverview.VuDownloadablePeriod.MaxDownloadableTime.ToDate())
    Assert.Equal(&H21, oOverview.CardSlotsStatus.ToInt32())
    Assert.Equal(2, oOverview.VuDownloadActivityData.FullCardNumberAndGeneration.Generation.ToInt32())
    Assert.Equal("Werkstatt", oOverview.VuDownloadActivityData.CompanyOrWorkshopName.ToString())
    Assert.Equal("C000000123456700", oOverview.VuCompanyLocksData.VuCompanyLocksRecords(1).CompanyCardNumberAndGeneration.CardNumber.ToString())
    Assert.Equal(Utc(T2), oOverview.VuControlActivityData.VuControlActivityRecords(1).DownloadPeriodEndTime.ToDate())
    Assert.Equal(Enumerations.Status.TrepOK, oOverview.Status)

    Assert.Equal(2, oVu.Activities.Count)
    Assert.Equal(Utc(T2), oVu.Activities(2).TimeReal.ToDate())
    Assert.Equal(4500, oVu.Activities(2).OdometerValueMidnight.ToInt32())
    Dim oDay As Activity = oVu.Activities(1)
    Dim oCard As VuCardIWRecord = oDay.VuCardIWData.VuCardIWRecords(1)
    Assert.Equal(Driver, oCard.FullCardNumberAndGeneration.CardNumber.ToString())
    Assert.Equal(Utc(T1 + 3600), oCard.CardWithdrawalTime.ToDate())
    Assert.Equal(1100, oCard.VehicleOdometerValueAtWithdrawal.ToInt32())
    Assert.Equal(1, oCard.ManualInputFlag.ToInt32())
    Assert.Equal(2, oDay.VuActivityDailyData.ActivityChangeData.Count)
    Assert.Equal(3, oDay.VuActivityDailyData.ActivityChangeData(2).CurrentActivity.ToInt32())
    Assert.Equal(2, oDay.VuPlaceDailyWorkPeriodData.VuPlaceDailyWorkPeriodRecords(1).FullCardNumberAndGeneration.Generation.ToInt32())
    Dim oPlace As PlaceRecord = oDay.VuPlaceDailyWorkPeriodData.VuPlaceDailyWorkPeriodRecords(1).PlaceRecord
    Assert.Equal(1, oPlace.EntryTypeDailyWorkPeriod.ToInt32())
    Assert.Equal(52310, oPlace.GNSSPlaceRecord.Latitude)
    Dim oGnss As VuGNSSCDRecord = oDay.VuGNSSCDData.VuGNSSCDRecords(1)
    Assert.Equal(CoDriver, oGnss.CardNumberAndGenCodriverSlot.CardNumber.ToString())
    Assert.Equal(13240, oGnss.GNSSPlaceRecord.Longitude)
    Assert.Equal(1050, oGnss.GNSSPlaceRecord.VehicleOdometerValue.ToInt32())
    Assert.Equal(1, oDay.VuSpecificConditionData.SpecificConditionRecords(1).SpecificConditionType.ToInt32())

    Dim oEvents As EventsAndFaults = oVu.EventsAndFaults
    Assert.Equal(CoDriver, oEvents.VuFaultData.VuFaultRecords(1).CardNumberAndGenCodriverSlotEnd.CardNumber.ToString())
    Assert.Equal(&HA1, oEvents.VuFaultData.VuFaultRecords(1).ManufacturerSpecificEventFaultData.Buffer(0))
    Assert.Equal(3, oEvents.VuEventData.VuEventRecords(1).SimilarEventsNumber.ToInt32())
    Assert.Equal(Utc(T2), oEvents.VuOverSpeedingControlData.LastOverspeedControlTime.ToDate())
    Dim oOverSpeed As VuOverSpeedingEventRecord = oEvents.VuOverSpeedingEventData.VuOverSpeedingEventRecords(1)
    Assert.Equal(90, oOverSpeed.AverageSpeedValue.ToInt32())
    Assert.Equal(2, oOverSpeed.CardNumberAndGenDriverSlotBegin.Generation.ToInt32())
    Assert.Equal(2, oOverSpeed.SimilarEventsNumber.ToInt32())
    Assert.Equal("Werkstatt", oEvents.VuTimeAdjustmentData.VuTimeAdjustmentRecords(1).WorkshopName.ToString())
    Assert.Equal(2, oEvents.VuTimeAdjustmentData.VuTimeAdjustmentRecords(1).WorkshopCardNumberAndGeneration.Generation.ToInt32())

    Dim oSpeed As VuDetailedSpeedBlocks = oVu.DetailedSpeed.VuDetailedSpeedData.VuDetailedSpeedBlocks
    Assert.Equal(1, oSpeed.Count)
    Assert.Equal(50, oSpeed(1).SpeedsPerSecond(0).ToInt32())

    Dim oTechnical As TechnicalData = oVu.TechnicalData
    Assert.Equal("e1-84 0001", oTechnical.VuIdentification.VuApprovalNumber.ToString().Trim())
    Assert.Equal(Utc(T2), oTechnical.VuIdentification.VuManufacturingDate.ToDate())
    Assert.Equal(2, oTechnical.VuIdentification.VuGeneration.ToInt32())
    Assert.Equal("e1-42", oTechnical.SensorPaired.SensorApprovalNumber.ToString().Trim())
    Assert.Equal(Utc(T1), oTechnical.SensorPaired.SensorPairingDateFirst.ToDate())
    Assert.Equal(555UI, oTechnical.SensorExternalGNSS.SensorSerialNumber.SerialNumber)
    Assert.Equal(Utc(T2), oTechnical.SensorExternalGNSS.SensorGNSSCouplingDate.ToDate())
    Assert.Equal(1, oTechnical.VuCalibrationData.VuCalibrationRecords.Count)
    Assert.Equal(1001, oTechnical.VuCalibrationData.VuCalibrationRecords(1).NewOdometerValue.ToInt32())

    ' Two additional blocks back to back after the last activity.
    Assert.Equal(Utc(T1), oVu.VuD1D2Status.VuD1D2StatusRecords(1).DateTimeOfStateChange.ToDate())
    Assert.Equal(800000, oVu.VuExtraOdometer.VuOdometerData.VuOdometerRecords(1).OdometerValue.ToInt32())
  End Sub

  <Fact>
  Public Sub ByteOtherThan76AtABlockStartEndsTheWalkKeepingEarlierBlocks()
    Dim aOverview As Byte() = Overview1()
    Dim aActivity As Byte() = Activity1(T1, 4000)
    Dim oVu As VU = New Container(Join(aOverview, aActivity, Hex("55 03 00 00"), Events1())).VU
    Assert.EndsWith(String.Format("Error in data structure. Analysis terminatet at Index = {0}", aOverview.Length + aActivity.Length) & Environment.NewLine,
                    oVu.TestTreps())
    Assert.Equal(VIN, oVu.Overview.VehicleIdentificationNumber.ToString())
    Assert.Equal(Enumerations.Status.ExpandError, oVu.Status)
    Assert.Equal(1, oVu.Activities.Count)
    Assert.Equal(4000, oVu.Activities(1).OdometerValueMidnight.ToInt32())
    Assert.Null(oVu.EventsAndFaults)
  End Sub

  <Fact>
  Public Sub SecondGenerationArrayOfAnotherTypeIsSkipped()
    ' Technical data: the optional calibration-checking array (F2) is stepped over, the absent
    ' F3 and F4 arrays leave the offset where it is, and the signature array is still found.
    ' Overview: without its registration array the arrays after the VIN do not match, so the
    ' block ends in ExpandError with the VIN kept.
    Dim aFile As Byte() = Join(Overview2(False), Technical2(Arr(&HF2, Fill(10, 1))))
    Dim oVu As VU = New Container(aFile).VU
    Dim oTechnical As TechnicalData = oVu.TechnicalData
    Assert.Equal(1001, oTechnical.VuCalibrationData.VuCalibrationRecords(1).NewOdometerValue.ToInt32())
    Assert.Equal(aFile.Length, oTechnical.EndOffset)
    Assert.Equal(Enumerations.Status.Parsed, oTechnical.Status)

    Dim oOverview As Overview = oVu.Overview
    Assert.Equal(VIN, oOverview.VehicleIdentificationNumber.ToString())
    Assert.True(oOverview.VehicleRegistrationIdentification.Status < 0)
    Assert.Equal(Enumerations.Status.BufferError, oOverview.VuDownloadablePeriod.Status)
    Assert.Equal(Enumerations.Status.ExpandError, oOverview.Status)
    Assert.Equal(0, oOverview.EndOffset)

    ' Events: the file has no 76 23 block, so no array is found and the block is corrupt.
    Dim oEvents As EventsAndFaults = oVu.EventsAndFaults
    Assert.Equal(0, oEvents.EndOffset)
    Assert.Equal(Enumerations.Status.Error_CorruptData, oEvents.Status)
  End Sub

  <Fact>
  Public Sub ServiceDescriptionArrayIsTakenWholeFromTheLastCountByte()
    Dim oVu2 As New VU2(Arr(&HF5, Hex("01 02 03"), Hex("04 05 06")))
    Assert.Equal(Hex("02 01 02 03 04 05 06"), oVu2.GetDataFromRecordArray(Enumerations.RecordType.ServDescrByte, 0, True))
  End Sub

  <Fact>
  Public Sub SignedD1D2StatusBlockKeepsItsSignatureOutOfTheRecords()
    Dim oStatus As New VuD1D2Status(Join(D1D2, Sig1))
    Assert.Equal(1, oStatus.VuD1D2StatusRecords.Count)
    Assert.Equal(Sig1, oStatus.Signature.Buffer)
  End Sub

  <Fact>
  Public Sub NewBufferDropsTheUnknownBlocksOfTheOldOne()
    Dim oVu As New VU(Join(Overview1(), Hex("76 16 00 00")))
    Assert.Equal(1, oVu.VuUnknownTreps.Count)
    oVu.Buffer = Join(Overview1(), D1D2)
    Assert.NotNull(oVu.VuD1D2Status)
    Assert.Null(oVu.VuUnknownTreps)
  End Sub

End Class
