' Wraps raw byte blocks for specific conditions, GNSS accumulated and continuous driving, workshop
' calibrations, seal data, a calibration counter, sensor installation data and control activities,
' and turns them into typed records on demand. Each class stores its bytes through SetBuffer,
' which checks the length, sets the status to IsSet or notSet and clears every cached part, so a
' new buffer always starts a fresh parse. Expand runs only while the status is IsSet: it slices
' the buffer at fixed offsets into record objects held in 1-based Collection wrappers, then sets
' Expanded so the slicing happens once. Every record accessor calls Expand first. Classes derived
' from TachoSignature also verify the raw buffer in Check through Check or Check2Gen and write the
' outcome into the same status. The buffer has to be set first, then the signature and any
' generation flag, and Check last.
Imports GARTENIA.Strings


''' <summary>
''' Keeps a block of specific-condition data as raw bytes and splits it on the first read into
''' 5-byte SpecificConditionRecord items. Check verifies the untouched raw bytes, not the parsed
''' records.
''' </summary>
Public Class SpecificConditions

    Inherits TachoSignature

    ' Alle Verweisen sind Seiten in Appendix 2.
    ' 2805 SpecificConditions								4 x 5 
    ' 1890 !!!	Field Name:
    ' 1890	SpecificConditionRecords									1 x 20
    ' 1765	SignatureSpecificConditionData							64 (128)
    ' 2455	SpecificConditionRecord

    Private moSpecificConditionRecords As SpecificConditionRecords

    ''' <summary>
    ''' Leaves the object Undefined with no buffer. Expand does nothing in that state, so
    ''' SpecificConditionRecords returns Nothing until a buffer is assigned.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Undefined
    End Sub

    ''' <summary>
    ''' Goes through SetBuffer, so the same length rule, status change and reset apply as for the
    ''' Buffer setter.
    ''' </summary>
    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    ''' <summary>
    ''' Any non-empty array is accepted as IsSet, and an empty one leaves the buffer Nothing and the
    ''' status notSet. Passing Nothing fails at Buffer.Length. The parsed records and the signature
    ''' are dropped on every call, so a signature must be assigned after the buffer, or Check will
    ''' report NoSignature.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.IsSet
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.notSet
        End If
        moSpecificConditionRecords = Nothing
        moSignature = Nothing
    End Sub

    ''' <summary>
    ''' Acts only while the status is IsSet and then sets Expanded, so the buffer is parsed once and
    ''' later calls return the cached collection. Records are cut every 5 bytes from offset 0. A
    ''' 20-byte buffer gives offsets 0, 5, 10 and 15, which is four records.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Enumerations.Status.IsSet Then
            moSpecificConditionRecords = New SpecificConditionRecords
            Try
                ' Eigentlich immer 4 * 5, aber zur Sicherheit dieses Verfahren
                For i As Integer = 0 To myBuffer.Length - 1 Step 5
                    ' Each record gets its own 5-byte slice starting at the loop offset.
                    Dim specificConditionRecord As New SpecificConditionRecord(ByteConverter.SubArray(myBuffer, i, 5))
                    moSpecificConditionRecords.Add(specificConditionRecord)
                Next
            Catch ex As Exception
                ' Do nothing
            End Try
            ' Any exception while building a record ends the loop without reaching the caller. The
            ' records added before it stay in the collection, and the status still moves to
            ' Expanded, so the parse is not tried again.
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    ''' <summary>
    ''' Triggers the one-time parse. Returns Nothing when no non-empty buffer was ever set, and an
    ''' empty collection when the buffer was set but the first record failed.
    ''' </summary>
    Public ReadOnly Property SpecificConditionRecords() As SpecificConditionRecords
        Get
            Expand()
            Return moSpecificConditionRecords
        End Get
    End Property

    ''' <summary>
    ''' Plain storage in the base field. A later Buffer assignment clears it again.
    ''' </summary>
    Public Overrides Property Signature() As Signature
        Get
            Return moSignature
        End Get
        Set(ByVal Value As Signature)
            moSignature = Value
        End Set
    End Property

    ''' <summary>
    ''' Expand runs first because the status written below replaces IsSet. Since Expand acts only on
    ''' IsSet, records not parsed before this point would never be parsed afterwards, and the record
    ''' property would keep returning Nothing.
    ''' </summary>
    Public Overrides Sub Check(ByVal MemberStateCertificate As Certificate, _
                                    ByVal EquipmentCertificate As Certificate)
        Expand()
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            Dim bCheck As Boolean = False
            ' The length of the member-state certificate buffer picks the verification path.
            ' Longer than cn_Certificate_Length goes to Check2Gen, otherwise Check is used. Both
            ' get the whole raw buffer and both certificates.
            If MemberStateCertificate.Buffer.Length > cn_Certificate_Length Then
                bCheck = moSignature.Check2Gen(myBuffer, MemberStateCertificate, EquipmentCertificate)
            Else
                bCheck = moSignature.Check(myBuffer, MemberStateCertificate, EquipmentCertificate)
            End If
            ' The result replaces the status with CheckOK or CheckFailed. NoSignature is set above
            ' when no signature was assigned.
            If bCheck Then
                meStatus = Enumerations.Status.CheckOK
            Else
                meStatus = Enumerations.Status.CheckFailed
            End If
        End If
    End Sub

End Class


''' <summary>
''' Holds a GNSS accumulated-driving block: a 2-byte pointer followed by 31-byte records. It is
''' parsed lazily and always verified through Check2Gen.
''' </summary>
Public Class GNSSAccumulatedDriving

    Inherits TachoSignature

    ''' <summary>
    ''' Filled from the first two buffer bytes by Expand. Before expansion it holds whatever was
    ''' last assigned through the property, 0 by default.
    ''' </summary>
    Private moGNSSADPointerNewestRecords As Integer
    Private moGNSSAccumulatedDrivingRecords As GNSSAccumulatedDrivingRecords

    Public Sub New()
        MyBase.New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Undefined
    End Sub

    ''' <summary>
    ''' Same length rule as the Buffer setter: fewer than 2 bytes gives notSet.
    ''' </summary>
    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    ''' <summary>
    ''' Expand reads the pointer from the buffer itself. A value assigned here does not steer which
    ''' records are read, and the first expansion overwrites it.
    ''' </summary>
    Public Property GNSSADPointerNewestRecords() As Integer
        Get
            Return moGNSSADPointerNewestRecords
        End Get
        Set(ByVal Value As Integer)
            moGNSSADPointerNewestRecords = Value
        End Set
    End Property

    ''' <summary>
    ''' Needs at least 2 bytes so the pointer can be read. A 1-byte or empty array becomes notSet.
    ''' The cached records and the signature are cleared each time.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 1 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.IsSet
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.notSet
        End If
        moGNSSAccumulatedDrivingRecords = Nothing
        moSignature = Nothing
    End Sub

    ''' <summary>
    ''' Reads records in stored order from offset 2 up to and including the slot the pointer names,
    ''' which is pointer + 1 records. With pointer 2 the loop bound is 3 * 31 + 1 = 94, so offsets
    ''' 2, 33 and 64 are read and 95 lies past the bound. Slots after the pointer are not read at
    ''' all.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Enumerations.Status.IsSet Then
            moGNSSADPointerNewestRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, 0, 2))
            moGNSSAccumulatedDrivingRecords = New GNSSAccumulatedDrivingRecords
            For i As Integer = 2 To (moGNSSADPointerNewestRecords + 1) * 31 + 1 Step 31
                ' A record that would run past the buffer ends the loop. With 95 bytes the record
                ' at 64 ends exactly at 95 and is kept. With 94 bytes it is dropped and only two
                ' records remain.
                If i + 31 > myBuffer.Length Then Exit For
                Dim GNSSAccumulatedDrivingRecord As New GNSSAccumulatedDrivingRecord(ByteConverter.SubArray(myBuffer, i, 31))
                moGNSSAccumulatedDrivingRecords.Add(GNSSAccumulatedDrivingRecord)
            Next
            ' Set even when the loop read nothing, so the accessor then returns an empty
            ' collection rather than Nothing.
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    ''' <summary>
    ''' Nothing comes back only when the buffer was never set or held fewer than 2 bytes.
    ''' </summary>
    Public ReadOnly Property GNSSAccumulatedDrivingRecords() As GNSSAccumulatedDrivingRecords
        Get
            Expand()
            Return moGNSSAccumulatedDrivingRecords
        End Get
    End Property

    ''' <summary>
    ''' Unlike the classes that test the certificate length, this one always verifies with
    ''' Check2Gen. Expand runs first so the records are parsed before the status is replaced.
    ''' </summary>
    Public Overrides Sub Check(ByVal MemberStateCertificate As Certificate, _
                                    ByVal EquipmentCertificate As Certificate)
        Expand()
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            If moSignature.Check2Gen(myBuffer, MemberStateCertificate, EquipmentCertificate) Then
                meStatus = Enumerations.Status.CheckOK
            Else
                meStatus = Enumerations.Status.CheckFailed
            End If
        End If
    End Sub

End Class

''' <summary>
''' Wraps a Visual Basic Collection, whose positions start at 1. Item(1) is the first record added,
''' and index 0 or an index above Count fails.
''' </summary>
Public Class GNSSAccumulatedDrivingRecords

    ' Alle Verweisen sind Seiten in Appendix 2 gemiss Appendix 7.
    ' 2830 GNSSAccumulatedDriving: number of records between 1 and 4 Char	1 
    ' 2830 GNSSAccumulatedDrivingRecord 							1 x 3
    ' 2255 GNSSAccumulatedDrivingRecord							31

    Private moGNSSAccumulatedDrivingRecords As Collection

    Public Sub New()
        MyBase.New()
        moGNSSAccumulatedDrivingRecords = New Collection
    End Sub

    Public Sub Add(ByVal GNSSAccumulatedDrivingRecord As GNSSAccumulatedDrivingRecord)
        moGNSSAccumulatedDrivingRecords.Add(GNSSAccumulatedDrivingRecord)
    End Sub

    ''' <summary>
    ''' Returns the stored element as the record type, counted from 1 in the order in which Expand
    ''' added the records.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As GNSSAccumulatedDrivingRecord
        Get
            Return moGNSSAccumulatedDrivingRecords(Index)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return moGNSSAccumulatedDrivingRecords.Count
        End Get
    End Property

