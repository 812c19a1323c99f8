' Front end for reading a hex image and for flashing or unlocking a connected device. Reading is
' passed straight to the IHexFileParser. flashFirmware opens the communication port with up to
' five retries, picks a sub-flasher from the port type, copies this object's parser, callbacks and
' options into it, and returns its result. killIDCodes opens the port the same way and builds an
' LD flasher from the bootloader class the communication object detects. A Communication object
' and a parsed image must be supplied before flashing.
Imports GarroVik.FlashTool.Flash.clsFlashStatus
Imports GarroVik.Communication
Imports GarroVik.Communication.IFlashData

Public Class clsFlasher
   Implements IFlasher

   Public Const C_USE_SF_BLE_BETA_BOOTLOADER_UPDATE_FAILS As Boolean = False

   Private oFlashImageParser As IHexFileParser
   Private oComm As GarroVik.Communication.Communication
   Private bCheckHexFileControlboxIdentifier As Boolean = False
   Private oInfoDelegate As Action(Of String)
   Private oPercentageDelegate As Action(Of Integer)
   Private Const C_FLASH_NOT_DETECTED_LOGICLINK As Boolean = False
   Public Property SIMPLICITYframe_Adapter_BETA_LEGACY_SUPPORT As Boolean = False Implements IFlasher.SIMPLICITYframe_Adapter_BETA_LEGACY_SUPPORT
   Public Sub New(ByVal oFlashImageParserObject As IHexFileParser)
      Me.oFlashImageParser = oFlashImageParserObject
      Me.SIMPLICITYframe_Adapter_BETA_LEGACY_SUPPORT = False
      ' The configured UseMulticast value, defaulting to False, replaces the True from the
      ' property's initializer, so each instance starts from the application settings.
      MulticastFlashing = GarroVik.Communication.Utilities.clsSettings.getConfigBoolean(My.Settings, GarroVik.Communication.Utilities.clsSettings.ESettingsSectionGroup.applicationSettings, "UseMulticast", False, False)
   End Sub
   Public Sub New(ByVal oCommunication As Communication.Communication, ByVal oFlashImageParserObject As IHexFileParser)
      ' Chains to the first constructor so the settings are loaded before the communication object
      ' is stored.
      Me.New(oFlashImageParserObject)
      Me.oComm = oCommunication
   End Sub
   Friend Property FlashImageParser As IHexFileParser
      Get
         Return oFlashImageParser
      End Get
      Set(value As IHexFileParser)
         oFlashImageParser = value
      End Set
   End Property
   Friend Property InfoUpdateDelegate As Action(Of String)
      Get
         Return oInfoDelegate
      End Get
      Set(value As Action(Of String))
         oInfoDelegate = value
      End Set
   End Property
   Friend Property PercentageUpdateDelegate As Action(Of Integer)
      Get
         Return oPercentageDelegate
      End Get
      Set(value As Action(Of Integer))
         oPercentageDelegate = value
      End Set
   End Property
   Friend Property CheckHexFileControlboxIdentifier As Boolean
      Get
         Return bCheckHexFileControlboxIdentifier
      End Get
      Set(value As Boolean)
         bCheckHexFileControlboxIdentifier = value
      End Set
   End Property
   Friend Property CBCommunicationObject As GarroVik.Communication.Communication
      Get
         Return oComm
      End Get
      Set(value As GarroVik.Communication.Communication)
         oComm = value
      End Set
   End Property
   Public Property BootloaderUpdater As Boolean = False Implements IFlasher.BootloaderUpdater
   Public Property MulticastFlashing As Boolean = True Implements IFlasher.MulticastFlashing
   Public Property DeviceCountUpdate As Action(Of Integer, Integer) Implements IFlasher.DeviceCountUpdate

   Friend Function readFlashImageString(ByVal strHexData As String) As enCommunicationErrors Implements IFlasher.readFlashImageString
      Return oFlashImageParser.readHexData(strHexData)
   End Function
   Friend Function readFlashImageString(ByVal strHexData As String, ByVal bIgnoreAppHeaderCheck As Boolean) As enCommunicationErrors Implements IFlasher.readFlashImageString
      Return oFlashImageParser.readHexData(strHexData, bIgnoreAppHeaderCheck)
   End Function
   Friend Function readFlashImageFile(ByVal strHexFilePath As String) As enCommunicationErrors Implements IFlasher.readFlashImageFile
      ' Passes False for bIgnoreAppHeaderCheck to the two-argument overload.
      Return readFlashImageFile(strHexFilePath, False)
   End Function
   Friend Function readFlashImageFile(ByVal strHexFilePath As String, ByVal bIgnoreAppHeaderCheck As Boolean) As enCommunicationErrors Implements IFlasher.readFlashImageFile
      Dim tStart As Date = DateTime.Now
      Return oFlashImageParser.readHexFile(strHexFilePath, bIgnoreAppHeaderCheck)
   End Function

   Friend Function killIDCodes() As enCommunicationErrors Implements IFlasher.killIDCodes
      Dim oResult As enCommunicationErrors = enCommunicationErrors.OK
      ' Without a communication object there is no port to open, so the method returns before any
      ' port handling.
      If oComm Is Nothing Then
         Return enCommunicationErrors.BOOTLOADER_COMMUNICATION_ERROR
      End If
      Dim bComPortIsOpen As Boolean = oComm.PortIsOpen
      If bComPortIsOpen = False Then
         oComm.Open()
      End If
      ' The flag was read before the Open above, so when the port started closed this loop runs at
      ' least once. Each pass reopens, rereads the state and waits one second, for at most five
      ' passes (iRetries 0 to 4).
      Dim iRetries As Integer = 0
      While bComPortIsOpen = False And iRetries <= 4
         iRetries += 1
         oComm.Open()
         bComPortIsOpen = oComm.PortIsOpen
         System.Threading.Thread.Sleep(1000) '1 sec bis zum Retry (damit manche Controlboxen sich wieder aufraeumen)
      End While

      ' Returning here skips LBLEND, so no Close is attempted after a failed open.
      If Not oComm.PortIsOpen Then Return enCommunicationErrors.COMPORT_ERROR
      System.Windows.Forms.Application.DoEvents()
      If oResult <> enCommunicationErrors.OK Then GoTo LBLEND
      Dim oLDFlasher As IConcreteFlasher = Nothing
      If oComm Is Nothing Then
         oResult = enCommunicationErrors.BOOTLOADER_COMMUNICATION_ERROR
         GoTo LBLEND
      End If

      Try
         ' The bootloader class detected on the device selects the handler. CC and HID_LD pass the
         ' bootloader cast to LDBootloader, LD passes it as is, and each of these also receives
         ' the info callback. SF_BLE, LD_BT, HID_CC and any other class end with
         ' CONTROLBOX_TYPE_NOT_SUPPORTED and no flasher.
         Select Case oComm.GetConnectedBootloader(GarroVik.Communication.Communication.EDeviceClassification.ipccDevice)
            Case GarroVik.Communication.Communication.EnumBootloaderClass.CC
               oComm.Bootloader.InfoUpdateDelegate = InfoUpdateDelegate : oLDFlasher = New clsLDFlasher(CType(oComm.Bootloader, GarroVik.Communication.LDBootloader))
            Case GarroVik.Communication.Communication.EnumBootloaderClass.HID_LD
               oComm.Bootloader.InfoUpdateDelegate = InfoUpdateDelegate : oLDFlasher = New clsLDFlasher(CType(oComm.Bootloader, GarroVik.Communication.LDBootloader))
            Case GarroVik.Communication.Communication.EnumBootloaderClass.SF_BLE
               oResult = enCommunicationErrors.CONTROLBOX_TYPE_NOT_SUPPORTED
            Case GarroVik.Communication.Communication.EnumBootloaderClass.LD_BT
               oResult = enCommunicationErrors.CONTROLBOX_TYPE_NOT_SUPPORTED
            Case GarroVik.Communication.Communication.EnumBootloaderClass.HID_CC
               oResult = enCommunicationErrors.CONTROLBOX_TYPE_NOT_SUPPORTED
            Case GarroVik.Communication.Communication.EnumBootloaderClass.LD
               oComm.Bootloader.InfoUpdateDelegate = InfoUpdateDelegate : oLDFlasher = New clsLDFlasher(oComm.Bootloader)
            Case Else
               oResult = enCommunicationErrors.CONTROLBOX_TYPE_NOT_SUPPORTED
         End Select

         ' oLDFlasher is set only in the branches that leave oResult at OK, so this guard prevents
         ' a call on Nothing.
         If oResult = enCommunicationErrors.OK Then
            oResult = oLDFlasher.killIDCodes()
         End If
      Catch ex As Exception
         ' Any exception during detection or unlocking, including a failed cast, becomes
         ' FLASHING_GENERAL_ERROR, and the cleanup below still runs.
         oResult = enCommunicationErrors.FLASHING_GENERAL_ERROR
      End Try

