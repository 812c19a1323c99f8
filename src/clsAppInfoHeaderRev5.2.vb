' Decodes the revision 5 application info header of a flash image into the properties inherited
' from clsAppInfoHeaderAbstract, and renders them as a tab-aligned text report. parseAppHeaderInfo
' walks a chain of offsets: the MCU model picks the pointer width, the application record pointer
' gives the start of the version fields, and later blocks are found either by adding field lengths
' or by following pointers stored in the image. Every pointer read from the image is turned into
' an index into FlashImageData by subtracting FlashData.AdressOffset and taking the remainder by
' FlashData.StartAddressModulo. getProductTypeInfoTableEntry decodes one supported-product record
' for the nested loop. ToString reads only the properties that parsing filled in, so it is
' meaningful only after a successful parse.
Imports Garrovik.FlashTool.IAppInfoHeader

Public Class clsAppInfoHeaderRev5
    Inherits clsAppInfoHeaderAbstract

    ''' <summary>
    ''' Number of bytes skipped between the MCU model field and the application record pointer.
    ''' </summary>
    Protected Const C_UNUSED_BYTES_LENGTH As Integer = 1
    ''' <summary>
    ''' Width of the product type in bits: the low nibble of an entry's second byte plus the whole
    ''' first byte, as assembled in getProductTypeInfoTableEntry.
    ''' </summary>
    Protected Const C_PRODUCTTYPE_BITLENGTH As Integer = 12
    ''' <summary>
    ''' The minimum and maximum known hardware revisions are one byte each, so a product entry's
    ''' name pointer starts at offset 2 + 2 * 1 = 4.
    ''' </summary>
    Protected Const C_MINMAXKNOWNHWREVISION_LENGTH As Integer = 1


    ''' <summary>
    ''' Both constructors only forward to the base class; the second one also passes a target
    ''' platform along with the image data and the byte order.
    ''' </summary>
    Public Sub New(ByRef oFlashData As clsFlashAppHeaderInfo, ByVal oEndianess As enEndian)
        MyBase.New(oFlashData, oEndianess)
    End Sub

    Public Sub New(ByRef oFlashData As clsFlashAppHeaderInfo, ByVal oTargetPlatform As enTargetPlatformType, oEndianess As enEndian)
        MyBase.New(oFlashData, oTargetPlatform, oEndianess)
    End Sub

#Region "Implement Properties"

    ''' <summary>
    ''' Identifies this parser as revision 5; ToString prints the value on its first line.
    ''' </summary>
    Public Overrides ReadOnly Property AppInfoID As enAPPINFO_ID
        Get
            Return enAPPINFO_ID.Rev5
        End Get
    End Property

#End Region

