Option Explicit On

Imports System.Text
Imports GARTENIA.RSADecrypt
Imports GARTENIA.Tacho.Definitions


'* <summary>
'* Stores signature information.
'* </summary>
Public Class Signature
    '* <summary>
    '* Signature.
    '* </summary>
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status

#Region "Konstruktor"

    '* <summary>
    '* Standard constructor.
    '* </summary>
    Public Sub New()

        '* Init member.
        Me.myBuffer = Nothing
        Me.meStatus = Enumerations.Status.Empty

    End Sub

    '* <summary>
    '* Constructor with passed signature data.
    '* </summary>
    '* <param name="Buffer">Signature data.</param>
    Public Sub New(ByVal Buffer As Byte())

        '* Save signature data.
        Me.SetBuffer(Buffer)

    End Sub

#End Region
#Region "Methoden"

    '* <summary>
    '* Return or checks signature data.
    '* </summary>
    '* <value>Signature data.</value>
    Public Property Buffer As Byte()

        '* Get signature data.
        Get
            '* Return signature data.
            Return (Me.myBuffer)

        End Get

        '* Set signature data.
        Set(ByVal Value As Byte())

            '* Save signature data.
            Me.SetBuffer(Value)

        End Set

    End Property

    '* <summary>
    '* Returns the status of the signature record.
    '* </summary>
    '* <value>Status of the signature data.</value>
    Public ReadOnly Property Status As Enumerations.Status

        '* Get status.
        Get
            '* Return status.
            Return (Me.meStatus)

        End Get

    End Property

    '* <summary>
    '* Save signature data.
    '* </summary>
    '* <param name="Buffer">Signature data.</param>
    Private Sub SetBuffer(ByVal Buffer As Byte())

        '* Check signature.
        If ((Buffer.Length >= 64) And (Buffer.Length <= 132)) Then

            '* Save signature data.
            Me.myBuffer = Buffer
            Me.meStatus = Enumerations.Status.Partial

        Else

            '* Init member.
            Me.myBuffer = Nothing
            Me.meStatus = Enumerations.Status.Invalid

        End If

    End Sub

    '* <summary>
    '* Returns the signature data as string.
    '* </summary>
    '* <returns>Signature data as string.</returns>
    Public Overrides Function ToString() As String

        '* Check status.
        If (Me.meStatus > Enumerations.Status.Empty) Then

            '* Get signature data as hex string.
            Return (ByteConverter.ToHex(Me.myBuffer))

        Else

            '* Return nothing.
            Return (Nothing)

        End If

    End Function

    '* <summary>
    '* Checks the signature.
    '* </summary>
    '* <param name="Buffer">Signed data.</param>
    '* <returns>Returns "True", if signature is valid; otherwise "False".</returns>
    Friend Function Check(ByVal Buffer As Byte(), ByVal MemberStateCertificate As Certificate, ByVal EquipmentCertificate As Certificate) As Boolean

        '* Try...
        Try

            '* Authentificate chain of trust from MemberStateCertificate via EquipmentCertificate to the signature MemberStateCertificate.
            Dim Key As String = MemberStateCertificate.GetKey()
            Key = EquipmentCertificate.GetKey(Key)

            '* Decrypt signature.
            Key = RSADecryption.PublicRSADecrypt(Key.Substring(16, 256), Key.Substring(272, 16), ByteConverter.ToHex(ByteConverter.SubArray(Me.myBuffer, 0, cn_Signature_Length)))

            '* Check message header and trailer.
            If (Key.Substring(0, 6) <> "0001FF") Then Return (False)
            If (Key.Substring(182, 34) <> "FF003021300906052B0E03021A05000414") Then Return (False)

            '* Return check between signature and hash.
            Return (Key.Substring(216, 40) = Me.Hash(Buffer))

            '* Catch...
        Catch ex As Exception

            '* Signature MemberStateCertificate is not valid.
            Return (False)

        End Try

    End Function

    '* <summary>
    '* Checks the signature.
    '* </summary>
    '* <param name="DataBuffer">Signed data.</param>
    '* <returns>Returns "True", if signature is valid; otherwise "False".</returns>
    Friend Function Check2Gen(ByVal DataBuffer As Byte(), ByVal MemberStateCertificate As Certificate, ByVal EquipmentCertificate As Certificate) As Boolean

        '* Define return value.
        Dim bValid As Boolean = False

        '* Try...
        Try

            '* Generate certificate as VU2 object.
            Dim strSecondRootCertificate As String = "7f2181c97f4e81825f2901204208fd45432001ffff015f4c07ff534d5244540d7f494e06092b24030302080101078641044e036ad99bb6d18beed99ed2595eaf455856ff5d7292f0823c4b71844ce9d77e1b8af6f7868a10891a16b6b88eb13746903b9de3a8ed2ac71527254e6e23dab05f2008fd45432001ffff015f2504586846805f240498d250805f37406df931ab92adb7157f2bdd4854c41e8bc9116de7c6f9ed8fb35d4aa5a49537e114dc5a92b43344e1a44283a6b344abab499b7441371b2cd958982f4162be6a6b"
            Dim VU2 As VU2 = New VU2(ByteConverter.FromHex(ECCSignature.RootCertificate))
            '* Get certificate data.
            Dim RootCert As ECCertificate = VU2.ParseECCertifikat()
            '* Set DataBuffer to decode/verify signature.
            VU2 = New VU2(MemberStateCertificate.Buffer)
            '* Get certificate data.
            Dim MemberStateCert As ECCertificate = VU2.ParseECCertifikat()
            '* Verify the member-state certificate against the root.
            bValid = VU2.VerifySignature(RootCert, MemberStateCert.Signature, MemberStateCert.SignData)

            If Not bValid Then
                VU2 = New VU2(ByteConverter.FromHex(strSecondRootCertificate))
                RootCert = VU2.ParseECCertifikat()
                bValid = VU2.VerifySignature(RootCert, MemberStateCert.Signature, MemberStateCert.SignData)
            End If

            If bValid And MemberStateCert.Valid Then
                'Verify signature
                VU2 = New VU2(EquipmentCertificate.Buffer)
                Dim EquipmentCert As ECCertificate = VU2.ParseECCertifikat()
                bValid = VU2.VerifySignature(MemberStateCert, EquipmentCert.Signature, EquipmentCert.SignData)
                If bValid And (MemberStateCert.sHolderRef = EquipmentCert.sAuthorityRef) And EquipmentCert.Valid Then
                    bValid = VU2.VerifySignature(EquipmentCert, ByteConverter.ToHex(Me.myBuffer), ByteConverter.ToHex(DataBuffer))
                Else
                    bValid = False
                End If
            Else
                bValid = False
            End If


            '* Catch...
        Catch ex As Exception

            '* Signature MemberStateCertificate is not valid.
            bValid = False

        End Try

        '* Return result.
        Return bValid

    End Function

    '* <summary>
    '* Returns the SHA1-hash of data.
    '* </summary>
    '* <param name="Buffer">Data to calculate hash value.</param>
    '* <returns>SHA1-hash of data.</returns>
    Friend Function Hash(ByVal Buffer As Byte()) As String

        '* Return SHA1-hash of data buffer.
        Return (ByteConverter.ToHex(ByteConverter.SHA1Hash(Buffer)))

    End Function

