''' <summary>
''' Class that models <see cref="E_ControlCardIdentification"/> element.
''' </summary>
Public Class ControlCardIdentification
    Inherits TachoSignature
    ''' <summary>
    ''' Constructor with no arguments.
    ''' </summary>
    Public Sub New()
        ' Starts in NotSet with no buffer; the nested identification objects stay Nothing until a
        ' 211-byte buffer is assigned.
        myBuffer = Nothing
        meStatus = GARTENIA.Tacho.Enumerations.Status.NotSet
    End Sub
    ''' <summary>
    ''' Constructor with buffer.
    ''' </summary>
    Public Sub New(ByVal Buffer As Byte())
        SetBuffer(Buffer)
    End Sub
    Public Property Buffer() As Byte()
        Get
            ' Returns the stored array reference, which is Nothing after a rejected length.
            Buffer = Me.myBuffer
        End Get
        Set(ByVal Value() As Byte)
            SetBuffer(Value)
        End Set
    End Property
    ''' <summary>
    ''' Exactly 211 bytes are accepted: 65 for the card identification plus 146 for the control card
    ''' holder identification. Any other length leaves no buffer and marks LengthError, and a
    ''' Nothing argument throws on Buffer.Length.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        ' Length = 211
        If (Buffer.Length = 211) Then
            Me.myBuffer = Buffer
            Me.meStatus = Enumerations.Status.Raw
        Else
            Me.myBuffer = Nothing
            Me.meStatus = Enumerations.Status.LengthError
        End If
        ' Dropping the parsed parts and the signature ties both to the bytes just stored, so
        ' Signature must be set again before Check.
        Me.moCardIdentification = Nothing
        Me.moControlCardHolderIdentification = Nothing
        Me.moSignature = Nothing
    End Sub
    ''' <summary>
    ''' Splits at offset 65: bytes 0-64 go to CardIdentification and bytes 65-210 to
    ''' ControlCardHolderIdentification. Each child checks its slice length through its own Buffer
    ''' setter, and because the slices are exactly 65 and 146 bytes, both come out Raw and parse
    ''' themselves lazily.
    ''' </summary>
    Private Sub Expand()
        If Me.meStatus = Tacho.Enumerations.Status.Raw Then
            Me.moCardIdentification = New Tacho.CardIdentification()
            Me.moCardIdentification.Buffer = ByteConverter.SubArray(Me.myBuffer, 0, 65)
            Me.moControlCardHolderIdentification = New Tacho.ControlCardHolderIdentification()
            Me.moControlCardHolderIdentification.Buffer = ByteConverter.SubArray(Me.myBuffer, 65, 146)
            ' Marking the object Expanded stops later getters from rebuilding the children, so the
            ' same instances are returned each time.
            Me.meStatus = Tacho.Enumerations.Status.Expanded
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing when the buffer length was wrong, because Expand never runs in LengthError.
    ''' </summary>
    Public ReadOnly Property CardIdentification() As Tacho.CardIdentification
        Get
            Expand()
            CardIdentification = Me.moCardIdentification
        End Get
    End Property
    Public ReadOnly Property ControlCardHolderIdentification() As Tacho.ControlCardHolderIdentification
        Get
            Expand()
            ControlCardHolderIdentification = Me.moControlCardHolderIdentification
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
    ''' <summary>
    ''' Precondition: once a signature is set, MemberStateCertificate must not be Nothing, because
    ''' its Buffer length picks the verification path.
    ''' </summary>
    Public Overrides Sub Check(ByVal MemberStateCertificate As Tacho.Certificate, ByVal EquipmentCertificate As Tacho.Certificate)
        ' Builds the child objects while the status is still Raw; once Check stores a signature
        ' outcome, Expand no longer parses.
        Expand()
        If (Me.moSignature Is Nothing) Then
            Me.meStatus = Enumerations.Status.SignatureMissing
        Else
            ' Certificates longer than cn_Certificate_Length go to Check2Gen, and shorter or equal
            ' ones to Check. In both cases the signature is checked over all 211 raw bytes.
            Dim bCheckoutResult As Boolean = False
            ' Second Gen CA
            If (MemberStateCertificate.Buffer.Length > cn_Certificate_Length) Then
                bCheckoutResult = Me.moSignature.Check2Gen(Me.myBuffer, MemberStateCertificate, EquipmentCertificate)
            Else
                bCheckoutResult = Me.moSignature.Check(Me.myBuffer, MemberStateCertificate, EquipmentCertificate)
            End If
            ' The outcome replaces the parse status: Signed on success and SignatureInvalid
            ' otherwise.
            If (bCheckoutResult) Then
                Me.meStatus = Enumerations.Status.Signed
            Else
                Me.meStatus = Enumerations.Status.SignatureInvalid
            End If
        End If
    End Sub

    Private moCardIdentification As Tacho.CardIdentification
    Private moControlCardHolderIdentification As Tacho.ControlCardHolderIdentification
