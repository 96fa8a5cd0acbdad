''' <summary>
''' Parses fixed-layout binary records for faults, events, overspeeding and time adjustments into
''' typed field objects. Each class keeps a raw byte buffer and checks its length in SetBuffer.
''' SetBuffer sets a status (Set or Failed) and clears any cached fields. The first property read
''' calls Expand, which slices the buffer into field objects with ByteConverter.SubArray and moves
''' the status to Expanded, so later reads return the cached objects. The container classes
''' VuEventData, VuOverSpeedingEventData and VuTimeAdjustmentData cut one block into equal-size
''' records, choosing record size and start offset from TrepID, and store them in 1-based Collection
''' wrappers. Each record type accepts two lengths: a shorter layout, and a longer one where each
''' card-number slot is one byte wider.
''' </summary>
Public Class VuFaultRecord
    ''' <summary>
    ''' Raw record bytes as handed in, without a copy; stays Nothing when SetBuffer rejected the
    ''' length.
    ''' </summary>
    Private myBuffer() As Byte = Nothing
    ''' <summary>
    ''' Lifecycle marker: not_set until a buffer is assigned, then Set or Failed from the length
    ''' check, and Expanded once Expand has filled the cached fields.
    ''' </summary>
    Dim meStatus As Enumerations.Status = Enumerations.Status.not_set

    ''' <summary>
    ''' With no buffer the status stays not_set, Expand does nothing, and every field property
    ''' returns Nothing until Buffer is assigned.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Goes through SetBuffer so the same length check and status rules apply as when assigning the
    ''' Buffer property.
    ''' </summary>
    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub
    ''' <summary>
    ''' Assigning a new buffer discards all previously parsed fields, so the next property read
    ''' parses the new bytes instead of returning stale values.
    ''' </summary>
    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal value() As Byte)
            SetBuffer(value)
        End Set
    End Property
    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property


    ''' <summary>
    ''' Accepts only 82 or 90 bytes; any other length stores Nothing and marks Failed, after which
    ''' every field property returns Nothing because Expand skips Failed records. The field reset
    ''' below runs in both branches, so nothing parsed from an earlier buffer can survive a
    ''' reassignment.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length = 82 Or Buffer.Length = 90 Then
            'Nur bei 'den neuen Dateien ist aktuell ein VusInfo Feld mit 90 Bytes Länge Möglich
            myBuffer = Buffer
            meStatus = Enumerations.Status.Set
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Failed
        End If
        'Properties zurücksetzen 
        moFaultType = Nothing
        moFaultRecordPurpose = Nothing
        moFaultBeginTime = Nothing
        moFaultEndTime = Nothing
        moCardNumberDriverSlotBegin = Nothing
        moCardNumberCodriverSlotBegin = Nothing
        moCardNumberDriverSlotEnd = Nothing
        moCardNumberCodriverSlotEnd = Nothing
        moCardNumberAndGenDriverSlotBegin = Nothing
        moCardNumberAndGenCodriverSlotBegin = Nothing
        moCardNumberAndGenDriverSlotEnd = Nothing
        moCardNumberAndGenCodriverSlotEnd = Nothing
        moManufacturerSpecificEventFaultData = Nothing

    End Sub
    ''' <summary>
    ''' Parses only from status Set and leaves status Expanded, so the slicing happens once per
    ''' assigned buffer no matter how many properties are read. Common header: byte 0 fault type,
    ''' byte 1 purpose, bytes 2-5 begin time, bytes 6-9 end time. Example sizes: 10 + 4 × 18 = 82
    ''' for the short layout, 10 + 4 × 19 + 4 = 90 for the long one.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Enumerations.Status.Set Then
            moFaultType = New EventFaultType(ByteConverter.SubArray(myBuffer, 0, 1))
            moFaultRecordPurpose = New EventFaultRecordPurpose(ByteConverter.SubArray(myBuffer, 1, 1))
            moFaultBeginTime = New TimeReal(ByteConverter.SubArray(myBuffer, 2, 4))
            moFaultEndTime = New TimeReal(ByteConverter.SubArray(myBuffer, 6, 4))
            ' The Buffer property returns myBuffer, so this length test picks the layout;
            ' SetBuffer guarantees it is 82 or 90 here.
            If Buffer.Length = 82 Then
                'alte Struktur
                moCardNumberDriverSlotBegin = New FullCardNumber(ByteConverter.SubArray(myBuffer, 10, 18))
                ' Short layout: four consecutive 18-byte card slots at 10, 28, 46 and 64, ending
                ' exactly at byte 81.
                moCardNumberCodriverSlotBegin = New FullCardNumber(ByteConverter.SubArray(myBuffer, 28, 18))
                moCardNumberDriverSlotEnd = New FullCardNumber(ByteConverter.SubArray(myBuffer, 46, 18))
                moCardNumberCodriverSlotEnd = New FullCardNumber(ByteConverter.SubArray(myBuffer, 64, 18))
            Else
                'neue Struktur
                moCardNumberDriverSlotBegin = New FullCardNumber(ByteConverter.SubArray(myBuffer, 10, 18))
                ' Long layout: the slots are 19 bytes wide at 10, 29, 48 and 67, and the
                ' FullCardNumber objects take only the first 18 bytes of each slot.
                moCardNumberCodriverSlotBegin = New FullCardNumber(ByteConverter.SubArray(myBuffer, 29, 18))
                moCardNumberDriverSlotEnd = New FullCardNumber(ByteConverter.SubArray(myBuffer, 48, 18))
                moCardNumberCodriverSlotEnd = New FullCardNumber(ByteConverter.SubArray(myBuffer, 67, 18))

                ' The generation-aware objects read the full 19-byte slot, overlapping the
                ' FullCardNumber bytes above; for 82-byte records these four stay Nothing.
                moCardNumberAndGenDriverSlotBegin = New FullCardNumberAndGeneration(ByteConverter.SubArray(myBuffer, 10, 19))
                moCardNumberAndGenCodriverSlotBegin = New FullCardNumberAndGeneration(ByteConverter.SubArray(myBuffer, 29, 19))
                moCardNumberAndGenDriverSlotEnd = New FullCardNumberAndGeneration(ByteConverter.SubArray(myBuffer, 48, 19))
                moCardNumberAndGenCodriverSlotEnd = New FullCardNumberAndGeneration(ByteConverter.SubArray(myBuffer, 67, 19))
                ' Bytes 86-89 exist only in the 90-byte layout; for 82-byte records this field
                ' stays Nothing.
                moManufacturerSpecificEventFaultData = New ManufacturerSpecificEventFaultData(ByteConverter.SubArray(myBuffer, 86, 4))

            End If
            ' Marking Expanded stops later getters from re-slicing; a Failed record never reaches
            ' this point.
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Dim moFaultType As EventFaultType

    ''' <summary>
    ''' Each getter in this class calls Expand before returning its cached field, so a caller never
    ''' has to trigger parsing explicitly.
    ''' </summary>
    Public ReadOnly Property FaultType() As EventFaultType
        Get
            Expand()
            Return moFaultType
        End Get
    End Property

    Dim moFaultRecordPurpose As EventFaultRecordPurpose
    Public ReadOnly Property FaultRecordPurpose() As EventFaultRecordPurpose
        Get
            Expand()
            Return moFaultRecordPurpose
        End Get
    End Property

    Dim moFaultBeginTime As TimeReal
    Public ReadOnly Property FaultBeginTime() As TimeReal
        Get
            Expand()
            Return moFaultBeginTime
        End Get
    End Property

    Dim moFaultEndTime As TimeReal
    Public ReadOnly Property FaultEndTime() As TimeReal
        Get
            Expand()
            Return moFaultEndTime
        End Get
    End Property

    Dim moCardNumberDriverSlotBegin As FullCardNumber
    Public ReadOnly Property CardNumberDriverSlotBegin() As FullCardNumber
        Get
            Expand()
            Return moCardNumberDriverSlotBegin
        End Get
    End Property

    Dim moCardNumberCodriverSlotBegin As FullCardNumber
    Public ReadOnly Property CardNumberCodriverSlotBegin() As FullCardNumber
        Get
            Expand()
            Return moCardNumberCodriverSlotBegin
        End Get
    End Property

    Dim moCardNumberDriverSlotEnd As FullCardNumber
    Public ReadOnly Property CardNumberDriverSlotEnd() As FullCardNumber
        Get
            Expand()
            Return moCardNumberDriverSlotEnd
        End Get
    End Property

    Dim moCardNumberCodriverSlotEnd As FullCardNumber
    Public ReadOnly Property CardNumberCodriverSlotEnd() As FullCardNumber
        Get
            Expand()
            Return moCardNumberCodriverSlotEnd
        End Get
    End Property

    Dim moCardNumberAndGenDriverSlotBegin As FullCardNumberAndGeneration
    Public ReadOnly Property CardNumberAndGenDriverSlotBegin() As FullCardNumberAndGeneration
        Get
            Expand()
            Return moCardNumberAndGenDriverSlotBegin
        End Get
    End Property

    Dim moCardNumberAndGenCodriverSlotBegin As FullCardNumberAndGeneration
    Public ReadOnly Property CardNumberAndGenCodriverSlotBegin() As FullCardNumberAndGeneration
        Get
            Expand()
            Return moCardNumberAndGenCodriverSlotBegin
        End Get
    End Property

    Dim moCardNumberAndGenDriverSlotEnd As FullCardNumberAndGeneration
    Public ReadOnly Property CardNumberAndGenDriverSlotEnd() As FullCardNumberAndGeneration
        Get
            Expand()
            Return moCardNumberAndGenDriverSlotEnd
        End Get
    End Property

    Dim moCardNumberAndGenCodriverSlotEnd As FullCardNumberAndGeneration
    Public ReadOnly Property CardNumberAndGenCodriverSlotEnd() As FullCardNumberAndGeneration
        Get
            Expand()
            Return moCardNumberAndGenCodriverSlotEnd
        End Get
    End Property
    Dim moManufacturerSpecificEventFaultData As ManufacturerSpecificEventFaultData
    Public ReadOnly Property ManufacturerSpecificEventFaultData() As ManufacturerSpecificEventFaultData
        Get
            Expand()
            Return moManufacturerSpecificEventFaultData
        End Get
    End Property


