''' <summary>
''' Represents the VuCompanyLocks with all company locks records.
''' </summary>
''' <remarks></remarks>
Public Class VuCompanyLocksData
    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status
    ''' <summary>
    ''' Chooses the record layout in Expand. Set it before the first read of VuCompanyLocksRecords,
    ''' because parsed records are not rebuilt when TrepID changes.
    ''' </summary>
    Private miTrepID As Enumerations.DigitalTREP
    Private moVuCompanyLocksRecords As VuCompanyLocksRecords

    Public Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Null_Byte_Array
    End Sub

Public Property TrepID() As Enumerations.DigitalTREP
Get
Return miTrepID
End Get
Set(ByVal Value As Enumerations.DigitalTREP)
miTrepID = Value
End Set
End Property

Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    ''' <summary>
    ''' Gets or sets the company locks data.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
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

        ' Forgets earlier records so the next read parses the new buffer.
        moVuCompanyLocksRecords = Nothing
    End Sub

    Private Sub Expand()
        If (meStatus = Enumerations.Status.Valid_Data_Set) Then
            moVuCompanyLocksRecords = New VuCompanyLocksRecords()
            ' new length 1.Gen=98 and 2.Gen=99
            If miTrepID = Enumerations.DigitalTREP.VuCompanyLocksData Then
                If (myBuffer.Length > 1) Then
                    ' Under the VuCompanyLocksData TREP, 99-byte records start at offset 0. A
                    ' 198-byte buffer gives offsets 0 and 99, so two records. A buffer of one byte
                    ' or less yields none.
                    For Offset As Integer = 0 To myBuffer.Length - 1 Step 99
                        Dim loVuCompanyLocksRecord As New VuCompanyLocksRecord(ByteConverter.SubArray(myBuffer, Offset, 99))
                        moVuCompanyLocksRecords.Add(loVuCompanyLocksRecord)
                    Next
                End If
            Else
                ' Other TREPs skip byte 0 and step by cn_VuCompanyLocksRecord_Length, the other
                ' length VuCompanyLocksRecord accepts. A buffer of 1 plus twice that length gives
                ' records at offset 1 and at 1 plus the length.
                For Offset As Integer = 1 To myBuffer.Length - 1 Step cn_VuCompanyLocksRecord_Length
                    Dim loVuCompanyLocksRecord As New VuCompanyLocksRecord(ByteConverter.SubArray(myBuffer, Offset, cn_VuCompanyLocksRecord_Length))
                    moVuCompanyLocksRecords.Add(loVuCompanyLocksRecord)
                Next
            End If

            ' After this, Expand does nothing more, so the property keeps returning the same
            ' collection.
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    ''' <summary>
    ''' Parses on the first read. Returns Nothing if the buffer was empty or never set.
    ''' </summary>
    Public ReadOnly Property VuCompanyLocksRecords() As VuCompanyLocksRecords
        Get
            Expand()
            VuCompanyLocksRecords = moVuCompanyLocksRecords
        End Get
    End Property
End Class
