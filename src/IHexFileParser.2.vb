' Parser contract that reads an image from a path or a string into a clsFlashData. It exposes the
' image's application header and reports which device classes the parser serves.
Imports Garrovik.Communication.Communication

Public Interface IHexFileParser

    Property FlashData As clsFlashData
    ReadOnly Property AppInfoHeader As IAppInfoHeader
    Function getSupportedDeviceClasses() As EnumDeviceClass
    Function readHexFile(ByVal strPath As String) As enFlashToolErrors
    Function readHexData(ByVal strHexData As String) As enFlashToolErrors
    Function readHexData(ByVal strHexData As String, ByVal bIgnoreAppHeaderCheck As Boolean) As enFlashToolErrors


    Function ToString() As String
End Interface