End Class

''' <summary>
''' One 31-byte accumulated-driving record. Bytes 0 to 3 hold the time stamp, 4 to 17 the GNSS place
''' record, and 28 to 30 the odometer value. Bytes 18 to 27 are not decoded by this class.
''' </summary>
Public Class GNSSAccumulatedDrivingRecord

    ' Alle Verweisen sind Seiten in Appendix 2 gemiss Appendix 7.
    ' 2830 GNSSAccumulatedDriving: number of records between 1 and 4 Char	1 
    ' 2830 GNSSAccumulatedDrivingRecord 							1 x 3
    ' 2255 GNSSAccumulatedDrivingRecord							    31

    Private moTimeStamp As TimeReal
    Private moGNSSPlaceRecord As GNSSPlaceRecord
    Private moVehicleOdometerValue As OdometerShort 

    Private myBuffer() As Byte

    Private meStatus As Enumerations.Status

    Public Sub New()
        MyBase.New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Undefined
    End Sub

    ''' <summary>
    ''' Same rule as the Buffer setter: empty gives notSet, anything else gives IsSet.
    ''' </summary>
    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    ''' <summary>
    ''' Goes from Undefined or notSet to IsSet on a non-empty buffer, and to Expanded after the
    ''' first accessor call.
    ''' </summary>
    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property

    ''' <summary>
    ''' Only emptiness is checked here. The 31-byte length that Expand relies on comes from
    ''' GNSSAccumulatedDriving, which always passes 31-byte slices.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.IsSet
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.notSet
        End If
        moTimeStamp = Nothing
        moGNSSPlaceRecord = Nothing
        moVehicleOdometerValue = Nothing
        moGNSSPlaceRecord = Nothing
    End Sub

    ''' <summary>
    ''' Builds all three parts in one go on the first accessor call and switches to Expanded. The
    ''' parts then stay cached until a new buffer is assigned.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Enumerations.Status.IsSet Then
            moTimeStamp = New TimeReal(ByteConverter.SubArray(myBuffer, 0, 4))
            moGNSSPlaceRecord = New GNSSPlaceRecord(ByteConverter.SubArray(myBuffer, 4, 14))
            moVehicleOdometerValue = New OdometerShort(ByteConverter.SubArray(myBuffer, 28, 3))
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    ''' <summary>
    ''' Each accessor triggers the one-time parse. The accessor returns Nothing when no non-empty
    ''' buffer was set.
    ''' </summary>
    Public ReadOnly Property TimeStamp() As TimeReal
        Get
            Expand()
            Return moTimeStamp
        End Get
    End Property

    Public ReadOnly Property VehicleOdometerValue() As OdometerShort
        Get
            Expand()
            Return moVehicleOdometerValue
        End Get
    End Property

    Public ReadOnly Property GNSSPlaceRecord() As GNSSPlaceRecord
        Get
            Expand()
            Return moGNSSPlaceRecord
        End Get
    End Property

End Class

''' <summary>
''' Holds a GNSS continuous-driving block: a 2-byte pointer, then 18-byte records. It uses the same
''' pointer-bounded reading as the accumulated-driving block and always verifies with Check2Gen.
''' </summary>
Public Class GNSSContinuousDriving

    Inherits TachoSignature

    ' Appendix 1, 7.5.1.2.2 Convenient organization
    ' Appendix 1, 7.5.1.2.3 Latest record pointer

    Private moGNSSCDPointerNewestRecords As Integer
    Private moGNSSContinuousDrivingRecords As GNSSContinuousDrivingRecords

    Public Sub New()
        MyBase.New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Undefined
    End Sub

    ''' <summary>
    ''' Fewer than 2 bytes gives notSet, as in the setter.
    ''' </summary>
    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    ''' <summary>
    ''' As with the accumulated-driving pointer, assigning here does not change which records Expand
    ''' reads. Expand overwrites the value from the buffer.
    ''' </summary>
    Public Property GNSSCDPointerNewestRecords() As Integer
        Get
            Return moGNSSCDPointerNewestRecords
        End Get
        Set(ByVal Value As Integer)
            moGNSSCDPointerNewestRecords = Value
        End Set
    End Property

    ''' <summary>
    ''' Requires at least 2 bytes for the pointer. Clears the records and the signature, so the
    ''' signature must be assigned afterwards.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 1 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.IsSet
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.notSet
        End If
        moGNSSContinuousDrivingRecords = Nothing
        moSignature = Nothing
    End Sub

    ''' <summary>
    ''' Reads pointer + 1 records in stored order from offset 2. With pointer 1 the bound is 2 * 18
    ''' + 1 = 37, so offsets 2 and 20 are read. Both fit only when the buffer has at least 38 bytes.
    ''' Pointer 0 gives the single record at offset 2.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Enumerations.Status.IsSet Then
            moGNSSCDPointerNewestRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, 0, 2))
            moGNSSContinuousDrivingRecords = New GNSSContinuousDrivingRecords
            For i As Integer = 2 To (moGNSSCDPointerNewestRecords + 1) * 18 + 1 Step 18
                ' Stops at the first record that would end past the buffer. Records already added
                ' stay.
                If i + 18 > myBuffer.Length Then Exit For
                Dim gNSSContinuousDrivingRecord As New GNSSContinuousDrivingRecord(ByteConverter.SubArray(myBuffer, i, 18))
                moGNSSContinuousDrivingRecords.Add(gNSSContinuousDrivingRecord)
            Next
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Public ReadOnly Property GNSSContinuousDrivingRecords() As GNSSContinuousDrivingRecords
        Get
            Expand()
            Return moGNSSContinuousDrivingRecords
        End Get
    End Property

    ''' <summary>
    ''' Always uses Check2Gen. Expand runs first because the written status ends IsSet and would
    ''' block later parsing.
    ''' </summary>
    Public Overrides Sub Check(ByVal MemberStateCertificate As Certificate, _
                                    ByVal EquipmentCertificate As Certificate)
        Expand()
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            If moSignature.Check2Gen(myBuffer, MemberStateCertificate, EquipmentCertificate) Then
                meStatus = Enumerations.Status.CheckOK
            Else
                meStatus = Enumerations.Status.CheckFailed
            End If
        End If
    End Sub

End Class

''' <summary>
''' Positions start at 1, as in the underlying Collection. Count is the number of records Expand
''' added.
''' </summary>
Public Class GNSSContinuousDrivingRecords

    ' Appendix 2, 2.1.65 GNSSContinuousDriving

    Private moGNSSContinuousDrivingRecords As Collection

    Public Sub New()
        MyBase.New()
        moGNSSContinuousDrivingRecords = New Collection
    End Sub

    Public Sub Add(ByVal GNSSContinuousDrivingRecord As GNSSContinuousDrivingRecord)
        moGNSSContinuousDrivingRecords.Add(GNSSContinuousDrivingRecord)
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Integer) As GNSSContinuousDrivingRecord
        Get
            Return moGNSSContinuousDrivingRecords(Index)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return moGNSSContinuousDrivingRecords.Count
        End Get
    End Property

End Class


''' <summary>
''' One 18-byte continuous-driving record. Bytes 0 to 3 hold the time stamp and bytes 4 to 17 the
''' GNSS place record.
''' </summary>
Public Class GNSSContinuousDrivingRecord

    ' Appendix 2, 2.1.65 GNSSContinuousDriving

    Private moTimeStamp As TimeReal
    Private moGNSSPlaceRecord As GNSSPlaceRecord

    Private myBuffer() As Byte

    Private meStatus As Enumerations.Status

    Public Sub New()
        MyBase.New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Undefined
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property

    ''' <summary>
    ''' Only emptiness is checked. GNSSContinuousDriving always passes 18-byte slices, which is what
    ''' Expand expects.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.IsSet
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.notSet
        End If
        moTimeStamp = Nothing
        moGNSSPlaceRecord = Nothing
        moGNSSPlaceRecord = Nothing
    End Sub

    ''' <summary>
    ''' Parses both parts once, on the first accessor call, then marks the record Expanded.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Enumerations.Status.IsSet Then
            moTimeStamp = New TimeReal(ByteConverter.SubArray(myBuffer, 0, 4))
            moGNSSPlaceRecord = New GNSSPlaceRecord(ByteConverter.SubArray(myBuffer, 4, 14))
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Public ReadOnly Property TimeStamp() As TimeReal
        Get
            Expand()
            Return moTimeStamp
        End Get
    End Property

    Public ReadOnly Property GNSSPlaceRecord() As GNSSPlaceRecord
        Get
            Expand()
            Return moGNSSPlaceRecord
        End Get
    End Property

