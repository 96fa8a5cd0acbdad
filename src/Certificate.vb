Imports GARTENIA.RSADecrypt

' - certificate (194 bytes, or 204 - 341 bytes)
Public Class Certificate

    Private myBuffer As Byte() = Nothing
    Private meStatus As Status = Status.Unset

    Sub New()
    End Sub

    Sub New(Buffer As Byte())
        SetBuffer(Buffer)
    End Sub

    ''' <summary>Raw data.</summary>
    Public Property Buffer As Byte()
        Get
            Return myBuffer
        End Get
        Set(value As Byte())
            SetBuffer(value)
        End Set
    End Property

    ''' <summary>Data status.</summary>
    Public ReadOnly Property Status As Status
        Get
            Return meStatus
        End Get
    End Property

    Private Sub SetBuffer(Buffer As Byte())
        ' And binds tighter than Or, so the test is 194, or 204 through 341 inclusive. Every
        ' accepted length covers the first 186 bytes that GetKey reads.
        If Buffer.Length = cn_Certificate_Length Or Buffer.Length >= 204 And Buffer.Length <= 341 Then
            Me.myBuffer = Buffer
            meStatus = Status.Parital
        Else
            Me.myBuffer = Nothing
            meStatus = Tacho.Status.InvalidLength
        End If
    End Sub

    ''' <summary>Returns the certificate content as string.</summary>
    ''' <returns>Certificate Content</returns>
    Public Overrides Function ToString() As String
        If meStatus > Status.Unset Then
            Return ByteConverter.ToHex(myBuffer)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Public Key - see GetKey([String])
    ''' </summary>
    Friend Function GetKey() As String

        'Public Key EC Root
        Dim msEC_Root_Key As String = "FD45432000FFFF01E980763A444A95250A958782D1D54ACFC323D25F3946B816E92FCF9D32B42A2613D1A363B4E43532A026686329C89663CCC001F7278206B6AB65AD2871848A680F6A57D8FDA1D782C9B5812903EA5B66E2A9BE1D85BDD0FDAE76A46088D71A6176B1F6A98419100424DC56D0846AA3C84390D3517A0F1192DEDFF740924CDBA70000000000010001"

        'Public Key MSCA
        Dim msMSCA_Key As String = "FD45432000544B01D12DE6A9A783D60607C79A969D3899E78FAA1C153348CB41C15A4CDC818CA673797090F1CBFFAA039916A5983279A133482F6EDE30E64B226B9FE52B1A25BA829242B5964E77F5E1CB0EFB5CE1D31A4C525220BAE1E808FA152C0082DE0C51F583E356E403E4E4673A1B866F2DC1C3D60A487798E1E09069EC0ED3B8D42143A14F587E37BC35F7FD"

        'Return first and if not available second key
        Dim msKey As String = GetKey(msEC_Root_Key)
        ' Comparing a String with Nothing is also true for an empty string, so an empty result
        ' also falls through to the second key.
        If msKey = Nothing Then msKey = GetKey(msMSCA_Key)
        Return msKey

    End Function

    ''' <summary>
    ''' Get Publickey
    ''' </summary>
    ''' <param name="Key">Public Key</param>
    Friend Function GetKey(ByVal Key As String) As String

        ' Get Public Key
        Dim msModulusHex As String = Key.Substring(16, 256) ' Get modulus hex string
        ' Key is hex text. Characters 16 to 271 are the 128-byte modulus and characters 272 to
        ' 287 the 8-byte exponent, so Key needs at least 288 characters.
        Dim msExponentHex As String = Key.Substring(272, 16) ' Get exponent hex string

        ' The first 128 bytes are the signature. The checks below need the recovered block to
        ' be 256 hex characters, with the trailer at characters 254 and 255.
        Dim msSignedDataBlockHex As String = ByteConverter.ToHex(ByteConverter.SubArray(myBuffer, 0, 128))
        msSignedDataBlockHex = RSADecryption.PublicRSADecrypt(msModulusHex, msExponentHex, msSignedDataBlockHex)

        ' 4.2.1.4.1 Common rules
        ' The plain message shall be a multiple of 8 bits.
        ' The header H shall be equal to '6A'.
        ' The trailer T shall be equal to 'BC'.
        ' The message field M2 shall be the most significant part of the message.
        ' The hash field H(M) shall consist of the hash of the entire message M = <M1,M2>.
        ' The hash function used, as indicated by an algorithm reference data object in the public key certificate, shall be SHA-1.
        If msSignedDataBlockHex.Substring(0, 2) <> "6A" Then Return Nothing
        If msSignedDataBlockHex.Substring(254, 2) <> "BC" Then Return Nothing

        ' Characters 2 to 213 are 106 bytes of recovered message. The 58 buffer bytes from
        ' offset 128 follow them, giving 164 bytes in total.
        Dim msMessageHex As String = msSignedDataBlockHex.Substring(2, 212) & ByteConverter.ToHex(ByteConverter.SubArray(myBuffer, 128, 58))
        ' Characters 214 to 253 hold the 20-byte SHA-1 hash, which is 40 hex characters. The
        ' comparison is on text, so the letter case of both sides must match.
        If msSignedDataBlockHex.Substring(214, 40) = Hash(msMessageHex) Then
            ' Skips the first 20 bytes of the message and returns the remaining 144 bytes as
            ' 288 hex characters.
            Return msMessageHex.Substring(40, 288)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Takes hex text, hashes the decoded bytes with SHA-1, and returns the 20-byte digest as
    ''' hex text.
    ''' </summary>
    Friend Function Hash(ByVal Buffer As String) As String
        Return ByteConverter.ToHex(ByteConverter.SHA1Hash(ByteConverter.FromHex(Buffer)))
    End Function

End Class
