' Splits a downloaded byte buffer into typed blocks, each marked by a &H76 byte followed by an ID
' byte, and exposes them as objects built on demand. VU holds the whole buffer, and each block
' getter calls its Expand. Expand either walks the blocks end to end using lengths from
' GetTrepLength, or, when Generation2 is set, hands the whole buffer to Overview and the other
' main parsers and scans for the remaining blocks with GetTrepLength2. Overview parses its own
' block in the same lazy way and can verify its signature through Check, while
' VuDownloadablePeriod and VuDownloadActivityData decode fixed-size fields inside it. Each class
' keeps a status value that gates parsing: a non-empty buffer resets it to OK and clears every
' cached object, and a successful parse may move it to a later state so that later getters stop
' reparsing.
Option Explicit On
Option Strict On
Imports GARTENIA.Tacho.Enumerations

Imports GARTENIA.Tacho.Encode
Imports GARTENIA.Tacho.Signature

''' <summary>
''' Owns one complete download buffer and builds one object per recognised block the first time any
''' block property is read.
''' </summary>
Public Class VU
    Dim myBuffer() As Byte
    ''' <summary>
    ''' Moves from None (no buffer) to OK (buffer set, not yet parsed), then to VUTrepsOK after a
    ''' clean first-generation walk or ExpandError on any failure; Expand does work only while it is
    ''' OK.
    ''' </summary>
    Dim meStatus As Status

    ''' <summary>
    ''' With no buffer the status stays None, so every block getter returns Nothing until Buffer is
    ''' assigned.
    ''' </summary>
    Public Sub New()
        myBuffer = Nothing
        meStatus = Status.None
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

    Public ReadOnly Property Status() As Status
        Get
            Return meStatus
        End Get
    End Property
    ''' <summary>
    ''' Chooses the parsing path in Expand, so it must be set before the first block getter runs;
    ''' parsing is not redone after the status has left OK.
    ''' </summary>
    Private mbGen2 As Boolean = False
    Public Property Generation2() As Boolean
        Get
            Return mbGen2
        End Get
        Set(ByVal value As Boolean)
            mbGen2 = value
        End Set
    End Property
    ''' <summary>
    ''' An empty array gives ExpandError and no buffer, so no parsing will happen. A non-empty one
    ''' resets the status to OK so the next getter parses it.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Status.OK
        Else
            myBuffer = Nothing
            meStatus = Status.ExpandError
        End If
        ' Every cached block is dropped so nothing parsed from a previous buffer survives next to
        ' data from the new one.
        moOverview = Nothing
        moActivities = Nothing
        moEventsAndFaults = Nothing
        moDetailedSpeed = Nothing
        moTechnicalData = Nothing
        moVuVehicleSpeedHistogram = Nothing
        moVuQuarterSpeed = Nothing
        moVuEngineSpeedHistogram = Nothing
        moVuD1D2Status = Nothing
        moVuExtraOdometer = Nothing
        moVuExtraSpeed = Nothing
        moVuUnknownTreps = Nothing
    End Sub

    ''' <summary>
    ''' Called by every block getter and does nothing unless the status is OK. Any exception thrown
    ''' while slicing or constructing blocks is caught and turns the status into ExpandError.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Status.OK Then
            Try
                Dim iTrepLength As Integer = 0
                Dim iPosition As Integer = 0

                ' In the second-generation layout the main blocks are not sliced out here. Each
                ' parser receives the whole buffer plus a TrepID naming the layout, and only the
                ' trailing auxiliary blocks are cut out by position.
                If mbGen2 Then
                    Dim iMaxOffset As Integer = 0

                    ' The TrepID is set after construction, which works because Overview branches
                    ' on TrepID only inside its own lazy Expand.
                    moOverview = New Overview(myBuffer)
                    moOverview.TrepID = DigitalTREP.TrepID_Overview2
                    moActivities = New Activities
                    moActivities.TrepID = DigitalTREP.TrepID_Activities2
                    Dim iEnd As Integer = 0
                    Dim oVu As New VU2(myBuffer)

                    ' Collects every activity block: each positive offset returned by the search
                    ' starts a new Activity over the rest of the buffer, and the loop stops when
                    ' the search returns 0.
                    Do
                        ' Each search starts two bytes past the previous hit, so the same block is
                        ' not found twice; the first search starts at 2.
                        iEnd = oVu.FindTrep22Offset(iEnd + 2)
                        If iEnd > 0 Then
                            Dim oActivity As New Activity(ByteConverter.SubArray(myBuffer, iEnd, myBuffer.Length - iEnd))
                            moActivities.Add(oActivity)
                            ' Remembers the furthest activity block so the auxiliary scan below
                            ' can begin there rather than at offset 0.
                            If iEnd > iMaxOffset Then
                                iMaxOffset = iEnd
                            End If
                        End If
                    Loop While iEnd <> 0
                    ' These three parsers each receive the full buffer, so their TrepID is the
                    ' only thing telling them which layout to read.
                    moEventsAndFaults = New EventsAndFaults(myBuffer)
                    moEventsAndFaults.TrepID = DigitalTREP.TrepID_EventsFaults2
                    moDetailedSpeed = New DetailedSpeed(myBuffer)
                    moDetailedSpeed.TrepID = DigitalTREP.TrepID_DetailedSpeed2
                    moTechnicalData = New TechnicalData(myBuffer)
                    moTechnicalData.TrepID = DigitalTREP.TrepID_TechnicalData2

                    ' The loop stops at Length - 2, so the ID byte at iPosition + 1 always lies
                    ' inside the buffer.
                    For iPosition = iMaxOffset To myBuffer.Length - 2
                        iTrepLength = 0
                        ' Any other byte leaves iTrepLength at 0. A &H76 whose ID matches none of
                        ' the cases still gets length 2 from GetTrepLength2, so it is stepped over
                        ' as a bare two-byte header.
                        If myBuffer(iPosition) = &H76 Then
                            Dim eTrep As DigitalTREP = CType(myBuffer(iPosition + 1), DigitalTREP)
                            iTrepLength = GetTrepLength2(iPosition, eTrep)
                            Select Case eTrep
                                Case DigitalTREP.TrepID_VuVehicleSpeedHistogram
                                    moVuVehicleSpeedHistogram = New VuVehicleSpeedHistogram(ByteConverter.SubArray(myBuffer, iPosition, iTrepLength))
                                Case DigitalTREP.TrepID_VuQuarterSpeed
                                    moVuQuarterSpeed = New VuQuarterSpeed(ByteConverter.SubArray(myBuffer, iPosition, iTrepLength))
                                Case DigitalTREP.TrepID_VuEngineSpeedHistogram
                                    moVuEngineSpeedHistogram = New VuEngineSpeedHistogram(ByteConverter.SubArray(myBuffer, iPosition, iTrepLength))
                                Case DigitalTREP.TrepID_VuD1D2Status
                                    moVuD1D2Status = New VuD1D2Status(ByteConverter.SubArray(myBuffer, iPosition, iTrepLength))
                                Case DigitalTREP.TrepID_VuExtraOdometer
                                    moVuExtraOdometer = New VuExtraOdometer(ByteConverter.SubArray(myBuffer, iPosition, iTrepLength))
                                Case DigitalTREP.TrepID_VuExtraSpeed
                                    moVuExtraSpeed = New VuExtraSpeed(ByteConverter.SubArray(myBuffer, iPosition, iTrepLength))
                            End Select
                        End If
                        ' This jumps over a recognised block so its contents are not taken for
                        ' tags, and Next adds the last byte, so the scan resumes at the byte after
                        ' the block. For any other byte the length stays 0 and the scan advances
                        ' byte by byte.
                        If iTrepLength > 0 Then iPosition += iTrepLength - 1
                    Next
                    ' Leaves before VUTrepsOK is set, so the status stays OK and each later block
                    ' getter reruns this whole branch and rebuilds the objects.
                    Exit Sub
                End If
                ' First-generation walk: blocks lie back to back, and each block's length decides
                ' where the next one starts.
                iTrepLength = 0
                iPosition = 0

                While iPosition < (myBuffer.Length - 1)
                    ' A leading zero byte is read as a 4-byte length prefix; otherwise the length
                    ' is computed from the block's own record counts.
                    If myBuffer(iPosition) = &H0 Then
                        iTrepLength = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iPosition, 4))
                        iPosition += 4
                        ' Rejects a negative prefix or one longer than the bytes left after the
                        ' prefix, since slicing that block would run past the end of the buffer.
                        If iTrepLength < 0 OrElse iTrepLength > myBuffer.Length - iPosition Then
                            meStatus = Status.ExpandError
                            Exit While
                        End If
                    Else
                        iTrepLength = GetTrepLength(iPosition)
                    End If

                    ' After any prefix the position must sit on a block tag. A different byte
                    ' means the walk has lost its alignment, so parsing stops with ExpandError.
                    If myBuffer(iPosition) = &H76 Then
                        Dim eTrep As DigitalTREP = CType(myBuffer(iPosition + 1), DigitalTREP)
                        Select Case eTrep
                            Case DigitalTREP.TrepID_Overview
                                moOverview = New Overview(ByteConverter.SubArray(myBuffer, iPosition, iTrepLength))
                                moOverview.TrepID = eTrep
                            Case DigitalTREP.TrepID_Activities
                                ' Activity blocks repeat, so the collection is created on the
                                ' first one and every later one is appended. Its TrepID comes from
                                ' the first block.
                                If moActivities Is Nothing Then
                                    moActivities = New Activities
                                    moActivities.TrepID = eTrep
                                End If
                                Dim oActivity As New Activity(ByteConverter.SubArray(myBuffer, iPosition, iTrepLength))
                                moActivities.Add(oActivity)
                            Case DigitalTREP.TrepID_EventsFaults
                                moEventsAndFaults = New EventsAndFaults(ByteConverter.SubArray(myBuffer, iPosition, iTrepLength))
                                moEventsAndFaults.TrepID = eTrep
                            Case DigitalTREP.TrepID_DetailedSpeed
                                moDetailedSpeed = New DetailedSpeed(ByteConverter.SubArray(myBuffer, iPosition, iTrepLength))
                                moDetailedSpeed.TrepID = eTrep
                            Case DigitalTREP.TrepID_TechnicalData
                                moTechnicalData = New TechnicalData(ByteConverter.SubArray(myBuffer, iPosition, iTrepLength))
                                moTechnicalData.TrepID = eTrep
                            Case DigitalTREP.TrepID_VuVehicleSpeedHistogram
                                moVuVehicleSpeedHistogram = New VuVehicleSpeedHistogram(ByteConverter.SubArray(myBuffer, iPosition, iTrepLength))
                            Case DigitalTREP.TrepID_VuQuarterSpeed
                                moVuQuarterSpeed = New VuQuarterSpeed(ByteConverter.SubArray(myBuffer, iPosition, iTrepLength))
                            Case DigitalTREP.TrepID_VuEngineSpeedHistogram
                                moVuEngineSpeedHistogram = New VuEngineSpeedHistogram(ByteConverter.SubArray(myBuffer, iPosition, iTrepLength))
                            Case DigitalTREP.TrepID_VuD1D2Status
                                moVuD1D2Status = New VuD1D2Status(ByteConverter.SubArray(myBuffer, iPosition, iTrepLength))
                            Case DigitalTREP.TrepID_VuExtraOdometer
                                moVuExtraOdometer = New VuExtraOdometer(ByteConverter.SubArray(myBuffer, iPosition, iTrepLength))
                            Case DigitalTREP.TrepID_VuExtraSpeed
                                moVuExtraSpeed = New VuExtraSpeed(ByteConverter.SubArray(myBuffer, iPosition, iTrepLength))
                            ' IDs with no parser here, including the last-card-download and
                            ' power-supply-interruption blocks that GetTrepLength can measure, are
                            ' kept whole as unknown blocks so the walk can continue.
                            Case Else
                                If moVuUnknownTreps Is Nothing Then
                                    moVuUnknownTreps = New VuUnknownTreps
                                End If
                                Dim oTRep As New VuUnknownTrep(ByteConverter.SubArray(myBuffer, iPosition, iTrepLength))
                                moVuUnknownTreps.Add(oTRep)
                        End Select
                    Else
                        meStatus = Status.ExpandError
                        Exit While
                    End If
                    ' Moves to the next block. The length is counted from the tag, so a 4-byte
                    ' prefix already skipped above is not counted again.
                    iPosition += iTrepLength
                End While
                ' Only a walk that ends without error reaches VUTrepsOK, which stops further calls
                ' from reparsing.
                If meStatus = Status.OK Then
                    meStatus = Status.VUTrepsOK
                End If

            Catch ex As Exception
                meStatus = Status.ExpandError
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs the same first-generation walk as Expand but only reports each block's ID and length,
    ''' one line per block. It builds no objects and leaves the status unchanged.
    ''' </summary>
    Public Function TestTreps() As String
        Dim oString As New System.Text.StringBuilder
        ' Returns an empty string unless the status is still OK, so after a successful Expand, or
        ' with no buffer, nothing is reported.
        If meStatus = Status.OK Then
            Dim iTrepLength As Integer = 0
            Dim iPosition As Integer = 0

            ' This walk has no Try block, so an exception from an out-of-range read inside
            ' GetTrepLength goes to the caller.
            While iPosition < (myBuffer.Length - 1)
                If myBuffer(iPosition) = &H0 Then
                    iTrepLength = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iPosition, 4))
                    iPosition += 4
                    ' The same bounds test as in Expand; here it ends the report with an error
                    ' line instead of setting a status.
                    If iTrepLength < 0 OrElse iTrepLength > myBuffer.Length - iPosition Then
                        oString.AppendLine(String.Format("Error in data structure. Analysis terminatet at Index = {0}", iPosition))
                        Exit While
                    End If
                Else
                    iTrepLength = GetTrepLength(iPosition)
                End If

                If myBuffer(iPosition) = &H76 Then
                    Dim eTrep As DigitalTREP = CType(myBuffer(iPosition + 1), DigitalTREP)
                    ' The ID is printed as two hex digits; an ID of 5 with a length of 40 gives
                    ' "Trep05 Length = 40".
                    oString.AppendLine(String.Format("Trep{0:X2} Length = {1}", CInt(eTrep), iTrepLength))
                Else
                    oString.AppendLine(String.Format("Error in data structure. Analysis terminatet at Index = {0}", iPosition))
                    Exit While
                End If
                ' The next block starts right after this one, as in Expand.
                iPosition += iTrepLength
            End While
        End If
        Return oString.ToString
    End Function

    ''' <summary>
    ''' Filled by Expand. A value assigned through the setter is replaced by the next get as long as
    ''' the status is still OK.
    ''' </summary>
    Private moOverview As Overview = Nothing
    Public Property Overview() As Overview
        Get
            Expand()
            Return moOverview
        End Get
        Set(ByVal Value As Overview)
            moOverview = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds every activity block in the order found; stays Nothing if the buffer has none.
    ''' </summary>
    Private moActivities As Activities = Nothing
    Public Property Activities() As Activities
        Get
            Expand()
            Return moActivities
        End Get
        Set(ByVal Value As Activities)
            moActivities = Value
        End Set
    End Property

    Private moEventsAndFaults As EventsAndFaults = Nothing
    Public Property EventsAndFaults() As EventsAndFaults
        Get
            Expand()
            Return moEventsAndFaults
        End Get
        Set(ByVal Value As EventsAndFaults)
            moEventsAndFaults = Value
        End Set
    End Property

    Private moDetailedSpeed As DetailedSpeed = Nothing
    Public Property DetailedSpeed() As DetailedSpeed
        Get
            Expand()
            Return moDetailedSpeed
        End Get
        Set(ByVal Value As DetailedSpeed)
            moDetailedSpeed = Value
        End Set
    End Property

    Private moTechnicalData As TechnicalData = Nothing
    Public Property TechnicalData() As TechnicalData
        Get
            Expand()
            Return moTechnicalData
        End Get
        Set(ByVal Value As TechnicalData)
            moTechnicalData = Value
        End Set
    End Property

    ''' <summary>
    ''' The auxiliary blocks are read-only and remain Nothing when the buffer does not contain them.
    ''' </summary>
    Private moVuVehicleSpeedHistogram As VuVehicleSpeedHistogram = Nothing
    Public ReadOnly Property VuVehicleSpeedHistogram() As VuVehicleSpeedHistogram
        Get
            Expand()
            Return moVuVehicleSpeedHistogram
        End Get
    End Property

    Private moVuQuarterSpeed As VuQuarterSpeed = Nothing
    Public ReadOnly Property VuQuarterSpeed() As VuQuarterSpeed
        Get
            Expand()
            Return moVuQuarterSpeed
        End Get
    End Property

    Private moVuEngineSpeedHistogram As VuEngineSpeedHistogram = Nothing
    Public ReadOnly Property VuEngineSpeedHistogram() As VuEngineSpeedHistogram
        Get
            Expand()
            Return moVuEngineSpeedHistogram
        End Get
    End Property

    Private moVuD1D2Status As VuD1D2Status = Nothing
    Public ReadOnly Property VuD1D2Status() As VuD1D2Status
        Get
            Expand()
            Return moVuD1D2Status
        End Get
    End Property

    Private moVuExtraOdometer As VuExtraOdometer = Nothing
    Public ReadOnly Property VuExtraOdometer() As VuExtraOdometer
        Get
            Expand()
            Return moVuExtraOdometer
        End Get
    End Property

    Private moVuExtraSpeed As VuExtraSpeed = Nothing
    Public ReadOnly Property VuExtraSpeed() As VuExtraSpeed
        Get
            Expand()
            Return moVuExtraSpeed
        End Get
    End Property

    ''' <summary>
    ''' Created only when at least one block with an unhandled ID is found in the first-generation
    ''' walk.
    ''' </summary>
    Private moVuUnknownTreps As VuUnknownTreps = Nothing
    Public ReadOnly Property VuUnknownTreps() As VuUnknownTreps
        Get
            Expand()
            Return moVuUnknownTreps
        End Get
    End Property

    ''' <summary>
    ''' Measures the first-generation block that starts at Index by adding its fixed field sizes to
    ''' each record count times its record size. The counts are read from the buffer as the walk
    ''' reaches them. The result counts from the tag byte and includes the trailing signature where
    ''' one is added.
    ''' </summary>
    Private Function GetTrepLength(ByVal Index As Integer) As Integer
        Dim iLength As Integer
        ' When the byte is not a tag, iLength stays 0 and the function returns -Index. Expand
        ' rejects such a position by its own tag check before using the length.
        If myBuffer(Index) = &H76 Then
            ' Skips the tag and ID bytes. A tag with an ID not listed below therefore measures
            ' just 2.
            iLength = Index + 2
            Dim iNumberOfRecords As Integer

            Select Case myBuffer(Index + 1)
                Case DigitalTREP.TrepID_Overview
                    ' The fixed fields up to the download activity data are added first; the two
                    ' counted arrays that follow can only be located once these sizes are known.
                    iLength = iLength + cn_Certificate_Length + cn_Certificate_Length + cn_VehicleIdentificationNumber_Length +
                              cn_VehicleRegistrationIdentificationStructure_Length + cn_TimeReal_Length + cn_VuDownloadablePeriod_Length +
                              cn_CardSlotsStatus_Length + cn_VuDownloadActivityData_Length
                    ' A one-byte count of company lock records; the count byte itself is added
                    ' along with the records.
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 1))
                    iLength = iLength + 1 + iNumberOfRecords * cn_VuCompanyLocksRecord_Length
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 1))
                    iLength = iLength + 1 + iNumberOfRecords * cn_VuControlActivityRecord_Length
                    iLength = iLength + cn_Signature_Length

                Case DigitalTREP.TrepID_Activities
                    ' Skips 7 fixed bytes before the first count. For example, at Index 100 with
                    ' counts 1, 0, 0 and 0, the length is 2 + 7 + (2 + 129) + 2 + 1 + 2 +
                    ' cn_Signature_Length = 145 + cn_Signature_Length.
                    iLength = iLength + 4 + 3
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 2))
                    iLength = iLength + 2 + iNumberOfRecords * 129
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 2))
                    iLength = iLength + 2 + iNumberOfRecords * 2
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 1))
                    iLength = iLength + 1 + iNumberOfRecords * 28
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 2))
                    iLength = iLength + 2 + iNumberOfRecords * 5
                    iLength = iLength + cn_Signature_Length

                Case DigitalTREP.TrepID_EventsFaults
                    ' Four one-byte counted arrays with a fixed 9-byte gap between the second and
                    ' third array.
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 1))
                    iLength = iLength + 1 + iNumberOfRecords * 82
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 1))
                    iLength = iLength + 1 + iNumberOfRecords * 83
                    iLength = iLength + 4 + 4 + 1
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 1))
                    iLength = iLength + 1 + iNumberOfRecords * 31
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 1))
                    iLength = iLength + 1 + iNumberOfRecords * 98
                    iLength = iLength + cn_Signature_Length

                Case DigitalTREP.TrepID_DetailedSpeed
                    ' For example, a count of 3 gives 2 + 2 + 3 * 64 + cn_Signature_Length = 196 +
                    ' cn_Signature_Length bytes.
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 2))
                    iLength = iLength + 2 + iNumberOfRecords * 64
                    iLength = iLength + cn_Signature_Length

                Case DigitalTREP.TrepID_TechnicalData
                    ' The fixed fields total 136 bytes and come before the one-byte count of
                    ' 167-byte records.
                    iLength = iLength + 36 + 36 + 16 + 8 + 4 + 4 + 4 + 8 + 8 + 8 + 4
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 1))
                    iLength = iLength + 1 + iNumberOfRecords * 167
                    iLength = iLength + cn_Signature_Length

                Case DigitalTREP.TrepID_VuVehicleSpeedHistogram
                    ' The histogram blocks carry no signature; their length stops after the last
                    ' record.
                    iLength = iLength + 15
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 2))
                    iLength = iLength + 2 + iNumberOfRecords * 58

                Case DigitalTREP.TrepID_VuQuarterSpeed
                    ' A one-byte count, unlike the two-byte counts of the other auxiliary blocks.
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 1))
                    iLength = iLength + 1 + iNumberOfRecords * 485

                Case DigitalTREP.TrepID_VuEngineSpeedHistogram
                    iLength = iLength + 30
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 2))
                    iLength = iLength + 2 + iNumberOfRecords * 58

                Case DigitalTREP.TrepID_VuD1D2Status 'D1&D2 akt
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 2))
                    iLength = iLength + 2 + iNumberOfRecords * 5

                ' Measured so the walk can step over it, although Expand has no parser for this
                ' ID.
                Case DigitalTREP.TrepID_VuLastCardDownload
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 2))
                    iLength = iLength + 2 + iNumberOfRecords * 65

                Case DigitalTREP.TrepID_VuPowerSupplyInterruptionRecord
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 2))
                    ' Records add nothing here, so the block is always 4 bytes: the tag, the ID
                    ' and a two-byte count.
                    iLength = iLength + 2 + iNumberOfRecords * 0

                Case DigitalTREP.TrepID_VuExtraOdometer
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 2))
                    iLength = iLength + 2 + iNumberOfRecords * 8

                Case DigitalTREP.TrepID_VuExtraSpeed
                    iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 2))
                    iLength = iLength + 2 + iNumberOfRecords * 64
            End Select
        End If
        ' Converts the absolute end position back into a length measured from Index.
        GetTrepLength = iLength - Index
    End Function

    ''' <summary>
    ''' Second-generation version limited to the auxiliary blocks. The ID is passed in instead of
    ''' read from the buffer, and a position is not checked for a tag here; the caller does that.
    ''' </summary>
    Private Function GetTrepLength2(ByVal Index As Integer, ByVal oTrep As DigitalTREP) As Integer
        Dim iLength As Integer = 0
        Dim iNumberOfRecords As Integer = 0

        ' Any ID without a case below returns 2, which lets the scan in Expand skip over the tag
        ' and ID bytes.
        iLength = Index + 2
        Select Case oTrep
            Case DigitalTREP.TrepID_VuVehicleSpeedHistogram
                iLength = iLength + 15
                iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 2))
                iLength = iLength + 2 + iNumberOfRecords * 58

            Case DigitalTREP.TrepID_VuQuarterSpeed
                iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 1))
                iLength = iLength + 1 + iNumberOfRecords * 485

            Case DigitalTREP.TrepID_VuEngineSpeedHistogram
                iLength = iLength + 30
                iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 2))
                iLength = iLength + 2 + iNumberOfRecords * 58

            Case DigitalTREP.TrepID_VuD1D2Status 'D1&D2 akt
                iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 2))
                iLength = iLength + 2 + iNumberOfRecords * 5

            Case DigitalTREP.TrepID_VuLastCardDownload
                iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 2))
                iLength = iLength + 2 + iNumberOfRecords * 65

            Case DigitalTREP.TrepID_VuPowerSupplyInterruptionRecord
                iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 2))
                iLength = iLength + 2 + iNumberOfRecords * 0

            Case DigitalTREP.TrepID_VuExtraOdometer
                iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 2))
                iLength = iLength + 2 + iNumberOfRecords * 8

            Case DigitalTREP.TrepID_VuExtraSpeed
                iNumberOfRecords = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iLength, 2))
                iLength = iLength + 2 + iNumberOfRecords * 64
        End Select
        ' Same conversion as GetTrepLength: the end position minus Index.
        Return iLength - Index
    End Function
End Class

''' <summary>
''' Parses the overview block. It uses fixed offsets for the first-generation layout and the
''' record-array reader for the second. TrepID has to be set before the first getter for parsing to
''' happen, since Expand branches on it.
''' </summary>
Public Class Overview
    Inherits TachoSignature

    ''' <summary>
    ''' Start and end of the second-generation signed span. Both are set by ExpandTrep21 and read by
    ''' Check.
    ''' </summary>
    Private miStartSignData As Integer = 0
    Private miEndSignData As Integer = 0
    ''' <summary>
    ''' Position just after the second-generation signature. It stays 0 for first-generation data,
    ''' for an unparsed block and after a new buffer.
    ''' </summary>
    Private miEndOffset As Integer = 0
    Public Sub New()
        myBuffer = Nothing
        meStatus = Status.None
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    ''' <summary>
    ''' Triggers parsing first, so the offset is available without calling another getter.
    ''' </summary>
    Public ReadOnly Property EndOffset() As Integer
        Get
            Expand()
            Return miEndOffset
        End Get
    End Property

    Public Property TrepID() As DigitalTREP
        Get
            Return miTrepID
        End Get
        Set(ByVal value As DigitalTREP)
            miTrepID = value
        End Set
    End Property

    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    ''' <summary>
    ''' An empty buffer gives BufferError here, unlike VU, which uses ExpandError for the same case.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Status.OK
        Else
            myBuffer = Nothing
            meStatus = Status.BufferError
        End If
        moMemberStateCertificate = Nothing
        moVUCertivicate = Nothing
        moVehicleIdentificationNumber = Nothing
        moVehicleRegistrationIdentification = Nothing
        moCurrentDateTime = Nothing
        moVuDownloadablePeriod = Nothing
        moCardSlotsStatus = Nothing
        moVuDownloadActivityData = Nothing
        moVuCompanyLocksData = Nothing
        moVuControlActivityData = Nothing
        moSignature = Nothing
        miEndOffset = 0
    End Sub

    ''' <summary>
    ''' Does work only while the status is OK. A TrepID that is neither overview ID leaves it OK and
    ''' builds nothing, so setting TrepID later still allows parsing.
    ''' </summary>
    Private Sub Expand()
        Try
            If meStatus = Status.OK Then
                ' Starts after the tag and ID bytes at offsets 0 and 1.
                Dim iPosition As Integer = 2

                If miTrepID = DigitalTREP.TrepID_Overview Then
                    ' The fields are read in the same order and with the same sizes that
                    ' GetTrepLength adds for this ID, so both places have to change together.
                    moMemberStateCertificate = New Certificate(ByteConverter.SubArray(myBuffer, iPosition, cn_Certificate_Length))
                    iPosition += cn_Certificate_Length

                    moVUCertivicate = New Certificate(ByteConverter.SubArray(myBuffer, iPosition, cn_Certificate_Length))
                    iPosition += cn_Certificate_Length

                    moVehicleIdentificationNumber = New VehicleIdentificationNumber(ByteConverter.SubArray(myBuffer, iPosition, cn_VehicleIdentificationNumber_Length))
                    iPosition += cn_VehicleIdentificationNumber_Length

                    moVehicleRegistrationIdentification = New VehicleRegistrationIdentification(ByteConverter.SubArray(myBuffer, iPosition, cn_VehicleRegistrationIdentificationStructure_Length))
                    iPosition += cn_VehicleRegistrationIdentificationStructure_Length

                    moCurrentDateTime = New TimeReal(ByteConverter.SubArray(myBuffer, iPosition, cn_TimeReal_Length))
                    iPosition += cn_TimeReal_Length

                    moVuDownloadablePeriod = New VuDownloadablePeriod(ByteConverter.SubArray(myBuffer, iPosition, cn_VuDownloadablePeriod_Length))
                    iPosition += cn_VuDownloadablePeriod_Length

                    moCardSlotsStatus = New CardSlotsStatus(ByteConverter.SubArray(myBuffer, iPosition, cn_CardSlotsStatus_Length))
                    iPosition += cn_CardSlotsStatus_Length

                    moVuDownloadActivityData = New VuDownloadActivityData(ByteConverter.SubArray(myBuffer, iPosition, cn_VuDownloadActivityData_Length))
                    iPosition += cn_VuDownloadActivityData_Length

                    ' The count byte is part of the slice passed on. For example, two locks give 1
                    ' + 2 * cn_VuCompanyLocksRecord_Length bytes.
                    Dim iNumberOfLocks As Integer = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iPosition, 1))
                    Dim iLength As Integer = 1 + (iNumberOfLocks * cn_VuCompanyLocksRecord_Length)
                    moVuCompanyLocksData = New VuCompanyLocksData(ByteConverter.SubArray(myBuffer, iPosition, iLength))
                    moVuCompanyLocksData.TrepID = miTrepID
                    iPosition += iLength

                    iNumberOfLocks = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, iPosition, 1))
                    iLength = 1 + (iNumberOfLocks * cn_VuControlActivityRecord_Length)
                    moVuControlActivityData = New VuControlActivityData(ByteConverter.SubArray(myBuffer, iPosition, iLength))
                    moVuControlActivityData.TrepID = miTrepID
                    iPosition += iLength

                    ' A buffer too short to hold a full signature still parses; the signature then
                    ' stays Nothing, and Check reports NotCheckable.
                    If iPosition + cn_Signature_Length <= myBuffer.Length Then
                        moSignature = New Signature(ByteConverter.SubArray(myBuffer, iPosition, cn_Signature_Length))
                    End If
                    ' TrepOK stops later getters from parsing again.
                    meStatus = Status.TrepOK
                ElseIf miTrepID = DigitalTREP.TrepID_Overview2 Then
                    ExpandTrep21()
                End If
            End If
        Catch ex As Exception
            meStatus = Status.ExpandError
        End Try
    End Sub

    ''' <summary>
    ''' Reads the second-generation overview as a chain of record arrays. Each
    ''' GetDataFromRecordArray call starts at the position returned by the previous one, so the
    ''' calls must stay in this order. Any exception gives ExpandError.
    ''' </summary>
    Private Sub ExpandTrep21()
        Dim iLoadedPosition As Integer = 0
        Dim oTrep As DigitalTREP = DigitalTREP.TrepID_Overview2
        Dim oVu As New VU2(myBuffer)
        Dim aData() As Byte = Nothing
        Try
            ' Only the first array is searched for by ID and record type; every later one is
            ' expected to follow directly.
            iLoadedPosition = oVu.FindTrepOffset(oTrep, RecordType.Certificate)
            iLoadedPosition = oVu.GetDataFromRecordArray(RecordType.Certificate, iLoadedPosition, False, aData)
            moMemberStateCertificate = New Certificate(aData)

            iLoadedPosition = oVu.GetDataFromRecordArray(RecordType.Certificate1, iLoadedPosition, False, aData)
            moVUCertivicate = New Certificate(aData)
            ' The signed span starts right after the two certificates, at the vehicle
            ' identification array.
            miStartSignData = iLoadedPosition
            iLoadedPosition = oVu.GetDataFromRecordArray(RecordType.VIN, iLoadedPosition, False, aData)
            moVehicleIdentificationNumber = New VehicleIdentificationNumber(aData)

            iLoadedPosition = oVu.GetDataFromRecordArray(RecordType.VRN, iLoadedPosition, False, aData)
            moVehicleRegistrationIdentification = New VehicleRegistrationIdentification(aData)

            iLoadedPosition = oVu.GetDataFromRecordArray(RecordType.TimeReal, iLoadedPosition, False, aData)
            moCurrentDateTime = New TimeReal(aData)
            moCurrentDateTime.ToDate()

            iLoadedPosition = oVu.GetDataFromRecordArray(RecordType.VuDownloadablePeriod, iLoadedPosition, False, aData)
            moVuDownloadablePeriod = New VuDownloadablePeriod(aData)

            iLoadedPosition = oVu.GetDataFromRecordArray(RecordType.CardSlots, iLoadedPosition, False, aData)
            moCardSlotsStatus = New CardSlotsStatus(aData)

            iLoadedPosition = oVu.GetDataFromRecordArray(RecordType.VuDownloadActivityData, iLoadedPosition, True, aData)
            moVuDownloadActivityData = New VuDownloadActivityData(aData)

            iLoadedPosition = oVu.GetDataFromRecordArray(RecordType.VuCompanyLocklist, iLoadedPosition, True, aData)
            moVuCompanyLocksData = New VuCompanyLocksData(aData)
            moVuCompanyLocksData.TrepID = miTrepID

            iLoadedPosition = oVu.GetDataFromRecordArray(RecordType.VuControlAvtivity, iLoadedPosition, True, aData)
            moVuControlActivityData = New VuControlActivityData(aData)
            moVuControlActivityData.TrepID = miTrepID
            ' Marks the end of the signed span, which is the position after the control activity
            ' array.
            miEndSignData = iLoadedPosition
            If miEndSignData - miStartSignData <= 0 Then
                'Fejhl i datasruktur
                meStatus = Status.ExpandError
                Exit Sub
            End If
            ' The signature array follows the signed data and is not part of the span.
            iLoadedPosition = oVu.GetDataFromRecordArray(RecordType.Sign, iLoadedPosition, False, aData)
            moSignature = New Signature(aData)
            meStatus = Status.TrepOK
            ' Set only after a full parse, so EndOffset stays 0 when any earlier step fails.
            miEndOffset = iLoadedPosition
        Catch ex As Exception
            meStatus = Status.ExpandError
        End Try
    End Sub

    Private moMemberStateCertificate As Certificate
    Public ReadOnly Property MemberStateCertificate() As Certificate
        Get
            Expand()
            Return moMemberStateCertificate
        End Get
    End Property

    Private moVUCertivicate As Certificate
    Public ReadOnly Property VUCertivicate() As Certificate
        Get
            Expand()
            Return moVUCertivicate
        End Get
    End Property

    Private moVehicleIdentificationNumber As VehicleIdentificationNumber
    Public ReadOnly Property VehicleIdentificationNumber() As VehicleIdentificationNumber
        Get
            Expand()
            Return moVehicleIdentificationNumber
        End Get
    End Property

    Private moVehicleRegistrationIdentification As VehicleRegistrationIdentification
    Public ReadOnly Property VehicleRegistrationIdentification() As VehicleRegistrationIdentification
        Get
            Expand()
            Return moVehicleRegistrationIdentification
        End Get
    End Property

    Private moCurrentDateTime As TimeReal
    Public ReadOnly Property CurrentDateTime() As TimeReal
        Get
            Expand()
            Return moCurrentDateTime
        End Get
    End Property

    Private moVuDownloadablePeriod As VuDownloadablePeriod
    Public ReadOnly Property VuDownloadablePeriod() As VuDownloadablePeriod
        Get
            Expand()
            Return moVuDownloadablePeriod
        End Get
    End Property

    Private moCardSlotsStatus As CardSlotsStatus
    Public ReadOnly Property CardSlotsStatus() As CardSlotsStatus
        Get
            Expand()
            Return moCardSlotsStatus
        End Get
    End Property

    Private moVuDownloadActivityData As VuDownloadActivityData
    Public ReadOnly Property VuDownloadActivityData() As VuDownloadActivityData
        Get
            Expand()
            Return moVuDownloadActivityData
        End Get
    End Property

    Private moVuCompanyLocksData As VuCompanyLocksData
    Public ReadOnly Property VuCompanyLocksData() As VuCompanyLocksData
        Get
            Expand()
            Return moVuCompanyLocksData
        End Get
    End Property

    Private moVuControlActivityData As VuControlActivityData
    Public ReadOnly Property VuControlActivityData() As VuControlActivityData
        Get
            Expand()
            Return moVuControlActivityData
        End Get
    End Property

    ''' <summary>
    ''' The getter parses first, so a signature found in the buffer is returned; the setter writes
    ''' the shared field that Check tests.
    ''' </summary>
    Public Overrides Property Signature() As Signature
        Get
            Expand()
            Return MyBase.Signature
        End Get
        Set(ByVal value As Signature)
            moSignature = value
        End Set
    End Property

    ''' <summary>
    ''' Verifies the stored signature over the signed part of the buffer and records the result in
    ''' the status. Because the status then is no longer OK, later getters keep the objects already
    ''' parsed.
    ''' </summary>
    Public Overrides Sub Check(ByVal MemberStateCertificate As Certificate, ByVal EquipmentCertificate As Certificate)
        Expand()
        If moSignature Is Nothing Then
            meStatus = Status.NotCheckable
        Else
            Dim oToBeSigned() As Byte
            Dim bOK As Boolean = False
            ' In the second-generation case the bounds come from ExpandTrep21; in the first, they
            ' are fixed offsets.
            If miTrepID = DigitalTREP.TrepID_Overview2 Then
                ' For a buffer of one byte or less no check runs, bOK stays False, and the status
                ' becomes SignCheckError.
                If myBuffer.Length > 1 Then
                    ' The signed span is end minus start. It runs from the VIN record array
                    ' through the control activity array.
                    oToBeSigned = ByteConverter.SubArray(myBuffer, miStartSignData, miEndSignData - miStartSignData)

                    bOK = moSignature.Check2Gen(oToBeSigned, MemberStateCertificate, EquipmentCertificate)
                End If
            Else
                ' The first-generation signed data starts after the tag header and both
                ' certificates, and it ends where the trailing signature begins. Its length is the
                ' buffer length minus the signature minus that start offset.
                oToBeSigned = ByteConverter.SubArray(myBuffer, 2 + cn_Certificate_Length + cn_Certificate_Length, myBuffer.Length - cn_Signature_Length - (2 + cn_Certificate_Length + cn_Certificate_Length))
                bOK = moSignature.Check(oToBeSigned, MemberStateCertificate, EquipmentCertificate)
            End If
            If bOK Then
                meStatus = Status.SignCheckOK
            Else
                meStatus = Status.SignCheckError
            End If
        End If
    End Sub
End Class

''' <summary>
''' Wraps the fixed-size downloadable period: two 4-byte times, the earliest at offset 0 and the
''' latest at offset 4.
''' </summary>
Public Class VuDownloadablePeriod
    Dim myBuffer() As Byte
    Dim meStatus As Status

    Public Sub New()
        myBuffer = Nothing
        meStatus = Status.None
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

    Public ReadOnly Property Status() As Status
        Get
            Return meStatus
        End Get
    End Property

    Private Sub SetBuffer(ByVal Buffer() As Byte)
        ' Any length except exactly cn_VuDownloadablePeriod_Length is refused with BufferError, so
        ' both times stay Nothing.
        If Buffer.Length = cn_VuDownloadablePeriod_Length Then
            myBuffer = Buffer
            meStatus = Status.OK
        Else
            myBuffer = Nothing
            meStatus = Status.BufferError
        End If
        moMinDownloadableTime = Nothing
        moMaxDownloadableTime = Nothing
    End Sub

    ''' <summary>
    ''' The status never leaves OK here, so each getter call builds new TimeReal objects from the
    ''' same bytes.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Status.OK Then
            moMinDownloadableTime = New TimeReal(ByteConverter.SubArray(myBuffer, 0, 4))
            moMaxDownloadableTime = New TimeReal(ByteConverter.SubArray(myBuffer, 4, 4))
        End If
    End Sub

    Private moMinDownloadableTime As TimeReal
    Public ReadOnly Property MinDownloadableTime() As TimeReal
        Get
            Expand()
            Return moMinDownloadableTime
        End Get
    End Property

    Private moMaxDownloadableTime As TimeReal
    Public ReadOnly Property MaxDownloadableTime() As TimeReal
        Get
            Expand()
            Return moMaxDownloadableTime
        End Get
    End Property