End Class

''' <summary>
''' Holds a whole block of event records and splits it into VuEventRecord objects on first access to
''' VuEventRecords.
''' </summary>
Public Class VuEventData
    Private myBuffer() As Byte = Nothing
    Dim meStatus As Enumerations.Status = Enumerations.Status.not_set
    ''' <summary>
    ''' Decides record size and start offset in Expand; it is read only there.
    ''' </summary>
    Dim miTrepID As Enumerations.DigitalTREP
    Public Sub New()

    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub
    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal value() As Byte)
            SetBuffer(value)
        End Set
    End Property
    ''' <summary>
    ''' Must be set before VuEventRecords is first read, because Expand reads it once and then marks
    ''' Expanded; changing it afterwards has no effect until Buffer is reassigned.
    ''' </summary>
    Public Property TrepID() As Enumerations.DigitalTREP
        Get
            Return miTrepID
        End Get
        Set(value As Enumerations.DigitalTREP)
            miTrepID = value
        End Set
    End Property
    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property


    ''' <summary>
    ''' Any non-empty buffer is accepted; no check is made that the length fits a whole number of
    ''' records. An empty array gives Failed and a Nothing record collection.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Set
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Failed
        End If
        'Properties zurücksetzen 
        moVuEventRecords = Nothing
    End Sub
    ''' <summary>
    ''' Builds a fresh collection each time it runs from status Set; because it ends in Expanded,
    ''' that happens once per assigned buffer.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Enumerations.Status.Set Then
            moVuEventRecords = New VuEventRecords
            ' The ControlCardBorder path uses 91-byte records starting at offset 0, with no
            ' leading byte skipped.
            If miTrepID = Enumerations.DigitalTREP.ControlCardBorder Then
                'Control Card
                If myBuffer.Length > 1 Then

                    ' Example: a 182-byte buffer gives i = 0 and 91, so two records of 91 bytes
                    ' each.
                    For i As Integer = 0 To myBuffer.Length - 1 Step 91
                        Dim oVuEventRecord As VuEventRecord
                        oVuEventRecord = New VuEventRecord(ByteConverter.SubArray(myBuffer, i, 91))
                        moVuEventRecords.Add(oVuEventRecord)
                    Next
                End If
            Else
                'Wegfahrt/Lenkzeit Daten oder Vu
                For i As Integer = 1 To myBuffer.Length - 1 Step 83
                    ' Other TrepID values use 83-byte records starting at index 1, so byte 0
                    ' belongs to no record. Example: 167 = 1 + 2 × 83 bytes gives i = 1 and 84, so
                    ' two records; a 1-byte buffer gives an empty loop and an empty collection.
                    Dim oVuEventRecord As VuEventRecord
                    oVuEventRecord = New VuEventRecord(ByteConverter.SubArray(myBuffer, i, 83))
                    moVuEventRecords.Add(oVuEventRecord)
                Next
            End If

            ' After this the record collection is cached, and later reads of VuEventRecords return
            ' the same instance.
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub
    Dim moVuEventRecords As VuEventRecords
    ''' <summary>
    ''' Returns Nothing while the status is not_set or Failed; otherwise returns the collection
    ''' built by Expand.
    ''' </summary>
    Public ReadOnly Property VuEventRecords() As VuEventRecords
        Get
            Expand()
            Return moVuEventRecords
        End Get
    End Property

End Class
''' <summary>
''' Thin typed wrapper over a Visual Basic Collection that stores records in insertion order.
''' </summary>
Public Class VuEventRecords
    ''' <summary>
    ''' Microsoft.VisualBasic.Collection uses 1-based indices, unlike arrays and List(Of T).
    ''' </summary>
    Dim moVuEventRecords As New Collection
    Public Sub New()

    End Sub
    Public Sub Add(ByVal VuEventRecord As VuEventRecord)
        moVuEventRecords.Add(VuEventRecord)
    End Sub
    Public ReadOnly Property Count() As Integer
        Get
            Return moVuEventRecords.Count
        End Get
    End Property

    ''' <summary>
    ''' Valid indices run from 1 to Count, so Item(1) is the first record added. The stored Object
    ''' is converted to VuEventRecord on return.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As VuEventRecord
        Get
            Return moVuEventRecords(Index)
        End Get
    End Property
