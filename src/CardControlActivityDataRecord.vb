''' <summary>
''' Control activity block of exactly 46 bytes. Control type is byte 0, time 1-4, control card
''' number 5-22, vehicle registration 23-37, download period begin 38-41 and end 42-45.
''' </summary>
Public Class CardControlActivityDataRecord
    Inherits GARTENIA.Tacho.TachoSignature

    ''' <summary>
    ''' These stay Nothing until Expand runs from StatusOK; the buffer, status and signature fields
    ''' used below are inherited from TachoSignature.
    ''' </summary>
    Private moControlType As ControlType
    Private moControlTime As TimeReal
    Private moControlCardNumber As FullCardNumber
    Private moControlVehicleRegistration As VehicleRegistrationIdentification
    Private moControlDownloadPeriodBegin As TimeReal
    Private moControlDownloadPeriodEnd As TimeReal

    ''' <summary>
    ''' With no buffer the status is StatusNULL, so every getter returns Nothing until Buffer is
    ''' assigned.
    ''' </summary>
    Public Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.StatusNULL
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    ''' <summary>
    ''' Setting it runs the length check and clears every decoded part and the stored signature.
    ''' </summary>
    Public Overloads Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    ''' <summary>
    ''' Buffer must not be Nothing, because Length is read first; an accepted array is kept by
    ''' reference, not copied.
    ''' </summary>
    Private Overloads Sub SetBuffer(ByVal Buffer() As Byte)
        ' Any length other than 46 marks the block missing, so every getter returns Nothing.
        If Buffer.Length = 46 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.StatusOK
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.StatusMissing
        End If

        moControlType = Nothing
        moControlTime = Nothing
        moControlCardNumber = Nothing
        moControlVehicleRegistration = Nothing
        moControlDownloadPeriodBegin = Nothing
        moControlDownloadPeriodEnd = Nothing
        ' The signature goes with the data it covered, so after each new buffer Signature must be
        ' assigned again before Check can report anything but NoSignature.
        moSignature = Nothing
    End Sub

    ''' <summary>
    ''' The slices cover the 46 bytes end to end with no gap or overlap: 1 + 4 + 18 + 15 + 4 + 4 =
    ''' 46.
    ''' </summary>
    Private Overloads Sub Expand()
        If meStatus = Enumerations.Status.StatusOK Then

            moControlType = New ControlType(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 0, 1))
            moControlTime = New TimeReal(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 1, 4))
            moControlCardNumber = New FullCardNumber(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 5, 18))
            moControlVehicleRegistration = New VehicleRegistrationIdentification(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 23, 15))
            moControlDownloadPeriodBegin = New TimeReal(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 38, 4))
            moControlDownloadPeriodEnd = New TimeReal(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 42, 4))

            ' Check later overwrites this status with a signature result, after which Expand stays
            ' idle but the cached parts are still returned.
            meStatus = Enumerations.Status.StatusExpanded

        End If
    End Sub

    ''' <summary>
    ''' Each getter decodes on first use through Expand and returns Nothing while the block is
    ''' StatusMissing or StatusNULL.
    ''' </summary>
    Public ReadOnly Property ControlType() As ControlType
        Get
            Call Expand()
            Return moControlType
        End Get
    End Property

    Public ReadOnly Property ControlTime() As TimeReal
        Get
            Call Expand()
            Return moControlTime
        End Get
    End Property

    Public ReadOnly Property ControlCardNumber() As FullCardNumber
        Get
            Call Expand()
            Return moControlCardNumber
        End Get
    End Property

    Public ReadOnly Property ControlVehicleRegistration() As VehicleRegistrationIdentification
        Get
            Call Expand()
            Return moControlVehicleRegistration
        End Get
    End Property

    Public ReadOnly Property ControlDownloadPeriodBegin() As TimeReal
        Get
            Call Expand()
            Return moControlDownloadPeriodBegin
        End Get
    End Property

    Public ReadOnly Property ControlDownloadPeriodEnd() As TimeReal
        Get
            Call Expand()
            Return moControlDownloadPeriodEnd
        End Get
    End Property

    ''' <summary>
    ''' Plain storage with no validation; SetBuffer clears it whenever a new buffer is set.
    ''' </summary>
    Public Overrides Property Signature() As GARTENIA.Tacho.Signature
        Get
            Return moSignature
        End Get
        Set(ByVal Value As GARTENIA.Tacho.Signature)
            moSignature = Value
        End Set
    End Property

    ''' <summary>
    ''' Expand runs first because it only acts from StatusOK, and the signature result then replaces
    ''' the status.
    ''' </summary>
    Public Overrides Sub Check(ByVal MemberStateCertificate As GARTENIA.Tacho.Certificate, ByVal EquipmentCertificate As GARTENIA.Tacho.Certificate)
        Call Expand()
        ' Without a signature the data is decoded but not verified, and the status ends as
        ' NoSignature.
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            Dim bCheck As Boolean = False
            ' A member-state certificate buffer longer than 194 bytes selects Check2Gen, and
            ' anything shorter uses Check.
            If MemberStateCertificate.Buffer.Length > cn_Certificate_Length Then
                ' Both paths verify the whole 46-byte buffer against the two certificates;
                ' MemberStateCertificate must not be Nothing, since the length of its Buffer is
                ' read.
                bCheck = moSignature.Check2Gen(myBuffer, MemberStateCertificate, EquipmentCertificate)
            Else
                bCheck = moSignature.Check(myBuffer, MemberStateCertificate, EquipmentCertificate)
            End If
            If bCheck Then meStatus = Enumerations.Status.SignatureOK Else meStatus = Enumerations.Status.SignatureFault
        End If
    End Sub

End Class