End Class

''' <summary>
''' Wraps the download activity record. It has two accepted layouts that differ by one byte between
''' the card number and the name.
''' </summary>
Public Class VuDownloadActivityData
    Dim myBuffer() As Byte
    Dim meStatus As Status

    Public Sub New()
        myBuffer = Nothing
        meStatus = Status.None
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

    Public ReadOnly Property Status() As Status
        Get
            Return meStatus
        End Get
    End Property

    Private Sub SetBuffer(ByVal Buffer() As Byte)
        ' Accepts the standard length or 59 bytes; every other length gives BufferError and leaves
        ' all four fields Nothing.
        If Buffer.Length = cn_VuDownloadActivityData_Length Or Buffer.Length = 59 Then
            myBuffer = Buffer
            meStatus = Status.OK
        Else
            myBuffer = Nothing
            meStatus = Status.BufferError
        End If
        moDownloadingTime = Nothing
        moFullCardNumber = Nothing
        moCompanyOrWorkshopName = Nothing
        moFullCardNumberAndGeneration = Nothing
    End Sub

    Private Sub Expand()
        If meStatus = Status.OK Then
            ' The time at offset 0 and an 18-byte card number at offset 4 are shared by both
            ' layouts.
            moDownloadingTime = New TimeReal(ByteConverter.SubArray(myBuffer, 0, 4))
            moFullCardNumber = New FullCardNumber(ByteConverter.SubArray(myBuffer, 4, 18))
            If Buffer.Length = cn_VuDownloadActivityData_Length Then
                ' In the standard layout the 36-byte name follows the card number directly at
                ' offset 22.
                moCompanyOrWorkshopName = New Name(ByteConverter.SubArray(myBuffer, 22, 36))
            ElseIf Buffer.Length = 59 Then
                ' The 59-byte layout reads a 19-byte card number with generation from offset 4 and
                ' moves the name to offset 23. The plain card number is still built from the first
                ' 18 of those bytes.
                moFullCardNumberAndGeneration = New FullCardNumberAndGeneration(ByteConverter.SubArray(myBuffer, 4, 19))
                moCompanyOrWorkshopName = New Name(ByteConverter.SubArray(myBuffer, 23, 36))
            End If
        End If
    End Sub

    Private moDownloadingTime As TimeReal
    Public ReadOnly Property DownloadingTime() As TimeReal
        Get
            Expand()
            Return moDownloadingTime
        End Get
    End Property
    Private moFullCardNumberAndGeneration As FullCardNumberAndGeneration
    ''' <summary>
    ''' Remains Nothing for the standard-length layout, which has no generation byte.
    ''' </summary>
    Public ReadOnly Property FullCardNumberAndGeneration() As FullCardNumberAndGeneration
        Get
            Expand()
            Return moFullCardNumberAndGeneration
        End Get
    End Property

    Private moFullCardNumber As FullCardNumber
    Public ReadOnly Property FullCardNumber() As FullCardNumber
        Get
            Expand()
            Return moFullCardNumber
        End Get
    End Property

    Private moCompanyOrWorkshopName As Name
    Public ReadOnly Property CompanyOrWorkshopName() As Name
        Get
            Expand()
            Return moCompanyOrWorkshopName
        End Get
    End Property
End Class
