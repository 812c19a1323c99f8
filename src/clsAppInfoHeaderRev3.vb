' Decodes revision 3 of an application info header from a flash image byte array and formats the
' decoded fields as text. parseAppHeaderInfo reads the MCU model at the header and chooses a
' pointer width and padding from the MCU type. It then follows a pointer to a packed structure of
' versions, clock, bit-packed product and hardware fields, and further pointers to the name, build
' date, build time and supported-product table. Each stored pointer becomes an image index by
' subtracting the parser's AddressOffset and taking the result Mod StartAddressModulo. Results go
' into base-class properties, which ToString reads back; clsAppInfoHeaderRev4 reuses the same
' parse overload.
Imports GarroVik.Communication


Public Class clsAppInfoHeaderRev3
    Inherits clsAppInfoHeaderAbstract

#Region "Header parsing definitions"
    ''' <summary>
    ''' Field widths in bits. The three fields in this group share one 2-byte word, since 4 + 8 + 4
    ''' = 16, which matches the length of 2 declared below and the nibble masks used when the word
    ''' is split.
    ''' </summary>
    Protected Const C_PRODUCTLINE_BITLENGTH As Integer = 4 ' Bitlength of the ProductLine variable
    Protected Const C_FIRMWARETYPE_BITLENGTH As Integer = 8 'Bitlength of the firmware type variable
    Protected Const C_BUILDTYPE_BITLENGTH As Integer = 4 'Bitlength of the BuildType Variable
    Protected Const C_PRODUCTLINE_FIRMWARETYPE_BUILDTYPE_LENGTH As Integer = 2 'Length within the array

    Protected Const C_PARAMRUNTIMELOCATION_BITLENGTH As Integer = 2 ' Bitlength of the ParamRuntimeLocation variable
    Protected Const C_EXTERNALOSCILLATORUSED_BITLENGTH As Integer = 1 ' Bitlength of the ExternalOscillatorUsed variable
    Protected Const C_DEFAULTPARMETERSINCLUDED_BITLENGTH As Integer = 1 ' Bitlength of the DefaultParameterSetsIncluded variable
    Protected Const C_MEMOPOSITIONS_BITLENGTH As Integer = 4 ' Bitlength of the MemoPositions variable
    ''' <summary>
    ''' The four fields above share one byte, since 2 + 1 + 1 + 4 = 8 bits. The parser reads them in
    ''' this order, at bit offsets 0, 2, 3 and 4.
    ''' </summary>
    Protected Const C_PARAMRUNTIMELOCATION_EXTOSCILLATORUSED_DEFAULTPARAMETERSINCL_MEMOPOSITIONS_LENGTH As Integer = 1 ' Length within the array

    Protected Const C_NUMMFCHANNELS_BITLENGTH As Integer = 4 ' Bitlength of the number of mf channels variable
    Protected Const C_NUMPWMCHANNELS_BITLENGTH As Integer = 4 ' Bitlength of the number of pwm channels variable
    ''' <summary>
    ''' Channel counts share one byte as two nibbles. The parser reads the MF count at offset 0 and
    ''' the PWM count at offset 4, using the MF width as the PWM start.
    ''' </summary>
    Protected Const C_NUMMFCHANNELS_NUMPWMCHANNELS_LENGTH As Integer = 1 ' Length within the array

    Protected Const C_NUMMFGROUPS_BITLENGTH As Integer = 4 ' Bitlength of the number of mf groups variable
    Protected Const C_NUMPWMGROUPS_BITLENGTH As Integer = 4 ' Bitlength of the number of pwm gropus variable
    ''' <summary>
    ''' Group counts use the same one-byte nibble split as the channel counts.
    ''' </summary>
    Protected Const C_NUMMFGROUPS_NUMPWMGROUPS_LENGTH As Integer = 1 ' Length within the array

    ''' <summary>
    ''' Matches the &amp;HFFF mask applied to the first two bytes of each supported-product table
    ''' entry.
    ''' </summary>
    Protected Const C_PRODUCTTYPE_BITLENGTH As Integer = 12 ' Bitlength of the ProduktType variable

    ''' <summary>
    ''' The minimum and maximum revision sit in consecutive single bytes after the 2-byte product
    ''' type, so the entry's name pointer starts at entry offset 4.
    ''' </summary>
    Protected Const C_MINMAXKNOWNHWREVISION_LENGTH As Integer = 1 ' The Minimum and Maximum known HW revision are stored in just one byte each