End Class

''' <summary>
''' Holds a 2-byte calibration counter together with its signature. There are no parts to parse, so
''' there is no Expand, and Check verifies the two raw bytes directly.
''' </summary>
Public Class NoOfCalibrationsSinceDownload

    Inherits TachoSignature

    Public Sub New()
        MyBase.New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Undefined
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    ''' <summary>
    ''' Only exactly 2 bytes are accepted. A 1-byte or 3-byte array clears the buffer and sets
    ''' notSet, just like an empty one.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length = 2 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.IsSet
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.notSet
        End If
        moSignature = Nothing
    End Sub

    ''' <summary>
    ''' Decodes the two stored bytes through ByteConverter.ToInt32 when the status compares above 0,
    ''' otherwise returns 0. Check replaces the status with its outcome. Whether a value still comes
    ''' back after Check therefore depends on that outcome's numeric value in Enumerations.Status.
    ''' </summary>
    Public Function ToInt32() As Integer
        If meStatus > 0 Then
            Return ByteConverter.ToInt32(myBuffer)
        Else
            Return 0
        End If
    End Function

    Public Overrides Property Signature() As Signature
        Get
            Return moSignature
        End Get
        Set(ByVal Value As Signature)
            moSignature = Value
        End Set
    End Property

    ''' <summary>
    ''' No Expand call, since nothing needs parsing. The verification path is chosen by certificate
    ''' length, the same way as in SpecificConditions.
    ''' </summary>
    Public Overrides Sub Check(ByVal MemberStateCertificate As Certificate, _
                                    ByVal EquipmentCertificate As Certificate)
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            Dim bCheck As Boolean = False
            If MemberStateCertificate.Buffer.Length > cn_Certificate_Length Then
                bCheck = moSignature.Check2Gen(myBuffer, MemberStateCertificate, EquipmentCertificate)
            Else
                bCheck = moSignature.Check(myBuffer, MemberStateCertificate, EquipmentCertificate)
            End If
            If bCheck Then
                meStatus = Enumerations.Status.CheckOK
            Else
                meStatus = Enumerations.Status.CheckFailed
            End If
        End If
    End Sub

