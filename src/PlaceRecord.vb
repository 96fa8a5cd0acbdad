''' <summary>
''' One place entry: time 0-3, entry type 4, country 5, region 6, odometer 7-9. The 21-byte form
''' adds a GNSS record at 10-20.
''' </summary>
Public Class PlaceRecord

    ''' <summary>
    ''' Keeps the caller's array by reference, not a copy; Nothing unless the last buffer was 10 or
    ''' 21 bytes.
    ''' </summary>
    Private myBuffer() As Byte = Nothing
    Private meStatus As Enumerations.Status = Enumerations.Status.StatusNULL

    Private moEntryTime As TimeReal
    Private moEntryTypeDailyWorkPeriod As EntryTypeDailyWorkPeriod
    Private moDailyWorkPeriodCountry As NationNumeric
    Private moDailyWorkPeriodRegion As RegionNumeric
    Private moVehicleOdometerValue As OdometerShort
    Private moGNSSPlaceRecord As GNSSPlaceRecord

    ''' <summary>
    ''' With no buffer the status stays StatusNULL, so every getter returns Nothing until Buffer is
    ''' assigned.
    ''' </summary>
    Public Sub New()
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

    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property

    ''' <summary>
    ''' Buffer must not be Nothing, because Length is read first; Or evaluates both comparisons,
    ''' which only costs a second length read.
    ''' </summary>
    Private Overloads Sub SetBuffer(ByVal Buffer() As Byte)
        ' Only 10 or 21 bytes are accepted. Any other length leaves the record StatusMissing, and
        ' its getters return Nothing.
        If Buffer.Length = 10 Or Buffer.Length = 21 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.StatusOK
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.StatusMissing
        End If

        ' Resetting GNSSPlaceRecord keeps a value decoded from an earlier 21-byte entry from
        ' surviving when a 10-byte entry is set.
        moEntryTime = Nothing
        moEntryTypeDailyWorkPeriod = Nothing
        moDailyWorkPeriodCountry = Nothing
        moDailyWorkPeriodRegion = Nothing
        moVehicleOdometerValue = Nothing
        moGNSSPlaceRecord = Nothing
    End Sub

    ''' <summary>
    ''' Decodes every part in one pass on the first getter call; later calls see StatusExpanded and
    ''' return the cached objects.
    ''' </summary>
    Private Overloads Sub Expand()
        If meStatus = Enumerations.Status.StatusOK Then

            moEntryTime = New TimeReal(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 0, 4))
            moEntryTypeDailyWorkPeriod = New EntryTypeDailyWorkPeriod(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 4, 1))
            moDailyWorkPeriodCountry = New NationNumeric(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 5, 1))
            moDailyWorkPeriodRegion = New RegionNumeric(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 6, 1))
            ' The odometer at 7-9 ends the 10-byte form, so these five fields are present in both
            ' accepted lengths.
            moVehicleOdometerValue = New OdometerShort(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 7, 3))
            ' Buffer returns myBuffer, so this tests the record length. For 10-byte entries
            ' GNSSPlaceRecord is not filled in.
            If (Buffer.Length >= 21) Then
                ' Eleven bytes from offset 10 end at byte 20, exactly filling the 21-byte form.
                moGNSSPlaceRecord = New GNSSPlaceRecord(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 10, 11))
            End If
            meStatus = Enumerations.Status.StatusExpanded
        End If
    End Sub

    ''' <summary>
    ''' Every getter calls Expand first, so whichever is read first decodes the whole entry.
    ''' </summary>
    Public ReadOnly Property EntryTime() As TimeReal
        Get
            Call Expand()
            Return moEntryTime
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for 10-byte entries even after a successful Expand, so callers must test for
    ''' Nothing before using it.
    ''' </summary>
    Public ReadOnly Property GNSSPlaceRecord() As GNSSPlaceRecord
        Get
            Call Expand()
            Return moGNSSPlaceRecord
        End Get
    End Property

    Public ReadOnly Property EntryTypeDailyWorkPeriod() As EntryTypeDailyWorkPeriod
        Get
            Call Expand()
            Return moEntryTypeDailyWorkPeriod
        End Get
    End Property

    Public ReadOnly Property DailyWorkPeriodCountry() As NationNumeric
        Get
            Call Expand()
            Return moDailyWorkPeriodCountry
        End Get
    End Property

    Public ReadOnly Property DailyWorkPeriodRegion() As RegionNumeric
        Get
            Call Expand()
            Return moDailyWorkPeriodRegion
        End Get
    End Property

    Public ReadOnly Property VehicleOdometerValue() As OdometerShort
        Get
            Call Expand()
            Return moVehicleOdometerValue
        End Get
    End Property

End Class