#End Region ' Header parsing definitions

#Region "Constructor"
    Public Sub New(ByRef oFlashAppHeaderInfoParser As clsFlashAppHeaderInfoParser, _
                   oEndianess As IAppInfoHeader.enEndian)
        MyBase.New(oFlashAppHeaderInfoParser, oEndianess)
    End Sub

    Public Sub New(ByRef oFlashAppHeaderInfoParser As clsFlashAppHeaderInfoParser, _
                   oTargetPlatform As enTargetPlatformType, _
                   oEndianess As IAppInfoHeader.enEndian)
        MyBase.New(oFlashAppHeaderInfoParser, oTargetPlatform, oEndianess)
    End Sub
#End Region ' Constructor

#Region "Abstract properties"
    ''' <summary>
    ''' Tags this layout as revision 3; clsAppInfoHeaderRev4 overrides only this ID and the parse
    ''' entry point while keeping the rest of this class.
    ''' </summary>
    Public Overrides ReadOnly Property AppInfoID() As enAPPINFO_ID
        Get
            Return enAPPINFO_ID.Rev3
        End Get
    End Property
#End Region ' Abstract properties

#Region "Methods to be implemented by derived classes"
    ''' <summary>
    ''' A big-endian header fails at once, before any byte of the image is read. In this revision the
    ''' MCU model follows the header byte order.
    ''' </summary>
    Friend Overrides Function parseAppHeaderInfo() As Boolean
        ' bBigEndian is computed before the check below, so on the only path that reaches the
        ' overload from this class it is False.
        Dim bBigEndian As Boolean = ((Me.Endian = IAppInfoHeader.enEndian.BigEndian))
        Dim bMCUModelEndianIndependend As Boolean = False ' The one of the last revision has it's own code

        If Me.Endian = IAppInfoHeader.enEndian.BigEndian Then
            Return False
        Else
            Return parseAppHeaderInfo(bBigEndian, bMCUModelEndianIndependend)
        End If
    End Function

    ''' <summary>
    ''' Shared parse path, also called by clsAppInfoHeaderRev4 with bMCUModelEndianIndependend True
    ''' and either byte order. It returns False for an unsupported MCU type or for any exception,
    ''' such as an index past the end of FlashImageData. Properties assigned before the failing step
    ''' keep their new values, so a False result can leave the header partly updated.
    ''' </summary>
    Protected Overloads Overridable Function parseAppHeaderInfo(bBigEndian As Boolean, bMCUModelEndianIndependend As Boolean) As Boolean
        Dim bParsedSuccessfully As Boolean = True

        Try
            ' Set default access sizes
            Dim iAccessDataLength As Integer = 0 ' 2 Byte is most usual value
            ' Padding bytes skipped before the name pointer. With 0, 1 or 3, that pointer lands at
            ' data-structure offset 29, 30 or 32.
            Dim iAlignmentStandardDataTypeLength As Integer = 0 ' Alignment padding, depending on the MCU

            ' Read the MCU model
            If bMCUModelEndianIndependend Then
                ' Fixed high-byte-first read of the two bytes at header + magic length + 1. For
                ' example, bytes &H12 then &H34 give model &H1234 whatever the header byte order.
                Me.MCUModel = CType((CInt(Me.FlashImageData(Me.AppHeaderByteArrayAddress + Me.MagicNumberLength + 1)) << 8) _
                                    + Me.FlashImageData(Me.AppHeaderByteArrayAddress + Me.MagicNumberLength + 1 + 1), IBootloader.enMCUModel)
            Else
                ' The same two bytes, decoded in the header byte order.
                Me.MCUModel = CType(clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, Me.AppHeaderByteArrayAddress + Me.MagicNumberLength + 1, 2, bBigEndian, False), IBootloader.enMCUModel)
            End If

            ' The MCU type fixes the width of every pointer read below and the padding before the
            ' name pointer. Every case that continues sets a non-zero width; the zero defaults
            ' survive only on the paths that return False.
            Select Case Me.MCUType
                Case enMCUType.RENESAS_R8C_TINY
                    iAccessDataLength = 2
                    iAlignmentStandardDataTypeLength = 0
                Case enMCUType.STM32F10X
                    iAccessDataLength = 4
                    iAlignmentStandardDataTypeLength = 3
                Case enMCUType.STM8
                    iAccessDataLength = 2
                    iAlignmentStandardDataTypeLength = 0
                Case enMCUType.SPANSION_CYPRESS_FM4, enMCUType.SPANSION_CYPRESS_FM3
                    iAccessDataLength = 4
                    iAlignmentStandardDataTypeLength = 3
                Case enMCUType.RENESAS_RL78
                    iAccessDataLength = 2
                    iAlignmentStandardDataTypeLength = 1
                ' Unsupported or unknown types return False before any pointer is followed, so
                ' MCUModel is the only property this method has set by then.
                Case enMCUType.UNKNOWN
                    Return False
                Case Else
                    Return False
            End Select

            ' Read the element count of the SupportedProductInfoList
            Dim iSupportedProductInfoList_ElementCount As Integer = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, Me.AppHeaderByteArrayAddress + Me.MagicNumberLength + 1 + 2, 1, bBigEndian, False)

            ' Keep local version of data address
            Dim iLocalAddress As Integer = 0

            ' Read the address of the data structure
            iLocalAddress = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, Me.AppHeaderByteArrayAddress + Me.MagicNumberLength + 1 + 2 + 1, iAccessDataLength, bBigEndian, False)
            ' Converts the pointer read from header + magic length + 4 (after the 2 model bytes
            ' and the 1-byte element count) into an index. For example, with an offset of &H8000
            ' and a modulo of &H10000, a stored &H9100 becomes &H1100.
            iLocalAddress -= MyBase.FlashAppHeaderInfoParser.AddressOffset
            ' Force address alignment
            iLocalAddress = iLocalAddress Mod MyBase.FlashAppHeaderInfoParser.StartAddressModulo

            ' Fixed layout from this index: app version at +0, secret patch level at +4 (2 bytes),
            ' diag at +6, OS at +8, config at +12, CAS at +16 and LDP at +18. The True flag passed
            ' to getVersion goes with the 2-byte slots (diag, CAS, LDP) and False with the 4-byte
            ' ones.
            Dim iStartAddressDataStructure As Integer = iLocalAddress

            ' Read the App revision
            Me.AppVersion = getVersion(iStartAddressDataStructure, bBigEndian, False, "")

            ' Read the AppVersionSecretPatchLevel:
            Me.AppVersionSecretPatchLevel = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, iStartAddressDataStructure + 4, 2, bBigEndian, False)

            ' Read the diag revision:
            Me.DiagVersion = getVersion(iStartAddressDataStructure + 4 + 2, _
                                        bBigEndian, True, "")

            ' Read the OS revision:
            Me.OSVersion = getVersion(iStartAddressDataStructure + 4 + 2 + 2, _
                                      bBigEndian, False, "")

            ' Read the Config revision
            Me.ConfigVersion = getVersion(iStartAddressDataStructure + 4 + 2 + 2 + 4, _
                                          bBigEndian, False, "")


            ' Read the CAS Revision:
            Me.CASVersion = getVersion(iStartAddressDataStructure + 4 + 2 + 2 + 8, _
                                       bBigEndian, True, "")

            ' Read the ldp revision:
            Me.LDPVersion = getVersion(iStartAddressDataStructure + 4 + 2 + 2 + 8 + 2, _
                                       bBigEndian, True, "")

            ' +20 is 4 + 2 + 2 + 8 + 4, where the LDP slot ends. Relative to this address the
            ' layout is: core clock (4 bytes) at +0, packed product word at +4, hardware config
            ' byte at +6, channel byte at +7 and group byte at +8.
            Dim iStartAddressMisc As Integer = iStartAddressDataStructure + 4 + 2 + 2 + 8 + 4

            ' Read the core clock frequency
            Me.MCUCoreFrequency = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, _
                                                                         iStartAddressMisc, _
                                                                         4, _
                                                                         bBigEndian, _
                                                                         False)

            ' Get product line, firmware type and build type byte array:
            Dim byProdLine_FirmwareType_BuildType(C_PRODUCTLINE_FIRMWARETYPE_BUILDTYPE_LENGTH - 1) As Byte
            ' The word is copied as two raw bytes so the split below can pick nibbles per byte
            ' order. An image too short for the copy makes Array.Copy throw, which ends in False.
            Array.Copy(Me.FlashImageData, iStartAddressMisc + 4, byProdLine_FirmwareType_BuildType, 0, byProdLine_FirmwareType_BuildType.Length)

            ' Read the product line, build type and firmware type information:
            If bBigEndian Then
                ' Big-endian: byte 0 is the high byte of the 16-bit word. The word still holds
                ' ProductLine in bits 0-3, FirmwareType in bits 4-11 and BuildType in bits 12-15,
                ' just as in the little-endian branch with the bytes swapped.
                Me.ProductLine = CType(byProdLine_FirmwareType_BuildType(1) And 15, enProductLine)
                Me.BuildType = CType((byProdLine_FirmwareType_BuildType(0) And 240) >> 4, enBuildType)
                Me.FirmwareType = CType(((byProdLine_FirmwareType_BuildType(0) And 15) << 4) + ((byProdLine_FirmwareType_BuildType(1) And 240) >> 4), enFirmwareType)
            Else
                ' Little-endian example: bytes &H21 and &H43 form the word &H4321. That gives
                ' ProductLine 1 and BuildType 4. FirmwareType is &H32: the low nibble 3 of byte 1
                ' shifted up, plus the high nibble 2 of byte 0.
                Me.ProductLine = CType(byProdLine_FirmwareType_BuildType(0) And 15, enProductLine)
                Me.BuildType = CType((byProdLine_FirmwareType_BuildType(1) And 240) >> 4, enBuildType)
                Me.FirmwareType = CType(((byProdLine_FirmwareType_BuildType(1) And 15) << 4) + ((byProdLine_FirmwareType_BuildType(0) And 240) >> 4), enFirmwareType)
            End If

            ' Read the virtual hardware configuration, which is:
            ' ParamRuntimeLocation(2), bExternalOscillatorUsed(1), bDefaultParameterSetsIncluded(1), iNumberMemoPositions(4)
            Dim iStartAddressVirtualHW As Integer = iStartAddressMisc + 4 + C_PRODUCTLINE_FIRMWARETYPE_BUILDTYPE_LENGTH

            ' Byte aligned value.
            Dim byVirtualHardwareConfig(C_PARAMRUNTIMELOCATION_EXTOSCILLATORUSED_DEFAULTPARAMETERSINCL_MEMOPOSITIONS_LENGTH - 1) As Byte
            Array.Copy(Me.FlashImageData, iStartAddressVirtualHW, byVirtualHardwareConfig, 0, C_PARAMRUNTIMELOCATION_EXTOSCILLATORUSED_DEFAULTPARAMETERSINCL_MEMOPOSITIONS_LENGTH)
            ' Each field is taken from the same byte at an offset equal to the sum of the widths
            ' before it: 0, 2, 3 and 4, with widths 2, 1, 1 and 4.
            Me.ParameterRuntimeLocation = CType(clsFlashToolTools.maskBinary(byVirtualHardwareConfig(0), 0, C_PARAMRUNTIMELOCATION_BITLENGTH), enParameterRuntimeLocation)
            ' The one-bit flags become Boolean by testing the masked value for non-zero, here and
            ' for DefaultParameterSetIncluded below.
            Me.ExternalOscillatorUsed = (clsFlashToolTools.maskBinary(byVirtualHardwareConfig(0), _
                                                                         C_PARAMRUNTIMELOCATION_BITLENGTH, C_EXTERNALOSCILLATORUSED_BITLENGTH) <> 0)
            Me.DefaultParameterSetIncluded = (clsFlashToolTools.maskBinary(byVirtualHardwareConfig(0), _
                                                                         C_PARAMRUNTIMELOCATION_BITLENGTH + C_EXTERNALOSCILLATORUSED_BITLENGTH, _
                                                                         C_DEFAULTPARMETERSINCLUDED_BITLENGTH) <> 0)
            Me.NumberMemoPositions = clsFlashToolTools.maskBinary(byVirtualHardwareConfig(0), _
                                                                         C_PARAMRUNTIMELOCATION_BITLENGTH + C_EXTERNALOSCILLATORUSED_BITLENGTH + C_DEFAULTPARMETERSINCLUDED_BITLENGTH, _
                                                                         C_MEMOPOSITIONS_BITLENGTH)
            ' Move pointer forward by one byte
            Dim iStartAddressNumChannels As Integer = iStartAddressVirtualHW + C_PARAMRUNTIMELOCATION_EXTOSCILLATORUSED_DEFAULTPARAMETERSINCL_MEMOPOSITIONS_LENGTH

            ' Read number of pwm and mf channels
            Dim byNumChannels(C_NUMMFCHANNELS_NUMPWMCHANNELS_LENGTH - 1) As Byte
            ' A single byte right after the hardware config byte; index LENGTH - 1 is 0. The PWM
            ' count is taken from offset 4 and the MF count from offset 0, each 4 bits wide.
            Array.Copy(Me.FlashImageData, iStartAddressNumChannels, byNumChannels, 0, byNumChannels.Length)

            ' Number of pwm and mf channels
            Me.NumberPWMChannels = clsFlashToolTools.maskBinary(byNumChannels(C_NUMMFCHANNELS_NUMPWMCHANNELS_LENGTH - 1), C_NUMMFCHANNELS_BITLENGTH, _
                                                                        C_NUMPWMCHANNELS_BITLENGTH)
            Me.NumberMFChannels = clsFlashToolTools.maskBinary(byNumChannels(C_NUMMFCHANNELS_NUMPWMCHANNELS_LENGTH - 1), 0, _
                                                                       C_NUMMFCHANNELS_BITLENGTH)

            ' Read number of pwm and mf groups
            Dim byNumGroups(C_NUMMFGROUPS_NUMPWMGROUPS_LENGTH - 1) As Byte
            ' The group byte directly follows the channel byte and is split the same way.
            Array.Copy(Me.FlashImageData, iStartAddressNumChannels + C_NUMMFCHANNELS_NUMPWMCHANNELS_LENGTH, byNumGroups, 0, byNumGroups.Length)

            ' Number of pwm and mf groups
            Me.NumberPWMGroups = clsFlashToolTools.maskBinary(byNumGroups(C_NUMMFGROUPS_NUMPWMGROUPS_LENGTH - 1), C_NUMMFGROUPS_BITLENGTH, _
                                                                        C_NUMPWMGROUPS_BITLENGTH)
            Me.NumberMFGroups = clsFlashToolTools.maskBinary(byNumGroups(C_NUMMFGROUPS_NUMPWMGROUPS_LENGTH - 1), 0, _
                                                                       C_NUMMFGROUPS_BITLENGTH)

            ' Skip the channel and group bytes and the alignment padding
            Dim iStartAddressName As Integer = iStartAddressNumChannels + 2 + iAlignmentStandardDataTypeLength

            ' Finally the positions of the data struct containing all product related data
            ' Go there and read if more than one (productname, productline, firmwaretype, modulname and so on)
            ' Read ModuleName (Productname)
            iLocalAddress = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, iStartAddressName, iAccessDataLength, bBigEndian, False)
            ' Same offset-and-modulo conversion as the data-structure pointer. The name, build
            ' date, build time and product table pointers follow each other at steps of
            ' iAccessDataLength; with 4-byte pointers and padding 3 they sit at structure offsets
            ' 32, 36, 40 and 44.
            iLocalAddress -= MyBase.FlashAppHeaderInfoParser.AddressOffset
            iLocalAddress = iLocalAddress Mod MyBase.FlashAppHeaderInfoParser.StartAddressModulo

            ' The device name read is capped by the base-class length constant, while product
            ' names in the table use a cap of 32.
            Me.DeviceOrFirmwareName = getName(iLocalAddress, C_MAX_DEVICENAME_OR_FRIMWARENAME_LENGTH)

            ' Now read the build date and time
            Dim iLocalAddressBuildDate As Integer = 0
            Dim iLocalAddressBuildTime As Integer = 0

            ' Get build date pointer
            iLocalAddressBuildDate = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, _
                                                                            iStartAddressName + iAccessDataLength, _
                                                                            iAccessDataLength, _
                                                                            bBigEndian, _
                                                                            False)
            ' Date and time pointers are both converted before either string is read, and the date
            ' is read first.
            iLocalAddressBuildDate -= MyBase.FlashAppHeaderInfoParser.AddressOffset
            iLocalAddressBuildDate = iLocalAddressBuildDate Mod MyBase.FlashAppHeaderInfoParser.StartAddressModulo

            ' Get build time pointer
            iLocalAddressBuildTime = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, _
                                                                            iStartAddressName + iAccessDataLength * 2, _
                                                                            iAccessDataLength, _
                                                                            bBigEndian, _
                                                                            False)
            iLocalAddressBuildTime -= MyBase.FlashAppHeaderInfoParser.AddressOffset
            iLocalAddressBuildTime = iLocalAddressBuildTime Mod MyBase.FlashAppHeaderInfoParser.StartAddressModulo


            ' Get the vales
            Me.BuildDateString = getBuildDate(iLocalAddressBuildDate)
            Me.BuildTimeString = getBuildTime(iLocalAddressBuildTime)

            ' Now read product info:
            Dim iProductInfo_BaseAddress As Integer = 0

            ' Get product info base pointer
            iProductInfo_BaseAddress = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, _
                                                                              iStartAddressName + iAccessDataLength * 3, _
                                                                              iAccessDataLength, _
                                                                              bBigEndian, _
                                                                              False)

            ' Each table entry holds 2 bytes of product type, 1 byte min revision, 1 byte max
            ' revision and then a name pointer. With 4-byte pointers the stride is 8, so entry 2
            ' starts at base + 16.
            Dim iAdvanceSizeProductInfoEntry As Integer = 2 + 2 + iAccessDataLength

            ' Run through entries
            Me.SupportedProductInfoList = New List(Of clsAppInfoHeaderAbstract.clsProductInfoTableEntry)
            ' An element count of 0 leaves an empty list rather than Nothing. The count is the
            ' single byte at header + magic length + 3, so there are at most 255 entries.
            For iIndex As Integer = 0 To iSupportedProductInfoList_ElementCount - 1
                ' The base pointer is left unconverted here; each raw entry address is converted
                ' inside getProductTypeInfoTableEntry.
                Dim iProductInfoEntryPointer As Integer = iProductInfo_BaseAddress + iIndex * iAdvanceSizeProductInfoEntry
                Me.SupportedProductInfoList.Add(getProductTypeInfoTableEntry(iProductInfoEntryPointer, iAccessDataLength, bBigEndian))
            Next

            bParsedSuccessfully = True
        Catch ex As Exception
            ' Any exception, such as an out-of-range index from a bad pointer, becomes False, and
            ' the exception itself is discarded.
            bParsedSuccessfully = False
        End Try

        Return bParsedSuccessfully
    End Function

    ''' <summary>
    ''' Decodes one table entry from a raw, unconverted address. It converts the address, reads the
    ''' product type, min and max revision, and then follows the name pointer found at entry + 4,
    ''' iPointerLength bytes wide.
    ''' </summary>
    Private Function getProductTypeInfoTableEntry(iActualTableEntryPointer As Integer, iPointerLength As Integer, bBigEndian As Boolean) As clsAppInfoHeaderAbstract.clsProductInfoTableEntry
        Dim oProductInfoTableEntry As New clsAppInfoHeaderAbstract.clsProductInfoTableEntry

        Dim iLocalPointer As Integer = 0

        ' PointerName
        iActualTableEntryPointer -= MyBase.FlashAppHeaderInfoParser.AddressOffset
        iActualTableEntryPointer = iActualTableEntryPointer Mod MyBase.FlashAppHeaderInfoParser.StartAddressModulo

        ' The name pointer is read before the other fields but only used by getName at the end,
        ' after the same offset-and-modulo conversion.
        iLocalPointer = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, _
                                                               iActualTableEntryPointer + 2 + 2, _
                                                               iPointerLength, _
                                                               bBigEndian, _
                                                               False)

        iLocalPointer -= MyBase.FlashAppHeaderInfoParser.AddressOffset
        iLocalPointer = iLocalPointer Mod MyBase.FlashAppHeaderInfoParser.StartAddressModulo

        ' Product type is stored in the lower 12 bits of the first two bytes
        oProductInfoTableEntry.ProductType = CType(clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, iActualTableEntryPointer, 2, bBigEndian, False) And &HFFF, enProductType)

        ' These are single-byte reads, so the byte-order flag cannot change their value.
        oProductInfoTableEntry.MinKnownHWRev = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, _
                                                                                      iActualTableEntryPointer + 2, _
                                                                                      C_MINMAXKNOWNHWREVISION_LENGTH, _
                                                                                      bBigEndian, _
                                                                                      False)

        oProductInfoTableEntry.MaxKnownHWRev = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, _
                                                                                      iActualTableEntryPointer + 2 + C_MINMAXKNOWNHWREVISION_LENGTH, _
                                                                                      C_MINMAXKNOWNHWREVISION_LENGTH, _
                                                                                      bBigEndian, _
                                                                                      False)
        ' Product names are capped at 32 bytes.
        oProductInfoTableEntry.ProductName = getName(iLocalPointer, 32)

        Return oProductInfoTableEntry
    End Function

    ''' <summary>
    ''' Builds a tab-aligned, multi-line report from the current property values. It can run before
    ''' any parse, in which case the catch below ends the report early.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder
        Try
            sb.AppendLine("AppHeader:" & vbTab & vbTab & Me.AppInfoID.ToString)

            sb.AppendLine("Device:" & vbTab & vbTab & vbTab & Me.DeviceOrFirmwareName)


            sb.AppendLine("ProductLine:" & vbTab & vbTab & Me.ProductLine.ToString)
            sb.AppendLine("FirmwareType:" & vbTab & vbTab & Me.FirmwareType.ToString)
            sb.AppendLine("BuildType:" & vbTab & vbTab & Me.BuildType.ToString)
            sb.AppendLine("")

            sb.AppendLine("AppVersion:" & vbTab & vbTab & Me.AppVersion3String)
            sb.AppendLine("AppVersion/SecretPatchLvl:" & vbTab & Me.AppVersionWSecretPatchLevelString)

            sb.AppendLine("ConfigVersion:" & vbTab & vbTab & Me.ConfigVersionString)
            sb.AppendLine("OSVersion:" & vbTab & vbTab & Me.OSVersionString)
            sb.AppendLine("DiagVersion:" & vbTab & vbTab & Me.DiagVersionString)
            sb.AppendLine("CASVersion:" & vbTab & vbTab & Me.CASVersionString)
            sb.AppendLine("LDPVersion:" & vbTab & vbTab & Me.LDPVersionString)

            sb.AppendLine("")

            sb.AppendLine("Build date:" & vbTab & vbTab & Me.BuildDateString)
            sb.AppendLine("Build time:" & vbTab & vbTab & Me.BuildTimeString)
            sb.AppendLine("")
            sb.AppendLine("Param. Runtime Loc.:" & vbTab & Me.ParameterRuntimeLocation.ToString)
            sb.AppendLine("Ext. Oscillator:" & vbTab & vbTab & Me.ExternalOscillatorUsed.ToString)
            sb.AppendLine("Default PS incl.:" & vbTab & vbTab & Me.DefaultParameterSetIncluded.ToString)
            sb.AppendLine("")
            sb.AppendLine("MCUType:" & vbTab & vbTab & Me.MCUType.ToString)
            sb.AppendLine("MCUGroup:" & vbTab & vbTab & Me.MCUGroup.ToString)
            sb.AppendLine("MCUModel:" & vbTab & vbTab & Me.MCUModel.ToString)
            sb.AppendLine("MCUCoreFrequ.:" & vbTab & vbTab & Me.MCUCoreFrequency.ToString)
            sb.AppendLine("")

            sb.AppendLine("MotorChannels:" & vbTab & vbTab & Me.NumberMotorChannels.ToString)

            sb.AppendLine("PWMChannels:" & vbTab & vbTab & Me.NumberPWMChannels.ToString)
            sb.AppendLine("MFChannels:" & vbTab & vbTab & Me.NumberMFChannels.ToString)
            sb.AppendLine("MotorGroups:" & vbTab & vbTab & Me.NumberMotorGroups.ToString)


            sb.AppendLine("PWMGroups:" & vbTab & vbTab & Me.NumberPWMGroups.ToString)
            sb.AppendLine("MFGroups:" & vbTab & vbTab & Me.NumberMFGroups.ToString)
            sb.AppendLine("MemoPositions:" & vbTab & vbTab & Me.NumberMemoPositions.ToString)

            sb.AppendLine("")
            sb.AppendLine("Supported Products:")
            ' If SupportedProductInfoList is Nothing, For Each throws, and the catch turns that
            ' into the closing line.
            For Each oProductInfoEntry As clsAppInfoHeaderAbstract.clsProductInfoTableEntry In Me.SupportedProductInfoList
                sb.AppendLine(oProductInfoEntry.ProductName.ToString & "/" & oProductInfoEntry.ProductType.ToString & "   Supported HW Rev. " & oProductInfoEntry.MinKnownHWRev.ToString & " up to Rev. " & oProductInfoEntry.MaxKnownHWRev.ToString)
            Next
        Catch ex As Exception
            ' Might be that fields are not complete. Ignore this here.
            sb.AppendLine("No further info available!")
        End Try

        ' Lines appended before a failure stay in the returned text, followed by the catch's
        ' notice.
        Return sb.ToString
    End Function
#End Region ' Methods to be implemented by derived classes

End Class
