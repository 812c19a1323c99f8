''' <summary>
''' clsFlashAppHeaderInfoParser: finding and parsing application info headers Rev0 to Rev6
''' (findAndParseAppHeader, both parseAppHeader overloads, ToString).
''' </summary>
Public Class HeaderTests

#Region "Image builder"

   ''' <summary>
   ''' An 8 KiB STM32-like image, all 0xFF: index 0 = address 0x08000000, a header of revision
   ''' iRev at index &amp;H1200. Every revision carries device "DEMO-APP", App 1.2.3 (Rev3-6:
   ''' 1.2.3.4), build "Dec 15 2025" "12:34:56"; from Rev1 on also OS 2.5.7 and model
   ''' STM32F103_BOOTLOADER_96K (&amp;H600).
   ''' Rev0-2 use 2-byte pointers (low 16 bits, parsed with AddressOffset 0); Rev3-6 use 4-byte
   ''' pointers holding device addresses. With bBigEndian the marker and every U16/U32 are
   ''' written high byte first.
   ''' </summary>
   Friend Shared Function HeaderImage(iRev As Integer, Optional bBigEndian As Boolean = False) As Byte()
      bBigEndianImage = bBigEndian
      Dim b As Byte() = Enumerable.Repeat(CByte(&HFF), &H2000).ToArray()
      ' Strings shared by all revisions: name | build date, build time right after it (Rev0 reads the time at date + 12)
      Put(b, &H1280, "DEMO-APP")
      Put(b, &H12A0, "Dec 15 2025", "12:34:56")
      ' Magic | revision
      Put(b, &H1200, HexBytes(If(bBigEndian, "FEEDFACE", "BEBAFECA")), iRev)
      Select Case iRev
         Case 0, 1
            ' H+5: ptr AppVersion | ptr date (Rev1: ptr to [ptr date, ptr time]) | ptr name | Rev1: ptr W
            Put(b, &H1205, U16(&H1220), U16(If(iRev = 0, &H12A0, &H1230)), U16(&H1280), U16(&H1240))
            Put(b, &H1220, 1, 2, U16(3))                             ' AppVersion 1.2.3
            Put(b, &H1230, U16(&H12A0), U16(&H12AC))                 ' ptr date | ptr time
            ' W: product type 0x105 + BuildType 2 (LE word 0x2105) | OS 2.5.7 | (2 bytes) | model 0x0600 LE
            Put(b, &H1240, U16(&H2105), 2, 5, U16(7), &HFF, &HFF, U16(&H600))
         Case 2
            ' H+5: ptr M | ptr V | ptr name | 1 product | ptr table
            Put(b, &H1205, U16(&H1220), U16(&H1240), U16(&H1280), 1, U16(&H12C0))
            ' M: core freq 24000000 | PL/FW/BT word 0x2412 | model 0x0600 LE | ptr date/time pair | config 0x46 | channels | groups
            Put(b, &H1220, U32(24000000), U16(&H2412), U16(&H600), U16(&H1230), &H46, &H12, &H11)
            Put(b, &H1230, U16(&H12A0), U16(&H12AC))                 ' ptr date | ptr time
            ' V: App 1.2.3 | Config 3.0.1 | OS 2.5.7 | Diag 1.0
            Put(b, &H1240, 1, 2, U16(3), 3, 0, U16(1), 2, 5, U16(7), 1, 0)
            ' Table entry: type 0x105 | ptr name | MaxHW 3, then the name
            Put(b, &H12C0, U16(&H105), U16(&H12C5), 3, "CBCTP")
         Case 3, 4
            ' H+5: model 0x0600 (Rev3 in header order, Rev4 high byte first) | 1 product | ptr D
            Put(b, &H1205, If(iRev = 3, U16(&H600), New Byte() {6, 0}), 1, U32(&H8001240))
            ' D: App 1.2.3 | patch 4 | Diag 1.0 | OS 2.5.7 | Config 3.0.1 | CAS 1.1 | LDP 0.9
            Put(b, &H1240, 1, 2, U16(3), U16(4), 1, 0, 2, 5, U16(7), 3, 0, U16(1), 1, 1, 0, 9)
            ' D+20: 24000000 Hz | word 0x2412 | config 0x46 | channels 0x12 | groups 0x11 | 3 pad
            Put(b, &H1254, U32(24000000), U16(&H2412), &H46, &H12, &H11, 0, 0, 0)
            ' D+32: ptr name | ptr date | ptr time | ptr table
            Put(b, &H1260, U32(&H8001280), U32(&H80012A0), U32(&H80012AC), U32(&H80012C0))
            ' Table entry: type 0x105 | MinHW 1 | MaxHW 3 | ptr name, then the name
            Put(b, &H12C0, U16(&H105), 1, 3, U32(&H80012C8), "CBCTP")
         Case 5, 6
            ' H+5: model 0x0600 high byte first | flags (Rev6: 0x08 = NEAR_4_FAR_4, limit 0 -> 4; unused in Rev5) | ptr T
            Put(b, &H1205, 6, 0, 8, U32(&H8001210))
            ' T: App 1.2.3.4 | Diag 1.0 | OSType 0 | pad | OS 2.5.7 | Config 3.0.1 | FactoryParameter 4.0.0
            Put(b, &H1210, 1, 2, U16(3), U16(4), 1, 0, 0, &HFF, 2, 5, U16(7), 3, 0, U16(1), 4, 0, U16(0))
            If iRev = 5 Then
               ' T+22: AdaptiveParameter 5.0.0 | CASType 0 | CAS 1.1 | LDPType 0 | LDP 0.9 | 0 product lines
               Put(b, &H1226, 5, 0, U16(0), 0, 1, 1, 0, 0, 9, 0)
            Else
               ' T+22: CASType 0 | CAS 1.1 | LDPType 0 | LDP 0.9 | 0 product lines | BOM 7 (aligned)
               Put(b, &H1226, 0, 1, 1, 0, 0, 9, 0)
               Put(b, &H1234, U16(7))
            End If
            ' M: 24000000 Hz | BuildType 2 | runtime FLASH | ext. osc. | no default PS | 4 memo | MF 2 | PWM 1 | groups 1, 1 | 8 nodes | pad | baud 19200
            Put(b, &H1238, U32(24000000), 2, 2, 1, 0, 4, 2, 1, 1, 1, 8, &HFF, &HFF, U32(19200))
            ' S: ptr name | ptr date | ptr time
            Put(b, &H124C, U32(&H8001280), U32(&H80012A0), U32(&H80012AC))
            If iRev = 5 Then
               ' S+12: SVN URL ptr | SVN revision 1234 | no user info
               Put(b, &H1258, U32(&H80012D0), U32(1234), U32(0))
            Else
               ' S+12: ptr VCS | no user info | ptr block table | ptr CRC | no header CRC
               Put(b, &H1258, U32(&H80012C0), U32(0), U32(&H80012E0), U32(&H80012E0), U32(0))
               ' VCS: type SVN | pad | ptr -> [ptr URL | revision 1234]
               Put(b, &H12C0, 0, &HFF, &HFF, &HFF, U32(&H80012C8), U32(&H80012D0), U32(1234))
               ' Block table and CRC share an all-zero struct: no blocks, no CRC chunks
               Put(b, &H12E0, U32(0), U32(0), U32(0), U32(0))
            End If
            Put(b, &H12D0, "svn://demo")
      End Select
      Return b
   End Function

   ''' <summary>
   ''' Rev6 with alignment limit 1 (fields packed, flags &amp;H18) built on HeaderImage(6): one
   ''' product line of two products, the first with three table entries (types &amp;H101-&amp;H103,
   ''' 16 bytes each), the second with one (&amp;H104); two CRC chunks.
   ''' </summary>
   Friend Shared Function PackedRev6Image() As Byte()
      Dim b As Byte() = HeaderImage(6)
      Put(b, &H1207, &H18)
      ' 1 product line | ptr P | BOM 7 | M: 24000000 Hz ... 8 nodes | baud 19200
      Put(b, &H122C, 1, U32(&H8001400), U16(7), U32(24000000), 2, 2, 1, 0, 4, 2, 1, 1, 1, 8, U32(19200))
      ' S: ptr name | ptr date | ptr time | ptr VCS | no user info | ptr block table | ptr CRC | no header CRC
      Put(b, &H1245, U32(&H8001280), U32(&H80012A0), U32(&H80012AC), U32(&H80012C0), U32(0), U32(&H80012E0), U32(&H8001300), U32(0))
      Put(b, &H12C0, 0, U32(&H80012C8))                                ' VCS: type SVN | ptr -> [ptr URL | revision]
      ' CRC: 2 chunks | type 0 | address | byte order 0 | ptr chunks, then the chunks
      Put(b, &H1300, 2, 0, U32(&H8001FFC), 0, U32(&H8001310))
      Put(b, &H1310, U32(&H8000000), U32(&H1000), U32(&H8001000), U32(&HFFC))
      ' P: line 1 | 2 products | ptr list 1 | (2 bytes) | ptr list 2; list: firmware type | entries | ptr entries
      Put(b, &H1400, 1, 2, U32(&H8001420), &HFF, &HFF, U32(&H8001430))
      Put(b, &H1420, 1, 3, U32(&H8001440))
      Put(b, &H1430, 2, 1, U32(&H8001470))
      ' Entries: type | MinHW 1 | MaxHW 3 | ptr name | no variants | pad | ptr variants
      For k As Integer = 0 To 3
         Put(b, &H1440 + k * 16, U16(&H101 + k), 1, 3, U32(&H8001280), 0, &HFF, &HFF, &HFF, U32(0))
      Next
      Return b
   End Function

   Private Shared bBigEndianImage As Boolean

   ''' <summary>Writes bytes (numbers), byte arrays and NUL-terminated ASCII strings from index iAt on.</summary>
   Private Shared Sub Put(b As Byte(), iAt As Integer, ParamArray aItems() As Object)
      For Each oItem As Object In aItems
         Dim btItem As Byte()
         If TypeOf oItem Is String Then
            btItem = System.Text.Encoding.ASCII.GetBytes(CStr(oItem) & vbNullChar)
         ElseIf TypeOf oItem Is Byte() Then
            btItem = DirectCast(oItem, Byte())
         Else
            btItem = {CByte(oItem)}
         End If
         btItem.CopyTo(b, iAt)
         iAt += btItem.Length
      Next
   End Sub

   ''' <summary>Low 16 bits, little-endian unless the image is built big-endian.</summary>
   Private Shared Function U16(iValue As Integer) As Byte()
      Return U32((iValue << 16) Or (iValue And &HFFFF)).Take(2).ToArray()
   End Function

   ''' <summary>32 bits, little-endian unless the image is built big-endian.</summary>
   Private Shared Function U32(iValue As Integer) As Byte()
      Dim btValue As Byte() = BitConverter.GetBytes(iValue)
      If bBigEndianImage Then Array.Reverse(btValue)
      Return btValue
   End Function

   Private Shared Function HexBytes(strHex As String) As Byte()
      Return Enumerable.Range(0, strHex.Length \ 2).Select(Function(i) Convert.ToByte(strHex.Substring(i * 2, 2), 16)).ToArray()
   End Function

#End Region

   <Theory>
   <InlineData(0, "Version:" & vbTab & vbTab & "1.2.3")>
   <InlineData(1, "Version:" & vbTab & vbTab & "1.2.3")>
   <InlineData(2, "AppVersion:" & vbTab & vbTab & "1.2.3")>
   <InlineData(3, "AppVersion/SecretPatchLvl:" & vbTab & "1.2.3.4")>
   <InlineData(4, "AppVersion/SecretPatchLvl:" & vbTab & "1.2.3.4")>
   <InlineData(5, "AppVersion:" & vbTab & vbTab & "1.2.3.4")>
   <InlineData(6, "AppVersion:" & vbTab & vbTab & "1.2.3.4")>
   Public Sub ParsesEveryRevision(iRev As Integer, strVersionLine As String)
      Dim oParser As New clsFlashAppHeaderInfoParser(HeaderImage(iRev))
      Dim ePlatform As enTargetPlatformType = enTargetPlatformType.Unknown
      ' The scan handles Rev3-6 only; Rev0-2 are parsed at their known index.
      Dim eResult As enCommunicationErrors = If(iRev <= 2, oParser.parseAppHeader(ePlatform, &H1200), oParser.findAndParseAppHeader(ePlatform))

      Assert.Equal(enCommunicationErrors.OK, eResult)
      Assert.Equal(CType(iRev, enAPPINFO_ID), oParser.AppInfoHeader.AppInfoID)
      Assert.Equal(&H1200, oParser.AppHeader_StartAddressInByteArray)
      ' Rev0 has no model and keeps the caller's platform; from Rev1 on the header's MCU type sets it.
      Assert.Equal(If(iRev = 0, enMCUType.UNKNOWN, enMCUType.STM32F10X), oParser.AppInfoHeader.MCUType)
      Assert.Equal(If(iRev = 0, enTargetPlatformType.Unknown, enTargetPlatformType.STM32), ePlatform)
      Dim oHeader As clsAppInfoHeaderAbstract = DirectCast(oParser.AppInfoHeader, clsAppInfoHeaderAbstract)
      Assert.Equal("DEMO-APP", oHeader.DeviceOrFirmwareName)
      Assert.Equal("Dec 15 2025", oHeader.BuildDateString)
      Assert.Equal("12:34:56", oHeader.BuildTimeString)
      ' Rev0/1 end lines with vbCrLf, Rev2-6 with AppendLine.
      Dim strText As String = oParser.ToString()
      Assert.Contains(strVersionLine & If(iRev <= 1, vbCrLf, Environment.NewLine), strText)
      Assert.DoesNotContain("No further info available!", strText)
   End Sub

   ''' <summary>
   ''' Rev3 image patched, found by the scan: a byte equal to the marker's first byte just before
   ''' it does not hide it; Rev0-2 and unknown revisions are not auto-detected; a big-endian
   ''' marker reads the model big-endian, then Rev3 is refused as little-endian only; models must
   ''' be enMCUModel members that map to an MCU type.
   ''' </summary>
   <Theory>
   <InlineData(&H11FF, "BE", enCommunicationErrors.OK)>
   <InlineData(&H1204, "00", enCommunicationErrors.GENERAL_ERROR)>
   <InlineData(&H1204, "09", enCommunicationErrors.GENERAL_ERROR)>
   <InlineData(&H1200, "FEEDFACE030600", enCommunicationErrors.FLASHIMAGE_PARSING_ERROR)>
   <InlineData(&H1205, "0000", enCommunicationErrors.FLASHIMAGE_PARSING_ERROR)>
   <InlineData(&H1205, "0406", enCommunicationErrors.BOOTLOADER_NOT_SUPPORTED)>
   Public Sub ScansPatchedRev3(iAt As Integer, strPatch As String, eExpected As enCommunicationErrors)
      Dim btImage As Byte() = HeaderImage(3)
      Put(btImage, iAt, HexBytes(strPatch))
      Assert.Equal(eExpected, New clsFlashAppHeaderInfoParser(btImage).findAndParseAppHeader(enTargetPlatformType.Unknown))
   End Sub

   ''' <summary>
   ''' Parsing at an index: no magic there, or a Rev2 header whose model (M+6) maps to no MCU type
   ''' (the header itself parses; the parser refuses the UNKNOWN type).
   ''' </summary>
   <Theory>
   <InlineData(&H1210, &H1226, "", enCommunicationErrors.WRONG_MAGICNUMBER_ERROR)>
   <InlineData(&H1200, &H1226, "0000", enCommunicationErrors.FLASHIMAGE_PARSING_ERROR)>
   Public Sub ParseAtIndexRefusesRev2(iIndex As Integer, iAt As Integer, strPatch As String, eExpected As enCommunicationErrors)
      Dim btImage As Byte() = HeaderImage(2)
      Put(btImage, iAt, HexBytes(strPatch))
      Assert.Equal(eExpected, New clsFlashAppHeaderInfoParser(btImage).parseAppHeader(enTargetPlatformType.STM32, iIndex))
   End Sub

   <Fact>
   Public Sub UnknownRevisionIsNotSupported()
      Dim btImage As Byte() = HeaderImage(3)
      btImage(&H1204) = 9
      Dim oParser As New clsFlashAppHeaderInfoParser(btImage)
      Assert.NotEqual(enCommunicationErrors.OK, oParser.parseAppHeader(enTargetPlatformType.STM32, &H1200))
      Dim oHeader As clsAppInfoHeaderRevNotSupported = Assert.IsType(Of clsAppInfoHeaderRevNotSupported)(oParser.AppInfoHeader)
      Assert.Equal(9, oHeader.AppInfoRev)
      Assert.Equal(enAPPINFO_ID.UNKNOWN, oHeader.AppInfoID)
      Assert.Equal("AppInfo Rev. 9", oParser.ToString())
   End Sub

   ''' <summary>
   ''' The public overload takes a device address and an MCU type. The image is cut to &amp;H1300
   ''' bytes so pointers only land right when AddressOffset is subtracted before the modulo.
   ''' </summary>
   <Theory>
   <InlineData(enMCUType.STM32F10X, enCommunicationErrors.OK, enAPPINFO_ID.Rev3)>
   <InlineData(enMCUType.RENESAS_RL78, enCommunicationErrors.OK, enAPPINFO_ID.Rev3)>
   <InlineData(enMCUType.CYPRESS_PSOC4, enCommunicationErrors.UNKNOWN_DEVICE_TYPE, enAPPINFO_ID.UNKNOWN)>
   Public Sub ParsesAtDeviceAddress(eMCUType As enMCUType, eExpected As enCommunicationErrors, eRev As enAPPINFO_ID)
      Dim oParser As New clsFlashAppHeaderInfoParser(HeaderImage(3).Take(&H1300).ToArray(), &H8000000)
      Assert.Equal(eExpected, oParser.parseAppHeader(eMCUType, &H8001200))
      Assert.Equal(eRev, oParser.AppInfoHeader.AppInfoID)
      If eExpected = enCommunicationErrors.OK Then Assert.Equal("DEMO-APP", DirectCast(oParser.AppInfoHeader, clsAppInfoHeaderAbstract).DeviceOrFirmwareName)
   End Sub

   ''' <summary>
   ''' Product tables: Rev2 name pointers relocated by the address offset (image cut to start at
   ''' &amp;H1000), Rev4 big-endian types, and Rev6 entries of every product (16-byte stride) with
   ''' CRC chunks found at the header's alignment limit.
   ''' </summary>
   <Theory>
   <InlineData(2, False, "261")>
   <InlineData(4, True, "261")>
   <InlineData(6, False, "257 258 259 260")>
   Public Sub ReadsEveryProductOfTheTable(iRev As Integer, bBigEndian As Boolean, strTypes As String)
      Dim btImage As Byte() = If(iRev = 6, PackedRev6Image(), HeaderImage(iRev, bBigEndian))
      Dim iOffset As Integer = If(iRev = 2, &H1000, 0)
      Dim oParser As New clsFlashAppHeaderInfoParser(btImage.Skip(iOffset).ToArray(), iOffset)
      Assert.Equal(enCommunicationErrors.OK, oParser.parseAppHeader(enTargetPlatformType.STM32, &H1200 - iOffset))
      Dim oHeader As clsAppInfoHeaderAbstract = DirectCast(oParser.AppInfoHeader, clsAppInfoHeaderAbstract)
      Assert.Equal(strTypes, String.Join(" ", oHeader.SupportedProductInfoList.Select(Function(o) CInt(o.ProductType))))
      Assert.Equal(If(iRev = 6, "DEMO-APP", "CBCTP"), oHeader.SupportedProductInfoList(0).ProductName)
      If iRev = 6 Then Assert.Equal({&H8000000, &H1000, &H8001000, &HFFC}, oHeader.CRCBlockOrganization.CRCBlocks.SelectMany(Function(o) {o.BaseAddress, o.Size}))
   End Sub

   ''' <summary>The text ToString gives for the Rev3 header of HeaderImage(3) ("\t" = tab).</summary>
   <Fact>
   Public Sub Rev3ToStringListsEveryField()
      Dim oParser As New clsFlashAppHeaderInfoParser(HeaderImage(3))
      Assert.Equal(enCommunicationErrors.OK, oParser.findAndParseAppHeader(enTargetPlatformType.Unknown))
      Dim astrLines As String() = {
         "AppHeader:\t\tRev3", "Device:\t\t\tDEMO-APP", "ProductLine:\t\tHOME_CARE", "FirmwareType:\t\tHOME_CARE_PLATFORM", "BuildType:\t\tRELEASE", "",
         "AppVersion:\t\t1.2.3", "AppVersion/SecretPatchLvl:\t1.2.3.4", "ConfigVersion:\t\t3.0.1", "OSVersion:\t\t2.5.7", "DiagVersion:\t\t1.0", "CASVersion:\t\t1.1", "LDPVersion:\t\t0.9", "",
         "Build date:\t\tDec 15 2025", "Build time:\t\t12:34:56", "",
         "Param. Runtime Loc.:\tFLASH", "Ext. Oscillator:\t\tTrue", "Default PS incl.:\t\tFalse", "",
         "MCUType:\t\tSTM32F10X", "MCUGroup:\t\tSTM32F100", "MCUModel:\t\tSTM32F103_BOOTLOADER_96K", "MCUCoreFrequ.:\t\t24000000", "",
         "MotorChannels:\t\t3", "PWMChannels:\t\t1", "MFChannels:\t\t2", "MotorGroups:\t\t2", "PWMGroups:\t\t1", "MFGroups:\t\t1", "MemoPositions:\t\t4", "",
         "Supported Products:", "CBCTP/CBCTP   Supported HW Rev. 1 up to Rev. 3", ""}
      Assert.Equal(String.Join(Environment.NewLine, astrLines).Replace("\t", vbTab), oParser.ToString())
   End Sub

End Class
