' Two header readers for a flash application image live here, both used through IAppInfoHeader.
' The first answers every query with fixed default values and reports failure, so a caller can
' hold a header object even when the layout is unsupported. The second, derived from
' clsAppInfoHeaderAbstract, reads the Rev0 layout from FlashImageData. It reads three pointers
' stored after the magic number. It turns each one into an image index using the parser's
' AddressOffset and StartAddressModulo. It then fills the device name, version, build date and
' time, and a one-entry product list. ToString only formats what parseAppHeaderInfo already
' stored, so it must run after a successful parse to show real values.
Option Explicit On
Option Strict On

Imports GarroVik.Communication

''' <summary>
''' Every getter with a body returns a constant, and those setters throw their value away. A caller
''' that writes DeviceOrFirmwareName and reads it back gets "Unknown" again. The auto-properties,
''' such as ProductLine or NumberMFChannels, are the exception: they keep whatever is assigned.
''' </summary>
Public Class clsAppInfoHeaderNotImplemented
  Implements IAppInfoHeader

  ''' <summary>
  ''' Chains to the empty constructor, so the parser and endianness are dropped and nothing about
  ''' the image is kept.
  ''' </summary>
  Public Sub New(ByRef oFlashAppHeaderInfoParser As clsFlashAppHeaderInfoParser, ByVal oEndianess As IAppInfoHeader.enEndian)
    Me.New()
  End Sub

  ''' <summary>
  ''' All three arguments are ignored; TargetPlatform still reports Unknown afterwards.
  ''' </summary>
  Public Sub New(ByRef oFlashAppHeaderInfoParser As clsFlashAppHeaderInfoParser, ByVal oTargetPlatform As enTargetPlatformType, ByVal oEndianess As IAppInfoHeader.enEndian)

  End Sub

  Public Sub New()

  End Sub

  ReadOnly Property AppInfoID As enAPPINFO_ID Implements IAppInfoHeader.AppInfoID
    Get
      Return enAPPINFO_ID.UNKNOWN
    End Get
  End Property

  ReadOnly Property Endian As IAppInfoHeader.enEndian Implements IAppInfoHeader.Endian
    Get
      ' Fixed to little endian whatever endianness was passed to the constructor.
      Return IAppInfoHeader.enEndian.LittleEndian
    End Get
  End Property

  Property AppVersion As Version
    Get
      Return New Version(0, 0, 0)
    End Get
    Set(value As Version)

    End Set
  End Property

  ''' <summary>
  ''' Auto-property, so unlike the versions around it a set value is stored and returned.
  ''' </summary>
  Property AppVersionSecretPatchLevel As Integer

  ReadOnly Property AppVersion3String As String
    Get
      Return "0.0.0"
    End Get
  End Property

  ReadOnly Property AppVersion4String As String
    Get
      Return "0.0.0.0"
    End Get
  End Property

  ReadOnly Property AppVersionWSecretPatchLevelString As String
    Get
      ' Constant text; it does not include AppVersionSecretPatchLevel even though that property
      ' can hold a value.
      Return "0.0.0.0"
    End Get
  End Property

  Property BuildDateString As String
    Get
      Return ""
    End Get
    Set(value As String)

    End Set
  End Property

  Property BuildTimeString As String
    Get
      Return ""
    End Get
    Set(value As String)

    End Set
  End Property

  Property DeviceOrFirmwareName As String
    Get
      Return "Unknown"
    End Get
    Set(value As String)

    End Set
  End Property

  Property BuildType As enBuildType
    Get
      Return enBuildType.UNKNOWN
    End Get
    Set(value As enBuildType)

    End Set
  End Property

  Property OSType As enOSType
    Get
      Return enOSType.UNKNOWN
    End Get
    Set(value As enOSType)

    End Set
  End Property

  Property OSVersion As Version
    Get
      Return New Version(0, 0, 0, 0)
    End Get
    Set(value As Version)

    End Set
  End Property

  ReadOnly Property OSVersionString As String
    Get
      Return "0.0.0.0"
    End Get
  End Property

  ''' <summary>
  ''' Returning Nothing for an enum type yields its zero member, not a null reference, so callers
  ''' can call ToString on it safely.
  ''' </summary>
  Property MCUModel As IBootloader.enMCUModel
    Get
      Return Nothing
    End Get
    Set(value As IBootloader.enMCUModel)

    End Set
  End Property

  Property PointerModel As enPointerModel
    Get
      Return Nothing
    End Get
    Set(value As enPointerModel)

    End Set
  End Property

  Property AlignmentModel As enAlignmentModel
    Get
      Return Nothing
    End Get
    Set(value As enAlignmentModel)

    End Set
  End Property

  ''' <summary>
  ''' Nothing converts to 0 for an Integer, the same for MaxNetworkNodes and MaxNetworkBaudrate
  ''' below.
  ''' </summary>
  Property AlignmentLimit As Integer
    Get
      Return Nothing
    End Get
    Set(value As Integer)

    End Set
  End Property

  Property TargetPlatform As enTargetPlatformType Implements IAppInfoHeader.TargetPlatform
    Get
      Return enTargetPlatformType.Unknown
    End Get
    Set(value As enTargetPlatformType)

    End Set
  End Property

  ReadOnly Property MCUType As enMCUType Implements IAppInfoHeader.MCUType
    Get
      Return enMCUType.UNKNOWN
    End Get
  End Property

  ReadOnly Property MCUGroup As enMCUGroup Implements IAppInfoHeader.MCUGroup
    Get
      Return enMCUGroup.UNKNOWN
    End Get
  End Property

  Property ProductLine As enProductLine Implements IAppInfoHeader.ProductLine

  Property FirmwareType As enFirmwareType

  Property BillOfMaterial As Integer

  Property MCUCoreFrequency As Integer

  Property ParameterRuntimeLocation As enParameterRuntimeLocation

  Property ExternalOscillatorUsed As Boolean

  Property DefaultParameterSetIncluded As Boolean

  Property NumberMemoPositions As Integer

  Property NumberMFChannels As Integer

  Property NumberPWMChannels As Integer

  ''' <summary>
  ''' Read-only auto-property that no constructor here assigns, so it stays 0, as does
  ''' NumberMotorGroups.
  ''' </summary>
  ReadOnly Property NumberMotorChannels As Integer

  Property NumberMFGroups As Integer

  Property NumberPWMGroups As Integer

  ReadOnly Property NumberMotorGroups As Integer

  Property ConfigVersion As Version
    Get
      Return New Version(0, 0, 0, 0)
    End Get
    Set(value As Version)

    End Set
  End Property

  ReadOnly Property ConfigVersionString As String
    Get
      Return ""
    End Get
  End Property

  Property FactoryParameterVersion As Version
    Get
      Return New Version(0, 0, 0, 0)
    End Get
    Set(value As Version)

    End Set
  End Property

  ReadOnly Property FactoryParameterVersionString As String
    Get
      Return "0.0.0.0"
    End Get
  End Property

  Property AdaptiveParameterVersion As Version
    Get
      Return New Version(0, 0, 0, 0)
    End Get
    Set(value As Version)

    End Set
  End Property

  ReadOnly Property AdaptiveParameterVersionString As String
    Get
      Return "0.0.0.0"
    End Get
  End Property

  Property DiagVersion As Version
    Get
      Return New Version(0, 0, 0, 0)
    End Get
    Set(value As Version)

    End Set
  End Property

  ReadOnly Property DiagVersionString As String
    Get
      Return "0.0.0.0"
    End Get
  End Property

  Property CASType As enCASType
    Get
      Return enCASType.UNKNOWN
    End Get
    Set(value As enCASType)

    End Set
  End Property

  Property CASVersion As Version
    Get
      Return New Version(0, 0, 0, 0)
    End Get
    Set(value As Version)

    End Set
  End Property

  ReadOnly Property CASVersionString As String
    Get
      Return "0.0.0.0"
    End Get
  End Property

  Property LDPVersion As Version
    Get
      Return New Version(0, 0, 0, 0)
    End Get
    Set(value As Version)

    End Set
  End Property

  ReadOnly Property LDPVersionString As String
    Get
      Return "0.0.0.0"
    End Get
  End Property

  Property LDPType As enLDPType
    Get
      Return enLDPType.UNKNOWN
    End Get
    Set(value As enLDPType)

    End Set
  End Property

  Property MaxNetworkNodes As Integer
    Get
      Return Nothing
    End Get
    Set(value As Integer)

    End Set
  End Property

  Property MaxNetworkBaudrate As Integer
    Get
      Return Nothing
    End Get
    Set(value As Integer)

    End Set
  End Property

  Property SupportedProductInfoList As List(Of clsAppInfoHeaderAbstract.clsProductInfoTableEntry) Implements IAppInfoHeader.SupportedProductInfoList
    Get
      ' A new empty list is built on every read, so items added to the returned list are lost on
      ' the next access.
      Return New List(Of clsAppInfoHeaderAbstract.clsProductInfoTableEntry)
    End Get
    Set(value As List(Of clsAppInfoHeaderAbstract.clsProductInfoTableEntry))

    End Set
  End Property

  Property VCSType As enVCSInfoType

  Property SVNInfo As clsAppInfoHeaderAbstract.SSVNInfo

  Property GITInfo As clsAppInfoHeaderAbstract.SGITInfo

  Property UserName As String
    Get
      Return ""
    End Get
    Set(value As String)

    End Set
  End Property

  Property ComputerName As String
    Get
      Return ""
    End Get
    Set(value As String)

    End Set
  End Property

  Property ProjectRoot As String
    Get
      Return ""
    End Get
    Set(value As String)

    End Set
  End Property

  Property NumberOfChangedFiles As Integer

  Property ListOfChangedFiles As List(Of String)

  ''' <summary>
  ''' Same pattern as the product list: a fresh empty list each time, and the setter keeps nothing.
  ''' </summary>
  Property FlashBlockOrganization As List(Of clsAppInfoHeaderAbstract.SFlashBlockOrganization) Implements IAppInfoHeader.FlashBlockOrganization
    Get
      Return New List(Of clsAppInfoHeaderAbstract.SFlashBlockOrganization)()
    End Get
    Set(value As List(Of clsAppInfoHeaderAbstract.SFlashBlockOrganization))

    End Set
  End Property

  Property CRCBlockOrganization As clsAppInfoHeaderAbstract.SCRCBlockOrganization

  Property CRCHeaderBlockOrganization As clsAppInfoHeaderAbstract.SCRCBlockOrganization

  Public Overrides Function ToString() As String Implements IAppInfoHeader.ToString
    Return "AppHeader Not Supported"
  End Function

  ''' <summary>
  ''' Always False, so callers treat this header as unparseable and should not trust any field.
  ''' </summary>
  Public Function parseAppHeaderInfo() As Boolean Implements IAppInfoHeader.parseAppHeaderInfo
    Return False
  End Function

  Public Function isProductTypeSupported(ByVal oProductType As enProductType) As Boolean Implements IAppInfoHeader.isProductTypeSupported
    Return False
  End Function

  ''' <summary>
  ''' Every support query returns False, so no device, product type or variant is ever accepted
  ''' through this object.
  ''' </summary>
  Public Function isDeviceSupported(ByVal oDeviceType As Communication.Communication.EnumDevice, ByVal oProductType As enProductType) As Boolean Implements IAppInfoHeader.isDeviceSupported
    Return False
  End Function

  Public Function isProductVariantSupported(ByVal oProductType As enProductType, oProductVariant As enInternalProductVariant) As Boolean Implements IAppInfoHeader.isProductVariantSupported
    Return False
  End Function

End Class


'**********************************************************************************************************************************************************************
'* Rev0(1st Version of the App Header Info, only few Memory+Access System Types and Communication.EnumDevice Types) ------------------------------------
'**********************************************************************************************************************************************************************

Public Class clsAppInfoHeaderRev0
  Inherits clsAppInfoHeaderAbstract

  ''' <summary>
  ''' Creates a new Rev0 AppHeader Instance to access
  ''' </summary>
  ''' <param name="oFlashAppHeaderInfoParser"></param>
  ''' <remarks></remarks>
  Public Sub New(ByRef oFlashAppHeaderInfoParser As clsFlashAppHeaderInfoParser, ByVal oEndianess As IAppInfoHeader.enEndian)
    MyBase.New(oFlashAppHeaderInfoParser, oEndianess)
  End Sub

  ''' <summary>
  ''' Creates a new Rev0 AppHeader Instance to access
  ''' </summary>
  ''' <param name="oFlashAppHeaderInfoParser"></param>
  ''' <remarks></remarks>
  Public Sub New(ByRef oFlashAppHeaderInfoParser As clsFlashAppHeaderInfoParser, ByVal oTargetPlatform As enTargetPlatformType, ByVal oEndianess As IAppInfoHeader.enEndian)
    MyBase.New(oFlashAppHeaderInfoParser, oTargetPlatform, oEndianess)
  End Sub

  ''' <summary>
  ''' Tells callers which layout this object decodes; the base class may use it to choose behaviour.
  ''' </summary>
  Public Overrides ReadOnly Property AppInfoID As enAPPINFO_ID
    Get
      Return enAPPINFO_ID.Rev0
    End Get
  End Property

  ''' <summary>
  ''' Parses the info of the Application Image Header into this object. Depending on the Header Type, different values will be parsed.
  ''' Returns SUCCESS (true) or ERROR (false)
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Friend Overrides Function parseAppHeaderInfo() As Boolean

    ' Reset to False only in the Catch block; the value set at the end of the Try is the success
    ' path.
    Dim bOK As Boolean = True

    Try

      'Hierarchical Parsing Approach
      'Read Parameterset from Image Content
      'read pointer content from current start pointer
      'read character array content from the pointers we read before
      'parse into individual data types (Versions, enumerations...)
      'finished

      Dim iPointer2CRCBlockOrganization As Integer = 0
      Dim iPointer2AppVersion As Integer = 0
      Dim iPointer2DeviceName As Integer = 0
      ' Receives the build-time address, which is computed from the build-date start.
      Dim iByteArrayAddr As Integer = 0


      'Reads the Endian to use
      Dim bBigEndian As Boolean = (Endian = IAppInfoHeader.enEndian.BigEndian)


      'Read the 3 pointers
      iPointer2CRCBlockOrganization = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, Me.AppHeaderByteArrayAddress + Me.MagicNumberLength + 1 + 1 * Me.PointerLength, Me.PointerLength, bBigEndian, False)
      ' Pointers in the header are target addresses, so they are mapped to image indexes. For
      ' example, pointer 0x11234 with AddressOffset 0x1000 and StartAddressModulo 0x10000 gives
      ' (0x10234 Mod 0x10000) = 0x234. A pointer below AddressOffset produces a negative remainder
      ' in VB, and the later array read then throws into the Catch.
      iPointer2CRCBlockOrganization = ((iPointer2CRCBlockOrganization - Me.FlashAppHeaderInfoParser.AddressOffset) Mod Me.FlashAppHeaderInfoParser.StartAddressModulo)
      ' Slot 0 holds the AppVersion pointer, slot 1 the CRC block pointer and slot 2 the device
      ' name pointer. With header address 100, magic length 4 and pointer length 4, they are read
      ' at 105, 109 and 113; the +1 skips one byte after the magic number.
      iPointer2AppVersion = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, Me.AppHeaderByteArrayAddress + Me.MagicNumberLength + 1 + 0 * Me.PointerLength, Me.PointerLength, bBigEndian, False)
      iPointer2AppVersion = ((iPointer2AppVersion - Me.FlashAppHeaderInfoParser.AddressOffset) Mod Me.FlashAppHeaderInfoParser.StartAddressModulo)
      iPointer2DeviceName = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, Me.AppHeaderByteArrayAddress + Me.MagicNumberLength + 1 + 2 * Me.PointerLength, Me.PointerLength, bBigEndian, False)
      iPointer2DeviceName = ((iPointer2DeviceName - Me.FlashAppHeaderInfoParser.AddressOffset) Mod Me.FlashAppHeaderInfoParser.StartAddressModulo)


      'Read out the ASCII-String DeviceName
      Me.DeviceOrFirmwareName = Me.getName(iPointer2DeviceName, C_MAX_DEVICENAME_OR_FRIMWARENAME_LENGTH)


      'Read out AppVersion
      Me.AppVersion = Me.getVersion(iPointer2AppVersion, bBigEndian, False, "")


      'Read out BuildDate from pointer to CRCBlockOrganization...must be very near to BuildDate
      iByteArrayAddr = iPointer2CRCBlockOrganization + C_BUILDDATE_LENGTH
      ' Rev0 has no build-date pointer, so the date is decoded at the address the CRC-organization
      ' pointer targets. The time is read from iByteArrayAddr, which is that address plus
      ' C_BUILDDATE_LENGTH. The layout therefore relies on the time directly following the date.
      Me.BuildDateString = Me.getBuildDate(iPointer2CRCBlockOrganization)


      'Read out the BuildTimeStamp...must be directly after the BuildDate in memory
      Me.BuildTimeString = Me.getBuildTime(iByteArrayAddr)

      'Create supported product info list
      SupportedProductInfoList = New List(Of clsProductInfoTableEntry)

      ' Rev0 carries no product type, so a single entry is built from the parsed name with
      ' ProductType UNKNOWN and -1 for both hardware-revision bounds.
      Dim oProductInfoItem As New clsProductInfoTableEntry()
      oProductInfoItem.ProductName = DeviceOrFirmwareName
      oProductInfoItem.ProductType = enProductType.UNKNOWN
      oProductInfoItem.MinKnownHWRev = -1
      oProductInfoItem.MaxKnownHWRev = -1
      SupportedProductInfoList.Add(oProductInfoItem)


      bOK = True


    Catch ex As Exception

      ' Fields assigned before the exception, for example DeviceOrFirmwareName, keep their parsed
      ' values. A failed parse can therefore leave a partly filled object.
      bOK = False

    End Try

    Return bOK

  End Function

  Public Overrides Function ToString() As String

    ' Built line by line, so if a property throws midway, the lines already appended remain and
    ' the fallback text is added after them.
    Dim sInfo As String = ""

    Try


      sInfo &= "AppHeader:" & vbTab & Me.AppInfoID.ToString & vbCrLf
      sInfo &= "Device:" & vbTab & vbTab & Me.DeviceOrFirmwareName & vbCrLf
      ' Shows the three-part version string even though AppVersion may carry more components.
      sInfo &= "Version:" & vbTab & vbTab & Me.AppVersion3String & vbCrLf
      sInfo &= "Build date:" & vbTab & Me.BuildDateString & vbCrLf
      sInfo &= "Build time:" & vbTab & Me.BuildTimeString & vbCrLf


    Catch ex As Exception

      ' The message is appended, not substituted, so the output can mix real fields with this
      ' note.
      sInfo &= "No further info available!"

    End Try

    Return sInfo

  End Function

End Class