#End Region

End Class

Public Class ECCSignature
    '* <summary>
    '* European root certificate of the second generation, against which CheckVU, CheckCard and Signature.Check2Gen check the member-state certificate.
    '* </summary>
    Friend Const RootCertificate As String = "7F2181C97F4E81825F2901004208FD45432001FFFF015F4C07FF534D5244540D7F494E06092B240303020801010786410408C04E3926C8DE85544240CDE40DAB70D2B47E0F83762522D7B0B8543B9B29DC80E5C67B82A62D55E3483AB4B00A24C2A2566C3786797A1A052822AB4BF1F2925F2008FD45432001FFFF015F25045B21B0005F24049B8FAE805F374065C62AC13DED147FA8D1D11A8F5BF2CF9E95DB1B43D253B48B615B2FE70B3FD82AA8D33D27F0F4D7367C04903BBBE6375B643A19C5B83D19FC7485DB476C7067"
    '* <summary>
    '* Signature.
    '* </summary>
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status

#Region "Konstruktor"

    '* <summary>
    '* Standard constructor.
    '* </summary>
    Public Sub New()

        '* Init member.
        Me.myBuffer = Nothing
        Me.meStatus = Enumerations.Status.Empty

    End Sub

    '* <summary>
    '* Constructor with passed signature data.
    '* </summary>
    '* <param name="Buffer">Signature data.</param>
    Public Sub New(ByVal Buffer As Byte())

        '* Save signature data.
        Me.SetBuffer(Buffer)

    End Sub

#End Region
#Region "Methoden"

    '* <summary>
    '* Return or checks signature data.
    '* </summary>
    '* <value>Signature data.</value>
    Public Property Buffer As Byte()

        '* Get signature data.
        Get
            '* Return signature data.
            Return (Me.myBuffer)

        End Get

        '* Set signature data.
        Set(ByVal Value As Byte())

            '* Save signature data.
            Me.SetBuffer(Value)

        End Set

    End Property

    '* <summary>
    '* Returns the status of the signature record.
    '* </summary>
    '* <value>Status of the signature data.</value>
    Public ReadOnly Property Status As Enumerations.Status

        '* Get status.
        Get
            '* Return status.
            Return (Me.meStatus)

        End Get

    End Property

    '* <summary>
    '* Save signature data.
    '* </summary>
    '* <param name="Buffer">Signature data.</param>
    Private Sub SetBuffer(ByVal Buffer As Byte())

        '* Check signature.
        If ((Buffer.Length >= 64) And (Buffer.Length <= 132)) Then

            '* Save signature data.
            Me.myBuffer = Buffer
            Me.meStatus = Enumerations.Status.Partial

        Else

            '* Init member.
            Me.myBuffer = Nothing
            Me.meStatus = Enumerations.Status.Invalid

        End If

    End Sub

    '* <summary>
    '* Returns the signature data as string.
    '* </summary>
    '* <returns>Signature data as string.</returns>
    Public Overrides Function ToString() As String

        '* Check status.
        If (Me.meStatus > Enumerations.Status.Empty) Then

            '* Get signature data as hex string.
            Return (ByteConverter.ToHex(Me.myBuffer))

        Else

            '* Return nothing.
            Return (Nothing)

        End If

    End Function

    '* <summary>
    '* Checks the signature.
    '* </summary>
    '* <param name="DataBuffer">Signed data.</param>
    '* <returns>Returns "True", if signature is valid; otherwise "False".</returns>
    Friend Function CheckVU(ByVal DataBuffer As Byte(), ByVal MemberStateCertificate As Certificate, ByVal EquipmentCertificate As Certificate) As Boolean

        '* Define return value.
        Dim bValid As Boolean = False

        '* Try...
        Try

            '* Generate certificate as VU2 object.
            Dim VU2 As VU2 = New VU2(ByteConverter.FromHex(RootCertificate))
            '* Get certificate data.
            Dim RootCert As ECCertificate = VU2.ParseECCertifikat()
            '* Set DataBuffer to decode/verify signature.
            VU2 = New VU2(MemberStateCertificate.Buffer)
            '* Get certificate data.
            Dim MemberStateCert As ECCertificate = VU2.ParseECCertifikat()
            '* Verify the member-state certificate against the root.
            bValid = VU2.VerifySignature(RootCert, MemberStateCert.Signature, MemberStateCert.SignData)

            If bValid Then
                'Verify signature
                VU2 = New VU2(EquipmentCertificate.Buffer)
                Dim EquipmentCert As ECCertificate = VU2.ParseECCertifikat()
                bValid = VU2.VerifySignature(MemberStateCert, EquipmentCert.Signature, EquipmentCert.SignData)
                If bValid And (MemberStateCert.sHolderRef = EquipmentCert.sAuthorityRef) Then
                    bValid = VU2.VerifySignature(EquipmentCert, ByteConverter.ToHex(Me.myBuffer), ByteConverter.ToHex(DataBuffer))
                Else
                    bValid = False
                End If
            End If


            '* Catch...
        Catch ex As Exception

            '* Signature MemberStateCertificate is not valid.
            bValid = False

        End Try

        '* Return result.
        Return bValid

    End Function

    '* <summary>
    '* A card's chain is checked as a VU's is: root, member-state certificate, card certificate, signature.
    '* </summary>
    Friend Function CheckCard(ByVal DataBuffer As Byte(), ByVal MemberStateCertificate As Certificate, ByVal EquipmentCertificate As Certificate) As Boolean

        Return CheckVU(DataBuffer, MemberStateCertificate, EquipmentCertificate)

    End Function


#End Region

End Class

