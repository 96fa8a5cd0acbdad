' Parses the events-and-faults section of a vehicle unit download and checks its signature. On the
' first read of any part, EventsAndFaults splits its bytes into fault, event, overspeeding
' control, overspeeding event and time adjustment data, plus a signature. VU_1_BlackBox data is
' walked with count bytes and fixed record sizes, and every other TrepID goes through the VU2
' record-array reader. TrepID must therefore be set before the first property read, and it is
' passed to the child objects for their own lazy parsing. VuFaultData cuts its bytes into
' VuFaultRecord items held by VuFaultRecords.
Option Strict On

Imports GARTENIA.Tacho.Enumerations

Public Class EventsAndFaults
    Inherits TachoSignature

    Private moVuFaultData As VuFaultData
    Private moVuEventData As VuEventData
    Private moVuOverSpeedingControlData As VuOverSpeedingControlData
    Private moVuOverSpeedingEventData As VuOverSpeedingEventData
    Private moVuTimeAdjustmentData As VuTimeAdjustmentData

    ''' <summary>
    ''' Buffer offset where the signed range of second-generation data starts; Check uses it as the
    ''' first byte handed to Check2Gen.
    ''' </summary>
    Private miStartSignData As Integer = 0
    ''' <summary>
    ''' Check subtracts miStartSignData from it to get the length.
    ''' </summary>
    Private miEndSignData As Integer = 0
    ''' <summary>
    ''' Offset just past the signature record. Only the second-generation path sets it, so it stays
    ''' 0 for VU_1_BlackBox data.
    ''' </summary>
    Private miEndOffset As Integer = 0

    Public Sub New()

        myBuffer = Nothing
        meStatus = Status.None

    End Sub

    Public Sub New(ByVal Buffer() As Byte)

        SetBuffer(Buffer)

    End Sub

    Public Overloads Property Buffer() As Byte()
        Get
            Buffer = myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    ''' <summary>
    ''' Any non-empty buffer is accepted here, and its contents are only checked when Expand runs.
    ''' The parsed parts, the signature and EndOffset are cleared so that the new bytes are parsed
    ''' afresh.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)

        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Status.SetBuffer
        Else
            myBuffer = Nothing
            meStatus = Status.Error_BufferLength
        End If

        moVuFaultData = Nothing
        moVuEventData = Nothing
        moVuOverSpeedingControlData = Nothing
        moVuOverSpeedingEventData = Nothing
        moVuTimeAdjustmentData = Nothing
        moSignature = Nothing
        miEndOffset = 0

    End Sub

    Public Property TrepID() As DigitalTREP
        Get
            Return miTrepID
        End Get
        Set(ByVal Value As DigitalTREP)
            miTrepID = Value
        End Set
    End Property

    ''' <summary>
    ''' Parses first so that the value reflects the current buffer.
    ''' </summary>
    Public ReadOnly Property EndOffset() As Integer
        Get
            Call Expand()
            EndOffset = miEndOffset
        End Get
    End Property


    Private Sub Expand()

        If meStatus = Status.SetBuffer Then

            Try

                ' The first two bytes of first-generation data are skipped. Each block after them
                ' is a count byte followed by that many fixed-size records, and the slice handed
                ' to each child includes its count byte.
                Dim liOffset As Integer = 2
                Dim liNbOfRecs As Integer
                Dim liLength As Integer

                If miTrepID = DigitalTREP.VU_1_BlackBox Then

                    liNbOfRecs = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, liOffset, 1))
                    ' Example: a count of 2 gives 1 + 2 * 82 = 165 bytes, so the event block then
                    ' starts at offset 2 + 165 = 167.
                    liLength = 1 + liNbOfRecs * 82
                    moVuFaultData = New VuFaultData(ByteConverter.SubArray(myBuffer, liOffset, liLength))
                    liOffset += liLength
                    liNbOfRecs = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, liOffset, 1))
                    liLength = 1 + liNbOfRecs * 83
                    moVuEventData = New VuEventData(ByteConverter.SubArray(myBuffer, liOffset, liLength))
                    liOffset += liLength
                    ' The overspeeding control block has no count byte and a fixed size of 9
                    ' bytes.
                    moVuOverSpeedingControlData = New VuOverSpeedingControlData(ByteConverter.SubArray(myBuffer, liOffset, 9))
                    liOffset += 9
                    liNbOfRecs = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, liOffset, 1))
                    liLength = 1 + liNbOfRecs * 31
                    moVuOverSpeedingEventData = New VuOverSpeedingEventData(ByteConverter.SubArray(myBuffer, liOffset, liLength))
                    liOffset += liLength
                    liNbOfRecs = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, liOffset, 1))
                    liLength = 1 + liNbOfRecs * 98
                    moVuTimeAdjustmentData = New VuTimeAdjustmentData(ByteConverter.SubArray(myBuffer, liOffset, liLength))
                    liOffset += liLength
                    ' The signature is read only when enough bytes remain after the last block;
                    ' otherwise moSignature stays Nothing and Check reports
                    ' Check_SignatureNotAvailable.
                    If liOffset + cn_Signature_Length <= myBuffer.Length Then
                        moSignature = New Signature(ByteConverter.SubArray(myBuffer, liOffset, cn_Signature_Length))
                    End If
                    meStatus = Status.Expand

                Else

                    ' ExpandTrep23 sets Expand or Error_CorruptData itself.
                    ExpandTrep23()

                End If

            Catch
                ' Any exception while slicing or building the parts marks the data corrupt. Parts
                ' built before the failure stay assigned.
                meStatus = Status.Error_CorruptData

            End Try

        End If

    End Sub

    Private Sub ExpandTrep23()

        Dim liOffset As Integer = 0
        Dim loVU2 As New VU2(myBuffer)
        Dim lbPayload() As Byte = Nothing

        Try

            ' The offset of the located fault record array is where the signed range begins.
            liOffset = loVU2.FindTrepOffset(miTrepID, RecordType.FaultsCV)

            miStartSignData = liOffset

            ' Each call reads the payload of the named record array into lbPayload and returns the
            ' offset just after it, so the five reads must stay in this order.
            liOffset = loVU2.GetDataFromRecordArray(RecordType.FaultsCV, liOffset, True, lbPayload)
            moVuFaultData = New VuFaultData(lbPayload)
            ' Each child gets the TrepID before any of its properties is read, because its lazy
            ' parsing picks a layout from it.
            moVuFaultData.TrepID = miTrepID
            liOffset = loVU2.GetDataFromRecordArray(RecordType.EventsCV, liOffset, True, lbPayload)
            moVuEventData = New VuEventData(lbPayload)
            moVuEventData.TrepID = miTrepID
            liOffset = loVU2.GetDataFromRecordArray(RecordType.OverSpeedingControlCV, liOffset, False, lbPayload)
            moVuOverSpeedingControlData = New VuOverSpeedingControlData(lbPayload)
            liOffset = loVU2.GetDataFromRecordArray(RecordType.OverSpeedEventsCV, liOffset, True, lbPayload)
            moVuOverSpeedingEventData = New VuOverSpeedingEventData(lbPayload)
            moVuOverSpeedingEventData.TrepID = miTrepID
            liOffset = loVU2.GetDataFromRecordArray(RecordType.TimeAdjustmentCV, liOffset, True, lbPayload)
            moVuTimeAdjustmentData = New VuTimeAdjustmentData(lbPayload)
            moVuTimeAdjustmentData.TrepID = miTrepID
            ' The offset returned for the ExtendedCV array closes the signed range, and the
            ' signature record is read from there.
            liOffset = loVU2.GetOffsetOfRecordArray(RecordType.ExtendedCV, liOffset)

            miEndSignData = liOffset
            ' A range that is empty or runs backwards marks the data corrupt and leaves
            ' moSignature Nothing.
            If (miEndSignData - miStartSignData) <= 0 Then
                meStatus = Status.Error_CorruptData
                Exit Sub
            End If

            liOffset = loVU2.GetDataFromRecordArray(RecordType.Signature, liOffset, False, lbPayload)
            moSignature = New Signature(lbPayload)
            meStatus = Status.Expand
            miEndOffset = liOffset

        Catch ex As Exception
            meStatus = Status.Error_CorruptData
        End Try

    End Sub


    Public ReadOnly Property VuFaultData() As VuFaultData
        Get
            Call Expand()
            Return moVuFaultData
        End Get
    End Property

    Public ReadOnly Property VuEventData() As VuEventData
        Get
            Call Expand()
            Return moVuEventData
        End Get
    End Property

    Public ReadOnly Property VuOverSpeedingControlData() As VuOverSpeedingControlData
        Get
            Call Expand()
            Return moVuOverSpeedingControlData
        End Get
    End Property

    Public ReadOnly Property VuOverSpeedingEventData() As VuOverSpeedingEventData
        Get
            Call Expand()
            Return moVuOverSpeedingEventData
        End Get
    End Property

    Public ReadOnly Property VuTimeAdjustmentData() As VuTimeAdjustmentData
        Get
            Call Expand()
            Return moVuTimeAdjustmentData
        End Get
    End Property

    ''' <summary>
    ''' Reading parses first so that the signature taken from the buffer is available. A value set
    ''' before the first parse can be replaced when Expand assigns moSignature.
    ''' </summary>
    Public Overrides Property Signature() As Signature
        Get
            Call Expand()
            Return MyBase.Signature
        End Get
        Set(ByVal loSignature As Signature)
            moSignature = loSignature
        End Set
    End Property

    Public Overrides Sub Check(ByVal MemberStateCertificate As Certificate, ByVal EquipmentCertificate As Certificate)

        ' Parsing fills the signature and, for second-generation data, the start and end offsets
        ' of the signed range.
        Expand()

        If moSignature Is Nothing Then
            meStatus = Status.Check_SignatureNotAvailable
            Exit Sub
        End If

        Dim lbData() As Byte
        Dim lbResult As Boolean = False

        ' Every TrepID but VU_1_BlackBox was parsed by ExpandTrep23.
        If miTrepID <> DigitalTREP.VU_1_BlackBox Then

            If myBuffer.Length > 1 Then

                ' Example: with a signed range from 10 to 500, the bytes at offsets 10 through 499
                ' are verified with Check2Gen.
                lbData = ByteConverter.SubArray(myBuffer, miStartSignData, miEndSignData - miStartSignData)
                lbResult = moSignature.Check2Gen(lbData, MemberStateCertificate, EquipmentCertificate)

            End If

        Else

            ' First-generation data is signed from offset 2 up to the trailing signature. For a
            ' buffer of length L and a signature length S, the verified slice covers offsets 2 to
            ' L - S - 1.
            lbData = ByteConverter.SubArray(myBuffer, 2, myBuffer.Length - cn_Signature_Length - 2)
            lbResult = moSignature.Check(lbData, MemberStateCertificate, EquipmentCertificate)

        End If

        ' The check result replaces the parse status. Because the status is no longer SetBuffer,
        ' later property reads keep the parts that were already parsed.
        If lbResult = True Then
            meStatus = Status.Check_SuccessOK
        Else
            meStatus = Status.Check_ErrorSignatureInvalid
        End If

    End Sub


