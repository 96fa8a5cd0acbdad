Imports System.IO

''' <summary>
''' Localised texts: the shared table, its language and a table of the caller's.
''' </summary>
Public Class StringsTests

  <Fact>
  Public Sub CodesGiveTheirTextInEachLanguage()
    Dim oNation As New NationNumeric(Hex("0D"))
    Assert.Equal("Deutschland", oNation.ToString("DE"))
    Assert.Equal("Germany", oNation.ToString("EN"))
    Dim oRegion As New RegionNumeric(Hex("0E"))
    Assert.Equal("Madrid", oRegion.ToString(&HF, "EN"))
    Assert.Equal("Unknown region", oRegion.ToString(&HD, "EN"))
  End Sub

  <Fact>
  Public Sub EventFaultTypeFallsToItsFamilies()
    Assert.Equal("Over speeding", New EventFaultType(Hex("07")).ToString("EN"))
    Assert.Equal("Geschwindigkeitsüberschreitung", New EventFaultType(Hex("07")).ToString("DE"))
    Assert.Equal("Manufacturer specific (8C)", New EventFaultType(Hex("8C")).ToString("EN"))
    Assert.Equal("Herstellerspezifisch (8C)", New EventFaultType(Hex("8C")).ToString("DE"))
    Assert.Equal("RFU", New EventFaultType(Hex("0C")).ToString("EN"))
  End Sub

  <Fact>
  Public Sub NameIsDecodedInItsCodePage()
    ' Code page 5 is ISO 8859-5, Cyrillic.
    Dim oName As New Name(Join(Hex("05 BF E0 D8 D2 D5 E2"), Fill(29, &H20)))
    Assert.Equal("Привет", oName.ToString())
  End Sub

  <Fact>
  Public Sub ContainerLanguageReachesTheTexts()
    Try
      Dim oContainer As New Container("EN")
      Assert.Equal("EN", oContainer.Language)
      Assert.Equal("Germany", New NationNumeric(Hex("0D")).ToString())
      oContainer.Language = "DE"
      Assert.Equal("Deutschland", New NationNumeric(Hex("0D")).ToString())
    Finally
      Dim oReset As New Container()
    End Try
  End Sub

  <Fact>
  Public Sub CallersTableReplacesTheTexts()
    Dim sFile As String = Path.GetTempFileName()
    Dim oContainer As New Container()
    Dim sDefault As String = oContainer.StringsFileName
    Try
      File.WriteAllText(sFile, "<Strings><String Key=""Nation_0D""><DE>DEU</DE><EN>GER</EN></String></Strings>")
      oContainer.StringsFileName = sFile
      Assert.Equal(sFile, oContainer.StringsFileName)
      Assert.Equal("DEU", New NationNumeric(Hex("0D")).ToString())
      Assert.Null(New NationNumeric(Hex("0F")).ToString())
    Finally
      oContainer.StringsFileName = sDefault
      File.Delete(sFile)
    End Try
    Assert.Equal("Deutschland", New NationNumeric(Hex("0D")).ToString())
  End Sub

End Class