'* <summary>
'* Access to slot status; 1:Driver; 2:Co-Driver.
'* </summary>
Public Class CardSlotsStatus
    '* <summary>
    '* slot status; 1:Driver; 2:Co-Driver.
    '* </summary>
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status

    '* <summary>
    '* Standard constructor.
    '* </summary>
    Public Sub New()

        '* Init member.
        Me.myBuffer = Nothing
        Me.meStatus = Enumerations.Status.Empty

    End Sub

    '* <summary>
    '* Constructor with passed slot status data.
    '* </summary>
    '* <param name="Buffer">slot status data.</param>
    Public Sub New(ByVal Buffer As Byte())

        '* Save slot status; 1:Driver; 2:Co-Driver data.
        Me.SetBuffer(Buffer)

    End Sub

    '* <summary>
    '* Return or checks slot status; 1:Driver; 2:Co-Driver data.
    '* </summary>
    '* <value>slot status; 1:Driver; 2:Co-Driver data.</value>
    Public Property Buffer As Byte()

        '* Get slot status; 1:Driver; 2:Co-Driver.
        Get
            '* Return slot status; 1:Driver; 2:Co-Driver.
            Return (Me.myBuffer)

        End Get

        '* Set slot status; 1:Driver; 2:Co-Driver.
        Set(ByVal Value As Byte())

            '* Save slot status; 1:Driver; 2:Co-Driver data.
            Me.SetBuffer(Value)

        End Set

    End Property

    '* <summary>
    '* Returns the status of the slot status data.
    '* </summary>
    '* <value>Status of the slot status; 1:Driver; 2:Co-Driver data.</value>
    Public ReadOnly Property Status As Enumerations.Status

        '* Get status.
        Get
            '* Return status.
            Return (Me.meStatus)

        End Get

    End Property

    '* <summary>
    '* Save slot status; 1:Driver; 2:Co-Driver data.
    '* </summary>
    '* <param name="Buffer">slot status; 1:Driver; 2:Co-Driver data.</param>
    Private Sub SetBuffer(ByVal Buffer As Byte())

        '* Check data length.
        If (Buffer.Length = cn_CardSlotsStatus_Length) Then

            '* Save slot status; 1:Driver; 2:Co-Driver data.
            Me.myBuffer = Buffer
            Me.meStatus = Enumerations.Status.Partial

        Else

            '* Init member.
            Me.myBuffer = Nothing
            Me.meStatus = Enumerations.Status.Invalid

        End If

    End Sub

    '* <summary>
    '* Returns the slot status; 1:Driver; 2:Co-Driver data as integer.
    '* </summary>
    '* <returns>slot status; 1:Driver; 2:Co-Driver data as integer.</returns>
    Public Function ToInt32() As Integer

        '* Check status.
        If (Me.meStatus > Enumerations.Status.Empty) Then

            '* slot status; 1:Driver; 2:Co-Driver from data.
            Return (ByteConverter.ToInt32(Me.myBuffer))

        Else

            '* Return invalid slot status; 1:Driver; 2:Co-Driver.
            Return (0)

        End If

    End Function

    Public ReadOnly Property DriverSlotStatus As DriverSlotStatus

        Get
            '* Check status.
            If (Me.Status > Enumerations.Status.Empty) Then

                '* Return driver slot status.
                Return (New DriverSlotStatus(Me.myBuffer))

            Else

                '* Return nothing.
                Return (Nothing)

            End If

        End Get

    End Property

    Public ReadOnly Property CoDriverSlotStatus As CoDriverSlotStatus

        Get
            '* Check status.
            If (Me.Status > Enumerations.Status.Empty) Then

                '* Return co-driver slot status.
                Return (New CoDriverSlotStatus(Me.myBuffer))

            Else

                '* Return nothing.
                Return (Nothing)

            End If

        End Get

    End Property

End Class

'* <summary>
'* Access to driver slot status.
'* </summary>
Public Class DriverSlotStatus
    '* <summary>
    '* driver slot status.
    '* </summary>
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status

    '* <summary>
    '* Standard constructor.
    '* </summary>
    Public Sub New()

        '* Init member.
        Me.myBuffer = Nothing
        Me.meStatus = Enumerations.Status.Empty

    End Sub

    '* <summary>
    '* Constructor with passed driver slot status data.
    '* </summary>
    '* <param name="Buffer">driver slot status data.</param>
    Public Sub New(ByVal Buffer As Byte())

        '* Save driver slot status data.
        Me.SetBuffer(Buffer)

    End Sub

    '* <summary>
    '* Return or checks driver slot status data.
    '* </summary>
    '* <value>driver slot status data.</value>
    Public Property Buffer As Byte()

        '* Get driver slot status data.
        Get
            '* Return driver slot status data.
            Return (Me.myBuffer)

        End Get

        '* Set driver slot status data.
        Set(ByVal Value As Byte())

            '* Save driver slot status data.
            Me.SetBuffer(Value)

        End Set

    End Property

    '* <summary>
    '* Returns the status of the driver slot status record.
    '* </summary>
    '* <value>Status of the driver slot status data.</value>
    Public ReadOnly Property Status As Enumerations.Status

        '* Get status.
        Get
            '* Return status.
            Return (Me.meStatus)

        End Get

    End Property

    '* <summary>
    '* Save driver slot status data.
    '* </summary>
    '* <param name="Buffer">driver slot status data.</param>
    Private Sub SetBuffer(ByVal Buffer As Byte())

        '* Check data length.
        If (Buffer.Length = 1) Then

            '* Save driver slot status data.
            Me.myBuffer = Buffer
            Me.meStatus = Enumerations.Status.Partial

        Else

            '* Init member.
            Me.myBuffer = Nothing
            Me.meStatus = Enumerations.Status.Invalid

        End If

    End Sub

    '* <summary>
    '* Returns the value of driver slot status as integer.
    '* </summary>
    '* <returns>Value of driver slot status as integer.</returns>
    Public Function ToInt32() As Integer

        '* Check status.
        If (Me.meStatus > Enumerations.Status.Empty) Then

            '* Value of driver slot status from data.
            Return (ByteConverter.ToInt32(Me.myBuffer) And &HF)

        Else

            '* Return invalid value of driver slot status.
            Return (0)

        End If

    End Function

    '* <summary>
    '* Returns the driver slot status as string.
    '* </summary>
    '* <returns>Driver Slot status as string.</returns>
    Public Overrides Function ToString() As String

        '* Check status.
        If (Me.meStatus > Enumerations.Status.Empty) Then

            '* Value of driver slot status.
            Dim Value As Integer = Me.ToInt32()
            Select Case (Value)

                '* Driver slot status value 0,1,2,3,4.
                Case 0 To 4
                    Return (Definitions.foStrings.GetString("SlotStatus_" & Value.ToString("X2")))

                '* Driver slot status value else (5 to 15).
                Case Else
                    Return (Definitions.foStrings.GetString("SlotStatus_Else"))

            End Select

        Else

            '* Return invalid driver slot status.
            Return (Nothing)

        End If

    End Function

    '* <summary>
    '* Returns the driver slot status as string with Language.
    '* </summary>
    '* <param name="Language">Language to convert driver slot status.</param>
    '* <returns>Driver slot status as string with Language.</returns>
    Public Overloads Function ToString(ByVal Language As String) As String

        '* Store current default language for strings.
        Dim strLanguage As String = Definitions.foStrings.Language

        '* Use passed language for this conversion.
        Definitions.foStrings.Language = Language

        '* Get driver slot status.
        Dim strDriverSlotStatus As String = Me.ToString()

        '* Restore default language for strings.
        Definitions.foStrings.Language = strLanguage

        '* Return driver slot status.
        Return (strDriverSlotStatus)

    End Function

