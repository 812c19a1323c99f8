Option Explicit On
Option Strict On

Imports GarroVik.Communication

''' <summary>
''' Second Version of the App Info Header
''' </summary>
''' <remarks></remarks>
Public Class clsAppInfoHeaderRev1
  Inherits clsAppInfoHeaderAbstract

  ''' <summary>
  ''' ProductType and BuildType share one 16-bit field, 12 + 4 bits = 2 bytes.
  ''' </summary>
  Const C_PRODUCTTYPE_BITLENGTH As Integer = 12
  Const C_BUILDTYPE_BITLENGTH As Integer = 4
  Const C_PRODUCTTYPE_BUILDTYPE_LENGTH As Integer = 2 'bytes

  ''' <summary>
  ''' Creates a new Rev1 AppHeader Instance to access
  ''' </summary>
  ''' <param name="oFlashAppHeaderInfoParser"></param>
  ''' <remarks></remarks>
  Public Sub New(ByRef oFlashAppHeaderInfoParser As clsFlashAppHeaderInfoParser, ByVal oEndianess As IAppInfoHeader.enEndian)
    MyBase.New(oFlashAppHeaderInfoParser, oEndianess)
  End Sub

  ''' <summary>
  ''' Creates a new Rev1 AppHeader Instance to access
  ''' </summary>
  ''' <param name="oFlashAppHeaderInfoParser"></param>
  ''' <remarks></remarks>
  Public Sub New(ByRef oFlashAppHeaderInfoParser As clsFlashAppHeaderInfoParser, ByVal oTargetPlatform As enTargetPlatformType, ByVal oEndianess As IAppInfoHeader.enEndian)
    MyBase.New(oFlashAppHeaderInfoParser, oTargetPlatform, oEndianess)
  End Sub

  Public Overrides ReadOnly Property AppInfoID As enAPPINFO_ID
    Get
      Return enAPPINFO_ID.Rev1
    End Get
  End Property

  ''' <summary>
  ''' Parses the info of the Application Image Header into this object. Depending on the Header Type, different values will be parsed.
  ''' Returns SUCCESS (true) or ERROR (false)
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Friend Overrides Function parseAppHeaderInfo() As Boolean

    Dim bOK As Boolean = True

    Try

      'Hierarchical Parsing Approach
      'Read Parameterset from Image Content
      'read pointer content from current start pointer
      'read character array content from the pointers we read before
      'parse into individual data types (Versions, enumerations...)
      'finished

      Dim iPointer2CRCBlockOrganization As Integer = 0
      Dim iPointer2AppVersion As Integer = 0
      Dim iPointer2DeviceName As Integer = 0
      Dim iByteArrayAddr As Integer = 0
      Dim iProductTypeAddress As Integer = 0
      Dim iOffsetIf2Pointers As Integer

      iOffsetIf2Pointers = CInt(IIf(TargetPlatform = enTargetPlatformType.PIC, 0, 0))

      'Reads the Endian to use
      Dim bBigEndian As Boolean = (Endian = IAppInfoHeader.enEndian.BigEndian)

      'Read the 3 pointers
      iPointer2CRCBlockOrganization = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, Me.AppHeaderByteArrayAddress + Me.MagicNumberLength + 1 + 1 * Me.PointerLength + iOffsetIf2Pointers, Me.PointerLength, bBigEndian, False)
      iPointer2CRCBlockOrganization = ((iPointer2CRCBlockOrganization - Me.FlashAppHeaderInfoParser.AddressOffset) Mod Me.FlashAppHeaderInfoParser.StartAddressModulo)
      iPointer2AppVersion = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, Me.AppHeaderByteArrayAddress + Me.MagicNumberLength + 1 + 0 * Me.PointerLength, Me.PointerLength, bBigEndian, False)
      iPointer2AppVersion = ((iPointer2AppVersion - Me.FlashAppHeaderInfoParser.AddressOffset) Mod Me.FlashAppHeaderInfoParser.StartAddressModulo)
      iPointer2DeviceName = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, Me.AppHeaderByteArrayAddress + Me.MagicNumberLength + 1 + 2 * Me.PointerLength + 2 * iOffsetIf2Pointers, Me.PointerLength, bBigEndian, False)
      iPointer2DeviceName = ((iPointer2DeviceName - Me.FlashAppHeaderInfoParser.AddressOffset) Mod Me.FlashAppHeaderInfoParser.StartAddressModulo)

      'Read out the ASCII-String DeviceName
      Me.DeviceOrFirmwareName = Me.getName(iPointer2DeviceName, C_MAX_DEVICENAME_OR_FRIMWARENAME_LENGTH)

      'Read out AppVersion
      Me.AppVersion = Me.getVersion(iPointer2AppVersion, bBigEndian, False, "")

      'reads the pointer to the build date
      Dim iPointer2BuildDateStruct As Integer = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, iPointer2CRCBlockOrganization, Me.PointerLength, bBigEndian, False)
      Dim iPointer2BuildTime As Integer = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, iPointer2CRCBlockOrganization + (Me.PointerLength + iOffsetIf2Pointers), Me.PointerLength, bBigEndian, False)
      iPointer2BuildTime = ((iPointer2BuildTime - Me.FlashAppHeaderInfoParser.AddressOffset) Mod Me.FlashAppHeaderInfoParser.StartAddressModulo)

      iPointer2BuildDateStruct = ((iPointer2BuildDateStruct - Me.FlashAppHeaderInfoParser.AddressOffset) Mod Me.FlashAppHeaderInfoParser.StartAddressModulo)


      'Read out BuildDate from pointer to CRCBlockOrganization...must be very near to BuildDate
      iByteArrayAddr = iPointer2BuildDateStruct
      Me.BuildDateString = Me.getBuildDate(iByteArrayAddr)

      'Read out the BuildTimeStamp...must be directly after the BuildDate in memory
      Me.BuildTimeString = Me.getBuildTime(iPointer2BuildTime)

      'Read out ProductType
      Dim oProductType As enProductType = enProductType.UNKNOWN
      ' The pointer at index 3, after the magic number and the extra byte, leads to the
      ' product/build type field.
      iProductTypeAddress = clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, Me.AppHeaderByteArrayAddress + Me.MagicNumberLength + 1 + (3 * iOffsetIf2Pointers) + 3 * Me.PointerLength, Me.PointerLength, bBigEndian, False)
      iProductTypeAddress = ((iProductTypeAddress - Me.FlashAppHeaderInfoParser.AddressOffset) Mod Me.FlashAppHeaderInfoParser.StartAddressModulo)

      Dim btarProductTypeBuildType() As Byte = New Byte(C_PRODUCTTYPE_BUILDTYPE_LENGTH - 1) {}
      ' Array.Copy throws on a negative index or when fewer than 2 bytes remain, which ends
      ' parsing with False.
      Array.Copy(Me.FlashImageData, iProductTypeAddress, btarProductTypeBuildType, 0, btarProductTypeBuildType.Length)
      If bBigEndian Then
        ' The low nibble of one byte and all of the other byte form the 12-bit product type, and
        ' the high nibble is the build type. E.g. bytes &H3A, &H45 in this branch give product
        ' type &HA45 (2629) and build type 3.
        oProductType = CType(((btarProductTypeBuildType(0) And 15) << 8) + btarProductTypeBuildType(1), enProductType)
        Me.BuildType = CType((btarProductTypeBuildType(0) And &HF0) >> C_BUILDTYPE_BITLENGTH, enBuildType)  ' we have to consider the complete 8-bit value
      Else
        oProductType = CType(((btarProductTypeBuildType(1) And 15) << 8) + btarProductTypeBuildType(0), enProductType)
        Me.BuildType = CType((btarProductTypeBuildType(1) And &HF0) >> C_BUILDTYPE_BITLENGTH, enBuildType)  ' we have to consider the complete 8-bit value
      End If


      'Read Out OS Version
      Dim iPointer2OSVersion As Integer = iProductTypeAddress + C_PRODUCTTYPE_BUILDTYPE_LENGTH
      Me.OSVersion = Me.getVersion(iPointer2OSVersion, bBigEndian, False, "")

      'Read the following for MCUTYpe and MCUGroup
      Me.MCUModel = CType(clsFlashToolTools.ConvertByteArray2Int(Me.FlashImageData, iPointer2OSVersion + 2 + 4, 2, bBigEndian, False), IBootloader.enMCUModel)

      'Create supported product info list
      SupportedProductInfoList = New List(Of clsProductInfoTableEntry)

      ' Unlike Rev0, the single entry carries the decoded product type.
      Dim oProductInfoItem As New clsProductInfoTableEntry()
      oProductInfoItem.ProductName = DeviceOrFirmwareName
      oProductInfoItem.ProductType = oProductType
      oProductInfoItem.MinKnownHWRev = -1
      oProductInfoItem.MaxKnownHWRev = -1
      SupportedProductInfoList.Add(oProductInfoItem)

      bOK = True


    Catch ex As Exception

      ' Fields set before the failure keep their values, so BuildType can already be updated while
      ' the product list is still the old one.
      bOK = False

    End Try

    Return bOK

  End Function

  Public Overrides Function ToString() As String
    Dim sInfo As String = ""
    Try
      sInfo &= "AppHeader:" & vbTab & Me.AppInfoID.ToString & vbCrLf
      sInfo &= "Device:" & vbTab & vbTab & Me.DeviceOrFirmwareName & vbCrLf
      sInfo &= "Version:" & vbTab & vbTab & Me.AppVersion3String & vbCrLf
      sInfo &= "Build date:" & vbTab & Me.BuildDateString & vbCrLf
      sInfo &= "Build time:" & vbTab & Me.BuildTimeString & vbCrLf

      sInfo &= vbCrLf & "Supported Products:" & vbCrLf

      ' After a successful parse this lists exactly the one entry built above.
      For Each oProductInfoItem As clsProductInfoTableEntry In SupportedProductInfoList
        sInfo &= "ProductType:" & vbTab & oProductInfoItem.ProductType.ToString() & vbCrLf
      Next

      sInfo &= "BuildType:" & vbTab & BuildType.ToString() & vbCrLf

      sInfo &= "OSVersion:" & vbTab & OSVersionString & vbCrLf
      sInfo &= "MCUType:" & vbTab & MCUType.ToString() & vbCrLf
      sInfo &= "MCUGroup:" & vbTab & MCUGroup.ToString() & vbCrLf
      sInfo &= "MCUModel:" & vbTab & MCUModel.ToString() & vbCrLf

    Catch ex As Exception

      sInfo &= "No further info available!"

    End Try

    Return sInfo
  End Function


End Class