#Region "Implement Methods"

    ''' <summary>
    ''' Returns True when every field was read, and False when the MCU type is not in the table
    ''' below or any read throws. Fields are read in image order, because most offsets are built
    ''' from the offset and length of the field before them. Properties assigned before a failure
    ''' keep the values they were given.
    ''' </summary>
    Friend Overrides Function parseAppHeaderInfo() As Boolean

        Dim bRetVal As Boolean = True

        Try

            '--------------------------------------------------------------
            Dim pointerLength As Integer = 0
            Dim iReservedBytes As Integer = 0

            Static dEasterDate As Date = New Date

            ' Every multi-byte read below receives this flag. MCUModel and the product type are
            ' the exceptions, because they are assembled from single bytes in a fixed order.
            Dim bBigEndian As Boolean = (Endian = enEndian.BigEndian)

            ' Two bytes directly after the magic number and the record version, combined high byte
            ' first whatever Endian says; for example, bytes 0x12, 0x34 give 0x1234.
            MCUModel = (CInt(FlashImageData(AppHeaderByteArrayAddress + MagicNumberLength + CurrentRecordVersionLength)) << 8) + _
                       (FlashImageData(AppHeaderByteArrayAddress + MagicNumberLength + CurrentRecordVersionLength + 1))

            '--------------------------------------------------------------
            'Overrides some properties of parent class to set known parameter lengths correctly.
            Select Case Me.MCUType

                ' Pointer width drives every pointer read and alignment below. iReservedBytes adds
                ' a padding byte after the OS type field, and only the 4-byte-pointer targets set
                ' it.
                Case enMCUType.RENESAS_R8C_TINY
                    pointerLength = 2
                    iReservedBytes = 0

                Case enMCUType.STM32F10X
                    pointerLength = 4
                    iReservedBytes = 1

                Case enMCUType.STM8
                    pointerLength = 2
                    iReservedBytes = 0

                Case enMCUType.SPANSION_CYPRESS_FM4
                    pointerLength = 4
                    iReservedBytes = 1

                Case enMCUType.SPANSION_CYPRESS_FM3
                    pointerLength = 4
                    iReservedBytes = 1

                Case enMCUType.NRF51
                    pointerLength = 4
                    iReservedBytes = 1

                ' An unknown or unlisted MCU type returns False before any version field is
                ' touched.
                Case enMCUType.UNKNOWN
                    Return False

                Case Else
                    Return False

            End Select

            '--------------------------------------------------------------
            'Set start address (as it may differ on different MCUs).
            Dim iAddress As Integer = 0

            ' Reads the pointer to the application record. It sits after the magic number, the
            ' record version, the MCU model and one unused byte, and its width depends on the MCU
            ' type.
            iAddress = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                              AppHeaderByteArrayAddress + MagicNumberLength + CurrentRecordVersionLength + MCUModelLength + C_UNUSED_BYTES_LENGTH, _
                                                              pointerLength, _
                                                              bBigEndian, _
                                                              False)
            ' Maps the MCU address to an index into FlashImageData. For example, with an offset of
            ' 0x08000000 and a modulo of 0x100000, the address 0x08001234 becomes 0x1234. VB's Mod
            ' keeps the sign, so an address below the offset gives a negative index, whose later
            ' read throws and makes the method return False.
            iAddress = (iAddress - FlashData.AdressOffset) Mod FlashData.StartAddressModulo 'Do not alter value for RAM access

            '--------------------------------------------------------------
            Dim i4ApplicationVersion As Integer
            Dim i4DiagVersion As Integer
            Dim i4OSType As Integer
            Dim i4OSVersion As Integer
            Dim i4ConfigVersion As Integer
            Dim i4FactoryParameterVersion As Integer
            Dim i4AdaptiveParameterVersion As Integer
            Dim i4CASType As Integer
            Dim i4CASVersion As Integer
            Dim i4LDPType As Integer
            Dim i4LDPVersion As Integer
            Dim i4SupportedProductInfoTableOffset As Integer

            ' The application version starts the record and is read as 4 bytes.
            i4ApplicationVersion = iAddress
            AppVersion = getVersion(i4ApplicationVersion, _
                                    bBigEndian, _
                                    4, _
                                    "")

            ' The diagnostic version starts 6 bytes after the application version, so two bytes
            ' follow the 4-byte application version before it.
            i4DiagVersion = i4ApplicationVersion + 6
            DiagVersion = getVersion(i4DiagVersion, _
                                     bBigEndian, _
                                     C_DIAG_VERSION_LENGTH, _
                                     "")

            ' Each Type or Version offset from here on is the previous field's offset plus that
            ' field's length constant.
            i4OSType = i4DiagVersion + C_DIAG_VERSION_LENGTH
            OSType = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                            i4OSType, _
                                                            C_OS_TYPE_LENGTH, _
                                                            bBigEndian, _
                                                            False)

            ' The OS version follows the OS type, plus the padding byte on 4-byte-pointer MCUs.
            ' For example, on STM32F10X the OS type at offset X puts the OS version at X +
            ' C_OS_TYPE_LENGTH + 1.
            i4OSVersion = i4OSType + C_OS_TYPE_LENGTH + iReservedBytes
            OSVersion = getVersion(i4OSVersion, _
                                   bBigEndian, _
                                   3, _
                                   "")

            ' The OS, config, factory and adaptive parameter versions are each read as 3 bytes but
            ' spaced 4 bytes apart.
            i4ConfigVersion = i4OSVersion + 4
            ConfigVersion = getVersion(i4ConfigVersion, _
                                       bBigEndian, _
                                       3, _
                                       "")

            i4FactoryParameterVersion = i4ConfigVersion + 4
            FactoryParameterVersion = getVersion(i4FactoryParameterVersion, _
                                                 bBigEndian, _
                                                 3, _
                                                 "")

            i4AdaptiveParameterVersion = i4FactoryParameterVersion + 4
            AdaptiveParameterVersion = getVersion(i4AdaptiveParameterVersion, _
                                                  bBigEndian, _
                                                  3, _
                                                  "")

            ' The CAS type comes right after the 4-byte slot of the adaptive parameter version;
            ' from here on, offsets again advance by the length constants alone.
            i4CASType = i4AdaptiveParameterVersion + 4
            CASType = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                             i4CASType, _
                                                             C_CAS_TYPE_LENGTH, _
                                                             bBigEndian, _
                                                             False)

            i4CASVersion = i4CASType + C_CAS_TYPE_LENGTH
            CASVersion = getVersion(i4CASVersion, _
                                    bBigEndian, _
                                    C_CAS_VERSION_LENGTH, _
                                    "")

            i4LDPType = i4CASVersion + C_CAS_VERSION_LENGTH
            LDPType = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                             i4LDPType, _
                                                             C_LDT_TYPE_LENGTH, _
                                                             bBigEndian, _
                                                             False)

            i4LDPVersion = i4LDPType + C_LDT_TYPE_LENGTH
            LDPVersion = getVersion(i4LDPVersion, _
                                    bBigEndian, _
                                    C_LDT_VERSION_LENGTH, _
                                    "")

            i4SupportedProductInfoTableOffset = i4LDPVersion + C_LDT_VERSION_LENGTH
            ' Number of product-line entries in the supported-product table. A count of 0 leaves
            ' the list created below empty.
            Dim iNumberOfSupportedProductTypes As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                                                   i4SupportedProductInfoTableOffset, _
                                                                                                   C_NUMBER_OF_ENTRIES_FIELD_LENGTH, _
                                                                                                   bBigEndian, _
                                                                                                   False)

            '--------------------------------------------------------------
            Dim SupportedProductInfoTableItem1_Offset As Integer = 4 + pointerLength + C_NUMBER_OF_ENTRIES_FIELD_LENGTH + pointerLength
            ' Stride between pointer slots in the product-line and firmware-type arrays. The item
            ' stride above is used for product entries and, with 4-byte pointers, is 12 plus the
            ' count field length.
            Dim SupportedProductInfoTableEntrySize As Integer = 2 + pointerLength

            ' Three nested levels: product line, then firmware type, then supported product. A
            ' count of 0 at any level skips that level without touching the related
            ' properties. The products of all levels are collected in one list.
            Me.SupportedProductInfoList = New List(Of clsProductInfoTableEntry)
            ' Entry i of the product-line pointer array starts after the table's count field, at i
            ' * (2 + pointerLength) bytes. For 4-byte pointers that is 6 * i before alignment to
            ' the pointer length.
            For iSupportedProductConfig_Index As Integer = 0 To iNumberOfSupportedProductTypes - 1
                Dim i4ActualTableEntryPointer As Integer = clsFlashToolTools.getAlignedOffsetForByte(i4SupportedProductInfoTableOffset + C_NUMBER_OF_ENTRIES_FIELD_LENGTH + (iSupportedProductConfig_Index * SupportedProductInfoTableEntrySize), _
                                                                                                    pointerLength)

                Dim i4ProductlineAddress As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                                             i4ActualTableEntryPointer, _
                                                                                             pointerLength, _
                                                                                             bBigEndian, _
                                                                                             False)
                ' Converts the stored address of the product-line record to an image index, like
                ' every other pointer in this method.
                i4ProductlineAddress = (i4ProductlineAddress - FlashData.AdressOffset) Mod FlashData.StartAddressModulo

                ' The product-line record starts with a one-byte id. ProductLine is overwritten on
                ' each pass, so after the loop it holds the id of the last product line read.
                Me.ProductLine = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                      i4ProductlineAddress, _
                                                                      1, _
                                                                      bBigEndian, _
                                                                      False)

                ' The number of firmware types is read from the byte after the product-line id.
                Dim iNumberOfFirmwareProductTypes As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                                                     i4ProductlineAddress + 1, _
                                                                                                     C_NUMBER_OF_ENTRIES_FIELD_LENGTH, _
                                                                                                     bBigEndian, _
                                                                                                     False)

                For iFirmwareType_Index As Integer = 0 To iNumberOfFirmwareProductTypes - 1
                    ' The firmware-type pointer array starts 2 bytes into the product-line record,
                    ' after the id and the count.
                    Dim i4ActualFirmwarePointer As Integer = clsFlashToolTools.getAlignedOffsetForByte(i4ProductlineAddress + 2 + (iFirmwareType_Index * SupportedProductInfoTableEntrySize), _
                                                                                                       pointerLength)
                    Dim iFirmwareTypeAddress As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                                                i4ActualFirmwarePointer, _
                                                                                                pointerLength, _
                                                                                                bBigEndian, _
                                                                                                False)
                    iFirmwareTypeAddress = (iFirmwareTypeAddress - FlashData.AdressOffset) Mod FlashData.StartAddressModulo

                    ' As with ProductLine, FirmwareType ends up holding the id of the last
                    ' firmware-type record visited.
                    Me.FirmwareType = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                           iFirmwareTypeAddress, _
                                                                           1, _
                                                                           bBigEndian, _
                                                                           False)

                    ' The supported-product count is a single byte directly after the
                    ' firmware-type id.
                    Dim iNumberOfSupportedProducts As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                                                      iFirmwareTypeAddress + 1, _
                                                                                                      1, _
                                                                                                      bBigEndian, _
                                                                                                      False)

                    ' The pointer to the product array follows the id and count bytes, aligned to
                    ' the pointer length. The image holds the products themselves elsewhere and
                    ' points to them.
                    Dim SupportedProductEntryOffsetPointer As Integer = clsFlashToolTools.getAlignedOffsetForByte(iFirmwareTypeAddress + 1 + 1, _
                                                                                                                 pointerLength)
                    Dim i4SupportedProductsEntryOffset As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                                                          SupportedProductEntryOffsetPointer, _
                                                                                                          pointerLength, _
                                                                                                          bBigEndian, _
                                                                                                          False)
                    i4SupportedProductsEntryOffset = (i4SupportedProductsEntryOffset - FlashData.AdressOffset) Mod FlashData.StartAddressModulo

                    For iSupportedProduct_Index As Integer = 0 To iNumberOfSupportedProducts - 1
                        ' Product entry i lies i * SupportedProductInfoTableItem1_Offset bytes
                        ' past the converted array start, aligned to the pointer length before it
                        ' is decoded.
                        Dim i4ActualSupportedProductEntry As Integer = clsFlashToolTools.getAlignedOffsetForByte(i4SupportedProductsEntryOffset + (iSupportedProduct_Index * SupportedProductInfoTableItem1_Offset), _
                                                                                                                 pointerLength)

                        Me.SupportedProductInfoList.Add(getProductTypeInfoTableEntry(i4ActualSupportedProductEntry, pointerLength, bBigEndian))
                    Next

                Next
            Next

            ' The scalar fields start one pointer past the table's count field, aligned to the
            ' pointer length. They are positioned from the table header and not from the end of
            ' the nested data, which lives behind pointers.
            Dim MCUCoreFrequencyPointerLocation As Integer = clsFlashToolTools.getAlignedOffsetForByte(i4SupportedProductInfoTableOffset + C_NUMBER_OF_ENTRIES_FIELD_LENGTH + pointerLength, _
                                                                                                       pointerLength)

            ' From here through MaxNetworkNodes each field lies at the sum of all preceding field
            ' lengths. A new field inserted in the middle shifts every later offset, so each sum
            ' below must grow with it.
            MCUCoreFrequency = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                      MCUCoreFrequencyPointerLocation, _
                                                                      C_MCU_CORE_FREQUENCY_LENGTH, _
                                                                      bBigEndian, _
                                                                      False)
            BuildType = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                               MCUCoreFrequencyPointerLocation + C_MCU_CORE_FREQUENCY_LENGTH, _
                                                               C_BUILD_TYPE_LENGTH, _
                                                               bBigEndian, _
                                                               False)

            ParameterRuntimeLocation = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                              MCUCoreFrequencyPointerLocation + C_MCU_CORE_FREQUENCY_LENGTH + C_BUILD_TYPE_LENGTH, _
                                                                              C_PARAMETER_RUNTIME_LOCATION_FIELD_LENGTH, _
                                                                              bBigEndian, _
                                                                              False)

            ' This one-byte-or-wider field is turned into a Boolean: any nonzero value reads as
            ' True. The next field is handled the same way.
            ExternalOscillatorUsed = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                              MCUCoreFrequencyPointerLocation + C_MCU_CORE_FREQUENCY_LENGTH + C_BUILD_TYPE_LENGTH + C_PARAMETER_RUNTIME_LOCATION_FIELD_LENGTH, _
                                                                              C_EXTERNAL_OSCILLATOR_USED_LENGTH, _
                                                                              bBigEndian, _
                                                                              False) <> 0

            DefaultParameterSetIncluded = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                              MCUCoreFrequencyPointerLocation + C_MCU_CORE_FREQUENCY_LENGTH + C_BUILD_TYPE_LENGTH + C_PARAMETER_RUNTIME_LOCATION_FIELD_LENGTH + C_EXTERNAL_OSCILLATOR_USED_LENGTH, _
                                                                              C_DEFAULT_PARAMETER_SET_INCLUDED_FIELD_LENGTH, _
                                                                              bBigEndian, _
                                                                              False) <> 0

            NumberMemoPositions = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                              MCUCoreFrequencyPointerLocation + C_MCU_CORE_FREQUENCY_LENGTH + C_BUILD_TYPE_LENGTH + C_PARAMETER_RUNTIME_LOCATION_FIELD_LENGTH + C_EXTERNAL_OSCILLATOR_USED_LENGTH + C_DEFAULT_PARAMETER_SET_INCLUDED_FIELD_LENGTH, _
                                                              C_NUMBER_OF_MEMO_POSITIONS_FIELD_LENGTH, _
                                                              bBigEndian, _
                                                              False)
            NumberMFChannels = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                              MCUCoreFrequencyPointerLocation + C_MCU_CORE_FREQUENCY_LENGTH + C_BUILD_TYPE_LENGTH + C_PARAMETER_RUNTIME_LOCATION_FIELD_LENGTH + C_EXTERNAL_OSCILLATOR_USED_LENGTH + C_DEFAULT_PARAMETER_SET_INCLUDED_FIELD_LENGTH + C_NUMBER_OF_MEMO_POSITIONS_FIELD_LENGTH, _
                                                              C_NUMBER_OF_MONITORED_FREQUENCY_CHANNELS_FIELD_LENGTH, _
                                                              bBigEndian, _
                                                              False)
            NumberPWMChannels = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                              MCUCoreFrequencyPointerLocation + C_MCU_CORE_FREQUENCY_LENGTH + C_BUILD_TYPE_LENGTH + C_PARAMETER_RUNTIME_LOCATION_FIELD_LENGTH + C_EXTERNAL_OSCILLATOR_USED_LENGTH + C_DEFAULT_PARAMETER_SET_INCLUDED_FIELD_LENGTH + C_NUMBER_OF_MEMO_POSITIONS_FIELD_LENGTH + C_NUMBER_OF_MONITORED_FREQUENCY_CHANNELS_FIELD_LENGTH, _
                                                              C_NUMBER_OF_PWM_CHANNELS_FIELD_LENGTH, _
                                                              bBigEndian, _
                                                              False)
            NumberMFGroups = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                              MCUCoreFrequencyPointerLocation + C_MCU_CORE_FREQUENCY_LENGTH + C_BUILD_TYPE_LENGTH + C_PARAMETER_RUNTIME_LOCATION_FIELD_LENGTH + C_EXTERNAL_OSCILLATOR_USED_LENGTH + C_DEFAULT_PARAMETER_SET_INCLUDED_FIELD_LENGTH + C_NUMBER_OF_MEMO_POSITIONS_FIELD_LENGTH + C_NUMBER_OF_MONITORED_FREQUENCY_CHANNELS_FIELD_LENGTH + C_NUMBER_OF_PWM_CHANNELS_FIELD_LENGTH, _
                                                              C_NUMBER_OF_MF_GROUPS_FIELD_LENGTH, _
                                                              bBigEndian, _
                                                              False)
            NumberPWMGroups = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                              MCUCoreFrequencyPointerLocation + C_MCU_CORE_FREQUENCY_LENGTH + C_BUILD_TYPE_LENGTH + C_PARAMETER_RUNTIME_LOCATION_FIELD_LENGTH + C_EXTERNAL_OSCILLATOR_USED_LENGTH + C_DEFAULT_PARAMETER_SET_INCLUDED_FIELD_LENGTH + C_NUMBER_OF_MEMO_POSITIONS_FIELD_LENGTH + C_NUMBER_OF_MONITORED_FREQUENCY_CHANNELS_FIELD_LENGTH + C_NUMBER_OF_PWM_CHANNELS_FIELD_LENGTH + C_NUMBER_OF_MF_GROUPS_FIELD_LENGTH, _
                                                              C_NUMBER_OF_PWM_GROUPS_FIELD_LENGTH, _
                                                              bBigEndian, _
                                                              False)
            MaxNetworkNodes = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                              MCUCoreFrequencyPointerLocation + C_MCU_CORE_FREQUENCY_LENGTH + C_BUILD_TYPE_LENGTH + C_PARAMETER_RUNTIME_LOCATION_FIELD_LENGTH + C_EXTERNAL_OSCILLATOR_USED_LENGTH + C_DEFAULT_PARAMETER_SET_INCLUDED_FIELD_LENGTH + C_NUMBER_OF_MEMO_POSITIONS_FIELD_LENGTH + C_NUMBER_OF_MONITORED_FREQUENCY_CHANNELS_FIELD_LENGTH + C_NUMBER_OF_PWM_CHANNELS_FIELD_LENGTH + C_NUMBER_OF_MF_GROUPS_FIELD_LENGTH + C_NUMBER_OF_PWM_GROUPS_FIELD_LENGTH, _
                                                              C_MAX_NODES_SUPPORTED_LENGTH, _
                                                              bBigEndian, _
                                                              False)
            ' The baud rate is aligned to 4 bytes whatever the pointer length is, so
            ' 2-byte-pointer targets may have padding before it.
            MaxNetworkBaudrate = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                              clsFlashToolTools.getAlignedOffsetForByte(MCUCoreFrequencyPointerLocation + C_MCU_CORE_FREQUENCY_LENGTH + C_BUILD_TYPE_LENGTH + C_PARAMETER_RUNTIME_LOCATION_FIELD_LENGTH + C_EXTERNAL_OSCILLATOR_USED_LENGTH + C_DEFAULT_PARAMETER_SET_INCLUDED_FIELD_LENGTH + C_NUMBER_OF_MEMO_POSITIONS_FIELD_LENGTH + C_NUMBER_OF_MONITORED_FREQUENCY_CHANNELS_FIELD_LENGTH + C_NUMBER_OF_PWM_CHANNELS_FIELD_LENGTH + C_NUMBER_OF_MF_GROUPS_FIELD_LENGTH + C_NUMBER_OF_PWM_GROUPS_FIELD_LENGTH + C_MAX_NODES_SUPPORTED_LENGTH, _
                                                                            4), _
                                                              C_MAX_NETWORK_BAUDRATE_LENGTH, _
                                                              bBigEndian, _
                                                              False)

            ' The product-name pointer follows the baud rate. The build date, build time and
            ' SVNURL pointers follow it in consecutive pointer-sized slots, at 1, 2 and 3 times
            ' pointerLength.
            Dim The1stProductNameLocationAddressPointerLocation As Integer = clsFlashToolTools.getAlignedOffsetForByte(MCUCoreFrequencyPointerLocation + C_MCU_CORE_FREQUENCY_LENGTH + C_BUILD_TYPE_LENGTH + C_PARAMETER_RUNTIME_LOCATION_FIELD_LENGTH + C_EXTERNAL_OSCILLATOR_USED_LENGTH + C_DEFAULT_PARAMETER_SET_INCLUDED_FIELD_LENGTH + C_NUMBER_OF_MEMO_POSITIONS_FIELD_LENGTH + C_NUMBER_OF_MONITORED_FREQUENCY_CHANNELS_FIELD_LENGTH + C_NUMBER_OF_PWM_CHANNELS_FIELD_LENGTH + C_NUMBER_OF_MF_GROUPS_FIELD_LENGTH + C_NUMBER_OF_PWM_GROUPS_FIELD_LENGTH + C_MAX_NODES_SUPPORTED_LENGTH, _
                                                                                          4) + C_MAX_NETWORK_BAUDRATE_LENGTH
            Dim The1stProductNameLocation As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                                             The1stProductNameLocationAddressPointerLocation, _
                                                                                             pointerLength, _
                                                                                             bBigEndian, _
                                                                                             False)
            The1stProductNameLocation = (The1stProductNameLocation - FlashData.AdressOffset) Mod FlashData.StartAddressModulo

            ' The device or firmware name is read with a limit of 32 bytes, the same limit used
            ' for product names.
            DeviceOrFirmwareName = getName(The1stProductNameLocation, 32)

            Dim BuildDateLocationPointerLocation As Integer = The1stProductNameLocationAddressPointerLocation + (pointerLength * 1)
            Dim BuildDateLocation As Integer = 0

            BuildDateLocation = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                       BuildDateLocationPointerLocation, _
                                                                       pointerLength, _
                                                                       bBigEndian, _
                                                                       False)
            BuildDateLocation = (BuildDateLocation - FlashData.AdressOffset) Mod FlashData.StartAddressModulo

            Dim BuildTimeLocationPointerLocation As Integer = The1stProductNameLocationAddressPointerLocation + (pointerLength * 2)
            Dim BuildTimeLocation As Integer = 0

            BuildTimeLocation = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                       BuildTimeLocationPointerLocation, _
                                                                       pointerLength, _
                                                                       bBigEndian, _
                                                                       False)
            BuildTimeLocation = (BuildTimeLocation - FlashData.AdressOffset) Mod FlashData.StartAddressModulo

            ' The date and time are decoded only after both of their pointers have been converted
            ' to image indices.
            BuildDateString = getBuildDate(BuildDateLocation)
            BuildTimeString = getBuildTime(BuildTimeLocation)

            Dim SVNURLPointerLocation As Integer = The1stProductNameLocationAddressPointerLocation + (pointerLength * 3)
            Dim SVNURLLocation As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                                   SVNURLPointerLocation, _
                                                                                   pointerLength, _
                                                                                   bBigEndian, _
                                                                                   False)
            SVNURLLocation = (SVNURLLocation - FlashData.AdressOffset) Mod FlashData.StartAddressModulo

            ' The URL string is read with a limit of 255 bytes, the same limit used for the
            ' developer strings below.
            SVNURL = getStringFromByteArray(SVNURLLocation, 255)

            ' The revision number sits directly after the URL pointer slot and is not aligned.
            SVNBaseRevision = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                     SVNURLPointerLocation + pointerLength, _
                                                                     C_SVN_REVISION_LENGTH, _
                                                                     bBigEndian, _
                                                                     False)

            ' The pointer to the developer-check structure follows the revision, aligned to the
            ' pointer length.
            Dim iDevCheckInfoPointerLocation As Integer = clsFlashToolTools.getAlignedOffsetForByte(SVNURLPointerLocation + pointerLength + C_SVN_REVISION_LENGTH, _
                                                                                                    pointerLength)

            ' Any failure inside this block only blanks the developer fields and empties the file
            ' list. It does not reach the outer catch, so the header still counts as parsed.
            Try
                Dim iPointer_DevCheckInfoStruct As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                                                    iDevCheckInfoPointerLocation, _
                                                                                                    pointerLength, _
                                                                                                    bBigEndian, _
                                                                                                    False)

                ' A stored pointer of 0 means the image carries no developer-check structure; the
                ' Else branch sets the same empty values as the catch.
                If iPointer_DevCheckInfoStruct <> 0 Then

                    iPointer_DevCheckInfoStruct = (iPointer_DevCheckInfoStruct - FlashData.AdressOffset) Mod FlashData.StartAddressModulo

                    ' The structure holds three pointer slots: user name, computer name and
                    ' project root, in that order. The changed-file count follows them, and after
                    ' it an aligned pointer to an array of string pointers.
                    Dim iUserName_Pointer As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                                              iPointer_DevCheckInfoStruct, _
                                                                                              pointerLength, _
                                                                                              bBigEndian, _
                                                                                              False)
                    iUserName_Pointer = (iUserName_Pointer - FlashData.AdressOffset) Mod FlashData.StartAddressModulo
                    UserName = getStringFromByteArray(iUserName_Pointer, 255)

                    Dim iComputerName_Pointer As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                                                  iPointer_DevCheckInfoStruct + pointerLength, _
                                                                                                  pointerLength, _
                                                                                                  bBigEndian, _
                                                                                                  False)
                    iComputerName_Pointer = (iComputerName_Pointer - FlashData.AdressOffset) Mod FlashData.StartAddressModulo
                    ComputerName = getStringFromByteArray(iComputerName_Pointer, 255)

                    Dim iProjectRoot_Pointer As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                                                 iPointer_DevCheckInfoStruct + (2 * pointerLength), _
                                                                                                 pointerLength, _
                                                                                                 bBigEndian, _
                                                                                                 False)
                    iProjectRoot_Pointer = (iProjectRoot_Pointer - FlashData.AdressOffset) Mod FlashData.StartAddressModulo
                    ProjectRoot = getStringFromByteArray(iProjectRoot_Pointer, 255)

                    ' A count of 0 or less makes the loop below run no times, leaving an empty
                    ' list.
                    NumberOfChangedFiles = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                                  iPointer_DevCheckInfoStruct + (3 * pointerLength), _
                                                                                  C_NUMBER_OF_CHANGED_FILES_LENGTH, _
                                                                                  bBigEndian, _
                                                                                  False)

                    Dim iNumberOfChangedFilesList_Pointer As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                                                              clsFlashToolTools.getAlignedOffsetForByte(iPointer_DevCheckInfoStruct + (3 * pointerLength) + C_NUMBER_OF_CHANGED_FILES_LENGTH, pointerLength), _
                                                                                                              pointerLength, _
                                                                                                              bBigEndian, _
                                                                                                              False)
                    iNumberOfChangedFilesList_Pointer = (iNumberOfChangedFilesList_Pointer - FlashData.AdressOffset) Mod FlashData.StartAddressModulo

                    ListOfChangedFiles = New List(Of String)

                    Dim sTmpChangedFileString As String
                    For iChangedFile As Integer = 0 To NumberOfChangedFiles - 1

                        ' Slot i of the changed-file pointer array is i * pointerLength bytes from
                        ' its start, and each slot holds the address of one string.
                        Dim iChangedFileActualPointer As Integer = clsFlashToolTools.getAlignedOffsetForByte(iNumberOfChangedFilesList_Pointer + (pointerLength * iChangedFile), _
                                                                                                             pointerLength)

                        Dim i4DefinedAddress As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                                                 iChangedFileActualPointer, _
                                                                                                 pointerLength, _
                                                                                                 bBigEndian, _
                                                                                                 False)
                        i4DefinedAddress = (i4DefinedAddress - FlashData.AdressOffset) Mod FlashData.StartAddressModulo
                        sTmpChangedFileString = getStringFromByteArray(i4DefinedAddress, 255)
                        ListOfChangedFiles.Add(sTmpChangedFileString)

                    Next

                Else
                    UserName = ""
                    ComputerName = ""
                    ProjectRoot = ""

                    NumberOfChangedFiles = 0
                    ListOfChangedFiles = New List(Of String)
                End If
            Catch ex As Exception
                UserName = ""
                ComputerName = ""
                ProjectRoot = ""

                NumberOfChangedFiles = 0
                ListOfChangedFiles = New List(Of String)
            End Try

            '--------------------------------------------------------------
        Catch ex As Exception
            ' Any exception in the main parse, such as an index beyond FlashImageData from a bad
            ' pointer, turns into a False result instead of propagating.
            bRetVal = False
        End Try

        Return bRetVal

    End Function
    ''' <summary>
    ''' Decodes one supported-product record. Its layout is a 2-byte product type, a one-byte
    ''' minimum and a one-byte maximum hardware revision, then a pointer to the product name at
    ''' offset 4.
    ''' </summary>
    Private Function getProductTypeInfoTableEntry(ByVal iActualTableEntryPointer As Integer, ByVal iPointerLength As Integer, ByVal bBigEndian As Boolean) As clsProductInfoTableEntry
        Dim oReturn As New clsProductInfoTableEntry

        ' The caller already passes an image index, so no offset is subtracted here. The Mod
        ' leaves indices smaller than the modulo unchanged.
        iActualTableEntryPointer = iActualTableEntryPointer Mod FlashData.StartAddressModulo
        '--------------------------------------------
        Dim iProductNameOffset As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iActualTableEntryPointer + 2 + 2 * C_MINMAXKNOWNHWREVISION_LENGTH, iPointerLength, bBigEndian, False)
        iProductNameOffset = (iProductNameOffset - FlashData.AdressOffset) Mod FlashData.StartAddressModulo


        ' The product type is 12 bits in a fixed low-byte-first order, ignoring bBigEndian. For
        ' example, bytes 0x34, 0xA2 give (0x2 << 8) + 0x34 = 0x234 = 564; the upper nibble 0xA is
        ' dropped.
        oReturn.ProductType = ((FlashImageData(iActualTableEntryPointer + 1) And &HF) << 8) + _
                                (FlashImageData(iActualTableEntryPointer + 0))

        oReturn.MinKnownHWRev = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                       iActualTableEntryPointer + 2, _
                                                                       C_MINMAXKNOWNHWREVISION_LENGTH, _
                                                                       bBigEndian, _
                                                                       False)
        oReturn.MaxKnownHWRev = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                       iActualTableEntryPointer + 2 + C_MINMAXKNOWNHWREVISION_LENGTH, _
                                                                       C_MINMAXKNOWNHWREVISION_LENGTH, _
                                                                       bBigEndian, _
                                                                       False)

        oReturn.ProductName = getName(iProductNameOffset, 32)

        Return oReturn
    End Function

    ''' <summary>
    ''' Builds a multi-line report with tab-aligned labels. If any property access throws, the text
    ''' built so far is returned with a closing notice line.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim oSB As New System.Text.StringBuilder

        Try
            oSB.AppendLine("AppHeader:" & vbTab & vbTab & AppInfoID.ToString)
            oSB.AppendLine("Device:" & vbTab & vbTab & vbTab & DeviceOrFirmwareName)
            oSB.AppendLine("ProductLine:" & vbTab & vbTab & ProductLine.ToString)
            oSB.AppendLine("FirmwareType:" & vbTab & vbTab & FirmwareType.ToString)
            oSB.AppendLine("BuildType:" & vbTab & vbTab & BuildType.ToString)
            oSB.AppendLine("")

            oSB.AppendLine("AppVersion:" & vbTab & vbTab & AppVersion4String)
            oSB.AppendLine("ConfigVersion:" & vbTab & vbTab & ConfigVersionString)
            oSB.AppendLine("FactoryParameterVersion:" & vbTab & FactoryParameterVersionString)
            oSB.AppendLine("AdaptiveParameterVersion:" & vbTab & AdaptiveParameterVersionString)
            oSB.AppendLine("OSType:" & vbTab & vbTab & vbTab & OSType.ToString)
            oSB.AppendLine("OSVersion:" & vbTab & vbTab & OSVersionString)
            oSB.AppendLine("DiagVersion:" & vbTab & vbTab & DiagVersionString)
            oSB.AppendLine("CASType:" & vbTab & vbTab & CASType.ToString)
            oSB.AppendLine("CASVersion:" & vbTab & vbTab & CASVersionString)
            oSB.AppendLine("LDPType:" & vbTab & vbTab & LDPType)
            oSB.AppendLine("LDPVersion:" & vbTab & vbTab & LDPVersionString)
            oSB.AppendLine("")

            oSB.AppendLine("Build date:" & vbTab & vbTab & BuildDateString)
            oSB.AppendLine("Build time:" & vbTab & vbTab & BuildTimeString)
            oSB.AppendLine("")
            oSB.AppendLine("Param. Runtime Loc.:" & vbTab & ParameterRuntimeLocation.ToString)
            oSB.AppendLine("Ext. Oscillator:" & vbTab & vbTab & ExternalOscillatorUsed.ToString)
            oSB.AppendLine("Default PS incl.:" & vbTab & vbTab & DefaultParameterSetIncluded.ToString)

            oSB.AppendLine("")

            oSB.AppendLine("MCUType:" & vbTab & vbTab & MCUType.ToString)
            oSB.AppendLine("MCUGroup:" & vbTab & vbTab & MCUGroup.ToString)
            oSB.AppendLine("MCUModel:" & vbTab & vbTab & MCUModel.ToString)
            oSB.AppendLine("MCUCoreFrequ.:" & vbTab & vbTab & MCUCoreFrequency.ToString)
            oSB.AppendLine("")
            oSB.AppendLine("MotorChannels:" & vbTab & vbTab & NumberMotorChannels.ToString)
            oSB.AppendLine("PWMChannels:" & vbTab & vbTab & NumberPWMChannels.ToString)
            oSB.AppendLine("MFChannels:" & vbTab & vbTab & NumberMFChannels.ToString)
            oSB.AppendLine("MotorGroups:" & vbTab & vbTab & NumberMotorGroups.ToString)
            oSB.AppendLine("PWMGroups:" & vbTab & vbTab & NumberPWMGroups.ToString)
            oSB.AppendLine("MFGroups:" & vbTab & vbTab & NumberMFGroups.ToString)
            oSB.AppendLine("MemoPositions:" & vbTab & vbTab & NumberMemoPositions.ToString)
            oSB.AppendLine("")
            oSB.AppendLine("MaxNetworkNodes:" & vbTab & vbTab & MaxNetworkNodes.ToString)
            oSB.AppendLine("MaxNetworkBaudrate:" & vbTab & MaxNetworkBaudrate.ToString)
            oSB.AppendLine("")
            oSB.AppendLine("Supported Products:")
            ' Each product prints as name/type followed by its supported hardware revision range.
            For Each oProductInfoItem As clsProductInfoTableEntry In SupportedProductInfoList
                oSB.AppendLine(oProductInfoItem.ProductName.ToString & "/" & oProductInfoItem.ProductType.ToString & "   Supported HW Rev. " & oProductInfoItem.MinKnownHWRev.ToString & " up to Rev. " & oProductInfoItem.MaxKnownHWRev.ToString)
            Next
            oSB.AppendLine("")
            oSB.AppendLine("SVNBaseRevision:" & vbTab & vbTab & SVNBaseRevision.ToString)
            oSB.AppendLine("SVN URL:" & vbTab & vbTab & SVNURL.ToString)
            ' The developer section is printed only when at least one changed file was read;
            ' otherwise only the count line appears.
            If ListOfChangedFiles.Count > 0 Then
                oSB.AppendLine("UserName:" & vbTab & vbTab & UserName.ToString)
                oSB.AppendLine("ComputerName:" & vbTab & vbTab & ComputerName.ToString)
                oSB.AppendLine("ProjectRoot:" & vbTab & vbTab & ProjectRoot.ToString)
                oSB.AppendLine("No. of Changed Files:" & vbTab & NumberOfChangedFiles.ToString & getEasterEgg(NumberOfChangedFiles))
                ' Append rather than AppendLine keeps the first file on the label's line. The
                ' lambda then flips bAfterFirstFile so later files start with three tabs and line
                ' up under it.
                oSB.Append("List of Changed Files:")
                Dim bAfterFirstFile As Boolean = False
                ListOfChangedFiles.ForEach(Sub(s As String)
                                               oSB.AppendLine(IIf(bAfterFirstFile, vbTab & vbTab & vbTab, vbTab & "") & "☆" & vbTab & s)
                                               bAfterFirstFile = True
                                           End Sub)
            Else
                oSB.AppendLine("No. of Changed Files:" & vbTab & NumberOfChangedFiles.ToString)
            End If

        Catch ex As Exception
            oSB.AppendLine("No further info available!")
        End Try
        Return oSB.ToString
    End Function

    ''' <summary>
    ''' Returns a tab and an emoticon chosen by the count, but only when the current Windows user
    ''' name, lowercased, contains one of two fixed substrings; otherwise it returns an empty
    ''' string. The bands are 0 or less, 1, 2, 3 to 4, 5, 6 to 7, 8 to 9, 10 to 13, 14 to 15, and
    ''' above 15. Any exception also gives an empty string, so the report line is never lost.
    ''' </summary>
    Private Function getEasterEgg(iNumberofChangedFiles As Integer) As String
        Try
            If System.Environment.UserName.ToLower.Contains("asmith") Or System.Environment.UserName.ToLower.Contains("bjones") Then
                If iNumberofChangedFiles <= 0 Then
                    Return vbTab & "( ಠ_ರೃ )"
                ElseIf iNumberofChangedFiles <= 1 Then
                    Return vbTab & "( ٩๏̯͡๏۶ )"
                ElseIf iNumberofChangedFiles <= 2 Then
                    Return vbTab & "( ๏̯͡๏ )"
                ElseIf iNumberofChangedFiles <= 4 Then
                    Return vbTab & "*෴*"
                ElseIf iNumberofChangedFiles <= 5 Then
                    Return vbTab & "(  ⁀⊙﹏☉⁀ )"
                ElseIf iNumberofChangedFiles <= 7 Then
                    Return vbTab & "( ⊙.☉ )"
                ElseIf iNumberofChangedFiles <= 9 Then
                    Return vbTab & " ¯\_(ツ)_/¯ "
                ElseIf iNumberofChangedFiles <= 13 Then
                    Return vbTab & " \" & ChrW(&HFEFF) & " (•◡•) / "
                ElseIf iNumberofChangedFiles <= 15 Then
                    Return vbTab & "( ≧❂◡❂≦ )"
                Else
                    Return vbTab & "( ≧✯◡✯≦ )"
                End If
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

#End Region

End Class
