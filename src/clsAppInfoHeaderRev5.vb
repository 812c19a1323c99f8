' Reads a revision-5 application info header out of a flash image byte array into the properties
' inherited from clsAppInfoHeaderAbstract, and renders those properties as a tab-aligned text
' report. parseAppHeaderInfo starts at AppHeaderByteArrayAddress and picks the pointer width and
' OSVersion padding from MCUType. It then follows a chain of firmware pointers, turning each one
' into an array index by subtracting FlashAppHeaderInfoParser.AddressOffset and taking Mod
' StartAddressModulo. The product table is walked through three pointer levels, and
' getProductTypeInfoTableEntry decodes each leaf entry into SupportedProductInfoList. ToString
' reads the same properties afterwards, so it reflects whatever the last parse stored.
#Region " Imports "

#End Region ' Imports

Option Strict On
Imports GarroVik.FlashTool.clsFlashToolTools

''' <summary>
''' Header decoder for the Rev5 layout. Only parseAppHeaderInfo and the report are defined here;
''' reading and storing the fields relies on members of the base class such as FlashImageData,
''' getVersion, getName and getStringFromByteArray.
''' </summary>
Public Class clsAppInfoHeaderRev5
    Inherits clsAppInfoHeaderAbstract

#Region " Constants "

    ''' <summary>
    ''' Width of each single filler byte in the fixed header part. It is added twice when locating
    ''' the app info pointer: once before the two MCU model bytes and once after them.
    ''' </summary>
    Protected Const C_UNUSED_BYTES_LENGTH As Integer = 1
    ''' <summary>
    ''' Number of product-type bits that are kept, the same width that the &amp;HFFF mask in
    ''' getProductTypeInfoTableEntry keeps.
    ''' </summary>
    Protected Const C_PRODUCTTYPE_BITLENGTH As Integer = 12
    ''' <summary>
    ''' Byte width of each of MinKnownHWRev and MaxKnownHWRev. With this value of 1, the name
    ''' pointer of a product entry sits at 2 + 2 * 1 = 4.
    ''' </summary>
    Protected Const C_MINMAXKNOWNHWREVISION_LENGTH As Integer = 1


#End Region ' Constants

#Region " Constructors "

    ''' <summary>
    ''' Hands the parser and the byte order to the base constructor unchanged. No parsing happens
    ''' here; parseAppHeaderInfo must be called separately.
    ''' </summary>
    Public Sub New(ByRef oFlashAppHeaderInfoParser As clsFlashAppHeaderInfoParser, ByVal oEndianess As IAppInfoHeader.enEndian)
        MyBase.New(oFlashAppHeaderInfoParser, oEndianess)
    End Sub

    ''' <summary>
    ''' Same as the other constructor, but also passes a target platform to the base class.
    ''' </summary>
    Public Sub New(ByRef oFlashAppHeaderInfoParser As clsFlashAppHeaderInfoParser, ByVal oTargetPlatform As enTargetPlatformType, ByVal oEndianess As IAppInfoHeader.enEndian)
        MyBase.New(oFlashAppHeaderInfoParser, oTargetPlatform, oEndianess)
    End Sub

#End Region ' Constructors

