Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Container: a download read from disk, its encrypted and info layers stripped, card told
''' from vehicle unit.
''' </summary>
Public Class ContainerTests

  ' A raw card file: the chip's identification block (tag 0002), serial number 1234567.
  Private Shared Function CardFile() As Byte()
    Return Join(Hex("00 02 00 00 19"), Hex("3C 00 12 D6 87 03 21 01 A1"), Fill(16))
  End Function

  ' A first-generation VU file: one overview block behind a 4-byte length prefix.
  Private Shared Function VuFile() As Byte()
    Dim aOverview As Byte() = Join(Hex("76 01"), Fill(2 * 194), Text("WDB9634031L123456", 17),
                                   Hex("0D 01"), Text("B-XY 123", 13), Fill(4 + 8 + 1 + 58),
                                   Hex("00 00"), Fill(128))
    Return Join(BigEndian(aOverview.Length, 4), aOverview)
  End Function

  Private Shared Function Name(ByVal Value As String) As Byte()
    Return Join(Hex("01"), Text(Value, 35))
  End Function

  ' The payload wrapped in an info layer of version 8, then in an encrypted layer, each
  ' encrypted with the all-zero key and IV the classes hold.
  Private Shared Function Wrapped(ByVal Payload As Byte()) As Byte()
    Dim aInfo As Byte() = Join(Hex("00 08 02"), Name("secret"), BigEndian(450, 4),
                               Name("TAN-1"), Name("Depot Nord"),
                               Name("Muster"), Name("Erika"), Name("Leipzig"), Hex("5F 5E 10 00"),
                               Hex("03"), Text("HW1", 3), Hex("04"), Text("SW22", 4),
                               Hex("0F"), Text("490154203237518", 15))
    Dim aInfoBlock As Byte() = Join(Hex("76 FF"), Encrypt(aInfo))
    Dim aInner As Byte() = Join(BigEndian(aInfoBlock.Length, 4), aInfoBlock, Payload)
    Return Join(Hex("00 00 00 00 76 00 00 01"), Encrypt(aInner))
  End Function

  Private Shared Function Encrypt(ByVal Data As Byte()) As Byte()
    Using oAes As Aes = Aes.Create()
      oAes.Key = Fill(24)
      Return oAes.EncryptCbc(Data, Fill(16), PaddingMode.PKCS7)
    End Using
  End Function

  Private Shared Function FromDisk(ByVal Data As Byte()) As Container
    Dim sFile As String = Path.GetTempFileName()
    Try
      File.WriteAllBytes(sFile, Data)
      Dim oContainer As New Container()
      oContainer.Buffer = oContainer.ReadContainer(sFile)
      Return oContainer
    Finally
      File.Delete(sFile)
    End Try
  End Function

  <Fact>
  Public Sub CardFileIsReadFromDisk()
    Dim oContainer As Container = FromDisk(CardFile())
    Assert.Null(oContainer.VU)
    Assert.Equal(1234567UI, oContainer.Card.CardIccIdentification.CardExtendedSerialNumber.SerialNumber)
    Assert.Equal(Enumerations.Status.Expandet, oContainer.Status)
  End Sub

  <Fact>
  Public Sub VuFileIsReadFromDisk()
    Dim oContainer As Container = FromDisk(VuFile())
    Assert.Null(oContainer.Card)
    Assert.Equal(1, oContainer.Generation)
    Assert.Equal("WDB9634031L123456", oContainer.VU.Overview.VehicleIdentificationNumber.ToString())
  End Sub

  <Fact>
  Public Sub LayersAreStripped()
    Dim oContainer As New Container(Wrapped(CardFile()))
    Assert.Equal(1234567UI, oContainer.Card.CardIccIdentification.CardExtendedSerialNumber.SerialNumber)
    Assert.Equal(Hex("76 00 00 01"), oContainer.GARTENIACrypt.Buffer)
    Dim oInfo As GARTENIAInfo = oContainer.GARTENIAInfo
    Assert.Equal(8, oInfo.Version)
    Assert.Equal(2, oInfo.SecurityLevel)
    Assert.Equal("secret", oInfo.CompanyPassword.ToString())
    Assert.Equal(450, oInfo.Fuel)
    Assert.Equal("TAN-1", oInfo.TaNICID.ToString())
    Assert.Equal("Depot Nord", oInfo.Location.ToString())
    Assert.Equal("Muster", oInfo.Download.Who.HolderSurename.ToString())
    Assert.Equal("Erika", oInfo.Download.Who.HolderFirstNames.ToString())
    Assert.Equal("Leipzig", oInfo.Download.Where.ToString())
    Assert.Equal(New DateTime(2020, 9, 13, 12, 26, 40), oInfo.Download.When.ToDate())
    Assert.Equal("HW1", oInfo.HardwareSerial)
    Assert.Equal("SW22", oInfo.SoftwareSerial)
    Assert.Equal("490154203237518", oInfo.IMEI)
  End Sub

  <Fact>
  Public Sub BadInputGivesItsErrorStatus()
    Assert.Equal(Enumerations.Status.ErrorInitial, New Container(Fill(8, &H76)).Status)
    Assert.Equal(Enumerations.Status.ErrorInitial, New Container(Join(Hex("00 00 01 00 76 FF"), Fill(20))).Status)
    Dim oUnknown As New Container(Fill(20, &H11))
    Assert.Null(oUnknown.Card)
    Assert.Null(oUnknown.VU)
    Assert.Equal(Enumerations.Status.ErrorUnknownFormat, oUnknown.Status)
  End Sub

  <Fact>
  Public Sub NewBufferDropsThePreviousResult()
    Dim oContainer As New Container(Wrapped(CardFile()))
    Assert.NotNull(oContainer.Card)
    oContainer.Buffer = VuFile()
    Assert.Null(oContainer.Card)
    Assert.Null(oContainer.GARTENIAInfo)
    Assert.NotNull(oContainer.VU.Overview)
  End Sub

End Class
