' Provides the shared base for objects that decode an application-info header out of a flash image
' and expose its fields. A derived class is built with a clsFlashAppHeaderInfoParser, which
' supplies the image bytes and the header's start offset. It overrides parseAppHeaderInfo to walk
' the header with the protected readers (getVersion, getName, getBuildDate, getBuildTime,
' getStringFromByteArray) and store each value through the properties here. Until parsing stores a
' value, each field keeps its default of -1, UNKNOWN, an empty string or an empty Version. The
' support checks and MCU lookups read those stored values, so their answers depend on parsing
' having filled the product table and MCU model first.
Imports System.Text

Imports GarroVik.Communication
Imports GarroVik.Communication.Communication
Public MustInherit Class clsAppInfoHeaderAbstract
    Implements IAppInfoHeader

#Region "Constants"

    ''' <summary>
    ''' Byte width of an address stored in the header, per MCU family. setTargetPlatform picks
    ''' PointerLength from the R8C, STM32 and PIC values only; the others are left for derived
    ''' classes.
    ''' </summary>
    Protected Const C_POINTER_R8C_LENGTH As Integer = 2
    Protected Const C_POINTER_STM32_LENGTH As Integer = 4
    Protected Const C_POINTER_STM8_LENGTH As Integer = 2
    Protected Const C_POINTER_PIC_LENGTH As Integer = 2
    Protected Const C_POINTER_FM4_LENGTH As Integer = 4
    Protected Const C_POINTER_FM3_LENGTH As Integer = 4
    Protected Const C_POINTER_NRF51_LENGTH As Integer = 4

    ''' <summary>
    ''' Byte sizes of header fields. A derived parser advances its read offset by these, so each
    ''' must match the binary layout. For example, a 4-byte app version is read by getVersion with
    ''' three elements, and a 6-byte long version with four.
    ''' </summary>
    Protected Const C_APPINFO_ID_LENGTH As Integer = 1
    Protected Const C_APPVERSION_LENGTH As Integer = 4 'BINARY LENGTH FOR APP VERSION = 4 bytes
    Protected Const C_APPVERSION_LONG_LENGTH As Integer = 6 'BINARY LENGTH FOR LONG APP VERSION = 6 bytes
    Protected Const C_APPVERSION_SECRETPATCHLEVEL_LENGTH As Integer = 2 'BINARY LENGTH FOR APP VERSION SECRET PATCH LEVEL
    Protected Const C_DIAGVERSION_LENGTH As Integer = 2 'BINARY LENGTH FOR DIAG VERSION = 2 bytes
    Protected Const C_CAS_VERSION_LENGTH As Integer = 2 'BINARY LENGTH FOR CAS VERSION = 2 bytes
    Protected Const C_LDP_VERSION_LENGTH As Integer = 2 'BINARY LENGTH FOR LDP VERSION = 2 bytes
    Protected Const C_GLBL_VERSION_LENGTH As Integer = 4 'BINARY LENGTH FOR GLBL VERSION = 4 bytes
    Protected Const C_GLBL_VERSION_LONG_LENGTH As Integer = 6 'BINARY LENGTH FOR LONG GLBL VERSION
    Protected Const C_GLBL_SIMPLEVERSION_LENGTH As Integer = 2 'BINARY LENGTH FOR GLBL SIMPLE VERSION
    Protected Const C_GLBL_TYPE_INFO_LENGTH As Integer = 1 'TYPE INFO GLBL_VERSION
    ''' <summary>
    ''' Build date and time are read as fixed 12-byte text fields. The text ends early at the first
    ''' zero byte.
    ''' </summary>
    Protected Const C_BUILDDATE_LENGTH As Integer = 12
    Protected Const C_BUILDTIME_LENGTH As Integer = 12
    ''' <summary>
    ''' Default upper bound used by getName. Shorter fields pass their own length.
    ''' </summary>
    Protected Const C_MAX_DEVICENAME_OR_FRIMWARENAME_LENGTH As Integer = 32
    Protected Const C_MCUMODEL_LENGTH As Integer = 2
    Protected Const C_NUM_ENTRIES_PRODUCTTYPEINFOTABLE_LENGTH As Integer = 1

    ''' <summary>
    ''' Sizes of the build, hardware and version-control fields and of the flash-block and CRC-block
    ''' counts. C_ADDRESSSIZE_LENGTH gives 4 bytes per stored address.
    ''' </summary>
    Protected Const C_BILLOFMATERIAL_LENGTH As Integer = 2
    Protected Const C_MCUCOREFREQ_LENGTH As Integer = 4
    Protected Const C_SVNBASEREVISION_LENGTH As Integer = 4 '4 Bytes Fix
    Protected Const C_NUMBEROFCHANGEDFILES_LENGTH As Integer = 2
    Protected Const C_VCSTYPE_LENGTH As Integer = 1
    Protected Const C_NUMBEROFFLASHBLOCKS_LENGTH As Integer = 1
    Protected Const C_NUMBEROFCRCBLOCKS_LENGTH As Integer = 1
    Protected Const C_ADDRESSSIZE_LENGTH As Integer = 4

#End Region

#Region "Variables"

    ''' <summary>
    ''' Defaults before any platform is set. RENESAS here agrees with the 2-byte R8C pointer default
    ''' below only because both initializers are written to match. The field initializer does not
    ''' run setTargetPlatform, so changing one default needs the other changed too.
    ''' </summary>
    Dim oTargetPlatform As enTargetPlatformType = enTargetPlatformType.RENESAS

    Dim oEndian As IAppInfoHeader.enEndian = IAppInfoHeader.enEndian.LittleEndian
    Dim iPointerLength As Integer = C_POINTER_R8C_LENGTH '4 = STM32 (32 Bit)
    ''' <summary>
    ''' The parameterless Version is 0.0, with Build and Revision at -1. ToString(3) or ToString(4)
    ''' on it raises ArgumentException. The *String properties therefore need a parser to have
    ''' stored a version with enough components.
    ''' </summary>
    Dim oAppVersion As System.Version = New System.Version
    ''' <summary>
    ''' Filled from AppVersion.Revision whenever AppVersion is set with four components, and used to
    ''' rebuild a four-part string when Revision is missing.
    ''' </summary>
    Dim iAppVersionSecretPatchLevel As Integer = 0
    Dim strBuildDate As String = ""
    Dim strBuildTime As String = ""
    Dim strDeviceOrFirmwareName As String = ""
    Dim oBuildType As enBuildType = enBuildType.UNKNOWN
    Dim oOSType As enOSType = enOSType.UNKNOWN
    Dim oOSVersion As System.Version = New System.Version
    ''' <summary>
    ''' Nothing for an enum is 0. MCUType treats any model that is not above 0 as UNKNOWN.
    ''' </summary>
    Dim oMCUModel As Communication.IBootloader.enMCUModel = Nothing
    Dim oProductLine As enProductLine = enProductLine.UNKNOWN
    Dim oFirmwareType As enFirmwareType = enFirmwareType.UNKNOWN


    ''' <summary>
    ''' -1 marks a numeric field not read from the header. The summed properties NumberMotorChannels
    ''' and NumberMotorGroups add these raw values, sentinels included.
    ''' </summary>
    Dim iBillOfMaterial As Integer = -1
    Dim intMCUCoreFreq As Integer = -1
    Dim oParamRuntimeLocation As enParameterRuntimeLocation = enParameterRuntimeLocation.UNKNOWN
    Dim bExternalOscillatorUsed As Boolean = False
    Dim bDefaultParameterSetIncluded As Boolean = False
    Dim intNumberMemoPositions As Integer = -1
    Dim intNumberMFChannels As Integer = -1
    Dim intNumberPWMChannels As Integer = -1
    Dim intNumberMFGroups As Integer = -1
    Dim intNumberPWMGroups As Integer = -1

    Dim oConfigVersion As System.Version = New System.Version
    Dim oFactoryParameterVersion As System.Version = New System.Version
    Dim oAdaptiveParameterVersion As System.Version = New System.Version
    Dim oDiagVersion As System.Version = New System.Version
    Dim oCASType As enCASType = enCASType.UNKNOWN
    Dim oCASVersion As System.Version = New System.Version
    Dim oLDPVersion As System.Version = New System.Version
    Dim oLDPType As enLDPType = enLDPType.UNKNOWN
    Dim iMaxNetworkNodes As Integer = -1
    Dim iMaxNetworkBaudrate As Integer = -1
    ''' <summary>
    ''' Product table filled during parsing. isProductTypeSupported, isProductVariantSupported and
    ''' isDeviceSupported scan it for matches.
    ''' </summary>
    Dim lstSupportedProductInfoList As New List(Of clsProductInfoTableEntry)

    'Global Info:
    Dim iNumberOfChangedFiles As Integer = -1
    ''' <summary>
    ''' Build-environment data from the header's global info block. Empty or zero until a parser
    ''' sets it.
    ''' </summary>
    Dim sSVNURL As String = ""
    Dim iSVNBaseRevision As Integer = 0
    Dim sUserName As String = ""
    Dim sComputerName As String = ""
    Dim sProjectRoot As String = ""
    Dim lstListOfChangedFiles As List(Of String) = New List(Of String)
