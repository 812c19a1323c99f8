Imports System.Threading
Imports Comm = GarroVik.Communication.Communication

''' <summary>
''' Flashing through IFlasher over LIN and LOGIClink ports, into the stand-in's simulated devices.
''' </summary>
Public Class FlashingTests

   ''' <summary>An IFlasher on a port of the given type holding a control box in firmware mode with oBootloader behind it.</summary>
   Private Shared Function FlasherWithBox(ePort As IPortWrapper.EPortType, eClass As Comm.EnumDeviceClass, oBootloader As IBootloader, oParser As IHexFileParser) As IFlasher
      Dim oPort As New SimulatedPort(ePort)
      Dim oBox As New ControlBox(oPort, Comm.EnumDevice.CONTROLBOX1, eClass, oBootloader)
      Return New clsFlasher(New Comm(oPort), oParser)
   End Function

   Private Shared Function LinImage(eProduct As enProductType) As IHexFileParser
      Dim oParser As New clsIntelHexFileParser()
      Assert.Equal(enCommunicationErrors.OK, oParser.readHexData(IntelHex(Rev3Image(eProduct), &H8000000)))
      Return oParser
   End Function

   <Theory>
   <InlineData(IPortWrapper.EPortType.LINdrive_7PINlin)>
   <InlineData(IPortWrapper.EPortType.USB_BM_SERIAL)>
   Public Sub FlashesAnLdsBootloaderBehindALinControlBox(ePort As IPortWrapper.EPortType)
      Dim oBootloader As New UnknownLDSBootloader(Comm.EnumBootloaderClass.LSU_SVC, Comm.EnumBootloader.LSU_SVC, 256, &H10000)
      Dim oFlasher As IFlasher = FlasherWithBox(ePort, Comm.EnumDeviceClass.LSU_LIN, oBootloader, LinImage(enProductType.AHB921110100AA))
      Assert.Equal(enCommunicationErrors.OK, oFlasher.flashFirmware())
      Assert.Equal("DownloadAppNonEncrypted", oBootloader.DownloadKind)
      Assert.Equal(Enumerable.Range(0, 256).Select(Function(i) CByte(i)), oBootloader.Downloaded.Skip(&H1000).Take(256))
   End Sub

   <Fact>
   Public Sub FlashesACypressJosImageIntoAnHsuBootloader()
      Dim oParser As New clsJosFileParser()
      Assert.Equal(enCommunicationErrors.OK, oParser.readHexData(
         "<flashImageContainer><FlashImageData><AppHeader Rev=""3"" Format=""INTELHEX""><Image><![CDATA[" &
         IntelHex(Rev3Image(enProductType.AHB014110101AA_HSUFL), &H8000000) &
         "]]></Image></AppHeader><FlashImageDataElement TypeEnum=""APPLICATION"" Format=""CYPRESS""><Image><![CDATA[" &
         CyacdImage & "]]></Image></FlashImageDataElement></FlashImageData></flashImageContainer>"))
      Dim oBootloader As New CypressBootloader(Comm.EnumBootloaderClass.HSU_BSL, Comm.EnumBootloader.HSU_BSL, 8, &H1000)
      Dim oFlasher As IFlasher = FlasherWithBox(IPortWrapper.EPortType.USB_CDC, Comm.EnumDeviceClass.HSU_MONO_MULTI, oBootloader, oParser)
      Assert.Equal(enCommunicationErrors.OK, oFlasher.flashFirmware())
      Assert.Equal(2, oBootloader.ReceivedLines.Count)
      Assert.Equal(New Byte() {0, 1, 2, 3, 4, 5, 6, 7}, oBootloader.Flash.Skip(&H10 * 8).Take(8))
   End Sub

   <Fact>
   Public Sub FlashesAnXmcFastLinBootloader()
      Dim oBootloader As New FastLINBootROMBootloader(Comm.EnumBootloaderClass.XMC1400, Comm.EnumBootloader.XMC_BSL, 256, &H4000)
      Dim oFlasher As IFlasher = FlasherWithBox(IPortWrapper.EPortType.ETH_TCP, Comm.EnumDeviceClass.LSU_LIN, oBootloader, LinImage(enProductType.AHB921110100AA))
      Assert.Equal(enCommunicationErrors.OK, oFlasher.flashFirmware())
      Assert.Equal(Enumerable.Range(0, 256).Select(Function(i) CByte(i)), oBootloader.Flash.Skip(&H2000).Take(256))
   End Sub

   <Fact>
   Public Sub RefusesAnImageForAProductTheLinFlasherDoesNotServe()
      Dim oBootloader As New UnknownLDSBootloader(Comm.EnumBootloaderClass.LSU_SVC, Comm.EnumBootloader.LSU_SVC, 256, &H10000)
      Dim oFlasher As IFlasher = FlasherWithBox(IPortWrapper.EPortType.USB_CAN1, Comm.EnumDeviceClass.LSU_LIN, oBootloader, LinImage(enProductType.CBCTP))
      Assert.Equal(enCommunicationErrors.CONTROLBOX_TYPE_NOT_SUPPORTED, oFlasher.flashFirmware())
      Assert.Null(oBootloader.Downloaded)
   End Sub

   <Fact>
   Public Sub UpdatesAnXmcBootloaderLeftActiveOnTheLinPort()
      Dim oPort As New SimulatedPort(IPortWrapper.EPortType.USB_BM_SERIAL)
      Dim oBootloader As New FastLINBootROMBootloader(Comm.EnumBootloaderClass.XMC1400, Comm.EnumBootloader.XMC_BSL, 256, &H4000)
      oPort.Connect(oBootloader)
      Dim oFlasher As IFlasher = New clsFlasher(New Comm(oPort), LinImage(enProductType.AHB921110100AA))
      oFlasher.BootloaderUpdater = True
      Assert.Equal(enCommunicationErrors.OK, oFlasher.flashFirmware())
      Assert.Contains("WritePages", oBootloader.Calls)
   End Sub

   <Fact>
   Public Sub UpdatesTheBootloaderOverLin()
      Dim oBootloader As New UnknownLDSBootloader(Comm.EnumBootloaderClass.LSU_SVC, Comm.EnumBootloader.LSU_SVC, 256, &H10000)
      Dim oFlasher As IFlasher = FlasherWithBox(IPortWrapper.EPortType.LINdrive_7PINlin, Comm.EnumDeviceClass.LSU_LIN, oBootloader, LinImage(enProductType.AHB921110100AA))
      oFlasher.BootloaderUpdater = True
      Assert.Equal(enCommunicationErrors.OK, oFlasher.flashFirmware())
      Assert.Equal("DownloadBootloaderUpdateNonEncrypted", oBootloader.DownloadKind)
   End Sub

   ''' <summary>Collects the flasher's DeviceCountUpdate reports as "index/count".</summary>
   Private Shared Function CountUpdates(oFlasher As IFlasher) As List(Of String)
      Dim lstCounts As New List(Of String)
      oFlasher.DeviceCountUpdate = Sub(iIndex, iCount)
                                      SyncLock lstCounts
                                         lstCounts.Add(iIndex & "/" & iCount)
                                      End SyncLock
                                   End Sub
      Return lstCounts
   End Function

   <Theory>
   <InlineData(IPortWrapper.EPortType.LINdrive_7PINlin, 2)>
   <InlineData(IPortWrapper.EPortType.LINdrive_7PINlin, 3)>
   <InlineData(IPortWrapper.EPortType.USB_BM_SERIAL, 2)>
   <InlineData(IPortWrapper.EPortType.USB_BM_SERIAL, 3)>
   Public Sub FlashesEachOfSeveralLinControlBoxesOnce(ePort As IPortWrapper.EPortType, iBoxes As Integer)
      Dim oPort As New SimulatedPort(ePort)
      Dim aoBootloaders = Enumerable.Range(0, iBoxes).Select(Function(i) New UnknownLDSBootloader(Comm.EnumBootloaderClass.LSU_SVC, Comm.EnumBootloader.LSU_SVC, 256, &H10000)).ToArray()
      For Each oBootloader In aoBootloaders
         Dim oBox As New ControlBox(oPort, Comm.EnumDevice.CONTROLBOX1, Comm.EnumDeviceClass.LSU_LIN, oBootloader)
      Next
      Dim oFlasher As IFlasher = New clsFlasher(New Comm(oPort), LinImage(enProductType.AHB931110100AB))
      Dim lstCounts = CountUpdates(oFlasher)
      Assert.Equal(enCommunicationErrors.OK, oFlasher.flashFirmware())
      Assert.All(aoBootloaders, Sub(b)
                                   Assert.Single(b.Calls, "DownloadAppNonEncrypted")
                                   Assert.Equal(Enumerable.Range(0, 256).Select(Function(i) CByte(i)), b.Downloaded.Skip(&H1000).Take(256))
                                End Sub)
      SpinWait.SpinUntil(Function() lstCounts.Count = iBoxes, 2000)
      Assert.Equal(Enumerable.Range(1, iBoxes).Select(Function(i) i & "/" & iBoxes), lstCounts.OrderBy(Function(s) s))
   End Sub

   <Fact>
   Public Sub FlashesAnLdsBootloaderLeftActiveOnTheLinPort()
      Dim oPort As New SimulatedPort(IPortWrapper.EPortType.USB_BM_SERIAL)
      Dim oBootloader As UnknownLDSBootloader = ActiveBootloaders(oPort, 0)(0)
      Dim oFlasher As IFlasher = New clsFlasher(New Comm(oPort), LinImage(enProductType.AHB931110100AB))
      Assert.Equal(enCommunicationErrors.OK, oFlasher.flashFirmware())
      Assert.Single(oBootloader.Calls, "DownloadAppNonEncrypted")
      Assert.Equal(Enumerable.Range(0, 256).Select(Function(i) CByte(i)), oBootloader.Downloaded.Skip(&H1000).Take(256))
   End Sub

   ''' <summary>LDS bootloaders left active on the port at the given addresses.</summary>
   Private Shared Function ActiveBootloaders(oPort As SimulatedPort, ParamArray aiAddresses() As Integer) As UnknownLDSBootloader()
      Dim aoBootloaders = aiAddresses.Select(Function(a) New UnknownLDSBootloader(Comm.EnumBootloaderClass.LSU_SVC, Comm.EnumBootloader.LSU_SVC, 256, &H8000)).ToArray()
      For i As Integer = 0 To aiAddresses.Length - 1
         aoBootloaders(i).SetAddress(CByte(aiAddresses(i)))
         oPort.Connect(aoBootloaders(i))
      Next
      Return aoBootloaders
   End Function

   <Fact>
   Public Sub FlashesEachLdsBootloaderLeftActiveOnTheLinPortOnce()
      Dim oPort As New SimulatedPort(IPortWrapper.EPortType.USB_BM_SERIAL)
      Dim aoBootloaders = ActiveBootloaders(oPort, 5, 0)
      Dim oFlasher As IFlasher = New clsFlasher(New Comm(oPort), LinImage(enProductType.AHB931110100AB))
      Assert.Equal(enCommunicationErrors.OK, oFlasher.flashFirmware())
      Assert.All(aoBootloaders, Sub(b) Assert.Single(b.Calls, "DownloadAppNonEncrypted"))
   End Sub

   ''' <summary>
   ''' Beside a control box (service address 0), bootloaders left active at 5 and 1 get addresses
   ''' of their own: the one at 5 moves to 2, the one at 1 stays.
   ''' </summary>
   <Fact>
   Public Sub GivesBootloadersLeftActiveBesideABoxAddressesOfTheirOwn()
      Dim oPort As New SimulatedPort(IPortWrapper.EPortType.USB_BM_SERIAL)
      Dim oBox As New ControlBox(oPort, Comm.EnumDevice.CONTROLBOX1, Comm.EnumDeviceClass.LSU_LIN, New UnknownLDSBootloader(Comm.EnumBootloaderClass.LSU_SVC, Comm.EnumBootloader.LSU_SVC, 256, &H8000))
      Dim aoBootloaders = ActiveBootloaders(oPort, 5, 1)
      Dim oFlasher As IFlasher = New clsFlasher(New Comm(oPort), LinImage(enProductType.AHB931110100AB))
      oFlasher.flashFirmware()
      Assert.Equal({2, 1}, aoBootloaders.Select(Function(b) CInt(b.AddressOffset)))
   End Sub

   <Fact>
   Public Sub FlashesSeveralLinBootloadersByMulticast()
      Dim oPort As New SimulatedPort(IPortWrapper.EPortType.USB_BM_SERIAL)
      Dim aoBootloaders = Enumerable.Range(0, 2).Select(Function(i) New UnknownLDSBootloader(Comm.EnumBootloaderClass.LSU_SVC, Comm.EnumBootloader.LSU_SVC, 256, &H10000) With {.MultiCastSupport = True}).ToArray()
      For Each oBootloader In aoBootloaders
         Dim oBox As New ControlBoxXCP(oPort, Comm.EnumDevice.CONTROLBOX1, Comm.EnumDeviceClass.LSU_LIN, oBootloader)
      Next
      Dim oFlasher As IFlasher = New clsFlasher(New Comm(oPort), LinImage(enProductType.AHB921110100AA))
      Assert.False(oFlasher.MulticastFlashing)
      oFlasher.MulticastFlashing = True
      Dim lstCounts = CountUpdates(oFlasher)
      Assert.Equal(enCommunicationErrors.OK, oFlasher.flashFirmware())
      Assert.All(aoBootloaders, Sub(b) Assert.Equal(&H20, b.Downloaded(&H1020)))
      SpinWait.SpinUntil(Function() lstCounts.Count = 2, 2000)
      Assert.Equal({"1/2", "2/2"}, lstCounts.OrderBy(Function(s) s))
   End Sub

   <Fact>
   Public Sub ReadsImagesThroughTheFlasher()
      Dim oFlasher As IFlasher = New clsFlasher(New clsIntelHexFileParser())
      Dim strRaw As String = String.Join(vbLf, ":020000040800F2", ":01300000AA25", ":00000001FF")
      Assert.Equal(enCommunicationErrors.OK, oFlasher.readFlashImageFile(TempFile(Rev0Hex)))
      Assert.Equal(enCommunicationErrors.OK, oFlasher.readFlashImageString(Rev0Hex))
      Assert.Equal(enCommunicationErrors.GENERAL_ERROR, oFlasher.readFlashImageString(strRaw))
      Assert.Equal(enCommunicationErrors.OK, oFlasher.readFlashImageString(strRaw, True))
      Assert.Equal(enCommunicationErrors.OK, oFlasher.readFlashImageFile(TempFile(strRaw), True))
   End Sub

   <Fact>
   Public Sub FlashesALogicLinkDeviceWithTheImageFile()
      Dim strPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".bin")
      File.WriteAllBytes(strPath, {3, 7, 0, 0, 0, 1, 2, 5, 1, 2, 3, 4, &HAA})
      Dim oPort As New SimulatedPort(IPortWrapper.EPortType.LOGIClink)
      Dim oDevice As New LOGIClink(oPort)
      oPort.Connect(oDevice)
      Dim oFlasher As IFlasher = New clsFlasher(New Comm(oPort), New clsLOGIClinkHexFileParser())
      Assert.Equal(enCommunicationErrors.OK, oFlasher.readFlashImageFile(strPath))
      Assert.Equal(enCommunicationErrors.OK, oFlasher.flashFirmware())
      Assert.Equal(strPath, oDevice.FlashedFile)
   End Sub

   <Fact>
   Public Sub LimitsTheDevicesToTheImageClass()
      Dim oPort As New SimulatedPort(IPortWrapper.EPortType.LINdrive_7PINlin)
      Dim oLsu As New UnknownLDSBootloader(Comm.EnumBootloaderClass.LSU_SVC, Comm.EnumBootloader.LSU_SVC, 256, &H10000)
      Dim oHsu As New UnknownLDSBootloader(Comm.EnumBootloaderClass.LSU_SVC, Comm.EnumBootloader.LSU_SVC, 256, &H10000)
      Dim oHsuBox As New ControlBox(oPort, Comm.EnumDevice.CONTROLBOX2, Comm.EnumDeviceClass.HSU_MONO_MULTI, oHsu)
      Dim oLsuBox As New ControlBox(oPort, Comm.EnumDevice.CONTROLBOX1, Comm.EnumDeviceClass.LSU_LIN, oLsu)
      Dim oFlasher As IFlasher = New clsFlasher(New Comm(oPort), LinImage(enProductType.AHB921110100AA))
      Assert.Equal(enCommunicationErrors.OK, oFlasher.flashFirmware(True))
      Assert.NotNull(oLsu.Downloaded)
      Assert.Null(oHsu.Downloaded)
      Assert.Equal(enCommunicationErrors.OK, oFlasher.flashFirmware(Comm.EnumDeviceClass.LSU_LIN))
      Assert.Null(oHsu.Downloaded)
   End Sub

   <Fact>
   Public Sub IdentifierCheckRefusesAnImageForAnotherBootloader()
      Dim oBootloader As New UnknownLDSBootloader(Comm.EnumBootloaderClass.LSU_SVC, Comm.EnumBootloader.LSU_SVC, 256, &H10000)
      Dim oFlasher As IFlasher = FlasherWithBox(IPortWrapper.EPortType.LINdrive_7PINlin, Comm.EnumDeviceClass.LSU_LIN, oBootloader, LinImage(enProductType.AHB921110100AA))
      Assert.Equal(enCommunicationErrors.HEXFILE_INCOMPATIBLE_ERROR, oFlasher.flashFirmware(True, False))
      Assert.Null(oBootloader.Downloaded)
   End Sub

   <Fact>
   Public Sub IdentifierCheckRefusesAnImageForAControlBoxInNormalMode()
      Dim oPort As New SimulatedPort(IPortWrapper.EPortType.LOGIClink)
      Dim oBox As New ControlBox(oPort, Comm.EnumDevice.CB, Comm.EnumDeviceClass.LoadingDevice, New LOGIClink(oPort))
      Dim oFlasher As IFlasher = New clsFlasher(New Comm(oPort), LinImage(enProductType.AHB921110100AA))
      Assert.Equal(enCommunicationErrors.HEXFILE_INCOMPATIBLE_ERROR, oFlasher.flashFirmware(True, False))
   End Sub

   <Fact>
   Public Sub AFlasherThatThrowsGivesTheGeneralError()
      Dim oFlasher As New clsFlasherCAN()
      Assert.Equal(enCommunicationErrors.FLASHING_GENERAL_ERROR, oFlasher.FlashFirmwareThreading(New clsLOGIClinkFlasher(Nothing, "image.bin")))
   End Sub

   <Fact>
   Public Sub RefusesToFlashWithoutCommunicationImageOrOpenPort()
      Assert.Equal(enCommunicationErrors.FLASHING_COMMUNICATION_ERROR, New clsFlasher(LinImage(enProductType.AHB921110100AA)).flashFirmware())
      Dim oPort As New SimulatedPort(IPortWrapper.EPortType.LINdrive_7PINlin)
      Assert.Equal(enCommunicationErrors.GENERAL_ERROR, New clsFlasher(New Comm(oPort), New clsJosFileParser()).flashFirmware())
      oPort.Opens = False
      Assert.Equal(enCommunicationErrors.COMPORT_ERROR, New clsFlasher(New Comm(oPort), LinImage(enProductType.AHB921110100AA)).flashFirmware())
   End Sub

   <Fact>
   Public Sub FastLinFlasherWritesRamAndAlternativeFirmware()
      Dim oImage As IHexFileParser = LinImage(enProductType.AHB921110100AA)
      Dim oBootloader As New FastLINBootROMBootloader(Comm.EnumBootloaderClass.XMC1400, Comm.EnumBootloader.XMC_BSL, 256, &H4000)
      Dim oFlasher As New clsTLEFastLINFlasher(oBootloader, oImage.FlashData)
      Assert.Equal(enCommunicationErrors.OK, oFlasher.flashRam())
      Assert.True(oBootloader.RamApplicationStarted)
      Assert.Equal(CByte(&H7F), oBootloader.Ram(&H1000 + &H7F))
      Assert.Equal(enCommunicationErrors.OK, oFlasher.flashAlternativeFirmware())
      Assert.Equal(CByte(&H7F), oBootloader.Flash(&H2000 + &H7F))
   End Sub

End Class
