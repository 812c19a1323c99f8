' Decodes the revision-2 application header of a flash image, which replaces the single product
' type of older layouts with a product info table and adds MCU and channel configuration.
' parseAppHeaderInfo reads three pointers, an entry count and a table pointer after the magic
' number, and converts each pointer into an index in FlashImageData. It then walks an MCU block, a
' date/time pointer pair, a block of four versions and the name. getProductTypeInfoTableEntry is
' called once per table entry to fill SupportedProductInfoList, and ToString only formats what the
' parse stored.
Imports System.Text

''' <summary>
''' Each *_LENGTH constant below divides the summed bit widths of one packed field group by 8,
''' giving the number of bytes copied for that group.
''' </summary>
Public Class clsAppInfoHeaderRev2
    Inherits clsAppInfoHeaderAbstract
    ''' <summary>
    ''' Product line, firmware type and build type fill 4 + 8 + 4 = 16 bits, so their group spans 2
    ''' bytes.
    ''' </summary>
    Private Const C_PRODUCTLINE_BITLENGTH As Integer = 4
    Private Const C_FIRMWARETYPE_BITLENGTH As Integer = 8
    Private Const C_BUILDTYPE_BITLENGTH As Integer = 4
    Private Const C_PRODUCTLINE_FIRMWARETYPE_BUILDTYPE_LENGTH As Integer = (C_PRODUCTLINE_BITLENGTH + C_FIRMWARETYPE_BITLENGTH + C_BUILDTYPE_BITLENGTH) \ 8

    ''' <summary>
    ''' Runtime location, oscillator flag, default-set flag and memo count add up to 2 + 1 + 1 + 4 =
    ''' 8 bits, one byte. The bit offsets passed to maskBinary later are the running sums 0, 2, 3
    ''' and 4.
    ''' </summary>
    Private Const C_PARAMRUNTIMELOCATION_BITLENGTH As Integer = 2
    Private Const C_EXTERNALOSCILLATORUSED_BITLENGTH As Integer = 1
    Private Const C_DEFAULTPARMETERSINCLUDED_BITLENGTH As Integer = 1
    Private Const C_MEMOPOSITIONS_BITLENGTH As Integer = 4
    Private Const C_PARAMRUNTIMELOCATION_EXTOSCILLATORUSED_DEFAULTPARAMETERSINCL_MEMOPOSITIONS_LENGTH As Integer = (C_PARAMRUNTIMELOCATION_BITLENGTH + C_EXTERNALOSCILLATORUSED_BITLENGTH + C_DEFAULTPARMETERSINCLUDED_BITLENGTH + C_MEMOPOSITIONS_BITLENGTH) \ 8

    ''' <summary>
    ''' MF and PWM channel counts share one byte as two 4-bit fields, and the group counts below are
    ''' packed the same way.
    ''' </summary>
    Private Const C_NUMMFCHANNELS_BITLENGTH As Integer = 4
    Private Const C_NUMPWMCHANNELS_BITLENGTH As Integer = 4
    Private Const C_NUMMFCHANNELS_NUMPWMCHANNELS_LENGTH As Integer = (C_NUMMFCHANNELS_BITLENGTH + C_NUMPWMCHANNELS_BITLENGTH) \ 8

    Private Const C_NUMMFGROUPS_BITLENGTH As Integer = 4
    Private Const C_NUMPWMGROUPS_BITLENGTH As Integer = 4
    Private Const C_NUMMFGROUPS_NUMPWMGROUPS_LENGTH As Integer = (C_NUMMFGROUPS_BITLENGTH + C_NUMPWMGROUPS_BITLENGTH) \ 8

    Private Const C_PRODUCTTYPE_BITLENGTH As Integer = 12
    ''' <summary>
    ''' Each product info table entry ends with this one-byte maximum hardware revision, after a
    ''' two-byte product type and a name pointer.
    ''' </summary>
    Private Const C_MAXKNOWNHWREVISION_LENGTH As Integer = 1

#Region "Properties"
    Public Overrides ReadOnly Property AppInfoID As enAPPINFO_ID
        Get
            Return enAPPINFO_ID.Rev2
        End Get
    End Property

#End Region

#Region "Constructors"
    Public Sub New(ByRef oFlashData As clsFlashAppHeaderInfo, ByVal oEndianess As Garrovik.FlashTool.IAppInfoHeader.enEndian)
        MyBase.New(oFlashData, oEndianess)

    End Sub

    Public Sub New(ByRef oFlashData As clsFlashAppHeaderInfo, ByVal oTargetPlatform As enTargetPlatformType, ByVal oEndianess As Garrovik.FlashTool.IAppInfoHeader.enEndian)
        MyBase.New(oFlashData, oTargetPlatform, oEndianess)

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns True after every field is read and False if any step throws. Properties set before a
    ''' failure keep their new values, and SupportedProductInfoList is replaced only once all
    ''' earlier reads have succeeded.
    ''' </summary>
    Friend Overrides Function parseAppHeaderInfo() As Boolean
        Dim blnStatus As Boolean = True
        'revision-overview:
        'Rev0:		pointer + 32bit-version + name(32) + product type  + pointer(date, time)				-> DLU
        'Rev 1:		pointer + 32bit-version + name(32) + product type  + pointer(date, time) + buildtype
        'Rev 2:     pointer + 32bit-version + name(32) + product type + pointer(version) + ...  
        'Rev 3:     pointer + 32bit-version + name(32) + +Pointer(cfg_version, OS-version, ...Productinfo-Table) + ...  
        'Rev 4:		pointer + 32bit-version + name(32) + +Pointer(cfg_version, OS-version, ...Productinfo-Table) + ...  + Pointer(DiagVersion)
        'Rev 5:		pointer + 32bit-version + name(32) + +Pointer(cfg_version, OS-version, ...Productinfo-Table) + ...  + Pointer(UDEVersion)

        '-> beim auslesen unterschiede zwischen Rev0, 1, 2 und 3,4,5..n
        'getMagicNumber
        '('getPointerAddr
        'getAppVersion (32Bit)
        'getName (clsFlashData.DeviceOrFirmwareName)
        'rev0, rev1: getProductType
        'rev0,1: getBuildDate,getBuildTime
        'rev1: getBuildType
        'rev: > 1: gefProductInfoTable
        Try
            Dim intNameAddr As Integer = 0
            Dim intMCUCoreFrequenceAddr As Integer = 0
            Dim iNo As Integer
            Dim intProductInfoTableStartAddr As Integer = 0
            Dim intNoProductInfoTableEntries As Integer = 0
            Dim bytConfigChannelsMemoPosByte(0 To C_PARAMRUNTIMELOCATION_EXTOSCILLATORUSED_DEFAULTPARAMETERSINCL_MEMOPOSITIONS_LENGTH - 1) As Byte
            Dim bytNumMFChannelsNumPWMChannels(0 To C_NUMMFCHANNELS_NUMPWMCHANNELS_LENGTH - 1) As Byte
            Dim bytNumMFGroupsNumPWMGroups(0 To C_NUMMFGROUPS_NUMPWMGROUPS_LENGTH - 1) As Byte
            Dim intVersionsAddr As Integer = 0

            Dim blnIsBigEndian = (Endian = IAppInfoHeader.enEndian.BigEndian)

            ' After the magic number and one further byte come pointers to the MCU block, the
            ' versions block and the name. Next is a one-byte entry count, and directly after it,
            ' with no padding, the product info table pointer. With PointerLength 4, the count
            ' sits 12 bytes past the first pointer and the table pointer 13 bytes past it.
            intMCUCoreFrequenceAddr = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, AppHeaderByteArrayAddress + MagicNumberLength + 1, PointerLength, blnIsBigEndian, False)    'UInt32 (MCU-Frequenz)
            ' Stored pointers are target addresses; subtracting AdressOffset and wrapping by
            ' StartAddressModulo turns each into an index into FlashImageData.
            intMCUCoreFrequenceAddr = (intMCUCoreFrequenceAddr - Me.FlashData.AdressOffset) Mod Me.FlashData.StartAddressModulo '#*0x20000000

            intVersionsAddr = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, AppHeaderByteArrayAddress + MagicNumberLength + 1 + (PointerLength * 1), PointerLength, blnIsBigEndian, False)    'UInt32 (Versions)
            intVersionsAddr = (intVersionsAddr - Me.FlashData.AdressOffset) Mod Me.FlashData.StartAddressModulo '#*0x20000000

            intNameAddr = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, AppHeaderByteArrayAddress + MagicNumberLength + 1 + (PointerLength * 2), PointerLength, blnIsBigEndian, False)    'UInt32 (Name)
            intNameAddr = (intNameAddr - Me.FlashData.AdressOffset) Mod Me.FlashData.StartAddressModulo '#*0x20000000

            intNoProductInfoTableEntries = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, AppHeaderByteArrayAddress + MagicNumberLength + 1 + (PointerLength * 3), 1, blnIsBigEndian, False)    ' Number of product info table entries (8-Bit)
            intProductInfoTableStartAddr = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, AppHeaderByteArrayAddress + MagicNumberLength + 1 + (PointerLength * 3) + 1, PointerLength, blnIsBigEndian, False)    'UInt32 (ProductInfoTable)
            intProductInfoTableStartAddr = (intProductInfoTableStartAddr - Me.FlashData.AdressOffset) Mod Me.FlashData.StartAddressModulo

            ' The MCU block opens with the 4-byte core frequency. Then come the 2-byte product
            ' line/firmware/build word at +4, the 2-byte MCU model at +6, the date/time table
            ' pointer at +8, and three single configuration bytes after that pointer.
            Me.MCUCoreFrequency = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, intMCUCoreFrequenceAddr, 4, blnIsBigEndian, False)   '32Bit MCU-Frequenz

            ' The buffer is resized to the 2-byte word before copying; it is resized again to one
            ' byte for the configuration byte further on.
            ReDim bytConfigChannelsMemoPosByte(0 To C_PRODUCTLINE_FIRMWARETYPE_BUILDTYPE_LENGTH - 1)
            Array.Copy(Me.FlashImageData, intMCUCoreFrequenceAddr + 4, bytConfigChannelsMemoPosByte, 0, bytConfigChannelsMemoPosByte.Length)
            If blnIsBigEndian Then
                Me.ProductLine = CType((bytConfigChannelsMemoPosByte(1) And &HF), enProductLine)
                Me.BuildType = CType((bytConfigChannelsMemoPosByte(0) And &HF0) >> C_BUILDTYPE_BITLENGTH, enBuildType)
                Me.FirmwareType = CType(((bytConfigChannelsMemoPosByte(0) And &HF) << C_PRODUCTLINE_BITLENGTH) + ((bytConfigChannelsMemoPosByte(1) And &HF0) >> C_BUILDTYPE_BITLENGTH), enFirmwareType)
            Else
                ' Little endian swaps the two bytes, so 0x5C, 0x3A decode to the same three
                ' values.
                Me.ProductLine = CType(bytConfigChannelsMemoPosByte(0) And &HF, enProductLine)
                Me.BuildType = CType((bytConfigChannelsMemoPosByte(1) And &HF0) >> C_BUILDTYPE_BITLENGTH, enBuildType)
                Me.FirmwareType = CType(((bytConfigChannelsMemoPosByte(1) And &HF) << C_PRODUCTLINE_BITLENGTH) + ((bytConfigChannelsMemoPosByte(0) And &HF0) >> C_BUILDTYPE_BITLENGTH), enFirmwareType)
            End If

            Me.MCUModel = CType(clsFlashToolTools.ConvertByteArray2Int(FlashImageData, intMCUCoreFrequenceAddr + 4 + 2, 2, blnIsBigEndian, False), enMCUModel)

            Dim intBuildTimeAddr As Integer = 0
            ' The pointer at +8 leads to a table of two pointers, date first and time second. The
            ' raw date pointer is parked in intBuildDateActAddr because
            ' intConfigBUildDateProductInfoAddr must still address the table while the time
            ' pointer is read. Only afterwards does it receive the converted date index.
            Dim intConfigBUildDateProductInfoAddr As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, intMCUCoreFrequenceAddr + 4 + 2 + 2, PointerLength, blnIsBigEndian, False) 'UInt32
            intConfigBUildDateProductInfoAddr = (intConfigBUildDateProductInfoAddr - Me.FlashData.AdressOffset) Mod Me.FlashData.StartAddressModulo '#*0x20000000

            Dim intBuildDateActAddr As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, intConfigBUildDateProductInfoAddr + 0, PointerLength, blnIsBigEndian, False) 'UInt32
            intBuildTimeAddr = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, intConfigBUildDateProductInfoAddr + PointerLength, PointerLength, blnIsBigEndian, False) 'UInt32
            intBuildTimeAddr = (intBuildTimeAddr - Me.FlashData.AdressOffset) Mod Me.FlashData.StartAddressModulo '#*0x20000000

            intConfigBUildDateProductInfoAddr = (intBuildDateActAddr - Me.FlashData.AdressOffset) Mod Me.FlashData.StartAddressModulo '#*0x20000000

            Me.BuildDateString = Me.getBuildDate(intConfigBUildDateProductInfoAddr)
            Me.BuildTimeString = Me.getBuildTime(intBuildTimeAddr)

            ' The configuration byte sits right after the date/time table pointer. Each flag is
            ' True when its masked bit is nonzero.
            ReDim bytConfigChannelsMemoPosByte(0 To C_PARAMRUNTIMELOCATION_EXTOSCILLATORUSED_DEFAULTPARAMETERSINCL_MEMOPOSITIONS_LENGTH - 1)
            Array.Copy(Me.FlashImageData, intMCUCoreFrequenceAddr + 4 + 2 + 2 + PointerLength, bytConfigChannelsMemoPosByte, 0, bytConfigChannelsMemoPosByte.Length)

            Me.ParameterRuntimeLocation = CType(clsFlashToolTools.maskBinary(bytConfigChannelsMemoPosByte(0), 0, C_PARAMRUNTIMELOCATION_BITLENGTH), enParameterRuntimeLocation)
            Me.ExternalOscillatorUsed = (clsFlashToolTools.maskBinary(bytConfigChannelsMemoPosByte(0), C_PARAMRUNTIMELOCATION_BITLENGTH, C_EXTERNALOSCILLATORUSED_BITLENGTH) <> 0)
            Me.DefaultParameterSetIncluded = (clsFlashToolTools.maskBinary(bytConfigChannelsMemoPosByte(0), C_PARAMRUNTIMELOCATION_BITLENGTH + C_EXTERNALOSCILLATORUSED_BITLENGTH, C_DEFAULTPARMETERSINCLUDED_BITLENGTH) <> 0)
            Me.NumberMemoPositions = clsFlashToolTools.maskBinary(bytConfigChannelsMemoPosByte(0), C_PARAMRUNTIMELOCATION_BITLENGTH + C_EXTERNALOSCILLATORUSED_BITLENGTH + C_DEFAULTPARMETERSINCLUDED_BITLENGTH, C_MEMOPOSITIONS_BITLENGTH)

            ReDim bytNumMFChannelsNumPWMChannels(0 To C_NUMMFCHANNELS_NUMPWMCHANNELS_LENGTH - 1)
            ' The following byte gives the MF channel count from bit offset 4 and the PWM channel
            ' count from bit offset 0, each 4 bits wide.
            Array.Copy(Me.FlashImageData, intMCUCoreFrequenceAddr + 4 + 2 + 2 + PointerLength + 1, bytNumMFChannelsNumPWMChannels, 0, bytNumMFChannelsNumPWMChannels.Length)
            Me.NumberMFChannels = clsFlashToolTools.maskBinary(bytNumMFChannelsNumPWMChannels(0), C_NUMPWMCHANNELS_BITLENGTH, C_NUMMFCHANNELS_BITLENGTH)
            Me.NumberPWMChannels = clsFlashToolTools.maskBinary(bytNumMFChannelsNumPWMChannels(0), 0, C_NUMPWMCHANNELS_BITLENGTH)

            ReDim bytNumMFGroupsNumPWMGroups(0 To C_NUMMFGROUPS_NUMPWMGROUPS_LENGTH - 1)
            ' The byte after that splits the same way: the MF group count comes from offset 4 and
            ' the PWM group count from offset 0.
            Array.Copy(Me.FlashImageData, intMCUCoreFrequenceAddr + 4 + 2 + 2 + PointerLength + 1 + 1, bytNumMFGroupsNumPWMGroups, 0, bytNumMFGroupsNumPWMGroups.Length)
            Me.NumberMFGroups = clsFlashToolTools.maskBinary(bytNumMFGroupsNumPWMGroups(0), C_NUMPWMGROUPS_BITLENGTH, C_NUMMFGROUPS_BITLENGTH)
            Me.NumberPWMGroups = clsFlashToolTools.maskBinary(bytNumMFGroupsNumPWMGroups(0), 0, C_NUMPWMGROUPS_BITLENGTH)

            ' The versions block holds four consecutive 4-byte versions: application,
            ' configuration, OS and diagnostic. Only the diagnostic one is read with True as the
            ' third argument.
            Me.AppVersion = Me.getVersion(intVersionsAddr, blnIsBigEndian, False, "")
            Me.ConfigVersion = Me.getVersion(intVersionsAddr + 4, blnIsBigEndian, False, "")
            Me.OSVersion = Me.getVersion(intVersionsAddr + 4 + 4, blnIsBigEndian, False, "")
            Me.DiagVersion = Me.getVersion(intVersionsAddr + 4 + 8, blnIsBigEndian, True, "")

            Me.DeviceOrFirmwareName = Me.getName(intNameAddr, 32)

            Me.SupportedProductInfoList = New List(Of clsProductInfoTableEntry)
            ' Each entry is two product-type bytes, a name pointer and one revision byte, so with
            ' PointerLength 4 the entries are 7 bytes apart and the entry at iNo 2 starts at the
            ' table index plus 14. A count of 0 skips the loop and leaves the list empty.
            Dim intProductInfoTableEntryLength As Integer = 2 + PointerLength + C_MAXKNOWNHWREVISION_LENGTH
            For iNo = 0 To intNoProductInfoTableEntries - 1
                Dim intTableEntry As Integer = intProductInfoTableStartAddr + (iNo * intProductInfoTableEntryLength)
                Me.SupportedProductInfoList.Add(Me.getProductTypeInfoTableEntry(intTableEntry))
            Next

            blnStatus = True
        Catch ex As Exception
            blnStatus = False
        End Try

        Return blnStatus
    End Function

    ''' <summary>
    ''' Decodes one table entry at the given image index. Unlike the header, its pointer and product
    ''' type are read little-endian whatever Endian says: the low product-type byte comes first and
    ''' the low nibble of the second byte adds bits 8-11, so 0x2A, 0x01 give 0x12A. The name pointer
    ''' is converted to an image index like the header pointers, and MaxKnownHWRev comes from the
    ''' byte after it.
    ''' </summary>
    Private Function getProductTypeInfoTableEntry(ByVal intActualTableEntryPointer As Integer) As clsProductInfoTableEntry
        Dim tmp As New clsProductInfoTableEntry
        Dim intStringAddr As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, intActualTableEntryPointer + 2, PointerLength, False, False)
        intStringAddr = (intStringAddr - Me.FlashData.AdressOffset) Mod Me.FlashData.StartAddressModulo
        tmp.ProductType = CType(((FlashImageData(intActualTableEntryPointer + 1) And &HF) << 8) + FlashImageData(intActualTableEntryPointer), enProductType)
        tmp.ProductName = getName(intStringAddr, 32)
        tmp.MaxKnownHWRev = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, intActualTableEntryPointer + 2 + PointerLength, 1, False, False)
        Return tmp
    End Function

    Public Overrides Function ToString() As String
        ' Values are printed in blocks separated by blank lines. If a property read throws, the
        ' lines appended so far remain and the fallback sentence follows them.
        Dim strReturn As New StringBuilder
        Try
            strReturn.AppendLine("AppHeader:" & vbTab & vbTab & Me.AppInfoID.ToString)
            strReturn.AppendLine("Device:" & vbTab & vbTab & vbTab & Me.DeviceOrFirmwareName)
            strReturn.AppendLine("ProductLine:" & vbTab & vbTab & Me.ProductLine.ToString)
            strReturn.AppendLine("FirmwareType:" & vbTab & vbTab & Me.FirmwareType.ToString)
            strReturn.AppendLine("BuildType:" & vbTab & vbTab & Me.BuildType.ToString)
            strReturn.AppendLine("")

            strReturn.AppendLine("AppVersion:" & vbTab & vbTab & Me.AppVersion3String)
            strReturn.AppendLine("ConfigVersion:" & vbTab & vbTab & Me.ConfigVersionString)
            strReturn.AppendLine("OSVersion:" & vbTab & vbTab & Me.OSVersionString)
            strReturn.AppendLine("DiagVersion:" & vbTab & vbTab & Me.DiagVersionString)
            strReturn.AppendLine("")

            strReturn.AppendLine("Build date:" & vbTab & vbTab & Me.BuildDateString)
            strReturn.AppendLine("Build time:" & vbTab & vbTab & Me.BuildTimeString)
            strReturn.AppendLine("")

            strReturn.AppendLine("Param. Runtime Loc.:" & vbTab & Me.ParameterRuntimeLocation.ToString)
            strReturn.AppendLine("Ext. Oscillator:" & vbTab & vbTab & Me.ExternalOscillatorUsed.ToString)
            strReturn.AppendLine("Default PS incl.:" & vbTab & vbTab & Me.DefaultParameterSetIncluded.ToString)
            strReturn.AppendLine("")

            strReturn.AppendLine("MCUType:" & vbTab & vbTab & Me.MCUType.ToString)
            strReturn.AppendLine("MCUGroup:" & vbTab & vbTab & Me.MCUGroup.ToString)
            strReturn.AppendLine("MCUModel:" & vbTab & vbTab & Me.MCUModel.ToString)
            strReturn.AppendLine("MCUCoreFrequ.:" & vbTab & vbTab & Me.MCUCoreFrequency.ToString)
            strReturn.AppendLine("")

            strReturn.AppendLine("MotorChannels:" & vbTab & vbTab & Me.NumberMotorChannels.ToString)
            strReturn.AppendLine("PWMChannels:" & vbTab & vbTab & Me.NumberPWMChannels.ToString)
            strReturn.AppendLine("MFChannels:" & vbTab & vbTab & Me.NumberMFChannels.ToString)
            strReturn.AppendLine("MotorGroups:" & vbTab & vbTab & Me.NumberMotorGroups.ToString)
            strReturn.AppendLine("PWMGroups:" & vbTab & vbTab & Me.NumberPWMGroups.ToString)
            strReturn.AppendLine("MFGroups:" & vbTab & vbTab & Me.NumberMFGroups.ToString)
            strReturn.AppendLine("MemoPositions:" & vbTab & vbTab & Me.NumberMemoPositions.ToString)
            strReturn.AppendLine("")

            strReturn.AppendLine("Supported Products:")
            For Each item As clsProductInfoTableEntry In Me.SupportedProductInfoList
                ' Each supported product prints as name/type followed by its maximum known
                ' hardware revision.
                strReturn.AppendLine(item.ProductName.ToString & "/" & item.ProductType.ToString & "   HW up to Rev. " & item.MaxKnownHWRev.ToString)
            Next

        Catch ex As Exception
            strReturn.AppendLine("No further info available!")
        End Try
        Return strReturn.ToString
    End Function
#End Region

End Class
