''' <summary>
''' JOS containers, Cypress .cyacd, TEA and LOGIClink images, and the device classes of an image.
''' </summary>
Public Class FormatTests

   <Fact>
   Public Sub ReadsJosContainerFromTextAndFile()
      Dim strPath As String = TempFile(JosContainer, ".jos")
      For Each oRead As Func(Of clsJosFileParser, enCommunicationErrors) In {
            Function(p As clsJosFileParser) p.readHexData(JosContainer),
            Function(p As clsJosFileParser) p.readHexFile(strPath)}
         Dim oParser As New clsJosFileParser()
         Assert.Equal(enCommunicationErrors.OK, oRead(oParser))
         Dim oData As clsFlashDataJos = Assert.IsType(Of clsFlashDataJos)(oParser.FlashData)
         Assert.Equal(clsJosFileParser.EFlashImageType.APPLICATION, oData.FlashDataType)
         Assert.True(oData.IsValid)
         Assert.Equal(&H8002000, oData.FirstStartAddress)
         Assert.Equal(&HF, oData.FlashImageData(&HF))
         Assert.Equal(enAPPINFO_ID.Rev6, oParser.AppInfoHeader.AppInfoID)
         Assert.Equal(Communication.Communication.EnumBootloader.STM32F10X, oData.SupportedBootloader)
         Dim oBootloader As clsFlashDataJos = Assert.IsType(Of clsFlashDataJos)(Assert.Single(oData.AdditionalDataBlocks))
         Assert.Equal(New Byte() {1, 2, 3, 4, &H54, &H45, &H41}, oBootloader.FlashImageData)
         Assert.Contains("Flash Block: APPLICATION" & vbCrLf & "Flash Block: BOOTLOADER (Additional Data Block)", oParser.ToString())
      Next
   End Sub

   <Fact>
   Public Sub ReadsALaterJosBlockWithoutAHeader()
      Dim strBlock As String = "  <FlashImageData><FlashImageDataElement TypeEnum=""BOOTLOADER"" Format=""TEA_BASE64"" Address_Start=""0"" Address_End=""0""><Image><![CDATA[AQIDBFRFQQ==]]></Image></FlashImageDataElement></FlashImageData>" & vbLf
      Dim oParser As New clsJosFileParser()
      Assert.Equal(enCommunicationErrors.OK, oParser.readHexData(JosContainer.Replace("</flashImageContainer>", strBlock & "</flashImageContainer>")))
      Assert.Equal(2, oParser.FlashData.AdditionalDataBlocks.Count)
   End Sub

   <Theory>
   <InlineData("<flashImageContainer", "<flashImageContainer><")>
   <InlineData("<![CDATA[AAECAwQFBgcICQoLDA0ODw==]]>", "AAECAwQFBgcICQoLDA0ODw==")>
   <InlineData("<![CDATA[AAECAwQFBgcICQoLDA0ODw==]]>", "<![CDATA[]]>")>
   Public Sub RefusesMalformedJosContainers(strFind As String, strReplace As String)
      Assert.Equal(enCommunicationErrors.FLASHIMAGE_PARSING_ERROR, New clsJosFileParser().readHexData(JosContainer.Replace(strFind, strReplace)))
   End Sub

   <Fact>
   Public Sub WritesAndReadsBackJosContainers()
      Dim oContainer As FlashImageContainerFile = Nothing
      Assert.True(clsJosFileParser.ParseRawXML(JosContainer, oContainer))
      Dim strXml As String = Nothing
      Assert.True(clsJosFileParser.BuildRawXML(strXml, oContainer))
      Assert.StartsWith("<?xml version=""1.0"" encoding=""utf-16""?>", strXml)
      Dim strPath As String = TempFile("", ".jos")
      Assert.True(clsJosFileParser.SaveRawFile(strPath, oContainer))
      For Each strRead As String In {strXml, File.ReadAllText(strPath)}
         Dim oBack As FlashImageContainerFile = Nothing
         Assert.True(clsJosFileParser.ParseRawXML(strRead, oBack))
         Dim lstElements = Assert.Single(oBack.FlashImageList).FlashImageData
         Assert.Equal(2, lstElements.Count)
         Assert.Equal(&H8002000, lstElements(0).AddressStart)
         Assert.Equal(Enumerable.Range(0, 16).Select(Function(i) CByte(i)).ToArray(), lstElements(0).ImageBinary)
      Next
      Dim oLoaded As FlashImageContainerFile = Nothing
      Assert.True(clsJosFileParser.LoadRawFile(strPath, oLoaded))
      Assert.Equal(2, oLoaded.FlashImageList(0).FlashImageData.Count)
   End Sub

   <Fact>
   Public Sub ReadsCypressRowsFromFileAndText()
      Dim strPath As String = TempFile(CyacdImage, ".cyacd")
      For Each oRead As Func(Of clsCypressParser, enCommunicationErrors) In {
            Function(p As clsCypressParser) p.readHexFile(strPath),
            Function(p As clsCypressParser) p.readHexData(CyacdImage)}
         Dim oParser As New clsCypressParser()
         Assert.Equal(enCommunicationErrors.OK, oRead(oParser))
         Assert.Equal(2, oParser.CypressFlashImage.Count)
         Assert.Equal(New Byte() {0, &H10, 0}, oParser.CypressFlashImage(0).aInfo)
         Assert.Equal(New Byte() {0, 1, 2, 3, 4, 5, 6, 7}, oParser.CypressFlashImage(0).aData)
         Assert.Equal(&HCC, oParser.CypressFlashImage(0).bCS)
      Next
   End Sub

   <Theory>
   <InlineData(":000010000800010203040506ZZCC", enCommunicationErrors.IMAGEFILE_READ_ERROR)>
   <InlineData(":0000100008000102CC", enCommunicationErrors.FLASHIMAGE_PARSING_ERROR)>
   Public Sub RefusesBadCypressRows(strRow As String, eExpected As enCommunicationErrors)
      Assert.Equal(eExpected, New clsCypressParser().readHexData(CyacdImage & vbLf & strRow))
   End Sub

   <Fact>
   Public Sub ReadsTeaImagesAsTheyAre()
      Dim abImage As Byte() = {1, 2, 3, 4, &H54, &H45, &H41}
      Dim strPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".tea")
      File.WriteAllBytes(strPath, abImage)
      For Each oRead As Func(Of clsTeaHexFileParser, enCommunicationErrors) In {
            Function(p As clsTeaHexFileParser) p.readHexFile(strPath),
            Function(p As clsTeaHexFileParser) p.readHexData("AQIDBFRFQQ==")}
         Dim oParser As New clsTeaHexFileParser()
         Assert.Equal(enCommunicationErrors.OK, oRead(oParser))
         Assert.Equal(abImage, oParser.FlashData.FlashImageData)
         Assert.Equal(Communication.Communication.EnumBootloader.TEAbox, oParser.FlashData.SupportedBootloader)
         Assert.Equal(Communication.Communication.EnumDeviceClass.TEAbox, oParser.getSupportedDeviceClasses())
         Assert.Contains("Encrypted TEA Image file", oParser.ToString())
      Next
      Assert.Equal(enCommunicationErrors.FLASHIMAGE_READ_ERROR, New clsTeaHexFileParser().readHexFile(strPath & ".missing"))
   End Sub

   <Fact>
   Public Sub ReadsLogicLinkImagesWithTheirHeader()
      ' interface CAN, customer 7, local changes 1, HW Rev. 2 to 5, version 1.2.3.4, firmware
      Dim abImage As Byte() = {3, 7, 0, 0, 0, 1, 2, 5, 1, 2, 3, 4, &HAA, &HBB}
      Dim strPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".bin")
      File.WriteAllBytes(strPath, abImage)
      Dim oParser As New clsLOGIClinkHexFileParser()
      Assert.Equal(enCommunicationErrors.OK, oParser.readHexFile(strPath))
      Assert.Equal(abImage, oParser.FlashData.FlashImageData)
      Assert.Equal(LOGIClink.EnumInterface.CAN, oParser.LOGIClinkAppHeader.DeviceInterface)
      Assert.Equal(New Version(1, 2, 3, 4), oParser.LOGIClinkAppHeader.AppVersion)
      Assert.Contains("Supported HW Rev.:" & vbTab & "Rev. 2 up to Rev. 5", oParser.ToString())

      Assert.Equal(enCommunicationErrors.OK, oParser.readHexData("AQIDBA=="))
      Assert.Equal(LOGIClink.EnumInterface.UART, oParser.LOGIClinkAppHeader.DeviceInterface)
      Assert.Equal(New Byte() {1, 2, 3, 4}, oParser.FlashData.FlashImageData)

      File.WriteAllBytes(strPath, {3, 7, 0})
      Assert.Equal(enCommunicationErrors.FLASHIMAGE_READ_ERROR, New clsLOGIClinkHexFileParser().readHexFile(strPath))
      Assert.Equal(enCommunicationErrors.FLASHIMAGE_READ_ERROR, New clsLOGIClinkHexFileParser().readHexData(""))
   End Sub

   <Theory>
   <InlineData(enProductType.AHB921110100AA, Communication.Communication.EnumDeviceClass.LSU_LIN)>
   <InlineData(enProductType.PROD_TYPE_LOGICLINK, Communication.Communication.EnumDeviceClass.LOGIClink)>
   <InlineData(enProductType.BASICS, Communication.Communication.EnumDeviceClass.NONE)>
   Public Sub DeviceClassesComeFromTheHeaderProducts(eProduct As enProductType, eExpected As Communication.Communication.EnumDeviceClass)
      Dim oParser As New clsIntelHexFileParser()
      Assert.Equal(enCommunicationErrors.OK, oParser.readHexData(IntelHex(Rev3Image(eProduct), &H8000000)))
      Assert.Equal(eExpected, oParser.getSupportedDeviceClasses())
   End Sub

End Class
