Public Class RegistryTests
   Private Const Office10Suite As String = "SOFTWARE\Microsoft\Office\10.0\Registration\{70630409-190D-4B06-A8AD-86DA9CE92D73}"
   Private Const Office10Word As String = "SOFTWARE\Microsoft\Office\10.0\Registration\{90280409-6000-11D3-8CFE-0050048383C9}"

   ' Mono keeps HKEY_LOCAL_MACHINE in the folder that MONO_REGISTRY_PATH names, read at the first
   ' registry access, so each run gets a fresh folder of its own.
   Shared Sub New()
      Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
      Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", folder)
      Seed("SOFTWARE\Microsoft\Windows NT\CurrentVersion", "Windows XP", "55274-640-1", New Byte() {1, 2, 3})
      Seed(Office10Suite, "Office XP", "54186-640-2", New Byte() {4, 5, 6})
      Seed(Office10Word, "Word 2002", "54186-640-3", New Byte() {7, 8, 9})
      Using wpa As RegistryKey = Registry.LocalMachine.CreateSubKey("SYSTEM\WPA\Key-CJ27J3P2XV9J9JCPB4DVT")
         wpa.SetValue("ProductName", "Activation")
      End Using
   End Sub

   Private Shared Sub Seed(subKey As String, name As String, id As String, digitalProductId As Byte())
      Using rKey As RegistryKey = Registry.LocalMachine.CreateSubKey(subKey)
         rKey.SetValue("ProductName", name)
         rKey.SetValue("ProductId", id)
         rKey.SetValue("DigitalProductId", digitalProductId)
      End Using
   End Sub

   <Fact>
   Public Sub EachProductReadsItsOwnSubkey()
      Assert.Equal(New Byte() {1, 2, 3}, KeyDecoder.GetRegistryDigitalProductId(KeyDecoder.Key.XP))
      Assert.Equal("55274-640-1", KeyDecoder.GetRegistryProductId(KeyDecoder.Key.XP))
      Assert.Equal("Windows XP", KeyDecoder.GetRegistryProductName(KeyDecoder.Key.XP))
      Assert.Equal(New Byte() {4, 5, 6}, KeyDecoder.GetRegistryDigitalProductId(KeyDecoder.Key.Office10))
      Assert.Equal("54186-640-2", KeyDecoder.GetRegistryProductId(KeyDecoder.Key.Office10))
      Assert.Equal("Office XP", KeyDecoder.GetRegistryProductName(KeyDecoder.Key.Office10))
      Assert.Equal(New Byte() {7, 8, 9}, KeyDecoder.GetRegistryDigitalProductId(KeyDecoder.Key.Office10Word))
      Assert.Equal("54186-640-3", KeyDecoder.GetRegistryProductId(KeyDecoder.Key.Office10Word))
      Assert.Equal("Word 2002", KeyDecoder.GetRegistryProductName(KeyDecoder.Key.Office10Word))
   End Sub

   <Fact>
   Public Sub AbsentSubkeyOrValueGivesNothingAndEmpty()
      Assert.Null(KeyDecoder.GetRegistryDigitalProductId(KeyDecoder.Key.IE))
      Assert.Equal("", KeyDecoder.GetRegistryProductId(KeyDecoder.Key.IE))
      Assert.Equal("", KeyDecoder.GetRegistryProductName(KeyDecoder.Key.IE))
      ' The WPA subkey exists but holds no DigitalProductId.
      Assert.Null(KeyDecoder.GetRegistryDigitalProductId(KeyDecoder.Key.WPA))
   End Sub
End Class
