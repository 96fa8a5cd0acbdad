''' <summary>
''' Card downloads built block by block (tag, type, length, data) as Annex 1B and 1C lay them
''' out, read through Container and Card as a caller reads them.
''' </summary>
Public Class CardTests

  Private Shared ReadOnly Day1 As New DateTime(2024, 3, 4)
  Private Shared ReadOnly Day2 As New DateTime(2024, 3, 5)

  Private Shared Function Block(ByVal Tag As Integer, ByVal Kind As Integer, ByVal Data As Byte()) As Byte()
    Return Join(BigEndian(Tag, 2), BigEndian(Kind, 1), BigEndian(Data.Length, 2), Data)
  End Function

  Private Shared Function Time(ByVal Value As DateTime) As Byte()
    Return BigEndian(CLng((Value - New DateTime(1970, 1, 1)).TotalSeconds), 4)
  End Function

  Private Shared Function Name36(ByVal Value As String) As Byte()
    Return Join(Hex("01"), Text(Value, 35))
  End Function

  Private Shared Function Vrn(ByVal Value As String) As Byte()
    Return Join(Hex("0D 01"), Text(Value, 13))
  End Function

  Private Shared Function FullCard(ByVal CardType As Integer, ByVal Number As String) As Byte()
    Return Join(BigEndian(CardType, 1), Hex("0D"), Text(Number, 16))
  End Function

  Private Shared Function Serial(ByVal Number As Integer, ByVal EquipmentType As Integer) As Byte()
    Return Join(BigEndian(Number, 4), Hex("03 21"), BigEndian(EquipmentType, 1), Hex("A1"))
  End Function

  Private Shared Function Icc() As Byte()
    Return Join(Hex("00"), Serial(1234567, 1), Text("e1-84", 8), Hex("11"), Fill(5), Fill(2))
  End Function

  Private Shared Function CardIdentification(ByVal Number As String) As Byte()
    Return Join(Hex("0D"), Text(Number, 16), Name36("KBA"), Time(Day1), Time(Day1), Time(New DateTime(2029, 3, 3)))
  End Function

  Private Shared Function EventOrFault(ByVal Kind As Integer, ByVal Begin As DateTime, ByVal Plate As String) As Byte()
    Return Join(BigEndian(Kind, 1), Time(Begin), Time(Begin.AddHours(1)), Vrn(Plate))
  End Function

  Private Shared Function DailyRecord(ByVal Previous As Integer, ByVal Day As DateTime, ByVal Presence As Integer,
                                      ByVal Distance As Integer, ByVal ParamArray Changes As Integer()) As Byte()
    Return Join(BigEndian(Previous, 2), BigEndian(12 + 2 * Changes.Length, 2), Time(Day), BigEndian(Presence, 2),
                BigEndian(Distance, 2), Join(Changes.Select(Function(c) BigEndian(c, 2)).ToArray()))
  End Function

  Private Shared Function Vehicle(ByVal OdometerBegin As Integer, ByVal OdometerEnd As Integer, ByVal Plate As String) As Byte()
    Return Join(BigEndian(OdometerBegin, 3), BigEndian(OdometerEnd, 3), Time(Day1), Time(Day2), Vrn(Plate), Hex("00 42"))
  End Function

  Private Shared Function Place(ByVal Entry As DateTime, ByVal EntryType As Integer, ByVal Odometer As Integer) As Byte()
    Return Join(Time(Entry), BigEndian(EntryType, 1), Hex("0D 01"), BigEndian(Odometer, 3))
  End Function

  Private Shared Function Gnss(ByVal Stamp As DateTime, ByVal Latitude As Integer, ByVal Longitude As Integer) As Byte()
    Return Join(Time(Stamp), Hex("05"), BigEndian(Latitude, 3), BigEndian(Longitude, 3))
  End Function

  ''' <summary>Control, company and card control records share one 46-byte layout.</summary>
  Private Shared Function Activity46(ByVal Kind As Integer, ByVal Stamp As DateTime, ByVal CardNumber As String, ByVal Plate As String) As Byte()
    Return Join(BigEndian(Kind, 1), Time(Stamp), FullCard(1, CardNumber), Vrn(Plate), Time(Day1), Time(Day2))
  End Function

  Private Shared Function Calibration(ByVal Purpose As Integer, ByVal Vin As String, ByVal NewOdometer As Integer) As Byte()
    Return Join(BigEndian(Purpose, 1), Text(Vin, 17), Vrn("B-WS 1"), BigEndian(8000, 2), BigEndian(8000, 2),
                BigEndian(3200, 2), Text("315/80 R22.5", 15), BigEndian(90, 1), BigEndian(100, 3),
                BigEndian(NewOdometer, 3), Time(Day1), Time(Day2), Time(New DateTime(2026, 3, 5)),
                Text("VU-PART-0001", 16), Serial(111, 6), Serial(222, 7))
  End Function

  <Fact>
  Public Sub FirstGenerationDriverCardIsDecoded()
    Dim aCertificate As Byte() = Fill(194, &H5A)
    Dim aOlderDay As Byte() = DailyRecord(0, Day1, &H12, 240, &H0, &H19E0)
    Dim aNewerDay As Byte() = DailyRecord(16, Day2, &H13, 100, &HD258)
    ' The 40-byte cyclic area: the older day starts at 30 and runs on over the end to byte 5.
    Dim aArea As Byte() = Join(aOlderDay.Skip(10).ToArray(), aNewerDay, Fill(10), aOlderDay.Take(10).ToArray())
    Dim aFile As Byte() = Join(
      Block(&H2, 0, Icc()), Block(&H5, 0, Hex("01 02 03 04 AA BB CC DD")),
      Block(&H501, 0, Hex("01 00 02 06 0C 00 28 00 02 02")),
      Block(&HC100, 0, aCertificate), Block(&HC108, 0, aCertificate),
      Block(&H520, 0, Join(CardIdentification("DF00001234567800"), Name36("Mustermann"), Name36("Max"),
                           Hex("19 75 06 30"), Text("de", 2))),
      Block(&H520, 1, Fill(128, 1)),
      Block(&H50E, 0, Time(Day2.AddHours(18))),
      Block(&H521, 0, Join(Name36("Landratsamt"), Hex("0D"), Text("B072RRE2I55", 16))),
      Block(&H502, 0, Join(EventOrFault(&H5, Day1.AddHours(7), "B-AB 1"), EventOrFault(&H2, Day2, "M-CD 2"))),
      Block(&H503, 0, Join(EventOrFault(&H31, Day1, "B-AB 1"), EventOrFault(&H21, Day2.AddHours(9), "M-CD 2"))),
      Block(&H504, 0, Join(BigEndian(30, 2), BigEndian(6, 2), aArea)),
      Block(&H505, 0, Join(BigEndian(0, 2), Vehicle(1000, 1250, "B-AB 1"), Vehicle(500, 900, "M-CD 2"))),
      Block(&H506, 0, Join(Hex("00"), Place(Day2.AddHours(6), 1, 1000), Place(Day1.AddHours(6), 0, 500))),
      Block(&H507, 0, Join(Time(Day2.AddHours(6)), Vrn("B-AB 1"))),
      Block(&H508, 0, Activity46(&H1, Day2.AddHours(11), "D000000123456789", "B-AB 1")),
      Block(&H522, 0, Join(Time(Day2.AddHours(5)), Hex("02"), Time(Day1.AddHours(5)), Hex("01"))))

    Dim oCard As Card = New Container(aFile).Card

    Assert.Equal(Equipment.DriverCard, CType(oCard.CardType.ToInt32(), Equipment))
    Assert.Equal(Status.BufferExpanded, oCard.Status)
    Assert.False(oCard.Generation2)
    Assert.Equal(1234567UI, oCard.CardIccIdentification.CardExtendedSerialNumber.SerialNumber)
    Assert.Equal("01020304", oCard.CardChipIdentification.IcSerialNumber.ToString())
    With oCard.DriverCardApplicationIdentification
      Assert.Equal(40, .ActivityStructureLength.ToInt32())
      Assert.Equal(2, .NoOfCardPlaceRecords.ToInt32())
    End With
    Assert.Equal(aCertificate, oCard.CardCertificate.Buffer)
    Assert.Equal(aCertificate, oCard.MemberStateCertificate.Buffer)
    With oCard.DriverCardIdentification
      Assert.Equal("DF00001234567800", .CardIdentification.CardNumber.ToString())
      Assert.Equal(New DateTime(2029, 3, 3), .CardIdentification.CardExpiryDate.ToDate())
      Assert.Equal("Mustermann", .DriverCardHolderIdentification.CardHolderName.HolderSurename.ToString())
      Assert.Equal("Max", .DriverCardHolderIdentification.CardHolderName.HolderFirstNames.ToString())
      Assert.Equal("de", .DriverCardHolderIdentification.CardHolderPreferredLanguage.ToCode)
    End With
    Assert.Equal(Day2.AddHours(18), oCard.LastCardDownload.LastCardDownload.ToDate())
    Assert.Equal("Landratsamt", oCard.CardDrivingLicenceInformation.DrivingLicenceIssuingAuthority.ToString())
    Assert.Equal("B072RRE2I55", oCard.CardDrivingLicenceInformation.DrivingLicenceNumber.ToString().TrimEnd())

    With oCard.CardEventData.CardEventRecords
      Assert.Equal(2, .Count)
      Assert.Equal(&H5, .Item(1).EventType.ToInt32())
      Assert.Equal(Day1.AddHours(8), .Item(1).EventEndTime.ToDate())
      Assert.Equal("M-CD 2", .Item(2).EventVehicleRegistration.VehicleRegistrationNumber.ToString())
    End With
    With oCard.CardFaultData.CardFaultRecords
      Assert.Equal(&H21, .Item(2).FaultType.ToInt32())
      Assert.Equal(Day2.AddHours(9), .Item(2).FaultBeginTime.ToDate())
    End With

    ' The days come oldest first, the older one joined again across the end of the area.
    With oCard.CardDriverActivity.ActivityDailyRecords
      Assert.Equal(2, .Count)
      Assert.Equal(Day1, .Item(1).ActivityRecordDate.ToDate())
      Assert.Equal(12, .Item(1).ActivityDailyPresenceCounter.ToInt32())
      Assert.Equal(240, .Item(1).ActivityDayDistance.ToInt32())
      Assert.Equal(2, .Item(1).ActivityChangeData.Count)
      Dim oDriving As ActivityChangeInfo = .Item(1).ActivityChangeData(2)
      Assert.Equal(3, oDriving.CurrentActivity.ToInt32())
      Assert.Equal(480, oDriving.TimeOfChange.ToInt32())
      Assert.Equal(0, oDriving.SlotNumber.ToInt32())
      Assert.Equal(Day2, .Item(2).ActivityRecordDate.ToDate())
      Dim oWork As ActivityChangeInfo = .Item(2).ActivityChangeData(1)
      Assert.Equal({1, 1, 0, 2, 600}, {oWork.SlotNumber.ToInt32(), oWork.DrivingStatus.ToInt32(), oWork.CardStatus.ToInt32(),
                                       oWork.CurrentActivity.ToInt32(), oWork.TimeOfChange.ToInt32()})
    End With

    ' Pointer 0: the record after the newest is the oldest and comes first.
    With oCard.CardVehiclesUsed.CardVehicleRecords
      Assert.Equal(2, .Count)
      Assert.Equal(500, .Item(1).VehicleOdometerBegin.ToInt32())
      Assert.Equal(1250, .Item(2).VehicleOdometerEnd.ToInt32())
      Assert.Equal("B-AB 1", .Item(2).VehicleRegistration.VehicleRegistrationNumber.ToString())
    End With
    With oCard.CardPlaceDailyWorkPeriod.PlaceRecords
      Assert.Equal(2, .Count)
      Assert.Equal(Day1.AddHours(6), .Item(1).EntryTime.ToDate())
      Assert.Equal(1, .Item(2).EntryTypeDailyWorkPeriod.ToInt32())
      Assert.Equal(1000, .Item(2).VehicleOdometerValue.ToInt32())
      Assert.Null(.Item(2).GNSSPlaceRecord)
    End With
    Assert.Equal("B-AB 1", oCard.CardCurrentUse.SessionOpenVehicle.VehicleRegistrationNumber.ToString())
    Assert.Equal(Day2.AddHours(6), oCard.CardCurrentUse.SessionOpenTime.ToDate())
    Assert.Equal("D000000123456789", oCard.CardControlActivityDataRecord.ControlCardNumber.CardNumber.ToString())
    Assert.Equal(Day2.AddHours(11), oCard.CardControlActivityDataRecord.ControlTime.ToDate())
    ' Specific conditions come sorted by entry time.
    With oCard.SpecificConditions.SpecificConditionRecords
      Assert.Equal(1, .Item(1).SpecificConditionType.ToInt32())
      Assert.Equal(Day2.AddHours(5), .Item(2).EntryTime.ToDate())
    End With
  End Sub

  <Fact>
  Public Sub SecondGenerationDriverCardIsDecoded()
    Dim aSignCertificate As Byte() = Fill(204, &H21)
    Dim aCaCertificate As Byte() = Fill(204, &H42)
    Dim aFile As Byte() = Join(
      Block(&H2, 0, Icc()), Block(&H5, 0, Hex("01 02 03 04 AA BB CC DD")),
      Block(&H501, 2, Hex("01 01 00 0B 0C 00 28 00 01 00 02 00 01 00 01 00 02")),
      Block(&H501, 3, Fill(64, 1)),
      Block(&HC101, 2, aSignCertificate), Block(&HC108, 2, aCaCertificate),
      Block(&H520, 2, Join(CardIdentification("DF00001234567801"), Name36("Muster"), Name36("Erika"),
                           Hex("19 80 01 15"), Text("de", 2))),
      Block(&H505, 2, Join(BigEndian(0, 2), Vehicle(7000, 7300, "HH-EF 3"), Text("WDB9634031L123456", 17))),
      Block(&H506, 2, Join(BigEndian(1, 2),
                           Place(Day1.AddHours(6), 1, 7000), Gnss(Day1.AddHours(6), 48085, 11346),
                           Place(Day2.AddHours(18), 2, 7300), Gnss(Day2.AddHours(18), -33450, -5812))),
      Block(&H523, 2, Join(BigEndian(1, 2), Time(Day1.AddHours(6)), Hex("A1 01"), Text("0815", 4),
                           Time(Day2.AddHours(6)), Hex("B2 02"), Text("0816", 4))),
      Block(&H524, 2, Join(BigEndian(1, 2),
                           Time(Day1.AddHours(9)), Gnss(Day1.AddHours(9), 48085, 11346), BigEndian(7100, 3),
                           Time(Day2.AddHours(9)), Gnss(Day2.AddHours(9), 48100, 11350), BigEndian(7200, 3))),
      Block(&H524, 3, Fill(64, 1)))

    Dim oCard As Card = New Container(aFile).Card

    Assert.Equal(Equipment.DriverCard, CType(oCard.CardType.ToInt32(), Equipment))
    Assert.True(oCard.Generation2)
    Assert.Equal(Status.BufferExpanded, oCard.Status)
    Assert.Equal(2, oCard.DriverCardApplicationIdentification.NoOfcardvehicleUnitRecords.ToInt32())
    Assert.Equal(2, oCard.DriverCardApplicationIdentification.NoOfCardPlaceRecords.ToInt32())
    Assert.Equal(aSignCertificate, oCard.ECCCardCertificate.Buffer)
    Assert.Equal(aCaCertificate, oCard.ECCMemberStateCertificate.Buffer)
    Assert.Equal("Erika", oCard.DriverCardIdentification.DriverCardHolderIdentification.CardHolderName.HolderFirstNames.ToString())

    With oCard.CardVehiclesUsed.CardVehicleRecords
      Assert.Equal(1, .Count)
      Assert.Equal("WDB9634031L123456", .Item(1).VehicleIdentificationNumber.ToString())
      Assert.Equal(7300, .Item(1).VehicleOdometerEnd.ToInt32())
    End With
    With oCard.CardPlaceDailyWorkPeriod.PlaceRecords
      Assert.Equal(2, .Count)
      Assert.Equal(7000, .Item(1).VehicleOdometerValue.ToInt32())
      Assert.Equal(48085, .Item(1).GNSSPlaceRecord.Latitude)
      Assert.Equal(-33450, .Item(2).GNSSPlaceRecord.Latitude)
      Assert.Equal(-5812, .Item(2).GNSSPlaceRecord.Longitude)
      Assert.Equal(5, .Item(2).GNSSPlaceRecord.GNSSAccuracy)
      Assert.Equal(Day2.AddHours(18), .Item(2).GNSSPlaceRecord.TimeStamp.ToDate())
    End With
    With oCard.CardVehicleUnitsUsed.CardVehicleUnitRecords
      Assert.Equal(2, .Count)
      Assert.Equal(&HB2, .Item(2).ManufacturerCode.ToInt32())
      Assert.Equal(2, .Item(2).DeviceID)
      Assert.Equal("0816", .Item(2).VuSoftwareVersion.ToString())
      Assert.Equal(Day1.AddHours(6), .Item(1).TimeReal.ToDate())
    End With
    With oCard.GNSSContinuousDriving.GNSSContinuousDrivingRecords
      Assert.Equal(2, .Count)
      Assert.Equal(Day2.AddHours(9), .Item(2).TimeStamp.ToDate())
      Assert.Equal(48100, .Item(2).GNSSPlaceRecord.Latitude)
      Assert.Equal(7100, .Item(1).GNSSPlaceRecord.VehicleOdometerValue.ToInt32())
    End With

    ' A place ring that has wrapped: pointer 0, so the record in slot 1 is the older one and
    ' comes first.
    oCard = New Card(Block(&H506, 2, Join(BigEndian(0, 2),
                                          Place(Day2.AddHours(6), 1, 7300), Gnss(Day2.AddHours(6), 48100, 11350),
                                          Place(Day1.AddHours(6), 1, 7000), Gnss(Day1.AddHours(6), 48085, 11346))))
    With oCard.CardPlaceDailyWorkPeriod.PlaceRecords
      Assert.Equal(2, .Count)
      Assert.Equal(7000, .Item(1).VehicleOdometerValue.ToInt32())
      Assert.Equal(48100, .Item(2).GNSSPlaceRecord.Latitude)
    End With
  End Sub

  <Fact>
  Public Sub WorkshopCardIsDecoded()
    Dim aFile As Byte() = Join(
      Block(&H2, 0, Icc()),
      Block(&H501, 0, Hex("02 00 02 03 06 00 28 00 04 02 08")),
      Block(&H520, 0, Join(CardIdentification("DW00000987654300"), Name36("Werkstatt Eder"), Name36("Hauptstr. 1"),
                           Name36("Eder"), Name36("Anton"), Text("en", 2))),
      Block(&H509, 0, Hex("00 03")),
      Block(&H50A, 0, Join(BigEndian(5, 2), Hex("00"), Calibration(&H3, "WDB0000000000NEW1", 2000),
                           Calibration(&H1, "WDB0000000000OLD1", 1000))),
      Block(&H50A, 1, Fill(128, 1)),
      Block(&H50B, 0, Hex("00112233445566778899AABBCCDDEEFF")))

    Dim oCard As Card = New Container(aFile).Card

    Assert.Equal(Equipment.WorkshopCard, CType(oCard.CardType.ToInt32(), Equipment))
    Assert.Equal(Status.BufferExpanded, oCard.Status)
    Assert.Equal(8, oCard.WorkshopCardApplicationIdentification.NoOfCalibrationRecords.ToInt32())
    With oCard.WorkshopCardIdentification
      Assert.Equal("DW00000987654300", .CardIdentification.CardNumber.ToString())
      Assert.Equal("Werkstatt Eder", .WorkshopCardHolderIdentification.WorkshopName.ToString())
      Assert.Equal("Hauptstr. 1", .WorkshopCardHolderIdentification.WorkshopAddress.ToString())
      Assert.Equal("Anton", .WorkshopCardHolderIdentification.CardHolderName.HolderFirstNames.ToString())
    End With
    Assert.Equal(3, oCard.NoOfCalibrationsSinceDownload.ToInt32())
    Assert.Equal(5, oCard.WorkshopCardCalibrationData.CalibrationTotalNumber.ToInt32())
    ' Pointer 0: the older calibration in the slot after the newest comes first.
    With oCard.WorkshopCardCalibrationData.WorkshopCardCalibrationRecords
      Assert.Equal(2, .Count)
      Assert.Equal("WDB0000000000OLD1", .Item(1).VehicleIdentificationNumber.ToString())
      Assert.Equal(&H3, .Item(2).CalibrationPurpose.ToInt32())
      Assert.Equal(2000, .Item(2).NewOdometerValue.ToInt32())
      Assert.Equal(90, .Item(2).AuthorisedSpeed.ToInt32())
      Assert.Equal(3200, .Item(2).LTyreCircumference.ToInt32())
      Assert.Equal(222UI, .Item(2).SensorSerialNumber.SerialNumber)
      Assert.Equal(New DateTime(2026, 3, 5), .Item(2).NextCalibrationDate.ToDate())
      Assert.Null(.Item(2).SensorGNSSSerialNumber)
    End With
    Assert.Equal("00112233445566778899AABBCCDDEEFF", oCard.SensorInstallationSecData.ToString())
  End Sub

  <Fact>
  Public Sub SecondGenerationCalibrationRecordsAreReadInStoredOrder()
    ' 178-byte records: the first-generation 105 bytes, then the GNSS and RCM serials and seal data
    ' (a 2-byte count and 11-byte seal records).
    Dim aFile As Byte() = Join(
      Block(&H2, 0, Icc()),
      Block(&H501, 2, Hex("02 01 00 03 06 00 28 00 04 00 02 00 08 00 01 00 02 00 02")),
      Block(&H50A, 2, Join(BigEndian(2, 2), BigEndian(1, 2),
                           Calibration(&H1, "WDB0000000000ONE1", 1000), Serial(333, 8), Serial(444, 9),
                           BigEndian(1, 2), Hex("0B"), Text("UNS0000777", 10), Fill(44),
                           Calibration(&H5, "WDB0000000000TWO2", 2000), Serial(555, 8), Serial(666, 9), Fill(57))))

    Dim oCard As New Card(aFile)

    Assert.Equal(8, oCard.WorkshopCardApplicationIdentification.NoOfCalibrationRecords.ToInt32())
    With oCard.WorkshopCardCalibrationData.WorkshopCardCalibrationRecords
      Assert.Equal(2, .Count)
      Assert.Equal("WDB0000000000ONE1", .Item(1).VehicleIdentificationNumber.ToString())
      Assert.Equal(333UI, .Item(1).SensorGNSSSerialNumber.SerialNumber)
      ' One seal record in the record's seal data.
      Assert.Equal(1, .Item(1).SealDataCard.SealRecords.Count)
      Assert.Equal("S0000777", .Item(1).SealDataCard.SealRecords(1).ExtendedSerialIdentifier.SealIdentifier)
      Assert.Equal(&H5, .Item(2).CalibrationPurpose.ToInt32())
      Assert.Equal(666UI, .Item(2).RcmSerialNumber.SerialNumber)
    End With
  End Sub

  <Fact>
  Public Sub ControlCardIsDecoded()
    Dim aFile As Byte() = Join(
      Block(&H2, 0, Icc()),
      Block(&H501, 0, Hex("03 00 02 00 03")),
      Block(&H520, 0, Join(CardIdentification("DC00000555555500"), Name36("BAG"), Name36("Werderstr. 34"),
                           Name36("Kontrolle"), Name36("Karl"), Text("de", 2))),
      Block(&H50C, 0, Join(BigEndian(1, 2), Activity46(&H1, Day1.AddHours(8), "DF00001111111100", "B-AB 1"),
                           Activity46(&HA0, Day2.AddHours(8), "DF00002222222200", "B-AB 2"),
                           Activity46(&H4, Day1.AddHours(2), "DF00003333333300", "B-AB 3"))))

    Dim oCard As Card = New Container(aFile).Card

    Assert.Equal(Equipment.ControlCard, CType(oCard.CardType.ToInt32(), Equipment))
    Assert.Equal(Status.BufferExpanded, oCard.Status)
    Assert.Equal(3, oCard.ControlCardApplicationIdentification.NoOfControlActivityRecords.ToInt32())
    With oCard.ControlCardIdentification
      Assert.Equal("DC00000555555500", .CardIdentification.CardNumber.ToString())
      Assert.Equal("BAG", .ControlCardHolderIdentification.ControlBodyName.ToString())
      Assert.Equal("Kontrolle", .ControlCardHolderIdentification.CardHolderName.HolderSurename.ToString())
    End With
    ' Pointer 1: slot 2 is the oldest, slot 1 the newest.
    With oCard.ControlCardControlActivityData.ControlActivityRecords
      Assert.Equal(3, .Count)
      Assert.Equal({"DF00003333333300", "DF00001111111100", "DF00002222222200"},
                   Enumerable.Range(1, 3).Select(Function(i) .Item(i).ControlledCardNumber.CardNumber.ToString()).ToArray())
      ' Control type &HA0: card downloaded (bit 7) and printed (bit 5), no VU download.
      With .Item(3).ControlType
        Assert.Equal({1, 0, 1, 0}, {.CardDownloading.ToInt32(), .VuDownloading.ToInt32(), .Printing.ToInt32(), .Display.ToInt32()})
      End With
      Assert.Equal(Day2.AddHours(8), .Item(3).ControlTime.ToDate())
      Assert.Equal("B-AB 2", .Item(3).ControlledVehicleRegistration.VehicleRegistrationNumber.ToString())
    End With
  End Sub

  <Fact>
  Public Sub CompanyCardIsDecoded()
    Dim aFile As Byte() = Join(
      Block(&H2, 0, Icc()),
      Block(&H501, 0, Hex("04 00 02 00 02")),
      Block(&H520, 0, Join(CardIdentification("DU00000777777700"), Name36("Spedition Fix"), Name36("Hafenweg 2"),
                           Text("en", 2))),
      Block(&H50D, 0, Join(BigEndian(0, 2), Activity46(&H3, Day2.AddHours(7), "DF00001111111100", "HB-XY 7"),
                           Activity46(&H1, Day1.AddHours(7), "DF00002222222200", "HB-XY 8"))))

    Dim oCard As Card = New Container(aFile).Card

    Assert.Equal(Equipment.CompanyCard, CType(oCard.CardType.ToInt32(), Equipment))
    Assert.Equal(Status.BufferExpanded, oCard.Status)
    Assert.Equal(2, oCard.CompanyCardApplicationIdentification.NoOfCompanyActivityRecords.ToInt32())
    With oCard.CompanyCardIdentification
      Assert.Equal("DU00000777777700", .CardIdentification.CardNumber.ToString())
      Assert.Equal("Spedition Fix", .CompanyCardHolderIdentification.CompanyName.ToString())
      Assert.Equal("en", .CompanyCardHolderIdentification.CardHolderPreferredLanguage.ToCode)
    End With
    With oCard.CompanyActivityData.CompanyActivityRecords
      Assert.Equal(2, .Count)
      Assert.Equal(&H1, .Item(1).CompanyActivityType.ToInt32())
      Assert.Equal("DF00002222222200", .Item(1).CardNumberInformation.CardNumber.ToString())
      Assert.Equal(Day2.AddHours(7), .Item(2).CompanyActivityTime.ToDate())
      Assert.Equal("HB-XY 7", .Item(2).VehicleRegistrationInformation.VehicleRegistrationNumber.ToString())
      Assert.Equal(Day2, .Item(2).DownloadPeriodEnd.ToDate())
    End With
  End Sub

  <Fact>
  Public Sub BlockOutOfPlaceEndsInBufferErrorKeepingWhatWasRead()
    Dim aIcc As Byte() = Block(&H2, 0, Icc())
    Dim aUsage As Byte() = Block(&H507, 0, Join(Time(Day1), Vrn("B-AB 1")))

    ' A signature before its data block stops the parse.
    Dim oCard As New Card(Join(aIcc, Block(&H502, 1, Fill(128, 1)), aUsage))
    Assert.Null(oCard.CardEventData)
    Assert.Equal(Status.BufferError, oCard.Status)
    Assert.Equal(1234567UI, oCard.CardIccIdentification.CardExtendedSerialNumber.SerialNumber)
    Assert.Null(oCard.CardCurrentUse)

    ' A tag the card does not know marks the buffer but the blocks around it are read.
    oCard = New Card(Join(aIcc, Block(&H2F00, 0, Fill(6)), aUsage))
    Assert.Equal(1234567UI, oCard.CardIccIdentification.CardExtendedSerialNumber.SerialNumber)
    Assert.Equal(Status.BufferError, oCard.Status)
    Assert.Equal(Day1, oCard.CardCurrentUse.SessionOpenTime.ToDate())

    ' An identification block needs the application identification before it.
    oCard = New Card(Join(aIcc, Block(&H520, 0, Fill(143))))
    Assert.Null(oCard.DriverCardIdentification)
    Assert.Equal(Status.BufferError, oCard.Status)
    Assert.NotNull(oCard.CardIccIdentification)
  End Sub

  <Fact>
  Public Sub NewBufferDropsTheGnssRecordsOfTheCardBefore()
    Dim oCard As New Card(Join(Block(&H2, 0, Icc()),
                               Block(&H524, 2, Join(BigEndian(0, 2), Time(Day1), Gnss(Day1, 48085, 11346), BigEndian(7100, 3)))))
    Assert.Equal(1, oCard.GNSSContinuousDriving.GNSSContinuousDrivingRecords.Count)

    oCard.Buffer = Block(&H2, 0, Icc())

    Assert.Null(oCard.GNSSContinuousDriving)
    Assert.NotNull(oCard.CardIccIdentification)
    Assert.Equal(Status.BufferExpanded, oCard.Status)
  End Sub

End Class
