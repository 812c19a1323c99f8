' Parses a revision 2 application info header inside a flash image into the properties inherited
' from clsAppInfoHeaderAbstract, and renders those properties as text. parseAppHeaderInfo reads a
' row of pointers that follows the magic number. It converts each pointer from a target address
' into an index into FlashImageData, then follows them to three data blocks and a product type
' table. getProductTypeInfoTableEntry decodes one table row. ToString reads the same properties,
' so its output is meaningful only after a successful parse.
Option Explicit On
Option Strict On

Public Class clsAppInfoHeaderRev2
    Inherits clsAppInfoHeaderAbstract

#Region "Local Constants"
    ''' <summary>
    ''' Bit widths of the packed fields and byte lengths of the groups that hold them; the widths in
    ''' one group add up to its byte length, e.g. 4 + 8 + 4 bits fill the 2 bytes of product line,
    ''' firmware type and build type.
    ''' </summary>
    Private Const C_PRODUCTLINE_BITLENGTH As Integer = 4
    Private Const C_FIRMWARETYPE_BITLENGTH As Integer = 8
    Private Const C_BUILDTYPE_BITLENGTH As Integer = 4
    Private Const C_PRODUCTLINE_FIRMWARETYPE_BUILDTYPE_LENGTH As Integer = 2
    Private Const C_PARAMRUNTIMELOCATION_BITLENGTH As Integer = 2
    Private Const C_EXTERNALOSCILLATORUSED_BITLENGTH As Integer = 1
    Private Const C_DEFAULTPARMETERSINCLUDED_BITLENGTH As Integer = 1
    Private Const C_MEMOPOSITIONS_BITLENGTH As Integer = 4
    Private Const C_PARAMRUNTIMELOCATION_EXTOSCILLATORUSED_DEFAULTPARAMETERSINCL_MEMOPOSITIONS_LENGTH As Integer = 1
    Private Const C_NUMMFCHANNELS_BITLENGTH As Integer = 4
    Private Const C_NUMPWMCHANNELS_BITLENGTH As Integer = 4
    Private Const C_NUMMFCHANNELS_NUMPWMCHANNELS_LENGTH As Integer = 1
    Private Const C_NUMMFGROUPS_BITLENGTH As Integer = 4
    Private Const C_NUMPWMGROUPS_BITLENGTH As Integer = 4
    Private Const C_NUMMFGROUPS_NUMPWMGROUPS_LENGTH As Integer = 1
    Private Const C_PRODUCTTYPE_BITLENGTH As Integer = 12
    Private Const C_MAXKNOWNHWREVISION_LENGTH As Integer = 1
#End Region

    ''' <summary>
    ''' Both constructors pass their arguments unchanged to the base constructor; the second also
    ''' passes a target platform.
    ''' </summary>
    Public Sub New(ByRef oFlashAppHeaderInfoParser As clsFlashAppHeaderInfoParser, _
                   ByVal oEndianess As IAppInfoHeader.enEndian)

        MyBase.New(oFlashAppHeaderInfoParser, oEndianess)
    End Sub

    Public Sub New(ByRef oFlashAppHeaderInfoParser As clsFlashAppHeaderInfoParser, _
                   ByVal oTargetPlatform As enTargetPlatformType, _
                   ByVal oEndianess As IAppInfoHeader.enEndian)

        MyBase.New(oFlashAppHeaderInfoParser, oTargetPlatform, oEndianess)
    End Sub

    ''' <summary>
    ''' Fixed identifier for this header layout, printed as the first line of ToString.
    ''' </summary>
    Public Overrides ReadOnly Property AppInfoID() As enAPPINFO_ID
        Get
            Return enAPPINFO_ID.Rev2
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when every read finishes; any exception, such as an index outside
    ''' FlashImageData, makes it return False. Properties assigned before the failing step keep
    ''' their new values, so a failed parse can leave a partly updated object.
    ''' </summary>
    Friend Overrides Function parseAppHeaderInfo() As Boolean
        Dim bReturnValue As Boolean = True

        Try

#Region "internal variables"
            Dim intCurrentByteAddress As Integer = 0
#End Region

            ' Endian sets the byte order for every multi-byte header field read in this method,
            ' except the product table rows.
            Dim bBigEndianness As Boolean = (Endian = IAppInfoHeader.enEndian.BigEndian)

            ' After the magic number and one further byte, the header holds three pointers, a
            ' one-byte count and a table pointer. With a 4-byte magic number and 4-byte pointers,
            ' these sit at offsets 5, 9, 13, 17 and 18 from AppHeaderByteArrayAddress.
            Dim iFlashImageVersion3Address As Integer = _
                clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                     AppHeaderByteArrayAddress + MagicNumberLength + 1, _
                                     PointerLength, _
                                     bBigEndianness, _
                                     False)
            ' Stored pointers are target addresses; subtracting AddressOffset and taking Mod
            ' StartAddressModulo turns them into indexes into FlashImageData. For example, 0x8120
            ' with offset 0x8000 and modulo 0x10000 gives 0x120. VB's Mod keeps the sign of the
            ' dividend, so an address below AddressOffset gives a negative index.
            iFlashImageVersion3Address = (iFlashImageVersion3Address - FlashAppHeaderInfoParser.AddressOffset) _
                                            Mod FlashAppHeaderInfoParser.StartAddressModulo

            Dim iFlashImageVersion2Address As Integer = _
                clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                     AppHeaderByteArrayAddress + MagicNumberLength + 1 + PointerLength, _
                                     PointerLength, _
                                     bBigEndianness, _
                                     False)
            iFlashImageVersion2Address = (iFlashImageVersion2Address - FlashAppHeaderInfoParser.AddressOffset) _
                                            Mod FlashAppHeaderInfoParser.StartAddressModulo

            Dim iFlashImageVersion1Address As Integer = _
                clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                     AppHeaderByteArrayAddress + MagicNumberLength + 1 + PointerLength * 2, _
                                     PointerLength, _
                                     bBigEndianness, _
                                     False)
            iFlashImageVersion1Address = (iFlashImageVersion1Address - FlashAppHeaderInfoParser.AddressOffset) _
                                            Mod FlashAppHeaderInfoParser.StartAddressModulo

            ' The product count is one byte, so 0 to 255 entries; 0 skips the table loop and
            ' leaves an empty list.
            Dim iNumberOfProductTypes As Integer = _
                clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                     AppHeaderByteArrayAddress + MagicNumberLength + 1 + PointerLength * 3, _
                                     1, _
                                     bBigEndianness, _
                                     False)

            Dim iProductTypeInfoTableStartAddress As Integer = _
                clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                     AppHeaderByteArrayAddress + MagicNumberLength + 1 + PointerLength * 3 + 1, _
                                     PointerLength, _
                                     bBigEndianness, _
                                     False)
            iProductTypeInfoTableStartAddress = (iProductTypeInfoTableStartAddress - FlashAppHeaderInfoParser.AddressOffset) _
                                            Mod FlashAppHeaderInfoParser.StartAddressModulo

#Region "Read MCU Core Frequency (fixed 4 Bytes)"
            ' Block 3 layout: frequency at +0 (4 bytes), packed product line/firmware/build at +4
            ' (2), MCU model at +6 (2), build date/time pointer at +8, flags byte at
            ' +8+PointerLength, channel byte after it, group byte after that.
            MCUCoreFrequency = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iFlashImageVersion3Address, 4, bBigEndianness, False)
#End Region

#Region "Read Product Line + Firmware Type + Build Type (fixed 1.5 Bytes)"
            Dim bProductLineFirmwareTypeBuildType(C_PRODUCTLINE_FIRMWARETYPE_BUILDTYPE_LENGTH - 1) As Byte
            Array.Copy(FlashImageData, iFlashImageVersion3Address + 4, bProductLineFirmwareTypeBuildType, 0, bProductLineFirmwareTypeBuildType.Length)
            ' 4 Bits: Product Line
            ' 8 Bits: Firmware Type
            ' 4 Bits: Build Type
            ' ===> 2 Bytes [Little Endian: Low Byte, High Byte; Big Endian: High Byte, Low Byte]
            If (bBigEndianness) Then
                ProductLine = CType(bProductLineFirmwareTypeBuildType(1) And &HF, enProductLine)
                BuildType = CType((bProductLineFirmwareTypeBuildType(0) And &HF0) >> C_BUILDTYPE_BITLENGTH, enBuildType)
                FirmwareType = CType(((bProductLineFirmwareTypeBuildType(0) And &HF) << C_PRODUCTLINE_BITLENGTH) + ((bProductLineFirmwareTypeBuildType(1) And &HF0) >> C_BUILDTYPE_BITLENGTH), enFirmwareType)
            Else
                ProductLine = CType(bProductLineFirmwareTypeBuildType(0) And &HF, enProductLine)
                BuildType = CType((bProductLineFirmwareTypeBuildType(1) And &HF0) >> C_BUILDTYPE_BITLENGTH, enBuildType)
                FirmwareType = CType(((bProductLineFirmwareTypeBuildType(1) And &HF) << C_PRODUCTLINE_BITLENGTH) + ((bProductLineFirmwareTypeBuildType(0) And &HF0) >> C_BUILDTYPE_BITLENGTH), enFirmwareType)
            End If
#End Region

#Region "Read MCU Model (fixed: 2 Byte)"
            ' MCU model is 2 bytes at +6, read with the header's byte order.
            MCUModel = CType(clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iFlashImageVersion3Address + 4 + 2, 2, bBigEndianness, False), GarroVik.Communication.IBootloader.enMCUModel)
#End Region

#Region "Read Build Date and Build Time (fixed: 2 * 3 Byte)"
            Dim iBuildDateTimePointer As Integer = 0
            Dim iBuildTimePointer As Integer = 0

            ' The build date/time field points to a pair of pointers, not to the strings. The
            ' first pointer in the pair leads to the date and the second to the time; each is
            ' relocated before use.
            iBuildDateTimePointer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iFlashImageVersion3Address + 4 + 2 + 2, PointerLength, bBigEndianness, False)
            iBuildDateTimePointer = (iBuildDateTimePointer - FlashAppHeaderInfoParser.AddressOffset) Mod FlashAppHeaderInfoParser.StartAddressModulo

            ' The date target is saved here because iBuildDateTimePointer is overwritten with it
            ' further down; reading in the other order would lose the address of the pair.
            Dim iDateTimePointerTarget As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iBuildDateTimePointer, PointerLength, bBigEndianness, False)
            iBuildTimePointer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iBuildDateTimePointer + PointerLength, PointerLength, bBigEndianness, False)
            iBuildTimePointer = (iBuildTimePointer - FlashAppHeaderInfoParser.AddressOffset) Mod FlashAppHeaderInfoParser.StartAddressModulo

            iBuildDateTimePointer = (iDateTimePointerTarget - FlashAppHeaderInfoParser.AddressOffset) Mod FlashAppHeaderInfoParser.StartAddressModulo
            BuildDateString = getBuildDate(iBuildDateTimePointer)
            BuildTimeString = getBuildTime(iBuildTimePointer)
#End Region

#Region "Read Parameter Runtime Location, external oscillator used, Parameter Set included, and Number Memo Positions"
            Dim bParamRuntimeLoc_ExtOsc_DefaultParam_NumMemoPositions(C_PARAMRUNTIMELOCATION_EXTOSCILLATORUSED_DEFAULTPARAMETERSINCL_MEMOPOSITIONS_LENGTH - 1) As Byte
            ' One flags byte holds four fields at bit offsets 0, 2, 3 and 4 with widths 2, 1, 1
            ' and 4. The two single-bit fields become True for any nonzero result.
            Array.Copy(FlashImageData, iFlashImageVersion3Address + 4 + 2 + 2 + PointerLength, bParamRuntimeLoc_ExtOsc_DefaultParam_NumMemoPositions, 0, bParamRuntimeLoc_ExtOsc_DefaultParam_NumMemoPositions.Length)
            ParameterRuntimeLocation = CType(clsFlashToolTools.maskBinary(bParamRuntimeLoc_ExtOsc_DefaultParam_NumMemoPositions(0), 0, C_PARAMRUNTIMELOCATION_BITLENGTH), enParameterRuntimeLocation)
            ExternalOscillatorUsed = clsFlashToolTools.maskBinary(bParamRuntimeLoc_ExtOsc_DefaultParam_NumMemoPositions(0), C_PARAMRUNTIMELOCATION_BITLENGTH, C_EXTERNALOSCILLATORUSED_BITLENGTH) <> 0
            DefaultParameterSetIncluded = clsFlashToolTools.maskBinary(bParamRuntimeLoc_ExtOsc_DefaultParam_NumMemoPositions(0), C_PARAMRUNTIMELOCATION_BITLENGTH + C_EXTERNALOSCILLATORUSED_BITLENGTH, C_DEFAULTPARMETERSINCLUDED_BITLENGTH) <> 0
            NumberMemoPositions = clsFlashToolTools.maskBinary(bParamRuntimeLoc_ExtOsc_DefaultParam_NumMemoPositions(0), C_PARAMRUNTIMELOCATION_BITLENGTH + C_EXTERNALOSCILLATORUSED_BITLENGTH + C_DEFAULTPARMETERSINCLUDED_BITLENGTH, C_MEMOPOSITIONS_BITLENGTH)
#End Region

#Region "Read Number of PWM Channels and Number of MF Channels"
            Dim bNumPWMChMF(C_NUMMFCHANNELS_NUMPWMCHANNELS_LENGTH - 1) As Byte
            Array.Copy(FlashImageData, iFlashImageVersion3Address + 4 + 2 + 2 + PointerLength + 1, bNumPWMChMF, 0, bNumPWMChMF.Length)
            ' The channel byte holds PWM channels at bit offset 0 and MF channels at bit offset 4,
            ' each 4 bits wide; the group byte after it uses the same split.
            NumberMFChannels = clsFlashToolTools.maskBinary(bNumPWMChMF(0), C_NUMPWMCHANNELS_BITLENGTH, C_NUMMFCHANNELS_BITLENGTH)
            NumberPWMChannels = clsFlashToolTools.maskBinary(bNumPWMChMF(0), 0, C_NUMPWMCHANNELS_BITLENGTH)
#End Region

#Region "Read Number of PWM Groups and Number of MF Groups"
            Dim bNumPWMGrMFGr(C_NUMMFGROUPS_NUMPWMGROUPS_LENGTH - 1) As Byte
            Array.Copy(FlashImageData, iFlashImageVersion3Address + 4 + 2 + 2 + PointerLength + 1 + 1, bNumPWMGrMFGr, 0, bNumPWMGrMFGr.Length)
            NumberMFGroups = clsFlashToolTools.maskBinary(bNumPWMGrMFGr(0), C_NUMPWMGROUPS_BITLENGTH, C_NUMMFGROUPS_BITLENGTH)
            NumberPWMGroups = clsFlashToolTools.maskBinary(bNumPWMGrMFGr(0), 0, C_NUMPWMGROUPS_BITLENGTH)
#End Region

#Region "Read Version Info"
            ' Block 2 holds four consecutive 4-byte versions: application, configuration, OS and
            ' diagnostic. Only the diagnostic read passes True as its third argument.
            AppVersion = getVersion(iFlashImageVersion2Address, bBigEndianness, False, "")
            ConfigVersion = getVersion(iFlashImageVersion2Address + 4, bBigEndianness, False, "")
            OSVersion = getVersion(iFlashImageVersion2Address + 4 + 4, bBigEndianness, False, "")
            DiagVersion = getVersion(iFlashImageVersion2Address + 4 + 8, bBigEndianness, True, "")
#End Region

#Region "read Device Name"
            ' Read Device Name
            DeviceOrFirmwareName = getName(iFlashImageVersion1Address, C_MAX_DEVICENAME_OR_FRIMWARENAME_LENGTH)
#End Region

#Region "Read Product Type Info Table"
            ' With 4-byte pointers an entry is 2 + 4 + 1 = 7 bytes, so entry 2 starts 14 bytes
            ' after the table start.
            Dim iProductTypeInfoTableEntrySize As Integer = _
                2 + PointerLength + C_MAXKNOWNHWREVISION_LENGTH
            '    |             |    'Hardware Revision (1 Byte)
            '    |             'Product Name Pointer
            '    'Product ID/Product Type (2 Bytes)
            SupportedProductInfoList = New List(Of clsProductInfoTableEntry)
            For iCount As Integer = 0 To iNumberOfProductTypes - 1
                Dim iCurrentProductTypeTableEntryPointer As Integer = iProductTypeInfoTableStartAddress + iCount * iProductTypeInfoTableEntrySize
                SupportedProductInfoList.Add(getProductTypeInfoTableEntry(iCurrentProductTypeTableEntryPointer))
            Next
#End Region

            ' Parse done
            bReturnValue = True
        Catch ex As Exception
            bReturnValue = False
        End Try

        Return bReturnValue
    End Function

#Region "Local Functions"
    ''' <summary>
    ''' Entries are read in little-endian order whatever the header's Endian is. The name pointer
    ''' is relocated like the header pointers.
    ''' </summary>
    Private Function getProductTypeInfoTableEntry(ByVal intActualTableEntryPointer As Integer) As clsProductInfoTableEntry
        Dim oReturnValue As New clsProductInfoTableEntry

        ' Product Type ID (12 Bit): low 4 Bits of the 2. Byte are the upper 4 Bits of the ID
        Dim intProductNamePointer As Integer = _
            clsFlashToolTools.ConvertByteArray2Int(FlashImageData, _
                                 intActualTableEntryPointer + 2, _
                                 PointerLength, _
                                 False, _
                                 False)
        intProductNamePointer = (intProductNamePointer - FlashAppHeaderInfoParser.AddressOffset) Mod FlashAppHeaderInfoParser.StartAddressModulo
        ' The 12-bit ID is the first byte plus the low nibble of the second byte shifted up 8;
        ' bytes 0x34, 0x12 give 0x234, and the second byte's high nibble is ignored.
        oReturnValue.ProductType = CType(((FlashImageData(intActualTableEntryPointer + 1) And &HF) << 8) + FlashImageData(intActualTableEntryPointer), enProductType)
        ' Product names are read with a maximum length of 32.
        oReturnValue.ProductName = getName(intProductNamePointer, 32)
        ' The hardware revision byte follows the name pointer at +2+PointerLength.
        oReturnValue.MaxKnownHWRev = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, intActualTableEntryPointer + 2 + PointerLength, 1, False, False)

        Return oReturnValue
    End Function
#End Region

    Public Overrides Function ToString() As String
        ' Builds a tab-aligned multi-line report of the parsed properties, grouped by blank lines;
        ' values that parseAppHeaderInfo does not set are taken from the base class as they stand.
        Dim oReturnValue As New System.Text.StringBuilder

        Try
            oReturnValue.AppendLine("AppHeader:" & vbTab & vbTab & AppInfoID.ToString)

            oReturnValue.AppendLine("Device:" & vbTab & vbTab & vbTab & DeviceOrFirmwareName)
            oReturnValue.AppendLine("ProductLine:" & vbTab & vbTab & ProductLine.ToString)
            oReturnValue.AppendLine("FirmwareType:" & vbTab & vbTab & FirmwareType.ToString)
            oReturnValue.AppendLine("BuildType:" & vbTab & vbTab & BuildType.ToString)
            oReturnValue.AppendLine("")

            ' The application line prints AppVersion3String, while the other three lines print the
            ' plain version strings.
            oReturnValue.AppendLine("AppVersion:" & vbTab & vbTab & AppVersion3String)
            oReturnValue.AppendLine("ConfigVersion:" & vbTab & vbTab & ConfigVersionString)
            oReturnValue.AppendLine("OSVersion:" & vbTab & vbTab & OSVersionString)
            oReturnValue.AppendLine("DiagVersion:" & vbTab & vbTab & DiagVersionString)
            oReturnValue.AppendLine("")

            oReturnValue.AppendLine("Build date:" & vbTab & vbTab & BuildDateString)
            oReturnValue.AppendLine("Build time:" & vbTab & vbTab & BuildTimeString)
            oReturnValue.AppendLine("")

            oReturnValue.AppendLine("Param. Runtime Loc.:" & vbTab & ParameterRuntimeLocation.ToString)
            oReturnValue.AppendLine("Ext. Oscillator:" & vbTab & vbTab & ExternalOscillatorUsed.ToString)
            oReturnValue.AppendLine("Default PS incl.:" & vbTab & vbTab & DefaultParameterSetIncluded.ToString)
            oReturnValue.AppendLine("")

            oReturnValue.AppendLine("MCUType:" & vbTab & vbTab & MCUType.ToString)
            oReturnValue.AppendLine("MCUGroup:" & vbTab & vbTab & MCUGroup.ToString)
            oReturnValue.AppendLine("MCUModel:" & vbTab & vbTab & MCUModel.ToString)
            oReturnValue.AppendLine("MCUCoreFrequ.:" & vbTab & vbTab & MCUCoreFrequency.ToString)
            oReturnValue.AppendLine("")

            oReturnValue.AppendLine("MotorChannels:" & vbTab & vbTab & NumberMotorChannels.ToString)
            oReturnValue.AppendLine("PWMChannels:" & vbTab & vbTab & NumberPWMChannels.ToString)
            oReturnValue.AppendLine("MFChannels:" & vbTab & vbTab & NumberMFChannels.ToString)

            oReturnValue.AppendLine("MotorGroups:" & vbTab & vbTab & NumberMotorGroups.ToString)
            oReturnValue.AppendLine("PWMGroups:" & vbTab & vbTab & NumberPWMGroups.ToString)
            oReturnValue.AppendLine("MFGroups:" & vbTab & vbTab & NumberMFGroups.ToString)

            oReturnValue.AppendLine("MemoPositions:" & vbTab & vbTab & NumberMemoPositions.ToString)
            oReturnValue.AppendLine("")

            oReturnValue.AppendLine("Supported Products:")
            ' For Each over a list that is still Nothing, as before any parse, throws; the catch
            ' below then ends the report.
            For Each oProductTypeTableEntry As clsAppInfoHeaderAbstract.clsProductInfoTableEntry In SupportedProductInfoList
                ' Each supported product prints as name/type followed by the highest known
                ' hardware revision.
                oReturnValue.AppendLine(oProductTypeTableEntry.ProductName.ToString & "/" & oProductTypeTableEntry.ProductType.ToString & "   HW up to Rev. " & oProductTypeTableEntry.MaxKnownHWRev.ToString)
            Next
        Catch ex As Exception
            ' Lines appended before the exception stay in the output, so a partial report ends
            ' with this line rather than being discarded.
            oReturnValue.AppendLine("No further info available!")
        End Try

        Return oReturnValue.ToString
    End Function
End Class
