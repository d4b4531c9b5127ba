Module Program
   ' Prints one line for each product KeyDecoder knows: its name, its id and, where the registry
   ' holds a DigitalProductId, the product key decoded from it.
   Sub Main()
      For Each key As KeyDecoder.Key In [Enum].GetValues(GetType(KeyDecoder.Key))
         Dim digitalProductId As Byte() = KeyDecoder.GetRegistryDigitalProductId(key)
         Dim productKey As String = ""
         If digitalProductId IsNot Nothing Then productKey = KeyDecoder.DecodeProductKey(digitalProductId)
         Console.WriteLine("{0}" & vbTab & "{1}" & vbTab & "{2}" & vbTab & "{3}", key, KeyDecoder.GetRegistryProductName(key), KeyDecoder.GetRegistryProductId(key), productKey)
      Next
   End Sub
End Module