End Class

Public Class VuFaultData

    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status
    Private miTrepID As DigitalTREP

    Private moVuFaultRecords As VuFaultRecords

    Public Sub New()

        myBuffer = Nothing
        meStatus = Status.None

    End Sub

    Public Sub New(ByVal Buffer() As Byte)

        SetBuffer(Buffer)

    End Sub

    Public Overloads Property Buffer() As Byte()
        Get
            Buffer = myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    Public Property TrepID() As DigitalTREP
        Get
            Return miTrepID
        End Get
        Set(ByVal Value As DigitalTREP)
            miTrepID = Value
        End Set
    End Property


    Public ReadOnly Property Status() As Status
        Get
            Return meStatus
        End Get
    End Property


    Private Sub SetBuffer(ByVal Buffer() As Byte)

        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Status.SetBuffer
        Else
            myBuffer = Nothing
            meStatus = Status.Error_BufferLength
        End If

        moVuFaultRecords = Nothing

    End Sub

    Private Sub Expand()

        Dim liOffset As Integer

        If meStatus = Status.SetBuffer Then

            moVuFaultRecords = New VuFaultRecords

            ' VU_2ndGen buffers hold 90-byte records from offset 0 and are parsed only when longer
            ' than one byte. Every other TrepID treats byte 0 as a count and reads 82-byte records
            ' from offset 1; a 165-byte block, for example, yields records at offsets 1 and 83.
            If miTrepID = DigitalTREP.VU_2ndGen Then

                If myBuffer.Length > 1 Then
                    For liOffset = 0 To myBuffer.Length - 1 Step 90
                        moVuFaultRecords.Add(New VuFaultRecord(ByteConverter.SubArray(myBuffer, liOffset, 90)))
                    Next
                End If

            Else
                For liOffset = 1 To myBuffer.Length - 1 Step 82
                    moVuFaultRecords.Add(New VuFaultRecord(ByteConverter.SubArray(myBuffer, liOffset, 82)))
                Next
            End If

            meStatus = Status.Expand

        End If

    End Sub


    ''' <summary>
    ''' TrepID has to be set before the first read here, because the layout is chosen during that
    ''' read.
    ''' </summary>
    Public ReadOnly Property VuFaultRecords() As VuFaultRecords
        Get
            Call Expand()
            Return moVuFaultRecords
        End Get
    End Property

End Class

Public Class VuFaultRecords

    Private moVuFaultRecords As Collection

    Public Sub New()
        moVuFaultRecords = New Collection
    End Sub


    Public Sub Add(ByVal VuFaultRecord As VuFaultRecord)
        moVuFaultRecords.Add(VuFaultRecord)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return moVuFaultRecords.Count()
        End Get
    End Property

    ''' <summary>
    ''' Index is 1-based, as in the underlying Microsoft.VisualBasic.Collection.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As VuFaultRecord
        Get
            Return CType(moVuFaultRecords.Item(Index), VuFaultRecord)
        End Get
    End Property

End Class
