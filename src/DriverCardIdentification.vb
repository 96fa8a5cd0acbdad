''' <summary>
''' Holds the 143-byte driver card identification and splits it on demand into a 65-byte card
''' identification and a 78-byte card holder identification, then verifies a signature over all 143
''' bytes. Each part is a separate object that receives its slice through its own Buffer property
''' and keeps its own status. Setting a buffer checks its length and clears both parts and the
''' signature, so the signature has to be attached after the buffer.
''' </summary>
Public Class DriverCardIdentification
    Inherits TachoSignature

    Private moCardIdentification As CardIdentification
    Private moDriverCardHolderIdentification As DriverCardHolderIdentification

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
        ' Only 143 bytes are accepted, which is 65 for the card part plus 78 for the holder part;
        ' any other length gives ParseError. The argument must not be Nothing.
        If Buffer.Length = 143 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Parsed
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.ParseError
        End If

        ' Both nested parts and the signature are dropped, so none of them can outlive the buffer
        ' they came from.
        moCardIdentification = Nothing
        moDriverCardHolderIdentification = Nothing
        moSignature = Nothing
    End Sub

    Private Sub Expand()
        ' Limited to the Parsed state, so the two nested objects are created once per buffer.
        If meStatus = Enumerations.Status.Parsed Then
            moCardIdentification = New CardIdentification()
            ' Bytes 0 to 64 go to the card identification.
            moCardIdentification.Buffer = ByteConverter.SubArray(myBuffer, 0, 65)
            moDriverCardHolderIdentification = New DriverCardHolderIdentification()
            ' The remaining bytes 65 to 142 go to the holder identification: 65 + 78 = 143.
            moDriverCardHolderIdentification.Buffer = ByteConverter.SubArray(myBuffer, 65, 78)
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Public ReadOnly Property CardIdentification As CardIdentification
        Get
            Expand()
            Return moCardIdentification
        End Get
    End Property

    Public ReadOnly Property DriverCardHolderIdentification As DriverCardHolderIdentification
        Get
            Expand()
            Return moDriverCardHolderIdentification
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
        ' Expand runs before the status is overwritten, since afterwards it would no longer build
        ' the nested parts.
        Expand()
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            Dim b As Boolean = False
            ' The member state certificate's length selects the routine: longer than
            ' cn_Certificate_Length uses Check2Gen, otherwise Check, and the result sets Verified
            ' or VerifyError.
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
