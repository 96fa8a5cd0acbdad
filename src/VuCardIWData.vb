''' <summary>
''' Represents the VuActivities with all activity records.
''' </summary>
''' <remarks></remarks>
Public Class VuCardIWData
    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status
    ''' <summary>
    ''' Picks the record layout in Expand. Set it before the first read of VuCardIWRecords: once the
    ''' records are parsed, changing it has no effect until a new buffer is set.
    ''' </summary>
    Private miTrepID As Enumerations.DigitalTREP
    Private moVuCardIWRecords As VuCardIWRecords

    Public Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Null_Byte_Array
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property TrepID() As Enumerations.DigitalTREP
        Get
            Return miTrepID
        End Get
        Set(ByVal Value As Enumerations.DigitalTREP)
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
        ' Drops any parsed records so the next read of VuCardIWRecords parses the new buffer
        ' rather than returning stale records.
        moVuCardIWRecords = Nothing
    End Sub

    Private Sub Expand()
        If (meStatus = Enumerations.Status.Valid_Data_Set) Then
            moVuCardIWRecords = New VuCardIWRecords()
            If miTrepID = Enumerations.DigitalTREP.VuCardIWData Then
                If (myBuffer.Length > 1) Then
                    ' Under the VuCardIWData TREP, the 131-byte records lie back to back from
                    ' offset 0. A 262-byte buffer gives offsets 0 and 131, so two records. A
                    ' buffer of one byte or less yields none.
                    For Offset As Integer = 0 To myBuffer.Length - 1 Step 131
                        Dim loVuCardIWRecord As New VuCardIWRecord(ByteConverter.SubArray(myBuffer, Offset, 131))
                        moVuCardIWRecords.Add(loVuCardIWRecord)
                    Next
                End If
            Else
                ' Any other TREP skips the first two bytes and steps by 129 up to Length - 2. A
                ' 260-byte buffer gives offsets 2 and 131 (two records), and the next offset, 260,
                ' is past the 258 limit. A 2-byte buffer yields none.
                For Offset As Integer = 2 To myBuffer.Length - 2 Step 129
                    Dim loVuCardIWRecord As New VuCardIWRecord(ByteConverter.SubArray(myBuffer, Offset, 129))
                    moVuCardIWRecords.Add(loVuCardIWRecord)
                Next
            End If
            ' Once Expanded, Expand skips all work, so later reads return the same collection
            ' object.
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    ''' <summary>
    ''' Parses on the first read only. The result is Nothing when no non-empty buffer was ever set,
    ''' since Expand then never builds a collection.
    ''' </summary>
    Public ReadOnly Property VuCardIWRecords() As VuCardIWRecords
        Get
            Expand()
            VuCardIWRecords = moVuCardIWRecords
        End Get
    End Property
End Class
