' Splits a control-activity block into VuControlActivityRecord objects on first access. Setting a
' buffer through the constructor or Buffer only checks its length and drops any earlier parse.
' Reading VuControlActivityRecords then calls Expand, which picks the record layout from TrepID
' and slices the buffer. TrepID must therefore be set before that first read: once status is
' Expanded, the records are not parsed again until a new buffer is set. An empty buffer leaves
' status Invalid_Buffer, and the property returns Nothing.
Imports GARTENIA.Tacho.Definitions

''' <summary>
''' Represents a control activity.
''' </summary>
''' <remarks></remarks>
Public Class VuControlActivityData
    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status
    ''' <summary>
    ''' A plain Integer; Expand compares it against TrepID_Overview2 to choose the record layout.
    ''' </summary>
    Private miTrepID As Integer
    Private moVuControlActivityRecords As VuControlActivityRecords


    Public Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Null_Byte_Array
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property TrepID() As Integer
        Get
            Return miTrepID
        End Get
        Set(ByVal Value As Integer)
            miTrepID = Value
        End Set
    End Property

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
            Status = meStatus
        End Get
    End Property

    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If (Buffer.Length > 0) Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Valid_Data_Set
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Invalid_Buffer
        End If

        ' Drops records parsed from an earlier buffer so they are rebuilt from the new one.
        moVuControlActivityRecords = Nothing

    End Sub

    Private Sub Expand()
        If (meStatus = Enumerations.Status.Valid_Data_Set) Then
            moVuControlActivityRecords = New VuControlActivityRecords()
            ' For TrepID_Overview2 the 32-byte records lie back to back from offset 0, e.g. 64 bytes
            ' give 2 records. A buffer of one byte or less yields none.
            If miTrepID = Enumerations.DigitalTREP.TrepID_Overview2 Then
                If (myBuffer.Length > 1) Then
                    For Offset As Integer = 0 To myBuffer.Length - 1 Step 32
                        Dim loVuControlActivityRecord As New VuControlActivityRecord(ByteConverter.SubArray(myBuffer, Offset, 32))
                        moVuControlActivityRecords.Add(loVuControlActivityRecord)
                    Next
                End If
            Else
                ' Any other TrepID skips byte 0 and steps by cn_VuControlActivityRecord_Length,
                ' the other length VuControlActivityRecord accepts. A buffer of 1 plus twice that
                ' length gives records at offset 1 and at 1 plus the length.
                For Offset As Integer = 1 To myBuffer.Length - 1 Step cn_VuControlActivityRecord_Length
                    Dim loVuControlActivityRecord As New VuControlActivityRecord(ByteConverter.SubArray(myBuffer, Offset, cn_VuControlActivityRecord_Length))
                    moVuControlActivityRecords.Add(loVuControlActivityRecord)
                Next
            End If
            ' From here on, Expand skips parsing, so later reads get the same collection.
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    ''' <summary>
    ''' Parses on first read. Returns Nothing when no non-empty buffer was set.
    ''' </summary>
    Public ReadOnly Property VuControlActivityRecords() As VuControlActivityRecords
        Get
            Expand()
            VuControlActivityRecords = moVuControlActivityRecords
        End Get
    End Property

End Class
