''' <summary>
''' Holds the 211-byte workshop card identification and splits it on demand into a 65-byte card
''' identification and a 146-byte workshop card holder identification, then verifies a signature
''' over all 211 bytes. Each part is a nested object that receives its slice through its own Buffer
''' property and has its own status. A buffer assignment checks the length and clears both parts and
''' the signature, so the signature must be assigned after the buffer.
''' </summary>
Public Class WorkshopCardIdentification
    Inherits TachoSignature

    Private moCardIdentification As CardIdentification
    Private moWorkshopCardHolderIdentification As WorkshopCardHolderIdentification

    Public Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Empty
    End Sub

    Public Sub New(Buffer As Byte())
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer As Byte()
        Get
            Return myBuffer
        End Get
        Set(value As Byte())
            SetBuffer(value)
        End Set
    End Property

    Private Sub SetBuffer(Buffer As Byte())
        ' Exactly 211 bytes are accepted, which is 65 plus 146; any other length drops the buffer
        ' and sets ParseError. Buffer must not be Nothing.
        If Buffer.Length = 211 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Parsed
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.ParseError
        End If

        ' Resetting both parts and the signature keeps anything derived from an earlier buffer
        ' from staying attached to the new one.
        moCardIdentification = Nothing
        moWorkshopCardHolderIdentification = Nothing
        moSignature = Nothing
    End Sub

    Private Sub Expand()
        ' Decoding happens only while Parsed, so it runs once and is skipped for an empty or
        ' rejected buffer.
        If meStatus = Enumerations.Status.Parsed Then
            moCardIdentification = New CardIdentification()
            ' The first 65 bytes, offsets 0 to 64, form the card identification.
            moCardIdentification.Buffer = ByteConverter.SubArray(myBuffer, 0, 65)
            moWorkshopCardHolderIdentification = New WorkshopCardHolderIdentification()
            ' Offsets 65 to 210 form the workshop holder part, because 65 + 146 = 211.
            moWorkshopCardHolderIdentification.Buffer = ByteConverter.SubArray(myBuffer, 65, 146)
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Public ReadOnly Property CardIdentification As CardIdentification
        Get
            Expand()
            Return moCardIdentification
        End Get
    End Property


    Public ReadOnly Property WorkshopCardHolderIdentification As WorkshopCardHolderIdentification
        Get
            Expand()
            Return moWorkshopCardHolderIdentification
        End Get
    End Property


    Public Overrides Property Signature As Signature
        Get
            Return moSignature
        End Get
        Set(value As Signature)
            moSignature = value
        End Set
    End Property

    Public Overrides Sub Check(MemberStateCertificate As Certificate, EquipmentCertificate As Certificate)
        ' The parts are built before the status changes, because Expand does nothing once the
        ' status has left Parsed.
        Expand()
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            Dim b As Boolean = False
            ' A member state certificate longer than cn_Certificate_Length sends verification to
            ' Check2Gen, and any other length to Check; the result becomes Verified or
            ' VerifyError.
            If MemberStateCertificate.Buffer.Length > cn_Certificate_Length Then
                b = moSignature.Check2Gen(myBuffer, MemberStateCertificate, EquipmentCertificate)
            Else
                b = moSignature.Check(myBuffer, MemberStateCertificate, EquipmentCertificate)
            End If
            If b = True Then
                meStatus = Enumerations.Status.Verified
            Else
                meStatus = Enumerations.Status.VerifyError
            End If
        End If
    End Sub

End Class
