''' <summary>
''' Class that models <see cref="E_CardEventData"/> element.
''' </summary>
Public Class CardEventData
    Inherits TachoSignature
    ''' <summary>
    ''' Constructor with no arguments.
    ''' </summary>
    Public Sub New()
        ' Leaves the object in NotSet with no buffer, so Expand does nothing and CardEventRecords
        ' stays Nothing until a buffer is assigned through Buffer.
        Me.myBuffer = Nothing
        Me.meStatus = Enumerations.Status.NotSet
    End Sub
    ''' <summary>
    ''' Constructor with buffer.
    ''' </summary>
    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub
    ''' <summary>
    ''' The getter returns the stored array reference itself. The setter revalidates the new bytes
    ''' and discards any records and signature built from the earlier ones.
    ''' </summary>
    Public Property Buffer() As Byte()
        Get
            Buffer = Me.myBuffer
        End Get
        Set(ByVal Value() As Byte)
            SetBuffer(Value)
        End Set
    End Property
    ''' <summary>
    ''' Any non-empty length is accepted here; the 24-byte record size is enforced only per record
    ''' inside CardEventRecord. A Nothing argument throws a NullReferenceException on Buffer.Length
    ''' before any field changes.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If (Buffer.Length > 0) Then
            Me.myBuffer = Buffer
            Me.meStatus = Enumerations.Status.Raw
        Else
            Me.myBuffer = Nothing
            Me.meStatus = Enumerations.Status.LengthError
        End If
        ' Clearing the parsed records and the signature keeps them from describing bytes that were
        ' replaced. Assign Signature again after each new buffer and before calling Check.
        Me.moCardEventRecords = Nothing
        Me.moSignature = Nothing
    End Sub
    ''' <summary>
    ''' Runs only while the status is Raw, so the parse happens once and the Expanded state makes
    ''' later calls return at once. An object in NotSet or LengthError is never parsed and keeps a
    ''' Nothing record list.
    ''' </summary>
    Private Sub Expand()
        If Me.meStatus = Tacho.Enumerations.Status.Raw Then
            Me.moCardEventRecords = New Tacho.CardEventRecords()
            ' Walks the buffer in 24-byte strides: a 72-byte buffer gives offsets 0, 24 and 48, so
            ' three records. If the length is not a multiple of 24, a final slice still starts at
            ' the last stride, and that record reports LengthError through its own Status if its
            ' slice is not 24 bytes.
            For i As Integer = 0 To Me.myBuffer.Length - 1 Step 24
                Dim oCardEventRecord As New Tacho.CardEventRecord(ByteConverter.SubArray(Me.myBuffer, i, 24))
                Me.moCardEventRecords.Add(oCardEventRecord)
            Next
            Me.meStatus = Enumerations.Status.Expanded
        End If
    End Sub
    ''' <summary>
    ''' Parses lazily on first read and returns Nothing when the buffer was empty or never set.
    ''' </summary>
    Public ReadOnly Property CardEventRecords() As CardEventRecords
        Get
            Expand()
            CardEventRecords = Me.moCardEventRecords
        End Get
    End Property
    ''' <summary>
    ''' Stored in the inherited moSignature field and read by Check. SetBuffer resets it to Nothing.
    ''' </summary>
    Public Overrides Property Signature() As Tacho.Signature
        Get
            Signature = Me.moSignature
        End Get
        Set(ByVal Value As Tacho.Signature)
            Me.moSignature = Value
        End Set
    End Property
    ''' <summary>
    ''' Precondition: once a signature is present, MemberStateCertificate must not be Nothing,
    ''' because its Buffer length is read.
    ''' </summary>
    Public Overrides Sub Check(ByVal MemberStateCertificate As Tacho.Certificate, ByVal EquipmentCertificate As Tacho.Certificate)
        ' Expanding first matters. Check replaces the status with a signature outcome, and because
        ' Expand only acts on Raw, records not built here could never be built afterwards.
        Expand()
        If (Me.moSignature Is Nothing) Then
            Me.meStatus = Enumerations.Status.SignatureMissing
        Else
            ' A member-state certificate longer than cn_Certificate_Length selects Check2Gen;
            ' otherwise Check runs. Both verify over the whole raw buffer, not over the parsed
            ' records.
            Dim bCheckoutResult As Boolean = False
            ' Second Gen CA
            If (MemberStateCertificate.Buffer.Length > cn_Certificate_Length) Then
                bCheckoutResult = Me.moSignature.Check2Gen(Me.myBuffer, MemberStateCertificate, EquipmentCertificate)
            Else
                bCheckoutResult = Me.moSignature.Check(Me.myBuffer, MemberStateCertificate, EquipmentCertificate)
            End If
            ' The result overwrites Expanded, so after Check the status reports Signed or
            ' SignatureInvalid instead of the parse state.
            If (bCheckoutResult) Then
                Me.meStatus = Enumerations.Status.Signed
            Else
                Me.meStatus = Enumerations.Status.SignatureInvalid
            End If
        End If
    End Sub

    ''' <summary>
    ''' Built by Expand. It is Nothing until the first read or Check and is reset by SetBuffer.
    ''' </summary>
    Private moCardEventRecords As Tacho.CardEventRecords
End Class

''' <summary>
''' Class that models collection <see cref="E_CardEventRecord"/> element.
''' </summary>
Public Class CardEventRecords
    ''' <summary>
    ''' Constructor with no arguments.
    ''' </summary>
    Public Sub New()
        ' Wraps a Visual Basic Collection, which numbers its items from 1, not 0.
        moCardEventRecords = New Collection()
    End Sub
    ''' <summary>
    ''' Appends in call order, so the records built by Expand keep their order in the buffer.
    ''' </summary>
    Public Sub Add(ByVal CardEventRecord As CardEventRecord)
        Me.moCardEventRecords.Add(CardEventRecord)
    End Sub
    Public ReadOnly Property Count() As Integer
        Get
            Count = Me.moCardEventRecords.Count
        End Get
    End Property
    ''' <summary>
    ''' Default property, so records(i) works. Valid indexes run from 1 to Count because the
    ''' underlying Collection is 1-based; index 0 raises an error.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As CardEventRecord
        Get
            Item = CType(Me.moCardEventRecords.Item(Index), CardEventRecord)
        End Get
    End Property

    Private moCardEventRecords As Collection
End Class

''' <summary>
''' Class that models <see cref="E_CardEventRecord"/> element.
''' </summary>
Public Class CardEventRecord
    ''' <summary>
    ''' Constructor with no arguments.
    ''' </summary>
    Public Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.NotSet
    End Sub
    ''' <summary>
    ''' Constructor with buffer.
    ''' </summary>
    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub
    Public Property Buffer() As Byte()
        Get
            Buffer = myBuffer
        End Get
        Set(ByVal Value() As Byte)
            SetBuffer(Value)
        End Set
    End Property
    ''' <summary>
    ''' Exposes the parse state, which lets a caller find a record whose slice was not 24 bytes.
    ''' </summary>
    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Status = meStatus
        End Get
    End Property
    ''' <summary>
    ''' Only an exact 24-byte buffer becomes Raw. Any other length stores Nothing and marks
    ''' LengthError, so every getter then returns Nothing.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If (Buffer.Length = 24) Then
            myBuffer = Buffer
            meStatus = GARTENIA.Tacho.Enumerations.Status.Raw
        Else
            myBuffer = Nothing
            meStatus = GARTENIA.Tacho.Enumerations.Status.LengthError
        End If

        ' Dropping the parsed fields forces Expand to rebuild them from the new bytes.
        moEventType = Nothing
        moEventBeginTime = Nothing
        moEventEndTime = Nothing
        moEventVehicleRegistration = Nothing
    End Sub
    ''' <summary>
    ''' Fixed layout: byte 0 is the type, bytes 1-4 the begin time, 5-8 the end time and 9-23 the
    ''' vehicle registration, giving 1 + 4 + 4 + 15 = 24 bytes.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Enumerations.Status.Raw Then
            moEventType = New Tacho.EventFaultType(ByteConverter.SubArray(myBuffer, 0, 1))
            moEventBeginTime = New Tacho.TimeReal(ByteConverter.SubArray(myBuffer, 1, 4))
            moEventEndTime = New Tacho.TimeReal(ByteConverter.SubArray(myBuffer, 5, 4))
            moEventVehicleRegistration = New Tacho.VehicleRegistrationIdentification(ByteConverter.SubArray(myBuffer, 9, 15))
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub
    ''' <summary>
    ''' Each getter calls Expand first, so whichever property is read first fills all four fields
    ''' together.
    ''' </summary>
    Public ReadOnly Property EventType() As EventFaultType
        Get
            Expand()
            EventType = moEventType
        End Get
    End Property
    Public ReadOnly Property EventBeginTime() As TimeReal
        Get
            Expand()
            EventBeginTime = moEventBeginTime
        End Get
    End Property
    Public ReadOnly Property EventEndTime() As TimeReal
        Get
            Expand()
            EventEndTime = moEventEndTime
        End Get
    End Property
    Public ReadOnly Property EventVehicleRegistration() As VehicleRegistrationIdentification
        Get
            Expand()
            EventVehicleRegistration = moEventVehicleRegistration
        End Get
    End Property

    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status

    Private moEventType As Tacho.EventFaultType
    Private moEventBeginTime As Tacho.TimeReal
    Private moEventEndTime As Tacho.TimeReal
    Private moEventVehicleRegistration As Tacho.VehicleRegistrationIdentification
End Class

''' <summary>
''' Class that models <see cref="E_CardFaultData"/> element.
''' </summary>
Public Class CardFaultData
    Inherits TachoSignature
    ''' <summary>
    ''' Constructor with no arguments.
    ''' </summary>
    Public Sub New()
        ' Mirrors CardEventData: the object starts in NotSet with no buffer.
        Me.myBuffer = Nothing
        Me.meStatus = Enumerations.Status.NotSet
    End Sub
    ''' <summary>
    ''' Constructor with buffer.
    ''' </summary>
    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub
    Public Property Buffer() As Byte()
        Get
            Buffer = Me.myBuffer
        End Get
        Set(ByVal Value() As Byte)
            SetBuffer(Value)
        End Set
    End Property
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        ' Any non-empty buffer is taken as Raw; the length of each record is checked later by
        ' CardFaultRecord.
        If (Buffer.Length > 0) Then
            Me.myBuffer = Buffer
            Me.meStatus = Enumerations.Status.Raw
        Else
            Me.myBuffer = Nothing
            Me.meStatus = Enumerations.Status.LengthError
        End If
        ' The records and the signature describe the old bytes, so both are dropped.
        Me.moCardFaultRecords = Nothing
        Me.moSignature = Nothing
    End Sub
    Private Sub Expand()
        If Me.meStatus = Tacho.Enumerations.Status.Raw Then
            Me.moCardFaultRecords = New Tacho.CardFaultRecords()
            ' Cuts the buffer into 24-byte CardFaultRecord slices; a 48-byte buffer gives two
            ' records, at offsets 0 and 24.
            For i As Integer = 0 To Me.myBuffer.Length - 1 Step 24
                Dim oCardFaultRecord As New Tacho.CardFaultRecord(ByteConverter.SubArray(Me.myBuffer, i, 24))
                Me.moCardFaultRecords.Add(oCardFaultRecord)
            Next
            Me.meStatus = Enumerations.Status.Expanded
        End If
    End Sub
    Public ReadOnly Property CardFaultRecords() As CardFaultRecords
        Get
            Expand()
            CardFaultRecords = Me.moCardFaultRecords
        End Get
    End Property
    Public Overrides Property Signature() As Tacho.Signature
        Get
            Signature = Me.moSignature
        End Get
        Set(ByVal Value As Tacho.Signature)
            Me.moSignature = Value
        End Set
    End Property
    Public Overrides Sub Check(ByVal MemberStateCertificate As Tacho.Certificate, ByVal EquipmentCertificate As Tacho.Certificate)
        ' Parses before the status is overwritten, because Expand only acts on Raw.
        Expand()
        If (Me.moSignature Is Nothing) Then
            Me.meStatus = Enumerations.Status.SignatureMissing
        Else
            ' Chooses Check2Gen when the member-state certificate is longer than
            ' cn_Certificate_Length, and Check otherwise. Both receive the raw buffer.
            Dim bCheckoutResult As Boolean = False
            ' Second Gen CA
            If (MemberStateCertificate.Buffer.Length > cn_Certificate_Length) Then
                bCheckoutResult = Me.moSignature.Check2Gen(Me.myBuffer, MemberStateCertificate, EquipmentCertificate)
            Else
                bCheckoutResult = Me.moSignature.Check(Me.myBuffer, MemberStateCertificate, EquipmentCertificate)
            End If
            If (bCheckoutResult) Then
                Me.meStatus = Enumerations.Status.Signed
            Else
                Me.meStatus = Enumerations.Status.SignatureInvalid
            End If
        End If
    End Sub

    ''' <summary>
    ''' Filled by Expand and cleared by SetBuffer.
    ''' </summary>
    Private moCardFaultRecords As Tacho.CardFaultRecords
End Class

''' <summary>
''' Class that models collection <see cref="E_CardFaultRecord"/> element.
''' </summary>
Public Class CardFaultRecords
    ''' <summary>
    ''' Constructor with no arguments.
    ''' </summary>
    Public Sub New()
        ' The Collection is 1-based, so Item accepts indexes from 1 to Count.
        moCardFaultRecords = New Collection()
    End Sub
    Public Sub Add(ByVal CardFaultRecord As CardFaultRecord)
        Me.moCardFaultRecords.Add(CardFaultRecord)
    End Sub
    Public ReadOnly Property Count() As Integer
        Get
            Count = Me.moCardFaultRecords.Count
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal Index As Integer) As CardFaultRecord
        Get
            Item = CType(Me.moCardFaultRecords.Item(Index), CardFaultRecord)
        End Get
    End Property

    Private moCardFaultRecords As Collection
End Class

''' <summary>
''' Class that models <see cref="E_CardFaultRecord"/> element.
''' </summary>
Public Class CardFaultRecord
    ''' <summary>
    ''' Constructor with no arguments.
    ''' </summary>
    Public Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.NotSet
    End Sub
    ''' <summary>
    ''' Constructor with buffer.
    ''' </summary>
    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub
    Public Property Buffer() As Byte()
        Get
            Buffer = myBuffer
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
        ' Exactly 24 bytes are accepted; any other length gives LengthError and no buffer.
        If (Buffer.Length = 24) Then
            myBuffer = Buffer
            meStatus = GARTENIA.Tacho.Enumerations.Status.Raw
        Else
            myBuffer = Nothing
            meStatus = GARTENIA.Tacho.Enumerations.Status.LengthError
        End If

        moFaultType = Nothing
        moFaultBeginTime = Nothing
        moFaultEndTime = Nothing
        moFaultVehicleRegistration = Nothing
    End Sub
    Private Sub Expand()
        If meStatus = Enumerations.Status.Raw Then
            ' Same offsets as CardEventRecord: type at 0, two 4-byte times at 1 and 5, and a
            ' 15-byte registration at 9.
            moFaultType = New Tacho.EventFaultType(ByteConverter.SubArray(myBuffer, 0, 1))
            moFaultBeginTime = New Tacho.TimeReal(ByteConverter.SubArray(myBuffer, 1, 4))
            moFaultEndTime = New Tacho.TimeReal(ByteConverter.SubArray(myBuffer, 5, 4))
            moFaultVehicleRegistration = New Tacho.VehicleRegistrationIdentification(ByteConverter.SubArray(myBuffer, 9, 15))
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub
    Public ReadOnly Property FaultType() As EventFaultType
        Get
            Expand()
            FaultType = moFaultType
        End Get
    End Property
    Public ReadOnly Property FaultBeginTime() As TimeReal
        Get
            Expand()
            FaultBeginTime = moFaultBeginTime
        End Get
    End Property
    Public ReadOnly Property FaultEndTime() As TimeReal
        Get
            Expand()
            FaultEndTime = moFaultEndTime
        End Get
    End Property
    Public ReadOnly Property FaultVehicleRegistration() As VehicleRegistrationIdentification
        Get
            Expand()
            FaultVehicleRegistration = moFaultVehicleRegistration
        End Get
    End Property

    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status

    Private moFaultType As Tacho.EventFaultType
    Private moFaultBeginTime As Tacho.TimeReal
    Private moFaultEndTime As Tacho.TimeReal
    Private moFaultVehicleRegistration As Tacho.VehicleRegistrationIdentification
End Class
