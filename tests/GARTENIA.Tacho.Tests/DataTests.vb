''' <summary>
''' The value classes: big-endian reads, the status rule of a rejected buffer, and the data
''' classes as the records that hand them their bytes decode them.
''' </summary>
Public Class DataTests

  <Fact>
  Public Sub BigEndianValuesAreRead()
    Assert.Equal(&H10203, New OdometerShort(Hex("01 02 03")).ToInt32())
    Dim oTime As New TimeReal(Hex("5F 5E 10 00"))
    Assert.Equal(New DateTime(2020, 9, 13, 12, 26, 40, DateTimeKind.Utc), oTime.ToDate())
  End Sub

  <Fact>
  Public Sub WrongLengthIsRejectedWithoutText()
    Dim oNation As New NationNumeric(Hex("0D 0D"))
    Assert.True(oNation.Status <= 0)
    Assert.Null(oNation.ToString())
    Dim oCardNumber As New CardNumber(Hex("41 42"))
    Assert.True(oCardNumber.Status <= 0)
    Assert.Null(oCardNumber.ToString())
    Assert.Null(New CardControlActivityDataRecord(Fill(45)).ControlCardNumber)
    Assert.Null(New VuDataBlockCounter(Hex("01")).ToString())
  End Sub

  <Fact>
  Public Sub SliceRunningPastTheEndIsAReadError()
    ' A card block whose length runs past the end of the file.
    Dim oCard As New Card(Join(Hex("00 02 00 00 19"), Fill(10)))
    Assert.Null(oCard.CardIccIdentification)
    Assert.Equal(Enumerations.Status.BufferError, oCard.Status)
    Assert.Throws(Of ArgumentException)(Function() ByteConverter.SubArray(Fill(4), 2, 3))
  End Sub

  <Fact>
  Public Sub ControlRecordGivesTheControllersCard()
    Dim aRecord As Byte() = Join(Hex("01"), Hex("5F 5E 10 00"),
                                 Hex("03 0D"), Text("D000000123456789", 16),
                                 Hex("0D 01"), Text("B-XY 123", 13),
                                 Hex("5F 5E 10 00"), Hex("5F 5F 61 80"))
    Dim oCardNumber As FullCardNumber = New CardControlActivityDataRecord(aRecord).ControlCardNumber
    Assert.Equal(Equipment.ControlCard, CType(oCardNumber.CardType.ToInt32(), Equipment))
    Assert.Equal(&HD, oCardNumber.CardIssuingMemberState.ToInt32())
    Assert.Equal("D000000123456789", oCardNumber.CardNumber.ToString())
  End Sub

  <Fact>
  Public Sub IccIdentificationGivesTheSerialNumberParts()
    Dim aRecord As Byte() = Join(Hex("3C"), Hex("00 12 D6 87 03 21 01 A1"), Text("e1-84", 8),
                                 Hex("11"), Fill(5), Hex("00 00"))
    Dim oSerial As ExtendedSerialNumber = New CardIccIdentification(aRecord).CardExtendedSerialNumber
    Assert.Equal(1234567UI, oSerial.SerialNumber)
    Assert.Equal(3, oSerial.Month)
    Assert.Equal(21, oSerial.Year)
    Assert.Equal(Equipment.DriverCard, CType(oSerial.Type.ToInt32(), Equipment))
    Assert.Equal(&HA1, oSerial.ManufacturerCode.ToInt32())
  End Sub

  <Fact>
  Public Sub PresenceCounterIsReadAsBcd()
    Assert.Equal(1234, New DailyPresenceCounter(Hex("12 34")).ToInt32())
  End Sub

  <Fact>
  Public Sub HolderBirthDateIsReadFromItsDatef()
    Dim aRecord As Byte() = Join(Hex("01"), Text("Mustermann", 35), Hex("01"), Text("Max", 35),
                                 Hex("19 75 06 30"), Text("de", 2))
    Dim oHolder As New DriverCardHolderIdentification(aRecord)
    Assert.Equal(New DateTime(1975, 6, 30), oHolder.CardHolderBirthDate.ToDate())
  End Sub

End Class