#End Region

#Region "Auto-Properties"
    ''' <summary>
    ''' The pointer model could be relevant for initialization of the PointerItems
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property PointerModel As GarroVik.FlashTool.enPointerModel = enPointerModel.NEAR_2_FAR_2

    ''' <summary>
    ''' For FLASH memories like STM32 (F100) it could possible that the start 
    ''' addresses of objects has to be ALWAYS realigned to an 10bit alignement
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property AlignmentModel As enAlignmentModel = enAlignmentModel.UNKNOWN
    ''' <summary>
    ''' Companion to AlignmentModel; the default 0 means no limit has been set.
    ''' </summary>
    Friend Property AlignmentLimit As Integer = 0

#End Region

#Region "Used-Structures"
    ''' <summary>
    ''' One region of the flash map, taken from the parsed header.
    ''' </summary>
    Public Structure SFlashBlockOrganization
        'THIS STRUCTURE HOLDS INFO ABOUT DATA FLASH MAP (ONES THE APP HEADER OR APP-INFO HEADER INFO IS PARSED)
        Dim BlockType As enFlashBlockType
        Dim BaseAddress As Integer
        Dim Size As Integer
        Public Overrides Function ToString() As String
            ' Shows the address both in decimal and in hex; for example, 4096 prints as "4096
            ' (0x1000)".
            Return "Type: " & BlockType.ToString & vbCrLf & vbTab & " BaseAddress: " & BaseAddress.ToString & " (0x" & Hex(BaseAddress) & ")" & vbCrLf & vbTab & "Size: " & Size.ToString
        End Function
    End Structure

    ''' <summary>
    ''' One contiguous address range covered by a CRC.
    ''' </summary>
    Public Structure SCRCChunk
        Public BaseAddress As Integer
        Public Size As Integer

        Public Overrides Function ToString() As String
            Return "BaseAddress: " & BaseAddress.ToString & " (0x" & Hex(BaseAddress) & ")" & vbCrLf & vbTab & "Size: " & Size.ToString
        End Function
    End Structure

    ''' <summary>
    ''' Describes a CRC: its type, the address where it is stored, its byte order and the ranges it
    ''' covers.
    ''' </summary>
    Public Structure SCRCBlockOrganization

        Public CRCType As enCRCType
        Public CRCAddress As Integer
        Public ByteOrder As enByteOrder
        Public CRCBlocks As List(Of SCRCChunk)
        ReadOnly Property IsValid As Boolean
            Get
                ' A default (Nothing) instance has CRCBlocks set to Nothing, so it reports
                ' invalid. An empty list is treated the same, and only one or more chunks make it
                ' valid.
                If CRCBlocks IsNot Nothing AndAlso CRCBlocks.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public Overrides Function ToString() As String

            Dim sBlocks As New System.Text.StringBuilder
            ' Lists each chunk on its own line with a "Block:" prefix. Without chunks the block
            ' section is left empty.
            If CRCBlocks IsNot Nothing AndAlso CRCBlocks.Count > 0 Then
                CRCBlocks.ForEach(Sub(ByVal oItem As SCRCChunk)
                                      sBlocks.Append("Block: " & vbTab)
                                      sBlocks.Append(oItem.ToString & vbCrLf)
                                  End Sub)
            End If

            Return vbTab & "Type: " & CRCType.ToString & vbCrLf & vbTab & " BaseAddress: " & CRCAddress.ToString & " (0x" & Hex(CRCAddress.ToString) & ")" & vbCrLf & vbTab & "ByteOrder: " & ByteOrder.ToString & vbCrLf & sBlocks.ToString

        End Function
    End Structure


    ''' <summary>
    ''' Lets a table entry expose its variant list through a common contract.
    ''' </summary>
    Public Interface IProductInfo
        Property SupportedProductVariants As List(Of clsSupportedProductVariants)
    End Interface

    ''' <summary>
    ''' Source-control details for SVN builds. Which of SVNInfo or GITInfo applies is given by
    ''' VCSType.
    ''' </summary>
    Public Structure SSVNInfo
        Public URL As String
        Public BaseRevision As Integer
    End Structure

    ''' <summary>
    ''' Source-control details for Git builds. Hash is kept as raw bytes.
    ''' </summary>
    Public Structure SGITInfo
        Public PrimaryRemote As String
        Public CurrentBranch As String
        Public Hash As Byte()
    End Structure

    ''' <summary>
    ''' Pairs a product type with a variant number as read from the header's product table.
    ''' </summary>
    Public Class clsSupportedProductVariants
        Dim oProductType As enProductType = 0
        ''' <summary>
        ''' Kept as a plain Integer so unknown values from the image still fit. It is cast to
        ''' enInternalProductVariant only when a name is needed.
        ''' </summary>
        Dim iProductVariant As Integer = 0 '(corresponds to enInternalProductVariant)

        Public Sub New(ByVal iProductType As enProductType, ByVal iProductVariant As Integer)
            Me.oProductType = iProductType
            Me.iProductVariant = iProductVariant
        End Sub

        Friend ReadOnly Property ProductType As enProductType
            Get
                Return oProductType
            End Get
        End Property

        Friend ReadOnly Property ProductVariant As Integer
            Get
                Return iProductVariant
            End Get
        End Property


        Friend ReadOnly Property Name As String
            Get
                ' The display name comes from clsProductVariant, using the type together with the
                ' variant cast to the enum. ToString returns this same text.
                Return GarroVik.Communication.clsProductVariant.GetProductVariantAsString(oProductType, CType(iProductVariant, enInternalProductVariant))
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class

    ''' <summary>
    ''' One row of the supported-product table: a product type, its name, a known hardware revision
    ''' range and its allowed variants.
    ''' </summary>
    Public Class clsProductInfoTableEntry
        Implements IProductInfo

        Dim oProductType As enProductType = Nothing

        Dim strProductName As String = ""
        ''' <summary>
        ''' -1 means no hardware revision bound was given.
        ''' </summary>
        Dim intMaxKnownHWRev As Integer = -1
        Dim intMinKnownHWRev As Integer = -1
        Dim lstSupportedProductVariants As List(Of clsSupportedProductVariants) = New List(Of clsSupportedProductVariants)

        Friend Property ProductType As enProductType
            Get
                Return oProductType
            End Get
            Set(value As enProductType)
                oProductType = value
            End Set
        End Property

        Public ReadOnly Property NumberOfSupportedProductVariants As Integer
            Get
                ' Guards against the variant list having been replaced with Nothing through the
                ' setter; in that case the count is 0.
                If SupportedProductVariants Is Nothing Then
                    Return 0
                Else
                    Return SupportedProductVariants.Count
                End If
            End Get
        End Property

        Public Property SupportedProductVariants As List(Of clsSupportedProductVariants) Implements IProductInfo.SupportedProductVariants
            Get
                Return lstSupportedProductVariants
            End Get
            Set(value As List(Of clsSupportedProductVariants))
                lstSupportedProductVariants = value
            End Set
        End Property

        Friend Property ProductName As String
            Get
                Return strProductName
            End Get
            Set(value As String)
                strProductName = value
            End Set
        End Property

        Friend Property MaxKnownHWRev As Integer
            Get
                Return intMaxKnownHWRev
            End Get
            Set(value As Integer)
                intMaxKnownHWRev = value
            End Set
        End Property

        Friend Property MinKnownHWRev As Integer
            Get
                Return intMinKnownHWRev
            End Get
            Set(value As Integer)
                intMinKnownHWRev = value
            End Set
        End Property
    End Class


