''' <summary>
''' Holds the 25-byte card ICC identification record and decodes it on demand into six fields, then
''' verifies a signature over the raw bytes. Setting a buffer checks its length, sets the status and
''' clears every decoded field and the signature, so a signature must be attached after the buffer.
''' The first read of any field property, or a Check call, decodes all six fields together and moves
''' the status from Parsed to Expanded. Check then replaces that status with NoSignature, Verified
''' or VerifyError.
''' </summary>
Public Class CardIccIdentification
    Inherits TachoSignature

    Private moClockStop As ClockStop
    Private moCardExtendedSerialNumber As ExtendedSerialNumber
    Private moCardApprovalNumber As ApprovalNumber
    Private moCardPersonaliserID As CardPersonaliserID
    Private moEmbedderIcAssemblerId As EmbedderIcAssemblerId
    Private moIcIdentifier As IcIdentifier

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
        ' The record has to be exactly 25 bytes; any other length drops the buffer and sets
        ' ParseError. Buffer must not be Nothing, because its Length is read first.
        If Buffer.Length = 25 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Parsed
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.ParseError
        End If

        ' Every cached field and the signature are reset, so nothing decoded from an earlier
        ' buffer, and no signature meant for it, carries over to the new one.
        moClockStop = Nothing
        moCardExtendedSerialNumber = Nothing
        moCardApprovalNumber = Nothing
        moCardPersonaliserID = Nothing
        moEmbedderIcAssemblerId = Nothing
        moIcIdentifier = Nothing
        moSignature = Nothing
    End Sub

    Private Sub Expand()
        ' Runs only while the status is Parsed, so the decoding happens once and is skipped for an
        ' empty or rejected buffer.
        If meStatus = Enumerations.Status.Parsed Then
            ' The offsets tile the buffer with no gaps: 1 byte at 0, 8 at 1, 8 at 9, 1 at 17, 5 at
            ' 18 and 2 at 23, which adds up to 1+8+8+1+5+2 = 25.
            moClockStop = New ClockStop(ByteConverter.SubArray(myBuffer, 0, 1))
            moCardExtendedSerialNumber = New ExtendedSerialNumber(ByteConverter.SubArray(myBuffer, 1, 8))
            moCardApprovalNumber = New ApprovalNumber(ByteConverter.SubArray(myBuffer, 9, 8))
            moCardPersonaliserID = New CardPersonaliserID(ByteConverter.SubArray(myBuffer, 17, 1))
            moEmbedderIcAssemblerId = New EmbedderIcAssemblerId(ByteConverter.SubArray(myBuffer, 18, 5))
            moIcIdentifier = New IcIdentifier(ByteConverter.SubArray(myBuffer, 23, 2))
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    ''' <summary>
    ''' Each getter below expands first, so reading any one field decodes all six; without a valid
    ''' buffer they return Nothing.
    ''' </summary>
    Public ReadOnly Property ClockStop As ClockStop
        Get
            Expand()
            Return moClockStop
        End Get
    End Property

    Public ReadOnly Property CardExtendedSerialNumber As ExtendedSerialNumber
        Get
            Expand()
            Return moCardExtendedSerialNumber
        End Get
    End Property

    Public ReadOnly Property CardApprovalNumber As ApprovalNumber
        Get
            Expand()
            Return moCardApprovalNumber
        End Get
    End Property

    Public ReadOnly Property CardPersonaliserID As CardPersonaliserID
        Get
            Expand()
            Return moCardPersonaliserID
        End Get
    End Property

    Public ReadOnly Property EmbedderIcAssemblerId As EmbedderIcAssemblerId
        Get
            Expand()
            Return moEmbedderIcAssemblerId
        End Get
    End Property

    Public ReadOnly Property IcIdentifier As IcIdentifier
        Get
            Expand()
            Return moIcIdentifier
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
        ' Decoding happens before the status changes, because once Check sets another status
        ' Expand would no longer fill the fields.
        Expand()
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            Dim b As Boolean = False
            ' The length of the member state certificate's buffer chooses the routine: above
            ' cn_Certificate_Length it is Check2Gen, otherwise Check.
            If MemberStateCertificate.Buffer.Length > cn_Certificate_Length Then
                b = moSignature.Check2Gen(myBuffer, MemberStateCertificate, EquipmentCertificate)
            Else
                b = moSignature.Check(myBuffer, MemberStateCertificate, EquipmentCertificate)
            End If
            ' Verified or VerifyError overwrites the previous status, so after a check it no
            ' longer shows whether the record was expanded.
            If b = True Then
                meStatus = Enumerations.Status.Verified
            Else
                meStatus = Enumerations.Status.VerifyError
            End If
        End If
    End Sub
End Class
