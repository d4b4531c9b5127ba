Imports Microsoft.Win32

''' <summary>
''' Every lookup reads HKEY_LOCAL_MACHINE read-only, so no write access is required.
''' </summary>
Public Class KeyDecoder

   ' Define an enum representing each of the possible constants that:
   ' OfficePro2007  SOFTWARE\Microsoft\Office\12.0\Registration; This can also be ProPlus 2007 depending on whats installed
   Public Enum Key
      XP
      Office10
      Office10Word
      Office10Excel
      Office10Access
      Office10FrontPage
      OfficeInfoPath2003
      OfficePro2003
      IE
      WPA
      OfficeFrontPage2003
      MicrosoftSQLServer80
      OfficePro2007
      OfficePro2007Vista64
   End Enum


   ''' <summary>
   ''' Returns Nothing when the subkey or the DigitalProductId value is absent, and also for enum
   ''' members with no Case here, such as Office10Excel.
   ''' </summary>
   Public Shared Function GetRegistryDigitalProductId(ByVal key As Key) As Byte()
      Dim digitalProductId As Byte() = Nothing
      Dim rKey As RegistryKey = Nothing

      Select Case key
         Case key.XP
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion", False)
            Exit Select
         Case key.Office10Word
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\10.0\Registration\{90280409-6000-11D3-8CFE-0050048383C9}", False)
            Exit Select
         Case key.Office10
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\10.0\Registration\{70630409-190D-4B06-A8AD-86DA9CE92D73}", False)
            Exit Select
         Case key.OfficeInfoPath2003
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\11.0\Registration\{91440409-6000-11D3-8CFE-0150048383C9}", False)
            Exit Select
         Case key.IE
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Internet Explorer\Registration", False)
            Exit Select
         Case key.WPA
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\WPA\Key-CJ27J3P2XV9J9JCPB4DVT", False)
            Exit Select
         Case key.OfficePro2003
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\11.0\Registration\{91110409-6000-11D3-8CFE-0150048383C9}", False)
            Exit Select
         Case key.OfficeFrontPage2003
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\11.0\Registration\{91170409-6000-11D3-8CFE-0150048383C9}", False)
            Exit Select
         Case key.MicrosoftSQLServer80
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\80\Registration")
            Exit Select
         Case key.OfficePro2007
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\12.0\Registration")
            Exit Select
         Case key.OfficePro2007Vista64
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\12.0\Registration")
            Exit Select
      End Select


      If Not rKey Is Nothing Then
         ' A value stored as anything other than REG_BINARY makes this cast throw an
         ' InvalidCastException.
         digitalProductId = CType(rKey.GetValue("DigitalProductId"), Byte())
      Else
            digitalProductId = Nothing
        End If

      ' The key is closed on every path that opened it, and the byte array stays valid after the
      ' close.
      If Not rKey Is Nothing Then
         rKey.Close()
      End If
      Return digitalProductId
   End Function

   Public Shared Function DecodeProductKey1(ByVal digitalProductId As Byte()) As String
      ' Only up to 24 characters are ever used - call it the key character map.
      Dim map As Char() = New Char(23) {"B"c, "C"c, "D"c, "F"c, "G"c, "H"c, "J"c, "K"c, "M"c, "P"c, "Q"c, "R"c, "T"c, "V"c, "W"c, "X"c, "Y"c, "2"c, "3"c, "4"c, "6"c, "7"c, "8"c, "9"c}
      Dim decodedChars As Char() = New Char(28) {}
      Dim keyBytes As New ArrayList()
      Dim j As Integer
      ' A missing product id makes the function return Nothing.
      If IsNothing(digitalProductId) Then
         Exit Function
      End If
      ' Bytes 52 to 67 are copied, so the array needs at least 68 bytes, though only the first 15
      ' copies are decoded.
      For i As Integer = 52 To 67
         keyBytes.Add(digitalProductId(i))
      Next
      ' Now iterate entire key (29 characters).
      For j = 28 To 0 Step -1
         ' Positions 5, 11, 17 and 23 hold dashes, so all 29 positions are filled.
         If (j + 1) Mod 6 = 0 Then
            ' Add dashes in the key at proper location.
            decodedChars(j) = "-"c
         Else
            ' Start tracking the remainder
            Dim remainder As Integer = 0

            ' Modify each byte starting at byte 14 (starting from the end) in this area of memory
            For i As Integer = 14 To 0 Step -1
               ' The carried remainder becomes the high byte of the next digit, as in long
               ' division; for example, remainder 5 and byte 16 give 1296, which yields 54 with
               ' remainder 0, or "B".
               Dim highLowByte As Integer = ((remainder << 8) Or CByte(keyBytes(i)))

               On Error Resume Next
               ' The quotient is at most (23 * 256 + 255) \ 24 = 255, so it fits in a Byte.
               keyBytes(i) = CByte(highLowByte \ 24)
               On Error GoTo 0

               remainder = highLowByte Mod 24

               ' Only the remainder from the last inner step, at byte 0, remains in this slot.
               decodedChars(j) = map(remainder)
            Next i
         End If
      Next j
      Return New String(decodedChars)
   End Function


   ''' <summary>
   ''' Returns an empty string when the subkey cannot be opened, including for enum members with no
   ''' Case here.
   ''' </summary>
   Public Shared Function GetRegistryProductId(ByVal key As Key) As String
      Dim registryProductId As String
      Dim rKey As RegistryKey = Nothing

      Select Case key
         Case key.XP
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion", False)
            Exit Select
         Case key.Office10
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\10.0\Registration\{70630409-190D-4B06-A8AD-86DA9CE92D73}", False)
            Exit Select
         Case key.Office10Word
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\10.0\Registration\{90280409-6000-11D3-8CFE-0050048383C9}", False)
            Exit Select
         Case key.OfficeInfoPath2003
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\11.0\Registration\{91440409-6000-11D3-8CFE-0150048383C9}", False)
            Exit Select
         Case key.IE
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Internet Explorer\Registration", False)
            Exit Select
         Case key.WPA
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\WPA\Key-CJ27J3P2XV9J9JCPB4DVT", False)
            Exit Select
         Case key.OfficePro2003
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\11.0\Registration\{91110409-6000-11D3-8CFE-0150048383C9}", False)
            Exit Select
         Case key.OfficeFrontPage2003
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\11.0\Registration\{91170409-6000-11D3-8CFE-0150048383C9}", False)
            Exit Select
         Case key.MicrosoftSQLServer80
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\80\Registration")
            Exit Select
         Case key.OfficePro2007Vista64
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\12.0\Registration")
            Exit Select
         Case key.OfficePro2007
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\12.0\Registration")
            Exit Select
      End Select


      If Not rKey Is Nothing Then
         registryProductId = CStr(rKey.GetValue("ProductId"))
      Else
         registryProductId = ""
      End If

      If Not rKey Is Nothing Then
         rKey.Close()
      End If
      Return registryProductId
   End Function

   ''' <summary>
   ''' Returns an empty string when the subkey cannot be opened, including for enum members with no
   ''' Case here.
   ''' </summary>
   Public Shared Function GetRegistryProductName(ByVal key As Key) As String
      Dim registryProductName As String
      Dim rKey As RegistryKey = Nothing

      Select Case key
         Case key.XP
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion", False)
            Exit Select
         Case key.Office10
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\10.0\Registration\{70630409-190D-4B06-A8AD-86DA9CE92D73}", False)
            Exit Select
         Case key.Office10Word
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\10.0\Registration\{90280409-6000-11D3-8CFE-0050048383C9}", False)
            Exit Select
         Case key.OfficeInfoPath2003
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\11.0\Registration\{91440409-6000-11D3-8CFE-0150048383C9}", False)
            Exit Select
         Case key.IE
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Internet Explorer\Registration", False)
            Exit Select
         Case key.WPA
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\WPA\Key-CJ27J3P2XV9J9JCPB4DVT", False)
            Exit Select
         Case key.OfficePro2003
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\11.0\Registration\{91110409-6000-11D3-8CFE-0150048383C9}", False)
            Exit Select
         Case key.OfficeFrontPage2003
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\11.0\Registration\{91170409-6000-11D3-8CFE-0150048383C9}", False)
            Exit Select
         Case key.MicrosoftSQLServer80
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\80\Registration")
            Exit Select
         Case key.OfficePro2007Vista64
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\12.0\Registration")
            Exit Select
         Case key.OfficePro2007
            rKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\12.0\Registration")
            Exit Select
      End Select


      If Not rKey Is Nothing Then
         registryProductName = CStr(rKey.GetValue("ProductName"))
      Else
         registryProductName = ""
      End If

      If Not rKey Is Nothing Then
         rKey.Close()
      End If
      Return registryProductName
   End Function

   Public Shared Function DecodeProductKey(ByVal digitalProductId As Byte()) As String
      Dim byteDPI() As Byte = Nothing
      Dim productkey() As Byte
      Dim strChrKey As String
      Dim intCounter As Integer = 0
      Dim intIndex As Integer
      Dim intRemainder As Short


      ReDim Preserve byteDPI(14)

      ' digitalProductId must be non-null and hold at least 67 bytes, since bytes 52 to 66 are
      ' read without a check.
      For intCounter = 52 To 66
         byteDPI(intCounter - 52) = digitalProductId(intCounter)
      Next
      ' The array gets 25 slots, but only 0 to 23 are filled, and the remainder mod 24 never
      ' exceeds 23.
      ReDim productkey(24) ' the characters in your product key
      productkey(0) = Asc("B")
      productkey(1) = Asc("C")
      productkey(2) = Asc("D")
      productkey(3) = Asc("F")
      productkey(4) = Asc("G")
      productkey(5) = Asc("H")
      productkey(6) = Asc("J")
      productkey(7) = Asc("K")
      productkey(8) = Asc("M")
      productkey(9) = Asc("P")
      productkey(10) = Asc("Q")
      productkey(11) = Asc("R")
      productkey(12) = Asc("T")
      productkey(13) = Asc("V")
      productkey(14) = Asc("W")
      productkey(15) = Asc("X")
      productkey(16) = Asc("Y")
      productkey(17) = Asc("2")
      productkey(18) = Asc("3")
      productkey(19) = Asc("4")
      productkey(20) = Asc("6")
      productkey(21) = Asc("7")
      productkey(22) = Asc("8")
      productkey(23) = Asc("9")

      ' Each pass divides the 15-byte number (byte 14 most significant) by 24 in place, and the
      ' remainder picks one character, producing 25 characters from last to first.
      For intCounter = 24 To 0 Step -1

         intRemainder = 0
         For intIndex = 14 To 0 Step -1
            ' intRemainder * 256 always has a zero low byte, so Xor with the byte acts as Or; the
            ' largest value, 23 * 256 + 255 = 6143, still fits in a Short.
            intRemainder = (intRemainder * 256 Xor byteDPI(intIndex))
            ' Int of the floating division floors the quotient, and 6143 / 24 floors to 255, so
            ' the result always fits back into a Byte.
            byteDPI(intIndex) = Int(intRemainder / 24)
            intRemainder = (intRemainder Mod 24)
         Next intIndex

         ' strChrKey starts as Nothing, which VB concatenation treats as an empty string.
         strChrKey = Chr(productkey(intRemainder)) & strChrKey

         ' Prepending a dash after characters 20, 15, 10 and 5 gives five groups of five, 29
         ' characters in all; no dash goes before the first group.
         If ((intCounter Mod 5 = 0) And (intCounter <> 0)) Then
            strChrKey = "-" & strChrKey
         End If
      Next intCounter

      Return strChrKey
   End Function

End Class
