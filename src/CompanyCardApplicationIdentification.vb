''' <summary>
''' Holds a 5-byte company card application identification and decodes it lazily into a card type, a
''' card structure version and a count of company activity records, then verifies a signature over
''' the raw bytes. Setting a buffer checks its length and clears the decoded fields and the
''' signature. The first property read or Check call decodes the fields and moves the status from
''' Parsed to Expanded. Because a buffer assignment discards the signature, the signature has to be
''' assigned after the buffer.
''' </summary>
Public Class CompanyCardApplicationIdentification
    Inherits TachoSignature

    Private moTypeOfTachographCardId As EquipmentType
    Private moCardStructureVersion As CardStructureVersion
    Private moNoOfCompanyActivityRecords As NoOfCompanyActivityRecords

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
        ' Only a 5-byte buffer is kept; other lengths give ParseError and no buffer. A Nothing
        ' argument is not allowed, since its Length is read.
        If Buffer.Length = 5 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Parsed
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.ParseError
        End If

        ' Resetting the fields and the signature stops values decoded from, or a signature meant
        ' for, an earlier buffer from staying attached to the new one.
        moTypeOfTachographCardId = Nothing
        moCardStructureVersion = Nothing
        moNoOfCompanyActivityRecords = Nothing
        moSignature = Nothing
    End Sub

    Private Sub Expand()
        ' Limited to the Parsed state, so the three fields are built once per buffer.
        If meStatus = Enumerations.Status.Parsed Then
            ' Layout is 1 byte of card type at offset 0, 2 bytes of structure version at 1 and 2
            ' bytes of record count at 3, covering all 5 bytes.
            moTypeOfTachographCardId = New EquipmentType(ByteConverter.SubArray(myBuffer, 0, 1))
            ' The nested CardStructureVersion checks its own 2-byte slice and sets its own status
            ' independently of this object.
            moCardStructureVersion = New CardStructureVersion(ByteConverter.SubArray(myBuffer, 1, 2))
            moNoOfCompanyActivityRecords = New NoOfCompanyActivityRecords(ByteConverter.SubArray(myBuffer, 3, 2))
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    ''' <summary>
    ''' Reading any of the three properties decodes all of them; with no valid buffer each returns
    ''' Nothing.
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

    Public ReadOnly Property NoOfCompanyActivityRecords As NoOfCompanyActivityRecords
        Get
            Expand()
            Return moNoOfCompanyActivityRecords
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
        ' Expand has to run before the status is replaced, otherwise it would no longer act and
        ' the fields would stay empty.
        Expand()
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            Dim b As Boolean = False
            ' A member state certificate longer than cn_Certificate_Length selects Check2Gen, and
            ' any other length selects Check; the outcome becomes Verified or VerifyError.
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