End Class
''' <summary>
''' One event record of either 83 or 91 bytes, parsed on demand like VuFaultRecord but with a
''' similar-events counter added.
''' </summary>
Public Class VuEventRecord
    Private myBuffer() As Byte = Nothing
    Dim meStatus As Enumerations.Status = Enumerations.Status.not_set

    Public Sub New()

    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub
    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal value() As Byte)
            SetBuffer(value)
        End Set
    End Property
    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property


    ''' <summary>
    ''' 83 and 91 are the two layouts handled in Expand; anything else leaves the record Failed and
    ''' all properties Nothing.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length = 83 Or Buffer.Length = 91 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Set
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Failed
        End If
        'Properties zurücksetzen 
        moEventType = Nothing
        moEventRecordPurpose = Nothing
        moEventBeginTime = Nothing
        moEventEndTime = Nothing
        moCardNumberDriverSlotBegin = Nothing
        moCardNumberCodriverSlotBegin = Nothing
        moCardNumberDriverSlotEnd = Nothing
        moCardNumberCodriverSlotEnd = Nothing
        moSimilarEventsNumber = Nothing
        moManufacturerSpecificEventFaultData = Nothing
        moCardNumberAndGenDriverSlotBegin = Nothing
        moCardNumberAndGenCodriverSlotBegin = Nothing
        moCardNumberAndGenDriverSlotEnd = Nothing
        moCardNumberAndGenCodriverSlotEnd = Nothing

    End Sub
    ''' <summary>
    ''' Same 10-byte header as the fault record. The short layout is 82 + 1 = 83 bytes with the
    ''' counter at byte 82. The long layout is 10 + 4 × 19 + 1 + 4 = 91 bytes.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Enumerations.Status.Set Then
            moEventType = New EventFaultType(ByteConverter.SubArray(myBuffer, 0, 1))
            moEventRecordPurpose = New EventFaultRecordPurpose(ByteConverter.SubArray(myBuffer, 1, 1))
            moEventBeginTime = New TimeReal(ByteConverter.SubArray(myBuffer, 2, 4))
            moEventEndTime = New TimeReal(ByteConverter.SubArray(myBuffer, 6, 4))
            ' Reads the length through the Buffer property, which returns the stored myBuffer, so
            ' it picks the layout of the accepted buffer.
            If Buffer.Length = 83 Then
                'alte Struktur
                moCardNumberDriverSlotBegin = New FullCardNumber(ByteConverter.SubArray(myBuffer, 10, 18))
                moCardNumberCodriverSlotBegin = New FullCardNumber(ByteConverter.SubArray(myBuffer, 28, 18))
                moCardNumberDriverSlotEnd = New FullCardNumber(ByteConverter.SubArray(myBuffer, 46, 18))
                moCardNumberCodriverSlotEnd = New FullCardNumber(ByteConverter.SubArray(myBuffer, 64, 18))
                ' The final byte of the 83-byte layout; ManufacturerSpecificEventFaultData stays
                ' Nothing for this length.
                moSimilarEventsNumber = New SimilarEventsNumber(ByteConverter.SubArray(myBuffer, 82, 1))

            Else
                'neue Struktur
                moCardNumberDriverSlotBegin = New FullCardNumber(ByteConverter.SubArray(myBuffer, 10, 18))
                ' As in the fault record, the long layout uses 19-byte slots at 10, 29, 48 and 67,
                ' and these objects take the first 18 bytes of each slot.
                moCardNumberCodriverSlotBegin = New FullCardNumber(ByteConverter.SubArray(myBuffer, 29, 18))
                moCardNumberDriverSlotEnd = New FullCardNumber(ByteConverter.SubArray(myBuffer, 48, 18))
                moCardNumberCodriverSlotEnd = New FullCardNumber(ByteConverter.SubArray(myBuffer, 67, 18))

                ' Full 19-byte slot views; they stay Nothing for 83-byte records.
                moCardNumberAndGenDriverSlotBegin = New FullCardNumberAndGeneration(ByteConverter.SubArray(myBuffer, 10, 19))
                moCardNumberAndGenCodriverSlotBegin = New FullCardNumberAndGeneration(ByteConverter.SubArray(myBuffer, 29, 19))
                moCardNumberAndGenDriverSlotEnd = New FullCardNumberAndGeneration(ByteConverter.SubArray(myBuffer, 48, 19))
                moCardNumberAndGenCodriverSlotEnd = New FullCardNumberAndGeneration(ByteConverter.SubArray(myBuffer, 67, 19))

                ' In the long layout the counter follows the last card slot (67 + 19 = 86), one
                ' byte later than in the short layout.
                moSimilarEventsNumber = New SimilarEventsNumber(ByteConverter.SubArray(myBuffer, 86, 1))
                ' Bytes 87-90 close the 91-byte record.
                moManufacturerSpecificEventFaultData = New ManufacturerSpecificEventFaultData(ByteConverter.SubArray(myBuffer, 87, 4))
            End If
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Dim moEventType As EventFaultType

    ''' <summary>
    ''' Each getter in this class calls Expand first, so parsing happens on the first read of any
    ''' field.
    ''' </summary>
    Public ReadOnly Property EventType() As EventFaultType
        Get
            Expand()
            Return moEventType
        End Get
    End Property

    Dim moEventRecordPurpose As EventFaultRecordPurpose
    Public ReadOnly Property EventRecordPurpose() As EventFaultRecordPurpose
        Get
            Expand()
            Return moEventRecordPurpose
        End Get
    End Property

    Dim moEventBeginTime As TimeReal
    Public ReadOnly Property EventBeginTime() As TimeReal
        Get
            Expand()
            Return moEventBeginTime
        End Get
    End Property

    Dim moEventEndTime As TimeReal
    Public ReadOnly Property EventEndTime() As TimeReal
        Get
            Expand()
            Return moEventEndTime
        End Get
    End Property

    Dim moCardNumberDriverSlotBegin As FullCardNumber
    Public ReadOnly Property CardNumberDriverSlotBegin() As FullCardNumber
        Get
            Expand()
            Return moCardNumberDriverSlotBegin
        End Get
    End Property

    Dim moCardNumberCodriverSlotBegin As FullCardNumber
    Public ReadOnly Property CardNumberCodriverSlotBegin() As FullCardNumber
        Get
            Expand()
            Return moCardNumberCodriverSlotBegin
        End Get
    End Property

    Dim moCardNumberDriverSlotEnd As FullCardNumber
    Public ReadOnly Property CardNumberDriverSlotEnd() As FullCardNumber
        Get
            Expand()
            Return moCardNumberDriverSlotEnd
        End Get
    End Property

    Dim moCardNumberCodriverSlotEnd As FullCardNumber
    Public ReadOnly Property CardNumberCodriverSlotEnd() As FullCardNumber
        Get
            Expand()
            Return moCardNumberCodriverSlotEnd
        End Get
    End Property

    Dim moCardNumberAndGenDriverSlotBegin As FullCardNumberAndGeneration
    Public ReadOnly Property CardNumberAndGenDriverSlotBegin() As FullCardNumberAndGeneration
        Get
            Expand()
            Return moCardNumberAndGenDriverSlotBegin
        End Get
    End Property

    Dim moCardNumberAndGenCodriverSlotBegin As FullCardNumberAndGeneration
    Public ReadOnly Property CardNumberAndGenCodriverSlotBegin() As FullCardNumberAndGeneration
        Get
            Expand()
            Return moCardNumberAndGenCodriverSlotBegin
        End Get
    End Property

    Dim moCardNumberAndGenDriverSlotEnd As FullCardNumberAndGeneration
    Public ReadOnly Property CardNumberAndGenDriverSlotEnd() As FullCardNumberAndGeneration
        Get
            Expand()
            Return moCardNumberAndGenDriverSlotEnd
        End Get
    End Property

    Dim moCardNumberAndGenCodriverSlotEnd As FullCardNumberAndGeneration
    Public ReadOnly Property CardNumberAndGenCodriverSlotEnd() As FullCardNumberAndGeneration
        Get
            Expand()
            Return moCardNumberAndGenCodriverSlotEnd
        End Get
    End Property

    Dim moSimilarEventsNumber As SimilarEventsNumber
    Public ReadOnly Property SimilarEventsNumber() As SimilarEventsNumber
        Get
            Expand()
            Return moSimilarEventsNumber
        End Get
    End Property

    Dim moManufacturerSpecificEventFaultData As ManufacturerSpecificEventFaultData
    Public ReadOnly Property ManufacturerSpecificEventFaultData() As ManufacturerSpecificEventFaultData
        Get
            Expand()
            Return moManufacturerSpecificEventFaultData
        End Get
    End Property