#End Region

#Region "Constructor"

    ''' <summary>
    ''' Leaves FlashAppHeaderInfoParser unset. FlashImageData, AppHeaderByteArrayAddress,
    ''' MagicNumberLength and every image reader dereference it, so it must be assigned before any
    ''' of them run.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Keeps the parser that owns the image bytes and the byte order given by the caller.
    ''' TargetPlatform stays RENESAS, with 2-byte pointers.
    ''' </summary>
    Public Sub New(ByRef oFlashAppHeaderInfoParser As clsFlashAppHeaderInfoParser, ByVal oEndianess As IAppInfoHeader.enEndian)
        ' The ByRef parameter is only read here; what is kept is the parser reference.
        Me.FlashAppHeaderInfoParser = oFlashAppHeaderInfoParser
        Me.oEndian = oEndianess
    End Sub

    ''' <summary>
    ''' Chains to the two-argument constructor first, then sets TargetPlatform through the property
    ''' so that PointerLength follows the platform.
    ''' </summary>
    Public Sub New(ByRef oFlashAppHeaderInfoParser As clsFlashAppHeaderInfoParser, ByVal oTargetPlatform As enTargetPlatformType, ByVal oEndianess As IAppInfoHeader.enEndian)
        Me.New(oFlashAppHeaderInfoParser, oEndianess)
        Me.TargetPlatform = oTargetPlatform
    End Sub

