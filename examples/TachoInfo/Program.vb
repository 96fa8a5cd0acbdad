''' <summary>
''' Opens the download named on the command line and prints what it is and a few of its values.
''' </summary>
Module Program

  Sub Main(ByVal Args As String())
    Dim oContainer As New Container("EN")
    oContainer.Buffer = oContainer.ReadContainer(Args(0))
    Dim oCard As Card = oContainer.Card
    If oCard IsNot Nothing Then
      ' Generation2 is only set once a record has been read, so the card type is read first.
      Dim eCardType As Equipment = CType(oCard.CardType?.ToInt32(), Equipment)
      Console.WriteLine("Card, generation " & If(oCard.Generation2, 2, 1))
      Console.WriteLine("Card type: " & eCardType.ToString())
      Dim oIdentification As CardIdentification = Nothing
      Dim oHolder As HolderName = Nothing
      Dim sHolder As String = ""
      Select Case eCardType
        Case Equipment.DriverCard
          oIdentification = oCard.DriverCardIdentification?.CardIdentification
          oHolder = oCard.DriverCardIdentification?.DriverCardHolderIdentification.CardHolderName
        Case Equipment.WorkshopCard
          oIdentification = oCard.WorkshopCardIdentification?.CardIdentification
          oHolder = oCard.WorkshopCardIdentification?.WorkshopCardHolderIdentification.CardHolderName
        Case Equipment.ControlCard
          oIdentification = oCard.ControlCardIdentification?.CardIdentification
          oHolder = oCard.ControlCardIdentification?.ControlCardHolderIdentification.CardHolderName
        Case Equipment.CompanyCard
          oIdentification = oCard.CompanyCardIdentification?.CardIdentification
          sHolder = oCard.CompanyCardIdentification?.CompanyCardHolderIdentification.CompanyName.ToString()
      End Select
      If oHolder IsNot Nothing Then sHolder = oHolder.HolderSurename.ToString() & " / " & oHolder.HolderFirstNames.ToString()
      Console.WriteLine("Card number: " & oIdentification?.CardNumber.ToString())
      Console.WriteLine("Holder: " & sHolder)
      If oCard.CardDriverActivity IsNot Nothing Then
        Console.WriteLine("Activity days: " & oCard.CardDriverActivity.ActivityDailyRecords.Count)
      End If
    ElseIf oContainer.VU IsNot Nothing Then
      Dim oVU As VU = oContainer.VU
      Console.WriteLine("Vehicle unit, generation " & oContainer.Generation)
      Console.WriteLine("VIN: " & oVU.Overview?.VehicleIdentificationNumber.ToString())
      Console.WriteLine("Registration: " & oVU.Overview?.VehicleRegistrationIdentification.VehicleRegistrationNumber.ToString())
      Console.WriteLine("Activity days: " & If(oVU.Activities Is Nothing, 0, oVU.Activities.Count))
    Else
      Console.WriteLine("Not a tachograph download: " & oContainer.Status.ToString())
    End If
  End Sub

End Module