End Class

''' <summary>
''' A single 9-byte block: last control time at 0-3, first overspeed time at 4-7, and a one-byte
''' count at 8.
''' </summary>
Public Class VuOverSpeedingControlData
    Private myBuffer() As Byte = Nothing
    Dim meStatus As Enumerations.Status = Enumerations.Status.not_set

    Public Sub New()

    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub
    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal value() As Byte)
            SetBuffer(value)
        End Set
    End Property
    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property


    ''' <summary>
    ''' Exactly 9 bytes is accepted; any other length gives Failed and Nothing for all three
    ''' properties.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length = 9 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Set
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Failed
        End If
        'Properties zurücksetzen 

        moLastOverspeedControlTime = Nothing
        moFirstOverspeedSince = Nothing
        moNumberOfOverspeedSince = Nothing
    End Sub
    ''' <summary>
    ''' Runs only from Set and then marks Expanded, so the three fields are sliced once per assigned
    ''' buffer.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Enumerations.Status.Set Then
            If myBuffer.Length > 1 Then
                moLastOverspeedControlTime = New TimeReal(ByteConverter.SubArray(myBuffer, 0, 4))
                moFirstOverspeedSince = New TimeReal(ByteConverter.SubArray(myBuffer, 4, 4))
                moNumberOfOverspeedSince = New OverspeedNumber(ByteConverter.SubArray(myBuffer, 8, 1))
            End If

            meStatus = Enumerations.Status.Expanded
        End If
    End Sub
    ''' <summary>
    ''' Triggers parsing on first read; returns Nothing if the buffer was rejected or never
    ''' assigned.
    ''' </summary>
    Public ReadOnly Property LastOverspeedControlTime() As TimeReal
        Get
            Expand()
            Return moLastOverspeedControlTime
        End Get
    End Property
    Dim moLastOverspeedControlTime As TimeReal

    Public ReadOnly Property FirstOverspeedSince() As TimeReal
        Get
            Expand()
            Return moFirstOverspeedSince
        End Get
    End Property
    Dim moFirstOverspeedSince As TimeReal

    Public ReadOnly Property NumberOfOverspeedSince() As OverspeedNumber
        Get
            Expand()
            Return moNumberOfOverspeedSince
        End Get
    End Property
    Dim moNumberOfOverspeedSince As OverspeedNumber

