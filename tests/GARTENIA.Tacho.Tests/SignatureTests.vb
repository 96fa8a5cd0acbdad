Imports System.Numerics
Imports System.Security.Cryptography
Imports BcParameters = Org.BouncyCastle.Crypto.Parameters

''' <summary>
''' Signature checks: the first-generation key recovery (ISO 9796-2), the second-generation
''' certificate verification (ECDSA), and the status a signed record ends in after Check.
''' Signatures under the European roots cannot be made here, so the tests sign with their own keys.
''' </summary>
Public Class SignatureTests

  ' The second-generation European root certificate held in CardFiles.vb; it is signed by itself.
  Private Const RootCertificate As String = "7F2181C97F4E81825F2901004208FD45432001FFFF015F4C07FF534D5244540D7F494E06092B240303020801010786410408C04E3926C8DE85544240CDE40DAB70D2B47E0F83762522D7B0B8543B9B29DC80E5C67B82A62D55E3483AB4B00A24C2A2566C3786797A1A052822AB4BF1F2925F2008FD45432001FFFF015F25045B21B0005F24049B8FAE805F374065C62AC13DED147FA8D1D11A8F5BF2CF9E95DB1B43D253B48B615B2FE70B3FD82AA8D33D27F0F4D7367C04903BBBE6375B643A19C5B83D19FC7485DB476C7067"

  ' One block of a card download: tag, ID (0 data, 1 signature, 2 data and 3 signature of the
  ' second generation), length, data.
  Private Shared Function CardBlock(ByVal Tag As Integer, ByVal Id As Byte, ByVal Data As Byte()) As Byte()
    Return Join(BigEndian(Tag, 2), {Id}, BigEndian(Data.Length, 2), Data)
  End Function

  Private Shared Function NewBrainpoolP256r1Key() As Org.BouncyCastle.Crypto.AsymmetricCipherKeyPair
    Dim oCurve = Org.BouncyCastle.Asn1.X9.ECNamedCurveTable.GetByName("brainpoolP256r1")
    Dim oGenerator As New Org.BouncyCastle.Crypto.Generators.ECKeyPairGenerator()
    oGenerator.Init(New BcParameters.ECKeyGenerationParameters(New BcParameters.ECDomainParameters(oCurve.Curve, oCurve.G, oCurve.N, oCurve.H),
                                                             New Org.BouncyCastle.Security.SecureRandom()))
    Return oGenerator.GenerateKeyPair()
  End Function

  ' r | s of an ECDSA signature over SHA-256, 32 bytes each.
  Private Shared Function SignP256(ByVal Signer As Org.BouncyCastle.Crypto.AsymmetricCipherKeyPair, ByVal Data As Byte()) As Byte()
    Dim oSigner As New Org.BouncyCastle.Crypto.Signers.ECDsaSigner()
    oSigner.Init(True, Signer.Private)
    Dim aRS = oSigner.GenerateSignature(SHA256.HashData(Data))
    Return Join(Org.BouncyCastle.Utilities.BigIntegers.AsUnsignedByteArray(32, aRS(0)),
                Org.BouncyCastle.Utilities.BigIntegers.AsUnsignedByteArray(32, aRS(1)))
  End Function

  ' A 204-byte certificate for Key, laid out as the European root, signed with Signer.
  Private Shared Function CertificateP256(ByVal Key As Org.BouncyCastle.Crypto.AsymmetricCipherKeyPair, ByVal Signer As Org.BouncyCastle.Crypto.AsymmetricCipherKeyPair,
                                         ByVal Car As String, ByVal Chr As String) As Byte()
    Dim oPoint = CType(Key.Public, BcParameters.ECPublicKeyParameters).Q.Normalize()
    Dim aBody As Byte() = Join(Hex("7F 4E 81 82 5F 29 01 00 42 08"), Hex(Car), Hex("5F 4C 07 FF 53 4D 52 44 54 0D"),
                               Hex("7F 49 4E 06 09 2B 24 03 03 02 08 01 01 07 86 41 04"),
                               oPoint.AffineXCoord.GetEncoded(), oPoint.AffineYCoord.GetEncoded(),
                               Hex("5F 20 08"), Hex(Chr), Hex("5F 25 04 5B 21 B0 00 5F 24 04 9B 8F AE 80"))
    Return Join(Hex("7F 21 81 C9"), aBody, Hex("5F 37 40"), SignP256(Signer, aBody))
  End Function

  <Fact>
  Public Sub GetKeyRecoversTheKeyFromACertificateSignedWithTheCaKey()
    Using oRsa As RSA = RSA.Create(1024)
      Dim oKey As RSAParameters = oRsa.ExportParameters(True)
      Dim aCar As Byte() = Hex("FD 45 43 20 00 FF FF 01")
      ' The CA key as GetKey reads it: key reference, 128-byte modulus, 8-byte exponent.
      Dim sCaKey As String = ByteConverter.ToHex(Join(aCar, oKey.Modulus, Fill(8 - oKey.Exponent.Length), oKey.Exponent))
      ' Certificate content C: CPI, CAR, CHA, EOV, CHR, then the certified key (modulus, exponent).
      Dim aContent As Byte() = Join(Hex("01"), aCar, Hex("FF 53 4D 52 44 54 0D"), Hex("5B 21 B0 00"),
                                    Hex("00 0D 00 00 12 34 56 78"), Fill(128, &HA5), BigEndian(65537, 8))
      ' Sr = (6A | Cr' | SHA-1(C) | BC) ^ d mod n; the certificate is Sr | Cn' | CAR.
      Dim aBlock As Byte() = Join(Hex("6A"), aContent.Take(106).ToArray(), SHA1.HashData(aContent), Hex("BC"))
      Dim aSr As Byte() = BigInteger.ModPow(New BigInteger(aBlock, True, True), New BigInteger(oKey.D, True, True),
                                            New BigInteger(oKey.Modulus, True, True)).ToByteArray(True, True)
      Dim aCertificate As Byte() = Join(Fill(128 - aSr.Length), aSr, aContent.Skip(106).ToArray(), aCar)

      Assert.Equal(ByteConverter.ToHex(aContent.Skip(20).ToArray()), New Certificate(aCertificate).GetKey(sCaKey))
      aCertificate(150) = aCertificate(150) Xor CByte(1)
      Assert.Null(New Certificate(aCertificate).GetKey(sCaKey))
    End Using
  End Sub

  <Fact>
  Public Sub RootCertificateVerifiesItselfAndAChangedCopyDoesNot()
    Dim aRoot As Byte() = ByteConverter.FromHex(RootCertificate)
    Dim oVu As New VU2(aRoot)
    Dim oRoot As ECCertificate = oVu.ParseECCertifikat()
    Assert.Equal("FD45432001FFFF01", oRoot.sHolderRef)
    Assert.True(oRoot.Valid)
    Assert.True(oVu.VerifySignature(oRoot, oRoot.Signature, oRoot.SignData))

    aRoot(20) = aRoot(20) Xor CByte(1)   ' a byte of the CAR
    Dim oChanged As ECCertificate = New VU2(aRoot).ParseECCertifikat()
    Assert.False(oVu.VerifySignature(oChanged, oChanged.Signature, oChanged.SignData))
  End Sub

  <Fact>
  Public Sub CertificateOnBrainpoolP384r1Verifies()
    Dim oCurve = Org.BouncyCastle.Asn1.X9.ECNamedCurveTable.GetByName("brainpoolP384r1")
    Dim oDomain As New BcParameters.ECDomainParameters(oCurve.Curve, oCurve.G, oCurve.N, oCurve.H)
    Dim oGenerator As New Org.BouncyCastle.Crypto.Generators.ECKeyPairGenerator()
    oGenerator.Init(New BcParameters.ECKeyGenerationParameters(oDomain, New Org.BouncyCastle.Security.SecureRandom()))
    Dim oPair = oGenerator.GenerateKeyPair()
    Dim oPoint = CType(oPair.Public, BcParameters.ECPublicKeyParameters).Q.Normalize()

    ' Body: profile, CAR, CHA, public key (OID 1.3.36.3.3.2.8.1.1.11 and point 04|X|Y), CHR, dates.
    Dim aSigned As Byte() = Join(Hex("7F 4E 81 A2 5F 29 01 00 42 08 FD 45 43 20 01 FF FF 01 5F 4C 07 FF 53 4D 52 44 54 0D"),
                                 Hex("7F 49 6E 06 09 2B 24 03 03 02 08 01 01 0B 86 61 04"),
                                 oPoint.AffineXCoord.GetEncoded(), oPoint.AffineYCoord.GetEncoded(),
                                 Hex("5F 20 08 0D 00 00 00 00 00 00 01 5F 25 04 5B 21 B0 00 5F 24 04 9B 8F AE 80"))
    Dim oSigner As New Org.BouncyCastle.Crypto.Signers.ECDsaSigner()
    oSigner.Init(True, oPair.Private)
    Dim aRS = oSigner.GenerateSignature(SHA384.HashData(aSigned))
    Dim aSignature As Byte() = Join(Org.BouncyCastle.Utilities.BigIntegers.AsUnsignedByteArray(48, aRS(0)),
                                    Org.BouncyCastle.Utilities.BigIntegers.AsUnsignedByteArray(48, aRS(1)))
    Dim oVu As New VU2(Join(Hex("7F 21 82 01 09"), aSigned, Hex("5F 37 60"), aSignature))

    Dim oCertificate As ECCertificate = oVu.ParseECCertifikat()
    Assert.Equal(ByteConverter.ToHex(aSigned), oCertificate.SignData)
    Assert.True(oVu.VerifySignature(oCertificate, oCertificate.Signature, oCertificate.SignData))
  End Sub

  <Fact>
  Public Sub CardFileWithCertificatesThatDoNotVerifyEndsInVerifyError()
    Dim aIcc As Byte() = CardBlock(&H2, 0, Join(Hex("01"), Fill(24, &H11)))
    ' First generation: 194-byte certificates that the European root did not sign.
    Dim oCard As New Card(Join(aIcc, CardBlock(&H2, 1, Fill(128, &H5A)),
                               CardBlock(&HC108, 0, Fill(194, &H33)), CardBlock(&HC100, 0, Fill(194, &H44))))
    oCard.CardIccIdentification.Check(oCard.MemberStateCertificate, oCard.CardCertificate)
    Assert.Equal(Enumerations.Status.VerifyError, oCard.CardIccIdentification.Status)

    ' Second generation: the root as member-state and card certificate passes the chain, but
    ' the root did not sign the file.
    Dim aRoot As Byte() = ByteConverter.FromHex(RootCertificate)
    oCard = New Card(Join(CardBlock(&H2, 2, Join(Hex("01"), Fill(24, &H11))), CardBlock(&H2, 3, Fill(64, &H5A)),
                          CardBlock(&HC108, 2, aRoot), CardBlock(&HC101, 2, aRoot)))
    oCard.CardIccIdentification.Check(oCard.ECCMemberStateCertificate, oCard.ECCCardCertificate)
    Assert.Equal(Enumerations.Status.VerifyError, oCard.CardIccIdentification.Status)

    oCard = New Card(Join(aIcc, CardBlock(&HC108, 0, Fill(194, &H33)), CardBlock(&HC100, 0, Fill(194, &H44))))
    oCard.CardIccIdentification.Check(oCard.MemberStateCertificate, oCard.CardCertificate)
    Assert.Equal(Enumerations.Status.NoSignature, oCard.CardIccIdentification.Status)
  End Sub

  <Fact>
  Public Sub OverviewWithCertificatesThatDoNotVerifyEndsInSignCheckError()
    ' TREP 01: member-state and VU certificates, VIN, registration, current time, downloadable
    ' period, card slots, download activity, no company locks, no controls, signature.
    Dim aData As Byte() = Join(Hex("76 01"), Fill(194, &H33), Fill(194, &H44), Text("WDB00000000000001", 17),
                               Join(Hex("0D"), Text("B-XY 123", 14)), Hex("5F 5E 10 00"),
                               Hex("5F 00 00 00 5F 5E 10 00"), Hex("00"), Fill(58), Hex("00"), Hex("00"))
    Dim oOverview As New Overview(Join(aData, Fill(128, &H5A))) With {.TrepID = DigitalTREP.TrepID_Overview}
    oOverview.Check(oOverview.MemberStateCertificate, oOverview.VUCertivicate)
    Assert.Equal(Enumerations.Status.SignCheckError, oOverview.Status)

    oOverview = New Overview(aData) With {.TrepID = DigitalTREP.TrepID_Overview}
    oOverview.Check(oOverview.MemberStateCertificate, oOverview.VUCertivicate)
    Assert.Equal(Enumerations.Status.NotCheckable, oOverview.Status)
  End Sub

  <Fact>
  Public Sub CardChainNotIssuedByTheRootDoesNotVerify()
    ' A member-state key that certifies itself and the card key, and data the card key signed:
    ' every link holds but the first, so the chain stops at the root.
    Dim oMemberState = NewBrainpoolP256r1Key()
    Dim oCardKey = NewBrainpoolP256r1Key()
    Dim aMemberState As Byte() = CertificateP256(oMemberState, oMemberState, "FD45432001FFFF01", "0D00000000000001")
    Dim aCard As Byte() = CertificateP256(oCardKey, oMemberState, "0D00000000000001", "0D00000000000002")
    Dim aData As Byte() = Join(Hex("01"), Fill(24, &H11))
    Dim oSignature As New ECCSignature(SignP256(oCardKey, aData))
    Assert.False(oSignature.CheckCard(aData, New Certificate(aMemberState), New Certificate(aCard)))
  End Sub

  <Fact>
  Public Sub SecondGenerationBlocksWithoutTheirTrepIdAreCheckedAsSecondGeneration()
    ' Each block is shorter than a first-generation signature, and its signature is not the
    ' certificates', so the second-generation check ends it in its own failed state.
    Dim aSignature As Byte() = Join(Hex("08 00 40 00 01"), Fill(64, &H5A))
    ' Detailed speed with no speed blocks.
    Dim oSpeed As New DetailedSpeed(Join(Hex("76 24 12 00 40 00 00"), aSignature))
    oSpeed.Check(Nothing, Nothing)
    Assert.Equal(Enumerations.Status.CheckFailed, oSpeed.Status)
    ' One day's record arrays, read from the start of the buffer: date, odometer, then empty
    ' card, activity, place, GNSS and specific-condition arrays.
    Dim oDay As New Activity(Join(Hex("06 00 04 00 01 5F 5E 10 00 05 00 03 00 01 00 0F A0"),
                                  Hex("0D 00 83 00 00 01 00 02 00 00 1C 00 28 00 00 16 00 3B 00 00 09 00 05 00 00"), aSignature))
    oDay.Check(Nothing, Nothing)
    Assert.Equal(Enumerations.Status.Signature_Error, oDay.Status)
    ' Events and faults: empty fault, event, over-speeding and time-adjustment arrays.
    Dim oEvents As New EventsAndFaults(Join(Hex("18 00 5A 00 00 15 00 5B 00 00 1A 00 09 00 00 1B 00 20 00 00 1E 00 63 00 00"), aSignature))
    oEvents.Check(Nothing, Nothing)
    Assert.Equal(Enumerations.Status.Check_ErrorSignatureInvalid, oEvents.Status)
  End Sub

End Class
