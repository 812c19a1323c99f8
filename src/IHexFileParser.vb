' Parses hex image data given as a file path or as text, with overloads that skip the app header
' check, and each parse reports an enCommunicationErrors value. Parsed results are read back
' through FlashData, AppInfoHeader and FilePath. getSupportedDeviceClasses returns a single
' EnumDeviceClass value rather than a list.
Option Strict Off
Public Interface IHexFileParser
#Region "Methods"
  Function readHexFile(ByVal strPath As String) As enCommunicationErrors
  Function readHexFile(ByVal strPath As String, ByVal bIgnoreAppHeaderCheck As Boolean) As enCommunicationErrors
  Function readHexData(ByVal strHexData As String) As enCommunicationErrors
  Function readHexData(ByVal strHexData As String, ByVal bIgnoreAppHeaderCheck As Boolean) As enCommunicationErrors
#End Region

#Region "Properties"
  Property FlashData() As clsFlashDataAbstract
  ReadOnly Property AppInfoHeader() As IAppInfoHeader
  ReadOnly Property FilePath() As String
  Function getSupportedDeviceClasses() As Communication.Communication.EnumDeviceClass
#End Region
  'NEW MULTIDEVICE ----------------------------------------------------------------------
  Function ToString() As String
  'NEW MULTIDEVICE - END -----------------------------------------------------------------
End Interface
