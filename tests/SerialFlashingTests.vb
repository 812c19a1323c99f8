Imports Comm = GarroVik.Communication.Communication

''' <summary>
''' Flashing through IFlasher over serial (COM) and PEAK (CAN) ports, and killing ID codes.
''' </summary>
Public Class SerialFlashingTests

   ''' <summary>An IFlasher for the Rev3 STM32 test image on a port of the given type holding oDevice.</summary>
   Private Shared Function FlasherWith(ePort As IPortWrapper.EPortType, oDevice As IBootloader) As IFlasher
      Dim oPort As New SimulatedPort(ePort)
      oPort.Connect(oDevice)
      Dim oParser As New clsIntelHexFileParser()
      Assert.Equal(enCommunicationErrors.OK, oParser.readHexData(IntelHex(Rev3Image(enProductType.CBCTP), &H8000000)))
      Return New clsFlasher(New Comm(oPort), oParser)
   End Function

   Private Shared ReadOnly Application As Byte() = Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToArray()

   <Fact>
   Public Sub FlashesAnLdBootloaderOverSerial()
      Dim oBootloader As New UnknownLDBootloader(Comm.EnumBootloaderClass.LD, Comm.EnumBootloader.LDBL_V3_0_0, 256, &H10000)
      Assert.Equal(enCommunicationErrors.OK, FlasherWith(IPortWrapper.EPortType.SERIAL, oBootloader).flashFirmware())
      Assert.Equal({"Connect", "GetBootloaderInfo", "WriteResetVector", "WritePages", "WriteAppHeader", "SendReadyCommand"}, oBootloader.Calls)
      Assert.Equal(Application, oBootloader.Flash.Skip(&H2000).Take(256))
      Assert.Equal(New Byte() {0, &H50, 0, &H20}, oBootloader.Flash.Skip(&H1000).Take(4))
      Assert.Equal(New Byte() {&HBE, &HBA, &HFE, &HCA}, oBootloader.Flash.Skip(&H1200).Take(4))
      Assert.True(oBootloader.ReadyReceived)
   End Sub

   <Fact>
   Public Sub FlashesA4R8CBootloaderOverPeak()
      Dim oBootloader As New LDBootloader4R8CSTM32FM4STM8(Comm.EnumBootloaderClass.LD, Comm.EnumBootloader.LD4R8CSTM32FM4STM8_CAN, 256, &H10000)
      Assert.Equal(enCommunicationErrors.OK, FlasherWith(IPortWrapper.EPortType.PEAK, oBootloader).flashFirmware())
      Assert.Equal({"Connect", "GetBootloaderInfo", "WriteResetVector", "WritePages", "WriteAppHeader", "SendReadyCommand"}, oBootloader.Calls)
      Assert.Equal(Application, oBootloader.Flash.Skip(&H2000).Take(256))
   End Sub

   <Fact>
   Public Sub FlashesAPicBootloaderOverSerial()
      Dim oBootloader As New PICBootloader(Comm.EnumBootloaderClass.CC, Comm.EnumBootloader.PICBootloader, 64, &H80000)
      Assert.Equal(enCommunicationErrors.OK, FlasherWith(IPortWrapper.EPortType.SERIAL, oBootloader).flashFirmware())
      Assert.Equal({"Connect", "GetBootloaderInfo", "EraseFlashMemory", "WriteFlashMemory", "EraseEEPROM", "RunApplication"}, oBootloader.Calls)
      Assert.Equal(Application, oBootloader.Flash.Skip(&H2000).Take(256))
   End Sub

   <Theory>
   <InlineData(False)>
   <InlineData(True)>
   Public Sub FlashesASimplicityFrameAdapter(bBetaLegacy As Boolean)
      Dim oBootloader As New UnknownLDBootloader(Comm.EnumBootloaderClass.SF_BLE, Comm.EnumBootloader.LogicLinkAdapter, 1024, &H10000)
      Dim oFlasher As IFlasher = FlasherWith(IPortWrapper.EPortType.SERIAL, oBootloader)
      oFlasher.SIMPLICITYframe_Adapter_BETA_LEGACY_SUPPORT = bBetaLegacy
      Assert.Equal(enCommunicationErrors.OK, oFlasher.flashFirmware())
      ' The beta-legacy flasher writes no app header.
      Assert.Equal(Not bBetaLegacy, oBootloader.Calls.Contains("WriteAppHeader"))
      Assert.Equal(Application, oBootloader.Flash.Skip(&H2000).Take(256))
      Assert.True(oBootloader.ReadyReceived)
   End Sub

   <Fact>
   Public Sub EntersTheBootloaderOfAControlBoxFirst()
      Dim oBootloader As New UnknownLDBootloader(Comm.EnumBootloaderClass.LD, Comm.EnumBootloader.LDBL_V3_0_0, 256, &H10000)
      Dim oPort As New SimulatedPort(IPortWrapper.EPortType.SERIAL)
      Dim oBox As New ControlBox(oPort, Comm.EnumDevice.CB, Comm.EnumDeviceClass.LoadingDevice, oBootloader)
      Dim oParser As New clsIntelHexFileParser()
      oParser.readHexData(IntelHex(Rev3Image(enProductType.CBCTP), &H8000000))
      Dim oFlasher As IFlasher = New clsFlasher(New Comm(oPort), oParser)
      Assert.Equal(enCommunicationErrors.OK, oFlasher.flashFirmware())
      Assert.True(oBox.InBootloader)
      Assert.Equal(Application, oBootloader.Flash.Skip(&H2000).Take(256))
   End Sub

   <Fact>
   Public Sub RefusesUnhandledBootloadersAndRefusedSteps()
      Dim oOther As New UnknownLDBootloader(Comm.EnumBootloaderClass.LD_BT, Comm.EnumBootloader.LDBL_V3_0_0, 256, &H10000)
      Assert.Equal(enCommunicationErrors.CONTROLBOX_TYPE_NOT_SUPPORTED, FlasherWith(IPortWrapper.EPortType.SERIAL, oOther).flashFirmware())
      Assert.Empty(oOther.Calls)
      Dim oSmall As New UnknownLDBootloader(Comm.EnumBootloaderClass.LD, Comm.EnumBootloader.LDBL_V3_0_0, 256, &H1800)
      Assert.Equal(enCommunicationErrors.BOOTLOADER_CMDWRITEPAGE_ERROR, FlasherWith(IPortWrapper.EPortType.SERIAL, oSmall).flashFirmware())
      Assert.False(oSmall.ReadyReceived)
   End Sub

   <Theory>
   <InlineData(Comm.EnumBootloaderClass.LD)>
   <InlineData(Comm.EnumBootloaderClass.CC)>
   <InlineData(Comm.EnumBootloaderClass.HID_LD)>
   Public Sub KillsTheIdCodesOfAnLdUnit(eClass As Comm.EnumBootloaderClass)
      Dim oBootloader As New LDBootloader(eClass, Comm.EnumBootloader.LDBL_V3_0_0, 256, &H10000)
      Assert.Equal(enCommunicationErrors.OK, FlasherWith(IPortWrapper.EPortType.SERIAL, oBootloader).killIDCodes())
      Assert.Equal(New Byte() {&HFF, 0, &HFF, 0, &HFF, &HFF, &HFF, 0, &HFF, 0, &HFF, 0, &HFF, 0, &HFF, 0}, oBootloader.Flash.Skip(&HFFDF).Take(16))
      Assert.Equal(CByte(&HFF), oBootloader.Flash(&HFFDE))
   End Sub

   <Fact>
   Public Sub KillingIdCodesStopsWhenTheBootloaderInfoFails()
      Dim oBootloader As New LDBootloader(Comm.EnumBootloaderClass.LD, Comm.EnumBootloader.LDBL_V3_0_0, 256, &H10000) With {.FailOn = "GetBootloaderInfo"}
      Assert.Equal(enCommunicationErrors.BOOTLOADER_CMDBLINF_ERROR, FlasherWith(IPortWrapper.EPortType.SERIAL, oBootloader).killIDCodes())
   End Sub

   <Theory>
   <InlineData(Comm.EnumBootloaderClass.SF_BLE)>
   <InlineData(Comm.EnumBootloaderClass.LD_BT)>
   <InlineData(Comm.EnumBootloaderClass.HID_CC)>
   Public Sub DoesNotKillIdCodesOfOtherBootloaders(eClass As Comm.EnumBootloaderClass)
      Dim oBootloader As New LDBootloader(eClass, Comm.EnumBootloader.LDBL_V3_0_0, 256, &H10000)
      Assert.Equal(enCommunicationErrors.CONTROLBOX_TYPE_NOT_SUPPORTED, FlasherWith(IPortWrapper.EPortType.SERIAL, oBootloader).killIDCodes())
      Assert.Empty(oBootloader.Calls)
   End Sub

   <Fact>
   Public Sub KillingIdCodesNeedsACommunicationObject()
      Assert.Equal(enCommunicationErrors.BOOTLOADER_COMMUNICATION_ERROR, New clsFlasher(New clsIntelHexFileParser()).killIDCodes())
   End Sub

End Class
