' Stand-in for the maker's GarroVik.Communication library (not available): the common base of
' bootloaders and control boxes (with the port a device is on and its LIN address), the
' flash-holding base of the simulated bootloaders, and the multicast types. Simulated devices; no
' real hardware.
Imports System.Collections.Generic
Imports System.Linq

Namespace GarroVik.Communication

   ''' <summary>Base of every device a caller talks to. Calls records the method names called, in
   ''' order; a call whose name equals FailOn answers an error.</summary>
   Public MustInherit Class IBootloader

      Public Structure StructBootloaderInfo
         Public SpecificBootloaderInfo As Object
         Public MultiCastSupport As Boolean
         Public BootloaderType As Communication.EnumBootloader

         Public Sub New(bExtended As Boolean)
            SpecificBootloaderInfo = Nothing
            MultiCastSupport = False
            BootloaderType = Communication.EnumBootloader.UNKNOWN
         End Sub
      End Structure

      Public Enum enEndian As Integer
         BigEndian = 0
         LittleEndian = 1
         [Error] = -1
      End Enum

      Public Enum enMCUModel As Integer
         UNKNOWN = 0
         RENESAS_R8C_36S = &H350 : RENESAS_R8C_37S = &H351 : RENESAS_R8C_38S = &H352 : RENESAS_R8C_39S = &H353
         RENESAS_R8C_F99F = &H400 : RENESAS_R8C_FA8T = &H401 : RENESAS_R8C_FA7T = &H402 : RENESAS_R8C_FA6T = &H403
         RENESAS_R8C_FZ0P = &H500 : RENESAS_R8C_FZ8F = &H501 : RENESAS_R8C_FZ8D = &H502 : RENESAS_R8C_FZ8E = &H503 : RENESAS_R8C_FZ8P = &H504
         ' The 17 RL78 names share the 10 RL78 codes &H520-&H524 and &H530-&H534.
         RENESAS_RL78_40K = &H520 : RENESAS_RL78_60K = &H521 : RENESAS_RL78_96K = &H522 : RENESAS_RL78_130K = &H523 : RENESAS_RL78_F13_16K = &H524
         RENESAS_RL78_G13_64K = &H530 : RENESAS_RL78_G13_128K = &H531 : RENESAS_RL78_G13_256K = &H532 : RENESAS_RL78_G13_512K = &H533 : RENESAS_RL78_F13_32K = &H534
         RENESAS_RL78_G14_64K = &H530 : RENESAS_RL78_G14_128K = &H531 : RENESAS_RL78_G14_256K = &H532 : RENESAS_RL78_G14_512K = &H533
         RENESAS_RL78_F13_64K = &H530 : RENESAS_RL78_F13_128K = &H531 : RENESAS_RL78_F13_256K = &H532
         STM32F103_BOOTLOADER_96K = &H600 : STM32F103_BOOTLOADER_256K = &H601 : STM32F103_BOOTLOADER_512K = &H602 : STM32F103_BOOTLOADER_1024K = &H603
         PIC18_FLASH_16K = &H700 : PIC18_FLASH_32K = &H701 : PIC18_FLASH_64K = &H702
         SPANSION_CYPRESS_FM4 = &H800 : SPANSION_CYPRESS_FM0_64K = &H801 : SPANSION_CYPRESS_FM0_128K = &H802
         SPANSION_CYPRESS_FM0_32_50K = &H810 : SPANSION_CYPRESS_FM0_32_100K = &H811
         SPANSION_CYPRESS_FM3_V0 = &H900 : SPANSION_CYPRESS_FM3_V1 = &H901 : SPANSION_CYPRESS_FM3_V2 = &H902
         STM8_ILS = &HA00 : STM8S207S8 = STM8_ILS
         STM8_ILS_Encrypted = &HA10 : STM8L05xFx = STM8_ILS_Encrypted
         NRF51422_X = &HB00 : NRF51422_Y = &HB01 : NRF51422_Z = &HB02
         TLE987CB1CD = &HC00 : TLE987CB1CDBMS = &HC01
         CY_PSOC_4A_M = &HD00 : PSOC4_164K = CY_PSOC_4A_M
         GD32F307_BOOTLOADER_256K = &HE00 : GD32F307_BOOTLOADER_512K = &HE01 : GD32F307_BOOTLOADER_1024K = &HE02
      End Enum

      ''' <summary>A range of image-array indexes: Start and Length bytes.</summary>
      Public Structure SFlashDataRange
         Public Start As Integer
         Public Length As Integer

         Public Sub New(iStart As Integer, iLength As Integer)
            Start = iStart
            Length = iLength
         End Sub

         Friend Function Contains(iIndex As Integer) As Boolean
            Return iIndex >= Start AndAlso iIndex < Start + Length
         End Function
      End Structure

      ''' <summary>The class this device answers as in GetConnectedBootloader.</summary>
      Public Property BootloaderClass As Communication.EnumBootloaderClass
      ''' <summary>The type reported by BootloaderVersionInfo and GetBootloaderInfo.</summary>
      Public Property BootloaderType As Communication.EnumBootloader
      ''' <summary>Reported only by devices implementing IMulticastBLDevice.</summary>
      Public Property MultiCastSupport As Boolean
      Public ReadOnly Property Calls As New List(Of String)
      Public Property FailOn As String

      Public Property InfoUpdateDelegate As Action(Of String)
      Public Property PercentageUpdate As Action(Of Integer)
      Public Property MaxDataSize As Integer

      ''' <summary>Records the call; answers an error when the call is named in FailOn.</summary>
      Protected Friend Function Record(strCall As String) As SCommunicationError
         Calls.Add(strCall)
         Return New SCommunicationError(If(strCall = FailOn, ECommunicationError.Refused, ECommunicationError.OK))
      End Function

      Protected Shared Function Fail(eError As ECommunicationError) As SCommunicationError
         Return New SCommunicationError(eError)
      End Function

      ''' <summary>The port the device is on; for a bootloader behind a control box, the box's port.</summary>
      Protected Friend oPort As IPortWrapper

      ''' <summary>The LIN address the device answers at.</summary>
      Public ReadOnly Property AddressOffset As Byte

      Public Sub SetAddress(bNewAddress As Byte)
         _AddressOffset = bNewAddress
      End Sub

      Public Overridable Function Connect() As SCommunicationError
         Return Record("Connect")
      End Function

      Public Overridable Sub Disconnect()
         Record("Disconnect")
      End Sub

      Public Overridable Sub InitSerialInterface()
         Record("InitSerialInterface")
      End Sub

      Public Function GetDeviceType() As Communication.EnumBootloaderClass
         Return BootloaderClass
      End Function

      Public ReadOnly Property BootloaderVersionInfo As StructBootloaderInfo
         Get
            Dim oInfo As New StructBootloaderInfo(False)
            oInfo.BootloaderType = BootloaderType
            oInfo.MultiCastSupport = MultiCastSupport AndAlso TypeOf Me Is IMulticastBLDevice
            oInfo.SpecificBootloaderInfo = SpecificInfo()
            Return oInfo
         End Get
      End Property

      Public Function GetBootloaderInfo(ByRef oInfo As StructBootloaderInfo) As SCommunicationError
         Dim oResult = Record("GetBootloaderInfo")
         If Not oResult.IsError Then oInfo = BootloaderVersionInfo
         Return oResult
      End Function

      Public Function GetBootloaderInfo(ByRef oInfo As StructBootloaderInfo, iTimeout As Integer) As SCommunicationError
         Return GetBootloaderInfo(oInfo)
      End Function

      ''' <summary>The bootloader's own info structure (boxed), Nothing when it has none.</summary>
      Protected Overridable Function SpecificInfo() As Object
         Return Nothing
      End Function
   End Class

   ''' <summary>Base of the simulated bootloaders: Flash holds flashSize bytes (erased = &amp;HFF),
   ''' indexed like the project's image array.</summary>
   Public Class UnknownBootloader
      Inherits IBootloader

      Public ReadOnly Property Flash As Byte()
      Public ReadOnly Property PageSize As Integer

      Public Sub New(bootloaderClass As Communication.EnumBootloaderClass, bootloaderType As Communication.EnumBootloader, iPageSize As Integer, iFlashSize As Integer)
         Me.BootloaderClass = bootloaderClass
         Me.BootloaderType = bootloaderType
         PageSize = iPageSize
         Flash = New Byte(iFlashSize - 1) {}
         EraseFlash()
      End Sub

      Protected Sub EraseFlash()
         For i = 0 To Flash.Length - 1
            Flash(i) = &HFF
         Next
      End Sub

      Protected Function Fits(iFirst As Integer, iLength As Integer) As Boolean
         Return iFirst >= 0 AndAlso iLength >= 0 AndAlso iFirst + iLength <= Flash.Length
      End Function

      ''' <summary>Writes abSource(iSource ..) to Flash(iDest ..), iLength bytes, except the
      ''' Flash indexes inside the ranges given; refuses a range outside Flash or the source.</summary>
      Protected Function WriteRange(strCall As String, abSource As Byte(), iSource As Integer, iDest As Integer, iLength As Integer, lstSkip As IEnumerable(Of SFlashDataRange)) As SCommunicationError
         Dim oResult = Record(strCall)
         If oResult.IsError Then Return oResult
         If abSource Is Nothing OrElse Not Fits(iDest, iLength) OrElse iSource < 0 OrElse iSource + iLength > abSource.Length Then Return Fail(ECommunicationError.OutOfRange)
         For i = 0 To iLength - 1
            Dim iIndex = iDest + i
            If lstSkip Is Nothing OrElse Not lstSkip.Any(Function(r) r.Contains(iIndex)) Then Flash(iIndex) = abSource(iSource + i)
         Next
         Return oResult
      End Function
   End Class

   Public Interface IMulticastBLDevice
      ReadOnly Property MulticastActive As Boolean
   End Interface

   ''' <summary>Holds the bootloaders taking part in one multicast run: they are active from New
   ''' until Dispose.</summary>
   Public Class MulticastBLContainer
      Implements IDisposable

      Public ReadOnly Property DeviceList As List(Of IMulticastBLDevice)

      Public Sub New(lstDevices As List(Of IMulticastBLDevice))
         DeviceList = If(lstDevices, New List(Of IMulticastBLDevice))
         SetActive(True)
      End Sub

      Private Sub SetActive(bActive As Boolean)
         For Each oDevice In DeviceList
            Dim oLDS = TryCast(oDevice, UnknownLDSBootloader)
            If oLDS IsNot Nothing Then oLDS.bMulticastActive = bActive AndAlso oLDS.MultiCastSupport
         Next
      End Sub

      Public Sub Dispose() Implements IDisposable.Dispose
         SetActive(False)
      End Sub
   End Class

End Namespace