End Class

''' <summary>
''' Block of overspeeding event records, split into VuOverSpeedingEventRecord objects with the same
''' TrepID rules as VuEventData but different sizes.
''' </summary>
Public Class VuOverSpeedingEventData
    Private myBuffer() As Byte = Nothing
    Dim meStatus As Enumerations.Status = Enumerations.Status.not_set
    Dim miTrepID As Enumerations.DigitalTREP

    Public Sub New()

    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub
    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal value() As Byte)
            SetBuffer(value)
        End Set
    End Property
    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property

    ''' <summary>
    ''' Must be set before VuOverSpeedingEventRecords is first read; Expand reads it only once per
    ''' buffer.
    ''' </summary>
    Public Property TrepID() As Enumerations.DigitalTREP
        Get
            Return miTrepID
        End Get
        Set(value As Enumerations.DigitalTREP)
            miTrepID = value
        End Set
    End Property
    ''' <summary>
    ''' Any non-empty buffer is accepted without checking that it divides evenly into records.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Set
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Failed
        End If
        'Properties zurücksetzen 

        moVuOverSpeedingEventRecords = Nothing
    End Sub
    ''' <summary>
    ''' Rebuilds the record collection from status Set, then marks Expanded so later reads reuse it.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Enumerations.Status.Set Then
            moVuOverSpeedingEventRecords = New VuOverSpeedingEventRecords
            If miTrepID = Enumerations.DigitalTREP.ControlCardBorder Then
                'Control Card
                If myBuffer.Length > 1 Then

                    ' The ControlCardBorder path uses 32-byte records from offset 0. Example: 96
                    ' bytes gives i = 0, 32 and 64, so three records.
                    For i As Integer = 0 To myBuffer.Length - 1 Step 32
                        Dim oVuOverSpeedingEventRecord As VuOverSpeedingEventRecord
                        oVuOverSpeedingEventRecord = New VuOverSpeedingEventRecord(ByteConverter.SubArray(myBuffer, i, 32))
                        moVuOverSpeedingEventRecords.Add(oVuOverSpeedingEventRecord)
                    Next
                End If
            Else
                'Wegfahrt/Lenkzeit Daten oder Vu
                For i As Integer = 1 To myBuffer.Length - 1 Step 31
                    ' Other TrepID values use 31-byte records from index 1, skipping byte 0.
                    ' Example: 63 = 1 + 2 × 31 bytes gives i = 1 and 32, so two records.
                    Dim oVuOverSpeedingEventRecord As VuOverSpeedingEventRecord
                    oVuOverSpeedingEventRecord = New VuOverSpeedingEventRecord(ByteConverter.SubArray(myBuffer, i, 31))
                    moVuOverSpeedingEventRecords.Add(oVuOverSpeedingEventRecord)
                Next

            End If
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing while the status is not_set or Failed.
    ''' </summary>
    Public ReadOnly Property VuOverSpeedingEventRecords() As VuOverSpeedingEventRecords
        Get
            Expand()
            Return moVuOverSpeedingEventRecords
        End Get
    End Property
    Dim moVuOverSpeedingEventRecords As VuOverSpeedingEventRecords


End Class

''' <summary>
''' Insertion-ordered wrapper over a 1-based Visual Basic Collection.
''' </summary>
Public Class VuOverSpeedingEventRecords
    Dim moVuOverSpeedingEventRecords As New Collection
    Public Sub New()

    End Sub
    Public Sub Add(ByVal VuOverSpeedingEventRecord As VuOverSpeedingEventRecord)
        moVuOverSpeedingEventRecords.Add(VuOverSpeedingEventRecord)
    End Sub
    Public ReadOnly Property Count() As Integer
        Get
            Return moVuOverSpeedingEventRecords.Count
        End Get
    End Property

    ''' <summary>
    ''' Valid indices are 1 to Count; the stored Object is converted to VuOverSpeedingEventRecord.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As VuOverSpeedingEventRecord
        Get
            Return moVuOverSpeedingEventRecords(Index)
        End Get
    End Property
