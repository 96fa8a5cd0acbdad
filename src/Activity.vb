Imports GARTENIA.Tacho.Enumerations


''' <summary>
''' Represents the data of the Tachograph.
''' Tachograph Card / VuTransferRecord / VuActivities:
'''   1 * VuActivityDailyRecord + 1 * VuPlaceDailyWorkPeriodData + 1 * VuGNSSCDData + 1 * VuSpecificConditionData + 0 - 280 * VuCardIWData
''' </summary>
''' <remarks></remarks>
Public Class Activity
    Inherits TachoSignature

    Private moDateOfDayDownloaded As TimeReal
    Private moOdometerValueMidnight As OdometerShort
    Private moVuCardIWData As VuCardIWData
    Private moVuActivityDailyData As VuActivityDailyData
    Private moVuPlaceDailyWorkPeriodData As VuPlaceDailyWorkPeriodData
    Private moVuGNSSCDData As VuGNSSCDData
    Private moVuSpecificConditionData As VuSpecificConditionData
    ''' <summary>
    ''' Offset in the buffer where the signed data starts; it is set only by ExpandTrep22.
    ''' </summary>
    Private miStartSignData As Integer = 0
    ''' <summary>
    ''' Holds the offset just after the last signed block. Check uses the difference from
    ''' miStartSignData as the signed length.
    ''' </summary>
    Private miEndSignData As Integer = 0
    ''' <summary>
    ''' Set only after a successful ExpandTrep22; it stays 0 on the VuTransferRecord path.
    ''' </summary>
    Private miEndOffset As Integer = 0

    Public Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Null_Byte_Array
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get

        Set(ByVal Value() As Byte)
            SetBuffer(Value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the TREP ID. Is set automatically in the Activities class.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TrepID() As DigitalTREP
        Get
            Return miTrepID
        End Get

        Set(ByVal Value As DigitalTREP)
            miTrepID = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets the end offset of the VuTransferRecord in the blob file.
    ''' After Expand() is executed.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EndOffset() As Integer
        Get
            Expand()
            EndOffset = miEndOffset
        End Get
    End Property

    ''' <summary>
    ''' Only emptiness is checked here. All parsed parts, including the signature, are cleared
    ''' so the next read parses again.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If (Buffer.Length > 0) Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Valid_Data_Set
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Invalid_Buffer
        End If

        moDateOfDayDownloaded = Nothing
        moOdometerValueMidnight = Nothing
        moVuCardIWData = Nothing
        moVuActivityDailyData = Nothing
        moVuPlaceDailyWorkPeriodData = Nothing
        moVuSpecificConditionData = Nothing
        moVuGNSSCDData = Nothing
        moSignature = Nothing
        miEndOffset = 0
    End Sub

    Private Sub Expand()
        If (meStatus = Enumerations.Status.Valid_Data_Set) Then
            ' A VuTransferRecord has a fixed layout read by offsets. Every other TrepID goes
            ' through the record-array parser in ExpandTrep22.
            If miTrepID = DigitalTREP.VuTransferRecord Then
                ' Parsing starts after a 2-byte prefix, which Check also leaves out of the
                ' signed data.
                Dim liOffset As Integer = 2
                Try
                    moDateOfDayDownloaded = New TimeReal(ByteConverter.SubArray(myBuffer, liOffset, 4))
                    liOffset += 4
                    moOdometerValueMidnight = New OdometerShort(ByteConverter.SubArray(myBuffer, liOffset, 3))
                    liOffset += 3

                    ' Each block starts with its own count, and its length includes the count
                    ' bytes, e.g. 3 card records give 2 + 3 * 129 = 389 bytes.
                    Dim liNumberOfRecords As Integer = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, liOffset, 2))
                    Dim liLength As Integer = 2 + (liNumberOfRecords * 129)
                    ' The slice passed on keeps the 2-byte count; VuCardIWData starts its
                    ' records at offset 2.
                    moVuCardIWData = New VuCardIWData(ByteConverter.SubArray(myBuffer, liOffset, liLength))
                    liOffset += liLength

                    liNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, liOffset, 2))
                    ' Activity changes take 2 bytes each, e.g. 10 changes make 2 + 10 * 2 = 22
                    ' bytes.
                    liLength = 2 + (liNumberOfRecords * 2)
                    moVuActivityDailyData = New VuActivityDailyData(ByteConverter.SubArray(myBuffer, liOffset, liLength))
                    liOffset += liLength

                    ' Place records have a 1-byte count and take 28 bytes each.
                    liNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, liOffset, 1))
                    liLength = 1 + (liNumberOfRecords * 28)
                    moVuPlaceDailyWorkPeriodData = New VuPlaceDailyWorkPeriodData(ByteConverter.SubArray(myBuffer, liOffset, liLength))
                    liOffset += liLength

                    ' Specific conditions have a 2-byte count and take 5 bytes each.
                    liNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, liOffset, 2))
                    liLength = 2 + (liNumberOfRecords * 5)
                    moVuSpecificConditionData = New VuSpecificConditionData(ByteConverter.SubArray(myBuffer, liOffset, liLength))
                    liOffset += liLength

                    ' The 128-byte signature is taken only if that many bytes remain.
                    ' Otherwise Signature stays Nothing and Check reports
                    ' Verify_No_Signature_Exists.
                    If (liOffset + cn_Signature_Length) <= myBuffer.Length Then
                        moSignature = New Signature(ByteConverter.SubArray(myBuffer, liOffset, cn_Signature_Length))
                    End If

                    meStatus = Enumerations.Status.Expanded
                Catch ex As Exception
                    ' Any exception while parsing sets Validation_Error. Parts built before
                    ' the failure stay set, and Expand will not run again for this buffer.
                    meStatus = Enumerations.Status.Validation_Error
                End Try
            Else
                ExpandTrep22()
            End If
        End If
    End Sub

    Private Sub ExpandTrep22()
        Dim liOffset As Integer = 0
        ' VU2 works on the same buffer, so every offset it returns is a position in myBuffer.
        Dim loVU2 As VU2 = New VU2(myBuffer)
        Dim lnData() As Byte = Nothing

        Try
            ' The signed data begins at the date-of-day-downloaded record.
            liOffset = loVU2.FindTrepOffset(miTrepID, RecordType.EF_Date_Of_Day_Downloaded)
            miStartSignData = liOffset
            ' Each call reads the record array of the given type at liOffset, puts its data
            ' into lnData and returns the offset after it.
            liOffset = loVU2.GetDataFromRecordArray(RecordType.EF_Date_Of_Day_Downloaded, liOffset, False, lnData)
            moDateOfDayDownloaded = New TimeReal(lnData)

            liOffset = loVU2.GetDataFromRecordArray(RecordType.EF_Km_Driver, liOffset, False, lnData)
            moOdometerValueMidnight = New OdometerShort(lnData)

            liOffset = loVU2.GetDataFromRecordArray(RecordType.VuCardIWData, liOffset, True, lnData)
            moVuCardIWData = New VuCardIWData(lnData)
            ' VuCardIWData uses its 131-byte record layout only when this TrepID equals
            ' DigitalTREP.VuCardIWData.
            moVuCardIWData.TrepID = miTrepID

            liOffset = loVU2.GetDataFromRecordArray(RecordType.VuActivityDailyData, liOffset, True, lnData)
            moVuActivityDailyData = New VuActivityDailyData(lnData)
            moVuActivityDailyData.TrepID = miTrepID

            liOffset = loVU2.GetDataFromRecordArray(RecordType.VuPlaceDailyWorkPeriodData, liOffset, True, lnData)
            moVuPlaceDailyWorkPeriodData = New VuPlaceDailyWorkPeriodData(lnData)
            moVuPlaceDailyWorkPeriodData.TrepID = miTrepID

            liOffset = loVU2.GetDataFromRecordArray(RecordType.VuGNSSCDData, liOffset, True, lnData)
            moVuGNSSCDData = New VuGNSSCDData(lnData)

            liOffset = loVU2.GetDataFromRecordArray(RecordType.VuSpecificConditionData, liOffset, True, lnData)
            moVuSpecificConditionData = New VuSpecificConditionData(lnData)
            moVuSpecificConditionData.TrepID = miTrepID

            ' The signed range ends here, after the specific conditions and before the
            ' signature record.
            miEndSignData = liOffset
            ' An empty or reversed range leaves nothing to verify. The status stays
            ' Validation_Error, so Expand does not run again.
            If (miEndSignData - miStartSignData) <= 0 Then
                meStatus = Enumerations.Status.Validation_Error
                Exit Sub
            End If

            ' Sign. der VuTransferRecord
            liOffset = loVU2.GetDataFromRecordArray(RecordType.VuSignature, liOffset, False, lnData)

            ' Es sind nicht alle VuTransferRecord signiert, daher ohne Signature weiter
            If Not lnData Is Nothing Then
                moSignature = New Signature(lnData)
            End If
            meStatus = Enumerations.Status.Expanded
            ' Points just past the signature record array, and is set only when parsing
            ' succeeded.
            miEndOffset = liOffset
        Catch ex As Exception
            meStatus = Enumerations.Status.Validation_Error
        End Try
    End Sub

    Public ReadOnly Property TimeReal() As TimeReal
        Get
            Expand()
            TimeReal = moDateOfDayDownloaded
        End Get
    End Property

    Public ReadOnly Property OdometerValueMidnight() As OdometerShort
        Get
            Expand()
            OdometerValueMidnight = moOdometerValueMidnight
        End Get
    End Property

    Public ReadOnly Property VuCardIWData() As VuCardIWData
        Get
            Expand()
            VuCardIWData = moVuCardIWData
        End Get
    End Property

    Public ReadOnly Property VuActivityDailyData() As VuActivityDailyData
        Get
            Expand()
            VuActivityDailyData = moVuActivityDailyData
        End Get
    End Property

    Public ReadOnly Property VuPlaceDailyWorkPeriodData() As VuPlaceDailyWorkPeriodData
        Get
            Expand()
            VuPlaceDailyWorkPeriodData = moVuPlaceDailyWorkPeriodData
        End Get
    End Property

    Public ReadOnly Property VuGNSSCDData() As VuGNSSCDData
        Get
            Expand()
            VuGNSSCDData = moVuGNSSCDData
        End Get
    End Property

    Public ReadOnly Property VuSpecificConditionData() As VuSpecificConditionData
        Get
            Expand()
            VuSpecificConditionData = moVuSpecificConditionData
        End Get
    End Property

    Public Overrides Property Signature() As Tacho.Signature
        Get
            Expand()
            Signature = MyBase.Signature
        End Get

        Set(ByVal Value As Tacho.Signature)
            moSignature = Value
        End Set
    End Property

    ''' <summary>
    ''' After this call the status holds the result instead of the parse state:
    ''' Verify_No_Signature_Exists, Signature_Successfully_Verified or Signature_Error.
    ''' </summary>
    Public Overrides Sub Check(ByVal MemberStateCertificate As Tacho.Certificate, ByVal EquipmentCertificate As Tacho.Certificate)
        Expand()

        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.Verify_No_Signature_Exists
            Exit Sub
        End If

        Dim lnData() As Byte

        Dim llValid As Boolean = False
        ' Every TrepID but VuTransferRecord was parsed by ExpandTrep22, so it is checked as the
        ' second generation.
        If miTrepID <> DigitalTREP.VuTransferRecord Then
            ' For a buffer of one byte or less, llValid stays False and the status becomes
            ' Signature_Error.
            If myBuffer.Length > 1 Then
                ' The signed bytes are those recorded by ExpandTrep22, from the date record up
                ' to the signature.
                lnData = ByteConverter.SubArray(myBuffer, miStartSignData, (miEndSignData - miStartSignData))
                llValid = moSignature.Check2Gen(lnData, MemberStateCertificate, EquipmentCertificate)
            End If
        Else
            ' The signed data lies between the 2-byte prefix and the trailing 128-byte
            ' signature. For example, a 500-byte buffer signs bytes 2 to 371, which is 370
            ' bytes.
            lnData = ByteConverter.SubArray(myBuffer, 2, (myBuffer.Length - cn_Signature_Length - 2))
            llValid = moSignature.Check(lnData, MemberStateCertificate, EquipmentCertificate)
        End If

        If llValid Then
            meStatus = Enumerations.Status.Signature_Successfully_Verified
        Else
            meStatus = Enumerations.Status.Signature_Error
        End If
    End Sub
End Class
