''' <summary>
''' Holds a 5-byte control card application identification and decodes it lazily into a card type, a
''' card structure version and a count of control activity records, then verifies a signature over
''' the raw bytes. A buffer assignment checks the length and resets the decoded fields and the
''' signature. The first property read or Check call decodes them and moves the status from Parsed
''' to Expanded. Since every new buffer clears the signature, the signature must be set after the
''' buffer.
''' </summary>
Public Class ControlCardApplicationIdentification
    Inherits TachoSignature

    Private moTypeOfTachographCardId As EquipmentType
    Private moCardStructureVersion As CardStructureVersion
    Private moNoOfControlActivityRecords As NoOfControlActivityRecords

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
        ' Exactly 5 bytes are required; any other length drops the buffer and gives ParseError.
        ' The argument must not be Nothing.
        If Buffer.Length = 5 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Parsed
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.ParseError
        End If

        ' Clearing here means nothing decoded from an earlier buffer, and no signature attached to
        ' it, survives a buffer change.
        moTypeOfTachographCardId = Nothing
        moCardStructureVersion = Nothing
        moNoOfControlActivityRecords = Nothing
        moSignature = Nothing
    End Sub

    Private Sub Expand()
        ' Decoding happens only in the Parsed state, so it runs once and is skipped for a rejected
        ' buffer.
        If meStatus = Enumerations.Status.Parsed Then
            ' The record splits into 1 + 2 + 2 bytes at offsets 0, 1 and 3, using the whole 5-byte
            ' buffer.
            moTypeOfTachographCardId = New EquipmentType(ByteConverter.SubArray(myBuffer, 0, 1))
            moCardStructureVersion = New CardStructureVersion(ByteConverter.SubArray(myBuffer, 1, 2))
            moNoOfControlActivityRecords = New NoOfControlActivityRecords(ByteConverter.SubArray(myBuffer, 3, 2))
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    ''' <summary>
    ''' Every getter triggers Expand, so reading one field fills all three; they return Nothing
    ''' until a valid buffer is present.
    ''' </summary>
    Public ReadOnly Property TypeOfTachographCardId As EquipmentType
        Get
            Expand()
            Return moTypeOfTachographCardId
        End Get
    End Property

    Public ReadOnly Property CardStructureVersion As CardStructureVersion
        Get
            Expand()
            Return moCardStructureVersion
        End Get
    End Property

    Public ReadOnly Property NoOfControlActivityRecords As NoOfControlActivityRecords
        Get
            Expand()
            Return moNoOfControlActivityRecords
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
        ' The fields are decoded before the status is overwritten, because afterwards Expand would
        ' do nothing.
        Expand()
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            Dim b As Boolean = False
            ' The routine depends on the member state certificate's length: longer than
            ' cn_Certificate_Length uses Check2Gen, otherwise Check.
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
