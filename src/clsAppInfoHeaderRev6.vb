''' <summary>
''' Decodes revision 6 of an application info header from a flash image into the inherited header
''' properties by following stored pointers from a fixed start record into nested tables. Parsing
''' starts after the magic number with the MCU model and one packed byte. That byte sets the pointer
''' width and the alignment used for later fields. A start address then leads to the versions and
''' component types, the supported-product tables, hardware and network limits, a block of string
''' and record pointers, version-control data, build user data, flash block allocation and the CRC
''' layouts. Pointers read from the image are shifted by the parser's AddressOffset and wrapped by
''' its StartAddressModulo before they index FlashImageData. getProductTypeInfoTableEntry decodes
''' one product table entry for the nested product loops, and ToString renders whatever the last
''' parse left in the properties.
''' </summary>
Public Class clsAppInfoHeaderRev6
    Inherits clsAppInfoHeaderAbstract

    ' Length definitions; lengths in byte
    Protected Const C_ALGNMENTPOINTERMODELALIGNMENTLIMIT_LENGTH = 1
    ''' <summary>
    ''' Twelve bits of the two product-type bytes carry the identifier; getProductTypeInfoTableEntry
    ''' masks the upper byte with &amp;HF to keep exactly these bits.
    ''' </summary>
    Protected Const C_PRODUCTTYPE_BITLENGTH = 12
    ''' <summary>
    ''' Min and max known HW revision take one byte each, so in a product table entry they sit at
    ''' offsets 2 and 3, and the name pointer starts at 2 + 2 * 1 = 4.
    ''' </summary>
    Protected Const C_MINMAXKNOWNHWREVISION_LENGTH = 1


    ''' <summary>
    ''' Hands the parser and byte order straight to the base class; the decoding itself happens
    ''' later in parseAppHeaderInfo.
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

    ''' <summary>
    ''' Fixed identifier for this header layout; ToString prints it on its first line.
    ''' </summary>
    Public Overrides ReadOnly Property AppInfoID() As enAPPINFO_ID
        Get
            Return enAPPINFO_ID.Rev6
        End Get
    End Property

    ''' <summary>
    ''' Reads the whole header from FlashImageData into the inherited properties and returns True,
    ''' or False once an exception escapes the inner handlers. Properties assigned before such a
    ''' failure keep their new values, so a False result can leave a partly updated header.
    ''' FlashImageData, AppHeaderByteArrayAddress and the parser's AddressOffset and
    ''' StartAddressModulo must be in place first, since every offset derives from them.
    ''' </summary>
    Friend Overrides Function parseAppHeaderInfo() As Boolean
        Try

            ' Width in bytes of each pointer stored in the image, 2 or 4, chosen from the pointer
            ' model below.
            Dim iRCPointerLength As Integer = 0
            ' Extra byte, 0 or 1, after the OS type byte when pointers are 4 bytes wide; it shifts
            ' every fixed offset from the OS version onward.
            Dim iAddressRegisterSize As Integer = 0

            Dim iSubBaseListPointerLenght As Integer = 0       '! Length of the subbase list pointer
            ' Stride between the pointer slots of the outer product-info list: a 2-byte prefix
            ' plus one pointer, so 4 or 6 bytes.
            Dim iAsyncAndSubBaseListPointerPadding As Integer = 0
            ' Size of one product table entry, including its trailing variants pointer; the layout
            ' note further down gives the numbers.
            Dim iListOfSupportedProductInfoTableEntryLength As Integer = 0

            ' This is the custom alignment that is specified to be used for ALL header fields
            Dim iAlignmentLimit As Integer = 0

            ' Selects the byte order for every ConvertByteArray2Int read below and for the order
            ' of the Git hash.
            Dim bBigEndian As Boolean = (Endian = IAppInfoHeader.enEndian.BigEndian)

            'Parse the structure info
            '------------------------
            Dim iStructUnalignedOffset As Integer
            ' Skips the magic number and one further byte, landing on the two MCU model bytes.
            iStructUnalignedOffset = AppHeaderByteArrayAddress + MagicNumberLength + 1

            'Parse the MCU model
            '-------------------
            MCUModel = CType((CInt(FlashImageData(iStructUnalignedOffset)) << 8) + FlashImageData(iStructUnalignedOffset + 1), Communication.IBootloader.enMCUModel)
            ' The MCU model above is built high byte first whatever bBigEndian says; the cursor
            ' now rests on the packed alignment/pointer byte.
            iStructUnalignedOffset += 2

            'Read first ALIGN, then what this gives as X, then UINT(2)
            '---------------------------------------------------------


            AlignmentModel = CType(FlashImageData(iStructUnalignedOffset) And 3, enAlignmentModel)
            ' The packed byte holds the alignment model in bits 0-1 and the pointer model in bits
            ' 2-3; e.g. 0x26 gives alignment model 2, pointer model 1 and, below, alignment limit
            ' 2.
            PointerModel = CType((FlashImageData(iStructUnalignedOffset) And 12) >> 2, enPointerModel)

            ' Only NEAR_4_FAR_4 gives 4-byte pointers and the extra register byte; both other
            ' named models and any unknown value fall back to 2-byte pointers.
            Select Case PointerModel
                Case enPointerModel.NEAR_2_FAR_2
                    iRCPointerLength = 2
                    iAddressRegisterSize = 0
                Case enPointerModel.NEAR_2_FAR_4
                    iRCPointerLength = 2
                    iAddressRegisterSize = 0
                Case enPointerModel.NEAR_4_FAR_4
                    iRCPointerLength = 4
                    iAddressRegisterSize = 1
                Case Else
                    iRCPointerLength = 2
                    iAddressRegisterSize = 0
            End Select

            ' Upper nibble of the packed byte, so 0 to 15.
            AlignmentLimit = (FlashImageData(iStructUnalignedOffset) And 240) >> 4

            ' A limit of 0 makes fields align to the pointer width instead, so with 4-byte
            ' pointers and limit 0 each aligned field lands on a multiple of 4.
            If AlignmentLimit <> 0 Then
                iAlignmentLimit = AlignmentLimit
            Else
                iAlignmentLimit = iRCPointerLength
            End If

            Dim iRCStartAddress As Integer
            iRCStartAddress = 0

            ' Get Start Address
            iRCStartAddress = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iStructUnalignedOffset + C_ALGNMENTPOINTERMODELALIGNMENTLIMIT_LENGTH, iRCPointerLength, bBigEndian, False)

            ' Last modification 04.11.2016: Add/Subtract the offset value for the start address
            iRCStartAddress -= FlashAppHeaderInfoParser.AddressOffset
            ' Maps the stored start address to an index into FlashImageData: subtract the offset,
            ' then wrap. E.g. with offset 0x8000 and modulo 0x10000, a stored 0x18100 becomes
            ' 0x10100 and then 0x100. A stored value below the offset stays negative, since Mod
            ' keeps the sign of its left operand. A modulo of 0 throws DivideByZeroException,
            ' which the outer Catch turns into False. The same two steps recur for the pointers
            ' below.
            iRCStartAddress = iRCStartAddress Mod FlashAppHeaderInfoParser.StartAddressModulo

            ' The version record begins at the start address: AppVersion first, DiagVersion 6
            ' bytes in, then the OS type byte at +8.
            AppVersion = getVersion(iRCStartAddress, bBigEndian, 4)
            DiagVersion = getVersion(iRCStartAddress + 6, bBigEndian, 2)

            'We parsed: Magicnumber + appversion + diagversion + alignmodel + pointer length + Start Address
            '-----------------------------------------------------------------------------------------------
            'Get the pointer to the OS version info
            '--------------------------------------
            OSType = CType(clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iRCStartAddress + 6 + 2, 1, bBigEndian, False), enOSType)


            ' OS version follows the OS type byte, one byte later when 4-byte pointers add the
            ' register byte; e.g. start S gives S+9, or S+10 for NEAR_4_FAR_4.
            OSVersion = getVersion(iRCStartAddress + 6 + 2 + 1 + iAddressRegisterSize, bBigEndian, 3)


            ' Get the pointer to the factory parameter info
            '----------------------------------------------
            ConfigVersion = getVersion(iRCStartAddress + 6 + 2 + 1 + 4 + iAddressRegisterSize, bBigEndian, 3)

            ' Config version sits 4 bytes after the OS version and the factory parameter version 4
            ' bytes after that, at S+13 and S+17 plus the register byte.
            FactoryParameterVersion = getVersion(iRCStartAddress + 6 + 2 + 1 + 4 + iAddressRegisterSize + 4, bBigEndian, 3)

            'Read the CAS Type and Version informations; Pointer to residence information are located between the factory parameters version info and pointer to CAS info
            '----------------------------------------------------------------------------------------------------------------------------------------------------------
            CASType = CType(clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iRCStartAddress + 6 + 2 + 1 + 4 + iAddressRegisterSize + 8, 1, bBigEndian, False), enCASType)
            ' CAS type is at S+21 plus the register byte; its version follows the type byte
            ' directly, at S+22.
            CASVersion = getVersion(iRCStartAddress + 6 + 2 + 1 + 4 + iAddressRegisterSize + 8 + 1, bBigEndian, 2)

            ' LDP type comes right after the 2 CAS version bytes, at S+24 plus the register byte.
            LDPType = CType(clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iRCStartAddress + 6 + 2 + 1 + 4 + iAddressRegisterSize + 8 + 1 + 2, 1, bBigEndian, False), enLDPType)
            ' LDP version follows its type byte, so the supported product count that comes next
            ' lands at S+27, or S+28 with 4-byte pointers.
            LDPVersion = getVersion(iRCStartAddress + 6 + 2 + 1 + 4 + iAddressRegisterSize + 8 + 1 + 2 + 1, bBigEndian, 2)

            ' Evaluate Supported Product Information
            '---------------------------------------
            Dim iSupportedProductListEntryPointer As Integer = iRCStartAddress + 6 + 2 + 1 + 4 + iAddressRegisterSize + 8 + 1 + 2 + 1 + 2

            ' The count is one byte, 0-255. With zero, the loop is skipped, and ProductLine and
            ' FirmwareType are not assigned here. The entries of every sub-base list are
            ' collected in SupportedProductInfoList.
            Dim iNumberOfSupportedProductsInfoEntries As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iSupportedProductListEntryPointer, 1, bBigEndian, False)

            ' Table entry layout: 2 bytes product type, 2 bytes HW revisions, name pointer, 1 byte
            ' variant count, padding to the pointer width, variants pointer. That is 10 bytes for
            ' 2-byte pointers and 16 for 4-byte pointers.
            iListOfSupportedProductInfoTableEntryLength = clsFlashToolTools.getAlignedOffsetForByte(4 + iRCPointerLength + 1, iRCPointerLength) + iRCPointerLength
            ' Stride of the sub-base list pointer slots inside one product-info record: a 2-byte
            ' prefix plus one pointer.
            iSubBaseListPointerLenght = 2 + iRCPointerLength
            iAsyncAndSubBaseListPointerPadding = 2 + iRCPointerLength

            ' Replaced on every parse, so entries from an earlier image never accumulate.
            SupportedProductInfoList = New List(Of clsProductInfoTableEntry)
            For i As Integer = 0 To iNumberOfSupportedProductsInfoEntries - 1
                ' Only read next byte on aligned address
                Dim iProductInfoPointeActualEntryPointer As Integer = clsFlashToolTools.getAlignedOffsetForByte(iSupportedProductListEntryPointer + 1 + i * iAsyncAndSubBaseListPointerPadding, iAlignmentLimit)
                ' Slot i is read at the aligned address after the count byte plus i strides; e.g.
                ' with 2-byte pointers, limit 2 and the count at 0x200, slot 0 is read at 0x202
                ' and slot 1 at 0x206.
                Dim iProductInfoPointer As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iProductInfoPointeActualEntryPointer, iRCPointerLength, bBigEndian, False)

                ' Note Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
                iProductInfoPointer -= FlashAppHeaderInfoParser.AddressOffset
                ' Like the start address, each product-info pointer is offset and wrapped before
                ' it is used as an index.
                iProductInfoPointer = iProductInfoPointer Mod FlashAppHeaderInfoParser.StartAddressModulo

                ' Assigned on every outer pass, so after the loop ProductLine holds the value from
                ' the last product-info record, and ToString prints only that one.
                ProductLine = CType(clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iProductInfoPointer, 1, bBigEndian, False), enProductLine)

                ' The record's second byte counts the sub-base list pointers that follow from
                ' offset 2.
                Dim iNumberOfSupportedProductsWithinProductLine As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iProductInfoPointer + 1, 1, bBigEndian, False)

                For j As Integer = 0 To iNumberOfSupportedProductsWithinProductLine - 1

                    ' Pointer j is read at the aligned value of record + 2 + j * (2 + pointer
                    ' width); e.g. record 0x300, 2-byte pointers, limit 2: j=0 at 0x302, j=1 at
                    ' 0x306.
                    Dim iVariantIdentifierPointerActualEntryPointer = clsFlashToolTools.getAlignedOffsetForByte(iProductInfoPointer + 2 + j * iSubBaseListPointerLenght, iAlignmentLimit)

                    Dim iSubBaseListPointer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                                     iVariantIdentifierPointerActualEntryPointer, iRCPointerLength, bBigEndian, False)

                    ' Note Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
                    iSubBaseListPointer -= FlashAppHeaderInfoParser.AddressOffset
                    iSubBaseListPointer = iSubBaseListPointer Mod FlashAppHeaderInfoParser.StartAddressModulo

                    ' First byte of the sub-base list; like ProductLine it is overwritten on each
                    ' pass, so the last sub-base list wins.
                    FirmwareType = CType(clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iSubBaseListPointer, 1, bBigEndian, False), enFirmwareType)
                    ' The second byte counts the product table entries reached through the table
                    ' pointer that follows.
                    Dim iNumberOfSubBases As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iSubBaseListPointer + 1, 1, bBigEndian, False)
                    ' The table pointer is aligned after the two header bytes; e.g. a list at
                    ' 0x401 with limit 2 puts it at 0x404.
                    Dim iSubBasePointer As Integer = clsFlashToolTools.getAlignedOffsetForByte(iSubBaseListPointer + 1 + 1, iAlignmentLimit)
                    Dim iSubBaseNamePointer As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iSubBasePointer, iRCPointerLength, bBigEndian, False)

                    ' Note Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
                    iSubBaseNamePointer -= FlashAppHeaderInfoParser.AddressOffset
                    iSubBaseNamePointer = iSubBaseNamePointer Mod FlashAppHeaderInfoParser.StartAddressModulo

                    ' Entries are contiguous records of
                    ' iListOfSupportedProductInfoTableEntryLength bytes, 10 or 16, so entry k
                    ' starts at the aligned value of table + k * length.
                    For k As Integer = 0 To iNumberOfSubBases - 1
                        Dim iSubBaseNamePointerActualEntryPointer As Integer = clsFlashToolTools.getAlignedOffsetForByte(iSubBaseNamePointer + k * iListOfSupportedProductInfoTableEntryLength, iAlignmentLimit)

                        ' The pointer width is passed twice: the callee uses the first to locate
                        ' the variant count, and the second both as alignment and as the width of
                        ' the pointers it reads.
                        SupportedProductInfoList.Add(getProductTypeInfoTableEntry(iSubBaseNamePointerActualEntryPointer, iRCPointerLength, iRCPointerLength, bBigEndian))
                    Next

                Next j

            Next i

            ' Update nn FlashImageData 's Actual Entry Pointer - to point to the next address to evaluate information
            Dim iBOMPointer As Integer = clsFlashToolTools.getAlignedOffsetForByte(iSupportedProductListEntryPointer + 1 + iRCPointerLength, iAlignmentLimit)


            ' Get the pointer to bill of material
            '------------------------------------
            BillOfMaterial = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iBOMPointer, 2, bBigEndian, False)

            ' Get the pointer to MCU core frequency
            '--------------------------------------
            Dim iMCUCoreFreqPointer As Integer = clsFlashToolTools.getAlignedOffsetForByte(iBOMPointer + 2, iAlignmentLimit)
            ' BOM is 2 bytes, and the 4-byte frequency starts at the next aligned address; e.g.
            ' BOM at 0x500 with limit 4 puts the frequency at 0x504.
            MCUCoreFrequency = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iMCUCoreFreqPointer, 4, bBigEndian, False)

            ' From here the one-byte fields follow the frequency with no alignment: build type at
            ' +4, runtime location +5, oscillator flag +6, default-set flag +7, memo positions +8,
            ' MF channels +9, PWM channels +10, MF groups +11, PWM groups +12, max nodes +13.
            BuildType = CType(clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iMCUCoreFreqPointer + 4, 1, bBigEndian, False), enBuildType)
            ParameterRuntimeLocation = CType(clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iMCUCoreFreqPointer + 4 + 1, 1, bBigEndian, False), enParameterRuntimeLocation)

            ' Any nonzero byte counts as True; the default-set flag below is read the same way.
            ExternalOscillatorUsed = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iMCUCoreFreqPointer + 4 + 1 + 1, 1, bBigEndian, False) <> 0

            DefaultParameterSetIncluded = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iMCUCoreFreqPointer + 4 + 1 + 2, 1, bBigEndian, False) <> 0

            NumberMemoPositions = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iMCUCoreFreqPointer + 4 + 1 + 3, 1, bBigEndian, False)

            NumberMFChannels = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iMCUCoreFreqPointer + 4 + 1 + 4, 1, bBigEndian, False)

            NumberPWMChannels = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iMCUCoreFreqPointer + 4 + 1 + 5, 1, bBigEndian, False)

            NumberMFGroups = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iMCUCoreFreqPointer + 4 + 1 + 6, 1, bBigEndian, False)

            NumberPWMGroups = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iMCUCoreFreqPointer + 4 + 1 + 7, 1, bBigEndian, False)

            MaxNetworkNodes = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iMCUCoreFreqPointer + 4 + 1 + 8, 1, bBigEndian, False)

            ' The 4-byte baud rate sits at the aligned address after the max-nodes byte, i.e. at
            ' the aligned value of frequency + 14.
            MaxNetworkBaudrate = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                                                        clsFlashToolTools.getAlignedOffsetForByte(iMCUCoreFreqPointer + 4 + 1 + 9, iAlignmentLimit), 4, bBigEndian, False)

            Dim iStringPointer As Integer

            ' The pointer block after the baud rate holds, in order and one pointer width apart,
            ' the app name, build date, build time, VCS info type, user info, block allocation,
            ' CRC organisation and header CRC organisation pointers; the later slots are also
            ' aligned.
            iStringPointer = clsFlashToolTools.getAlignedOffsetForByte(iMCUCoreFreqPointer + 4 + 1 + 9, iAlignmentLimit) + 4

            ' Get the pointer to app name
            '----------------------------
            Dim iAppNamePointer As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iStringPointer, iRCPointerLength, bBigEndian, False)

            ' Note Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
            iAppNamePointer -= FlashAppHeaderInfoParser.AddressOffset
            ' The name is then read from the mapped index, capped by the base class length
            ' constant.
            iAppNamePointer = iAppNamePointer Mod FlashAppHeaderInfoParser.StartAddressModulo
            ' Extract the app name
            '---------------------
            DeviceOrFirmwareName = getName(iAppNamePointer, C_MAX_DEVICENAME_OR_FRIMWARENAME_LENGTH)

            ' Get the pointer to build date
            '------------------------------
            Dim iBuildDatePointer As Integer = 0
            Dim iBuildTimePointer As Integer = 0
            ' The build date and build time pointers fill the next two slots after the app name
            ' pointer.
            iBuildDatePointer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iStringPointer + iRCPointerLength, iRCPointerLength, bBigEndian, False)

            ' Note Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
            iBuildDatePointer -= FlashAppHeaderInfoParser.AddressOffset
            iBuildDatePointer = iBuildDatePointer Mod FlashAppHeaderInfoParser.StartAddressModulo

            ' Get the pointer to build time
            '------------------------------
            iBuildTimePointer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iStringPointer + iRCPointerLength * 2, iRCPointerLength, bBigEndian, False)

            ' Note Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
            iBuildTimePointer -= FlashAppHeaderInfoParser.AddressOffset
            iBuildTimePointer = iBuildTimePointer Mod FlashAppHeaderInfoParser.StartAddressModulo

            'Extract the build date
            BuildDateString = getBuildDate(iBuildDatePointer)

            'Extract the build time
            BuildTimeString = getBuildTime(iBuildTimePointer)

            ' Get the pointer to VCS infos
            '-----------------------------
            Dim iVCSInfoTypePointerAddress As Integer = iStringPointer + iRCPointerLength * 3
            ' The fourth slot points at a small VCS record: one type byte, then an aligned pointer
            ' to the type-specific data.
            Dim iVCSInfoTypePointer As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iVCSInfoTypePointerAddress, iRCPointerLength, bBigEndian, False)

            ' Note Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
            iVCSInfoTypePointer -= FlashAppHeaderInfoParser.AddressOffset
            iVCSInfoTypePointer = iVCSInfoTypePointer Mod FlashAppHeaderInfoParser.StartAddressModulo

            'Extract the VCS type
            VCSType = CType(FlashImageData(iVCSInfoTypePointer), enVCSInfoType)

            Dim iVCSInfoPointer As Integer = 0

            ' Aligned past the type byte to reach the slot that holds the pointer to the SVN or
            ' Git record.
            iVCSInfoPointer = clsFlashToolTools.getAlignedOffsetForByte(iVCSInfoTypePointer + 1, iAlignmentLimit)
            iVCSInfoPointer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iVCSInfoPointer, iRCPointerLength, bBigEndian, False)

            ' Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
            iVCSInfoPointer -= FlashAppHeaderInfoParser.AddressOffset
            iVCSInfoPointer = iVCSInfoPointer Mod FlashAppHeaderInfoParser.StartAddressModulo
            ' Zero after mapping means no VCS data, and SVNInfo and GITInfo then keep whatever
            ' value they had before this parse. A stored value equal to AddressOffset also maps to
            ' zero and is treated the same way.
            If iVCSInfoPointer <> 0 Then
                ' Only SVN and Git records are decoded; any other type leaves both infos
                ' untouched.
                Select Case VCSType
                    Case enVCSInfoType.SVN


                        ' SVN record: the URL string pointer, then a 4-byte base revision at the
                        ' next aligned address after that pointer.
                        Dim iSVNStringPointer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iVCSInfoPointer, iRCPointerLength, bBigEndian, False)

                        ' Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
                        iSVNStringPointer -= FlashAppHeaderInfoParser.AddressOffset
                        iSVNStringPointer = iSVNStringPointer Mod FlashAppHeaderInfoParser.StartAddressModulo

                        If iSVNStringPointer <> 0 Then
                            ' 255 is passed as the maximum length, as for every other string read
                            ' in this method.
                            Dim sSVNURL As String = getStringFromByteArray(iSVNStringPointer, 255)
                            Dim SVNBaseRevision As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, clsFlashToolTools.getAlignedOffsetForByte(iVCSInfoPointer + iRCPointerLength, iAlignmentLimit), 4, bBigEndian, False)
                            ' SVNInfo is replaced only when the URL pointer is nonzero, so a
                            ' missing URL leaves the earlier value in place.
                            SVNInfo = New SSVNInfo With {.URL = sSVNURL, .BaseRevision = SVNBaseRevision}
                        End If

                    Case enVCSInfoType.GIT


                        ' Any exception in the Git branch is swallowed, leaving GITInfo as it was
                        ' while the rest of the parse continues.
                        Try

                            ' Git record: the primary remote pointer, the current branch pointer
                            ' one width later, then 20 raw hash bytes two widths in.
                            Dim iGITPrimaryRemoteStringPointer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iVCSInfoPointer, iRCPointerLength, bBigEndian, False)

                            ' Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
                            iGITPrimaryRemoteStringPointer -= FlashAppHeaderInfoParser.AddressOffset
                            iGITPrimaryRemoteStringPointer = iGITPrimaryRemoteStringPointer Mod FlashAppHeaderInfoParser.StartAddressModulo
                            If iGITPrimaryRemoteStringPointer <> 0 Then
                                Dim sPrimaryRemote As String = getStringFromByteArray(iGITPrimaryRemoteStringPointer, 255)
                                Dim iGITCurrentBranchStringPointer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iVCSInfoPointer + iRCPointerLength, iRCPointerLength, bBigEndian, False)

                                ' Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
                                iGITCurrentBranchStringPointer -= FlashAppHeaderInfoParser.AddressOffset
                                iGITCurrentBranchStringPointer = iGITCurrentBranchStringPointer Mod FlashAppHeaderInfoParser.StartAddressModulo
                                ' GITInfo is set only when both string pointers map to nonzero
                                ' values.
                                If iGITCurrentBranchStringPointer <> 0 Then
                                    Dim currentBranch As String = getStringFromByteArray(iGITCurrentBranchStringPointer, 255)

                                    Dim Hash(19) As Byte
                                    ' The 20 bytes are copied as stored, with no alignment or
                                    ' offset mapping; if the record lies too close to the end of
                                    ' the image, Array.Copy throws into the Catch above.
                                    Array.Copy(FlashImageData, iVCSInfoPointer + iRCPointerLength * 2, Hash, 0, 20)
                                    If bBigEndian Then
                                        ' This reversal interacts with ToString, which prepends
                                        ' each byte and so prints the array backwards. Stored
                                        ' bytes 0x01 to 0x14 therefore print as 0102…14 for
                                        ' big-endian images and as 1413…01 for little-endian ones.
                                        Array.Reverse(Hash)
                                    End If

                                    GITInfo = New SGITInfo With {.PrimaryRemote = sPrimaryRemote, .CurrentBranch = currentBranch, .Hash = Hash}
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                End Select
            End If


            ' Get the pointer to user
            '------------------------
            Dim iUserPointer As Integer = 0

            ' The user slot follows the VCS type slot, aligned.
            iUserPointer = clsFlashToolTools.getAlignedOffsetForByte(iVCSInfoTypePointerAddress + iRCPointerLength, iAlignmentLimit)

            ' Failures while reading user data stay inside this block: the Catch resets all five
            ' user fields, so ToString never sees a half-read set.
            Try
                Dim iUserStructPointer As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iUserPointer, iRCPointerLength, bBigEndian, False)
                ' Tested before offset mapping, unlike the VCS pointer, so only a stored zero
                ' means there is no user record.
                If iUserStructPointer <> 0 Then
                    ' Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
                    iUserStructPointer -= FlashAppHeaderInfoParser.AddressOffset
                    iUserStructPointer = iUserStructPointer Mod FlashAppHeaderInfoParser.StartAddressModulo

                    ' User record: user name, computer name and project root pointers one width
                    ' apart, then a 2-byte changed-file count at three widths, then an aligned
                    ' pointer to the file list.
                    Dim iUserNamePointer As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iUserStructPointer, iRCPointerLength, bBigEndian, False)
                    ' Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
                    iUserNamePointer -= FlashAppHeaderInfoParser.AddressOffset
                    iUserNamePointer = iUserNamePointer Mod FlashAppHeaderInfoParser.StartAddressModulo

                    UserName = getStringFromByteArray(iUserNamePointer, 255)
                    Dim iComputerNamePointer As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iUserStructPointer + iRCPointerLength, iRCPointerLength, bBigEndian, False)
                    ' Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
                    iComputerNamePointer -= FlashAppHeaderInfoParser.AddressOffset
                    iComputerNamePointer = iComputerNamePointer Mod FlashAppHeaderInfoParser.StartAddressModulo

                    ComputerName = getStringFromByteArray(iComputerNamePointer, 255)

                    Dim iProjectRootPointer As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iUserStructPointer + iRCPointerLength * 2, iRCPointerLength, bBigEndian, False)
                    ' Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
                    iProjectRootPointer -= FlashAppHeaderInfoParser.AddressOffset
                    iProjectRootPointer = iProjectRootPointer Mod FlashAppHeaderInfoParser.StartAddressModulo

                    ProjectRoot = getStringFromByteArray(iProjectRootPointer, 255)

                    ' These two bytes hold the file count.
                    NumberOfChangedFiles = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iUserStructPointer + iRCPointerLength * 3, 2, bBigEndian, False)

                    ' The list pointer sits at the aligned address after the 2-byte count; e.g.
                    ' record 0x600, 2-byte pointers, limit 2: count at 0x606, list pointer at
                    ' 0x608.
                    Dim iListOfChangedFilesPointer As Integer = clsFlashToolTools.getAlignedOffsetForByte(iUserStructPointer + iRCPointerLength * 3 + 2, iAlignmentLimit)
                    iListOfChangedFilesPointer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iListOfChangedFilesPointer, iRCPointerLength, bBigEndian, False)

                    ' Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
                    iListOfChangedFilesPointer -= FlashAppHeaderInfoParser.AddressOffset
                    iListOfChangedFilesPointer = iListOfChangedFilesPointer Mod FlashAppHeaderInfoParser.StartAddressModulo

                    ListOfChangedFiles = New List(Of String)
                    ' The count is read from 2 bytes, so it can reach 65535 entries.
                    For i As Integer = 0 To NumberOfChangedFiles - 1
                        ' Entry i is the pointer at the aligned value of list + i * width, and it
                        ' points to one file-name string.
                        Dim iEntryAddress As Integer = clsFlashToolTools.getAlignedOffsetForByte(iListOfChangedFilesPointer + iRCPointerLength * i, iAlignmentLimit)
                        iEntryAddress = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iEntryAddress, iRCPointerLength, bBigEndian, False)

                        ' Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
                        iEntryAddress -= FlashAppHeaderInfoParser.AddressOffset
                        iEntryAddress = iEntryAddress Mod FlashAppHeaderInfoParser.StartAddressModulo
                        Dim sChangedFile As String = getStringFromByteArray(iEntryAddress, 255)

                        ListOfChangedFiles.Add(sChangedFile)
                    Next i
                Else
                    ' A null user pointer yields empty strings, a zero count and an empty list
                    ' rather than leaving the earlier values.
                    UserName = ""
                    ComputerName = ""
                    ProjectRoot = ""
                    NumberOfChangedFiles = 0
                    ListOfChangedFiles = New List(Of String)
                End If
            Catch ex As Exception
                ' The same reset as the null-pointer case, discarding anything read before the
                ' failure.
                UserName = ""
                ComputerName = ""
                ProjectRoot = ""
                NumberOfChangedFiles = 0
                ListOfChangedFiles = New List(Of String)
            End Try

            ' Get the pointer number block allocation 
            '---------------------------------------
            Dim iNumBlockAllocationPointer As Integer = clsFlashToolTools.getAlignedOffsetForByte(iVCSInfoTypePointerAddress + iRCPointerLength * 2, iAlignmentLimit)
            ' Block allocation record: one count byte, then an aligned pointer to the entry array.
            Dim iBlockAllocationPointer As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iNumBlockAllocationPointer, iRCPointerLength, bBigEndian, False)
            ' Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
            iBlockAllocationPointer -= FlashAppHeaderInfoParser.AddressOffset
            iBlockAllocationPointer = iBlockAllocationPointer Mod FlashAppHeaderInfoParser.StartAddressModulo

            'Extract the number of block allocation entries
            Dim iNumberOfBlockAllocationEntries = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iBlockAllocationPointer, 1, bBigEndian, False)

            Dim iActualEntryPointer As Integer = clsFlashToolTools.getAlignedOffsetForByte(iBlockAllocationPointer + 1, iAlignmentLimit)
            ' The entry array is reached through this pointer, not stored inline after the count.
            iActualEntryPointer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iActualEntryPointer, iRCPointerLength, bBigEndian, False)

            ' Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
            iActualEntryPointer -= FlashAppHeaderInfoParser.AddressOffset
            iActualEntryPointer = iActualEntryPointer Mod FlashAppHeaderInfoParser.StartAddressModulo

            ' Built locally and assigned only after the loop, so an exception mid-loop leaves
            ' FlashBlockOrganization as it was before this parse.
            Dim listOfAllocatedBlocks As New List(Of SFlashBlockOrganization)
            For i As Integer = 0 To iNumberOfBlockAllocationEntries - 1
                'Parse all the block allocation entries and add them to the list of block allocations
                '-----------------------------------------------------------------------------------
                Dim blockType As enFlashBlockType = CType(clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iActualEntryPointer, 1, bBigEndian, False), enFlashBlockType)
                ' Entry layout: type byte, aligned 4-byte base, aligned 4-byte size; e.g. an entry
                ' at 0x700 with limit 4 has its base at 0x704 and its size at 0x708.
                iActualEntryPointer = clsFlashToolTools.getAlignedOffsetForByte(iActualEntryPointer + 1, iAlignmentLimit)

                Dim blockBaseAddress As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iActualEntryPointer, 4, bBigEndian, False)
                iActualEntryPointer = clsFlashToolTools.getAlignedOffsetForByte(iActualEntryPointer + 4, iAlignmentLimit)

                Dim blockSize As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iActualEntryPointer, 4, bBigEndian, False)
                ' Alignment 1 moves the cursor just past the size, so the next entry's type byte
                ' follows immediately, at 0x70C in the example above.
                iActualEntryPointer = clsFlashToolTools.getAlignedOffsetForByte(iActualEntryPointer + 4, 1)

                listOfAllocatedBlocks.Add(New SFlashBlockOrganization With {.BlockType = blockType, .BaseAddress = blockBaseAddress, .Size = blockSize})

            Next

            ' Replaces the list wholesale.
            FlashBlockOrganization = listOfAllocatedBlocks

            ' Get the pointer to the CRC block organization
            '---------------------------------------
            Dim iNumCRCBlockOrganizationPointer As Integer = clsFlashToolTools.getAlignedOffsetForByte(iNumBlockAllocationPointer + iRCPointerLength, iAlignmentLimit)
            ' CRC record: count byte, type byte, aligned 4-byte CRC address, byte-order byte, then
            ' an aligned pointer to the chunk list. E.g. a record at 0x800 with limit 4 has its
            ' address at 0x804, its byte order at 0x808 and its chunk pointer at 0x80C.
            Dim iCRCBlockOrganizationPointer As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iNumCRCBlockOrganizationPointer, iRCPointerLength, bBigEndian, False)
            ' Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
            iCRCBlockOrganizationPointer -= FlashAppHeaderInfoParser.AddressOffset
            iCRCBlockOrganizationPointer = iCRCBlockOrganizationPointer Mod FlashAppHeaderInfoParser.StartAddressModulo

            'Extract the number of CRC entries
            Dim iNumberOfCRCs = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iCRCBlockOrganizationPointer, 1, bBigEndian, False)

            Dim crcType As enCRCType = CType(clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iCRCBlockOrganizationPointer + 1, 1, bBigEndian, False), enCRCType)
            Dim crcBlockAddress As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, clsFlashToolTools.getAlignedOffsetForByte(iCRCBlockOrganizationPointer + 1 + 1, iAlignmentLimit), 4, bBigEndian, False)
            Dim orderOfBytes As enByteOrder = CType(clsFlashToolTools.ConvertByteArray2Int(FlashImageData, clsFlashToolTools.getAlignedOffsetForByte(iCRCBlockOrganizationPointer + 1 + 1, iAlignmentLimit) + 4, 1, bBigEndian, False), enByteOrder)

            ' The chunk list pointer is aligned to iAlignmentLimit, as in the header CRC block
            ' below.
            iActualEntryPointer = clsFlashToolTools.getAlignedOffsetForByte(clsFlashToolTools.getAlignedOffsetForByte(iCRCBlockOrganizationPointer + 1 + 1, iAlignmentLimit) + 4 + 1, iAlignmentLimit)
            ' Dereferences the chunk list pointer, reusing iActualEntryPointer as the cursor.
            iActualEntryPointer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iActualEntryPointer, iRCPointerLength, bBigEndian, False)

            ' Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
            iActualEntryPointer -= FlashAppHeaderInfoParser.AddressOffset
            iActualEntryPointer = iActualEntryPointer Mod FlashAppHeaderInfoParser.StartAddressModulo

            Dim listOfCRCChunks As New List(Of SCRCChunk)
            ' Each chunk is an aligned 4-byte base followed by an aligned 4-byte size; a count of
            ' zero yields an empty chunk list.
            For i As Integer = 0 To iNumberOfCRCs - 1
                Dim BaseAddress As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, clsFlashToolTools.getAlignedOffsetForByte(iActualEntryPointer, iAlignmentLimit), 4, bBigEndian, False)
                iActualEntryPointer = clsFlashToolTools.getAlignedOffsetForByte(iActualEntryPointer + 4, iAlignmentLimit)
                Dim Size As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, clsFlashToolTools.getAlignedOffsetForByte(iActualEntryPointer, iAlignmentLimit), 4, bBigEndian, False)
                iActualEntryPointer = clsFlashToolTools.getAlignedOffsetForByte(iActualEntryPointer + 4, iAlignmentLimit)

                listOfCRCChunks.Add(New SCRCChunk With {.BaseAddress = BaseAddress, .Size = Size})

            Next

            ' Assigned whenever the parse reaches this point, even when there are no chunks.
            CRCBlockOrganization = New SCRCBlockOrganization With {.CRCType = crcType,
                                    .CRCAddress = crcBlockAddress,
                                    .ByteOrder = orderOfBytes,
                                    .CRCBlocks = listOfCRCChunks}

            ' Get the pointer to the header CRC organization if present
            '------------------------------------------------------------
            Try
                ' The eighth slot. The whole header CRC section sits in its own Try, so a broken
                ' header CRC record does not fail the parse.
                Dim iHeaderCRCOrganizationPointer As Integer = clsFlashToolTools.getAlignedOffsetForByte(iNumCRCBlockOrganizationPointer + iRCPointerLength, iAlignmentLimit)

                iHeaderCRCOrganizationPointer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iHeaderCRCOrganizationPointer, iRCPointerLength, bBigEndian, False)
                ' A stored zero means no header CRC, and CRCHeaderBlockOrganization then keeps its
                ' earlier value.
                If iHeaderCRCOrganizationPointer <> 0 Then
                    ' Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
                    iHeaderCRCOrganizationPointer -= FlashAppHeaderInfoParser.AddressOffset
                    iHeaderCRCOrganizationPointer = iHeaderCRCOrganizationPointer Mod FlashAppHeaderInfoParser.StartAddressModulo

                    ' Same layout as the main CRC record above.
                    Dim iNumberOfHeaderCRCs = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iHeaderCRCOrganizationPointer, 1, bBigEndian, False)

                    Dim headerCRCType As enCRCType = CType(clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iHeaderCRCOrganizationPointer + 1, 1, bBigEndian, False), enCRCType)
                    Dim headerCRCBlockAddress As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, clsFlashToolTools.getAlignedOffsetForByte(iHeaderCRCOrganizationPointer + 1 + 1, iAlignmentLimit), 4, bBigEndian, False)
                    Dim headerOrderOfBytes As enByteOrder = CType(clsFlashToolTools.ConvertByteArray2Int(FlashImageData, clsFlashToolTools.getAlignedOffsetForByte(iHeaderCRCOrganizationPointer + 1 + 1, iAlignmentLimit) + 4, 1, bBigEndian, False), enByteOrder)

                    ' As in the main CRC struct, the chunk list pointer aligns to iAlignmentLimit.
                    iActualEntryPointer = clsFlashToolTools.getAlignedOffsetForByte(clsFlashToolTools.getAlignedOffsetForByte(iHeaderCRCOrganizationPointer + 1 + 1, iAlignmentLimit) + 4 + 1, iAlignmentLimit)
                    iActualEntryPointer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iActualEntryPointer, iRCPointerLength, bBigEndian, False)

                    ' Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
                    iActualEntryPointer -= FlashAppHeaderInfoParser.AddressOffset
                    iActualEntryPointer = iActualEntryPointer Mod FlashAppHeaderInfoParser.StartAddressModulo

                    Dim listOfHeaderCRCChunks As New List(Of SCRCChunk)
                    For i As Integer = 0 To iNumberOfHeaderCRCs - 1
                        Dim BaseAddress As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, clsFlashToolTools.getAlignedOffsetForByte(iActualEntryPointer, iAlignmentLimit), 4, bBigEndian, False)
                        iActualEntryPointer = clsFlashToolTools.getAlignedOffsetForByte(iActualEntryPointer + 4, iAlignmentLimit)
                        Dim Size As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, clsFlashToolTools.getAlignedOffsetForByte(iActualEntryPointer, iAlignmentLimit), 4, bBigEndian, False)
                        iActualEntryPointer = clsFlashToolTools.getAlignedOffsetForByte(iActualEntryPointer + 4, iAlignmentLimit)

                        listOfHeaderCRCChunks.Add(New SCRCChunk With {.BaseAddress = BaseAddress, .Size = Size})

                    Next

                    ' Assigned only when the pointer was nonzero and the whole record was read
                    ' without error.
                    CRCHeaderBlockOrganization = New SCRCBlockOrganization With {.CRCType = headerCRCType,
                                        .CRCAddress = headerCRCBlockAddress,
                                        .ByteOrder = headerOrderOfBytes,
                                        .CRCBlocks = listOfHeaderCRCChunks}
                End If

            Catch ex As Exception
                ' On failure a default structure replaces any earlier value.
                CRCHeaderBlockOrganization = New SCRCBlockOrganization
            End Try

        Catch ex As Exception
            ' Any other exception makes the result False, and nothing already assigned is rolled
            ' back.
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Decodes one product table entry at an already mapped index: the 12-bit product type, the
    ''' min/max HW revision, the product name and the list of single-byte variant codes.
    ''' </summary>
    Private Function getProductTypeInfoTableEntry(ByVal iActualTableEntryPointer As Integer, ByVal iPointerLength As Integer, ByVal iPointerAlignment As Integer, ByVal bBigEndian As Boolean) As clsProductInfoTableEntry
        getProductTypeInfoTableEntry = New clsProductInfoTableEntry

        ' in case the app start address lies out the 64k, wrap the address
        '-----------------------------------------------------------------
        iActualTableEntryPointer = iActualTableEntryPointer Mod FlashAppHeaderInfoParser.StartAddressModulo

        ' The name pointer follows the 2 type bytes and the 2 revision bytes, i.e. entry + 4, and
        ' is read with iPointerAlignment bytes.
        Dim iNamePointer As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iActualTableEntryPointer + 2 + 2 * C_MINMAXKNOWNHWREVISION_LENGTH _
                     , iPointerAlignment, bBigEndian, False)

        ' Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
        iNamePointer -= FlashAppHeaderInfoParser.AddressOffset
        iNamePointer = iNamePointer Mod FlashAppHeaderInfoParser.StartAddressModulo

        'Extract the 12 bit product identifier
        '-------------------------------------
        If bBigEndian Then
            ' Big-endian: the first byte supplies the high nibble and the second the low byte, so
            ' bytes 0x3A 0x5C give 0xA5C, the 0x3 being dropped by the mask.
            getProductTypeInfoTableEntry.ProductType = CType(((FlashImageData(iActualTableEntryPointer) And &HF) << 8) + FlashImageData(iActualTableEntryPointer + 1), enProductType)
        Else
            ' Little-endian: the same value from swapped bytes, so 0x5C 0x3A also gives 0xA5C.
            getProductTypeInfoTableEntry.ProductType = CType(((FlashImageData(iActualTableEntryPointer + 1) And &HF) << 8) + FlashImageData(iActualTableEntryPointer), enProductType)
        End If

        ' Get the latest known HW revision and the latest compatible known HW revision
        '------------------------------------------------------------------------------
        getProductTypeInfoTableEntry.MinKnownHWRev = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iActualTableEntryPointer + 2, C_MINMAXKNOWNHWREVISION_LENGTH, bBigEndian, False)
        ' The revisions are one byte each, at entry + 2 and entry + 3.
        getProductTypeInfoTableEntry.MaxKnownHWRev = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iActualTableEntryPointer + 2 + C_MINMAXKNOWNHWREVISION_LENGTH, C_MINMAXKNOWNHWREVISION_LENGTH, bBigEndian, False)

        'Extract the product (group) name
        '--------------------------------
        getProductTypeInfoTableEntry.ProductName = getName(iNamePointer, 32)

        'Get the supported variants
        Dim iSupportedProductVariantsEntryPointer As Integer = iActualTableEntryPointer + 2 + 2 + iPointerLength
        ' The variant count follows type, revisions and name pointer, at entry + 4 +
        ' iPointerLength: +6 for 2-byte and +8 for 4-byte pointers.
        Dim iNumberOfSupportedProductVariants As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iSupportedProductVariantsEntryPointer, 1, bBigEndian, False)
        ' 1 byte

        Dim ListOfSupportedProductVariants As New List(Of clsSupportedProductVariants)
        ' The variants pointer is aligned to iPointerAlignment after the count byte, which gives
        ' the 10- and 16-byte entry sizes, e.g. align(7, 2) = 8 plus 2 bytes.
        iActualTableEntryPointer = clsFlashToolTools.getAlignedOffsetForByte(iActualTableEntryPointer + 2 + 2 + iPointerLength + 1, iPointerAlignment)
        iActualTableEntryPointer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iActualTableEntryPointer, iPointerAlignment, bBigEndian, False)

        ' Last modification 04.11.2016: Add/Subtract the offset value for the RC start address
        iActualTableEntryPointer -= FlashAppHeaderInfoParser.AddressOffset
        iActualTableEntryPointer = iActualTableEntryPointer Mod FlashAppHeaderInfoParser.StartAddressModulo
        ' Variants are consecutive single bytes at the mapped address, and zero variants leave an
        ' empty list.
        For i As Integer = 0 To iNumberOfSupportedProductVariants - 1
            Dim iSupportedProductVariant As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iActualTableEntryPointer + i, 1, bBigEndian, False)
            ' Each variant is paired with this entry's product type.
            ListOfSupportedProductVariants.Add(New clsSupportedProductVariants(getProductTypeInfoTableEntry.ProductType, iSupportedProductVariant))
        Next i
        getProductTypeInfoTableEntry.SupportedProductVariants = ListOfSupportedProductVariants
    End Function

    ''' <summary>
    ''' Renders the properties as label and value lines separated by tabs. If an exception occurs
    ''' partway through, the lines already written are kept and a fallback note is added.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sbDescription As New System.Text.StringBuilder

        Try
            'Dump the header info
            '--------------------
            sbDescription.AppendLine("AppHeader:" + vbTab + vbTab + AppInfoID.ToString())
            sbDescription.AppendLine("Device:" + vbTab + vbTab + vbTab + DeviceOrFirmwareName)
            ' Only the values from the last product-info pass and the last sub-base list pass are
            ' shown.
            sbDescription.AppendLine("ProductLine:" + vbTab + vbTab + ProductLine.ToString)
            sbDescription.AppendLine("FirmwareType:" + vbTab + vbTab + FirmwareType.ToString)
            sbDescription.AppendLine("BuildType:" + vbTab + vbTab + BuildType.ToString)

            sbDescription.AppendLine("")
            sbDescription.AppendLine("AppVersion:" + vbTab + vbTab + AppVersion4String)
            sbDescription.AppendLine("ConfigVersion:" + vbTab + vbTab + ConfigVersionString)
            sbDescription.AppendLine("FactoryParameterVersion:" + vbTab + FactoryParameterVersionString)

            sbDescription.AppendLine("OSType:" + vbTab + vbTab + vbTab + OSType.ToString)
            sbDescription.AppendLine("OSVersion:" + vbTab + vbTab + OSVersionString)
            sbDescription.AppendLine("DiagVersion:" + vbTab + vbTab + DiagVersionString)

            sbDescription.AppendLine("CASType:" + vbTab + vbTab + CASType.ToString)
            sbDescription.AppendLine("CASVersion:" + vbTab + vbTab + CASVersionString)

            sbDescription.AppendLine("LDPType:" + vbTab + vbTab + LDPType.ToString)
            sbDescription.AppendLine("LDPVersion:" + vbTab + vbTab + LDPVersionString)

            sbDescription.AppendLine("")
            sbDescription.AppendLine("Build date:" + vbTab + vbTab + BuildDateString)
            sbDescription.AppendLine("Build time:" + vbTab + vbTab + BuildTimeString)
            sbDescription.AppendLine("")
            sbDescription.AppendLine("Param. Runtime Loc.:" + vbTab + ParameterRuntimeLocation.ToString)
            sbDescription.AppendLine("Ext. Oscillator:" + vbTab + vbTab + ExternalOscillatorUsed.ToString)
            sbDescription.AppendLine("Default PS incl.:" + vbTab + vbTab + DefaultParameterSetIncluded.ToString)

            sbDescription.AppendLine("")
            sbDescription.AppendLine("BOM:" + vbTab + vbTab + vbTab + BillOfMaterial.ToString)
            sbDescription.AppendLine("MCUType:" + vbTab + vbTab + MCUType.ToString)
            sbDescription.AppendLine("MCUGroup:" + vbTab + vbTab + MCUGroup.ToString)
            sbDescription.AppendLine("MCUModel:" + vbTab + vbTab + MCUModel.ToString)
            sbDescription.AppendLine("MCUCoreFrequ.:" + vbTab + vbTab + MCUCoreFrequency.ToString)

            sbDescription.AppendLine("")
            sbDescription.AppendLine("MotorChannels:" + vbTab + vbTab + NumberMotorChannels.ToString)
            sbDescription.AppendLine("PWMChannels:" + vbTab + vbTab + NumberPWMChannels.ToString)
            sbDescription.AppendLine("MFChannels:" + vbTab + vbTab + NumberMFChannels.ToString)
            sbDescription.AppendLine("MotorGroups:" + vbTab + vbTab + NumberMotorGroups.ToString)
            sbDescription.AppendLine("PWMGroups:" + vbTab + vbTab + NumberPWMGroups.ToString)
            sbDescription.AppendLine("MFGroups:" + vbTab + vbTab + NumberMFGroups.ToString)
            sbDescription.AppendLine("MemoPositions:" + vbTab + vbTab + NumberMemoPositions.ToString)
            sbDescription.AppendLine("")

            sbDescription.AppendLine("MaxNetworkNodes:" + vbTab + vbTab + MaxNetworkNodes.ToString)
            sbDescription.AppendLine("MaxNetworkBaudrate:" + vbTab + MaxNetworkBaudrate.ToString)
            sbDescription.AppendLine("")

            sbDescription.AppendLine("Supported Products:")
            ' One line per table entry, then its variants: a single variant on one indented line,
            ' several under a Variants heading.
            For Each Item In SupportedProductInfoList
                sbDescription.AppendLine(Item.ProductName.ToString + "/" + Item.ProductType.ToString + "   Supported HW Rev. " + Item.MinKnownHWRev.ToString + " up to Rev. " + Item.MaxKnownHWRev.ToString)

                If Item.NumberOfSupportedProductVariants > 0 Then
                    If Item.NumberOfSupportedProductVariants = 1 Then
                        sbDescription.AppendLine(vbTab + "Variant: " + Item.SupportedProductVariants(0).ToString)
                    Else
                        sbDescription.AppendLine(vbTab + "Variants:")
                        For Each SupportedProductVariant In Item.SupportedProductVariants
                            sbDescription.AppendLine(vbTab + vbTab + SupportedProductVariant.ToString)
                        Next
                    End If
                End If
            Next

            sbDescription.AppendLine("")
            sbDescription.AppendLine("VCS Type:" + vbTab + vbTab + VCSType.ToString)
            Select Case VCSType
                Case enVCSInfoType.SVN
                    sbDescription.AppendLine("SVN Revision:" + vbTab + vbTab + SVNInfo.BaseRevision.ToString)
                    sbDescription.AppendLine("SVN URL:" + vbTab + vbTab + SVNInfo.URL.ToString)

                Case enVCSInfoType.GIT
                    ' A failure while printing Git info is swallowed, so the remaining sections
                    ' still print.
                    Try
                        sbDescription.AppendLine("GIT PrimaryRemote:" + vbTab + vbTab + GITInfo.PrimaryRemote.ToString)
                        sbDescription.AppendLine("GIT CurrentBranch:" + vbTab + vbTab + GITInfo.CurrentBranch.ToString)


                        ' Each byte is inserted at the front, which reverses the array; the
                        ' parse's reversal for big-endian images decides the final order.
                        Dim sHash As String = ""

                        For Each Item In GITInfo.Hash
                            sHash = sHash.Insert(0, Item.ToString("X2"))
                        Next

                        ' X2 gives upper-case hex, which is lowered here.
                        sbDescription.AppendLine("GIT Hash:" + vbTab + vbTab + sHash.ToLower)
                    Catch ex As Exception

                    End Try
            End Select

            ' User, machine and project details print only when files were listed; otherwise just
            ' the count is shown.
            If ListOfChangedFiles.Count > 0 Then
                sbDescription.AppendLine("UserName:" + vbTab + vbTab + UserName.ToString)
                sbDescription.AppendLine("ComputerName:" + vbTab + vbTab + ComputerName.ToString)
                sbDescription.AppendLine("ProjectRoot:" + vbTab + vbTab + ProjectRoot.ToString)
                sbDescription.AppendLine("No. of Changed Files:" + vbTab + NumberOfChangedFiles.ToString)
                ' Append without a newline lets the first file share the heading line after one
                ' tab; later files get three tabs to line up under it.
                sbDescription.Append("List of Changed Files:")
                Dim bAfterFirstFile As Boolean = False
                ListOfChangedFiles.ForEach(Sub(s)
                                               sbDescription.AppendLine(CStr(IIf(bAfterFirstFile, vbTab + vbTab + vbTab, vbTab)) + "☆" + vbTab + s)
                                               bAfterFirstFile = True
                                           End Sub)
            Else
                sbDescription.AppendLine("No. of Changed Files:" + vbTab + NumberOfChangedFiles.ToString)
            End If

            ' Printed only when at least one block entry exists.
            If FlashBlockOrganization.Count > 0 Then

                sbDescription.AppendLine("")
                sbDescription.AppendLine("Flash Block Organization:")

                FlashBlockOrganization.ForEach(Sub(o)
                                                   sbDescription.AppendLine("Block:" + vbTab + o.ToString)
                                               End Sub)
            End If

            ' Each CRC section is printed only when its IsValid property is True.
            If CRCBlockOrganization.IsValid Then
                sbDescription.AppendLine("")
                sbDescription.AppendLine("CRC Block Organization:")
                sbDescription.AppendLine(CRCBlockOrganization.ToString)
            End If

            If CRCHeaderBlockOrganization.IsValid Then
                sbDescription.AppendLine("")
                sbDescription.AppendLine("Header CRC Block Organization:")
                sbDescription.AppendLine(CRCHeaderBlockOrganization.ToString)
            End If


            sbDescription.AppendLine("")
            sbDescription.AppendLine("Alignment/Pointer:")
            sbDescription.AppendLine("Alignment Model:" + vbTab + vbTab + AlignmentModel.ToString)
            sbDescription.AppendLine("Alignment Limit:" + vbTab + vbTab + AlignmentLimit.ToString)
            sbDescription.AppendLine("Pointer Model:" + vbTab + vbTab + PointerModel.ToString)

        Catch ex As Exception
            ' Lines already appended stay in the output ahead of this note.
            sbDescription.AppendLine("No further info available!")
        End Try

        Return sbDescription.ToString
    End Function
End Class