End Class

''' <summary>
''' Holds the workshop card calibration block: a 2-byte total number, then a pointer and fixed-size
''' calibration records. Generation2 decides both the record size and the order in which records are
''' returned.
''' </summary>
Public Class WorkshopCardCalibrationData

    Inherits TachoSignature

    ' Appendix 1
    ' 7.4.2.2.1 Convenient organization

    Private moCalibrationTotalNumber As CalibrationTotalNumber
    Private moWorkshopCardCalibrationRecords As WorkshopCardCalibrationRecords

    ''' <summary>
    ''' True selects 178-byte records read in stored order from offset 4. False selects 105-byte
    ''' records read from offset 3, oldest first.
    ''' </summary>
    Private mbGeneration2 As Boolean

    Public Sub New()
        MyBase.New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Undefined
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    ''' <summary>
    ''' Must be set before the first accessor call or Check. Expand runs only once, and SetBuffer
    ''' does not reset this flag, so it survives a new buffer.
    ''' </summary>
    Public Property Generation2() As Boolean
        Get
            Return mbGeneration2
        End Get
        Set(ByVal Value As Boolean)
            mbGeneration2 = Value
        End Set
    End Property

    ''' <summary>
    ''' Any non-empty array is accepted. The total number, the records and the signature are
    ''' cleared, and the next accessor call parses again.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.IsSet
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.notSet
        End If
        moCalibrationTotalNumber = Nothing
        moWorkshopCardCalibrationRecords = Nothing
        moSignature = Nothing
    End Sub

    Private Sub Expand()
        If meStatus = Enumerations.Status.IsSet Then

            ' 7.4.2.2.1 Convenient organization
            '
            ' WorkshopCardCalibrationData
            '    CalibrationTotalNumber - 2 Byte
            '    CalibrationPointerNewestRecord - 2 Byte
            '    CalibrationRecords
            '       CalibrationRecord

            moCalibrationTotalNumber = New CalibrationTotalNumber(ByteConverter.SubArray(myBuffer, 0, 2))
            ' Created before the generation split, so both branches add to the same empty
            ' collection.
            moWorkshopCardCalibrationRecords = New WorkshopCardCalibrationRecords

            ' 105 bytes per first-generation record. The generation-2 branch replaces it with 178.
            Dim iRecordSize As Integer = 105
            ' First-generation start: the pointer is one byte at offset 2 and the records begin at
            ' offset 3, so the slot after the newest starts at (pointer + 1) * 105 + 3. Pointer 1
            ' gives 2 * 105 + 3 = 213.
            Dim iStartNewestRecord As Integer = (ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, 2, 1)) + 1) * iRecordSize + 3
            ' newest record
            If mbGeneration2 Then
                ' generation 2
                iRecordSize = 178
                ' Generation 2 does not use a pointer and reads as many records as the 2-byte
                ' total at offset 0 states, starting at offset 4. A total of 3 gives a bound of
                ' 534 and offsets 4, 182 and 360. A total of 0 gives a bound below 4 and no
                ' records.
                iStartNewestRecord = (ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, 0, 2))) * iRecordSize
                For i As Integer = 4 To iStartNewestRecord Step iRecordSize
                    ' The record at offset 360 needs a buffer of at least 538 bytes. A shorter
                    ' buffer ends the loop there, keeping the earlier records.
                    If i + iRecordSize > myBuffer.Length Then Exit For
                    Dim workshopCardCalibrationRecord As New WorkshopCardCalibrationRecord(ByteConverter.SubArray(myBuffer, i, iRecordSize))
                    moWorkshopCardCalibrationRecords.Add(workshopCardCalibrationRecord)
                Next

            Else
                ' generation 1
                ' older records than newest record
                For i As Integer = iStartNewestRecord To myBuffer.Length - 1 Step iRecordSize
                    ' The first pass adds the slots after the newest one, so the oldest come
                    ' first. With pointer 1 and a 528-byte buffer it reads offsets 213, 318 and
                    ' 423, and the last one ends exactly at 528.
                    If i + iRecordSize > myBuffer.Length Then Exit For
                    Dim workshopCardCalibrationRecord As New WorkshopCardCalibrationRecord(ByteConverter.SubArray(myBuffer, i, iRecordSize))
                    moWorkshopCardCalibrationRecords.Add(workshopCardCalibrationRecord)
                Next
                ' newest record
                For i As Integer = (3) To iStartNewestRecord - 1 Step iRecordSize
                    ' The second pass adds slots 0 up to the pointer, so the newest record comes
                    ' last. With pointer 1 it reads offsets 3 and 108, for five records in total
                    ' from 528 bytes. If the pointer is the last slot, the first pass reads
                    ' nothing and this pass returns all records in stored order.
                    If i + iRecordSize > myBuffer.Length Then Exit For
                    Dim workshopCardCalibrationRecord As New WorkshopCardCalibrationRecord(ByteConverter.SubArray(myBuffer, i, iRecordSize))
                    moWorkshopCardCalibrationRecords.Add(workshopCardCalibrationRecord)
                Next
            End If
            ' Set in both generations, even when no record fit, so the accessor returns an empty
            ' collection rather than Nothing.
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Public ReadOnly Property CalibrationTotalNumber() As CalibrationTotalNumber
        Get
            Expand()
            Return moCalibrationTotalNumber
        End Get
    End Property

    Public ReadOnly Property WorkshopCardCalibrationRecords() As WorkshopCardCalibrationRecords
        Get
            Expand()
            Return moWorkshopCardCalibrationRecords
        End Get
    End Property

    Public Overrides Property Signature() As Signature
        Get
            Return moSignature
        End Get
        Set(ByVal Value As Signature)
            moSignature = Value
        End Set
    End Property

    ''' <summary>
    ''' Expand runs before the status is replaced by the check outcome, because afterwards the
    ''' status is no longer IsSet and parsing would never happen.
    ''' </summary>
    Public Overrides Sub Check(ByVal MemberStateCertificate As Certificate, _
                                    ByVal EquipmentCertificate As Certificate)
        Expand()
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            Dim bCheck As Boolean = False
            If MemberStateCertificate.Buffer.Length > cn_Certificate_Length Then
                bCheck = moSignature.Check2Gen(myBuffer, MemberStateCertificate, EquipmentCertificate)
            Else
                bCheck = moSignature.Check(myBuffer, MemberStateCertificate, EquipmentCertificate)
            End If
            If bCheck Then
                meStatus = Enumerations.Status.CheckOK
            Else
                meStatus = Enumerations.Status.CheckFailed
            End If
        End If
    End Sub

