' Higher-level flashing contract. An image is loaded from a file path or from a string, then
' flashed. The flash overloads can switch identifier checks or device auto-detection on or off, or
' limit flashing to one device class.
Imports Garrovik.Communication.Communication
Public Interface IFlasher
    Function flashFirmware() As enFlashToolErrors
    Function flashFirmware(ByVal bCheckHexFileControlboxIdentifier As Boolean, ByVal bFlashImageDeviceAutoDetect As Boolean) As enFlashToolErrors
    Function flashFirmware(ByVal bDevicecCheckAutoDetect As Boolean) As enFlashToolErrors
    Function flashFirmware(ByVal oLimitToDeviceClass As EnumDeviceClass) As enFlashToolErrors
    Function killIDCodes() As enFlashToolErrors
    Function readFlashImageFile(ByVal strHexFilePath As String) As enFlashToolErrors
    Function readFlashImageString(ByVal strHexData As String) As enFlashToolErrors

End Interface
