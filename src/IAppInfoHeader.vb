Option Strict On
Public Interface IAppInfoHeader
#Region "Methods"
  Function parseAppHeaderInfo() As Boolean
  ''' <summary>
  ''' Declaring ToString here makes it an interface member, so each implementing class must bind a
  ''' ToString to it with an Implements clause.
  ''' </summary>
  Function ToString() As String
#End Region

#Region "Properties"
  ReadOnly Property AppInfoID() As enAPPINFO_ID
  ReadOnly Property Endian() As enEndian
  Function isProductTypeSupported(ByVal oProductType As enProductType) As Boolean
  Function isProductVariantSupported(ByVal oProductType As enProductType, ByVal oProductVariant As Communication.enInternalProductVariant) As Boolean
  ''' <summary>
  ''' Device support is checked together with a product type, so a device may be supported for one
  ''' product type and not for another.
  ''' </summary>
  Function isDeviceSupported(ByVal oDeviceType As Communication.Communication.EnumDevice, ByVal oProductType As enProductType) As Boolean

  ''' <summary>
  ''' Unlike the other properties here, the target platform can also be set through the interface.
  ''' </summary>
  Property TargetPlatform() As enTargetPlatformType
  ReadOnly Property MCUType() As enMCUType
  ReadOnly Property MCUGroup() As enMCUGroup
  ReadOnly Property SupportedProductInfoList() As List(Of clsAppInfoHeaderAbstract.clsProductInfoTableEntry)
  ReadOnly Property FlashBlockOrganization() As List(Of clsAppInfoHeaderAbstract.SFlashBlockOrganization)
  ReadOnly Property ProductLine() As enProductLine
#End Region

  ''' <summary>
  ''' BigEndian is 0 here, while 0 means NATIVE in enByteOrder, so values of the two enums cannot be
  ''' cast into each other.
  ''' </summary>
  Enum enEndian As Integer
    BigEndian = 0
    LittleEndian = 1
  End Enum
End Interface
