' Stand-in for the maker's GARTENIA.RSADecrypt library, written from its callers in src/.
Imports System.Globalization
Imports System.Numerics

Namespace RSADecrypt

  ''' <summary>The RSA public-key operation on hex text.</summary>
  Public Class RSADecryption

    ''' <summary>
    ''' Returns DataHex ^ ExponentHex mod ModulusHex, each read as an unsigned big-endian hex
    ''' number, as upper-case hex left-padded with zeros to the length of ModulusHex (256
    ''' characters for a 1024-bit key).
    ''' </summary>
    Public Shared Function PublicRSADecrypt(ByVal ModulusHex As String, ByVal ExponentHex As String, ByVal DataHex As String) As String
      Dim oModulus As BigInteger = ParseHex(ModulusHex)
      Dim oExponent As BigInteger = ParseHex(ExponentHex)
      Dim oData As BigInteger = ParseHex(DataHex)
      Dim oResult As BigInteger = BigInteger.ModPow(oData, oExponent, oModulus)
      Dim abyResult As Byte() = oResult.ToByteArray(isUnsigned:=True, isBigEndian:=True)
      Dim sHex As String = Convert.ToHexString(abyResult)
      If sHex = "" Then sHex = "0"
      Return sHex.PadLeft(ModulusHex.Trim.Length, "0"c)
    End Function

    ' Reads hex text as an unsigned big-endian number.
    Private Shared Function ParseHex(ByVal Hex As String) As BigInteger
      Return BigInteger.Parse("0" & Hex.Trim, NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture)
    End Function

  End Class

End Namespace