End Class

''' <summary>
''' Positions start at 1 and follow the order Expand produced, which is oldest first for generation
''' 1 and stored order for generation 2.
''' </summary>
Public Class WorkshopCardCalibrationRecords

    Private moWorkshopCardCalibrationRecords As Collection

    Public Sub New()
        MyBase.New()
        moWorkshopCardCalibrationRecords = New Collection
    End Sub

    Public Sub Add(ByVal WorkshopCardCalibrationRecord As WorkshopCardCalibrationRecord)
        moWorkshopCardCalibrationRecords.Add(WorkshopCardCalibrationRecord)
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Integer) As WorkshopCardCalibrationRecord
        Get
            Return moWorkshopCardCalibrationRecords(Index)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return moWorkshopCardCalibrationRecords.Count
        End Get
    End Property

End Class


''' <summary>
''' One calibration record with fixed offsets over its first 105 bytes. Longer buffers, such as the
''' 178-byte generation-2 records, also carry two more serial numbers and seal data from byte 105
''' on.
''' </summary>
Public Class WorkshopCardCalibrationRecord

    ' Appendix 1
    ' 7.4.2.2.1 Convenient organization
    '
    ' WorkshopCardCalibrationData
    '    CalibrationTotalNumber - 2 Byte
    '    CalibrationPointerNewestRecord - 2 Byte
    '    CalibrationRecords
    '       CalibrationRecord

    Private myBuffer() As Byte

    Private meStatus As Enumerations.Status

    Private moCalibrationPurpose As CalibrationPurpose
    Private moVehicleIdentificationNumber As VehicleIdentificationNumber
    Private moVehicleRegistration As VehicleRegistrationIdentification
    Private moWVehicleCharacteristicConstant As WVehicleCharacteristicConstant
    Private moKConstantOfRecordingEquipment As KConstantOfRecordingEquipment
    Private moLTyreCircumference As LTyreCircumference
    Private moTyreSize As TyreSize
    Private moAuthorisedSpeed As Speed
    Private moOldOdometerValue As OdometerShort
    Private moNewOdometerValue As OdometerShort
    Private moOldTimeValue As TimeReal
    Private moNewTimeValue As TimeReal
    Private moNextCalibrationDate As TimeReal
    Private moVuPartNumber As VuPartNumber
    Private moVuSerialNumber As ExtendedSerialNumber
    Private moSensorSerialNumber As ExtendedSerialNumber

    Private moSensorGNSSSerialNumber As ExtendedSerialNumber ' ab Gen 2 v2
    Private moRcmSerialNumber As ExtendedSerialNumber        ' ab Gen 2 v2
    Private moSealDataCard As SealDataCard                   ' ab Gen 2 v2

    Public Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Undefined
    End Sub

    ''' <summary>
    ''' Same length rule as the setter: fewer than 105 bytes gives notSet.
    ''' </summary>
    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property

    ''' <summary>
    ''' Buffers shorter than 105 bytes are refused: the status becomes notSet and every accessor
    ''' returns Nothing. Each assignment clears all cached parts, including the three optional ones.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)

        If Buffer.Length >= 105 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.IsSet
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.notSet
        End If
        moCalibrationPurpose = Nothing
        moVehicleIdentificationNumber = Nothing
        moVehicleRegistration = Nothing
        moWVehicleCharacteristicConstant = Nothing
        moKConstantOfRecordingEquipment = Nothing
        moLTyreCircumference = Nothing
        moTyreSize = Nothing
        moAuthorisedSpeed = Nothing
        moOldOdometerValue = Nothing
        moNewOdometerValue = Nothing
        moOldTimeValue = Nothing
        moNewTimeValue = Nothing
        moNextCalibrationDate = Nothing
        moVuPartNumber = Nothing
        moVuSerialNumber = Nothing
        moSensorSerialNumber = Nothing

        moSensorGNSSSerialNumber = Nothing
        moRcmSerialNumber = Nothing
        moSealDataCard = Nothing

    End Sub

    ''' <summary>
    ''' Parses every field at once on the first accessor call and then marks the record Expanded, so
    ''' later reads return the cached objects.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Enumerations.Status.IsSet Then

            ' 7.4.2.2.1 Convenient organization
            '
            ' WorkshopCardCalibrationData
            '    CalibrationTotalNumber - 2 Byte
            '    CalibrationPointerNewestRecord - 2 Byte
            '    CalibrationRecords
            '       CalibrationRecord

            ' CalibrationRecord
            '    CalibrationPurpose                - 1 Byte
            '    VehicleIdentificationNumber       - 17 Byte
            '    VehicleRegistrationIdentification - 15 Byte
            '    WVehicleCharacteristicConstant    - 2 Byte
            '       KConstantOfRecordingEquipment  - 2 Byte
            '       LTyreCircumference             - 2 Byte
            '    TyreSize                          - 15 Byte
            '    AuthorisedSpeed                   - 1 Byte
            '    OldOdometerValue                  - 3 Byte
            '    NewOdometerValue                  - 3 Byte
            '    OldTimeValue                      - 4 Byte
            '    NewTimeValue                      - 4 Byte
            '    NextCalibrationDate               - 4 Byte
            '    VuPartNumber                      - 16 Byte
            '    VuSerialNumber                    - 8 Byte
            '    === ab generation gen2 v2 ===
            '    SensorSerialNumber (Version >= 1) - 8 Byte
            '    SensorGNSSSerial                  - 8 Byte
            '    RcmSerial                         - 8 Byte 
            '    SealDataCard                      - Länge stehtim calibration record
            '

            ' calibrationPurpose
            ' vehicleIdentificationNumber    
            ' vehicleRegistration            
            ' wVehicleCharacteristicConstant 
            '     kConstantOfRecordingEquipment
            '     lTyreCircumference           
            ' tyreSize                
            ' authorisedSpeed         
            ' oldOdometerValue        
            ' newOdometerValue        
            ' oldTimeValue            
            ' newTimeValue            
            ' nextCalibrationDate     
            ' vuPartNumber            
            ' vuSerialNumber          
            ' sensorSerialNumber      

            moCalibrationPurpose = New CalibrationPurpose(ByteConverter.SubArray(myBuffer, 0, 1))
            ' Each field starts where the previous one ends. The purpose byte is at 0, the
            ' identification number at 1 to 17, and the registration at 18 to 32.
            moVehicleIdentificationNumber = New VehicleIdentificationNumber(ByteConverter.SubArray(myBuffer, 1, 17))
            moVehicleRegistration = New VehicleRegistrationIdentification(ByteConverter.SubArray(myBuffer, 18, 15))
            ' The constant at 33 is followed by the two 2-byte values at 35 and 37, and then the
            ' tyre size at 39 to 53.
            moWVehicleCharacteristicConstant = New WVehicleCharacteristicConstant(ByteConverter.SubArray(myBuffer, 33, 2))
            moKConstantOfRecordingEquipment = New KConstantOfRecordingEquipment(ByteConverter.SubArray(myBuffer, 35, 2))
            moLTyreCircumference = New LTyreCircumference(ByteConverter.SubArray(myBuffer, 37, 2))
            moTyreSize = New TyreSize(ByteConverter.SubArray(myBuffer, 39, 15))
            moAuthorisedSpeed = New Speed(ByteConverter.SubArray(myBuffer, 54, 1))
            ' The odometer values take 3 bytes each at 55 and 58. The three 4-byte times follow at
            ' 61, 65 and 69.
            moOldOdometerValue = New OdometerShort(ByteConverter.SubArray(myBuffer, 55, 3))
            moNewOdometerValue = New OdometerShort(ByteConverter.SubArray(myBuffer, 58, 3))
            moOldTimeValue = New TimeReal(ByteConverter.SubArray(myBuffer, 61, 4))
            moNewTimeValue = New TimeReal(ByteConverter.SubArray(myBuffer, 65, 4))
            moNextCalibrationDate = New TimeReal(ByteConverter.SubArray(myBuffer, 69, 4))
            moVuPartNumber = New VuPartNumber(ByteConverter.SubArray(myBuffer, 73, 16))
            moVuSerialNumber = New ExtendedSerialNumber(ByteConverter.SubArray(myBuffer, 89, 8))
            ' The sensor serial at 97 to 104 is read for every record, so the 105-byte minimum
            ' covers exactly this last fixed field.
            moSensorSerialNumber = New ExtendedSerialNumber(ByteConverter.SubArray(myBuffer, 97, 8))
            ' Only buffers longer than 105 bytes get the extra parts: the GNSS sensor serial at
            ' 105 to 112, the RCM serial at 113 to 120, and everything from 121 on as seal data. A
            ' 178-byte record leaves 178 - 121 = 57 bytes for the seal data.
            If myBuffer.Length > 105 Then
                moSensorGNSSSerialNumber = New ExtendedSerialNumber(ByteConverter.SubArray(myBuffer, 105, 8))
                moRcmSerialNumber = New ExtendedSerialNumber(ByteConverter.SubArray(myBuffer, 113, 8))
                moSealDataCard = New SealDataCard(ByteConverter.SubArray(myBuffer, 121, myBuffer.Length - 121))
            End If
            meStatus = Enumerations.Status.Expanded
        End If

    End Sub

    Public ReadOnly Property CalibrationPurpose() As CalibrationPurpose
        Get
            Expand()
            Return moCalibrationPurpose
        End Get
    End Property

    Public ReadOnly Property VehicleIdentificationNumber() As VehicleIdentificationNumber
        Get
            Expand()
            Return moVehicleIdentificationNumber
        End Get
    End Property

    Public ReadOnly Property VehicleRegistration() As VehicleRegistrationIdentification
        Get
            Expand()
            Return moVehicleRegistration
        End Get
    End Property

    Public ReadOnly Property WVehicleCharacteristicConstant() As WVehicleCharacteristicConstant
        Get
            Expand()
            Return moWVehicleCharacteristicConstant
        End Get
    End Property

    Public ReadOnly Property KConstantOfRecordingEquipment() As KConstantOfRecordingEquipment
        Get
            Expand()
            Return moKConstantOfRecordingEquipment
        End Get
    End Property

    Public ReadOnly Property LTyreCircumference() As LTyreCircumference
        Get
            Expand()
            Return moLTyreCircumference
        End Get
    End Property

    Public ReadOnly Property TyreSize() As TyreSize
        Get
            Expand()
            Return moTyreSize
        End Get
    End Property


    Public ReadOnly Property AuthorisedSpeed() As Speed
        Get
            Expand()
            Return moAuthorisedSpeed
        End Get
    End Property

    Public ReadOnly Property OldOdometerValue() As OdometerShort
        Get
            Expand()
            Return moOldOdometerValue
        End Get
    End Property

    Public ReadOnly Property NewOdometerValue() As OdometerShort
        Get
            Expand()
            Return moNewOdometerValue
        End Get
    End Property

    Public ReadOnly Property OldTimeValue() As TimeReal
        Get
            Expand()
            Return moOldTimeValue
        End Get
    End Property

    Public ReadOnly Property NewTimeValue() As TimeReal
        Get
            Expand()
            Return moNewTimeValue
        End Get
    End Property

    Public ReadOnly Property NextCalibrationDate() As TimeReal
        Get
            Expand()
            Return moNextCalibrationDate
        End Get
    End Property

    Public ReadOnly Property VuPartNumber() As VuPartNumber
        Get
            Expand()
            Return moVuPartNumber
        End Get
    End Property

    Public ReadOnly Property VuSerialNumber() As ExtendedSerialNumber
        Get
            Expand()
            Return moVuSerialNumber
        End Get
    End Property

    ''' <summary>
    ''' Nothing for 105-byte records, because Expand fills it only for longer buffers.
    ''' </summary>
    Public ReadOnly Property SensorGNSSSerialNumber() As ExtendedSerialNumber
        Get
            Expand()
            Return moSensorGNSSSerialNumber
        End Get
    End Property

    Public ReadOnly Property SensorSerialNumber() As ExtendedSerialNumber
        Get
            Expand()
            Return moSensorSerialNumber
        End Get
    End Property

    ''' <summary>
    ''' Nothing for 105-byte records, like the GNSS sensor serial.
    ''' </summary>
    Public ReadOnly Property RcmSerialNumber() As ExtendedSerialNumber
        Get
            Expand()
            Return moRcmSerialNumber
        End Get
    End Property

    ''' <summary>
    ''' Nothing for 105-byte records. Otherwise it holds all bytes from offset 121 to the end.
    ''' </summary>
    Public ReadOnly Property SealDataCard() As SealDataCard
        Get
            Expand()
            Return moSealDataCard
        End Get
    End Property

End Class

''' <summary>
''' Holds the seal data of a calibration record: a 2-byte count followed by 11-byte seal records,
''' parsed lazily into SealRecords.
''' </summary>
Public Class SealDataCard

    Private myBuffer() As Byte

    Private meStatus As Enumerations.Status

    Private moSealRecords As SealRecords

    Public Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Undefined
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property


    ''' <summary>
    ''' Only emptiness is checked here. Expand validates the count, and the loop stops at any record
    ''' that would run past the buffer.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.IsSet
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.notSet
        End If
        moSealRecords = Nothing
    End Sub


    Private Sub Expand()
        If meStatus = Enumerations.Status.IsSet Then

            ' 7.4.2.2.1 Convenient organization
            '
            ' WorkshopCardCalibrationData
            '    CalibrationTotalNumber - 2 Byte
            '    CalibrationPointerNewestRecord - 2 Byte
            '    CalibrationRecords
            '       CalibrationRecord

            ' CalibrationRecord
            '    CalibrationPurpose                - 1 Byte
            '    VehicleIdentificationNumber       - 17 Byte
            '    VehicleRegistrationIdentification - 15 Byte
            '    WVehicleCharacteristicConstant    - 2 Byte
            '       KConstantOfRecordingEquipment  - 2 Byte
            '       LTyreCircumference             - 2 Byte
            '    TyreSize                          - 15 Byte
            '    AuthorisedSpeed                   - 1 Byte
            '    OldOdometerValue                  - 3 Byte
            '    NewOdometerValue                  - 3 Byte
            '    OldTimeValue                      - 4 Byte
            '    NewTimeValue                      - 4 Byte
            '    NextCalibrationDate               - 4 Byte
            '    VuPartNumber                      - 16 Byte
            '    VuSerialNumber                    - 8 Byte
            '    === ab generation gen2 v2 ===
            '    SensorSerialNumber                - 8 Byte
            '    SensorGNSSSerial                  - 8 Byte
            '    RcmSerial                         - 8 Byte 
            '    SealDataCard                      - Variabel
            '         -- SealRecords  1 byte
            '         -- SealRecord  1 byte
            '

            moSealRecords = New SealRecords

            ' number of seal records 2 Byte  11 Byte + NrOfRecords
            Dim iNrOfRecords As Integer = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, 0, 2))
            ' Counts outside 1 to 5, including 0, parse nothing, and the collection stays empty. A
            ' count of 3 gives a bound of 3 * 11 + 1 = 34 and offsets 2, 13 and 24.
            If (iNrOfRecords > 0 And iNrOfRecords <= 5) Then

                ' SealRecord 
                '    SealEquipmentType      1 Byte
                '    SealIdentifier 	    8 Byte
                '    CalibrationCountKey    2 Byte

                For i As Integer = 2 To iNrOfRecords * 11 + 1 Step 11
                    ' One record per count, from offset 2. Stops at the first record that would
                    ' run past the buffer. With 57 bytes of seal data, offsets 2, 13, 24, 35 and
                    ' 46 fit, so at most five records are read.
                    If i + 11 > myBuffer.Length Then Exit For
                    Dim sealRecord As New SealRecord(ByteConverter.SubArray(myBuffer, i, 11))
                    moSealRecords.Add(sealRecord)
                Next

            End If
            ' Set even when the count was out of range. For any non-empty buffer, SealRecords
            ' therefore returns a collection, possibly empty, rather than Nothing.
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Public ReadOnly Property SealRecords() As SealRecords
        Get
            Expand()
            Return moSealRecords
        End Get
    End Property

