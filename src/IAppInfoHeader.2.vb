''' <summary>
''' Describes a parsed application header: its target platform, MCU type and group, ID and byte
''' order. It also parses the header and checks whether a product type, or a device and product
''' pair, is supported.
''' </summary>
Public Interface IAppInfoHeader
    Property TargetPlatform As enTargetPlatformType
    ReadOnly Property MCUType As enMCUType
    ReadOnly Property MCUGroup As enMCUGroup
    ReadOnly Property AppInfoID As enAPPINFO_ID
    ReadOnly Property Endian As enEndian
    Enum enEndian
        BigEndian = 0
        LittleEndian = 1
    End Enum
    Function ToString() As String
    Function parseAppHeaderInfo() As Boolean
    Function isProductTypeSupported(ByVal oProductType As enProductType) As Boolean
    Function isDeviceSupported(ByVal oDeviceType As Garrovik.Communication.Communication.EnumDevice, ByVal oProductType As enProductType) As Boolean
End Interface
