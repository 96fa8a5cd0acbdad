' CLASS: CompanyActivityData
' ----   --------------------
Public Class CompanyActivityData
  Inherits GARTENIA.Tacho.TachoSignature
  ''' <summary>
  ''' Holds a company activity block: two leading bytes with a record index, then fixed 46-byte
  ''' records. The records are parsed only on first access.
  ''' </summary>
  Private moCompanyActivityRecords As CompanyActivityRecords

  ' CompanyActivityData Sub New
  ' ------------------- --------
  Public Sub New()
    ' Status stays Unknown here, so Expand does nothing until a buffer is assigned.
    myBuffer = Nothing
    meStatus = Enumerations.Status.Unknown
  End Sub

  ' CompanyActivityData Sub New
  ' ------------------- --------
  Public Sub New(ByVal Buffer As Byte())
    SetBuffer(Buffer)
  End Sub

  ' Buffer Property
  ' ------ --------
  Public Overloads Property Buffer() As Byte()
    Get
      Return Me.myBuffer
    End Get
    Set(ByVal Value As Byte())
      SetBuffer(Value)
    End Set
  End Property

  ' CompanyActivityData SetBuffer
  ' ------------------- ----------
  Private Sub SetBuffer(ByVal Buffer As Byte())
    ' Buffer must not be Nothing, since .Length would throw. Any non-empty array is accepted
    ' without checking that it fits the 46-byte record grid.
    If Buffer.Length > 0 Then
      myBuffer = Buffer
      meStatus = Enumerations.Status.Initialized
    Else
      myBuffer = Nothing
      meStatus = Enumerations.Status.ErrorInitial
    End If
    ' Dropping the parsed records and the signature makes Expand parse the new bytes. A
    ' Signature must be assigned again after every buffer change.
    moCompanyActivityRecords = Nothing
    moSignature = Nothing
  End Sub

  ' CompanyActivityData Expand
  ' ------------------- ------
  Private Sub Expand()
    Dim iStartOldestRecord As Integer, iOffset As Integer
    Dim oCompanyActivityRecord As CompanyActivityRecord
    If meStatus = Enumerations.Status.Initialized Then
      moCompanyActivityRecords = New CompanyActivityRecords
      ' The records are treated as a ring, and iStartOldestRecord is the offset just past the
      ' record at the stored index. Example: index 3 gives (3 + 1) * 46 + 2 = 186.
      iStartOldestRecord = (ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, 0, 2)) + 1) * 46 + 2
      ' An offset outside the buffer falls back to the end of the last whole record. Example:
      ' 232 bytes gives 2 + 5 * 46 = 232, so the first loop adds nothing and all records come in
      ' stored order.
      If iStartOldestRecord < 2 OrElse iStartOldestRecord > myBuffer.Length Then
        iStartOldestRecord = 2 + ((myBuffer.Length - 2) \ 46) * 46
      End If
      ' Records from iStartOldestRecord to the end are added first, then those from offset 2 up
      ' to it. With 232 bytes and iStartOldestRecord = 186 the order is record 4, then records 0
      ' to 3, so the record at the stored index ends up last.
      For iOffset = iStartOldestRecord To myBuffer.Length - 1 Step 46
        oCompanyActivityRecord = New CompanyActivityRecord(ByteConverter.SubArray(myBuffer, iOffset, 46))
        moCompanyActivityRecords.Add(oCompanyActivityRecord)
      Next iOffset
      For iOffset = 2 To iStartOldestRecord - 1 Step 46
        oCompanyActivityRecord = New CompanyActivityRecord(ByteConverter.SubArray(myBuffer, iOffset, 46))
        moCompanyActivityRecords.Add(oCompanyActivityRecord)
      Next iOffset
      ' From here on Expand is a no-op, so the records are built once per buffer.
      meStatus = Enumerations.Status.Expandet
    End If
  End Sub

  ' CompanyActivityData CompanyActivityRecords
  ' ------------------- -----------------------
  Public ReadOnly Property CompanyActivityRecords _
         As CompanyActivityRecords
    Get
      ' Returns Nothing when the buffer was empty, because Expand only builds the collection
      ' while the status is Initialized.
      Expand()
      Return moCompanyActivityRecords
    End Get
  End Property

  ' CompanyActivityData Signature
  ' ------------------- ---------------------
  Public Overrides Property Signature() As Signature
    Get
      Return moSignature
    End Get
    Set(ByVal Value As Signature)
      moSignature = Value
    End Set
  End Property

  ' CompanyActivityData Check
  ' ------------------- ------
  Public Overrides Sub Check(MemberStateCertificate _
                             As Certificate, EquipmentCertificate _
                                             As Certificate)
    Dim bOk As Boolean
    ' Records are parsed first because the status set below is no longer Initialized, and after
    ' Check they could not be expanded.
    Expand()
    ' A missing signature leaves the records parsed but marks the block ErrorNoSignature.
    If moSignature Is Nothing Then
      meStatus = Enumerations.Status.ErrorNoSignature
      Exit Sub
    Else
      bOk = False
      ' Member-state certificates longer than 194 bytes are verified with Check2Gen, shorter
      ' ones with Check. The whole buffer, including the two index bytes, is passed as the
      ' signed data.
      If MemberStateCertificate.Buffer.Length > cn_Certificate_Length Then
        bOk = moSignature.Check2Gen(myBuffer, _
                                    MemberStateCertificate, _
                                    EquipmentCertificate)
      Else
        bOk = moSignature.Check(myBuffer, _
                                MemberStateCertificate, _
                                EquipmentCertificate)
      End If
      If bOk Then
        meStatus = Enumerations.Status.OK
      Else
        meStatus = Enumerations.Status.ErrorInvalidSignature
      End If
    End If
  End Sub