LBLEND:
      ' Close runs only when the flag is still false; a port opened by this method is left open.
      If Not bComPortIsOpen Then
         oComm.Close()
      End If
      ' Lets the Windows Forms message loop process pending messages before returning, since the
      ' retry sleeps and device work block the calling thread.
      System.Windows.Forms.Application.DoEvents()
      Return oResult
   End Function
   Friend Function flashFirmware() As enCommunicationErrors Implements IFlasher.flashFirmware
      ' Without auto-detect, the sub-flasher receives noDevice as its device class limit.
      Return flashFirmware(GarroVik.Communication.Communication.EnumDeviceClass.noDevice)
   End Function
   Friend Function flashFirmware(ByVal bCheckHexFileControlboxIdentifier As Boolean, ByVal bFlashImageDeviceAutoDetect As Boolean) As enCommunicationErrors Implements IFlasher.flashFirmware
      ' Stored on this instance, so the setting also applies to later flashFirmware calls.
      Me.CheckHexFileControlboxIdentifier = bCheckHexFileControlboxIdentifier
      If bFlashImageDeviceAutoDetect Then
         ' The device classes come from the parsed image, so the image must be read before this
         ' call.
         Return flashFirmware(FlashImageParser.getSupportedDeviceClasses)
      Else
         Return flashFirmware(GarroVik.Communication.Communication.EnumDeviceClass.noDevice)
      End If

   End Function

   Friend Function flashFirmware(ByVal bFlashImageDeviceAutoDetect As Boolean) As enCommunicationErrors Implements IFlasher.flashFirmware
      If bFlashImageDeviceAutoDetect Then
         Return flashFirmware(FlashImageParser.getSupportedDeviceClasses)
      Else
         Return flashFirmware(GarroVik.Communication.Communication.EnumDeviceClass.noDevice)
      End If
   End Function

   Friend Function flashFirmware(ByVal oLimitToDeviceClass As GarroVik.Communication.Communication.EnumDeviceClass) As enCommunicationErrors Implements IFlasher.flashFirmware
      Dim oResult As enCommunicationErrors = enCommunicationErrors.OK
      Dim tStart As Date = DateTime.Now
      If oComm Is Nothing Then Return enCommunicationErrors.FLASHING_COMMUNICATION_ERROR
      ' FlashData comes from the parser after one of the read methods has run; without it nothing
      ' is flashed.
      If FlashImageParser Is Nothing OrElse FlashImageParser.FlashData Is Nothing Then Return enCommunicationErrors.GENERAL_ERROR
      If oComm.PortIsOpen = False Then oComm.Open()

      ' Read after the first Open, so the retry loop runs only when that attempt failed, with up
      ' to five more attempts one second apart.
      Dim bComPortIsOpen As Boolean = oComm.PortIsOpen
      Dim oFlasher As clsSubFlasher = Nothing

      Dim iRetries As Integer = 0
      While bComPortIsOpen = False And iRetries <= 4
         iRetries += 1
         oComm.Open()
         bComPortIsOpen = oComm.PortIsOpen
         System.Threading.Thread.Sleep(1000) '1 sec bis zum Retry (damit manche Controlboxen sich wieder aufraeumen)
      End While


      ' Connect is called with the port wrapper before the open state is checked, so it runs even
      ' when opening failed.
      GarroVik.Communication.USB2LOGICdrive.Connect(oComm.SerialPort)
      If Not bComPortIsOpen Then Return enCommunicationErrors.COMPORT_ERROR
      If oResult <> enCommunicationErrors.OK Then GoTo LBLEND

      ' LINdrive, USB_CAN1, USB_CDC, ETH_TCP and the four serial LIN port types all share the LIN
      ' flasher. Any other port type gives FLASHER_GENERAL_ERROR.
      Select Case oComm.SerialPort.PortType
         Case IPortWrapper.EPortType.SERIAL : oFlasher = New clsFlasherCOM
         Case IPortWrapper.EPortType.PEAK : oFlasher = New clsFlasherCAN
         Case IPortWrapper.EPortType.LOGIClink : oFlasher = New clsFlasherLOGIClink
         Case IPortWrapper.EPortType.LINdrive_7PINlin, IPortWrapper.EPortType.USB_CAN1, IPortWrapper.EPortType.USB_CDC, IPortWrapper.EPortType.ETH_TCP : oFlasher = New clsFlasherLIN
         Case IPortWrapper.EPortType.USB_BM_SERIAL, IPortWrapper.EPortType.USB_HID_OVER_SERIAL, IPortWrapper.EPortType.USB_HID_SERIAL_MC2, IPortWrapper.EPortType.UART : oFlasher = New clsFlasherLIN
         ' An unsupported port type leaves oFlasher as Nothing, and the check below jumps to
         ' cleanup with FLASHER_GENERAL_ERROR.
         Case Else : oResult = enCommunicationErrors.FLASHER_GENERAL_ERROR
      End Select
      If oFlasher Is Nothing Then GoTo LBLEND
      If oResult <> enCommunicationErrors.OK Then GoTo LBLEND

      ' The settings are copied once at this point, so changing this object's properties later
      ' does not change the sub-flasher's values.
      oFlasher.FlashImageParser = Me.FlashImageParser
      oFlasher.InfoUpdateDelegate = Me.InfoUpdateDelegate
      oFlasher.PercentageUpdateDelegate = Me.PercentageUpdateDelegate
      oFlasher.CheckHexFileControlboxIdentifier = Me.CheckHexFileControlboxIdentifier
      oFlasher.CBCommunicationObject = Me.CBCommunicationObject
      oFlasher.DeviceCountUpdate = Me.DeviceCountUpdate
      oFlasher.BootloaderUpdater = Me.BootloaderUpdater
      oFlasher.MulticastFlashing = Me.MulticastFlashing
      oFlasher.SIMPLICITYframe_Adapter_BETA_LEGACY_SUPPORT = Me.SIMPLICITYframe_Adapter_BETA_LEGACY_SUPPORT
      ' oLimitToDeviceClass is passed through unchanged; the sub-flasher decides what it
      ' restricts.
      oResult = oFlasher.flashFirmware(oLimitToDeviceClass)

LBLEND:
      ' As in killIDCodes, the port is closed only when the flag is still false.
      If Not bComPortIsOpen Then
         oComm.Close()
      Else
         Select Case oComm.SerialPort.PortType
            Case IPortWrapper.EPortType.PEAK

         End Select
      End If
      System.Windows.Forms.Application.DoEvents()
      Return oResult
   End Function
End Class