End Class

'* <summary>
'* Access to co-driver slot status.
'* </summary>
Public Class CoDriverSlotStatus
    '* <summary>
    '* co-driver slot status.
    '* </summary>
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status

    '* <summary>
    '* Standard constructor.
    '* </summary>
    Public Sub New()

        '* Init member.
        Me.myBuffer = Nothing
        Me.meStatus = Enumerations.Status.Empty

    End Sub

    '* <summary>
    '* Constructor with passed co-driver slot status data.
    '* </summary>
    '* <param name="Buffer">co-driver slot status data.</param>
    Public Sub New(ByVal Buffer As Byte())

        '* Save co-driver slot status data.
        Me.SetBuffer(Buffer)

    End Sub

    '* <summary>
    '* Return or checks co-driver slot status data.
    '* </summary>
    '* <value>co-driver slot status data.</value>
    Public Property Buffer As Byte()

        '* Get co-driver slot status data.
        Get
            '* Return co-driver slot status data.
            Return (Me.myBuffer)

        End Get

        '* Set co-driver slot status data.
        Set(ByVal Value As Byte())

            '* Save co-driver slot status data.
            Me.SetBuffer(Value)

        End Set

    End Property

    '* <summary>
    '* Returns the status of the co-driver slot status record.
    '* </summary>
    '* <value>Status of the co-driver slot status data.</value>
    Public ReadOnly Property Status As Enumerations.Status

        '* Get status.
        Get
            '* Return status.
            Return (Me.meStatus)

        End Get

    End Property

    '* <summary>
    '* Save co-driver slot status data.
    '* </summary>
    '* <param name="Buffer">co-driver slot status data.</param>
    Private Sub SetBuffer(ByVal Buffer As Byte())

        '* Check data length.
        If (Buffer.Length = 1) Then

            '* Save co-driver slot status data.
            Me.myBuffer = Buffer
            Me.meStatus = Enumerations.Status.Partial

        Else

            '* Init member.
            Me.myBuffer = Nothing
            Me.meStatus = Enumerations.Status.Invalid

        End If

    End Sub

    '* <summary>
    '* Returns the value of co-driver slot status as integer.
    '* </summary>
    '* <returns>Value of co-driver slot status as integer.</returns>
    Public Function ToInt32() As Integer

        '* Check status.
        If (Me.meStatus > Enumerations.Status.Empty) Then

            '* Value of co-driver slot status from data.
            Return (ByteConverter.ToInt32(Me.myBuffer) \ &H10)

        Else

            '* Return invalid value of co-driver slot status.
            Return (0)

        End If

    End Function

    '* <summary>
    '* Returns the co-driver slot status as string.
    '* </summary>
    '* <returns>Co-driver slot status as string.</returns>
    Public Overrides Function ToString() As String

        '* Check status.
        If (Me.meStatus > Enumerations.Status.Empty) Then

            '* Value of co-driver slot status.
            Dim Value As Integer = Me.ToInt32()
            Select Case (Value)

                '* Co-driver slot status value 0,1,2,3,4.
                Case 0 To 4
                    Return (Definitions.foStrings.GetString("SlotStatus_" & Value.ToString("X2")))

                '* Co-driver slot status value else (5 to 15).
                Case Else
                    Return (Definitions.foStrings.GetString("SlotStatus_Else"))

            End Select

        Else

            '* Return invalid co-driver slot status.
            Return (Nothing)

        End If

    End Function

    '* <summary>
    '* Returns the co-driver slot status as string with Language.
    '* </summary>
    '* <param name="Language">Language to convert co-driver slot status.</param>
    '* <returns>Co-driver slot status as string with Language.</returns>
    Public Overloads Function ToString(ByVal Language As String) As String

        '* Store current default language for strings.
        Dim strLanguage As String = Definitions.foStrings.Language

        '* Use passed language for this conversion.
        Definitions.foStrings.Language = Language

        '* Get co-driver slot status.
        Dim strDriverSlotStatus As String = Me.ToString()

        '* Restore default language for strings.
        Definitions.foStrings.Language = strLanguage

        '* Return co-driver slot status.
        Return (strDriverSlotStatus)

    End Function

End Class

'* <summary>
'* Collection of specific condition records in the card.
'* </summary>
Public Class SpecificConditionRecords
    '* <summary>
    '* Collection of specific condition records.
    '* </summary>
    Private moSpecificConditionRecords As Collection

#Region "Konstruktor"

    '* <summary>
    '* standard constructor.
    '* </summary>
    Public Sub New()

        '* Init member.
        Me.moSpecificConditionRecords = New Collection

    End Sub

#End Region
#Region "Methoden"

    '* <summary>
    '* Add a specific condition record.
    '* </summary>
    '* <param name="SpecificConditionRecord">Specific condition record to add.</param>
    Public Sub Add(ByVal SpecificConditionRecord As SpecificConditionRecord)

        '* Enumerate all existing specific condition records.
        Dim iMax As Integer = Me.moSpecificConditionRecords.Count()
        For x As Integer = 1 To iMax

            '* Get next existing specific condition record.
            Dim NextSpecificConditionRecord As SpecificConditionRecord = CType(Me.moSpecificConditionRecords(x), SpecificConditionRecord)

            '* Check if entry date of new specific condition recordis before entry date of existing specific condition record.
            If (SpecificConditionRecord.EntryTime.ToUInt32() < NextSpecificConditionRecord.EntryTime.ToUInt32()) Then

                '* Add new specific condition record before existing specific condition record.
                Me.moSpecificConditionRecords.Add(SpecificConditionRecord, Before:=x)

                '* Return after adding new specific condition record.
                Return

            End If

        Next

        '* Existing specific condition records are before new specific condition record, so add specific condition record at end.
        Me.moSpecificConditionRecords.Add(SpecificConditionRecord)

    End Sub

    '* <summary>
    '* Returns the number of specific condition records.
    '* </summary>
    '* <value>Number of specific condition records.</value>
    Public ReadOnly Property Count As Integer

        '* Get number of specific condition records.
        Get
            '* Return number of specific condition records.
            Return (Me.moSpecificConditionRecords.Count())

        End Get

    End Property

    '* <summary>
    '* Returns a specific condition record via the specified index.
    '* </summary>
    '* <param name="Index">Index of the specific condition record.</param>
    '* <value>Specific condition record for the specified index.</value>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As SpecificConditionRecord

        '* Get specific condition record.
        Get
            '* Return specific condition record.
            Return (CType(Me.moSpecificConditionRecords(Index), SpecificConditionRecord))

        End Get

    End Property

#End Region

End Class