End Class

''' <summary>
''' Class that models <see cref="E_CompanyCardIdentification"/> element.
''' </summary>
Public Class CompanyCardIdentification
    Inherits TachoSignature
    ''' <summary>
    ''' Constructor with no arguments.
    ''' </summary>
    Public Sub New()
        Me.myBuffer = Nothing
        Me.meStatus = Enumerations.Status.NotSet
    End Sub
    ''' <summary>
    ''' Constructor with buffer.
    ''' </summary>
    Public Sub New(ByVal Buffer As Byte())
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
    ''' <summary>
    ''' Exactly 139 bytes are accepted: 65 bytes of card identification followed by 74 bytes of
    ''' company card holder identification. Anything else gives LengthError and no buffer.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        ' Length = 139
        If (Buffer.Length = 139) Then
            Me.myBuffer = Buffer
            Me.meStatus = Enumerations.Status.Raw
        Else
            Me.myBuffer = Nothing
            Me.meStatus = Enumerations.Status.LengthError
        End If
        ' The parsed parts and the signature are cleared so that none of them outlive the bytes
        ' they came from.
        Me.moCardIdentification = Nothing
        Me.moCompanyCardHolderIdentification = Nothing
        Me.moSignature = Nothing
    End Sub
    ''' <summary>
    ''' Uses the same split point as the control card, offset 65, but the holder part here is 74
    ''' bytes, covering bytes 65-138.
    ''' </summary>
    Private Sub Expand()
        If Me.meStatus = Tacho.Enumerations.Status.Raw Then
            Me.moCardIdentification = New Tacho.CardIdentification()
            Me.moCardIdentification.Buffer = ByteConverter.SubArray(Me.myBuffer, 0, 65)
            Me.moCompanyCardHolderIdentification = New Tacho.CompanyCardHolderIdentification()
            Me.moCompanyCardHolderIdentification.Buffer = ByteConverter.SubArray(Me.myBuffer, 65, 74)
            Me.meStatus = Tacho.Enumerations.Status.Expanded
        End If
    End Sub
    Public ReadOnly Property CardIdentification() As Tacho.CardIdentification
        Get
            Expand()
            CardIdentification = Me.moCardIdentification
        End Get
    End Property
    Public ReadOnly Property CompanyCardHolderIdentification() As Tacho.CompanyCardHolderIdentification
        Get
            Expand()
            CompanyCardHolderIdentification = Me.moCompanyCardHolderIdentification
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
        ' Expanding before the status changes keeps both children available after Check.
        Expand()
        If (Me.moSignature Is Nothing) Then
            Me.meStatus = Enumerations.Status.SignatureMissing
        Else
            ' cn_Certificate_Length decides between the second-generation and first-generation
            ' verifier, and either one runs over the 139 raw bytes.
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

    Private moCardIdentification As Tacho.CardIdentification
    Private moCompanyCardHolderIdentification As Tacho.CompanyCardHolderIdentification