End Class

''' <summary>
''' One overspeeding event of 31 or 32 bytes, parsed lazily on first property access.
''' </summary>
Public Class VuOverSpeedingEventRecord

    Private myBuffer() As Byte = Nothing
    Dim meStatus As Enumerations.Status = Enumerations.Status.not_set

    Public Sub New()

    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub
    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal value() As Byte)
            SetBuffer(value)
        End Set
    End Property
    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property


    ''' <summary>
    ''' 31 and 32 are the two layouts handled in Expand; other lengths give Failed and Nothing
    ''' fields.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length = 31 Or Buffer.Length = 32 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Set
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Failed
        End If
        'Properties zurücksetzen 
        moEventType = Nothing
        moEventRecordPurpose = Nothing
        moEventBeginTime = Nothing
        moEventEndTime = Nothing
        moMaxSpeedValue = Nothing
        moAverageSpeedValue = Nothing
        moCardNumberDriverSlotBegin = Nothing
        moCardNumberAndGenDriverSlotBegin = Nothing
        moSimilarEventsNumber = Nothing

    End Sub
    ''' <summary>
    ''' Header: type at 0, purpose at 1, begin time 2-5, end time 6-9, maximum speed at 10, average
    ''' speed at 11. The short layout is 12 + 18 + 1 = 31 bytes; the long one is 12 + 19 + 1 = 32
    ''' bytes.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Enumerations.Status.Set Then
            moEventType = New EventFaultType(ByteConverter.SubArray(myBuffer, 0, 1))
            moEventRecordPurpose = New EventFaultRecordPurpose(ByteConverter.SubArray(myBuffer, 1, 1))
            moEventBeginTime = New TimeReal(ByteConverter.SubArray(myBuffer, 2, 4))
            moEventEndTime = New TimeReal(ByteConverter.SubArray(myBuffer, 6, 4))
            moMaxSpeedValue = New Speed(ByteConverter.SubArray(myBuffer, 10, 1))
            moAverageSpeedValue = New Speed(ByteConverter.SubArray(myBuffer, 11, 1))
            ' The Buffer property returns myBuffer, so this test selects the layout of the
            ' accepted buffer.
            If Buffer.Length = 31 Then
                'alte Struktur
                moCardNumberDriverSlotBegin = New FullCardNumber(ByteConverter.SubArray(myBuffer, 12, 18))
                ' Last byte of the 31-byte layout; CardNumberAndGenDriverSlotBegin stays Nothing
                ' for this length.
                moSimilarEventsNumber = New SimilarEventsNumber(ByteConverter.SubArray(myBuffer, 30, 1))

            Else
                'neue Struktur
                moCardNumberDriverSlotBegin = New FullCardNumber(ByteConverter.SubArray(myBuffer, 12, 18))
                ' Overlaps the FullCardNumber above: both start at byte 12, and this view takes
                ' one extra byte (12-30).
                moCardNumberAndGenDriverSlotBegin = New FullCardNumberAndGeneration(ByteConverter.SubArray(myBuffer, 12, 19))
                ' Shifted by one byte compared with the short layout, because the card slot is 19
                ' bytes wide.
                moSimilarEventsNumber = New SimilarEventsNumber(ByteConverter.SubArray(myBuffer, 31, 1))
            End If
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Dim moEventType As EventFaultType

    ''' <summary>
    ''' Each getter in this class calls Expand before returning its cached field.
    ''' </summary>
    Public ReadOnly Property EventType() As EventFaultType
        Get
            Expand()
            Return moEventType
        End Get
    End Property

    Dim moEventRecordPurpose As EventFaultRecordPurpose
    Public ReadOnly Property EventRecordPurpose() As EventFaultRecordPurpose
        Get
            Expand()
            Return moEventRecordPurpose
        End Get
    End Property

    Dim moEventBeginTime As TimeReal
    Public ReadOnly Property EventBeginTime() As TimeReal
        Get
            Expand()
            Return moEventBeginTime
        End Get
    End Property

    Dim moEventEndTime As TimeReal
    Public ReadOnly Property EventEndTime() As TimeReal
        Get
            Expand()
            Return moEventEndTime
        End Get
    End Property

    Dim moMaxSpeedValue As Speed
    Public ReadOnly Property MaxSpeedValue() As Speed
        Get
            Expand()
            Return moMaxSpeedValue
        End Get
    End Property


    Dim moAverageSpeedValue As Speed
    Public ReadOnly Property AverageSpeedValue() As Speed
        Get
            Expand()
            Return moAverageSpeedValue
        End Get
    End Property


    Dim moCardNumberDriverSlotBegin As FullCardNumber
    Public ReadOnly Property CardNumberDriverSlotBegin() As FullCardNumber
        Get
            Expand()
            Return moCardNumberDriverSlotBegin
        End Get
    End Property



    Dim moCardNumberAndGenDriverSlotBegin As FullCardNumberAndGeneration
    Public ReadOnly Property CardNumberAndGenDriverSlotBegin() As FullCardNumberAndGeneration
        Get
            Expand()
            Return moCardNumberAndGenDriverSlotBegin
        End Get
    End Property


    Dim moSimilarEventsNumber As SimilarEventsNumber
    Public ReadOnly Property SimilarEventsNumber() As SimilarEventsNumber
        Get
            Expand()
            Return moSimilarEventsNumber
        End Get
    End Property


End Class

''' <summary>
''' Block of time adjustment records, split into VuTimeAdjustmentRecord objects with the same TrepID
''' rules as the other containers.
''' </summary>
Public Class VuTimeAdjustmentData
    Private myBuffer() As Byte = Nothing
    Dim meStatus As Enumerations.Status = Enumerations.Status.not_set
    Dim miTrepID As Enumerations.DigitalTREP
    Public Sub New()

    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub
    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal value() As Byte)
            SetBuffer(value)
        End Set
    End Property
    ''' <summary>
    ''' Must be set before VuTimeAdjustmentRecords is first read; Expand reads it once and then
    ''' marks Expanded.
    ''' </summary>
    Public Property TrepID() As Enumerations.DigitalTREP
        Get
            Return miTrepID
        End Get
        Set(value As Enumerations.DigitalTREP)
            miTrepID = value
        End Set
    End Property
    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property


    ''' <summary>
    ''' Any non-empty buffer is accepted; only an empty array is marked Failed.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Set
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Failed
        End If
        'Properties zurücksetzen 
        moVuTimeAdjustmentRecords = Nothing
    End Sub
    ''' <summary>
    ''' Builds the collection once per assigned buffer, then caches it by setting status Expanded.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Enumerations.Status.Set Then
            moVuTimeAdjustmentRecords = New VuTimeAdjustmentRecords
            If miTrepID = Enumerations.DigitalTREP.ControlCardBorder Then
                'Control Card
                If myBuffer.Length > 1 Then

                    ' The ControlCardBorder path uses 99-byte records from offset 0. Example: 198
                    ' bytes gives i = 0 and 99, so two records.
                    For i As Integer = 0 To myBuffer.Length - 1 Step 99
                        Dim oVuTimeAdjustmentRecord As VuTimeAdjustmentRecord
                        oVuTimeAdjustmentRecord = New VuTimeAdjustmentRecord(ByteConverter.SubArray(myBuffer, i, 99))
                        moVuTimeAdjustmentRecords.Add(oVuTimeAdjustmentRecord)
                    Next
                End If
            Else
                'Wegfahrt/Lenkzeit Daten oder Vu
                For i As Integer = 1 To myBuffer.Length - 1 Step 98
                    ' Other TrepID values use 98-byte records from index 1, skipping byte 0.
                    ' Example: 197 = 1 + 2 × 98 bytes gives i = 1 and 99, so two records.
                    Dim oVuTimeAdjustmentRecord As VuTimeAdjustmentRecord
                    oVuTimeAdjustmentRecord = New VuTimeAdjustmentRecord(ByteConverter.SubArray(myBuffer, i, 98))
                    moVuTimeAdjustmentRecords.Add(oVuTimeAdjustmentRecord)
                Next

            End If
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing while the status is not_set or Failed.
    ''' </summary>
    Public ReadOnly Property VuTimeAdjustmentRecords() As VuTimeAdjustmentRecords
        Get
            Expand()
            Return moVuTimeAdjustmentRecords
        End Get
    End Property
    Dim moVuTimeAdjustmentRecords As VuTimeAdjustmentRecords

