' Stand-in for the maker's GarroVik.Communication library (not available): the Communication
' object (port, detection of control boxes and bootloaders) and its enumerations. Simulated
' devices; no real hardware.
Imports System.Collections.Generic
Imports System.Linq

Namespace GarroVik.Communication

   Public Class Communication

      Public Enum EnumBootloader As Integer
         ' Names that mean one bootloader share a value.
         None = 0 : NRF_FLASHER2 = None
         UNKNOWN = 1
         CC = 2 : CCD = 3 : ClassC = 4 : ClassLIN = 5 : CStandard = 6
         CYPRESS_BL = 7 : HSU_BSL = CYPRESS_BL
         CYPRESS_PSOC4 = 8
         FastLINBootROMBootloader = 9 : XMC_BSL = FastLINBootROMBootloader
         FirstGenSTMFLASH = 10
         HID = 11 : HID_CC = 12 : HID_Simplicity = 13 : HID_STM32 = 14 : HID_STM8 = 15 : HID_TLE987 = 16
         INFINEON_TLE = 17
         LCI_BOOTLOADER = 18 : LUM_Cereal = LCI_BOOTLOADER : LOGIClink = LCI_BOOTLOADER
         LD = 19
         LD4R8CSTM32FM4STM8 = 20 : LD4R8CSTM32FM4STM8_CAN = 21 : LD4R8CSTM32FM4STM8_MODBUS = 22 : LD4R8CSTM32FM4STM8_USB = 23
         LDBL_V1_5_1_S = 24 : LDBL_V1_9_1_L171 = 25 : LDBL_V2_0_1_S = 26 : LDBL_V2_1_0_L171 = 27 : LDBL_V3_0_0 = 28
         LD_BETA_LEGACY = 29
         LD_IMMO_BOOTLOADER = 30 : LSU_SVC = LD_IMMO_BOOTLOADER
         LD_SECURE_BL = 31 : LogicLinkAdapter = 32 : LSU_SVC_BSL = 33 : NRF51 = 34 : PIC18 = 35 : PICBootloader = 36 : PSOC4 = 37
         RENESAS_R8C = 38 : RENESAS_RL78 = 39 : SPANSION_CYPRESS_FM3 = 40 : SPANSION_CYPRESS_FM4 = 41
         STM32F10X = 42 : STM8 = 43 : STM8_APP = 44 : TEAbox = 45
      End Enum

      Public Enum EnumBootloaderClass As Integer
         NONE = 0
         CC = 1 : ControlBox = 2 : ControlBoxBSL = 3 : CYXL07 = 4 : HID_CC = 5 : HID_LD = 6 : HSU_BSL = 7
         LD = 8 : LD_BT = 9 : LOGIClink = 10 : LSU_SVC = 11 : SF_BLE = 12 : XMC1400 = 13
      End Enum

      <Flags>
      Public Enum EnumDeviceClass As Integer
         NONE = 0
         noDevice = 0
         LSU_LIN = &H1
         HSU_MONO_MULTI = &H2
         LOGIClink = &H4
         TEAbox = &H8
         ' Devices that load firmware into others: LOGIClink, TEAbox and other loading boxes (&H10).
         LoadingDevice = LOGIClink Or TEAbox Or &H10
      End Enum

      Public Enum EnumDevice As Integer
         NONE = 0
         CB = 2 : CONTROLBOX1 = 3 : CONTROLBOX2 = 4 : HS4_LIN_HVMTR = 5 : HSU_MTR = 6 : DMUI_C = 7 : HSU_FL_L = 8 : DMUI_LSU_L = 9
         Modbus_00000001H = 10 : ModBus = 11
         STM32_LoadDistributor = 12 : STM32_SafetyBoxModule = 13 : STM32_ProjectBaseModule = 14 : FM4_ServiceSwitch = 15
         FLEXY = 16 : STEU = 17 : STM8_LoadDistributor = 18 : STM8_SafetyBoxModule = 19 : BootloaderESM = 20
         PIC18_Mediator = 21 : FLEXforceSTM32G4 = 22 : STM32_UpdateBoard = 23 : LogicStarter = 24 : SysLoaderSupportTool = 25
      End Enum

      Public Enum EDeviceClassification As Integer
         UNDEFINED = 0 : ipccDevice = 1 : Bootloader = 2 : LSU_SHARED = 3 : HSU_SHARED = 4
      End Enum

      Private bOpen As Boolean

      Public Sub New(port As IPortWrapper)
         SerialPort = port
      End Sub

      Public Property SerialPort As IPortWrapper
      Public Property Bootloader As IBootloader
      Public Property BootloaderList As New List(Of IBootloader)
      Public Property ControlBox As ControlBox
      Public Property ControlBoxes As New List(Of ControlBox)

      Public ReadOnly Property PortIsOpen As Boolean
         Get
            Return bOpen
         End Get
      End Property

      ''' <summary>Opens the port; a SimulatedPort with Opens False stays closed.</summary>
      Public Sub Open()
         Dim oPort = TryCast(SerialPort, SimulatedPort)
         bOpen = oPort IsNot Nothing AndAlso oPort.Opens
      End Sub

      Public Sub Close()
         bOpen = False
      End Sub

      ''' <summary>
      ''' The control boxes on the port running their firmware whose DeviceClass matches eLimit
      ''' (0 = any): ControlBoxes = those, ControlBox = the first, bFound = True, and the first one's
      ''' Device is returned; none gives EnumDevice.NONE.
      ''' </summary>
      Public Function GetConnectedDevice(eLimit As EnumDeviceClass, bRescan As Boolean, ByRef bFound As Boolean) As EnumDevice
         ControlBoxes = SimulatedPort.FirmwareBoxes(SerialPort).Where(Function(c) eLimit = EnumDeviceClass.NONE OrElse (c.DeviceClass And eLimit) <> 0).ToList()
         ControlBox = ControlBoxes.FirstOrDefault()
         bFound = ControlBox IsNot Nothing
         Return If(bFound, ControlBox.Device, EnumDevice.NONE)
      End Function

      ''' <summary>
      ''' The class of the bootloaders answering on the port: eClass when one of that class is
      ''' active, else the class of the first active one. BootloaderList = the active ones of that
      ''' class, Bootloader = the first; none active gives NONE and an empty list (Bootloader kept).
      ''' </summary>
      Public Function GetConnectedBootloader(eClass As EnumBootloaderClass, bRescan As Boolean, eClassification As EDeviceClassification) As EnumBootloaderClass
         Dim lstActive = SimulatedPort.ActiveBootloaders(SerialPort)
         If lstActive.Count = 0 Then
            BootloaderList = New List(Of IBootloader)
            Return EnumBootloaderClass.NONE
         End If
         Dim eAnswer = If(lstActive.Any(Function(b) b.BootloaderClass = eClass), eClass, lstActive(0).BootloaderClass)
         BootloaderList = lstActive.Where(Function(b) b.BootloaderClass = eAnswer).ToList()
         Bootloader = BootloaderList(0)
         Return eAnswer
      End Function

      ''' <summary>As above, answering with the class of the first active bootloader.</summary>
      Public Function GetConnectedBootloader(eClassification As EDeviceClassification) As EnumBootloaderClass
         Dim lstActive = SimulatedPort.ActiveBootloaders(SerialPort)
         Return GetConnectedBootloader(If(lstActive.Count = 0, EnumBootloaderClass.NONE, lstActive(0).BootloaderClass), False, eClassification)
      End Function

   End Class

End Namespace
