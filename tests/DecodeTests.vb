Public Class DecodeTests
   ' Bytes 52 to 66 read as one little-endian number, written as 25 base-24 digits, most
   ' significant first, in five groups of five.
   Private Shared Function ExpectedKey(digitalProductId As Byte()) As String
      Const Digits As String = "BCDFGHJKMPQRTVWXY2346789"
      Dim number As New BigInteger(digitalProductId.Skip(52).Take(15).Concat({CByte(0)}).ToArray())
      Dim key As String = ""
      For position As Integer = 1 To 25
         key = Digits(CInt(number Mod 24)) & key
         number /= 24
      Next
      Return String.Join("-", Enumerable.Range(0, 5).Select(Function(group) key.Substring(group * 5, 5)))
   End Function

   <Fact>
   Public Sub BothDecodersGiveTheKeyOfBytes52To66()
      Dim digitalProductId(163) As Byte
      For i As Integer = 0 To 163
         digitalProductId(i) = CByte((i * 37 + 11) Mod 256)
      Next
      Dim expected As String = ExpectedKey(digitalProductId)
      Assert.Equal(29, expected.Length)
      Assert.Equal(expected, KeyDecoder.DecodeProductKey(digitalProductId))
      Assert.Equal(expected, KeyDecoder.DecodeProductKey1(digitalProductId))
      Assert.Null(KeyDecoder.DecodeProductKey1(Nothing))
   End Sub
End Class
