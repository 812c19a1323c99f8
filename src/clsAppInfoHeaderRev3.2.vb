''' <summary>
''' Application header for all Motor Controller products with 3. generation FLASH-/SW Release ID's
''' </summary>
Public Class clsAppInfoHeaderRev3
    Inherits clsAppInfoHeaderAbstract


#Region "BitLength Declaration"
    ''' <summary>
    ''' Bit widths of the two-byte product ID field read at offset 4 of the misc block. Within that
    ''' 16-bit value, BuildType takes the top 4 bits, FirmwareType the middle 8 bits and ProductLine
    ''' the low 4 bits.
    ''' </summary>
    Protected Const C_PRODUCTLINE_BITLENGTH As Integer = 4
    Protected Const C_FIRMWARETYPE_BITLENGTH As Integer = 8
    Protected Const C_BUILDTYPE_BITLENGTH As Integer = 4
    ''' <summary>
    ''' The sum 4+8+4 = 16 bits gives 2 bytes, which sizes the copy buffer used for ProductLine,
    ''' FirmwareType and BuildType. Each bit sum here is a whole multiple of 8, so "/", which yields
    ''' a Double, converts to an exact Integer.
    ''' </summary>
    Protected Const C_PRODUCTLINE_FIRMWARETYPE_BUILDTYPE_LENGTH As Integer = ((C_PRODUCTLINE_BITLENGTH + C_FIRMWARETYPE_BITLENGTH + C_BUILDTYPE_BITLENGTH) / 8)

    Protected Const C_PARAMRUNTIMELOCATION_BITLENGTH As Integer = 2
    Protected Const C_EXTERNALOSCILLATORUSED_BITLENGTH As Integer = 1
    Protected Const C_DEFAULTPARMETERSINCLUDED_BITLENGTH As Integer = 1
    Protected Const C_MEMOPOSITIONS_BITLENGTH As Integer = 4
    ''' <summary>
    ''' The sum 2+1+1+4 = 8 bits gives 1 byte. The maskBinary offset/width pairs (0,2), (2,1), (3,1)
    ''' and (4,4) used on this byte follow these widths in the same order.
    ''' </summary>
    Protected Const C_PARAMRUNTIMELOCATION_EXTOSCILLATORUSED_DEFAULTPARAMETERSINCL_MEMOPOSITIONS_LENGTH As Integer = _
        ((C_PARAMRUNTIMELOCATION_BITLENGTH + C_EXTERNALOSCILLATORUSED_BITLENGTH + C_DEFAULTPARMETERSINCLUDED_BITLENGTH + C_MEMOPOSITIONS_BITLENGTH) / 8)

    Protected Const C_NUMMFCHANNELS_BITLENGTH As Integer = 4
    Protected Const C_NUMPWMCHANNELS_BITLENGTH As Integer = 4
    ''' <summary>
    ''' The sum 4+4 = 8 bits gives a single byte holding both channel counts: MF channels in the
    ''' pair (0,4) and PWM channels in the pair (4,4).
    ''' </summary>
    Protected Const C_NUMMFCHANNELS_NUMPWMCHANNELS_LENGTH As Integer = ((C_NUMMFCHANNELS_BITLENGTH + C_NUMPWMCHANNELS_BITLENGTH) / 8)

    Protected Const C_NUMMFGROUPS_BITLENGTH As Integer = 4
    Protected Const C_NUMPWMGROUPS_BITLENGTH As Integer = 4
    ''' <summary>
    ''' The sum 4+4 = 8 bits gives a single byte holding both group counts, split the same way as
    ''' the channel byte.
    ''' </summary>
    Protected Const C_NUMMFGROUPS_NUMPWMGROUPS_LENGTH As Integer = ((C_NUMMFGROUPS_BITLENGTH + C_NUMPWMGROUPS_BITLENGTH) / 8)

    ''' <summary>
    ''' Matches the 12-bit ProductType built in getProductTypeInfoTableEntry: 8 bits from the
    ''' entry's first byte plus the low nibble of its second byte.
    ''' </summary>
    Protected Const C_PRODUCTTYPE_BITLENGTH As Integer = 12

    ''' <summary>
    ''' Matches the one-byte reads of MinKnownHWRev and MaxKnownHWRev in each product table entry.
    ''' </summary>
    Protected Const C_MINMAXKNOWNHWREVISION_LENGTH As Integer = 1

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Passes the flash data and byte order straight to the base class. Parsing does not run here;
    ''' it happens only when parseAppHeaderInfo is called.
    ''' </summary>
    Public Sub New(ByRef oFlashData As clsFlashAppHeaderInfo, _
                   ByVal oEndianess As IAppInfoHeader.enEndian)

        MyBase.New(oFlashData, oEndianess)

    End Sub ' New

    ''' <summary>
    ''' Same as the other constructor, but also hands the target platform to the base class.
    ''' </summary>
    Public Sub New(ByRef oFlashData As clsFlashAppHeaderInfo, _
                   ByVal oTargetPlatform As enTargetPlatformType, _
                   ByVal oEndianess As IAppInfoHeader.enEndian)

        MyBase.New(oFlashData, oTargetPlatform, oEndianess)

    End Sub ' New

#End Region


    ''' <summary>
    ''' Identifies this header layout as Rev3. The derived Rev4 class overrides this to report Rev4.
    ''' </summary>
    Public Overrides ReadOnly Property AppInfoID() As enAPPINFO_ID
        Get
            Return enAPPINFO_ID.Rev3
        End Get
    End Property


    ''' <summary>
    ''' Entry point for parsing. A little-endian image is rejected with False and no fields are
    ''' touched. Otherwise it parses with an endian-dependent MCU model read, whereas the Rev4
    ''' override passes True for bMCUModelEndianIndependend.
    ''' </summary>
    Friend Overloads Overrides Function parseAppHeaderInfo() As Boolean

        Dim bBigEndian As Boolean = (Endian = IAppInfoHeader.enEndian.BigEndian)

        If (Endian = IAppInfoHeader.enEndian.LittleEndian) Then
            'Little Endian
            Return False
        Else
            'Big Endian
            Return parseAppHeaderInfo(bBigEndian, False)
        End If

    End Function ' public bool parseAppHeaderInfo()


    ''' <summary>
    ''' Walks the header in this order: the fixed fields after the magic number, a pointer to the
    ''' data structure (versions, misc bit fields), then the name/date/time/product-table pointers
    ''' stored after it. Every stored address is turned into an index into FlashImageData by
    ''' subtracting FlashData.AdressOffset and taking Mod FlashData.StartAddressModulo. The pointer
    ''' width comes from MCUType, so MCUModel must be set before the Select Case.
    ''' </summary>
    Protected Overridable Overloads Function parseAppHeaderInfo(ByVal bBigEndian As Boolean, _
                                                                ByVal bMCUModelEndianIndependend As Boolean) As Boolean

        ' Success is the default result. The only ways to get False are an unsupported MCUType or
        ' an exception caught below, for example an index beyond FlashImageData.
        parseAppHeaderInfo = True

        Try


            '--- local variables ---
            Dim iEntry As Integer
            Dim iStartAddressDataStructure As Integer
            Dim iStartAddressMisc As Integer
            Dim byProductIDsByteArray() As Byte
            Dim byNumberMFChannelsPWMChannelsByteArray() As Byte
            Dim byNumberMFGroupsPWMGroupsByteArray() As Byte
            Dim iProductNamePointer As Integer
            Dim iActualProductName As Integer
            Dim iBuildDatePointer As Integer
            Dim iBuildTimePointer As Integer
            Dim iSupportedProductsPointer As Integer
            Dim iNextProductPointerOffsetValue As Integer


            Dim iMCUAddressLength As Integer = 0
            Dim iMCUVersionNumberLength As Integer = 0

            'MCU Model
            If bMCUModelEndianIndependend Then
                ' Always reads the model as big-endian, high byte first, at magic number + 1,
                ' whatever bBigEndian says. For example, bytes 0x12, 0x34 give 0x1234.
                MCUModel = (CInt(FlashImageData(AppHeaderByteArrayAddress + MagicNumberLength + 1)) << 8) + _
                           FlashImageData(AppHeaderByteArrayAddress + MagicNumberLength + 1 + 1)
            Else
                ' Reads the same two bytes as the other branch, but lets ConvertByteArray2Int
                ' apply bBigEndian.
                MCUModel = ClsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                  AppHeaderByteArrayAddress + _
                                                                  MagicNumberLength + 1, 2, bBigEndian, False)
            End If

            ' iMCUAddressLength is the byte width of every stored pointer read below.
            ' iMCUVersionNumberLength is the number of extra bytes skipped before the name
            ' pointer. Any type not listed stops parsing with False, although MCUModel has already
            ' been set.
            Select Case MCUType
                Case enMCUType.RENESAS_R8C_TINY
                    iMCUAddressLength = 2
                    iMCUVersionNumberLength = 0
                Case enMCUType.STM32F10X
                    'New Cortex processor M3(4) differs to Cortex processors of type M0,M1,M2 that store application name
                    'directly within the first 32 Bytes of the Flash
                    iMCUAddressLength = 4
                    iMCUVersionNumberLength = 3
                Case enMCUType.STM8
                    iMCUAddressLength = 2
                    iMCUVersionNumberLength = 0
                Case enMCUType.SPANSION_CYPRESS_FM4
                    iMCUAddressLength = 4
                    iMCUVersionNumberLength = 3
                Case enMCUType.SPANSION_CYPRESS_FM3
                    iMCUAddressLength = 4
                    iMCUVersionNumberLength = 3
                Case enMCUType.UNKNOWN : Return False
                Case Else : Return False
            End Select


            ' The one byte after the MCU model is the number of supported-product table entries.
            ' It bounds the loop further down; 0 yields an empty list.
            iEntry = ClsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                              AppHeaderByteArrayAddress + _
                                                              MagicNumberLength + 1 + 2, 1, bBigEndian, False)

            iStartAddressDataStructure = 0

            'Pointer that contains the address of the 
            'Application Header characteristical info about the application
            iStartAddressDataStructure = ClsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                          AppHeaderByteArrayAddress + _
                                                                          MagicNumberLength + 1 + 2 + 1, iMCUAddressLength, bBigEndian, False)
            ' Converts the stored flash address into an index into FlashImageData. For example,
            ' with an offset of 0x08000000 and a modulo of 0x100000, the address 0x08001234
            ' becomes 0x1234.
            iStartAddressDataStructure = _
            (iStartAddressDataStructure - FlashData.AdressOffset) Mod FlashData.StartAddressModulo

            'Version 9.3.8 means: V09.03.008
            AppVersion = getVersion(iStartAddressDataStructure, bBigEndian, False)

            ' The data structure layout is: AppVersion 4 bytes at +0, patch level 2 at +4, Diag 2
            ' at +6, OS 4 at +8, Config 4 at +12, CAS 2 at +16, LDP 2 at +18. The misc block
            ' therefore starts at +20.
            AppVersionSecretPatchLevel = ClsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                        iStartAddressDataStructure + 4, 2, bBigEndian, False)

            'e.g. Version 9.3.8 means: V01.09.03.008
            DiagVersion = getVersion(iStartAddressDataStructure + 4 + 2, bBigEndian, True)

            'e.g. Version 9.3.8 means: V09.03.008
            OSVersion = getVersion(iStartAddressDataStructure + 4 + 2 + 2, bBigEndian, False)

            'e.g. Version 9.3.8 means: V09.03.008.XX.XX
            ConfigVersion = getVersion(iStartAddressDataStructure + 4 + 2 + 2 + 4, bBigEndian, False)

            'e.g. Version 9.3.8 means: V00.09.03.008
            CASVersion = getVersion(iStartAddressDataStructure + 4 + 2 + 2 + 8, bBigEndian, True)

            'e.g. Version 9.3.8 means: V00.00.09.03.008.XX
            LDPVersion = getVersion(iStartAddressDataStructure + 4 + 2 + 2 + 8 + 2, bBigEndian, True)

            'MCU Core Frequency
            iStartAddressMisc = iStartAddressDataStructure + 4 + 2 + 2 + 8 + 4
            ' Core frequency is a 4-byte value at misc+0 (structure+20), read in the header's byte
            ' order.
            MCUCoreFrequency = ClsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                      iStartAddressMisc, 4, bBigEndian, False)

            '--- Merge 2 bytes of Product Line, Firmware Type and Build Type into one variable ---
            ReDim byProductIDsByteArray(C_PRODUCTLINE_FIRMWARETYPE_BUILDTYPE_LENGTH - 1)
            ' Copies the 2 product-ID bytes at misc+4. The byte order decides which byte holds the
            ' high half of the 16-bit field.
            Array.Copy(FlashImageData, iStartAddressMisc + 4, _
                       byProductIDsByteArray, 0, byProductIDsByteArray.Length)
            ' In big-endian order, byte 0 is the high byte. For example, 0x3A, 0x5C give BuildType
            ' 3, FirmwareType (0xA<<4)+0x5 = 0xA5 and ProductLine 0xC.
            If bBigEndian Then
                ProductLine = (byProductIDsByteArray(1) And &HF)
                BuildType = ((byProductIDsByteArray(0) And &HF0) >> 4)
                FirmwareType = ((byProductIDsByteArray(0) And &HF) << 4) + _
                               ((byProductIDsByteArray(1) And &HF0) >> 4)
            Else
                ' Same 16-bit field with the bytes swapped. For example, 0x5C, 0x3A again give
                ' BuildType 3, FirmwareType 0xA5 and ProductLine 0xC.
                ProductLine = (byProductIDsByteArray(0) And &HF)
                BuildType = ((byProductIDsByteArray(1) And &HF0) >> 4)
                FirmwareType = ((byProductIDsByteArray(1) And &HF) << 4) + _
                               ((byProductIDsByteArray(0) And &HF0) >> 4)
            End If

            '--- Merge 1 byte of Parameter Runtime Location,  External Oscillator Used, Default Parameter Set Included --- 
            '--- and Number of Memo Positions that can be read into one byte ---
            ReDim byProductIDsByteArray(C_PARAMRUNTIMELOCATION_EXTOSCILLATORUSED_DEFAULTPARAMETERSINCL_MEMOPOSITIONS_LENGTH - 1)
            ' The single flags byte at misc+6.
            Array.Copy(FlashImageData, iStartAddressMisc + 4 + 2, _
                       byProductIDsByteArray, 0, byProductIDsByteArray.Length)
            ParameterRuntimeLocation = ClsFlashToolTools.maskBinary(byProductIDsByteArray(0), 0, 2)
            ExternalOscillatorUsed = (ClsFlashToolTools.maskBinary(byProductIDsByteArray(0), 2, 1) <> 0)
            DefaultParameterSetIncluded = (ClsFlashToolTools.maskBinary(byProductIDsByteArray(0), 3, 1) <> 0)
            NumberMemoPositions = ClsFlashToolTools.maskBinary(byProductIDsByteArray(0), 4, 4)

            '--- Merge 1 byte of Number of MF Channels, Number of MF Groups that can be read into one byte ---
            ReDim byNumberMFChannelsPWMChannelsByteArray(C_NUMMFCHANNELS_NUMPWMCHANNELS_LENGTH - 1)
            ' The channel-count byte at misc+7. The low nibble is taken as MF channels and the
            ' high nibble as PWM channels, so each count ranges from 0 to 15.
            Array.Copy(FlashImageData, iStartAddressMisc + 4 + 2 + 1, _
                       byNumberMFChannelsPWMChannelsByteArray, 0, byNumberMFChannelsPWMChannelsByteArray.Length)
            NumberPWMChannels = ClsFlashToolTools.maskBinary(byNumberMFChannelsPWMChannelsByteArray(0), 4, 4)
            NumberMFChannels = ClsFlashToolTools.maskBinary(byNumberMFChannelsPWMChannelsByteArray(0), 0, 4)

            '--- Merge 1 byte of Number of MF Groups that can be read into one byte ---
            ReDim byNumberMFGroupsPWMGroupsByteArray(C_NUMMFGROUPS_NUMPWMGROUPS_LENGTH - 1)
            ' The group-count byte at misc+8, split the same way as the channel byte.
            Array.Copy(FlashImageData, iStartAddressMisc + 4 + 2 + 1 + 1, _
                       byNumberMFGroupsPWMGroupsByteArray, 0, byNumberMFGroupsPWMGroupsByteArray.Length)
            NumberPWMGroups = ClsFlashToolTools.maskBinary(byNumberMFGroupsPWMGroupsByteArray(0), 4, 4)
            NumberMFGroups = ClsFlashToolTools.maskBinary(byNumberMFGroupsPWMGroupsByteArray(0), 0, 4)

            'Pointer that contains the address of the Short Device Name
            iProductNamePointer = iStartAddressMisc + 4 + 2 + 1 + 2 + iMCUVersionNumberLength
            iActualProductName = 0
            ' The name pointer sits at misc+9 plus the version-number bytes. For STM32F10X that is
            ' structure+20+9+3 = structure+32, read as a 4-byte pointer. For RENESAS_R8C_TINY it
            ' is structure+29, read as a 2-byte pointer. The date, time and product-table pointers
            ' follow it, one pointer width apart.
            iActualProductName = ClsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                        iProductNamePointer, _
                                                                        iMCUAddressLength, bBigEndian, False)

            'Convert Product Name into Little Endian
            iActualProductName = _
            (iActualProductName - FlashData.AdressOffset) Mod FlashData.StartAddressModulo

            ' Reads the device name from the converted index, with a limit argument of 32.
            DeviceOrFirmwareName = getName(iActualProductName, 32)

            'Pointer that contains the address of the Build Date
            iBuildDatePointer = 0

            'Pointer that contains the address of the Build Time
            iBuildTimePointer = 0

            ' The build date pointer is the second pointer slot, one pointer width after the name
            ' pointer.
            iBuildDatePointer = ClsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                       iProductNamePointer + iMCUAddressLength, _
                                                                       iMCUAddressLength, bBigEndian, False)


            'Convert Build Date into its Base-10 decimal value representation
            iBuildDatePointer = _
            (iBuildDatePointer - FlashData.AdressOffset) Mod FlashData.StartAddressModulo

            ' The build time pointer is the third slot, two pointer widths after the name pointer.
            iBuildTimePointer = ClsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                       iProductNamePointer + iMCUAddressLength * 2, _
                                                                       iMCUAddressLength, bBigEndian, False)


            'Convert Build Time into its Base-10 decimal value representation
            iBuildTimePointer = _
            (iBuildTimePointer - FlashData.AdressOffset) Mod FlashData.StartAddressModulo

            ' Both pointers have already been converted to image indices before they are handed to
            ' the date and time readers.
            BuildDateString = getBuildDate(iBuildDatePointer)
            BuildTimeString = getBuildTime(iBuildTimePointer)


            'Pointer that contains the address of the pointer to the pointer to the corresponding
            'Product Info( Product Name(BCU-MK07140) and Product-Type-ID(0x6))
            iSupportedProductsPointer = 0
            ' The product table pointer is the fourth slot. It is deliberately left as a raw flash
            ' address: each entry offset is added first, and getProductTypeInfoTableEntry converts
            ' the sum to an index.
            iSupportedProductsPointer = ClsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                               iProductNamePointer + iMCUAddressLength * 3, _
                                                                               iMCUAddressLength, bBigEndian, False)

            'Pointer to the next valid Product-To-Address-Table-Entry
            iNextProductPointerOffsetValue = 2 + 2 + iMCUAddressLength

            ' A fresh list on every parse, so a repeated parse replaces the earlier entries
            ' instead of appending to them.
            SupportedProductInfoList = New List(Of clsProductInfoTableEntry)
            For iProductEntry As Integer = 0 To iEntry - 1
                Dim iNextProductInfoTableEntryPointer As Integer
                ' Each entry is 2 + 2 + pointer width bytes long. For example, with 4-byte
                ' pointers, entry 2 starts 16 bytes after the table address.
                iNextProductInfoTableEntryPointer = iSupportedProductsPointer + iProductEntry * iNextProductPointerOffsetValue

                ' Entries are added in table order. An exception in any entry aborts the whole
                ' parse.
                SupportedProductInfoList.Add(getProductTypeInfoTableEntry(iNextProductInfoTableEntryPointer, iMCUAddressLength, _
                                                                          bBigEndian))
            Next

            parseAppHeaderInfo = True

        Catch ex As Exception
            ' Properties assigned before the failing step keep their new values; nothing is rolled
            ' back.
            parseAppHeaderInfo = False
        End Try

    End Function


    ''' <summary>
    ''' Decodes one table entry. Bytes +0 and +1 hold ProductType: the low byte, then the high
    ''' nibble in the low 4 bits of byte +1. Bytes +2 and +3 hold the minimum and maximum hardware
    ''' revisions, and +4 holds a product-name pointer of iPointerLength bytes.
    ''' </summary>
    Private Function getProductTypeInfoTableEntry(ByVal iActualTableEntryPointer As Integer, _
                                                  ByVal iPointerLength As Integer, _
                                                  ByVal bBigEndian As Boolean) As clsProductInfoTableEntry

        ' Assigning the function name gives a new entry that is filled field by field and returned
        ' at End Function.
        getProductTypeInfoTableEntry = New clsProductInfoTableEntry()

        'Convert address into Little Endian
        iActualTableEntryPointer = ((iActualTableEntryPointer - FlashData.AdressOffset) Mod FlashData.StartAddressModulo)

        'Pointer that contains the address of the corresponding
        'Product Name(BCU-MK07140)
        Dim iActualProductName As Integer
        ' The name pointer is read after the entry address has been converted to an index. The
        ' pointer is itself a flash address and needs the same conversion.
        iActualProductName = ClsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                    iActualTableEntryPointer + 2 + 2, iPointerLength, bBigEndian, False)

        'Convert address into Little Endian
        iActualProductName = ((iActualProductName - FlashData.AdressOffset) Mod FlashData.StartAddressModulo)

        'Big endian / little endian structure 0x0006'7002 (UInt32)
        getProductTypeInfoTableEntry.ProductType = (((FlashImageData(iActualTableEntryPointer + 1) And &HF) << 8) + FlashImageData(iActualTableEntryPointer))
        ' Single-byte reads, so bBigEndian has no effect here. ProductType above ignores it as
        ' well. For example, bytes 0x34, 0x12 give ProductType 0x234.
        getProductTypeInfoTableEntry.MinKnownHWRev = ClsFlashToolTools.ConvertByteArray2Int(FlashImageData, iActualTableEntryPointer + 2, 1, bBigEndian, False)
        getProductTypeInfoTableEntry.MaxKnownHWRev = ClsFlashToolTools.ConvertByteArray2Int(FlashImageData, iActualTableEntryPointer + 2 + 1, 1, bBigEndian, False)

        'Convert Product Name into Little Endian
        getProductTypeInfoTableEntry.ProductName = getName(iActualProductName, 32)

    End Function


    ''' <summary>
    ''' Builds a tab-aligned, multi-line report of the parsed fields, which is meant to be called
    ''' after parseAppHeaderInfo.
    ''' </summary>
    Public Overrides Function ToString() As String

        Dim SBuilder As New Text.StringBuilder

        ' If any line throws, for example when SupportedProductInfoList is Nothing because no
        ' parse has run, the text built so far is kept and a closing note is appended.
        Try

            SBuilder.AppendLine("AppHeader:" & vbTab & vbTab & AppInfoID.ToString)
            SBuilder.AppendLine("Device:" & vbTab & vbTab & vbTab & DeviceOrFirmwareName)
            SBuilder.AppendLine("ProductLine:" & vbTab & vbTab & ProductLine.ToString)
            SBuilder.AppendLine("FirmwareType:" & vbTab & vbTab & FirmwareType.ToString)
            SBuilder.AppendLine("BuildType:" & vbTab & vbTab & BuildType.ToString)
            SBuilder.AppendLine("")
            SBuilder.AppendLine("AppVersion:" & vbTab & vbTab & AppVersion3String)
            SBuilder.AppendLine("AppVersion/SecretPatchLvl:" & vbTab & AppVersionWSecretPatchLevelString)
            SBuilder.AppendLine("ConfigVersion:" & vbTab & vbTab & ConfigVersionString)
            SBuilder.AppendLine("OSVersion:" & vbTab & vbTab & OSVersionString)
            SBuilder.AppendLine("DiagVersion:" & vbTab & vbTab & DiagVersionString)
            SBuilder.AppendLine("CASVersion:" & vbTab & vbTab & CASVersionString)
            SBuilder.AppendLine("LDPVersion:" & vbTab & vbTab & LDPVersionString)
            SBuilder.AppendLine("")
            SBuilder.AppendLine("Build date:" & vbTab & vbTab & BuildDateString)
            SBuilder.AppendLine("Build time:" & vbTab & vbTab & BuildTimeString)
            SBuilder.AppendLine("")
            SBuilder.AppendLine("Param. Runtime Loc.:" & vbTab & ParameterRuntimeLocation.ToString)
            SBuilder.AppendLine("Ext. Oscillator:" & vbTab & vbTab & ExternalOscillatorUsed.ToString)
            SBuilder.AppendLine("Default PS incl.:" & vbTab & vbTab & DefaultParameterSetIncluded.ToString)
            SBuilder.AppendLine("")
            SBuilder.AppendLine("MCUType:" & vbTab & vbTab & MCUType.ToString)
            SBuilder.AppendLine("MCUGroup:" & vbTab & vbTab & MCUGroup.ToString)
            SBuilder.AppendLine("MCUModel:" & vbTab & vbTab & MCUModel.ToString)
            SBuilder.AppendLine("MCUCoreFrequ.:" & vbTab & vbTab & MCUCoreFrequency.ToString)
            SBuilder.AppendLine("")
            ' Motor channel and motor group counts are not set by this parser; they are shown as
            ' the base class supplies them.
            SBuilder.AppendLine("MotorChannels:" & vbTab & vbTab & NumberMotorChannels.ToString)
            SBuilder.AppendLine("PWMChannels:" & vbTab & vbTab & NumberPWMChannels.ToString)
            SBuilder.AppendLine("MFChannels:" & vbTab & vbTab & NumberMFChannels.ToString)
            SBuilder.AppendLine("MotorGroups:" & vbTab & vbTab & NumberMotorGroups.ToString)
            SBuilder.AppendLine("PWMGroups:" & vbTab & vbTab & NumberPWMGroups.ToString)
            SBuilder.AppendLine("MFGroups:" & vbTab & vbTab & NumberMFGroups.ToString)
            SBuilder.AppendLine("MemoPositions:" & vbTab & vbTab & NumberMemoPositions.ToString)
            SBuilder.AppendLine("")
            SBuilder.AppendLine("Supported Products:")
            ' One line per product: name, type, and the revision range from the entry.
            For Each oProduct As clsProductInfoTableEntry In SupportedProductInfoList
                SBuilder.AppendLine(oProduct.ProductName.ToString & "/" & oProduct.ProductType.ToString & "   Supported HW Rev. " & oProduct.MinKnownHWRev.ToString & " up to Rev. " & oProduct.MaxKnownHWRev.ToString)
            Next

        Catch ex As Exception
            ' Marks where the report stopped, instead of letting the exception propagate.
            SBuilder.AppendLine("No further info available!")
        End Try

        ' Returns whatever was built, including any partial report.
        Return SBuilder.ToString

    End Function


End Class ' Public Class clsAppInfoHeaderRev3