End Class

' CLASS: CompanyActivityRecords
' ----   ----------------------
Public Class CompanyActivityRecords
  ''' <summary>
  ''' Microsoft.VisualBasic.Collection is 1-based: Item(1) is the first record added and index 0
  ''' is out of range.
  ''' </summary>
  Private moCompanyActivityRecords As _
          New Microsoft.VisualBasic.Collection()

  ' Add
  ' ---
  Public Sub Add(ByVal CompanyActivityRecord As CompanyActivityRecord)
    moCompanyActivityRecords.Add(CompanyActivityRecord)
  End Sub

  ' Count
  ' -----
  Public ReadOnly Property Count() As Integer
    Get
      Return moCompanyActivityRecords.Count
    End Get
  End Property

  ' CompanyActivityRecord
  ' ---------------------
  Default Public ReadOnly Property Item(ByVal Index As Integer) _
         As CompanyActivityRecord
    Get
      Return CType(moCompanyActivityRecords(Index),  _
                           CompanyActivityRecord)
    End Get
  End Property
End Class

' CLASS: CompanyActivityRecord
' ----   ---------------------
Public Class CompanyActivityRecord
  ''' <summary>
  ''' One 46-byte record: type 1, time 4, card number 18, vehicle registration 15, download period
  ''' begin 4 and end 4 bytes.
  ''' </summary>
  Private myBuffer As Byte()
  Private meStatus As Enumerations.Status
  Private moCompanyActivityType As CompanyActivityType
  Private moCompanyActivityTime As TimeReal
  Private moCardNumberInformation As FullCardNumber
  Private moVehicleRegistrationInformation As VehicleRegistrationIdentification
  Private moDownloadPeriodBegin As TimeReal
  Private moDownloadPeriodEnd As TimeReal

  ' CompanyActivityRecord Sub New
  ' --------------------- ---------
  Public Sub New()
    myBuffer = Nothing
    meStatus = Enumerations.Status.Unknown
  End Sub

  ' CompanyActivityRecord Sub New
  ' --------------------- ---------
  Public Sub New(ByVal Buffer As Byte())
    SetBuffer(Buffer)
  End Sub

  ' CompanyActivityRecord Buffer
  ' --------------------- ------
  Public Property Buffer() As Byte()
    Get
      Return myBuffer
    End Get
    Set(ByVal Value As Byte())
      SetBuffer(Value)
    End Set
  End Property

  ' CompanyActivityRecord Status
  ' --------------------- ------
  Public ReadOnly Property Status() As Enumerations.Status
    Get
      Return meStatus
    End Get
  End Property

  ' CompanyActivityRecord SetBuffer
  ' --------------------- ------------
  Private Sub SetBuffer(ByVal Buffer As Byte())
    ' Any length other than 46 gives ErrorInitial, and every property then returns Nothing.
    If Buffer.Length = 46 Then
      myBuffer = Buffer
      meStatus = Enumerations.Status.Initialized
    Else
      myBuffer = Nothing
      meStatus = Enumerations.Status.ErrorInitial
    End If
    ' Clearing the parsed fields makes the next property access parse the new buffer.
    moCompanyActivityType = Nothing
    moCompanyActivityTime = Nothing
    moCardNumberInformation = Nothing
    moVehicleRegistrationInformation = Nothing
    moDownloadPeriodBegin = Nothing
    moDownloadPeriodEnd = Nothing

  End Sub

  ' CompanyActivityRecord Expand
  ' --------------------- --------
  Private Sub Expand()
    If meStatus = Enumerations.Status.Initialized Then
      ' Each offset is the previous offset plus its length: 0+1=1, 1+4=5, 5+18=23, 23+15=38,
      ' 38+4=42, 42+4=46.
      moCompanyActivityType = _
        New CompanyActivityType(ByteConverter.SubArray(myBuffer, 0, 1))
      moCompanyActivityTime = _
        New TimeReal(ByteConverter.SubArray(myBuffer, 1, 4))
      moCardNumberInformation = _
        New FullCardNumber(ByteConverter.SubArray(myBuffer, 5, 18))
      moVehicleRegistrationInformation = _
        New VehicleRegistrationIdentification(ByteConverter.SubArray _
                                              (myBuffer, 23, 15))
      moDownloadPeriodBegin = _
        New TimeReal(ByteConverter.SubArray(myBuffer, 38, 4))
      moDownloadPeriodEnd = _
        New TimeReal(ByteConverter.SubArray(myBuffer, 42, 4))
      meStatus = Enumerations.Status.Expandet
    End If
  End Sub

  ' CompanyActivityRecord CompanyActivityType
  ' --------------------- --------------------
  Public ReadOnly Property CompanyActivityType() As CompanyActivityType
    Get
      Expand()
      Return moCompanyActivityType
    End Get
  End Property

  ' CompanyActivityRecord CompanyActivityTime
  ' --------------------- --------------------
  Public ReadOnly Property CompanyActivityTime() As TimeReal
    Get
      Expand()
      Return moCompanyActivityTime
    End Get
  End Property

  ' CompanyActivityRecord CardNumberInformation
  ' --------------------- ---------------------
  Public ReadOnly Property CardNumberInformation() As FullCardNumber
    Get
      Expand()
      Return moCardNumberInformation
    End Get
  End Property

  ' CompanyActivityRecord VehicleRegistrationInformation
  ' --------------------- ------------------------------
  Public ReadOnly Property VehicleRegistrationInformation() _
         As VehicleRegistrationIdentification
    Get
      Expand()
      Return moVehicleRegistrationInformation
    End Get
  End Property

  ' CompanyActivityRecord DownloadPeriodBegin
  ' --------------------- -------------------
  Public ReadOnly Property DownloadPeriodBegin() As TimeReal
    Get
      Expand()
      Return moDownloadPeriodBegin
    End Get
  End Property

  ' CompanyActivityRecord DownloadPeriodEnd
  ' --------------------- -------------------
  Public ReadOnly Property DownloadPeriodEnd() As TimeReal
    Get
      Expand()
      Return moDownloadPeriodEnd
    End Get
  End Property