'* <summary>
'* Specific condition record.
'* </summary>
Public Class SpecificConditionRecord
    '* <summary>
    '* Specific condition record.
    '* </summary>
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status
    Private moEntryTime As TimeReal
    Private moSpecificConditionType As SpecificConditionType

    '* <summary>
    '* Standard constructor.
    '* </summary>
    Public Sub New()

        '* Init member.
        Me.myBuffer = Nothing
        Me.meStatus = Enumerations.Status.Empty

    End Sub

    '* <summary>
    '* Constructor with passed specific condition record data.
    '* </summary>
    '* <param name="Buffer">Specific condition record data.</param>
    Public Sub New(ByVal Buffer As Byte())

        '* Save specific condition record data.
        Me.SetBuffer(Buffer)

    End Sub

    '* <summary>
    '* Return or checks Specific condition record.
    '* </summary>
    '* <value>Specific condition record.</value>
    Public Property Buffer As Byte()

        '* Get Specific condition record data.
        Get
            '* Return Specific condition record data.
            Return (Me.myBuffer)

        End Get

        '* Set Specific condition record data.
        Set(ByVal Value As Byte())

            '* Save Specific condition record data.
            Me.SetBuffer(Value)

        End Set

    End Property

    '* <summary>
    '* Returns the status of the Specific condition record.
    '* </summary>
    '* <value>Status of the Specific condition record.</value>
    Public ReadOnly Property Status As Enumerations.Status

        '* Get status.
        Get
            '* Return status.
            Return (Me.meStatus)

        End Get

    End Property

    '* <summary>
    '* Save Specific condition record data.
    '* </summary>
    '* <param name="Buffer">Specific condition record data.</param>
    Private Sub SetBuffer(ByVal Buffer As Byte())

        '* Check data length.
        If (Buffer.Length = 5) Then

            '* Save Specific condition record data.
            Me.myBuffer = Buffer
            Me.meStatus = Enumerations.Status.Partial

        Else

            '* Init member.
            Me.myBuffer = Nothing
            Me.meStatus = Enumerations.Status.Invalid

        End If

        '* Reset expanded data.
        Me.moEntryTime = Nothing
        Me.moSpecificConditionType = Nothing

    End Sub

    '* <summary>
    '* Expands the specific condition record data.
    '* </summary>
    Private Sub Expand()

        '* Check status.
        If (Me.meStatus = Enumerations.Status.Partial) Then

            '* Entry date/time.
            Me.moEntryTime = New TimeReal(ByteConverter.SubArray(Me.myBuffer, 0, 4))

            '* Specific condition type.
            Me.moSpecificConditionType = New SpecificConditionType(ByteConverter.SubArray(Me.myBuffer, 4, 1))

            '* Set status to expanded.
            Me.meStatus = Enumerations.Status.Expanded

        End If

    End Sub

    '* <summary>
    '* Return the entry date and time of the period.
    '* </summary>
    '* <value>Entry date and time of the period.</value>
    Public ReadOnly Property EntryTime As TimeReal

        '* Get entry date and time of the period.
        Get
            '* Expand specific condition record data.
            Me.Expand()

            '* Return entry date and time of the period.
            Return (Me.moEntryTime)

        End Get

    End Property

    '* <summary>
    '* Return the specific condition type.
    '* </summary>
    '* <value>Specific condition type.</value>
    Public ReadOnly Property SpecificConditionType As SpecificConditionType

        '* Get specific condition type.
        Get
            '* Expand specific condition record data.
            Me.Expand()

            '* Return specific condition type.
            Return (Me.moSpecificConditionType)

        End Get

    End Property

End Class

'* <summary>
'* Access to event/fault record purpose.
'* </summary>
Public Class EventFaultRecordPurpose
    '* <summary>
    '* event/fault record purpose.
    '* </summary>
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status

    '* <summary>
    '* Standard constructor.
    '* </summary>
    Public Sub New()

        '* Init member.
        Me.myBuffer = Nothing
        Me.meStatus = Enumerations.Status.Empty

    End Sub

    '* <summary>
    '* Constructor with passed event/fault record purpose data.
    '* </summary>
    '* <param name="Buffer">event/fault record purpose data.</param>
    Public Sub New(ByVal Buffer As Byte())

        '* Save event/fault record purpose data.
        Me.SetBuffer(Buffer)

    End Sub

    '* <summary>
    '* Return or checks event/fault record purpose data.
    '* </summary>
    '* <value>event/fault record purpose data.</value>
    Public Property Buffer As Byte()

        '* Get event/fault record purpose data.
        Get
            '* Return event/fault record purpose data.
            Return (Me.myBuffer)

        End Get

        '* Set event/fault record purpose data.
        Set(ByVal Value As Byte())

            '* Save event/fault record purpose data.
            Me.SetBuffer(Value)

        End Set

    End Property

    '* <summary>
    '* Returns the status of the event/fault record purpose record.
    '* </summary>
    '* <value>Status of the event/fault record purpose data.</value>
    Public ReadOnly Property Status As Enumerations.Status

        '* Get status.
        Get
            '* Return status.
            Return (Me.meStatus)

        End Get

    End Property

    '* <summary>
    '* Save event/fault record purpose data.
    '* </summary>
    '* <param name="Buffer">event/fault record purpose data.</param>
    Private Sub SetBuffer(ByVal Buffer As Byte())

        '* Check data length.
        If (Buffer.Length = 1) Then

            '* Save event/fault record purpose data.
            Me.myBuffer = Buffer
            Me.meStatus = Enumerations.Status.Partial

        Else

            '* Init member.
            Me.myBuffer = Nothing
            Me.meStatus = Enumerations.Status.Invalid

        End If

    End Sub

    '* <summary>
    '* Returns the value of event/fault record purpose data as integer.
    '* </summary>
    '* <returns>Value of event/fault record purpose data as integer.</returns>
    Public Function ToInt32() As Integer

        '* Check status.
        If (Me.meStatus > Enumerations.Status.Empty) Then

            '* Value of event/fault record purpose from data.
            Return (Me.myBuffer(0))

        Else

            '* Return invalid value of event/fault record purpose.
            Return (0)

        End If

    End Function

    '* <summary>
    '* Returns the event/fault record purpose as string.
    '* </summary>
    '* <returns>Event/fault record purpose as string.</returns>
    Public Overrides Function ToString() As String

        '* Check status.
        If (Me.meStatus > Enumerations.Status.Empty) Then

            '* Value of event/fault record purpose.
            Dim Value As Byte = Me.myBuffer(0)
            Select Case (Value)

                '* event/fault record purpose value 0 - 7.
                Case 0 To 7
                    Return (Definitions.foStrings.GetString("EventFaultPurpose_" & Me.myBuffer(0).ToString("X2")))

                '* event/fault record purpose value 128 - 255.
                Case 128 To 255
                    Return (Definitions.foStrings.GetString("EventFaultPurpose_FF", New String() {Me.myBuffer(0).ToString("X2")}))

                '* event/fault record purpose value else 8 - 127.
                Case Else
                    Return (Definitions.foStrings.GetString("EventFaultPurpose_Else"))

            End Select

        Else

            '* Return invalid event/fault record purpose.
            Return (Nothing)

        End If

    End Function

    '* <summary>
    '* Returns the event/fault record purpose as string with Language.
    '* </summary>
    '* <param name="Language">Language to convert event/fault record purpose.</param>
    '* <returns>Event/fault record purpose as string with Language.</returns>
    Public Overloads Function ToString(ByVal Language As String) As String

        '* Store current default language for strings.
        Dim strLanguage As String = Definitions.foStrings.Language

        '* Use passed language for this conversion.
        Definitions.foStrings.Language = Language

        '* Get event/fault record purpose.
        Dim strEventFaultRecordPurpose As String = Me.ToString()

        '* Restore default language for strings.
        Definitions.foStrings.Language = strLanguage

        '* Return event/fault record purpose.
        Return (strEventFaultRecordPurpose)

    End Function