#Region " Properties "

    ''' <summary>
    ''' Fixed layout identifier. ToString prints it as the first line of the report.
    ''' </summary>
    Public Overrides ReadOnly Property AppInfoID() As enAPPINFO_ID
        Get
            Return enAPPINFO_ID.Rev5
        End Get
    End Property

    ''' <summary>
    ''' Decodes the whole header and returns True, or returns False on an unsupported MCU type or on
    ''' any exception outside the optional user-info block. Properties assigned before a failure
    ''' keep their new values, so a False result can leave the object partly updated. All multi-byte
    ''' reads use the header's byte order, except MCUModel.
    ''' </summary>
    Friend Overrides Function parseAppHeaderInfo() As Boolean

        'Overridden because of new field "ProductBaseLine"
        Dim bSuccess As Boolean = True
        Dim iAppInfoDataAddress As Integer
        Dim iOSVersionPadding As Integer
        Dim iDeviceNamePointerAddress As Integer
        Dim iDeviceNameAddress As Integer

        Dim iProductInfoEntries_TableOffset As Integer
        Dim iProductInfoTable_EntryLength As Integer
        Dim iProductInfoTable_SingleRevisionInfoLength As Integer
        Dim iProductInfoTable_EntryPointer_FirmwareType As Integer
        Dim iFirmwareIDOffset As Integer
        Dim iSupportedFirmwareRevsOffset As Integer
        Dim iTotalFirmwareRev As Integer

        Dim iMCUFrequencyOffset As Integer

        Dim iSVNInfoStartPosition As Integer
        Dim iBuildTimeAddress As Integer
        Dim iBuildDateAddress As Integer
        Dim strSVNURL As String
        Dim iBaseRev As Integer
        Dim iUserInfoPointerAddress As Integer

        Dim bBigEndian As Boolean

        Try
            Static dtLastParseTime As DateTime = DateTime.MinValue

            ' Every ConvertByteArray2Int call below gets this flag, so the layout is read the same
            ' way in either byte order.
            bBigEndian = (Me.Endian = IAppInfoHeader.enEndian.BigEndian)

            ' The MCU model is built as high byte then low byte from the two bytes after the magic
            ' number and one filler byte, regardless of Endian. For example, bytes 0x12, 0x34 give
            ' 0x1234.
            MCUModel = CType((CInt(FlashImageData(AppHeaderByteArrayAddress + MagicNumberLength + C_UNUSED_BYTES_LENGTH)) << 8) + FlashImageData(AppHeaderByteArrayAddress + MagicNumberLength + C_UNUSED_BYTES_LENGTH + 1), GarroVik.Communication.IBootloader.enMCUModel)

            'We have to find out the correct padding.
            Dim iPointerLength As Integer
            ' Pointer width drives every pointer read and every alignment step below. The padding
            ' shifts OSVersion and all later app info fields by one byte. A type not listed here,
            ' including UNKNOWN, returns False before anything after MCUModel is read.
            Select Case MCUType
                Case enMCUType.RENESAS_R8C_TINY
                    iPointerLength = 2
                    iOSVersionPadding = 0
                Case enMCUType.STM32F10X
                    iPointerLength = 4
                    iOSVersionPadding = 1
                Case enMCUType.STM8
                    iPointerLength = 2
                    iOSVersionPadding = 0
                Case enMCUType.SPANSION_CYPRESS_FM4
                    iPointerLength = 4
                    iOSVersionPadding = 1
                Case enMCUType.SPANSION_CYPRESS_FM3
                    iPointerLength = 4
                    iOSVersionPadding = 1
                Case enMCUType.NRF51
                    iPointerLength = 4
                    iOSVersionPadding = 1
                Case enMCUType.RENESAS_RL78
                    iPointerLength = 2
                    iOSVersionPadding = 1
                Case enMCUType.INFINEON_TLE
                    iPointerLength = 4
                    iOSVersionPadding = 1
                Case enMCUType.GIGADEVICE32
                    iPointerLength = 4
                    iOSVersionPadding = 1
                Case enMCUType.UNKNOWN
                    Return False
                Case Else
                    Return False
            End Select


            'Let's skip the MAGIC_NUMBER and the MCU_TYPE
            iAppInfoDataAddress = 0
            ' The app info pointer lies after the magic number, a filler byte, the two MCU model
            ' bytes and a second filler byte, and is iPointerLength bytes wide.
            iAppInfoDataAddress = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, AppHeaderByteArrayAddress + MagicNumberLength + C_UNUSED_BYTES_LENGTH + 2 + C_UNUSED_BYTES_LENGTH, iPointerLength, bBigEndian, False)
            ' Converts a firmware address into an index into FlashImageData. For example, with an
            ' offset of 0x100 and a modulo of 0x10000, the pointer value 0x1234 becomes index
            ' 0x1134. The same two steps are repeated for every pointer in this method, and a
            ' modulo of zero would throw, ending the parse with False.
            iAppInfoDataAddress = iAppInfoDataAddress - FlashAppHeaderInfoParser.AddressOffset
            iAppInfoDataAddress = iAppInfoDataAddress Mod FlashAppHeaderInfoParser.StartAddressModulo

            'so, the iAppInfoDataAddress variable points towards the first AppInfoHeader field.
            'BEGIN AppInfoHeader
            '.       UINT8     AppVersion[4];
            AppVersion = getVersion(iAppInfoDataAddress, bBigEndian, 4, "")

            '. UINT8 DiagVersion[2];
            DiagVersion = getVersion(iAppInfoDataAddress + 6, bBigEndian, 2, "")

            '. UINT8     OSType;
            OSType = CType(ConvertByteArray2Int(FlashImageData, iAppInfoDataAddress + 6 + 2, 1, bBigEndian, False), enOSType)

            '. UINT8     OSVersion[3];
            OSVersion = getVersion(iAppInfoDataAddress + 6 + 2 + 1 + iOSVersionPadding, bBigEndian, 3, "")

            '. UINT8     ConfigVersion[3];
            ConfigVersion = getVersion(iAppInfoDataAddress + 6 + 2 + 1 + 4 + iOSVersionPadding, bBigEndian, 3, "")

            '. UINT8     FactoryParameterVersion[3];
            FactoryParameterVersion = getVersion(iAppInfoDataAddress + 6 + 2 + 1 + 4 + iOSVersionPadding + 4, bBigEndian, 3, "")

            '. UINT8     AdaptiveParameterVersion[3];
            AdaptiveParameterVersion = getVersion(iAppInfoDataAddress + 6 + 2 + 1 + 4 + iOSVersionPadding + 8, bBigEndian, 3, "")

            '. UINT8     CASType;
            CASType = CType(ConvertByteArray2Int(FlashImageData, iAppInfoDataAddress + 6 + 2 + 1 + 4 + iOSVersionPadding + 12, 1, bBigEndian, False), enCASType)

            '. UINT8     CASVersion[2];
            CASVersion = getVersion(iAppInfoDataAddress + 6 + 2 + 1 + 4 + iOSVersionPadding + 12 + 1, bBigEndian, 2, "")

            '. UINT8     LDPType;
            LDPType = CType(ConvertByteArray2Int(FlashImageData, iAppInfoDataAddress + 6 + 2 + 1 + 4 + iOSVersionPadding + 12 + 1 + 2, 1, bBigEndian, False), enLDPType)

            '. UINT8     LDPVersion[2];
            LDPVersion = getVersion(iAppInfoDataAddress + 6 + 2 + 1 + 4 + iOSVersionPadding + 12 + 1 + 2 + 1, bBigEndian, 2, "")


            'This is new: ProductInfoTable
            'We will not store the details of this table because of variable length. Instead we will only store information about the supported products.
            'This requires to parse this table including all header information.

            iProductInfoEntries_TableOffset = iAppInfoDataAddress + 6 + 2 + 1 + 4 + iOSVersionPadding + 12 + 1 + 2 + 1 + 2

            Dim iProductInfo_EntryCount As Integer
            ' The table starts 31 bytes after the app info start, plus the padding; with 4-byte
            ' pointers that is base + 32. Its first byte is the number of firmware-ID pointers
            ' that follow.
            iProductInfo_EntryCount = ConvertByteArray2Int(FlashImageData, iProductInfoEntries_TableOffset, 1, bBigEndian, False)

            'Hint: we know NULL pointers, de-reference only if necessary (could be "0" for "firmware type=FW update" information)
            ' Entries are padded so that their last pointer is aligned: 10 bytes with 2-byte
            ' pointers, 16 with 4-byte pointers.
            iProductInfoTable_EntryLength = clsFlashToolTools.getAlignedOffsetForByte(4 + iPointerLength + 1, iPointerLength) + iPointerLength
            ' A revision record holds two single bytes followed by a pointer, so 2 +
            ' iPointerLength is used as the stride both for the revision pointers and for the
            ' firmware-ID pointer slots.
            iProductInfoTable_SingleRevisionInfoLength = 2 + iPointerLength
            iProductInfoTable_EntryPointer_FirmwareType = 2 + iPointerLength


            ' Products of every revision entry are collected in one list. With a count of 0
            ' neither ProductLine nor FirmwareType is assigned by this method.
            SupportedProductInfoList = New List(Of clsAppInfoHeaderAbstract.clsProductInfoTableEntry)
            ' Entry count 0 skips the loop, leaving SupportedProductInfoList empty. ProductLine
            ' and FirmwareType are overwritten on every pass, so afterwards they hold the values
            ' from the last record visited.
            For i = 0 To (iProductInfo_EntryCount - 1)

                ' Slot i of the firmware-ID pointer array starts after the count byte at a stride
                ' of 2 + iPointerLength, rounded up to pointer alignment. It is then dereferenced
                ' and translated like every other pointer.
                iFirmwareIDOffset = clsFlashToolTools.getAlignedOffsetForByte(iProductInfoEntries_TableOffset + 1 + (i * iProductInfoTable_EntryPointer_FirmwareType), iPointerLength)
                iFirmwareIDOffset = ConvertByteArray2Int(FlashImageData, iFirmwareIDOffset, iPointerLength, bBigEndian, False)
                iFirmwareIDOffset = iFirmwareIDOffset - FlashAppHeaderInfoParser.AddressOffset
                iFirmwareIDOffset = iFirmwareIDOffset Mod FlashAppHeaderInfoParser.StartAddressModulo

                'Read in full struct: for convenience
                ProductLine = CType(ConvertByteArray2Int(FlashImageData, iFirmwareIDOffset, 1, bBigEndian, False), enProductLine)

                ' A firmware-ID record is laid out as: byte 0 ProductLine, byte 1 the number of
                ' revision pointers, then those pointers starting at byte 2.
                iTotalFirmwareRev = ConvertByteArray2Int(FlashImageData, iFirmwareIDOffset + 1, 1, bBigEndian, False)

                ' A revision count of 0 adds nothing for this firmware ID, but ProductLine has
                ' already been assigned.
                For j = 0 To (iTotalFirmwareRev - 1)

                    ' Revision pointer j is found at aligned(firmware record + 2 + j * (2 +
                    ' iPointerLength)), then dereferenced to reach the revision record.
                    iSupportedFirmwareRevsOffset = clsFlashToolTools.getAlignedOffsetForByte(iFirmwareIDOffset + 2 + (j * iProductInfoTable_SingleRevisionInfoLength), iPointerLength)
                    iSupportedFirmwareRevsOffset = ConvertByteArray2Int(FlashImageData, iSupportedFirmwareRevsOffset, iPointerLength, bBigEndian, False)
                    iSupportedFirmwareRevsOffset = iSupportedFirmwareRevsOffset - FlashAppHeaderInfoParser.AddressOffset
                    iSupportedFirmwareRevsOffset = iSupportedFirmwareRevsOffset Mod FlashAppHeaderInfoParser.StartAddressModulo

                    'Extract single product type info
                    FirmwareType = CType(ConvertByteArray2Int(FlashImageData, iSupportedFirmwareRevsOffset, 1, bBigEndian, False), enFirmwareType)

                    ' A revision record is laid out as: byte 0 FirmwareType, byte 1 the
                    ' product-type count, then an aligned pointer to the first product entry.
                    Dim iTotalSupportedProductTypes As Integer = ConvertByteArray2Int(FlashImageData, iSupportedFirmwareRevsOffset + 1, 1, bBigEndian, False)

                    Dim iFirstProductTypeDefinition As Integer

                    ' Only one pointer is read per revision. Later product entries follow the
                    ' first one contiguously in memory rather than each having its own pointer.
                    iFirstProductTypeDefinition = clsFlashToolTools.getAlignedOffsetForByte(iSupportedFirmwareRevsOffset + 1 + 1, iPointerLength)
                    iFirstProductTypeDefinition = ConvertByteArray2Int(FlashImageData, iFirstProductTypeDefinition, iPointerLength, bBigEndian, False)
                    iFirstProductTypeDefinition = iFirstProductTypeDefinition - FlashAppHeaderInfoParser.AddressOffset
                    iFirstProductTypeDefinition = iFirstProductTypeDefinition Mod FlashAppHeaderInfoParser.StartAddressModulo

                    'Extract full product type table
                    For k = 0 To (iTotalSupportedProductTypes - 1)
                        'Let's check if we have to de-reference the pointer of the product into the INFO ARRAY. 
                        Dim iProductEntry As Integer

                        ' Product entry k sits at first + k * iProductInfoTable_EntryLength,
                        ' aligned. With 4-byte pointers, entries are 16 bytes apart, so k = 2
                        ' starts 32 bytes after the first.
                        iProductEntry = clsFlashToolTools.getAlignedOffsetForByte(iFirstProductTypeDefinition + (k * iProductInfoTable_EntryLength), iPointerLength)

                        ' Entries from every firmware ID and every revision are added to one list
                        ' in visiting order; duplicates are kept.
                        SupportedProductInfoList.Add(getProductTypeInfoTableEntry(iProductEntry, iPointerLength, bBigEndian))

                    Next k

                Next j

            Next i


            ' The MCU info block follows the count byte and a single pointer slot, aligned. Its
            ' position does not depend on how many table entries there are.
            iMCUFrequencyOffset = clsFlashToolTools.getAlignedOffsetForByte(iProductInfoEntries_TableOffset + 1 + iPointerLength, iPointerLength)
            'BEGIN MCU Info


            MCUCoreFrequency = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iMCUFrequencyOffset, 4, bBigEndian, False)

            '. UINT8     BuildType;
            BuildType = CType(ConvertByteArray2Int(FlashImageData, iMCUFrequencyOffset + 4 + 0, 1, bBigEndian, False), enBuildType)

            '. UINT8     ParameterRuntimeLocation;
            ParameterRuntimeLocation = CType(ConvertByteArray2Int(FlashImageData, iMCUFrequencyOffset + 4 + 1, 1, bBigEndian, False), enParameterRuntimeLocation)

            '. UINT8     ExternalOscillatorUsed;
            ExternalOscillatorUsed = ConvertByteArray2Int(FlashImageData, iMCUFrequencyOffset + 4 + 2, 1, bBigEndian, False) <> 0

            '. UINT8     DefaultParameterSetIncluded;
            DefaultParameterSetIncluded = ConvertByteArray2Int(FlashImageData, iMCUFrequencyOffset + 4 + 3, 1, bBigEndian, False) <> 0

            '. UINT8     NumberMemoPositions;
            NumberMemoPositions = ConvertByteArray2Int(FlashImageData, iMCUFrequencyOffset + 4 + 4, 1, bBigEndian, False)

            '. UINT8     NumberMFChannels;
            NumberMFChannels = ConvertByteArray2Int(FlashImageData, iMCUFrequencyOffset + 4 + 5, 1, bBigEndian, False)

            '. UINT8     NumberPWMChannels;
            NumberPWMChannels = ConvertByteArray2Int(FlashImageData, iMCUFrequencyOffset + 4 + 6, 1, bBigEndian, False)

            '. UINT8     NumberMFGroups;
            NumberMFGroups = ConvertByteArray2Int(FlashImageData, iMCUFrequencyOffset + 4 + 7, 1, bBigEndian, False)

            '. UINT8     NumberPWMGroups;
            NumberPWMGroups = ConvertByteArray2Int(FlashImageData, iMCUFrequencyOffset + 4 + 8, 1, bBigEndian, False)

            '. UINT8     MaxNetworkNodes;
            MaxNetworkNodes = ConvertByteArray2Int(FlashImageData, iMCUFrequencyOffset + 4 + 9, 1, bBigEndian, False)

            '. UINT32    MaxNetworkBaudrate;
            MaxNetworkBaudrate = ConvertByteArray2Int(FlashImageData, clsFlashToolTools.getAlignedOffsetForByte(iMCUFrequencyOffset + 4 + 9 + 1, 4), 4, bBigEndian, False)

            '. char*     DeviceName;
            iDeviceNamePointerAddress = clsFlashToolTools.getAlignedOffsetForByte(iMCUFrequencyOffset + 4 + 9 + 1, 4) + 4
            ' The DeviceName pointer follows the 4-byte baudrate. iDeviceNamePointerAddress is the
            ' base for the build date, build time and SVN info, found at 1, 2 and 3 pointer widths
            ' after it.
            iDeviceNameAddress = ConvertByteArray2Int(FlashImageData, iDeviceNamePointerAddress, iPointerLength, bBigEndian, False)
            ' If the frequency field F is at 0x40, the ten single bytes occupy 0x44 to 0x4D, the
            ' baudrate is aligned up from 0x4E to 0x50, and this name pointer is read at 0x54.
            iDeviceNameAddress = iDeviceNameAddress - FlashAppHeaderInfoParser.AddressOffset
            iDeviceNameAddress = iDeviceNameAddress Mod FlashAppHeaderInfoParser.StartAddressModulo
            ' The name is read through the base getName with the shared maximum length constant as
            ' its limit.
            DeviceOrFirmwareName = getName(iDeviceNameAddress, C_MAX_DEVICENAME_OR_FRIMWARENAME_LENGTH)

            '. char*     BuildDate;
            iBuildDateAddress = 0
            iBuildTimeAddress = 0
            iBuildDateAddress = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iDeviceNamePointerAddress + iPointerLength, iPointerLength, bBigEndian, False)
            iBuildDateAddress = iBuildDateAddress - FlashAppHeaderInfoParser.AddressOffset
            iBuildDateAddress = iBuildDateAddress Mod FlashAppHeaderInfoParser.StartAddressModulo

            iBuildTimeAddress = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, (iDeviceNamePointerAddress + (2 * iPointerLength)), iPointerLength, bBigEndian, False)
            iBuildTimeAddress = iBuildTimeAddress - FlashAppHeaderInfoParser.AddressOffset
            iBuildTimeAddress = iBuildTimeAddress Mod FlashAppHeaderInfoParser.StartAddressModulo

            ' Both strings are decoded by base helpers from the translated addresses. The time
            ' pointer sits one pointer width after the date pointer.
            BuildDateString = getBuildDate(iBuildDateAddress)
            BuildTimeString = getBuildTime(iBuildTimeAddress)

            '. SSVNInfo* SVNInfo (4;	//Decided to add a structure
            iSVNInfoStartPosition = (iDeviceNamePointerAddress + (3 * iPointerLength))

            Dim iSVNURLAddress As Integer

            ' The SVN info starts with a pointer to the URL text; with 4-byte pointers and the
            ' example above, this pointer is at 0x60.
            iSVNURLAddress = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iSVNInfoStartPosition, iPointerLength, bBigEndian, False)
            iSVNURLAddress = iSVNURLAddress - FlashAppHeaderInfoParser.AddressOffset
            iSVNURLAddress = iSVNURLAddress Mod FlashAppHeaderInfoParser.StartAddressModulo

            ' 255 is the length limit passed to the string reader for the URL; the user-info
            ' strings below use the same limit.
            strSVNURL = getStringFromByteArray(iSVNURLAddress, 255)

            ' The base revision is a 4-byte value directly after the URL pointer, read without
            ' alignment.
            iBaseRev = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iSVNInfoStartPosition + iPointerLength, 4, bBigEndian, False)


            ' SVNInfo is assigned only here, so a failure earlier in the parse leaves it as it was
            ' before the call.
            SVNInfo = New clsAppInfoHeaderAbstract.SSVNInfo With {.URL = strSVNURL, .BaseRevision = iBaseRev}

            'Optional fields
            'UINT32* UserInfo;
            iUserInfoPointerAddress = clsFlashToolTools.getAlignedOffsetForByte(iSVNInfoStartPosition + iPointerLength + 4, iPointerLength)

            ' The user-info block is optional. Any exception inside it resets the user fields to
            ' empty values and does not make the parse fail.
            Try
                Dim iUserInfoAddress As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iUserInfoPointerAddress, iPointerLength, bBigEndian, False)

                ' A zero pointer means there is no user info. It is tested before translation,
                ' because translation would turn zero into a non-zero index.
                If (iUserInfoAddress <> 0) Then
                    iUserInfoAddress = iUserInfoAddress - FlashAppHeaderInfoParser.AddressOffset
                    iUserInfoAddress = iUserInfoAddress Mod FlashAppHeaderInfoParser.StartAddressModulo

                    Dim iUserNameAddress As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iUserInfoAddress, iPointerLength, bBigEndian, False)
                    iUserNameAddress = iUserNameAddress - FlashAppHeaderInfoParser.AddressOffset
                    iUserNameAddress = iUserNameAddress Mod FlashAppHeaderInfoParser.StartAddressModulo

                    UserName = getStringFromByteArray(iUserNameAddress, 255)

                    Dim iComputerNameAddress As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iUserInfoAddress + iPointerLength, iPointerLength, bBigEndian, False)
                    iComputerNameAddress = iComputerNameAddress - FlashAppHeaderInfoParser.AddressOffset
                    iComputerNameAddress = iComputerNameAddress Mod FlashAppHeaderInfoParser.StartAddressModulo

                    ComputerName = getStringFromByteArray(iComputerNameAddress, 255)

                    Dim iProjectRootAddress As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iUserInfoAddress + (2 * iPointerLength), iPointerLength, bBigEndian, False)
                    iProjectRootAddress = iProjectRootAddress - FlashAppHeaderInfoParser.AddressOffset
                    iProjectRootAddress = iProjectRootAddress Mod FlashAppHeaderInfoParser.StartAddressModulo

                    ProjectRoot = getStringFromByteArray(iProjectRootAddress, 255)

                    ' The user-info record holds three string pointers, then a 2-byte changed-file
                    ' count at 3 * iPointerLength, then an aligned pointer to an array of path
                    ' pointers.
                    NumberOfChangedFiles = ConvertByteArray2Int(FlashImageData, iUserInfoAddress + (3 * iPointerLength), 2, bBigEndian, False)
                    ' With 4-byte pointers, the count sits at +12 and the array pointer is aligned
                    ' up from +14 to +16.
                    Dim iChangedFilesOffset As Integer = clsFlashToolTools.getAlignedOffsetForByte(iUserInfoAddress + (3 * iPointerLength) + 2, iPointerLength)

                    iChangedFilesOffset = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iChangedFilesOffset, iPointerLength, bBigEndian, False)
                    iChangedFilesOffset = iChangedFilesOffset - FlashAppHeaderInfoParser.AddressOffset
                    iChangedFilesOffset = iChangedFilesOffset Mod FlashAppHeaderInfoParser.StartAddressModulo

                    ListOfChangedFiles = New List(Of String)

                    ' Path pointer i is read at aligned(array + i * iPointerLength). A count of 0
                    ' leaves the list empty but still allocated.
                    For i = 0 To (NumberOfChangedFiles - 1)
                        Dim iPathAddress As Integer = clsFlashToolTools.getAlignedOffsetForByte(iChangedFilesOffset + (iPointerLength * i), iPointerLength)
                        iPathAddress = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iPathAddress, iPointerLength, bBigEndian, False)
                        iPathAddress = iPathAddress - FlashAppHeaderInfoParser.AddressOffset
                        iPathAddress = iPathAddress Mod FlashAppHeaderInfoParser.StartAddressModulo

                        Dim strSingleFile As String = getStringFromByteArray(iPathAddress, 255)

                        ListOfChangedFiles.Add(strSingleFile)
                    Next i
                Else
                    ' With no user info, every user field is reset, so values from an earlier
                    ' parse do not remain.
                    UserName = ""
                    ComputerName = ""
                    ProjectRoot = ""
                    NumberOfChangedFiles = 0
                    ListOfChangedFiles = New List(Of String)
                End If

            Catch ex As Exception
                ' Same reset as the zero-pointer case. A partly built file list is replaced, so
                ' NumberOfChangedFiles and the list stay consistent.
                UserName = ""
                ComputerName = ""
                ProjectRoot = ""
                NumberOfChangedFiles = 0
                ListOfChangedFiles = New List(Of String)
            End Try


        Catch ex As Exception
            ' Any failure outside the optional block ends up here; the method itself never throws.
            bSuccess = False
        End Try


        Return bSuccess

    End Function

    ''' <summary>
    ''' Decodes one product entry at an array index. The layout is: 2-byte type, 1-byte minimum
    ''' hardware revision, 1-byte maximum, then a name pointer at offset 4, read there without
    ''' alignment.
    ''' </summary>
    Private Function getProductTypeInfoTableEntry(ByVal iActualTableEntryPointer As Integer, ByVal iPointerLength As Integer, ByVal bBigEndian As Boolean) As clsAppInfoHeaderAbstract.clsProductInfoTableEntry

        Dim oProductInfoTableEntry As New clsAppInfoHeaderAbstract.clsProductInfoTableEntry
        Dim iTempAddress As Integer

        ' The index passed in is already translated by the caller; the extra Mod leaves any index
        ' below StartAddressModulo unchanged.
        iActualTableEntryPointer = iActualTableEntryPointer Mod FlashAppHeaderInfoParser.StartAddressModulo

        'Extract single product type info
        iTempAddress = ConvertByteArray2Int(FlashImageData, iActualTableEntryPointer + 2 + 2 * C_MINMAXKNOWNHWREVISION_LENGTH, iPointerLength, bBigEndian, False)
        iTempAddress = iTempAddress - FlashAppHeaderInfoParser.AddressOffset
        iTempAddress = iTempAddress Mod FlashAppHeaderInfoParser.StartAddressModulo

        ' The 12-bit type is read in the header's byte order. Example: little-endian bytes 0x34,
        ' 0xF2 give 0x234. The upper nibble of the high byte is dropped.
        oProductInfoTableEntry.ProductType = CType(ConvertByteArray2Int(FlashImageData, iActualTableEntryPointer, 2, bBigEndian, False) And &HFFF, enProductType)

        ' The min and max revisions are read as single bytes, so each ranges from 0 to 255.
        oProductInfoTableEntry.MinKnownHWRev = ConvertByteArray2Int(FlashImageData, iActualTableEntryPointer + 2, C_MINMAXKNOWNHWREVISION_LENGTH, bBigEndian, False)
        oProductInfoTableEntry.MaxKnownHWRev = ConvertByteArray2Int(FlashImageData, iActualTableEntryPointer + 2 + C_MINMAXKNOWNHWREVISION_LENGTH, C_MINMAXKNOWNHWREVISION_LENGTH, bBigEndian, False)

        ' Product names are read with a limit of 32, shorter than the limit used for the device
        ' name.
        oProductInfoTableEntry.ProductName = getName(iTempAddress, 32)

        Return oProductInfoTableEntry


    End Function