End Class

''' <summary>
''' Holds exactly 16 raw bytes with a signature. No parsing takes place: the bytes can be shown as
''' hex text and verified.
''' </summary>
Public Class SensorInstallationSecData

    Inherits TachoSignature

    Public Sub New()
        MyBase.New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Undefined
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub


    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    Private Sub SetBuffer(ByVal Buffer() As Byte)
        ' Any length other than 16, empty included, clears the buffer and sets notSet.
        If Buffer.Length = 16 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.IsSet
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.notSet
        End If
        moSignature = Nothing
    End Sub


    ''' <summary>
    ''' Returns the 16 bytes as hex text while the status compares above 0, and Nothing otherwise.
    ''' After Check the status holds the check outcome, so the result then depends on that outcome's
    ''' numeric value.
    ''' </summary>
    Public Overrides Function ToString() As String
        If meStatus > 0 Then
            Return ByteConverter.ToHex(myBuffer)
        Else
            Return Nothing
        End If
    End Function

    Public Overrides Property Signature() As Signature
        Get
            Return moSignature
        End Get
        Set(ByVal Value As Signature)
            moSignature = Value
        End Set
    End Property


    ''' <summary>
    ''' No Expand call, since nothing is parsed. The path is chosen by certificate length, as in the
    ''' other signed blocks.
    ''' </summary>
    Public Overrides Sub Check(ByVal MemberStateCertificate As Certificate, _
                                    ByVal EquipmentCertificate As Certificate)
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            Dim bCheck As Boolean = False
            If MemberStateCertificate.Buffer.Length > cn_Certificate_Length Then
                bCheck = moSignature.Check2Gen(myBuffer, MemberStateCertificate, EquipmentCertificate)
            Else
                bCheck = moSignature.Check(myBuffer, MemberStateCertificate, EquipmentCertificate)
            End If
            If bCheck Then
                meStatus = Enumerations.Status.CheckOK
            Else
                meStatus = Enumerations.Status.CheckFailed
            End If
        End If
    End Sub

End Class

''' <summary>
''' Holds control activity data: a 2-byte pointer followed by 46-byte records stored cyclically.
''' Expand returns them from the slot after the newest round to the newest.
''' </summary>
Public Class ControlCardControlActivityData

    Inherits TachoSignature

    ' InternalReadings
    ' ControlCardControlActivityDataRecord


    Private moControlActivityRecords As ControlActivityRecords

    Public Sub New()
        MyBase.New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Undefined
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub


    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    ''' <summary>
    ''' Any non-empty array is accepted. The records and the signature are cleared, so the signature
    ''' must be assigned after the buffer.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)

        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.IsSet
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.notSet
        End If
        moControlActivityRecords = Nothing
        moSignature = Nothing
    End Sub

    Private Sub Expand()
        If meStatus = Enumerations.Status.IsSet Then
            moControlActivityRecords = New ControlActivityRecords

            ' The slot after the newest starts at (pointer + 1) * 46 + 2, because the records
            ' begin after the 2-byte pointer. Pointer 1 gives 2 * 46 + 2 = 94.
            Dim IntStartOldestRecord As Integer = (ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, 0, 2)) + 1) * 46 + 2
            ' The first pass adds the records after the newest, the oldest first. With a 186-byte
            ' buffer and pointer 1 it reads offsets 94 and 140, and the second of these ends
            ' exactly at 186.
            For i As Integer = IntStartOldestRecord To myBuffer.Length - 1 Step 46
                If i + 46 > myBuffer.Length Then Exit For
                Dim controlActivityRecord As New ControlActivityRecord(ByteConverter.SubArray(myBuffer, i, 46))
                moControlActivityRecords.Add(controlActivityRecord)
            Next
            ' The second pass adds slots 0 up to the pointer, so the newest record comes last.
            ' With pointer 1 it reads offsets 2 and 48, for four records in all. With pointer 3
            ' and 186 bytes, the first pass starts at 186 and reads nothing, and this pass returns
            ' all four in stored order.
            For i As Integer = 2 To IntStartOldestRecord - 1 Step 46
                If i + 46 > myBuffer.Length Then Exit For
                Dim controlActivityRecord As New ControlActivityRecord(ByteConverter.SubArray(myBuffer, i, 46))
                moControlActivityRecords.Add(controlActivityRecord)
            Next
            ' Set even when both passes read nothing, so the accessor then returns an empty
            ' collection.
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Public ReadOnly Property ControlActivityRecords() As ControlActivityRecords
        Get
            Expand()
            Return moControlActivityRecords
        End Get
    End Property


    Public Overrides Property Signature() As Signature
        Get
            Return moSignature
        End Get
        Set(ByVal Value As Signature)
            moSignature = Value
        End Set
    End Property


    ''' <summary>
    ''' Parses before the status is replaced by NoSignature, CheckOK or CheckFailed. The
    ''' verification path is chosen by the member-state certificate length.
    ''' </summary>
    Public Overrides Sub Check(ByVal MemberStateCertificate As Certificate, _
                                    ByVal EquipmentCertificate As Certificate)
        Expand()
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            Dim bCheck As Boolean = False
            If MemberStateCertificate.Buffer.Length > cn_Certificate_Length Then
                bCheck = moSignature.Check2Gen(myBuffer, MemberStateCertificate, EquipmentCertificate)
            Else
                bCheck = moSignature.Check(myBuffer, MemberStateCertificate, EquipmentCertificate)
            End If
            If bCheck Then
                meStatus = Enumerations.Status.CheckOK
            Else
                meStatus = Enumerations.Status.CheckFailed
            End If
        End If
    End Sub

End Class