#End Region

    Protected Property FlashAppHeaderInfoParser As clsFlashAppHeaderInfoParser
    ''' <summary>
    ''' Returns the parser's image array on each access. The readers index it directly, so an offset
    ''' past its end raises IndexOutOfRangeException.
    ''' </summary>
    Protected ReadOnly Property FlashImageData() As Byte()
        Get
            Return FlashAppHeaderInfoParser.FlashImageData
        End Get
    End Property

    ''' <summary>
    ''' Offset of the header inside the image array, from which derived parsers compute field
    ''' positions.
    ''' </summary>
    Protected ReadOnly Property AppHeaderByteArrayAddress As Integer
        Get
            Return FlashAppHeaderInfoParser.AppHeader_StartAddressInByteArray
        End Get
    End Property

    Protected ReadOnly Property MagicNumberLength As Integer
        Get
            Return FlashAppHeaderInfoParser.MagicNumberLength
        End Get
    End Property

    Public Property PointerLength As Integer
        Get
            Return iPointerLength
        End Get
        Set(value As Integer)
            iPointerLength = value
        End Set
    End Property

    Public Property TargetPlatform As enTargetPlatformType Implements IAppInfoHeader.TargetPlatform
        Get
            Return oTargetPlatform
        End Get
        Set(value As enTargetPlatformType)
            oTargetPlatform = value
            ' Setting the platform always re-derives PointerLength; the Boolean result of
            ' setTargetPlatform is discarded here.
            setTargetPlatform(oTargetPlatform)
        End Set
    End Property

    ''' <summary>
    ''' Maps a platform to a pointer width. RENESAS_RL78 and RENESAS_STM32 give 4 bytes, and RENESAS
    ''' and PIC give 2. Any other platform also gets 2 and returns False to flag that it was not
    ''' recognised.
    ''' </summary>
    Private Function setTargetPlatform(ByVal oPlatform As enTargetPlatformType) As Boolean
        Select Case oPlatform
            Case enTargetPlatformType.RENESAS_RL78, enTargetPlatformType.RENESAS_STM32
                Me.PointerLength = C_POINTER_STM32_LENGTH
                Return True
            Case enTargetPlatformType.RENESAS
                Me.PointerLength = C_POINTER_R8C_LENGTH
                Return True
            Case enTargetPlatformType.PIC
                Me.PointerLength = C_POINTER_PIC_LENGTH
                Return True
            Case Else
                Me.PointerLength = C_POINTER_PIC_LENGTH
                Return False
        End Select

    End Function

    ''' <summary>
    ''' The base class reports UNKNOWN; a derived class overrides this to name the header format it
    ''' decodes.
    ''' </summary>
    Public Overridable ReadOnly Property AppInfoID As enAPPINFO_ID Implements IAppInfoHeader.AppInfoID
        Get
            Return enAPPINFO_ID.UNKNOWN
        End Get
    End Property

    Public ReadOnly Property Endian As IAppInfoHeader.enEndian Implements IAppInfoHeader.Endian
        Get
            Return oEndian
        End Get
    End Property

    ''' <summary>
    ''' Private write path to the byte order, which the constructors otherwise set directly on the
    ''' field.
    ''' </summary>
    Private WriteOnly Property Endianess As IAppInfoHeader.enEndian
        Set(value As IAppInfoHeader.enEndian)
            oEndian = value
        End Set
    End Property

    Friend Property AppVersion() As System.Version
        Get
            Return oAppVersion
        End Get
        Set(value As System.Version)
            oAppVersion = value
            If oAppVersion.Revision > -1 Then
                AppVersionSecretPatchLevel = oAppVersion.Revision
            End If
        End Set
    End Property

    Friend ReadOnly Property AppVersion3String As String
        Get
            ' Needs AppVersion to have a Build component, otherwise ToString(3) raises
            ' ArgumentException.
            Return AppVersion.ToString(3)
        End Get
    End Property

    Friend ReadOnly Property AppVersion4String As String
        Get
            Try
                Return AppVersion.ToString(4)
            Catch ex As Exception
                Return AppVersionWSecretPatchLevelString
            End Try
        End Get
    End Property

    Friend Property AppVersionSecretPatchLevel As Integer
        Get
            Return iAppVersionSecretPatchLevel
        End Get
        Set(value As Integer)
            iAppVersionSecretPatchLevel = value
        End Set
    End Property

    ''' <summary>
    ''' This is a not used - needed for some code - it returns just 1.2.3.0 without secrets
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property AppVersionWSecretPatchLevelString As String
        Get
            Return New System.Version(AppVersion.ToString(3) & "." & AppVersionSecretPatchLevel).ToString(4)
        End Get
    End Property

    Friend Property BuildDateString As String
        Get
            Return strBuildDate
        End Get
        Set(value As String)
            strBuildDate = value
        End Set
    End Property

    Friend Property BuildTimeString As String
        Get
            Return strBuildTime
        End Get
        Set(value As String)
            strBuildTime = value
        End Set
    End Property

    Friend Property DeviceOrFirmwareName As String
        Get
            Return strDeviceOrFirmwareName
        End Get
        Set(value As String)
            strDeviceOrFirmwareName = value
        End Set
    End Property

    ''' <summary>
    ''' ALL and the five listed device families are accepted without consulting the table. Any other
    ''' type is accepted on its first matching table entry. If nothing matches, control falls off
    ''' the end and the Boolean default False is returned; an empty table gives False.
    ''' </summary>
    Public Overridable Function isProductTypeSupported(ByVal oProductType As enProductType) As Boolean Implements IAppInfoHeader.isProductTypeSupported

        Select Case oProductType
            Case enProductType.ALL '00000000b
                Return True
            Case enProductType.NSG3000, enProductType.FLEXY, enProductType.[REM], enProductType.REP, enProductType.REW
                Return True
            Case Else

                For Each oProductInfo As clsProductInfoTableEntry In Me.SupportedProductInfoList
                    If oProductInfo.ProductType = oProductType Then
                        Return True
                    End If
                Next
        End Select

    End Function

    ''' <summary>
    ''' Uses the same fixed accept list as isProductTypeSupported. For other types, it needs a table
    ''' entry of that type whose variant number equals the requested variant. Several entries of the
    ''' same type are all searched, and a type with no entries yields False.
    ''' </summary>
    Public Overridable Function isProductVariantSupported(ByVal oProductType As enProductType, ByVal oProductVariant As Communication.enInternalProductVariant) As Boolean Implements IAppInfoHeader.isProductVariantSupported

        Select Case oProductType
            Case enProductType.ALL '00000000b
                Return True
            Case enProductType.NSG3000, enProductType.FLEXY, enProductType.[REM], enProductType.REP, enProductType.REW
                Return True
            Case Else

                For Each oProductInfo As clsProductInfoTableEntry In Me.SupportedProductInfoList
                    If oProductInfo.ProductType = oProductType Then
                        For Each oVariantEntry As clsSupportedProductVariants In oProductInfo.SupportedProductVariants
                            If oVariantEntry.ProductVariant = oProductVariant Then
                                Return True
                            End If
                        Next
                    End If

                Next
        End Select

    End Function

    ''' <summary>
    ''' NOTE: FOR THE TIME BEING, THE PRODUCTTYPE (HEADER MEMBER) && ALSO THE PRODUCT VARIANT FOR RE/NSG DEVICES ARE NOT CHECKED FOR COMPATIBILITY ISSUES - PLEASE CHECK isProductVariantSupported for generic-products
    ''' </summary>
    ''' <param name="oDeviceType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function isDeviceSupported(ByVal oDeviceType As Communication.Communication.EnumDevice, ByVal oProductType As enProductType) As Boolean Implements IAppInfoHeader.isDeviceSupported

        ' The listed devices are decided here without looking at the product table. Only the Case
        ' Else branch depends on the parsed header.
        Select Case oDeviceType
            Case EnumDevice.Modbus_00000001H
                Return False 'NOT VALID FOR FLASHTOOL
            Case EnumDevice.ModBus
                Return False 'NOT VALID FOR FLASHTOOL
            Case EnumDevice.STM32_LoadDistributor, EnumDevice.STM32_SafetyBoxModule, EnumDevice.STM32_ProjectBaseModule, EnumDevice.FM4_ServiceSwitch
                Return False 'NOT VALID FOR FLASHTOOL
            Case EnumDevice.FLEXY, EnumDevice.STEU, EnumDevice.STM8_LoadDistributor, EnumDevice.STM8_SafetyBoxModule
                Return False 'NOT VALID FOR FLASHTOOL
            Case EnumDevice.BootloaderESM
                Return False 'NOT VALID FOR FLASHTOOL
            Case EnumDevice.PIC18_Mediator
                Return True 'CHECK DONE AT PIC18 Device !!
            Case EnumDevice.FLEXforceSTM32G4
                Return True 'CHECKS DONE AT THECLASS !!
            Case EnumDevice.STM32_UpdateBoard
                Return False
            Case EnumDevice.LogicStarter
                Return True
            Case EnumDevice.SysLoaderSupportTool
                Return True

            Case Else
                For Each oProductInfo As clsProductInfoTableEntry In Me.SupportedProductInfoList
                    ' A table entry of type ALL accepts any product type, and it is checked before
                    ' the exact match. One such entry makes every unlisted device supported.
                    If oProductInfo.ProductType = enProductType.ALL Then
                        Return True
                    ElseIf oProductInfo.ProductType = oProductType Then
                        Return True
                    End If
                Next
        End Select

    End Function

    Friend Property [BuildType] As enBuildType
        Get
            Return Me.oBuildType
        End Get
        Set(value As enBuildType)
            Me.oBuildType = value
        End Set
    End Property

    Friend Property OSType As enOSType
        Get
            Return Me.oOSType
        End Get
        Set(value As enOSType)
            Me.oOSType = value
        End Set
    End Property

    Friend Property OSVersion As System.Version
        Get
            Return oOSVersion
        End Get
        Set(value As System.Version)
            oOSVersion = value
        End Set
    End Property

    Friend ReadOnly Property OSVersionString As String
        Get
            Return OSVersion.ToString(3)
        End Get
    End Property

    Friend Property MCUModel As Communication.IBootloader.enMCUModel
        Get
            Return Me.oMCUModel
        End Get
        Set(value As Communication.IBootloader.enMCUModel)
            Me.oMCUModel = value
        End Set
    End Property


    Public ReadOnly Property MCUGroup As enMCUGroup Implements IAppInfoHeader.MCUGroup
        Get

            ' Turns the MCU model into 2 bytes, reverses them and formats them as hex, so the
            ' group can be taken from the hex digits.
            Dim btarMCUModel() As Byte = clsFlashToolTools.ConvertInteger2ByteArray(Me.MCUModel, C_MCUMODEL_LENGTH)
            Dim sMCUModel_HexInfo As String = clsFlashToolTools.ConvertByteArray2HexString(clsFlashToolTools.reverseByteArray(btarMCUModel, 0, btarMCUModel.Length))
            ' Drops the last hex digit, so the group is the model without its lowest nibble. For
            ' example, the text "0602" becomes "060", which parses as &H60.
            sMCUModel_HexInfo = sMCUModel_HexInfo.Remove(sMCUModel_HexInfo.Length - 1)


            Dim imcugroup As Integer = 0
            ' Val reads the "&H"-prefixed text as a hex number, and TryParse then checks that it
            ' fits an Integer. If it does not fit, UNKNOWN is returned instead of an out-of-range
            ' cast.
            If Integer.TryParse(Val("&H" & sMCUModel_HexInfo), imcugroup) = True Then
                Return CType(imcugroup, enMCUGroup)
            Else
                Return enMCUGroup.UNKNOWN
            End If
        End Get
    End Property

    Public ReadOnly Property MCUType() As enMCUType Implements IAppInfoHeader.MCUType
        Get
            ' The model must be above 0 and be a defined enMCUModel member before the ranges are
            ' tried, so an undefined value such as &H605 gives UNKNOWN even though it falls inside
            ' a range. A defined value between ranges, such as &H510, reaches Case Else.
            If Me.MCUModel > 0 And [Enum].IsDefined(GetType(Communication.IBootloader.enMCUModel), Me.MCUModel) Then
                Select Case Me.MCUModel
                    ' Each Case covers a contiguous block of model codes for one family. Two
                    ' separate blocks map to RL78, and two to FM4.
                    Case &H350 To &H509 'R8C
                        Return enMCUType.RENESAS_R8C_TINY
                    Case &H520 To &H524 'RL78
                        Return enMCUType.RENESAS_RL78
                    Case &H530 To &H534 'RL78
                        Return enMCUType.RENESAS_RL78
                    Case &H600 To &H603 'STM32
                        Return enMCUType.STM32F10X
                    Case &H700 To &H702 'PIC18
                        Return enMCUType.PIC18
                    Case &H800 To &H802 'FM4
                        Return enMCUType.SPANSION_CYPRESS_FM4
                    Case &H810 To &H811 'FM4
                        Return enMCUType.SPANSION_CYPRESS_FM4
                    Case &H900 To &H902 'FM3
                        Return enMCUType.SPANSION_CYPRESS_FM3
                    ' STM8 and the PSoC entry are matched by single named members rather than by
                    ' ranges, so only those exact model values map to their families.
                    Case Communication.IBootloader.enMCUModel.STM8_ILS ' &HA00 '2560
                        Return enMCUType.STM8
                    Case Communication.IBootloader.enMCUModel.STM8_ILS_Encrypted '&HA10'2576
                        Return enMCUType.STM8
                    Case &HB00 To &HB02 'NRF51
                        Return enMCUType.NRF51
                    Case &HC00 To &HC01 'INFINEON TLE
                        Return enMCUType.INFINEON_TLE
                    Case Communication.IBootloader.enMCUModel.CY_PSOC_4A_M ' &HD00 '3328"
                        Return enMCUType.CYPRESS_PSOC4
                    Case &HE00 To &HE02 'GIGADEVICE
                        Return enMCUType.GIGADEVICE32
                    Case Else
                        Return enMCUType.UNKNOWN
                End Select
            Else
                Return enMCUType.UNKNOWN
            End If
        End Get
    End Property

    Friend Property ProductLine As enProductLine Implements IAppInfoHeader.ProductLine
        Get
            Return Me.oProductLine
        End Get
        Set(value As enProductLine)
            Me.oProductLine = value
        End Set
    End Property

    Friend Property FirmwareType() As enFirmwareType
        Get
            Return Me.oFirmwareType
        End Get
        Set(value As enFirmwareType)
            Me.oFirmwareType = value
        End Set
    End Property

    Friend Property MCUCoreFrequency() As Integer
        Get
            Return Me.intMCUCoreFreq
        End Get
        Set(value As Integer)
            Me.intMCUCoreFreq = value
        End Set
    End Property

    Friend Property BillOfMaterial As Integer
        Get
            Return iBillOfMaterial
        End Get
        Set(value As Integer)
            iBillOfMaterial = value
        End Set
    End Property

    Friend Property ParameterRuntimeLocation As enParameterRuntimeLocation
        Get
            Return Me.oParamRuntimeLocation
        End Get
        Set(value As enParameterRuntimeLocation)
            Me.oParamRuntimeLocation = value
        End Set
    End Property


    Friend Property ExternalOscillatorUsed() As Boolean
        Get
            Return Me.bExternalOscillatorUsed
        End Get
        Set(value As Boolean)
            Me.bExternalOscillatorUsed = value
        End Set
    End Property


    Friend Property DefaultParameterSetIncluded() As Boolean
        Get
            Return Me.bDefaultParameterSetIncluded
        End Get
        Set(value As Boolean)
            Me.bDefaultParameterSetIncluded = value
        End Set
    End Property


    Friend Property NumberMemoPositions() As Integer
        Get
            Return Me.intNumberMemoPositions
        End Get
        Set(value As Integer)
            Me.intNumberMemoPositions = value
        End Set
    End Property

    Friend Property NumberMFChannels() As Integer
        Get
            Return Me.intNumberMFChannels
        End Get
        Set(value As Integer)
            Me.intNumberMFChannels = value
        End Set
    End Property

    Friend Property NumberPWMChannels() As Integer
        Get
            Return Me.intNumberPWMChannels
        End Get
        Set(value As Integer)
            Me.intNumberPWMChannels = value
        End Set
    End Property

    Friend ReadOnly Property NumberMotorChannels() As Integer
        Get
            ' Adds the raw counts, so if neither count was parsed the result is -1 + -1 = -2
            ' rather than a sentinel of -1.
            Return Me.NumberMFChannels + Me.NumberPWMChannels
        End Get
    End Property

    Friend Property NumberMFGroups() As Integer
        Get
            Return Me.intNumberMFGroups
        End Get
        Set(value As Integer)
            Me.intNumberMFGroups = value
        End Set
    End Property

    Friend Property NumberPWMGroups() As Integer
        Get
            Return Me.intNumberPWMGroups
        End Get
        Set(value As Integer)
            Me.intNumberPWMGroups = value
        End Set
    End Property


    Friend ReadOnly Property NumberMotorGroups() As Integer
        Get
            ' Has the same sentinel behaviour as NumberMotorChannels: two unset counts sum to -2.
            Return Me.NumberMFGroups + Me.NumberPWMGroups
        End Get
    End Property

    Friend Property ConfigVersion() As System.Version
        Get
            Return Me.oConfigVersion
        End Get
        Set(value As System.Version)
            Me.oConfigVersion = value
        End Set
    End Property

    Friend ReadOnly Property ConfigVersionString As String
        Get
            ' Like the other *String properties, this needs a version with at least three
            ' components to have been stored.
            Return ConfigVersion.ToString(3)
        End Get
    End Property

    Friend Property FactoryParameterVersion As System.Version
        Get
            Return oFactoryParameterVersion
        End Get
        Set(value As System.Version)
            oFactoryParameterVersion = value
        End Set
    End Property

    Friend ReadOnly Property FactoryParameterVersionString As String
        Get
            Return FactoryParameterVersion.ToString(3)
        End Get
    End Property

    Friend Property AdaptiveParameterVersion As System.Version
        Get
            Return oAdaptiveParameterVersion
        End Get
        Set(value As System.Version)
            oAdaptiveParameterVersion = value
        End Set
    End Property

    Friend ReadOnly Property AdaptiveParameterVersionString As String
        Get
            Return AdaptiveParameterVersion.ToString(3)
        End Get
    End Property


    Friend Property DiagVersion As System.Version
        Get
            Return oDiagVersion

        End Get
        Set(value As System.Version)
            oDiagVersion = value
        End Set
    End Property

    Friend ReadOnly Property DiagVersionString As String
        Get
            ' Only major and minor are shown, in line with the 2-byte diagnostic field that
            ' getVersion reads as a simple version.
            Return DiagVersion.ToString(2)
        End Get
    End Property


    Friend Property CASType As enCASType
        Get
            Return oCASType
        End Get
        Set(value As enCASType)
            oCASType = value
        End Set
    End Property

    Friend Property CASVersion As System.Version
        Get
            Return Me.oCASVersion
        End Get
        Set(value As System.Version)
            Me.oCASVersion = value
        End Set
    End Property

    Friend ReadOnly Property CASVersionString As String
        Get
            ' Two parts, matching the 2-byte CAS field.
            Return CASVersion.ToString(2)
        End Get
    End Property

    Friend Property LDPVersion As System.Version
        Get
            Return oLDPVersion
        End Get
        Set(value As System.Version)
            oLDPVersion = value
        End Set
    End Property

    Friend ReadOnly Property LDPVersionString As String
        Get
            ' Two parts, matching the 2-byte LDP field.
            Return LDPVersion.ToString(2)
        End Get
    End Property

    Friend Property LDPType As enLDPType
        Get
            Return oLDPType
        End Get
        Set(value As enLDPType)
            oLDPType = value
        End Set
    End Property


    Friend Property MaxNetworkNodes As Integer
        Get
            Return iMaxNetworkNodes
        End Get
        Set(value As Integer)
            iMaxNetworkNodes = value
        End Set
    End Property


    Friend Property MaxNetworkBaudrate As Integer
        Get
            Return Me.iMaxNetworkBaudrate
        End Get
        Set(value As Integer)
            Me.iMaxNetworkBaudrate = value
        End Set
    End Property

    ''' <summary>
    ''' Replacing the list with Nothing makes the For Each loops in the support checks raise
    ''' NullReferenceException. Clear it or assign an empty list instead.
    ''' </summary>
    Friend Property SupportedProductInfoList As List(Of clsProductInfoTableEntry) Implements IAppInfoHeader.SupportedProductInfoList
        Get
            Return lstSupportedProductInfoList
        End Get
        Set(value As List(Of clsProductInfoTableEntry))
            lstSupportedProductInfoList = value
        End Set
    End Property

    Friend Property NumberOfChangedFiles As Integer
        Get
            Return iNumberOfChangedFiles
        End Get
        Set(value As Integer)
            iNumberOfChangedFiles = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to SVN; the parser decides whether SVNInfo or GITInfo carries the data.
    ''' </summary>
    Friend Property VCSType As enVCSInfoType = enVCSInfoType.SVN

    Friend Property SVNInfo As SSVNInfo = Nothing

    Friend Property GITInfo As SGITInfo = Nothing


    Friend Property UserName As String
        Get
            Return sUserName
        End Get
        Set(value As String)
            sUserName = value
        End Set
    End Property

    Friend Property ComputerName As String
        Get
            Return sComputerName
        End Get
        Set(value As String)
            sComputerName = value
        End Set
    End Property

    Friend Property ProjectRoot As String
        Get
            Return sProjectRoot
        End Get
        Set(value As String)
            sProjectRoot = value
        End Set
    End Property

    Friend Property ListOfChangedFiles As List(Of String)
        Get
            Return lstListOfChangedFiles
        End Get
        Set(value As List(Of String))
            lstListOfChangedFiles = value
        End Set
    End Property

    'Blocks:
    Friend Property FlashBlockOrganization As List(Of SFlashBlockOrganization) = New List(Of SFlashBlockOrganization) Implements IAppInfoHeader.FlashBlockOrganization
    ''' <summary>
    ''' A default (Nothing) structure has no chunks, so IsValid stays False until a parser supplies
    ''' CRC ranges.
    ''' </summary>
    Friend Property CRCBlockOrganization As SCRCBlockOrganization = Nothing
    Friend Property CRCHeaderBlockOrganization As SCRCBlockOrganization = Nothing

    'FUNCTIONS
    Protected Function getBuildDate(ByVal intStartPointer As Integer) As String
        ' Reads at most 12 bytes from the image and stops at the first zero byte, so a shorter
        ' date needs no padding beyond its terminator.
        Return getStringFromByteArray(FlashImageData, intStartPointer, C_BUILDDATE_LENGTH) 'NOTE: LENGTH IS FIX !!
    End Function

    Protected Function getBuildTime(ByVal intStartPointer As Integer) As String
        Return getStringFromByteArray(FlashImageData, intStartPointer, C_BUILDTIME_LENGTH) 'NOTE: LENGTH IS FIX !!
    End Function

    ''' <summary>
    ''' The default is C_MAX_DEVICENAME_OR_FRIMWARENAME_LENGTH (32). Callers reading shorter
    ''' fields pass their own length.
    ''' </summary>
    Protected Function getName(ByVal intStartPointer As Integer, Optional iMaxStringLength As Integer = C_MAX_DEVICENAME_OR_FRIMWARENAME_LENGTH) As String
        ' Reads up to iMaxStringLength bytes and stops early at a zero byte. The caller must make
        ' sure the start plus the length stays inside the image unless a zero byte comes first.
        Return getStringFromByteArray(FlashImageData, intStartPointer, iMaxStringLength) 'NOTE: LENGTH IS VARIABEL AND USELESS FOR SOME COMPONENTS (Ex. ProductID) !!
    End Function

    Protected Function getVersion(ByVal intStartPointer As Integer, ByVal bEndian As Boolean, Optional ByVal bSimpleVersion As Boolean = False, Optional ByRef strVersion As String = "") As System.Version
        ' A simple version reads two elements (2 bytes), otherwise three (4 bytes). IIf evaluates
        ' both branches, which is harmless with these constants.
        Return getVersion(intStartPointer, bEndian, CInt(IIf(bSimpleVersion = True, 2, 3)), strVersion)
    End Function

    ''' <summary>
    ''' Layout: byte 0 is major, byte 1 is minor, bytes 2–3 are build and bytes 4–5 are revision;
    ''' the 16-bit parts are decoded with bEndian. A count of 2 or less reads 2 bytes, 3 reads 4
    ''' bytes, and anything above 3 reads 6 bytes. For example, bytes 05 01 with two elements give
    ''' 5.1 and set strVersion to "5.1".
    ''' </summary>
    Protected Function getVersion(ByVal intStartPointer As Integer, ByVal bEndian As Boolean, ByVal iVersionElements As Integer, Optional ByRef strVersion As String = "") As System.Version
        If iVersionElements <= 2 Then
            getVersion = New System.Version(FlashImageData(intStartPointer), FlashImageData(intStartPointer + 1))
            strVersion = getVersion.ToString(2)
        ElseIf iVersionElements = 3 Then
            getVersion = New System.Version(FlashImageData(intStartPointer), FlashImageData(intStartPointer + 1), _
                clsFlashToolTools.ConvertByteArray2Int(FlashImageData, intStartPointer + 2, 2, bEndian, False))
            strVersion = getVersion.ToString(3)
        Else
            getVersion = New System.Version(FlashImageData(intStartPointer), FlashImageData(intStartPointer + 1), _
                clsFlashToolTools.ConvertByteArray2Int(FlashImageData, intStartPointer + 2, 2, bEndian, False), _
                    clsFlashToolTools.ConvertByteArray2Int(FlashImageData, intStartPointer + 4, 2, bEndian, False))
            strVersion = getVersion.ToString(4)
        End If
    End Function


    Friend Function getStringFromByteArray(ByVal iStart As Integer, ByVal iMaxLength As Integer) As String
        Return getStringFromByteArray(FlashImageData, iStart, iMaxLength)
    End Function

    ''' <summary>
    ''' Converts bytes one by one with Chr until a zero byte or iMaxLength characters, whichever
    ''' comes first. For example, bytes 41 42 00 43 with max 4 give "AB". A max of 0 returns "", and
    ''' running past the array end without meeting a zero byte raises IndexOutOfRangeException.
    ''' </summary>
    Friend Shared Function getStringFromByteArray(ByVal btarImage() As Byte, ByVal iStart As Integer, ByVal iMaxLength As Integer) As String
        Dim strResult As String = ""

        For iCT As Integer = 0 To iMaxLength - 1
            Dim strChar As Char = Chr(btarImage(iStart + iCT))
            If strChar = Chr(0) Then
                Exit For
            End If
            strResult &= strChar
        Next

        getStringFromByteArray = strResult
    End Function

#Region "AppInfoHeader-Parser"

    ''' <summary>
    ''' The base class parses nothing and reports failure. Derived classes override this to read the
    ''' header from AppHeaderByteArrayAddress and fill the properties above.
    ''' </summary>
    Friend Overridable Function parseAppHeaderInfo() As Boolean Implements IAppInfoHeader.parseAppHeaderInfo
        'TO BE IMPLEMENTED AT THE ECHT CLASS
        Return False
    End Function

#End Region

    ''' <summary>
    ''' Returns an empty string here; derived classes supply the readable header dump.
    ''' </summary>
    Public Overloads Overrides Function ToString() As String Implements IAppInfoHeader.ToString
        'To be overridden !!
        Return ""
    End Function

End Class