#End Region ' Properties

#Region " Methods "


    ''' <summary>
    ''' Builds a multi-line, tab-aligned report from the current property values. Padding is done
    ''' with tab counts that vary per label.
    ''' </summary>
    Public Overrides Function ToString() As String

        Dim sbHelper As New Text.StringBuilder

        ' A property that is not set, such as SVNInfo or SupportedProductInfoList after a failed
        ' parse, throws inside this block. The report then ends with a fixed notice after the
        ' lines already built.
        Try

            sbHelper.AppendLine("AppHeader:" & ControlChars.Tab & ControlChars.Tab & AppInfoID.ToString)
            sbHelper.AppendLine("Device:" & ControlChars.Tab & ControlChars.Tab & ControlChars.Tab & DeviceOrFirmwareName)
            sbHelper.AppendLine("ProductLine:" & ControlChars.Tab & ControlChars.Tab & ProductLine.ToString)
            sbHelper.AppendLine("FirmwareType:" & ControlChars.Tab & ControlChars.Tab & FirmwareType.ToString)
            sbHelper.AppendLine("BuildType:" & ControlChars.Tab & ControlChars.Tab & BuildType.ToString)
            sbHelper.AppendLine("")
            sbHelper.AppendLine("AppVersion:" & ControlChars.Tab & ControlChars.Tab & AppVersion4String)
            sbHelper.AppendLine("ConfigVersion:" & ControlChars.Tab & ControlChars.Tab & ConfigVersionString)
            sbHelper.AppendLine("FactoryParameterVersion:" & ControlChars.Tab & FactoryParameterVersionString)
            sbHelper.AppendLine("AdaptiveParameterVersion:" & ControlChars.Tab & AdaptiveParameterVersionString)
            sbHelper.AppendLine("OSType:" & ControlChars.Tab & ControlChars.Tab & ControlChars.Tab & OSType.ToString)
            sbHelper.AppendLine("OSVersion:" & ControlChars.Tab & ControlChars.Tab & OSVersionString)
            sbHelper.AppendLine("DiagVersion:" & ControlChars.Tab & ControlChars.Tab & DiagVersionString)
            sbHelper.AppendLine("CASType:" & ControlChars.Tab & ControlChars.Tab & CASType.ToString)
            sbHelper.AppendLine("CASVersion:" & ControlChars.Tab & ControlChars.Tab & CASVersionString)
            sbHelper.AppendLine("LDPType:" & ControlChars.Tab & ControlChars.Tab & LDPType)
            sbHelper.AppendLine("LDPVersion:" & ControlChars.Tab & ControlChars.Tab & LDPVersionString)

            sbHelper.AppendLine("")
            sbHelper.AppendLine("Build date:" & ControlChars.Tab & ControlChars.Tab & BuildDateString)
            sbHelper.AppendLine("Build time:" & ControlChars.Tab & ControlChars.Tab & BuildTimeString)
            sbHelper.AppendLine("")

            sbHelper.AppendLine("Param. Runtime Loc.:" & ControlChars.Tab & ParameterRuntimeLocation.ToString())
            sbHelper.AppendLine("Ext. Oscillator:" & ControlChars.Tab & ControlChars.Tab & ExternalOscillatorUsed.ToString())
            sbHelper.AppendLine("Default PS incl.:" & ControlChars.Tab & ControlChars.Tab & DefaultParameterSetIncluded.ToString())
            sbHelper.AppendLine("")

            sbHelper.AppendLine("MCUType:" & ControlChars.Tab & ControlChars.Tab & MCUType.ToString())
            sbHelper.AppendLine("MCUGroup:" & ControlChars.Tab & ControlChars.Tab & MCUGroup.ToString())
            sbHelper.AppendLine("MCUModel:" & ControlChars.Tab & ControlChars.Tab & MCUModel.ToString())
            sbHelper.AppendLine("MCUCoreFrequ.:" & ControlChars.Tab & ControlChars.Tab & MCUCoreFrequency.ToString())
            sbHelper.AppendLine("")

            sbHelper.AppendLine("MotorChannels:" & ControlChars.Tab & ControlChars.Tab & NumberMotorChannels.ToString())
            sbHelper.AppendLine("PWMChannels:" & ControlChars.Tab & ControlChars.Tab & NumberPWMChannels.ToString())
            sbHelper.AppendLine("MFChannels:" & ControlChars.Tab & ControlChars.Tab & NumberMFChannels.ToString())

            sbHelper.AppendLine("MotorGroups:" & ControlChars.Tab & ControlChars.Tab & NumberMotorGroups.ToString())
            sbHelper.AppendLine("PWMGroups:" & ControlChars.Tab & ControlChars.Tab & NumberPWMGroups.ToString())
            sbHelper.AppendLine("MFGroups:" & ControlChars.Tab & ControlChars.Tab & NumberMFGroups.ToString())
            sbHelper.AppendLine("MemoPositions:" & ControlChars.Tab & ControlChars.Tab & NumberMemoPositions.ToString())
            sbHelper.AppendLine("")

            sbHelper.AppendLine("MaxNetworkNodes:" & ControlChars.Tab & ControlChars.Tab & MaxNetworkNodes.ToString())
            sbHelper.AppendLine("MaxNetworkBaudrate:" & ControlChars.Tab & MaxNetworkBaudrate.ToString())
            sbHelper.AppendLine("")

            'Supported Firmware products
            sbHelper.AppendLine("Supported Products:")
            ' Each product is printed as name/type followed by its supported hardware revision
            ' range. An empty list prints only the heading.
            For Each singleProductInfo As clsAppInfoHeaderAbstract.clsProductInfoTableEntry In SupportedProductInfoList
                sbHelper.AppendLine(singleProductInfo.ProductName.ToString & "/" & singleProductInfo.ProductType.ToString & _
                                    "   Supported HW Rev. " & singleProductInfo.MinKnownHWRev.ToString & " up to Rev. " & singleProductInfo.MaxKnownHWRev.ToString)
            Next

            sbHelper.AppendLine("")

            sbHelper.AppendLine("SVN Revision:" & ControlChars.Tab & ControlChars.Tab & SVNInfo.BaseRevision.ToString())
            sbHelper.AppendLine("SVN URL:" & ControlChars.Tab & ControlChars.Tab & SVNInfo.URL.ToString())

            ' The user details are printed only when at least one changed file was decoded. A
            ' user-info block with a count of 0 therefore shows just the count.
            If (ListOfChangedFiles.Count > 0) Then
                sbHelper.AppendLine("UserName:" & ControlChars.Tab & ControlChars.Tab & UserName.ToString())
                sbHelper.AppendLine("ComputerName:" & ControlChars.Tab & ControlChars.Tab & ComputerName.ToString())
                sbHelper.AppendLine("ProjectRoot:" & ControlChars.Tab & ControlChars.Tab & ProjectRoot.ToString())
                sbHelper.AppendLine("No. of Changed Files:" & ControlChars.Tab & NumberOfChangedFiles.ToString() & getEasterEgg(NumberOfChangedFiles))
                ' Append rather than AppendLine keeps the first path on the same line as this
                ' label, after a single tab.
                sbHelper.Append("List of Changed Files:")
                ' Every path after the first gets three tabs to line up under the first one.
                Dim bAfterFirstFile As Boolean = False
                ' The lambda captures bAfterFirstFile and sets it after the first path, which
                ' switches later lines to three tabs.
                ListOfChangedFiles.ForEach(Sub(s)
                                               sbHelper.AppendLine(CStr(IIf(bAfterFirstFile, ControlChars.Tab & ControlChars.Tab & ControlChars.Tab, ControlChars.Tab)) & "☆" & ControlChars.Tab & s)
                                               bAfterFirstFile = True
                                           End Sub)

            Else
                ' Reached when the list is empty, for example after the optional block was reset;
                ' prints the count alone.
                sbHelper.AppendLine("No. of Changed Files:" & ControlChars.Tab & NumberOfChangedFiles.ToString())
            End If

        Catch ex As Exception
            ' Whatever was appended before the exception is kept, and this notice is added after
            ' it.
            sbHelper.AppendLine("No further info available!")
        End Try

        Return sbHelper.ToString

    End Function

    ''' <summary>
    ''' Returns a tab and a decoration chosen by the changed-file count, or an empty string. Any
    ''' exception also yields an empty string, so the report line never fails here.
    ''' </summary>
    Private Function getEasterEgg(ByVal iNumberofChangedFiles As Integer) As String

        Try
            ' The decoration is only produced when the current Windows user name, lowercased,
            ' contains one of two fixed substrings. Count bands are ≤0, 1, 2, 3–4, 5, 6–7, 8–9,
            ' 10–13, 14–15 and above 15; for example, a count of 3 falls in the ≤4 band.
            If (System.Environment.UserName.ToLower().Contains("jdoe") Or System.Environment.UserName.ToLower().Contains("mmuster") = True) Then
                'Let's test against several funny emoticons.
                If iNumberofChangedFiles <= 0 Then
                    Return ControlChars.Tab & "( ಠ_ರೃ )"
                ElseIf iNumberofChangedFiles <= 1 Then
                    Return ControlChars.Tab & "( ٩๏̯͡๏۶ )"
                ElseIf iNumberofChangedFiles <= 2 Then
                    Return ControlChars.Tab & "( ๏̯͡๏ )"
                ElseIf iNumberofChangedFiles <= 4 Then
                    Return ControlChars.Tab & "*෴*"
                ElseIf iNumberofChangedFiles <= 5 Then
                    Return ControlChars.Tab & "(  ⁀⊙﹏☉⁀ )"
                ElseIf iNumberofChangedFiles <= 7 Then
                    Return ControlChars.Tab & "( ⊙.☉ )"
                ElseIf iNumberofChangedFiles <= 9 Then
                    Return ControlChars.Tab & " ¯\_(ツ)_/¯ "
                ElseIf iNumberofChangedFiles <= 13 Then
                    Return ControlChars.Tab & " \" & ChrW(&HFEFF) & " (•◡•) / "
                ElseIf iNumberofChangedFiles <= 15 Then
                    Return ControlChars.Tab & "( ≧❂◡❂≦ )"
                Else
                    Return ControlChars.Tab & "( ≧✯◡✯≦ )"
                End If

            Else
                ' For every other user name, nothing is appended to the count line.
                Return ""
            End If

        Catch ex As Exception
            Return ""
        End Try

    End Function

#End Region ' Methods

End Class
