''' <summary>
''' Parses the revision-1 application header of a flash image into the inherited header properties.
''' parseAppHeaderInfo reads four pointers placed after the magic number and converts each to an
''' index in FlashImageData. It follows them to the version, to a two-pointer table for the build
''' date and time, to the name, and to a packed block holding product type, build type, OS version
''' and MCU model. The product type decoded there becomes the single entry of
''' SupportedProductInfoList, and ToString prints the values once the parse has filled them.
''' </summary>
Public Class clsAppInfoHeaderRev1
    Inherits clsAppInfoHeaderAbstract
    ''' <summary>
    ''' Product type and build type share one 16-bit word of 12 and 4 bits, so the group length is
    ''' (12 + 4) \ 8 = 2 bytes. That length sizes the copied buffer and also marks where the OS
    ''' version starts.
    ''' </summary>
    Private Const C_PRODUCTTYPE_BITLENGTH As Integer = 12
    Private Const C_BUILDTYPE_BITLENGTH As Integer = 4
    Private Const C_PRODUCTTYPE_BUILDTYPE_LENGTH As Integer = (C_PRODUCTTYPE_BITLENGTH + C_BUILDTYPE_BITLENGTH) \ 8

#Region "Properties"
    Public Overrides ReadOnly Property AppInfoID As enAPPINFO_ID
        Get
            Return enAPPINFO_ID.Rev1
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
    ''' Returns False as soon as any read throws, for instance when a converted pointer lands
    ''' outside FlashImageData. Fields set before that point stay assigned.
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
            Dim intAppDataAddr As Integer = 0
            Dim intBuildDateAddr As Integer = 0
            Dim intBuildTimeAddr As Integer = 0
            Dim intAppVersionAddr As Integer = 0
            Dim intProductTypeBuildTypeAddr As Integer = 0
            Dim bytProductTypeBuildType() As Byte
            ' Both IIf branches yield 0, so on every platform the pointers stay exactly
            ' PointerLength bytes apart. A nonzero value would add a gap after each pointer, both
            ' in the header and in the date/time table.
            Dim intOffset As Integer = CInt(IIf(Me.TargetPlatform = FlashTool.enTargetPlatformType.PIC, 0, 0))

            Dim enCurrentProductType As enProductType

            Dim blnIsBigEndian = (Endian = IAppInfoHeader.enEndian.BigEndian)

            ' Header slots are 0 version, 1 date/time table, 2 name and 3 product/build-type
            ' block. Each slot is converted from a target address to an array index by removing
            ' AdressOffset and wrapping by StartAddressModulo.
            intAppVersionAddr = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, AppHeaderByteArrayAddress + MagicNumberLength + 1, PointerLength, blnIsBigEndian, False) 'UInt32
            intAppVersionAddr = (intAppVersionAddr - Me.FlashData.AdressOffset) Mod Me.FlashData.StartAddressModulo '#*0x20000000
            intBuildDateAddr = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, AppHeaderByteArrayAddress + MagicNumberLength + 1 + (PointerLength + intOffset), PointerLength, blnIsBigEndian, False) 'UInt32
            intBuildDateAddr = (intBuildDateAddr - Me.FlashData.AdressOffset) Mod Me.FlashData.StartAddressModulo '#*0x20000000
            intAppDataAddr = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, AppHeaderByteArrayAddress + MagicNumberLength + 1 + (PointerLength + intOffset) * 2, PointerLength, blnIsBigEndian, False) 'UInt32
            intAppDataAddr = (intAppDataAddr - Me.FlashData.AdressOffset) Mod Me.FlashData.StartAddressModulo '#*0x20000000

            Me.DeviceOrFirmwareName = Me.getName(intAppDataAddr, 32)
            Me.AppVersion = Me.getVersion(intAppVersionAddr, blnIsBigEndian, False, "")

            'daher daten vom buildTypeAddr ermitteln

            Dim intBuildDateActAddr As Integer = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, intBuildDateAddr, PointerLength, blnIsBigEndian, False) 'UInt32
            ' The date/time table holds the date pointer followed by the time pointer. The raw
            ' date pointer is parked in intBuildDateActAddr because intBuildDateAddr must still
            ' address the table while the time pointer is read. Only afterwards is it overwritten
            ' with the converted date index.
            intBuildTimeAddr = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, intBuildDateAddr + PointerLength + intOffset, PointerLength, blnIsBigEndian, False) 'UInt32
            intBuildTimeAddr = (intBuildTimeAddr - Me.FlashData.AdressOffset) Mod Me.FlashData.StartAddressModulo '#*0x20000000
            intBuildDateAddr = (intBuildDateActAddr - Me.FlashData.AdressOffset) Mod Me.FlashData.StartAddressModulo '#*0x20000000

            Me.BuildDateString = Me.getBuildDate(intBuildDateAddr)
            Me.BuildTimeString = Me.getBuildTime(intBuildTimeAddr)

            enCurrentProductType = enProductType.UNKNOWN

            intProductTypeBuildTypeAddr = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, AppHeaderByteArrayAddress + MagicNumberLength + 1 + (PointerLength + intOffset) * 3, PointerLength, blnIsBigEndian, False) 'UInt32
            intProductTypeBuildTypeAddr = (intProductTypeBuildTypeAddr - Me.FlashData.AdressOffset) Mod Me.FlashData.StartAddressModulo '#*0x20000000

            ReDim bytProductTypeBuildType(0 To C_PRODUCTTYPE_BUILDTYPE_LENGTH - 1)
            Array.Copy(Me.FlashImageData, intProductTypeBuildTypeAddr, bytProductTypeBuildType, 0, bytProductTypeBuildType.Length)

            ' 'Big endian
            If blnIsBigEndian Then
                'PtBt(1) = Highbyte
                enCurrentProductType = CType(((bytProductTypeBuildType(0) And &HF) << 8) + bytProductTypeBuildType(1), enProductType)
                ' Big endian: the first byte carries the build type in its high nibble and
                ' product-type bits 8-11 in its low nibble, and the second byte supplies the low
                ' eight bits. Bytes 0x31, 0x2A give product type 0x12A and build type 3.
                Me.BuildType = CType((bytProductTypeBuildType(0) And &HF0) >> C_BUILDTYPE_BITLENGTH, enBuildType)
            Else
                'PtBt(0) = lowbyte 
                enCurrentProductType = CType(((bytProductTypeBuildType(1) And &HF) << 8) + bytProductTypeBuildType(0), enProductType)
                ' Little-endian images swap the two bytes, so 0x2A, 0x31 decode to the same
                ' product type 0x12A and build type 3.
                Me.BuildType = CType((bytProductTypeBuildType(1) And &HF0) >> C_BUILDTYPE_BITLENGTH, enBuildType)
            End If
            ' The OS version starts right after the two-byte word, and the 2-byte MCU model is
            ' read four bytes beyond that, so the version field spans four bytes.
            Dim intOsDiagVersAddr As Integer = intProductTypeBuildTypeAddr + C_PRODUCTTYPE_BUILDTYPE_LENGTH
            Me.OSVersion = Me.getVersion(intOsDiagVersAddr, blnIsBigEndian, False, "")
            Me.MCUModel = CType(clsFlashToolTools.ConvertByteArray2Int(FlashImageData, intProductTypeBuildTypeAddr + C_PRODUCTTYPE_BUILDTYPE_LENGTH + 4, 2, blnIsBigEndian, False), enMCUModel)

            ' Only one entry is built, holding the decoded product type and -1 for both hardware
            ' revision bounds since this layout stores none.
            Me.SupportedProductInfoList = New List(Of clsProductInfoTableEntry)
            Dim tmp As New clsProductInfoTableEntry
            tmp.ProductName = Me.DeviceOrFirmwareName
            tmp.ProductType = enCurrentProductType
            tmp.MinKnownHWRev = -1
            tmp.MaxKnownHWRev = -1
            Me.SupportedProductInfoList.Add(tmp)

            blnStatus = True
        Catch ex As Exception
            blnStatus = False
        End Try

        Return blnStatus
    End Function


    Public Overrides Function ToString() As String
        Dim strReturn As String = ""
        ' If any read throws, the text built so far is kept and the fallback sentence is appended,
        ' including when SupportedProductInfoList was never assigned and the loop below fails.
        Try

            strReturn &= "AppHeader:" & vbTab & Me.AppInfoID.ToString & vbCrLf
            strReturn &= "Device:" & vbTab & vbTab & Me.DeviceOrFirmwareName & vbCrLf
            strReturn &= "Version:" & vbTab & vbTab & Me.AppVersion3String & vbCrLf
            strReturn &= "Build date:" & vbTab & Me.BuildDateString & vbCrLf
            strReturn &= "Build time:" & vbTab & Me.BuildTimeString & vbCrLf

            strReturn &= vbCrLf & "Supported Products:" & vbCrLf
            For Each item As clsProductInfoTableEntry In Me.SupportedProductInfoList
                strReturn &= "ProductType:" & vbTab & item.ProductType.ToString & vbCrLf
            Next
            strReturn &= "BuildType:" & vbTab & Me.BuildType.ToString & vbCrLf
            strReturn &= "OSVersion:" & vbTab & Me.OSVersionString & vbCrLf
            strReturn &= "MCUType:" & vbTab & Me.MCUType.ToString & vbCrLf
            strReturn &= "MCUGroup:" & vbTab & Me.MCUGroup.ToString & vbCrLf
            strReturn &= "MCUModel:" & vbTab & Me.MCUModel.ToString & vbCrLf

        Catch ex As Exception
            strReturn &= "No further info available!"
        End Try
        Return strReturn
    End Function
#End Region

End Class
