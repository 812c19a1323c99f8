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
   ''' A 16 KiB STM32 image (index 0 = 0x08000000) with reset vectors at 0x1000, the Rev3 header of
   ''' HeaderTests at 0x1200 with its one product set to eProduct, and application bytes 0x00..0xFF
   ''' at 0x2000.
   ''' </summary>
   Public Function Rev3Image(eProduct As enProductType) As Byte()
      Dim abImage As Byte() = Enumerable.Repeat(CByte(&HFF), &H4000).ToArray()
      HeaderTests.HeaderImage(3).CopyTo(abImage, 0)
      Array.Copy(New Byte() {&H0, &H50, &H0, &H20, &H1, &H20, &H0, &H8}, 0, abImage, &H1000, 8)
      ' product type (12 bits, low byte first) of the product table's entry
      abImage(&H12C0) = CByte(eProduct And &HFF)
      abImage(&H12C1) = CByte(eProduct >> 8)
      Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToArray().CopyTo(abImage, &H2000)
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
