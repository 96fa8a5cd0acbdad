' Holds one byte buffer, given to the constructor, and runs scans over it. The scans find TREP
' markers (the byte 0x76 followed by a TREP id), read record arrays and parse an ECC certificate.
' A record array starts with a type byte, a two-byte record size and a two-byte record count.
' ParseECCertifikat walks the certificate's tag-length-value items into an ECCertificate, keeping
' the signed body bytes and a validity flag based on today's date. VerifySignature then turns that
' certificate's domain parameters into an object identifier, splits its public point into X and Y,
' and checks an ECDSA signature through BouncyCastle. The record helpers return offsets, so a
' caller can step from one array to the next.
Option Explicit On
Option Strict On

Imports System.Text
Imports GARTENIA.RSADecrypt
Imports GARTENIA.Common
Imports GARTENIA.Strings

Public Class VU2
	Private myBuffer() As Byte

	Private moCertificate As ECCertificate

	Public Sub New(ByVal Buffer() As Byte)
		SetBuffer(Buffer)
	End Sub

	Public ReadOnly Property ECCCertificate() As ECCertificate
		Get
			Return moCertificate
		End Get
	End Property

	Private Sub SetBuffer(ByVal Buffer() As Byte)
		' An empty array leaves myBuffer as Nothing, and every scan below indexes myBuffer
		' directly, so they need a non-empty buffer.
		If Buffer.Length > 0 Then
			myBuffer = Buffer
		Else
			myBuffer = Nothing
		End If
	End Sub

	''' <summary>
	''' Matches 0x76, then the TREP id, then the record type byte, and returns the position of the
	''' record type byte; for example, a match starting at 10 returns 12. 0 means no match.
	''' </summary>
	Public Function FindTrepOffset(ByVal oTrep As Enumerations.DigitalTREP, ByVal oRecordType As Enumerations.RecordType) As Integer
		' The bound Length - 3 keeps i + 2 inside the buffer.
		For i As Integer = 0 To myBuffer.Length - 3
			If myBuffer(i) = &H76 And myBuffer(i + 1) = oTrep And myBuffer(i + 2) = oRecordType Then
				Return i + 2
			End If
		Next
		Return 0
	End Function

	''' <summary>
	''' Returns the position just after the 0x76 and TREP id pair, where that TREP's data begins, or
	''' 0 when the pair is absent.
	''' </summary>
	Public Function FindTrepOffset(ByVal oTrep As Enumerations.DigitalTREP) As Integer
		For i As Integer = 0 To myBuffer.Length - 2
			If myBuffer(i) = &H76 And myBuffer(i + 1) = oTrep Then
				Return i + 2
			End If
		Next
		Return 0
	End Function

	''' <summary>
	''' Unlike the overloads above, it returns the position of the 0x76 byte itself and starts at
	''' iOffset, so a caller can resume past an earlier hit; 0 when nothing is found.
	''' </summary>
	Public Function FindTrepOffset(ByVal oTrep As Enumerations.DigitalTREP, ByVal iOffset As Integer) As Integer
		For i As Integer = iOffset To myBuffer.Length - 2
			If myBuffer(i) = &H76 And myBuffer(i + 1) = oTrep Then
				Return i
			End If
		Next
		Return 0
	End Function

	''' <summary>
	''' Same scan as the iOffset overload of FindTrepOffset, with the TREP id fixed to
	''' TrepID_Activities2.
	''' </summary>
	Public Function FindTrep22Offset(ByVal iOffset As Integer) As Integer
		For i As Integer = iOffset To myBuffer.Length - 2
               If myBuffer(i) = &H76 And myBuffer(i + 1) = Enumerations.DigitalTREP.TrepID_Activities2 Then
                   Return i
               End If
           Next
           Return 0
	End Function

	''' <summary>
	''' Scans byte by byte for known tags and reads each tag's one-byte length. It skips over the
	''' content of leaf items and steps into the 7F21, 7F4E and 7F49 containers. Any exception
	''' yields Nothing instead of a certificate.
	''' </summary>
	Public Function ParseECCertifikat() As ECCertificate
		Dim iLength As Integer = 0
		Dim i As Integer = 0
		Dim iBodyOffset As Integer = 0
		Dim iSignDataLength As Integer = 0
		Dim iObjectIdOffset As Integer = 0
		Dim iPublicPointOffset As Integer = 0
		Dim oEcc As New ECCertificate
		Try
			' Each branch leaves i on the last byte it consumed, and the loop's Next then moves
			' one further. For example, 5F 20 with length 8 moves i to the last of the 8 content
			' bytes, and Next lands on the following tag.
			For i = 0 To myBuffer.Length - 2
				Select Case ByteConverter.ToHex(ByteConverter.SubArray(myBuffer, i, 1))
					Case "7F"
						' For this container, i stops on its length byte, so Next moves into its
						' content and the nested tags get scanned.
						If ByteConverter.ToHex(ByteConverter.SubArray(myBuffer, i + 1, 1)) = "21" Then
							iLength = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i + 2, 1))
							i = i + 2
						End If
						' Body keeps only the content, while iBodyOffset keeps the tag position,
						' which SignData needs later.
						If ByteConverter.ToHex(ByteConverter.SubArray(myBuffer, i + 1, 1)) = "4E" Then
							iLength = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i + 2, 1))
							oEcc.Body = ByteConverter.SubArray(myBuffer, i + 3, iLength)
							iBodyOffset = i
							i = i + 2
						End If
						' Also a container: i stops on the length byte so that its inner items are
						' scanned.
						If ByteConverter.ToHex(ByteConverter.SubArray(myBuffer, i + 1, 1)) = "49" Then
							iLength = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i + 2, 1))
							i = i + 2
						End If
					Case "42" 'CAR Certification Authority Reference
						' Here the length sits one byte after the tag. Length 8 means content at i
						' + 2 to i + 9, then i = i + 9 and Next reaches i + 10.
						iLength = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i + 1, 1))
						oEcc.sAuthorityRef = ByteConverter.ToHex(ByteConverter.SubArray(myBuffer, i + 2, iLength))
						i = i + 1 + iLength
					Case "06" 'Objekt ID
						' Remembers where the object identifier's content begins; the 86 case uses
						' it as the start of DomainParameters.
						iObjectIdOffset = i + 2
						iLength = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i + 1, 1))
						i = i + 1 + iLength
					Case "86" 'Public Point second 64
						' The public point starts after the 86 tag and its length byte; the 5F20
						' case reads up to there.
						iPublicPointOffset = i + 2
						' DomainParameters spans from the object identifier content up to this 86
						' tag, so it relies on the 06 item coming first.
						oEcc.DomainParameters = ByteConverter.ToHex(ByteConverter.SubArray(myBuffer, iObjectIdOffset, i - iObjectIdOffset))
						iLength = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i + 1, 1))
						i = i + 1 + iLength
					Case "5F"
						If ByteConverter.ToHex(ByteConverter.SubArray(myBuffer, i + 1, 1)) = "29" Then 'PROFILE Version
							iLength = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i + 2, 1))
                               oEcc.ProfileID = CUShort(ByteConverter.ToUInt16(ByteConverter.SubArray(myBuffer, i + 3, iLength)))
                               i = i + 2 + iLength
						End If
						If ByteConverter.ToHex(ByteConverter.SubArray(myBuffer, i + 1, 1)) = "4C" Then 'Holder Authorisation
							iLength = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i + 2, 1))
                               oEcc.HolderAuthorisation = ByteConverter.ToHex(ByteConverter.SubArray(myBuffer, i + 3, iLength))
							i = i + 2 + iLength
						End If
						If ByteConverter.ToHex(ByteConverter.SubArray(myBuffer, i + 1, 1)) = "20" Then 'Public Point first 64
							' PublicPoint runs from just after the 86 length byte up to this 5F20
							' tag, so 86 must precede 5F20.
							oEcc.PublicPoint = ByteConverter.ToHex(ByteConverter.SubArray(myBuffer, iPublicPointOffset, i - iPublicPointOffset))
							iLength = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i + 2, 1))
							oEcc.sHolderRef = ByteConverter.ToHex(ByteConverter.SubArray(myBuffer, i + 3, iLength))
							i = i + 2 + iLength
						End If
						If ByteConverter.ToHex(ByteConverter.SubArray(myBuffer, i + 1, 1)) = "25" Then 'DoB Certificate
							iLength = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i + 2, 1))
                               oEcc.DateBegin = New TimeReal(ByteConverter.SubArray(myBuffer, i + 3, iLength)).ToDate
							i = i + 2 + iLength
						End If
						If ByteConverter.ToHex(ByteConverter.SubArray(myBuffer, i + 1, 1)) = "24" Then 'DoE Certificate
							iLength = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i + 2, 1))
                               oEcc.DateExpiration = New TimeReal(ByteConverter.SubArray(myBuffer, i + 3, iLength)).ToDate
							i = i + 2 + iLength
						End If
						If ByteConverter.ToHex(ByteConverter.SubArray(myBuffer, i + 1, 1)) = "37" Then 'Signature
							' Counts the bytes from the 7F4E tag up to, but not including, this
							' 5F37 tag.
							iSignDataLength = i - iBodyOffset
							iLength = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i + 2, 1))
							oEcc.Signature = ByteConverter.ToHex(ByteConverter.SubArray(myBuffer, i + 3, iLength))
							i += 2 + iLength
						End If
				End Select
			Next
			' Both date bounds are inclusive and compared with today's date only, with no time of
			' day.
			If oEcc.DateExpiration >= Now.Date And oEcc.DateBegin <= Now.Date Then
				' iBodyOffset is the position of the 7F4E tag, and iSignDataLength runs up to
				' the 5F37 signature tag.
				' SignData therefore covers the body's tag, length and content. It is only
				' filled in when the dates are valid.
				oEcc.SignData = ByteConverter.ToHex(ByteConverter.SubArray(myBuffer, iBodyOffset, iSignDataLength))
				oEcc.Valid = True
			Else
				oEcc.Valid = False
			End If
		Catch ex As Exception
			' A length byte running past the end of the buffer, for instance, ends up here, so
			' callers must test for Nothing before reading Valid.
			oEcc = Nothing
		End Try

		Return oEcc
	End Function

	''' <summary>
	''' Expects the hex strings that ParseECCertifikat stores, and returns the result of Verify.
	''' </summary>
	Public Function VerifySignature(ByVal oCert As ECCertificate, ByVal sSignature As String, ByVal sSignData As String) As Boolean
		Dim sId As String = GetDomainParameterIdentifier(oCert.DomainParameters)
		' PublicPoint is hex: the first byte (two characters) is skipped, then X and Y follow,
		' each half of the remaining characters.
		Dim iCoordinateLength As Integer = (oCert.PublicPoint.Length - 2) \ 2
		' Example: a 65-byte point is 130 hex characters; skipping 2 leaves 128, so X and Y get 64
		' characters, which is 32 bytes each.
		Dim byX As Byte() = ByteConverter.FromHex(oCert.PublicPoint.Substring(2, iCoordinateLength))
		Dim byY As Byte() = ByteConverter.FromHex(oCert.PublicPoint.Substring(2 + iCoordinateLength, iCoordinateLength))
		Dim byData As Byte() = ByteConverter.FromHex(sSignData)
		Dim bySig As Byte() = ByteConverter.FromHex(sSignature)
		Return Verify(byX, byY, sId, byData, bySig)
	End Function

	''' <summary>
	''' When the byte at iOffset is the expected type, it returns the offset just past the whole
	''' array; otherwise it returns iOffset unchanged.
	''' </summary>
	Public Function GetOffsetOfRecordArray(ByVal oRecordType As Enumerations.RecordType, ByVal iOffset As Integer) As Integer
		Dim i As Integer = iOffset
		Dim iRecordSize As Integer = 0
		Dim iRecordCount As Integer = 0
		If oRecordType = myBuffer(iOffset) Then
			i += 1
               iRecordSize = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i, 2))
			i += 2
               iRecordCount = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i, 2))
			i += 2
			' Example: size 10 and count 3 give iOffset + 5 + 30 = iOffset + 35.
			i += (iRecordSize * iRecordCount)
		End If
		Return i
	End Function

	''' <summary>
	''' Returns the single byte {0} when the type byte differs or the count is 0. Otherwise it
	''' returns every record, or only the first when bRecordSet is False.
	''' </summary>
	Public Function GetDataFromRecordArray(ByVal oRecordType As Enumerations.RecordType, ByVal iOffset As Integer, ByVal bRecordSet As Boolean) As Byte()
		Dim i As Integer = iOffset
		Dim iRecordCount As Integer = 0
		Dim aByte As Byte() = New Byte() {0}
		Dim iRecordSize As Integer = 0
		If oRecordType = myBuffer(iOffset) Then
			i += 1
               iRecordSize = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i, 2))
			i += 2
               iRecordCount = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i, 2))
			i += 2
			If bRecordSet = False AndAlso iRecordCount > 0 Then iRecordCount = 1
			' The data starts one byte early, so it begins with the last byte of the count
			' field, and that one byte is added once to the records' length.
			Dim iLead As Integer = 0
			If oRecordType = Enumerations.RecordType.ServDescrByte Then
				iLead = 1
				i -= 1
			End If
			If iRecordCount >= 1 Then
				' Example: size 4, count 2 and bRecordSet True return 8 bytes from iOffset + 5;
				' for ServDescrByte, 9 bytes from iOffset + 4.
				aByte = ByteConverter.SubArray(myBuffer, i, iLead + iRecordSize * iRecordCount)
			End If
		End If
		Return aByte
	End Function

	''' <summary>
	''' Returns, through aByte, the records (or only the first). The result is the offset past the
	''' whole array, taken before the count is cut down. A mismatched type byte gives 0 and {0}.
	''' </summary>
	Public Function GetDataFromRecordArray(ByVal oRecordType As Enumerations.RecordType, ByVal iOffset As Integer, ByVal bRecordSet As Boolean, ByRef aByte As Byte()) As Integer
		Dim i As Integer = iOffset
		Dim iRecordCount As Integer = 0
		Dim iRecordSize As Integer = 0
		Dim iOffsetSave As Integer = 0
		aByte = New Byte() {0}
		If oRecordType = myBuffer(iOffset) Then
			i += 1
               iRecordSize = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i, 2))
			i += 2
               iRecordCount = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i, 2))
			i += 2
			' Computed before bRecordSet can reduce iRecordCount, so a caller can always continue
			' after the full array.
			iOffsetSave = i + (iRecordSize * iRecordCount)
			If bRecordSet = False AndAlso iRecordCount > 0 Then iRecordCount = 1
			If iRecordCount >= 1 Then
				' Only the first record is returned here, with an EE byte in front, so the
				' array holds iRecordSize + 1 bytes.
				If oRecordType = Enumerations.RecordType.ServDescrByte Then
					Dim aRecord As Byte() = ByteConverter.SubArray(myBuffer, i, iRecordSize)
					ReDim aByte(iRecordSize)
					aByte(0) = &HEE
					aRecord.CopyTo(aByte, 1)
				Else
					' With count 0 this branch is skipped, but the result is still iOffset + 5,
					' since the header was read.
					aByte = ByteConverter.SubArray(myBuffer, i, iRecordSize * iRecordCount)
				End If
			End If
		End If
		Return iOffsetSave
	End Function

