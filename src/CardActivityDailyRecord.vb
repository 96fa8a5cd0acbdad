''' <summary>
''' One day of activity. Bytes 0-3 are the header, the date is 4-7, the presence counter 8-9 and the
''' distance 10-11, followed by 2-byte activity changes.
''' </summary>
Public Class CardActivityDailyRecord

    ''' <summary>
    ''' Keeps the caller's array by reference rather than a copy, and is Nothing whenever the last
    ''' buffer given was shorter than 12 bytes.
    ''' </summary>
    Private myBuffer() As Byte = Nothing
    ''' <summary>
    ''' StatusNULL after the parameterless constructor, StatusOK or StatusMissing after SetBuffer,
    ''' and StatusExpanded after the first getter decodes; only StatusOK makes Expand decode.
    ''' </summary>
    Private meStatus As Enumerations.Status = Enumerations.Status.StatusNULL

    Private moActivityRecordDate As TimeReal
    Private moActivityDailyPresenceCounter As DailyPresenceCounter
    Private moActivityDayDistance As Distance
    Private moActivityChangeData As ActivityChangeData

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
    ''' Buffer must not be Nothing, because its Length is read before any other test.
    ''' </summary>
    Private Overloads Sub SetBuffer(ByVal Buffer() As Byte)
        ' Twelve bytes is the fixed part. A 12-byte record gives an empty ActivityChangeData.
        If Buffer.Length >= 12 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.StatusOK
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.StatusMissing
        End If

        ' Clearing the cached parts makes the next getter decode the new buffer instead of
        ' returning values from the previous one.
        moActivityRecordDate = Nothing
        moActivityDailyPresenceCounter = Nothing
        moActivityDayDistance = Nothing
        moActivityChangeData = Nothing

    End Sub

    ''' <summary>
    ''' Decodes every part in one pass on the first getter call; later calls see StatusExpanded and
    ''' return the cached objects unchanged.
    ''' </summary>
    Private Overloads Sub Expand()
        If meStatus = Enumerations.Status.StatusOK Then

            moActivityRecordDate = New TimeReal(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 4, 4))
            moActivityDailyPresenceCounter = New DailyPresenceCounter(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 8, 2))
            moActivityDayDistance = New Distance(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 10, 2))

            ' A 17-byte record runs the loop with an upper bound of 15, so j takes 12 and 14,
            ' giving changes from bytes 12-13 and 14-15 and dropping byte 16.
            moActivityChangeData = New ActivityChangeData
            ' Each change takes 2 bytes, and a trailing odd byte is ignored. An 18-byte record
            ' gives changes at 12, 14 and 16.
            For j As Integer = 12 To myBuffer.Length - 2 Step 2
                Dim oActivityChangeInfo As New ActivityChangeInfo(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, j, 2))
                moActivityChangeData.Add(oActivityChangeInfo)
            Next

            meStatus = Enumerations.Status.StatusExpanded

        End If
    End Sub

    ''' <summary>
    ''' All four getters go through Expand, so whichever one is read first decodes the whole record.
    ''' </summary>
    Public ReadOnly Property ActivityRecordDate() As TimeReal
        Get
            Call Expand()
            Return moActivityRecordDate
        End Get
    End Property

    Public ReadOnly Property ActivityDailyPresenceCounter() As DailyPresenceCounter
        Get
            Call Expand()
            Return moActivityDailyPresenceCounter
        End Get
    End Property

    Public ReadOnly Property ActivityDayDistance() As Distance
        Get
            Call Expand()
            Return moActivityDayDistance
        End Get
    End Property

    Public ReadOnly Property ActivityChangeData() As ActivityChangeData
        Get
            Call Expand()
            Return moActivityChangeData
        End Get
    End Property

End Class
