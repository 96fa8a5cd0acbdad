''' <summary>
''' Opens the download named on the command line and prints what it is and a few of its values.
''' </summary>
Module Program

  Sub Main(ByVal Args As String())
    Dim oContainer As New Container("EN")
    oContainer.Buffer = oContainer.ReadContainer(Args(0))
    Dim oCard As Card = oContainer.Card
    If oCard IsNot Nothing Then
      Console.WriteLine("Card, generation " & If(oCard.Generation2, 2, 1))
      Console.WriteLine("Card type: " & CType(oCard.CardType?.ToInt32(), Equipment).ToString())
      Dim oIdentification As DriverCardIdentification = oCard.DriverCardIdentification
      Console.WriteLine("Card number: " & oIdentification?.CardIdentification.CardNumber.ToString())
      Dim oHolder As HolderName = oIdentification?.DriverCardHolderIdentification.CardHolderName
      Console.WriteLine("Holder: " & oHolder?.HolderFirstNames.ToString() & " " & oHolder?.HolderSurename.ToString())
      Console.WriteLine("Activity days: " & oCard.CardDriverActivity?.ActivityDailyRecords.Count)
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