#Region "ECC Krypto"

	''' <summary>
	''' Builds an EC public key on the named curve given by the identifier string. It converts the
	''' raw signature halves to DER and checks signedData with an ECDSA signer whose hash matches
	''' the half length.
	''' </summary>
	Private Shared Function Verify(ByVal publicKeyPublicPointX() As Byte, ByVal publicKeyPublicPointY() As Byte, ByVal publicKeyDomainParamterIdentifier As String, ByVal signedData() As Byte, ByVal signature() As Byte) As Boolean

		' create BouncyCastle ECDomainParameters based on public key
           Dim x = New Org.BouncyCastle.Math.BigInteger(1, publicKeyPublicPointX)
           Dim y = New Org.BouncyCastle.Math.BigInteger(1, publicKeyPublicPointY)
           Dim x9 = Org.BouncyCastle.Asn1.X9.ECNamedCurveTable.GetByOid(New Org.BouncyCastle.Asn1.DerObjectIdentifier(publicKeyDomainParamterIdentifier))
           Dim domainParameters = New Org.BouncyCastle.Crypto.Parameters.ECDomainParameters(x9.Curve, x9.G, x9.N, x9.H, x9.GetSeed)

           ' create BouncyCastle public key
           Dim publicKeyPoint = x9.Curve.CreatePoint(x, y)
           Dim publicKey = New Org.BouncyCastle.Crypto.Parameters.ECPublicKeyParameters(publicKeyPoint, domainParameters)

           ' extract r and s halfwords of signature
           Dim signatureLength As Integer = CInt(signature.Length / 2)
           Dim r = New Org.BouncyCastle.Math.BigInteger(1, signature.Take(signatureLength).ToArray)
           Dim s = New Org.BouncyCastle.Math.BigInteger(1, signature.Skip(signatureLength).ToArray)
           ' The BouncyCastle ECDSA signer checks a DER SEQUENCE of two INTEGERs, so the raw r and
           ' s are wrapped this way.
           Dim signatureData = New Org.BouncyCastle.Asn1.DerSequence({New Org.BouncyCastle.Asn1.DerInteger(r), New Org.BouncyCastle.Asn1.DerInteger(s)}).GetDerEncoded

           ' verify signature
           Dim verifier = Org.BouncyCastle.Security.SignerUtilities.GetSigner(GetSignatureAlgorithmName(signatureLength * 8))
           ' False puts the signer in verify mode.
           verifier.Init(False, publicKey)
           verifier.BlockUpdate(signedData, 0, signedData.Length)
           Return verifier.VerifySignature(signatureData)
	End Function

	Private Shared Function GetDomainParameterIdentifier(ByVal hex As String) As String
		Return ASN1ObjectIdentifier(ByteConverter.FromHex(hex))
	End Function

	''' <summary>
	''' Decodes DER object identifier content into dotted text. Each number is stored in base 128
	''' across bytes, and a set high bit means that more bytes follow.
	''' </summary>
	Private Shared Function ASN1ObjectIdentifier(ByVal bytes() As Byte) As String
           Dim encodedObjectIdentifier = New StringBuilder
           Dim objectIdentifierNumber = 0L
           Dim objectIdentifierNumberBig As Org.BouncyCastle.Math.BigInteger = Nothing
           Dim isFirstObjectIdentifierNumber = True
           Dim index As Integer = 0
           ' Above this bound, another shift by 7 could overflow a Long, so accumulation moves to
           ' BigInteger.
           Dim toBigIdentifierThreshold As Long = (Long.MaxValue >> 7) - 127

           Do While index < bytes.Length
               Dim thisByte = bytes(index) And 255
               If objectIdentifierNumber <= toBigIdentifierThreshold Then

                   ' processing a low objectIdentifierNumber
                   objectIdentifierNumber += thisByte And 127
                   If (thisByte And 128) = 0 Then

                       ' reached the end of a byte sequence that represents objectIdentifierNumber
                       If isFirstObjectIdentifierNumber Then

                           ' this objectIdentifierNumber is a very special case that takes the first two digits in the lowest two bits as a combination
                           If objectIdentifierNumber < 40 Then
                               encodedObjectIdentifier.Append("0")
                           ElseIf objectIdentifierNumber < 80 Then
                               encodedObjectIdentifier.Append("1")
                               objectIdentifierNumber -= 40
                           Else
                               encodedObjectIdentifier.Append("2")
                               objectIdentifierNumber -= 80
                           End If
                           isFirstObjectIdentifierNumber = False
                       End If
                       encodedObjectIdentifier.Append(".")
                       encodedObjectIdentifier.Append(objectIdentifierNumber)
                       objectIdentifierNumber = 0L
                   Else

                       ' make room for next 7 bits
                       objectIdentifierNumber <<= 7
                   End If
               Else

                   ' processing a high objectIdentifierNumber
                   If objectIdentifierNumberBig Is Nothing Then
                       objectIdentifierNumberBig = Org.BouncyCastle.Math.BigInteger.ValueOf(objectIdentifierNumber)
                   End If
                   ' After the shift, the low 7 bits are zero, so Or adds the byte's value.
                   objectIdentifierNumberBig = objectIdentifierNumberBig.Or(Org.BouncyCastle.Math.BigInteger.ValueOf(thisByte And 127))
                   If (thisByte And 128) = 0 Then

                       ' reached the end of a byte sequence that represents objectIdentifierNumberBig
                       If isFirstObjectIdentifierNumber Then

                           ' this objectIdentifierNumberBig is a very special case that indicates that the first two digits in the lowest two bits
                           encodedObjectIdentifier.Append("2")
                           objectIdentifierNumberBig = objectIdentifierNumberBig.Subtract(Org.BouncyCastle.Math.BigInteger.ValueOf(80))
                           isFirstObjectIdentifierNumber = False
                       End If
                       encodedObjectIdentifier.Append(".")
                       encodedObjectIdentifier.Append(objectIdentifierNumberBig)
                       objectIdentifierNumberBig = Nothing
                       objectIdentifierNumber = 0L
                   Else

                       ' make room for next 7 bits
                       objectIdentifierNumberBig = objectIdentifierNumberBig.ShiftLeft(7)
                   End If
               End If
               index += 1
           Loop
           Return encodedObjectIdentifier.ToString
	End Function

	''' <summary>
	''' Maps the bit length of one signature half to a BouncyCastle signer name; 512 and 521 both
	''' map to SHA-512.
	''' </summary>
	Private Shared Function GetSignatureAlgorithmName(ByVal keyLengthInBits As Integer) As String
		Dim signatureAlgorithm As String
		Select Case keyLengthInBits
			Case 256
				signatureAlgorithm = "SHA256withECDSA"
			Case 384
				signatureAlgorithm = "SHA384withECDSA"
			Case 512, 521
				signatureAlgorithm = "SHA512withECDSA"
			Case Else
				Throw New Exception(String.Format("Unsupported key length: {0}", keyLengthInBits))
		End Select
		Return signatureAlgorithm
	End Function

#End Region

End Class
