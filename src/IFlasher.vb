' Loads a flash image from a hex file path or from hex text, either way optionally skipping the
' app header check. It then flashes through flashFirmware overloads that take an identifier check
' with an auto-detect flag, one device class to limit to, a single auto-detect flag, or nothing.
' Every method reports an enCommunicationErrors value. DeviceCountUpdate holds an Action(Of
' Integer, Integer) callback, and the Boolean properties select bootloader updating, multicast and
' legacy adapter modes.
Option Strict On
Public Interface IFlasher
#Region "Methods"
  Function readFlashImageFile(ByVal strHexFilePath As String) As enCommunicationErrors
  Function readFlashImageFile(ByVal strHexFilePath As String, ByVal bIgnoreAppHeaderCheck As Boolean) As enCommunicationErrors
  Function readFlashImageString(ByVal strHexData As String) As enCommunicationErrors
  Function readFlashImageString(ByVal strHexData As String, ByVal bIgnoreAppHeaderCheck As Boolean) As enCommunicationErrors

  Function flashFirmware(ByVal bCheckHexFileControlboxIdentifier As Boolean, ByVal bFlashImageDeviceAutoDetect As Boolean) As enCommunicationErrors
  Function flashFirmware(ByVal oLimitToDeviceClass As Communication.Communication.EnumDeviceClass) As enCommunicationErrors
  Function flashFirmware() As enCommunicationErrors
  Function flashFirmware(ByVal bDevicecCheckAutoDetect As Boolean) As enCommunicationErrors
  Function killIDCodes() As enCommunicationErrors
#End Region

#Region "Properties"
  Property BootloaderUpdater() As Boolean

  Property DeviceCountUpdate As Action(Of Integer, Integer)
  Property SIMPLICITYframe_Adapter_BETA_LEGACY_SUPPORT As Boolean
  Property MulticastFlashing() As Boolean
#End Region

End Interface