End Class

''' <summary>
''' Class that models <see cref="E_CardIdentification"/> element.
''' </summary>
Public Class CardIdentification
    ''' <summary>
    ''' Constructor with no arguments.
    ''' </summary>
    Public Sub New()
        myBuffer = Nothing
        meStatus = GARTENIA.Tacho.Enumerations.Status.NotSet
    End Sub
    ''' <summary>
    ''' Constructor with buffer.
    ''' </summary>
    Public Sub New(ByVal Buffer As Byte())
        SetBuffer(Buffer)
    End Sub
    ''' <summary>
    ''' The setter reparses: it checks the length and throws away every field parsed from the
    ''' previous bytes.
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
    ''' Reports NotSet, Raw, LengthError or Expanded as set by this class, which lets a parent see
    ''' whether its 65-byte slice was accepted.
    ''' </summary>
    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Status = Me.meStatus
        End Get
    End Property
    ''' <summary>
    ''' Only 65 bytes are accepted, and the six fields parsed below add up to exactly that: 1 + 16 +
    ''' 36 + 4 + 4 + 4.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If (Buffer.Length = 65) Then
            myBuffer = Buffer
            meStatus = GARTENIA.Tacho.Enumerations.Status.Raw
        Else
            myBuffer = Nothing
            meStatus = GARTENIA.Tacho.Enumerations.Status.LengthError
        End If

        Me.moCardIssuingMemberState = Nothing
        Me.moCardNumber = Nothing
        Me.moCardIssuingAuthorityName = Nothing
        Me.moCardIssueDate = Nothing
        Me.moCardValidityBegin = Nothing
        Me.moCardExpiryDate = Nothing
    End Sub
    ''' <summary>
    ''' Offsets: member state at 0 (1 byte), card number at 1 (16 bytes), authority name at 17 (36
    ''' bytes), then three 4-byte times at 53, 57 and 61. The last time ends at 61 + 4 = 65, the
    ''' full buffer length.
    ''' </summary>
    Private Sub Expand()
        If Me.meStatus = Tacho.Enumerations.Status.Raw Then
            Me.moCardIssuingMemberState = New Tacho.NationNumeric()
            Me.moCardIssuingMemberState.Buffer = ByteConverter.SubArray(Me.myBuffer, 0, 1)
            Me.moCardNumber = New Tacho.CardNumber()
            Me.moCardNumber.Buffer = ByteConverter.SubArray(Me.myBuffer, 1, 16)
            Me.moCardIssuingAuthorityName = New Tacho.Name()
            Me.moCardIssuingAuthorityName.Buffer = ByteConverter.SubArray(Me.myBuffer, 17, 36)
            Me.moCardIssueDate = New Tacho.TimeReal()
            Me.moCardIssueDate.Buffer = ByteConverter.SubArray(Me.myBuffer, 53, 4)
            Me.moCardValidityBegin = New Tacho.TimeReal()
            Me.moCardValidityBegin.Buffer = ByteConverter.SubArray(Me.myBuffer, 57, 4)
            Me.moCardExpiryDate = New Tacho.TimeReal()
            Me.moCardExpiryDate.Buffer = ByteConverter.SubArray(Me.myBuffer, 61, 4)
            Me.meStatus = Tacho.Enumerations.Status.Expanded
        End If
    End Sub
    ''' <summary>
    ''' Every getter triggers Expand, so reading any one field fills all six at once. In LengthError
    ''' they all return Nothing.
    ''' </summary>
    Public ReadOnly Property CardIssuingMemberState() As Tacho.NationNumeric
        Get
            Expand()
            CardIssuingMemberState = Me.moCardIssuingMemberState
        End Get
    End Property
    Public ReadOnly Property CardNumber() As Tacho.CardNumber
        Get
            Expand()
            CardNumber = Me.moCardNumber
        End Get
    End Property
    Public ReadOnly Property CardIssuingAuthorityName() As Tacho.Name
        Get
            Expand()
            CardIssuingAuthorityName = Me.moCardIssuingAuthorityName
        End Get
    End Property
    Public ReadOnly Property CardIssueDate() As Tacho.TimeReal
        Get
            Expand()
            CardIssueDate = Me.moCardIssueDate
        End Get
    End Property
    Public ReadOnly Property CardValidityBegin() As Tacho.TimeReal
        Get
            Expand()
            CardValidityBegin = Me.moCardValidityBegin
        End Get
    End Property
    Public ReadOnly Property CardExpiryDate() As Tacho.TimeReal
        Get
            Expand()
            CardExpiryDate = Me.moCardExpiryDate
        End Get
    End Property

    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status

    ''' <summary>
    ''' Initialised to Nothing so that the getters return Nothing before a valid buffer has been
    ''' parsed.
    ''' </summary>
    Private moCardIssuingMemberState As Tacho.NationNumeric = Nothing
    Private moCardNumber As Tacho.CardNumber = Nothing
    Private moCardIssuingAuthorityName As Tacho.Name = Nothing
    Private moCardIssueDate As Tacho.TimeReal = Nothing
    Private moCardValidityBegin As Tacho.TimeReal = Nothing
    Private moCardExpiryDate As Tacho.TimeReal = Nothing
End Class

''' <summary>
''' Class that models <see cref="E_driverCardHolderIdentification"/> element.
''' </summary>
Public Class DriverCardHolderIdentification
    ''' <summary>
    ''' Constructor with no arguments.
    ''' </summary>
    Public Sub New()
        myBuffer = Nothing
        meStatus = GARTENIA.Tacho.Enumerations.Status.NotSet
    End Sub
    ''' <summary>
    ''' Constructor with buffer.
    ''' </summary>
    Public Sub New(ByVal Buffer As Byte())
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
    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Status = Me.meStatus
        End Get
    End Property
    ''' <summary>
    ''' Requires 78 bytes: a 72-byte holder name, a 4-byte birth date and a 2-byte language.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If (Buffer.Length = 78) Then
            myBuffer = Buffer
            meStatus = GARTENIA.Tacho.Enumerations.Status.Raw
        Else
            myBuffer = Nothing
            meStatus = GARTENIA.Tacho.Enumerations.Status.LengthError
        End If

        ' Cleared so the next Expand parses the new bytes instead of returning the old objects.
        moCardHolderName = Nothing
        moCardHolderBirthDate = Nothing
        moCardHolderPreferredLanguage = Nothing
    End Sub
    ''' <summary>
    ''' Slices at offsets 0, 72 and 76; since 76 + 2 = 78, the buffer is consumed exactly.
    ''' </summary>
    Private Sub Expand()
        If Me.meStatus = Tacho.Enumerations.Status.Raw Then
            Me.moCardHolderName = New Tacho.HolderName()
            Me.moCardHolderName.Buffer = ByteConverter.SubArray(Me.myBuffer, 0, 72)
            Me.moCardHolderBirthDate = New Tacho.Datef()
            Me.moCardHolderBirthDate.Buffer = ByteConverter.SubArray(Me.myBuffer, 72, 4)
            Me.moCardHolderPreferredLanguage = New Tacho.Language()
            Me.moCardHolderPreferredLanguage.Buffer = ByteConverter.SubArray(Me.myBuffer, 76, 2)
            Me.meStatus = Tacho.Enumerations.Status.Expanded
        End If
    End Sub
    ''' <summary>
    ''' Parsed lazily; returns Nothing if the buffer was rejected.
    ''' </summary>
    Public ReadOnly Property CardHolderName() As Tacho.HolderName
        Get
            Expand()
            CardHolderName = Me.moCardHolderName
        End Get
    End Property
    Public ReadOnly Property CardHolderBirthDate() As Tacho.Datef
        Get
            Expand()
            CardHolderBirthDate = Me.moCardHolderBirthDate
        End Get
    End Property
    Public ReadOnly Property CardHolderPreferredLanguage() As Tacho.Language
        Get
            Expand()
            CardHolderPreferredLanguage = Me.moCardHolderPreferredLanguage
        End Get
    End Property

    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status

    Private moCardHolderName As Tacho.HolderName = Nothing
    Private moCardHolderBirthDate As Tacho.Datef = Nothing
    Private moCardHolderPreferredLanguage As Tacho.Language = Nothing
End Class

''' <summary>
''' Class that models <see cref="E_WorkshopCardHolderIdentification"/> element.
''' </summary>
Public Class WorkshopCardHolderIdentification
    ''' <summary>
    ''' Constructor with no arguments.
    ''' </summary>
    Public Sub New()
        myBuffer = Nothing
        meStatus = GARTENIA.Tacho.Enumerations.Status.NotSet
    End Sub
    ''' <summary>
    ''' Constructor with buffer.
    ''' </summary>
    Public Sub New(ByVal Buffer As Byte())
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
    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Status = Me.meStatus
        End Get
    End Property
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        ' Requires 146 bytes, which Expand splits as 36 + 36 + 72 + 2.
        If (Buffer.Length = 146) Then
            myBuffer = Buffer
            meStatus = GARTENIA.Tacho.Enumerations.Status.Raw
        Else
            myBuffer = Nothing
            meStatus = GARTENIA.Tacho.Enumerations.Status.LengthError
        End If

        Me.moWorkshopName = Nothing
        Me.moWorkshopAddress = Nothing
        Me.moCardHolderName = Nothing
        Me.moCardHolderPreferredLanguage = Nothing
    End Sub
    ''' <summary>
    ''' Name at 0, address at 36, holder name at 72 and language at 144. The language ends at byte
    ''' 146, the full length.
    ''' </summary>
    Private Sub Expand()
        If Me.meStatus = Tacho.Enumerations.Status.Raw Then
            Me.moWorkshopName = New Tacho.Name()
            Me.moWorkshopName.Buffer = ByteConverter.SubArray(Me.myBuffer, 0, 36)
            Me.moWorkshopAddress = New Tacho.Address()
            Me.moWorkshopAddress.Buffer = ByteConverter.SubArray(Me.myBuffer, 36, 36)
            Me.moCardHolderName = New Tacho.HolderName()
            Me.moCardHolderName.Buffer = ByteConverter.SubArray(Me.myBuffer, 72, 72)
            Me.moCardHolderPreferredLanguage = New Tacho.Language()
            Me.moCardHolderPreferredLanguage.Buffer = ByteConverter.SubArray(Me.myBuffer, 144, 2)
            Me.meStatus = Tacho.Enumerations.Status.Expanded
        End If
    End Sub
    Public ReadOnly Property WorkshopName() As Tacho.Name
        Get
            Expand()
            WorkshopName = Me.moWorkshopName
        End Get
    End Property
    Public ReadOnly Property WorkshopAddress() As Tacho.Address
        Get
            Expand()
            WorkshopAddress = Me.moWorkshopAddress
        End Get
    End Property
    Public ReadOnly Property CardHolderName() As Tacho.HolderName
        Get
            Expand()
            CardHolderName = Me.moCardHolderName
        End Get
    End Property
    Public ReadOnly Property CardHolderPreferredLanguage() As Tacho.Language
        Get
            Expand()
            CardHolderPreferredLanguage = Me.moCardHolderPreferredLanguage
        End Get
    End Property

    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status

    Private moWorkshopName As Tacho.Name = Nothing
    Private moWorkshopAddress As Tacho.Address = Nothing
    Private moCardHolderName As Tacho.HolderName = Nothing
    Private moCardHolderPreferredLanguage As Tacho.Language = Nothing
End Class

''' <summary>
''' Class that models <see cref="E_ControlCardHolderIdentification"/> element.
''' </summary>
Public Class ControlCardHolderIdentification
    ''' <summary>
    ''' Constructor with no arguments.
    ''' </summary>
    Public Sub New()
        myBuffer = Nothing
        meStatus = GARTENIA.Tacho.Enumerations.Status.NotSet
    End Sub
    ''' <summary>
    ''' Constructor with buffer.
    ''' </summary>
    Public Sub New(ByVal Buffer As Byte())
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
    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Status = Me.meStatus
        End Get
    End Property
    ''' <summary>
    ''' Uses the same 146-byte layout as the workshop holder: body name, body address, holder name
    ''' and language.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If (Buffer.Length = 146) Then
            myBuffer = Buffer
            meStatus = GARTENIA.Tacho.Enumerations.Status.Raw
        Else
            myBuffer = Nothing
            meStatus = GARTENIA.Tacho.Enumerations.Status.LengthError
        End If

        Me.moControlBodyName = Nothing
        Me.moControlBodyAddress = Nothing
        Me.moCardHolderName = Nothing
        Me.moCardHolderPreferredLanguage = Nothing
    End Sub
    ''' <summary>
    ''' Offsets 0, 36, 72 and 144 match the workshop layout, so the 146-byte slice from
    ''' ControlCardIdentification lines up field for field.
    ''' </summary>
    Private Sub Expand()
        If Me.meStatus = Tacho.Enumerations.Status.Raw Then
            Me.moControlBodyName = New Tacho.Name()
            Me.moControlBodyName.Buffer = ByteConverter.SubArray(Me.myBuffer, 0, 36)
            Me.moControlBodyAddress = New Tacho.Address()
            Me.moControlBodyAddress.Buffer = ByteConverter.SubArray(Me.myBuffer, 36, 36)
            Me.moCardHolderName = New Tacho.HolderName()
            Me.moCardHolderName.Buffer = ByteConverter.SubArray(Me.myBuffer, 72, 72)
            Me.moCardHolderPreferredLanguage = New Tacho.Language()
            Me.moCardHolderPreferredLanguage.Buffer = ByteConverter.SubArray(Me.myBuffer, 144, 2)
            Me.meStatus = Tacho.Enumerations.Status.Expanded
        End If
    End Sub
    Public ReadOnly Property ControlBodyName() As Tacho.Name
        Get
            Expand()
            ControlBodyName = Me.moControlBodyName
        End Get
    End Property
    Public ReadOnly Property ControlBodyAddress() As Tacho.Address
        Get
            Expand()
            ControlBodyAddress = Me.moControlBodyAddress
        End Get
    End Property
    Public ReadOnly Property CardHolderName() As Tacho.HolderName
        Get
            Expand()
            CardHolderName = Me.moCardHolderName
        End Get
    End Property
    Public ReadOnly Property CardHolderPreferredLanguage() As Tacho.Language
        Get
            Expand()
            CardHolderPreferredLanguage = Me.moCardHolderPreferredLanguage
        End Get
    End Property

    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status

    Private moControlBodyName As Tacho.Name = Nothing
    Private moControlBodyAddress As Tacho.Address = Nothing
    Private moCardHolderName As Tacho.HolderName = Nothing
    Private moCardHolderPreferredLanguage As Tacho.Language = Nothing
End Class

''' <summary>
''' Class that models <see cref="E_CompanyCardHolderIdentification"/> element.
''' </summary>
Public Class CompanyCardHolderIdentification
    ''' <summary>
    ''' Constructor with no arguments.
    ''' </summary>
    Public Sub New()
        myBuffer = Nothing
        meStatus = GARTENIA.Tacho.Enumerations.Status.NotSet
    End Sub
    ''' <summary>
    ''' Constructor with buffer.
    ''' </summary>
    Public Sub New(ByVal Buffer As Byte())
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
    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Status = Me.meStatus
        End Get
    End Property
    ''' <summary>
    ''' Requires 74 bytes: a 36-byte name, a 36-byte address and a 2-byte language.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If (Buffer.Length = 74) Then
            myBuffer = Buffer
            meStatus = GARTENIA.Tacho.Enumerations.Status.Raw
        Else
            myBuffer = Nothing
            meStatus = GARTENIA.Tacho.Enumerations.Status.LengthError
        End If

        Me.moCompanyName = Nothing
        Me.moCompanyAddress = Nothing
        Me.moCardHolderPreferredLanguage = Nothing
    End Sub
    ''' <summary>
    ''' Offsets 0, 36 and 72. There is no holder name in this layout, so the language follows the
    ''' address directly.
    ''' </summary>
    Private Sub Expand()
        If Me.meStatus = Tacho.Enumerations.Status.Raw Then
            Me.moCompanyName = New Tacho.Name()
            Me.moCompanyName.Buffer = ByteConverter.SubArray(Me.myBuffer, 0, 36)
            Me.moCompanyAddress = New Tacho.Address()
            Me.moCompanyAddress.Buffer = ByteConverter.SubArray(Me.myBuffer, 36, 36)
            Me.moCardHolderPreferredLanguage = New Tacho.Language()
            Me.moCardHolderPreferredLanguage.Buffer = ByteConverter.SubArray(Me.myBuffer, 72, 2)
            Me.meStatus = Tacho.Enumerations.Status.Expanded
        End If
    End Sub
    Public ReadOnly Property CompanyName() As Tacho.Name
        Get
            Expand()
            CompanyName = Me.moCompanyName
        End Get
    End Property
    Public ReadOnly Property CompanyAddress() As Tacho.Address
        Get
            Expand()
            CompanyAddress = Me.moCompanyAddress
        End Get
    End Property
    Public ReadOnly Property CardHolderPreferredLanguage() As Tacho.Language
        Get
            Expand()
            CardHolderPreferredLanguage = Me.moCardHolderPreferredLanguage
        End Get
    End Property

    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status

    Private moCompanyName As Tacho.Name = Nothing
    Private moCompanyAddress As Tacho.Address = Nothing
    Private moCardHolderPreferredLanguage As Tacho.Language = Nothing
End Class

''' <summary>
''' Holds a signed 4-byte block that parses into one TimeReal. It follows the same SetBuffer, lazy
''' Expand and Check pattern as the other TachoSignature classes here, with the differences noted
''' below.
''' </summary>
Public Class LastCardDownload
    Inherits TachoSignature
    ''' <summary>
    ''' Constructor with no arguments.
    ''' </summary>
    Public Sub New()
        Me.myBuffer = Nothing
        Me.meStatus = Enumerations.Status.NotSet
    End Sub
    ''' <summary>
    ''' Constructor with buffer.
    ''' </summary>
    Public Sub New(ByVal Buffer As Byte())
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
        ' Only a 4-byte buffer is kept; those bytes form a single TimeReal.
        If (Buffer.Length = 4) Then
            Me.myBuffer = Buffer
            Me.meStatus = Enumerations.Status.Raw
        Else
            Me.myBuffer = Nothing
            Me.meStatus = Enumerations.Status.LengthError
        End If
        ' Only the parsed time is reset here; a Signature assigned earlier stays in moSignature
        ' when a new buffer is set.
        Me.moLastCardDownload = Nothing
    End Sub
    ''' <summary>
    ''' The status is left at Raw after parsing, so every read of LastCardDownload builds a new
    ''' TimeReal from the same four bytes until Check replaces the status.
    ''' </summary>
    Private Sub Expand()
        If Me.meStatus = Tacho.Enumerations.Status.Raw Then
            Me.moLastCardDownload = New Tacho.TimeReal(Me.myBuffer)
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing in LengthError or NotSet, because Expand only acts on Raw.
    ''' </summary>
    Public ReadOnly Property LastCardDownload() As Tacho.TimeReal
        Get
            Expand()
            LastCardDownload = Me.moLastCardDownload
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
        ' While the status is still Raw, this call parses the time, so the value is still
        ' available after Check changes the status.
        Expand()
        If (Me.moSignature Is Nothing) Then
            Me.meStatus = Enumerations.Status.SignatureMissing
        Else
            ' The verifier is chosen by comparing the member-state certificate length with
            ' cn_Certificate_Length, and the signature is checked over the four raw bytes.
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
    ''' The parsed time, built by Expand from all four bytes.
    ''' </summary>
    Private moLastCardDownload As TimeReal
End Class

''' <summary>
''' A signed 53-byte block holding a driving licence's issuing authority, issuing nation and number.
''' It is parsed lazily and verified through Check, like the other TachoSignature classes.
''' </summary>
Public Class CardDrivingLicenceInformation
    Inherits TachoSignature
    ''' <summary>
    ''' Starts in NotSet; the three licence fields stay Nothing until a 53-byte buffer arrives.
    ''' </summary>
    Public Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.NotSet
    End Sub
    Public Sub New(ByVal Buffer As Byte())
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
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        ' 53 bytes = 36 for the authority name + 1 for the nation + 16 for the licence number. Any
        ' other length gives LengthError and no buffer.
        If (Buffer.Length = 53) Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Raw
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.LengthError
        End If

        ' The parsed fields and the signature are reset together, so a Signature set for earlier
        ' bytes is not kept with the new ones.
        moDrivingLicenceIssuingAuthority = Nothing
        moDrivingLicenceIssuingNation = Nothing
        moDrivingLicenceNumber = Nothing
        moSignature = Nothing
    End Sub
    ''' <summary>
    ''' Uses the buffer constructors of the field types and slices at offsets 0, 36 and 37. Since 37
    ''' + 16 = 53, the last field ends at the buffer's final byte.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Enumerations.Status.Raw Then
            moDrivingLicenceIssuingAuthority = New Tacho.Name(ByteConverter.SubArray(myBuffer, 0, 36))
            moDrivingLicenceIssuingNation = New Tacho.NationNumeric(ByteConverter.SubArray(myBuffer, 36, 1))
            moDrivingLicenceNumber = New Tacho.DrivingLicenceNumber(ByteConverter.SubArray(myBuffer, 37, 16))
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub
    ''' <summary>
    ''' Each getter parses on first use and returns Nothing if the buffer was rejected.
    ''' </summary>
    Public ReadOnly Property DrivingLicenceIssuingAuthority() As Name
        Get
            Expand()
            DrivingLicenceIssuingAuthority = moDrivingLicenceIssuingAuthority
        End Get
    End Property
    Public ReadOnly Property DrivingLicenceIssuingNation() As NationNumeric
        Get
            Expand()
            DrivingLicenceIssuingNation = moDrivingLicenceIssuingNation
        End Get
    End Property
    Public ReadOnly Property DrivingLicenceNumber() As DrivingLicenceNumber
        Get
            Expand()
            DrivingLicenceNumber = moDrivingLicenceNumber
        End Get
    End Property

    Public Overrides Property Signature() As Signature
        Get
            Signature = Me.moSignature
        End Get
        Set(ByVal Value As Signature)
            Me.moSignature = Value
        End Set
    End Property

    Public Overrides Sub Check(ByVal MemberStateCertificate As Certificate, ByVal EquipmentCertificate As Certificate)
        ' Parsing first keeps the fields reachable after the status becomes a signature outcome.
        Expand()
        If (Me.moSignature Is Nothing) Then
            Me.meStatus = Enumerations.Status.SignatureMissing
        Else
            ' cn_Certificate_Length separates the second-generation path from the first-generation
            ' one, and both receive the 53 raw bytes.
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

    Private moDrivingLicenceIssuingAuthority As Name
    Private moDrivingLicenceIssuingNation As NationNumeric
    Private moDrivingLicenceNumber As DrivingLicenceNumber
End Class
