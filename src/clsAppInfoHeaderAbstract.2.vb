' Holds the fields decoded from an application info header inside a flash image, and turns raw
' header bytes into versions, strings and hardware classifications. Construction stores the shared
' flash-data object and byte order, and setting the target platform then fixes the pointer length
' for that platform. parseAppHeaderInfo here only returns False and is Overridable; the protected
' readers getVersion, getName, getBuildDate and getBuildTime all index into FlashImageData to
' produce values for the Friend properties. Once MCUModel and SupportedProductInfoList are set,
' MCUType and MCUGroup derive the chip family, and isProductTypeSupported and isDeviceSupported
' answer compatibility checks.
Partial Public MustInherit Class clsAppInfoHeaderAbstract
    Implements IAppInfoHeader

#Region "Local Constants Definition"


#End Region

#Region "Local Variables Definition"
    ''' <summary>
    ''' Backing store for FlashData; the image bytes, the header start address and the magic number
    ''' length are all read through this one object.
    ''' </summary>
    Private _oFlashData As clsFlashAppHeaderInfo

    ' private variables of private properties
    Private iPointerLength As Integer = C_POINTER_R8C_LENGTH

    ''' <summary>
    ''' A parameterless Version is 0.0 with Build and Revision at -1, so ToString(3) on these
    ''' defaults throws; a version with at least three parts must be assigned before the three-part
    ''' string properties are read.
    ''' </summary>
    Private oAppVersion As New Version
    Private oOSVersion As New Version
    Private oMCUModel As enMCUModel = enMCUModel.UNKNOWN
    Private oConfigVersion As New Version
    Private oFactoryParameterVersion As New Version
    Private oAdaptiveParameterVersion As New Version
    Private oDiagVersion As New Version

    Private oCASVersion As New Version
    Private oLDPVersion As New Version
    ''' <summary>
    ''' Starts as an empty list rather than Nothing, so ListOfChangedFiles can be enumerated or
    ''' appended to before a list is assigned.
    ''' </summary>
    Private lstListOfChangedFiles As New List(Of String)

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Stores the flash data and byte order only; the pointer length stays at its initial value
    ''' because no target platform is applied here.
    ''' </summary>
    Public Sub New(ByRef oFlashData As clsFlashAppHeaderInfo, _
                   ByVal oEndianess As IAppInfoHeader.enEndian)

        FlashData = oFlashData
        oEndian = oEndianess

    End Sub

    Public Sub New(ByRef oFlashData As clsFlashAppHeaderInfo, _
                   ByVal oTargetPlatform As enTargetPlatformType, _
                   ByVal oEndianess As IAppInfoHeader.enEndian)

        ' Chains to the first constructor so FlashData and the byte order are in place before the
        ' TargetPlatform setter runs and recomputes PointerLength.
        Me.New(oFlashData, oEndianess)

        ' set target platform
        Me.TargetPlatform = oTargetPlatform

    End Sub
#End Region

#Region "Properties"

    ' shared data between derived classes
    Protected Property FlashData() As clsFlashAppHeaderInfo  ' type of utility to read from flash image and convert in numbers, is it stored in LittleEndian o BigEndian?
        Get
            Return _oFlashData
        End Get
        Set(ByVal value As clsFlashAppHeaderInfo)
            _oFlashData = value
        End Set
    End Property

    ''' <summary>
    ''' Like the two properties below, this reads through FlashData on every access, so FlashData
    ''' must not be Nothing when any header reader runs.
    ''' </summary>
    Protected ReadOnly Property FlashImageData() As Byte()
        Get
            Return Me.FlashData.FlashImageData
        End Get
    End Property
    Protected ReadOnly Property AppHeaderByteArrayAddress() As Integer
        Get
            Return Me.FlashData.AppHeader_StartAddressInByteArray
        End Get
    End Property
    Protected ReadOnly Property MagicNumberLength() As Integer
        Get
            Return Me.FlashData.MagicNumberLength
        End Get
    End Property

    ''' <summary>
    ''' Can be set directly, but a later assignment to TargetPlatform overwrites it with the
    ''' platform's length.
    ''' </summary>
    Public Property PointerLength() As Integer
        Get
            Return iPointerLength
        End Get
        Set(ByVal value As Integer)
            iPointerLength = value
        End Set
    End Property


    ' target platform specific properties
    Public Property TargetPlatform() As enTargetPlatformType Implements IAppInfoHeader.TargetPlatform
        Get
            Return oTargetPlatform
        End Get
        Set(ByVal value As enTargetPlatformType)
            oTargetPlatform = value

            ' setup target platform dependent values
            setTargetPlatform(oTargetPlatform)
        End Set
    End Property
    ''' <summary>
    ''' Maps the platform to a pointer length and returns True only for a recognised platform; STM32
    ''' and FM4 share one length.
    ''' </summary>
    Private Function setTargetPlatform(ByVal oTargetPlatForm As enTargetPlatformType) As Boolean
        Dim bStatus As Boolean = False

        Select Case oTargetPlatForm
            Case enTargetPlatformType.STM32, _
                 enTargetPlatformType.FM4
                Me.PointerLength = C_POINTER_STM32_LENGTH
                bStatus = True

            Case enTargetPlatformType.PIC
                Me.PointerLength = C_POINTER_PIC_LENGTH
                bStatus = True

            Case enTargetPlatformType.RENESAS
                Me.PointerLength = C_POINTER_R8C_LENGTH
                bStatus = True

            ' An unrecognised platform still gets the R8C length, so PointerLength is never left
            ' unset; only the False result shows the fallback.
            Case Else
                Me.PointerLength = C_POINTER_R8C_LENGTH
                bStatus = False

        End Select

        Return bStatus
    End Function


    ' AppHeaderData, derived classes could add some more properties

    Public Overridable ReadOnly Property AppInfoID() As enAPPINFO_ID Implements IAppInfoHeader.AppInfoID
        Get
            ' The base header reports no identity; derived classes override this to name the
            ' header kind they parse.
            Return enAPPINFO_ID.UNKNOWN
        End Get
    End Property

    Public ReadOnly Property Endian() As IAppInfoHeader.enEndian Implements IAppInfoHeader.Endian
        Get
            Return oEndian
        End Get
    End Property
    ''' <summary>
    ''' Writes the same field that Endian reads, giving the class a private way to change byte order
    ''' after construction.
    ''' </summary>
    Private WriteOnly Property Endianess() As IAppInfoHeader.enEndian
        Set(ByVal value As IAppInfoHeader.enEndian)
            oEndian = value
        End Set
    End Property

    Friend Property AppVersion() As Version
        Get
            Return oAppVersion
        End Get
        Set(ByVal value As Version)
            oAppVersion = value
            If (oAppVersion.Revision > -1) Then
                AppVersionSecretPatchLevel = oAppVersion.Revision
            End If

        End Set
    End Property

    Friend ReadOnly Property AppVersion3String() As String
        Get
            ' Throws if AppVersion has fewer than three parts, which is the case for the initial
            ' 0.0 default.
            Return Me.AppVersion.ToString(3)
        End Get
    End Property

    Friend ReadOnly Property AppVersion4String() As String
        Get
            Try
                ' ToString(4) throws when the version has no Revision part, which sends control to
                ' the catch below.
                Return Me.AppVersion.ToString(4)

            Catch ex As Exception
                ' Falls back to the first three parts plus the stored patch level, so a three-part
                ' AppVersion still yields a four-part string.
                Return Me.AppVersionWSecretPatchLevelString
            End Try
        End Get
    End Property

    Friend Property AppVersionSecretPatchLevel() As Integer
        Get
            Return iAppVersionSecretPatchLevel
        End Get
        Set(ByVal value As Integer)
            iAppVersionSecretPatchLevel = value
        End Set
    End Property
    Friend ReadOnly Property AppVersionWSecretPatchLevelString() As String
        Get
            Dim Version As New Version(Me.AppVersion.ToString(3) & "." & CStr(Me.AppVersionSecretPatchLevel))

            Return Version.ToString(4)
        End Get
    End Property

    Friend Property BuildDateString() As String
        Get
            Return strBuildDate
        End Get
        Set(ByVal value As String)
            strBuildDate = value
        End Set
    End Property

    Friend Property BuildTimeString() As String
        Get
            Return strBuildTime
        End Get
        Set(ByVal value As String)
            strBuildTime = value
        End Set
    End Property

    Friend Property DeviceOrFirmwareName() As String
        Get
            Return strDeviceOrFirmwareName
        End Get
        Set(ByVal value As String)
            strDeviceOrFirmwareName = value
        End Set
    End Property


    ''' <summary>
    ''' Accepts the listed product types outright; any other type is accepted only when an entry in
    ''' SupportedProductInfoList carries exactly that type.
    ''' </summary>
    Public Overridable Function isProductTypeSupported(ByVal oProductType As enProductType) As Boolean Implements IAppInfoHeader.isProductTypeSupported
        Dim bStatus As Boolean = False  ' set result flag to reject

        Select Case oProductType
            ' These generic and CAS/PCBU types pass without consulting the list, so they are
            ' supported by every header built on this base unless a derived class overrides the
            ' check.
            Case enProductType.ANY_PRODUCT, _
                 enProductType.ANY_EVO_PRODUCT, _
                 enProductType.CAS_USB, _
                 enProductType.CAS_CAN, _
                 enProductType.CAS_KLEMM, _
                 enProductType.PCBU_USB

                bStatus = True

            Case Else
                ' loop through supported product info list to check if the passed device type is included in this app
                For Each clProductInfoEntry As clsProductInfoTableEntry In SupportedProductInfoList
                    If clProductInfoEntry.ProductType = oProductType Then
                        bStatus = True          ' found the device in the list -> done
                        Exit For
                    End If
                Next
        End Select

        Return bStatus
    End Function


    ''' <summary>
    ''' Decides by device first and consults oProductType only in the fallback branch; every named
    ''' bootloader or interface case returns a fixed answer regardless of the product.
    ''' </summary>
    Public Overridable Function isDeviceSupported(ByVal oDeviceType As Communication.Communication.EnumDevice, _
                                                  ByVal oProductType As enProductType) As Boolean Implements IAppInfoHeader.isDeviceSupported
        Dim bStatus As Boolean = False  ' set result flag to reject

        Select Case oDeviceType
            ' Both the invalid and the not-found cases return False, so a failed device detection
            ' can never approve an upgrade.
            Case Communication.Communication.EnumDevice.INVALID_DEVICE
                ' invalid -> reject for safety reasons
                bStatus = False

            Case Communication.Communication.EnumDevice.NO_DEVICE_FOUND
                ' invalid -> reject for safety reasons
                bStatus = False

            Case Communication.Communication.EnumDevice.EVO_SERIAL_BOOTLOADER_INTERFACE, _
                 Communication.Communication.EnumDevice.EVO_SERIAL_USER_INTERFACE, _
                 Communication.Communication.EnumDevice.EVO_USB_BOOTLOADER_INTERFACE, _
                 Communication.Communication.EnumDevice.EVOBC_BOOTLOADER_INTERFACE

                ' EVO App can not be used with EVO BC devices as well as with EVO Serial -> reject
                bStatus = False

            Case Communication.Communication.EnumDevice.EVOBC_CAN_GATEWAY_INTERFACE, _
                 Communication.Communication.EnumDevice.EVO_ADP_INTERFACE, _
                 Communication.Communication.EnumDevice.CAN_NODE_DEVICE, _
                 Communication.Communication.EnumDevice.CAS_CAN_DEVICE_BOOTLOADER_MODE

                ' this device doesn't exist for application upgrading
                bStatus = False

            Case Communication.Communication.EnumDevice.EVO_CAN_BOOTLOADER_INTERFACE
                ' EVO App can not be used with EVO Can devices -> reject
                bStatus = False

            ' CAS CAN and CAS USB bootloaders accept any header, while the plain CAS bootloader
            ' case below rejects it.
            Case Communication.Communication.EnumDevice.CAS_CAN_BOOTLOADER_INTERFACE

                bStatus = True  ' all CAS APPs can per default be applied to the CAS firmware / CAS Bootloader

            Case Communication.Communication.EnumDevice.CAS_USB_BOOTLOADER_INTERFACE
                ' all CAS APPs can per default be applied to the CAS firmware / CAS Bootloader
                bStatus = True

            Case Communication.Communication.EnumDevice.CAS_BOOTLOADER_INTERFACE
                bStatus = False

            ' Both PCBU bootloader interfaces accept without checking the product list.
            Case Communication.Communication.EnumDevice.PCBU_CAN_BOOTLOADER_INTERFACE
                bStatus = True

            Case Communication.Communication.EnumDevice.PCBU_BOOTLOADER_INTERFACE
                bStatus = True

            ' Unlike isProductTypeSupported, an ANY_PRODUCT argument is not accepted here on its
            ' own; what counts is an ANY_PRODUCT entry in the list.
            Case Else                       ' other application specific devices
                ' loop through supported product info list to check if the passed device type is included in this app
                For Each clProductInfoEntry As clsProductInfoTableEntry In SupportedProductInfoList

                    ' unspecific product info entry can be applied
                    If clProductInfoEntry.ProductType = enProductType.ANY_PRODUCT Then
                        bStatus = True          ' found the device in the list -> done
                        Exit For
                    End If

                    ' check for matching device info
                    If clProductInfoEntry.ProductType = oProductType Then
                        bStatus = True          ' found the device in the list -> done
                        Exit For
                    End If
                Next
        End Select

        Return bStatus
    End Function


    Friend Property BuildType() As enBuildType
        Get
            Return oBuildType
        End Get
        Set(ByVal value As enBuildType)
            oBuildType = value
        End Set
    End Property

    Friend Property OSType() As enOSType
        Get
            Return oOSType
        End Get
        Set(ByVal value As enOSType)
            oOSType = value
        End Set
    End Property


    Friend Property OSVersion() As Version
        Get
            Return oOSVersion
        End Get
        Set(ByVal value As Version)
            oOSVersion = value
        End Set
    End Property

    Friend ReadOnly Property OSVersionString() As String
        Get
            Return Me.OSVersion.ToString(3)
        End Get
    End Property
    Friend Property MCUModel() As enMCUModel
        Get
            Return oMCUModel
        End Get
        Set(ByVal value As enMCUModel)
            oMCUModel = value
        End Set
    End Property
    Public ReadOnly Property MCUGroup() As enMCUGroup Implements IAppInfoHeader.MCUGroup
        Get
            ' Writes MCUModel into C_MCUMODEL_LENGTH bytes, reverses their order and renders them
            ' as a hex string, so the digits follow the reversed byte order.
            Dim Data() As Byte = clsFlashToolTools.ConvertInteger2ByteArray(Me.MCUModel, clsAppInfoHeaderAbstract.C_MCUMODEL_LENGTH)
            Dim strString As String = clsFlashToolTools.ConvertByteArray2HexString(clsFlashToolTools.reverseByteArray(Data, 0, Data.Length))

            ' Drops the last hex digit, so models whose strings differ only in that digit fall
            ' into the same group; for example a string "1234" becomes "123".
            strString = strString.Remove(strString.Length - 1)

            Dim intVal As Integer = 0

            ' Val parses "&H123" as 291, which CStr turns into "291" for Integer.TryParse; a
            ' result that TryParse cannot accept yields UNKNOWN.
            If Integer.TryParse(CStr(Val("&H" & strString)), intVal) Then
                Return CType(intVal, enMCUGroup)
            Else
                Return enMCUGroup.UNKNOWN
            End If



        End Get
    End Property

    Public ReadOnly Property MCUType() As enMCUType Implements IAppInfoHeader.MCUType
        Get
            ' The model must be positive and a defined member of enMCUModel; each family is then
            ' found by an inclusive range between its first and last members, so the check depends
            ' on each family's enum values being contiguous and on their declaration order.
            If Me.MCUModel > 0 And System.Enum.IsDefined(GetType(enMCUModel), Me.MCUModel) Then
                ' first and last Renesas R8C device
                If (Me.MCUModel >= enMCUModel.R5F211B3 And Me.MCUModel <= enMCUModel.R5F21479) Then

                    Return enMCUType.RENESAS_R8C_TINY
                ' first and last STM32F100 device
                ElseIf (Me.MCUModel >= enMCUModel.STM32F100C4 And Me.MCUModel <= enMCUModel.STM32F103X8B) Then

                    Return enMCUType.STM32F10X
                ' first and last PIC18 device
                ElseIf (Me.MCUModel >= enMCUModel.PIC18F42K20 And Me.MCUModel <= enMCUModel.PIC18F44J50) Then

                    Return enMCUType.PIC18
                ' first and last FM4 device
                ElseIf (Me.MCUModel >= enMCUModel.S6E2C58JxxxAGL1_01 And Me.MCUModel <= enMCUModel.S6E2C58JxxxAGL2_01) Then

                    Return enMCUType.SPANSION_CYPRESS_FM4
                ElseIf Me.MCUModel = enMCUModel.STM8S003F3 Then

                    Return enMCUType.STM8
                ' first and last FM3 device
                ElseIf (Me.MCUModel >= enMCUModel.S6E1C22BxxxPMC1 And Me.MCUModel <= enMCUModel.S6E1C22BxxxPMCSP02) Then

                    Return enMCUType.SPANSION_CYPRESS_FM3

                ' first and last NRF51 device
                ElseIf (Me.MCUModel >= enMCUModel.NRF_51822_an008aa_CEAA And Me.MCUModel <= enMCUModel.NRF_51822_an008aa_CEACH2) Then

                    Return enMCUType.NRF51

                Else
                    ' A defined model that falls outside every family range is reported as
                    ' UNKNOWN, the same as an undefined or non-positive model.
                    Return enMCUType.UNKNOWN
                End If
            Else
                Return enMCUType.UNKNOWN
            End If

        End Get
    End Property

    Friend Property ProductLine() As enProductLine
        Get
            Return oProductLine
        End Get
        Set(ByVal value As enProductLine)
            oProductLine = value
        End Set
    End Property

    Friend Property FirmwareType() As enFirmwareType
        Get
            Return oFirmwareType
        End Get
        Set(ByVal value As enFirmwareType)
            oFirmwareType = value
        End Set
    End Property

    Friend Property MCUCoreFrequency() As Integer
        Get
            Return intMCUCoreFreq
        End Get
        Set(ByVal value As Integer)
            intMCUCoreFreq = value
        End Set
    End Property
    Friend Property ParameterRuntimeLocation() As enParameterRuntimeLocation
        Get
            Return oParamRuntimeLocation
        End Get
        Set(ByVal value As enParameterRuntimeLocation)
            oParamRuntimeLocation = value
        End Set
    End Property
    Friend Property ExternalOscillatorUsed() As Boolean
        Get
            Return bExternalOscillatorUsed
        End Get
        Set(ByVal value As Boolean)
            bExternalOscillatorUsed = value
        End Set
    End Property
    Friend Property DefaultParameterSetIncluded() As Boolean
        Get
            Return bDefaultParameterSetIncluded
        End Get
        Set(ByVal value As Boolean)
            bDefaultParameterSetIncluded = value
        End Set
    End Property

    Friend Property NumberMemoPositions() As Integer
        Get
            Return intNumberMemoPositions
        End Get
        Set(ByVal value As Integer)
            intNumberMemoPositions = value
        End Set
    End Property

    Friend Property NumberMFChannels() As Integer
        Get
            Return intNumberMFChannels
        End Get
        Set(ByVal value As Integer)
            intNumberMFChannels = value
        End Set
    End Property

    Friend Property NumberPWMChannels() As Integer
        Get
            Return intNumberPWMChannels
        End Get
        Set(ByVal value As Integer)
            intNumberPWMChannels = value
        End Set
    End Property

    ''' <summary>
    ''' Derived on each read from the two channel counts, for example 4 MF and 2 PWM channels give
    ''' 6; there is no stored field to keep in step.
    ''' </summary>
    Friend ReadOnly Property NumberMotorChannels() As Integer
        Get
            Return NumberMFChannels + NumberPWMChannels
        End Get
    End Property


    Friend Property NumberMFGroups() As Integer
        Get
            Return intNumberMFGroups
        End Get
        Set(ByVal value As Integer)
            intNumberMFGroups = value
        End Set
    End Property

    Friend Property NumberPWMGroups() As Integer
        Get
            Return intNumberPWMGroups
        End Get
        Set(ByVal value As Integer)
            intNumberPWMGroups = value
        End Set
    End Property

    Friend ReadOnly Property NumberMotorGroups() As Integer
        Get
            ' Summed the same way as NumberMotorChannels, so it changes whenever either group
            ' count is set.
            Return NumberMFGroups + NumberPWMGroups
        End Get
    End Property


    Friend Property ConfigVersion() As Version
        Get
            Return oConfigVersion
        End Get
        Set(ByVal value As Version)
            oConfigVersion = value
        End Set
    End Property

    Friend ReadOnly Property ConfigVersionString() As String
        Get
            Return Me.ConfigVersion.ToString(3)
        End Get
    End Property

    Friend Property FactoryParameterVersion() As Version
        Get
            Return oFactoryParameterVersion
        End Get
        Set(ByVal value As Version)
            oFactoryParameterVersion = value
        End Set
    End Property

    Friend ReadOnly Property FactoryParameterVersionString() As String
        Get
            Return Me.FactoryParameterVersion.ToString(3)
        End Get
    End Property

    Friend Property AdaptiveParameterVersion() As Version
        Get
            Return oAdaptiveParameterVersion
        End Get
        Set(ByVal value As Version)
            oAdaptiveParameterVersion = value
        End Set
    End Property

    Friend ReadOnly Property AdaptiveParameterVersionString() As String
        Get
            Return Me.AdaptiveParameterVersion.ToString(3)
        End Get
    End Property

    Friend Property DiagVersion() As Version
        Get
            Return oDiagVersion
        End Get
        Set(ByVal Value As Version)
            oDiagVersion = Value
        End Set
    End Property

    Friend ReadOnly Property DiagVersionString() As String
        Get
            ' Two-part strings like this one, CASVersionString and LDPVersionString work even on
            ' the 0.0 default, unlike the three-part ones.
            Return Me.DiagVersion.ToString(2)
        End Get
    End Property

    Friend Property CASType() As enCASType
        Get
            Return oCASType
        End Get
        Set(ByVal Value As enCASType)
            oCASType = Value
        End Set
    End Property

    Friend Property CASVersion() As Version
        Get
            Return oCASVersion
        End Get
        Set(ByVal Value As Version)
            oCASVersion = Value
        End Set
    End Property

    Friend ReadOnly Property CASVersionString() As String
        Get
            Return Me.CASVersion.ToString(2)
        End Get
    End Property

    Friend Property LDPVersion() As Version
        Get
            Return oLDPVersion
        End Get
        Set(ByVal value As Version)
            oLDPVersion = value
        End Set
    End Property

    Friend ReadOnly Property LDPVersionString() As String
        Get
            Return Me.LDPVersion.ToString(2)
        End Get
    End Property

    Friend Property LDPType() As enLDPType
        Get
            Return oLDPType
        End Get
        Set(ByVal Value As enLDPType)
            oLDPType = Value
        End Set
    End Property

    Friend Property MaxNetworkNodes() As Integer
        Get
            Return iMaxNetworkNodes
        End Get
        Set(ByVal value As Integer)
            iMaxNetworkNodes = value
        End Set
    End Property

    Friend Property MaxNetworkBaudrate() As Integer
        Get
            Return iMaxNetworkBaudrate
        End Get
        Set(ByVal Value As Integer)
            iMaxNetworkBaudrate = Value
        End Set
    End Property

    ''' <summary>
    ''' Both support checks enumerate this list in their fallback branches, so it must hold a list
    ''' before they reach them.
    ''' </summary>
    Friend Property SupportedProductInfoList() As List(Of clsProductInfoTableEntry)
        Get
            Return lstSupportedProductInfoList
        End Get
        Set(ByVal Value As List(Of clsProductInfoTableEntry))
            lstSupportedProductInfoList = Value
        End Set
    End Property

    Friend Property NumberOfChangedFiles() As Integer
        Get
            Return iNumberOfChangedFiles
        End Get
        Set(ByVal value As Integer)
            iNumberOfChangedFiles = value
        End Set
    End Property

    Friend Property SVNURL() As String
        Get
            Return sSVNURL
        End Get
        Set(ByVal value As String)
            sSVNURL = value
        End Set
    End Property

    Friend Property SVNBaseRevision() As Integer
        Get
            Return iSVNBaseRevision
        End Get
        Set(ByVal value As Integer)
            iSVNBaseRevision = value
        End Set
    End Property

    Friend Property UserName() As String
        Get
            Return sUserName
        End Get
        Set(ByVal value As String)
            sUserName = value
        End Set
    End Property

    Friend Property ComputerName() As String
        Get
            Return sComputerName
        End Get
        Set(ByVal Value As String)
            sComputerName = Value
        End Set
    End Property

    Friend Property ProjectRoot() As String
        Get
            Return sProjectRoot
        End Get
        Set(ByVal value As String)
            sProjectRoot = value
        End Set
    End Property

    Friend Property ListOfChangedFiles() As List(Of String)
        Get
            Return lstListOfChangedFiles
        End Get
        Set(ByVal value As List(Of String))
            lstListOfChangedFiles = value
        End Set
    End Property

#End Region

#Region "Local Private Functions"
    ''' <summary>
    ''' Build date and time are fixed-length text fields at the given offset in the image, read
    ''' through getStringFromByteArray.
    ''' </summary>
    Protected Function getBuildDate(ByVal intStartPointer As Integer) As String
        Return getStringFromByteArray(FlashImageData, intStartPointer, C_BUILDDATE_LENGTH)
    End Function

    Protected Function getBuildTime(ByVal intStartPointer As Integer) As String
        Return getStringFromByteArray(FlashImageData, intStartPointer, C_BUILDTIME_LENGTH)
    End Function

    ''' <summary>
    ''' Reads at most the default device or firmware name length unless a caller passes its own
    ''' limit.
    ''' </summary>
    Protected Function getName(ByVal intStartPointer As Integer, Optional ByVal iMaxStringLength As Integer = C_MAX_DEVICENAME_OR_FRIMWARENAME_LENGTH) As String
        Return getStringFromByteArray(FlashImageData, intStartPointer, iMaxStringLength)
    End Function

    ''' <summary>
    ''' Maps bSimpleVersion to two parts and otherwise to three, so this overload never reads a
    ''' four-part version.
    ''' </summary>
    Protected Function getVersion(ByVal intStartPointer As Integer, ByVal bEndian As Boolean, Optional ByVal bSimpleVersion As Boolean = False, Optional ByRef strVersion As String = "") As Version

        Return Me.getVersion(intStartPointer, bEndian, CInt(IIf(bSimpleVersion, 2, 3)), strVersion)

    End Function

    ''' <summary>
    ''' Reads a version laid out as one byte major, one byte minor, then optional two-byte build and
    ''' revision fields decoded with the given byte order; 2, 4 or 6 bytes are read from
    ''' intStartPointer, and strVersion receives the matching text.
    ''' </summary>
    Protected Function getVersion(ByVal intStartPointer As Integer, ByVal bEndian As Boolean, ByVal iVersionElements As Integer, Optional ByRef strVersion As String = "") As Version
        Dim oAppVersion As Version

        If (iVersionElements <= 2) Then     ' simple version i.e. XX.YY
            ' Two bytes 0x01 and 0x02 give version 1.2 and the string "1.2"; any count of two or
            ' less takes this path.
            oAppVersion = New Version(FlashImageData(intStartPointer), FlashImageData(intStartPointer + 1))
            strVersion = oAppVersion.ToString(2)
        ElseIf (iVersionElements = 3) Then  ' standard version i.e. XX.YY.ZZZZ
            ' The build field is two bytes at offset +2 decoded by ConvertByteArray2Int with
            ' bEndian selecting the byte order, so bytes 0x00 0x0A decode as 10 in one order and
            ' 2560 in the other.
            oAppVersion = New Version(FlashImageData(intStartPointer), _
                                      FlashImageData(intStartPointer + 1), _
                                      clsFlashToolTools.ConvertByteArray2Int(FlashImageData, intStartPointer + 2, 2, bEndian, False))

            strVersion = oAppVersion.ToString(3)
        Else                                ' long version i.e. XX.YY.ZZZZ.WWWW
            ' Any count above three reads four parts, adding a second two-byte field at offset +4
            ' for the revision.
            oAppVersion = New Version(FlashImageData(intStartPointer), _
                                      FlashImageData(intStartPointer + 1), _
                                      clsFlashToolTools.ConvertByteArray2Int(FlashImageData, intStartPointer + 2, 2, bEndian, False), _
                                      clsFlashToolTools.ConvertByteArray2Int(FlashImageData, intStartPointer + 4, 2, bEndian, False))

            strVersion = oAppVersion.ToString(4)
        End If

        Return oAppVersion

    End Function

    ''' <summary>
    ''' Instance shortcut that reads from this header's own flash image.
    ''' </summary>
    Friend Function getStringFromByteArray(ByVal iStart As Integer, ByVal iMaxLength As Integer) As String
        Return getStringFromByteArray(FlashImageData, iStart, iMaxLength)
    End Function
    ''' <summary>
    ''' Copies bytes one by one as characters until a zero byte or iMaxLength bytes, whichever comes
    ''' first; for example bytes 'A','B',0,'C' with a maximum of 4 give "AB". Every index from
    ''' iStart up to iStart+iMaxLength-1 must lie inside the array unless a zero byte stops the loop
    ''' earlier.
    ''' </summary>
    Friend Shared Function getStringFromByteArray(ByVal btarImage() As Byte, ByVal iStart As Integer, ByVal iMaxLength As Integer) As String
        Dim str As String = "", c As Char

        For i As Integer = 0 To iMaxLength - 1
            ' Chr maps each byte through the current ANSI code page, so bytes above 127 may come
            ' out as different characters on different systems.
            c = Chr(btarImage(iStart + i))

            ' A Char compared with Nothing tests against Chr(0), so this stops at the first zero
            ' terminator and leaves it out of the result.
            If c = Nothing Then Exit For
            str = str & c

        Next


        Return str
    End Function

    ''' <summary>
    ''' The base parser reports failure; a derived class that parses a header overrides this and
    ''' fills the properties above.
    ''' </summary>
    Friend Overridable Function parseAppHeaderInfo() As Boolean Implements IAppInfoHeader.parseAppHeaderInfo
        Return False
    End Function

#End Region

#Region "Local Public Functions"
    ''' <summary>
    ''' Returns an empty string so derived classes can supply their own text form.
    ''' </summary>
    Public Overrides Function ToString() As String Implements IAppInfoHeader.ToString
        Return ""
    End Function

    ''' <summary>
    ''' Describes one product a header supports, matched by ProductType in the two support checks.
    ''' </summary>
    Public Class clsProductInfoTableEntry
        Implements IProductInfo

        Private oProductType As enProductType = enProductType.UNKNOWN
        Private strProductName As String = ""
        ''' <summary>
        ''' Both hardware revision bounds start at -1 until a value is assigned.
        ''' </summary>
        Private intMaxKnownHWRev As Integer = -1
        Private intMinKnownHWRev As Integer = -1

        Friend Property ProductType() As enProductType Implements IProductInfo.ProductType
            Get
                Return oProductType
            End Get
            Set(ByVal Value As enProductType)
                oProductType = Value
            End Set
        End Property

        Friend Property ProductName() As String Implements IProductInfo.ProductName
            Get
                Return strProductName
            End Get
            Set(ByVal Value As String)
                strProductName = Value
            End Set
        End Property

        Friend Property MaxKnownHWRev() As Integer
            Get
                Return intMaxKnownHWRev
            End Get
            Set(ByVal Value As Integer)
                intMaxKnownHWRev = Value
            End Set
        End Property

        Friend Property MinKnownHWRev() As Integer
            Get
                Return intMinKnownHWRev
            End Get
            Set(ByVal Value As Integer)
                intMinKnownHWRev = Value
            End Set
        End Property

    End Class


#End Region

End Class