End Class

' CLASS: ControlActivityRecords
' ----   ----------------------
Public Class ControlActivityRecords
  ''' <summary>
  ''' Uses the same 1-based Collection as CompanyActivityRecords, so index 0 is out of range.
  ''' </summary>
  Private moControlActivityRecords As _
          New Microsoft.VisualBasic.Collection()

  ' Add
  ' ---
  Public Sub Add(ByVal ControlActivityRecord As ControlActivityRecord)
    moControlActivityRecords.Add(ControlActivityRecord)
  End Sub

  ' Count
  ' -----
  Public ReadOnly Property Count() As Integer
    Get
      Return moControlActivityRecords.Count
    End Get
  End Property

  ' ControlActivityRecord
  ' ---------------------
  Default Public ReadOnly Property Item(ByVal Index As Integer) _
         As ControlActivityRecord
    Get
      Return CType(moControlActivityRecords(Index),  _
                           ControlActivityRecord)
    End Get
  End Property
End Class

' CLASS: ControlActivityRecord
' ----   ---------------------
Public Class ControlActivityRecord
  ''' <summary>
  ''' One record with the same 46-byte layout and offsets as CompanyActivityRecord.
  ''' </summary>
  Private myBuffer As Byte()
  Private meStatus As Enumerations.Status
  Private moControlType As ControlType
  Private moControlTime As TimeReal
  Private moControlledCardNumber As FullCardNumber
  Private moControlledVehicleRegistration _
          As VehicleRegistrationIdentification
  Private moControlDownloadPeriodBegin As TimeReal
  Private moControlDownloadPeriodEnd As TimeReal

  ' ControlActivityRecord Sub New
  ' --------------------- ---------
  Public Sub New()
    myBuffer = Nothing
    meStatus = Enumerations.Status.Unknown
  End Sub

  ' ControlActivityRecord Sub New
  ' --------------------- ---------
  Public Sub New(ByVal Buffer As Byte())
    SetBuffer(Buffer)
  End Sub

  ' ControlActivityRecord Buffer
  ' --------------------- ------
  Public Property Buffer() As Byte()
    Get
      Return Me.myBuffer
    End Get
    Set(ByVal Value As Byte())
      SetBuffer(Value)
    End Set
  End Property

  ' ControlActivityRecord Status
  ' --------------------- ------
  Public ReadOnly Property Status() As Enumerations.Status
    Get
      Return meStatus
    End Get
  End Property

  ' ControlActivityRecord SetBuffer
  ' --------------------- ------------
  Private Sub SetBuffer(ByVal Buffer As Byte())
    ' Only an exact 46-byte array is accepted; with any other length all properties return
    ' Nothing.
    If Buffer.Length = 46 Then
      myBuffer = Buffer
      meStatus = Enumerations.Status.Initialized
    Else
      myBuffer = Nothing
      meStatus = Enumerations.Status.ErrorInitial
    End If
    moControlType = Nothing
    moControlTime = Nothing
    moControlledCardNumber = Nothing
    moControlledVehicleRegistration = Nothing
    moControlDownloadPeriodBegin = Nothing
    moControlDownloadPeriodEnd = Nothing

  End Sub

  ' ControlActivityRecord Expand
  ' --------------------- --------
  Private Sub Expand()
    If meStatus = Enumerations.Status.Initialized Then
      moControlType = _
        New ControlType(ByteConverter.SubArray(myBuffer, 0, 1))
      moControlTime = _
        New TimeReal(ByteConverter.SubArray(myBuffer, 1, 4))
      moControlledCardNumber = _
        New FullCardNumber(ByteConverter.SubArray(myBuffer, 5, 18))
      moControlledVehicleRegistration = _
        New VehicleRegistrationIdentification(ByteConverter.SubArray _
                                              (myBuffer, 23, 15))
      moControlDownloadPeriodBegin = _
        New TimeReal(ByteConverter.SubArray(myBuffer, 38, 4))
      moControlDownloadPeriodEnd = _
        New TimeReal(ByteConverter.SubArray(myBuffer, 42, 4))
      meStatus = Enumerations.Status.Expandet
    End If
  End Sub

  ' ControlActivityRecord ControlType
  ' --------------------- -------------------
  Public ReadOnly Property ControlType() As ControlType
    Get
      Expand()
      Return moControlType
    End Get
  End Property

  ' ControlActivityRecord ControlTime
  ' --------------------- -------------------
  Public ReadOnly Property ControlTime() As TimeReal
    Get
      Expand()
      Return moControlTime
    End Get
  End Property

  ' ControlActivityRecord ControlledCardNumber
  ' --------------------- --------------------------
  Public ReadOnly Property ControlledCardNumber() As FullCardNumber
    Get
      Expand()
      Return moControlledCardNumber
    End Get
  End Property

  ' ControlActivityRecord ControlledVehicleRegistration
  ' --------------------- -------------------------------
  Public ReadOnly Property ControlledVehicleRegistration() _
         As VehicleRegistrationIdentification
    Get
      Expand()
      Return moControlledVehicleRegistration
    End Get
  End Property

  ' ControlActivityRecord ControlDownloadPeriodBegin
  ' --------------------- ------------------------------
  Public ReadOnly Property ControlDownloadPeriodBegin() As TimeReal
    Get
      Expand()
      Return moControlDownloadPeriodBegin
    End Get
  End Property

  ' ControlActivityRecord ControlDownloadPeriodEnd
  ' --------------------- ------------------------------
  Public ReadOnly Property ControlDownloadPeriodEnd() As TimeReal
    Get
      Expand()
      Return moControlDownloadPeriodEnd
    End Get
  End Property

End Class
