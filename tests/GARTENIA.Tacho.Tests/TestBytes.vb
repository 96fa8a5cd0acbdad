' The texts and their language are shared by the whole library, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds the tests' tachograph data: hex text to bytes, and parts joined in order.
''' </summary>
Friend Module TestBytes

  ''' <summary>Hex digits to bytes; spaces are ignored.</summary>
  Friend Function Hex(ByVal Text As String) As Byte()
    Return Convert.FromHexString(Text.Replace(" ", ""))
  End Function

  ''' <summary>The parts one after the other.</summary>
  Friend Function Join(ByVal ParamArray Parts As Byte()()) As Byte()
    Return Parts.SelectMany(Function(p) p).ToArray()
  End Function

  ''' <summary>Count bytes of one value.</summary>
  Friend Function Fill(ByVal Count As Integer, Optional ByVal Value As Byte = 0) As Byte()
    Return Enumerable.Repeat(Value, Count).ToArray()
  End Function

  ''' <summary>Text as bytes, one a character, padded with spaces to Length.</summary>
  Friend Function Text(ByVal Value As String, ByVal Length As Integer) As Byte()
    Return Value.PadRight(Length).Select(Function(c) CByte(AscW(c))).ToArray()
  End Function

  ''' <summary>A big-endian number of Length bytes.</summary>
  Friend Function BigEndian(ByVal Value As Long, ByVal Length As Integer) As Byte()
    Return Enumerable.Range(0, Length).Select(Function(i) CByte((Value >> (8 * (Length - 1 - i))) And &HFF)).ToArray()
  End Function

End Module