End Class

''' <summary>
''' Insertion-ordered wrapper over a 1-based Visual Basic Collection.
''' </summary>
Public Class VuTimeAdjustmentRecords
    Dim moVuTimeAdjustmentRecords As New Collection
    Public Sub New()

    End Sub
    Public Sub Add(ByVal VuTimeAdjustmentRecord As VuTimeAdjustmentRecord)
        moVuTimeAdjustmentRecords.Add(VuTimeAdjustmentRecord)
    End Sub
    Public ReadOnly Property Count() As Integer
        Get
            Return moVuTimeAdjustmentRecords.Count
        End Get
    End Property

    ''' <summary>
    ''' Valid indices are 1 to Count; the stored Object is converted to VuTimeAdjustmentRecord.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As VuTimeAdjustmentRecord
        Get
            Return moVuTimeAdjustmentRecords(Index)
        End Get
    End Property
End Class

''' <summary>
''' One time adjustment record of 98 or 99 bytes, parsed lazily on first property access.
''' </summary>
Public Class VuTimeAdjustmentRecord
    Private myBuffer() As Byte = Nothing
    Dim meStatus As Enumerations.Status = Enumerations.Status.not_set

    Public Sub New()

    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub
    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal value() As Byte)
            SetBuffer(value)
        End Set
    End Property
    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property


    ''' <summary>
    ''' 98 and 99 are the two layouts handled in Expand; any other length gives Failed and Nothing
    ''' fields.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length = 98 Or Buffer.Length = 99 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Set
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Failed
        End If
        'Properties zurücksetzen 
        moOldTimeValue = Nothing
        moNewTimeValue = Nothing
        moWorkshopName = Nothing
        moWorkshopAddress = Nothing
        moWorkshopCardNumber = Nothing
        moWorkshopCardNumberAndGeneration = Nothing
    End Sub
    ''' <summary>
    ''' Layout: old time 0-3, new time 4-7, workshop name 8-43, workshop address 44-79, card slot
    ''' from 80. 80 + 18 = 98 and 80 + 19 = 99.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Enumerations.Status.Set Then
            moOldTimeValue = New TimeReal(ByteConverter.SubArray(myBuffer, 0, 4))
            moNewTimeValue = New TimeReal(ByteConverter.SubArray(myBuffer, 4, 4))
            moWorkshopName = New Name(ByteConverter.SubArray(myBuffer, 8, 36))
            moWorkshopAddress = New Address(ByteConverter.SubArray(myBuffer, 44, 36))
            ' Always taken from the first 18 bytes at offset 80, so it is filled for both lengths.
            moWorkshopCardNumber = New FullCardNumber(ByteConverter.SubArray(myBuffer, 80, 18))
            ' Only the 99-byte layout has the full 19-byte slot; for 98 bytes this field stays
            ' Nothing.
            If Buffer.Length = 99 Then
                moWorkshopCardNumberAndGeneration = New FullCardNumberAndGeneration(ByteConverter.SubArray(myBuffer, 80, 19))
            End If
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub
    ''' <summary>
    ''' Each getter in this class calls Expand first, so a field is available only after a 98- or
    ''' 99-byte buffer has been assigned.
    ''' </summary>
    Public ReadOnly Property OldTimeValue() As TimeReal
        Get
            Expand()
            Return moOldTimeValue
        End Get
    End Property
    Dim moOldTimeValue As TimeReal

    Public ReadOnly Property NewTimeValue() As TimeReal
        Get
            Expand()
            Return moNewTimeValue
        End Get
    End Property
    Dim moNewTimeValue As TimeReal

    Public ReadOnly Property WorkshopName() As Name
        Get
            Expand()
            Return moWorkshopName
        End Get
    End Property
    Dim moWorkshopName As Name

    Public ReadOnly Property WorkshopAddress() As Address
        Get
            Expand()
            Return moWorkshopAddress
        End Get
    End Property
    Dim moWorkshopAddress As Address

    Public ReadOnly Property WorkshopCardNumber() As FullCardNumber
        Get
            Expand()
            Return moWorkshopCardNumber
        End Get
    End Property
    Dim moWorkshopCardNumber As FullCardNumber

    Public ReadOnly Property WorkshopCardNumberAndGeneration() As FullCardNumberAndGeneration
        Get
            Expand()
            Return moWorkshopCardNumberAndGeneration
        End Get
    End Property
    Dim moWorkshopCardNumberAndGeneration As FullCardNumberAndGeneration


End Class