End Class

'* <summary>
'* Access to similar events number.
'* </summary>
Public Class SimilarEventsNumber
    '* <summary>
    '* similar events number.
    '* </summary>
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status

    '* <summary>
    '* Standard constructor.
    '* </summary>
    Public Sub New()

        '* Init member.
        Me.myBuffer = Nothing
        Me.meStatus = Enumerations.Status.Empty

    End Sub

    '* <summary>
    '* Constructor with passed similar events number data.
    '* </summary>
    '* <param name="Buffer">similar events number data.</param>
    Public Sub New(ByVal Buffer As Byte())

        '* Save similar events number data.
        Me.SetBuffer(Buffer)

    End Sub

    '* <summary>
    '* Return or checks similar events number data.
    '* </summary>
    '* <value>similar events number data.</value>
    Public Property Buffer As Byte()

        '* Get similar events number data.
        Get
            '* Return similar events number data.
            Return (Me.myBuffer)

        End Get

        '* Set similar events number data.
        Set(ByVal Value As Byte())

            '* Save similar events number data.
            Me.SetBuffer(Value)

        End Set

    End Property

    '* <summary>
    '* Returns the status of the similar events number record.
    '* </summary>
    '* <value>Status of the similar events number data.</value>
    Public ReadOnly Property Status As Enumerations.Status

        '* Get status.
        Get
            '* Return status.
            Return (Me.meStatus)

        End Get

    End Property

    '* <summary>
    '* Save similar events number data.
    '* </summary>
    '* <param name="Buffer">similar events number data.</param>
    Private Sub SetBuffer(ByVal Buffer As Byte())

        '* Check data length.
        If (Buffer.Length = 1) Then

            '* Save similar events number data.
            Me.myBuffer = Buffer
            Me.meStatus = Enumerations.Status.Partial

        Else

            '* Init member.
            Me.myBuffer = Nothing
            Me.meStatus = Enumerations.Status.Invalid

        End If

    End Sub

    '* <summary>
    '* Returns the value of similar events number data as integer.
    '* </summary>
    '* <returns>Value of similar events number data as integer.</returns>
    Public Function ToInt32() As Integer

        '* Check status.
        If (Me.meStatus > Enumerations.Status.Empty) Then

            '* Value of similar events number from data.
            Return (Me.myBuffer(0))

        Else

            '* Return invalid value of similar events number .
            Return (0)

        End If

    End Function

End Class

'* <summary>
'* Access to manufacturer specific event/fault data.
'* </summary>
Public Class ManufacturerSpecificEventFaultData
    '* <summary>
    '* manufacturer specific event/fault data.
    '* </summary>
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status
    Private moManufacturerCode As ManufacturerCode
    Private moManufacturerSpecificErrorCode As String

    '* <summary>
    '* Standard constructor.
    '* </summary>
    Public Sub New()

        '* Init member.
        Me.myBuffer = Nothing
        Me.meStatus = Enumerations.Status.Empty

    End Sub

    '* <summary>
    '* Constructor with passed manufacturer specific event/fault data.
    '* </summary>
    '* <param name="Buffer">manufacturer specific event/fault data.</param>
    Public Sub New(ByVal Buffer As Byte())

        '* Save manufacturer specific event/fault data.
        Me.SetBuffer(Buffer)

    End Sub

    '* <summary>
    '* Return or checks manufacturer specific event/fault data.
    '* </summary>
    '* <value>manufacturer specific event/fault data.</value>
    Public Property Buffer As Byte()

        '* Get manufacturer specific event/fault data.
        Get
            '* Return manufacturer specific event/fault data.
            Return (Me.myBuffer)

        End Get

        '* Set manufacturer specific event/fault data.
        Set(ByVal Value As Byte())

            '* Save manufacturer specific event/fault data.
            Me.SetBuffer(Value)

        End Set

    End Property

    '* <summary>
    '* Returns the status of the manufacturer specific event/fault data record.
    '* </summary>
    '* <value>Status of the manufacturer specific event/fault data.</value>
    Public ReadOnly Property Status As Enumerations.Status

        '* Get status.
        Get
            '* Return status.
            Return (Me.meStatus)

        End Get

    End Property


    '* <summary>
    '* Save manufacturer specific event/fault data.
    '* </summary>
    '* <param name="Buffer">manufacturer specific event/fault data.</param>
    Private Sub SetBuffer(ByVal Buffer As Byte())

        '* Check data length.
        If (Buffer.Length = 4) Then

            '* Save manufacturer specific event/fault data.
            Me.myBuffer = Buffer
            Me.meStatus = Enumerations.Status.Partial

        Else

            '* Init member.
            Me.myBuffer = Nothing
            Me.meStatus = Enumerations.Status.Invalid

        End If

        '* Reset expanded data.
        Me.moManufacturerCode = Nothing
        Me.moManufacturerSpecificErrorCode = Nothing

    End Sub

    '* <summary>
    '* Expands the manufacturer specific event/fault data.
    '* </summary>
    Private Sub Expand()

        '* Check status.
        If (Me.meStatus = Enumerations.Status.Partial) Then

            '* Manufacturer code.
            Me.moManufacturerCode = New ManufacturerCode(ByteConverter.SubArray(Me.myBuffer, 0, 1))

            '* Manufacturer specific error code as string.
            Me.moManufacturerSpecificErrorCode = ByteConverter.ToString(ByteConverter.SubArray(Me.myBuffer, 1, 3))

            '* Set status to expanded.
            Me.meStatus = Enumerations.Status.Expanded

        End If

    End Sub

    '* <summary>
    '* Return manufacturer code.
    '* </summary>
    '* <value>Manufacturer code.</value>
    Public ReadOnly Property ManufacturerCode As ManufacturerCode

        '* Get manufacturer code.
        Get
            '* Expand manufacturer specific event/fault data.
            Me.Expand()

            '* Return manufacturer code.
            Return (Me.moManufacturerCode)

        End Get

    End Property

    '* <summary>
    '* Return manufacturer specific error code as string.
    '* </summary>
    '* <value>Manufacturer specific error code as string.</value>
    Public ReadOnly Property ManufacturerSpecificErrorCode As String

        '* Get manufacturer specific error code as string.
        Get
            '* Expand manufacturer specific event/fault data.
            Me.Expand()

            '* Return manufacturer specific error code as string.
            Return (Me.moManufacturerSpecificErrorCode)

        End Get

    End Property

