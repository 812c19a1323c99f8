''' <summary>
''' Intel HEX images, flash data, device descriptors and the byte helpers.
''' </summary>
Public Class ImageCoreTests

   <Fact>
   Public Sub ReadsIntelHexFromFileAndText()
      Dim strPath As String = TempFile(Rev0Hex)
      For Each oRead As Func(Of IHexFileParser, enCommunicationErrors) In {
            Function(p As IHexFileParser) p.readHexFile(strPath),
            Function(p As IHexFileParser) p.readHexData(Rev0Hex)}
         Dim oParser As IHexFileParser = New clsIntelHexFileParser()
         Assert.Equal(enCommunicationErrors.OK, oRead(oParser))
         Assert.Equal(&HF, oParser.FlashData.FlashImageData(&H100F))
         Assert.Equal(&HBE, oParser.FlashData.FlashImageData(&H1200))
         Assert.Equal(&H8001000, oParser.FlashData.FirstStartAddress)
         Assert.Equal(&H8001200, oParser.FlashData.AppHeader_StartAddress)
         Assert.Equal(enAPPINFO_ID.Rev0, oParser.AppInfoHeader.AppInfoID)
         Assert.Contains("Device:" & vbTab & vbTab & "DEMO-R0", oParser.ToString())
         Assert.Contains("Version:" & vbTab & vbTab & "1.2.3", oParser.ToString())
      Next
   End Sub

   <Theory>
   <InlineData(":10101000000102030405060708090A0B0C0D0E0F59", enCommunicationErrors.RECORDLINE_CHECKSUM_ERROR)>
   <InlineData("X10101000000102030405060708090A0B0C0D0E0F58", enCommunicationErrors.RECORDLINE_PREFIX_ERROR)>
   <InlineData(":10101000000102030405060708090A0B0C0D0E0F5", enCommunicationErrors.RECORDLINE_LENGTH_ERROR)>
   <InlineData(":00000006FA", enCommunicationErrors.RECORDLINE_UNKNOWN_RECTYPE_ERROR)>
   Public Sub ReportsTheFirstBadLine(strBadLine As String, eExpected As enCommunicationErrors)
      Dim lstLines As List(Of String) = Rev0Hex.Split(CChar(vbLf)).ToList()
      lstLines(2) = strBadLine
      Assert.Equal(eExpected, New clsIntelHexFileParser().readHexData(String.Join(vbLf, lstLines)))
   End Sub

   <Fact>
   Public Sub ReportsMissingFileBadFirstLineAndEmptyImage()
      Assert.Equal(enCommunicationErrors.FLASHIMAGE_READ_ERROR, New clsIntelHexFileParser().readHexFile(Path.Combine(Path.GetTempPath(), "missing.hex")))
      Assert.Equal(enCommunicationErrors.FLASHIMAGE_GENERAL_ERROR, New clsIntelHexFileParser().readHexData(":0000000"))
      Assert.Equal(enCommunicationErrors.FLASHIMAGE_INCOMPATIBLE_ERROR, New clsIntelHexFileParser().readHexData(""))
   End Sub

   <Fact>
   Public Sub ImageWithoutHeaderNeedsTheHeaderCheckOff()
      Dim strRaw As String = String.Join(vbLf, ":020000040800F2", ":10100000000102030405060708090A0B0C0D0E0F68", ":00000001FF")
      Dim oParser As New clsIntelHexFileParser()
      Assert.Equal(enCommunicationErrors.GENERAL_ERROR, oParser.readHexData(strRaw))
      Assert.Equal(enCommunicationErrors.OK, oParser.readHexData(strRaw, True))
      Assert.IsType(Of clsAppInfoHeaderNotImplemented)(oParser.AppInfoHeader)
      Assert.Equal(enCommunicationErrors.OK, oParser.readHexFile(TempFile(strRaw), True))
      Assert.Equal(&HF, oParser.FlashData.FlashImageData(&H100F))
   End Sub

   <Fact>
   Public Sub SecondReadOnOneParserStartsFromEmptyBlocks()
      Dim oParser As New clsIntelHexFileParser()
      Assert.Equal(enCommunicationErrors.OK, oParser.readHexData(Rev0Hex))
      Dim strOther As String = String.Join(vbLf, ":020000040800F2", ":01300000AA25", ":00000001FF")
      Assert.Equal(enCommunicationErrors.OK, oParser.readHexData(strOther, True))
      Assert.Equal(&HAA, oParser.FlashData.FlashImageData(&H3000))
      Assert.Equal(&HFF, oParser.FlashData.FlashImageData(&H1200))
      Assert.Empty(oParser.FlashData.AdditionalDataBlocks)
   End Sub

   <Fact>
   Public Sub DataInASecondWindowBecomesAnAdditionalBlock()
      Dim strTwoWindows As String = Rev0Hex.Replace(":00000001FF", ":020000040808EA" & vbLf & ":01000000AA55" & vbLf & ":00000001FF")
      Dim oParser As New clsIntelHexFileParser()
      Assert.Equal(enCommunicationErrors.OK, oParser.readHexData(strTwoWindows))
      Assert.Equal(&HBE, oParser.FlashData.FlashImageData(&H1200))
      Assert.Equal(&HAA, Assert.Single(oParser.FlashData.AdditionalDataBlocks).FlashImageData(0))
   End Sub

   <Fact>
   Public Sub SavesTheImageOneDecimalBytePerLine()
      Dim oParser As New clsIntelHexFileParser()
      oParser.readHexData(Rev0Hex)
      Dim strPath As String = TempFile("", ".txt")
      Assert.True(oParser.FlashData.saveFlashImageData(strPath))
      Dim astrLines As String() = File.ReadAllLines(strPath)
      Assert.Equal(&H80000, astrLines.Length)
      Assert.Equal("15", astrLines(&H100F))
      Assert.Equal("190", astrLines(&H1200))
      Assert.Equal("255", astrLines(0))
   End Sub

   <Theory>
   <InlineData(enMCUType.STM32F10X, &H601, "STM32F100VC")>
   <InlineData(enMCUType.PIC18, 0, "PIC18")>
   <InlineData(enMCUType.NRF51, 0, "BLE")>
   <InlineData(enMCUType.UNKNOWN, 0, "NOTFOUND")>
   Public Sub NamesTheXmlElementOfADevice(eType As enMCUType, iLowVal As Integer, strExpected As String)
      Dim oDevice As New clsFlashImageDevice With {.MCUType = eType, .MCUGroup = enMCUGroup.STM32F100, .LowVal = iLowVal}
      Assert.Equal(strExpected, oDevice.AsString)
   End Sub

   <Fact>
   Public Sub ByteHelpersRoundAndAlign()
      Assert.Equal("01 AB ", clsFlashToolTools.getByteHexDump(New Byte() {1, &HAB}))
      Assert.Equal(8, clsFlashToolTools.getAlignedOffsetForByte(5, 4))
      Assert.Equal(8, clsFlashToolTools.getAlignedOffsetForByte(8, 4))
      Assert.Equal(64, clsFlashToolTools.getAlignedOffset(40, 4))
      Assert.Equal(16, clsFlashToolTools.getByteAlignedAddress(13))
      Assert.Equal(2, clsFlashToolTools.getNumberOfBytes(15))
      Assert.Equal(1, clsFlashToolTools.calcNumberOfBytesFromBitCount(7))
      Assert.Equal(&H10203, clsFlashToolTools.ConvertByteArray2Int({1, 2, 3}, 0, 3, True, False))
      Assert.Equal(-2, clsFlashToolTools.ConvertByteArray2Int({&HFE, &HFF, &HFF, &HFF}, 0, 4, False, False))
   End Sub

   <Fact>
   Public Sub Fm4ResetVectorsEndRightBeforeTheAppHeader()
      Dim oData As New clsFlashData(Communication.Communication.EnumBootloader.SPANSION_CYPRESS_FM4)
      Assert.Equal(&H2000, oData.ResetVector_StartAddress)
      Assert.Equal(clsFlashImageStructure.C_ADDRESS_APPHEADER_START_FM4 - 1, oData.ResetVector_EndAddress)
   End Sub

End Class
