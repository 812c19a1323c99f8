''' <summary>
''' Reads the revision-0 application header out of a flash image and fills the header properties
''' inherited from clsAppInfoHeaderAbstract. parseAppHeaderInfo follows three pointers stored one
''' after another behind the magic number, turns each into an index into FlashImageData, and reads
''' the name, the application version and the build date and time text from there. This layout has
''' no product table, so a one-entry product list is built from the name. ToString only formats what
''' the parse stored, so it gives meaningful text only after parseAppHeaderInfo has run.
''' </summary>
Public Class clsAppInfoHeaderRev0
    Inherits clsAppInfoHeaderAbstract

#Region "Properties"
    Public Overrides ReadOnly Property AppInfoID As enAPPINFO_ID

        Get
            Return enAPPINFO_ID.Rev0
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
    ''' Returns True when every read succeeded and False when any of them threw. Properties assigned
    ''' before the failing read keep their new values, so a False result can leave the object partly
    ''' filled.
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
            Dim intAppVersionAddr As Integer = 0
            Dim intBuildDateAddr As Integer = 0
            Dim intBuildTimeAddr As Integer = 0

            Dim blnIsBigEndian = (Endian = IAppInfoHeader.enEndian.BigEndian)


            ' Pointer slots start one byte after the magic number and sit PointerLength bytes
            ' apart: version first, then build date, then name. Each stored value is a target
            ' address, so subtracting AdressOffset and wrapping by StartAddressModulo gives an
            ' array index. For example, with an offset of 0x1000 and a modulo of 0x10000, a stored
            ' 0x11200 becomes index 0x200.
            intAppVersionAddr = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, AppHeaderByteArrayAddress + MagicNumberLength + 1, PointerLength, blnIsBigEndian, False) 'UInt32
            intAppVersionAddr = (intAppVersionAddr - Me.FlashData.AdressOffset) Mod Me.FlashData.StartAddressModulo '#*0x20000000
            intBuildDateAddr = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, AppHeaderByteArrayAddress + MagicNumberLength + 1 + (PointerLength + 0), PointerLength, blnIsBigEndian, False) 'UInt32
            intBuildDateAddr = (intBuildDateAddr - Me.FlashData.AdressOffset) Mod Me.FlashData.StartAddressModulo '#*0x20000000
            intAppDataAddr = clsFlashToolTools.ConvertByteArray2Int(FlashImageData, AppHeaderByteArrayAddress + MagicNumberLength + 1 + (PointerLength * 2), PointerLength, blnIsBigEndian, False) 'UInt32
            intAppDataAddr = (intAppDataAddr - Me.FlashData.AdressOffset) Mod Me.FlashData.StartAddressModulo '#*0x20000000

            Me.DeviceOrFirmwareName = Me.getName(intAppDataAddr, 32)
            Me.AppVersion = Me.getVersion(intAppVersionAddr, blnIsBigEndian, False, "")

            ' In this layout the build date pointer leads straight to the date text, and the time
            ' text follows 12 bytes later. A date at index 0x400 therefore puts the time at 0x40C.
            intBuildTimeAddr = intBuildDateAddr + 12
            Me.BuildDateString = Me.getBuildDate(intBuildDateAddr)
            Me.BuildTimeString = Me.getBuildTime(intBuildTimeAddr)

            ' The single entry gets type UNKNOWN and -1 for both hardware revision bounds because
            ' the layout stores neither. Code that walks SupportedProductInfoList still finds one
            ' product named after the firmware.
            Me.SupportedProductInfoList = New List(Of clsProductInfoTableEntry)
            Dim tmp As New clsProductInfoTableEntry
            tmp.ProductName = Me.DeviceOrFirmwareName
            tmp.ProductType = enProductType.UNKNOWN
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
        ' If a property read throws, the lines already appended are kept and the fallback sentence
        ' is added after them.
        Try

            strReturn &= "AppHeader:" & vbTab & Me.AppInfoID.ToString & vbCrLf
            strReturn &= "Device:" & vbTab & vbTab & Me.DeviceOrFirmwareName & vbCrLf
            strReturn &= "Version:" & vbTab & vbTab & Me.AppVersion3String & vbCrLf
            strReturn &= "Build date:" & vbTab & Me.BuildDateString & vbCrLf
            strReturn &= "Build time:" & vbTab & Me.BuildTimeString & vbCrLf

        Catch ex As Exception
            strReturn &= "No further info available!"
        End Try
        Return strReturn
    End Function
#End Region

End Class