End Class

'* <summary>
'* Access to overspeed number.
'* </summary>
Public Class OverspeedNumber
    '* <summary>
    '* overspeed number.
    '* </summary>
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status

    '* <summary>
    '* Standard constructor.
    '* </summary>
    Public Sub New()

        '* Init member.
        Me.myBuffer = Nothing
        Me.meStatus = Enumerations.Status.Empty

    End Sub

    '* <summary>
    '* Constructor with passed overspeed number data.
    '* </summary>
    '* <param name="Buffer">overspeed number data.</param>
    Public Sub New(ByVal Buffer As Byte())

        '* Save overspeed number data.
        Me.SetBuffer(Buffer)

    End Sub

    '* <summary>
    '* Return or checks overspeed number data.
    '* </summary>
    '* <value>overspeed number data.</value>
    Public Property Buffer As Byte()

        '* Get overspeed number data.
        Get
            '* Return overspeed number data.
            Return (Me.myBuffer)

        End Get

        '* Set overspeed number data.
        Set(ByVal Value As Byte())

            '* Save overspeed number data.
            Me.SetBuffer(Value)

        End Set

    End Property

    '* <summary>
    '* Returns the status of the overspeed number record.
    '* </summary>
    '* <value>Status of the overspeed number data.</value>
    Public ReadOnly Property Status As Enumerations.Status

        '* Get status.
        Get
            '* Return status.
            Return (Me.meStatus)

        End Get

    End Property


    '* <summary>
    '* Save overspeed number data.
    '* </summary>
    '* <param name="Buffer">overspeed number data.</param>
    Private Sub SetBuffer(ByVal Buffer As Byte())

        '* Check data length.
        If (Buffer.Length = 1) Then

            '* Save overspeed number data.
            Me.myBuffer = Buffer
            Me.meStatus = Enumerations.Status.Partial

        Else

            '* Init member.
            Me.myBuffer = Nothing
            Me.meStatus = Enumerations.Status.Invalid

        End If

    End Sub

    '* <summary>
    '* Returns the value of overspeed number data as integer.
    '* </summary>
    '* <returns>Value of overspeed number data as integer.</returns>
    Public Function ToInt32() As Integer

        '* Check status.
        If (Me.meStatus > Enumerations.Status.Empty) Then

            '* Value of overspeed number from data.
            Return (Me.myBuffer(0))

        Else

            '* Return invalid value of overspeed number .
            Return (0)

        End If

    End Function


End Class

'* <summary>
'* Access to D1/D2 status.
'* </summary>
Public Class D1D2Status
    '* <summary>
    '* D1/D2 status.
    '* </summary>
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status

    '* <summary>
    '* Standard constructor.
    '* </summary>
    Public Sub New()

        '* Init member.
        Me.myBuffer = Nothing
        Me.meStatus = Enumerations.Status.Empty

    End Sub

    '* <summary>
    '* Constructor with passed D1/D2 status data.
    '* </summary>
    '* <param name="Buffer">D1/D2 status data.</param>
    Public Sub New(ByVal Buffer As Byte())

        '* Save D1/D2 status data.
        Me.SetBuffer(Buffer)

    End Sub

    '* <summary>
    '* Return or checks D1/D2 status data.
    '* </summary>
    '* <value>D1/D2 status data.</value>
    Public Property Buffer As Byte()

        '* Get D1/D2 status data.
        Get
            '* Return D1/D2 status data.
            Return (Me.myBuffer)

        End Get

        '* Set D1/D2 status data.
        Set(ByVal Value As Byte())

            '* Save D1/D2 status data.
            Me.SetBuffer(Value)

        End Set

    End Property

    '* <summary>
    '* Returns the status of the D1/D2 status record.
    '* </summary>
    '* <value>Status of the D1/D2 status data.</value>
    Public ReadOnly Property Status As Enumerations.Status

        '* Get status.
        Get
            '* Return status.
            Return (Me.meStatus)

        End Get

    End Property

    '* <summary>
    '* Save D1/D2 status data.
    '* </summary>
    '* <param name="Buffer">D1/D2 status data.</param>
    Private Sub SetBuffer(ByVal Buffer As Byte())

        '* Check data length.
        If (Buffer.Length = 1) Then

            '* Save D1/D2 status data.
            Me.myBuffer = Buffer
            Me.meStatus = Enumerations.Status.Partial

        Else

            '* Init member.
            Me.myBuffer = Nothing
            Me.meStatus = Enumerations.Status.Invalid

        End If

    End Sub

    '* <summary>
    '* Returns the value of D1/D2 status data as integer.
    '* </summary>
    '* <returns>Value of D1/D2 status data as integer.</returns>
    Public Function ToInt32() As Integer

        '* Check status.
        If (Me.meStatus > Enumerations.Status.Empty) Then

            '* Value of D1/D2 status from data.
            Return (ByteConverter.ToInt32(Me.myBuffer))

        Else

            '* Return invalid value of D1/D2 status.
            Return (0)

        End If

    End Function

    Public ReadOnly Property InputChannel As InputChannel

        Get
            '* Check status.
            If (Me.Status > Enumerations.Status.Empty) Then

                '* Return input channel.
                Return (New InputChannel(Me.myBuffer))

            Else

                '* Return nothing.
                Return (Nothing)

            End If

        End Get

    End Property

    Public ReadOnly Property SignalState As SignalState

        Get
            '* Check status.
            If (Me.Status > Enumerations.Status.Empty) Then

                '* Return Signal state.
                Return (New SignalState(Me.myBuffer))

            Else

                '* Return nothing.
                Return (Nothing)

            End If

        End Get

    End Property

End Class

