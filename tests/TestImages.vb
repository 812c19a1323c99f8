' The parsers keep record addresses in Shared fields, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Image texts and builders shared by the tests.
''' </summary>
Friend Module TestImages

   ''' <summary>An STM32 Intel HEX image with a Rev0 header at 0x08001200 ("DEMO-R0", 1.2.3).</summary>
   Public ReadOnly Rev0Hex As String = String.Join(vbLf,
      ":020000040800F2",
      ":10100000000102030405060708090A0B0C0D0E0F68",
      ":10101000000102030405060708090A0B0C0D0E0F58",
      ":10120000BEBAFECA00201230125012FFFFFFFFFFCD",
      ":10121000FFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFDE",
      ":1012200001020300FFFFFFFFFFFFFFFFFFFFFFFFC4",
      ":10123000323032342E30312E3331000031323A33F5",
      ":10124000343A353600000000FFFFFFFFFFFFFFFFCD",
      ":1012500044454D4F2D523000FFFFFFFFFFFFFFFFC2",
      ":10126000FFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFF8E",
      ":10127000FFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFF7E",
      ":00000001FF")

   ''' <summary>
   ''' A 16 KiB STM32 image (index 0 = 0x08000000) with reset vectors at 0x1000, a Rev3 header at
   ''' 0x1200 naming one product (application "DEMO-APP" 1.2.3, model STM32F103_BOOTLOADER_96K) and
   ''' application bytes 0x00..0xFF at 0x2000.
   ''' </summary>
   Public Function Rev3Image(eProduct As enProductType) As Byte()
      Dim abImage As Byte() = Enumerable.Repeat(CByte(&HFF), &H4000).ToArray()
      Dim Put = Sub(iIndex As Integer, abBytes As Byte()) abBytes.CopyTo(abImage, iIndex)
      Dim Text = Function(strText As String) System.Text.Encoding.ASCII.GetBytes(strText & vbNullChar)
      Put(&H1000, {&H0, &H50, &H0, &H20, &H1, &H20, &H0, &H8})
      ' magic, Rev3, model 0x0600, one product, data block pointer
      Put(&H1200, {&HBE, &HBA, &HFE, &HCA, 3, &H0, &H6, 1, &H40, &H12, &H0, &H8})
      ' App 1.2.3 patch 4, Diag 1.0, OS 2.5.7, Config 3.0.1, CAS 1.1, LDP 0.9
      Put(&H1240, {1, 2, 3, 0, 4, 0, 1, 0, 2, 5, 7, 0, 3, 0, 1, 0, 1, 1, 0, 9})
      ' 24 MHz, product line/firmware/build word, config, channels, groups, pad
      Put(&H1254, {&H0, &H36, &H6E, &H1, &H12, &H24, &H46, &H12, &H11, 0, 0, 0})
      ' pointers to name, date, time and the product table
      Put(&H1260, {&H80, &H12, &H0, &H8, &HA0, &H12, &H0, &H8, &HB0, &H12, &H0, &H8, &HC0, &H12, &H0, &H8})
      Put(&H1280, Text("DEMO-APP"))
      Put(&H12A0, Text("Dec 15 2025"))
      Put(&H12B0, Text("12:34:56"))
      ' product type (12 bits, low byte first), MinHW 1, MaxHW 3, name pointer
      Put(&H12C0, {CByte(eProduct And &HFF), CByte(eProduct >> 8), 1, 3, &HD0, &H12, &H0, &H8})
      Put(&H12D0, Text(eProduct.ToString()))
      Put(&H2000, Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToArray())
      Return abImage
   End Function

   ''' <summary>Intel HEX text of an image whose index 0 lies at iBaseAddress (64 KiB aligned); rows of
   ''' only &amp;HFF are left out.</summary>
   Public Function IntelHex(abImage As Byte(), iBaseAddress As Integer) As String
      Dim lstLines As New List(Of String) From {HexRecord(4, 0, {CByte(iBaseAddress >> 24), CByte((iBaseAddress >> 16) And &HFF)})}
      For iOffset As Integer = 0 To abImage.Length - 1 Step 16
         Dim abRow As Byte() = abImage.Skip(iOffset).Take(16).ToArray()
         If abRow.Any(Function(b) b <> &HFF) Then lstLines.Add(HexRecord(0, iOffset, abRow))
      Next
      lstLines.Add(HexRecord(1, 0, {}))
      Return String.Join(vbLf, lstLines)
   End Function

   Private Function HexRecord(iType As Integer, iOffset As Integer, abData As Byte()) As String
      Dim lstBytes As New List(Of Byte) From {CByte(abData.Length), CByte((iOffset >> 8) And &HFF), CByte(iOffset And &HFF), CByte(iType)}
      lstBytes.AddRange(abData)
      lstBytes.Add(CByte((256 - (lstBytes.Sum(Function(b) CInt(b)) And &HFF)) And &HFF))
      Return ":" & String.Concat(lstBytes.Select(Function(b) b.ToString("X2")))
   End Function

   ''' <summary>
   ''' A JOS container: a Rev6 STM32 header (block table: application 0x08002000 + 0x1000, reset
   ''' vector 0x08001000, header 0x08001200), an application element of 16 bytes and a TEA
   ''' bootloader element.
   ''' </summary>
   Public Const JosContainer As String =
      "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf &
      "<flashImageContainer Version=""1"">" & vbLf &
      "  <FlashImageData>" & vbLf &
      "    <AppHeader Rev=""6"" Format=""BINARY_BASE64""><Image><![CDATA[vrr+ygYGAAAKAAIFBwAAAAEAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAGzcAgIAAAAAAAAAAAAAAAAATABSAF4AagAAAG4AkAAAAEFQUDYAADIwMjQuMDUuMDYAADEwOjIwOjMwAAAAAAAAAAADAHIAAQAAIAAIABAAAAIAABAACAACAAADAAASAAgAAAAAAAAAAAAAAAAAAA==]]></Image></AppHeader>" & vbLf &
      "    <FlashImageDataElement TypeEnum=""APPLICATION"" Format=""BINARY_BASE64"" Address_Start=""0x08002000"" Address_End=""0x08003000""><Image><![CDATA[AAECAwQFBgcICQoLDA0ODw==]]></Image></FlashImageDataElement>" & vbLf &
      "    <FlashImageDataElement TypeEnum=""BOOTLOADER"" Format=""TEA_BASE64"" Address_Start=""0"" Address_End=""0""><Image><![CDATA[AQIDBFRFQQ==]]></Image></FlashImageDataElement>" & vbLf &
      "  </FlashImageData>" & vbLf &
      "</flashImageContainer>"

   ''' <summary>A Cypress .cyacd image: header line and two rows of 8 bytes.</summary>
   Public ReadOnly CyacdImage As String = String.Join(vbLf,
      "04C811930000",
      ":00001000080001020304050607CC",
      ":0000110008FFFFFFFFFFFFFFFFEF")

   ''' <summary>Writes text to a new temporary file with the given extension and returns its path.</summary>
   Public Function TempFile(strText As String, Optional strExtension As String = ".hex") As String
      Dim strPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & strExtension)
      File.WriteAllText(strPath, strText)
      Return strPath
   End Function

End Module
