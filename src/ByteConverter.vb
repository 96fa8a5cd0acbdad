Imports System.Security.Cryptography

''' <summary>
''' Conversions of the big-endian byte fields of tachograph data, and the hash and cipher the
''' container and the signatures need.
''' </summary>
Public NotInheritable Class ByteConverter

  Private Sub New()
  End Sub

  ''' <summary>
  ''' A copy of Length bytes from Start; throws when the slice runs past the end.
  ''' </summary>
  Public Shared Function SubArray(ByVal Buffer As Byte(), ByVal Start As Integer, ByVal Length As Integer) As Byte()
    Dim aResult(Length - 1) As Byte
    Array.Copy(Buffer, Start, aResult, 0, Length)
    Return aResult
  End Function

  ''' <summary>
  ''' Big-endian value of 1 to 4 bytes; 4 bytes may give a negative number.
  ''' </summary>
  Public Shared Function ToInt32(ByVal Buffer As Byte()) As Integer
    Dim uValue As UInteger = ToUInt32(Buffer)
    Return CInt(If(uValue > Integer.MaxValue, CLng(uValue) - &H100000000L, CLng(uValue)))
  End Function

  Public Shared Function ToUInt16(ByVal Buffer As Byte()) As UShort
    Return CUShort(ToUInt32(Buffer) And &HFFFFUI)
  End Function

  Public Shared Function ToUInt32(ByVal Buffer As Byte()) As UInteger
    Dim uValue As UInteger = 0
    For Each b As Byte In Buffer
      uValue = (uValue << 8) Or b
    Next
    Return uValue
  End Function

  ''' <summary>
  ''' The bytes as text, one character a byte.
  ''' </summary>
  Public Overloads Shared Function ToString(ByVal Buffer As Byte()) As String
    Return New String(Buffer.Select(Function(b) ChrW(b)).ToArray())
  End Function

  ''' <summary>
  ''' Upper-case hex, no separators.
  ''' </summary>
  Public Shared Function ToHex(ByVal Buffer As Byte()) As String
    Return Convert.ToHexString(Buffer)
  End Function

  Public Shared Function FromHex(ByVal Hex As String) As Byte()
    Return Convert.FromHexString(Hex)
  End Function

  Public Shared Function SHA1Hash(ByVal Buffer As Byte()) As Byte()
    Return SHA1.HashData(Buffer)
  End Function

  ''' <summary>
  ''' AES in CBC mode with PKCS7 padding.
  ''' </summary>
  Public Shared Function AESDecrypt(ByVal Buffer As Byte(), ByVal Key As Byte(), ByVal IV As Byte()) As Byte()
    Using oAes As Aes = Aes.Create()
      oAes.Key = Key
      Return oAes.DecryptCbc(Buffer, IV, PaddingMode.PKCS7)
    End Using
  End Function

End Class