'* <summary>
'* Access to input channel.
'* </summary>
Public Class InputChannel
    '* <summary>
    '* input channel.
    '* </summary>
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status

    '* <summary>
    '* Standard constructor.
    '* </summary>
    Public Sub New()

        '* Init member.
        Me.myBuffer = Nothing
        Me.meStatus = Enumerations.Status.Empty

    End Sub

    '* <summary>
    '* Constructor with passed input channel data.
    '* </summary>
    '* <param name="Buffer">input channel data.</param>
    Public Sub New(ByVal Buffer As Byte())

        '* Save input channel data.
        Me.SetBuffer(Buffer)

    End Sub

    '* <summary>
    '* Return or checks input channel data.
    '* </summary>
    '* <value>input channel data.</value>
    Public Property Buffer As Byte()

        '* Get input channel data.
        Get
            '* Return input channel data.
            Return (Me.myBuffer)

        End Get

        '* Set input channel data.
        Set(ByVal Value As Byte())

            '* Save input channel data.
            Me.SetBuffer(Value)

        End Set

    End Property

    '* <summary>
    '* Returns the status of the input channel record.
    '* </summary>
    '* <value>Status of the input channel data.</value>
    Public ReadOnly Property Status As Enumerations.Status

        '* Get status.
        Get
            '* Return status.
            Return (Me.meStatus)

        End Get

    End Property

    '* <summary>
    '* Save input channel data.
    '* </summary>
    '* <param name="Buffer">input channel data.</param>
    Private Sub SetBuffer(ByVal Buffer As Byte())

        '* Check data length.
        If (Buffer.Length = 1) Then

            '* Save input channel data.
            Me.myBuffer = Buffer
            Me.meStatus = Enumerations.Status.Partial

        Else

            '* Init member.
            Me.myBuffer = Nothing
            Me.meStatus = Enumerations.Status.Invalid

        End If

    End Sub

    '* <summary>
    '* Returns the value of input channel data as integer.
    '* </summary>
    '* <returns>Value of input channel data as integer.</returns>
    Public Function ToInt32() As Integer

        '* Check status.
        If (Me.meStatus > Enumerations.Status.Empty) Then

            '* Value of input channel from data.
            Return (ByteConverter.ToInt32(Me.myBuffer) \ &H10)

        Else

            '* Return invalid value of input channel .
            Return (0)

        End If

    End Function

    '* <summary>
    '* Returns the input channel as string.
    '* </summary>
    '* <returns>Input channel as string.</returns>
    Public Overrides Function ToString() As String

        '* Check status.
        If (Me.meStatus > Enumerations.Status.Empty) Then

            '* Value of input channel.
            Dim Value As Integer = Me.ToInt32()
            Select Case (Value)

                '* input channel value 0,1.
                Case 0 To 1
                    Return (Definitions.foStrings.GetString("InputChannel_" & Value.ToString("X2")))

                '* input channel value else (2 to 15).
                Case Else
                    Return (Definitions.foStrings.GetString("InputChannel_Else"))

            End Select

        Else

            '* Return invalid input channel.
            Return (Nothing)

        End If

    End Function

    '* <summary>
    '* Returns the input channel as string with Language.
    '* </summary>
    '* <param name="Language">Language to convert input channel.</param>
    '* <returns>Input channel as string with Language.</returns>
    Public Overloads Function ToString(ByVal Language As String) As String

        '* Store current default language for strings.
        Dim strLanguage As String = Definitions.foStrings.Language

        '* Use passed language for this conversion.
        Definitions.foStrings.Language = Language

        '* Get input channel.
        Dim strSignalState As String = Me.ToString()

        '* Restore default language for strings.
        Definitions.foStrings.Language = strLanguage

        '* Return input channel.
        Return (strSignalState)

    End Function

End Class

'* <summary>
'* Access to signal state.
'* </summary>
Public Class SignalState
    '* <summary>
    '* signal state.
    '* </summary>
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status

    '* <summary>
    '* Standard constructor.
    '* </summary>
    Public Sub New()

        '* Init member.
        Me.myBuffer = Nothing
        Me.meStatus = Enumerations.Status.Empty

    End Sub

    '* <summary>
    '* Constructor with passed signal state data.
    '* </summary>
    '* <param name="Buffer">signal state data.</param>
    Public Sub New(ByVal Buffer As Byte())

        '* Save signal state data.
        Me.SetBuffer(Buffer)

    End Sub

    '* <summary>
    '* Return or checks signal state data.
    '* </summary>
    '* <value>signal state data.</value>
    Public Property Buffer As Byte()

        '* Get signal state data.
        Get
            '* Return signal state data.
            Return (Me.myBuffer)

        End Get

        '* Set signal state data.
        Set(ByVal Value As Byte())

            '* Save signal state data.
            Me.SetBuffer(Value)

        End Set

    End Property

    '* <summary>
    '* Returns the status of the signal state record.
    '* </summary>
    '* <value>Status of the signal state data.</value>
    Public ReadOnly Property Status As Enumerations.Status

        '* Get status.
        Get
            '* Return status.
            Return (Me.meStatus)

        End Get

    End Property

    '* <summary>
    '* Save signal state data.
    '* </summary>
    '* <param name="Buffer">signal state data.</param>
    Private Sub SetBuffer(ByVal Buffer As Byte())

        '* Check data length.
        If (Buffer.Length = 1) Then

            '* Save signal state data.
            Me.myBuffer = Buffer
            Me.meStatus = Enumerations.Status.Partial

        Else

            '* Init member.
            Me.myBuffer = Nothing
            Me.meStatus = Enumerations.Status.Invalid

        End If

    End Sub

    '* <summary>
    '* Returns the value of signal state data as integer.
    '* </summary>
    '* <returns>Value of signal state data as integer.</returns>
    Public Function ToInt32() As Integer

        '* Check status.
        If (Me.meStatus > Enumerations.Status.Empty) Then

            '* Value of signal state from data.
            Return (ByteConverter.ToInt32(Me.myBuffer) And &HF)

        Else

            '* Return invalid value of signal state.
            Return (0)

        End If

    End Function

    '* <summary>
    '* Returns the signal state as string.
    '* </summary>
    '* <returns>signal state as string.</returns>
    Public Overrides Function ToString() As String

        '* Check status.
        If (Me.meStatus > Enumerations.Status.Empty) Then

            '* Value of signal state.
            Dim Value As Integer = Me.ToInt32()
            Select Case (Value)

                '* signal state value 0,1.
                Case 0 To 1
                    Return (Definitions.foStrings.GetString("SignalState_" & Value.ToString("X2")))

                '* signal state value else (2 to 15).
                Case Else
                    Return (Definitions.foStrings.GetString("SignalState_Else"))

            End Select

        Else

            '* Return invalid signal state.
            Return (Nothing)

        End If

    End Function

    '* <summary>
    '* Returns the signal state as string with Language.
    '* </summary>
    '* <param name="Language">Language to convert signal state.</param>
    '* <returns>Signal state as string with Language.</returns>
    Public Overloads Function ToString(ByVal Language As String) As String

        '* Store current default language for strings.
        Dim strLanguage As String = Definitions.foStrings.Language

        '* Use passed language for this conversion.
        Definitions.foStrings.Language = Language

        '* Get signal state.
        Dim strSignalState As String = Me.ToString()

        '* Restore default language for strings.
        Definitions.foStrings.Language = strLanguage

        '* Return signal state.
        Return (strSignalState)

    End Function

End Class

Public Class TachographCard
    Inherits Card

#Region "Konstruktor"

    '* <summary>
    '* Standard constructor.
    '* </summary>
    Public Sub New()

        '* Call base constructor.
        MyBase.New()

    End Sub

#End Region


End Class
