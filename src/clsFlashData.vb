' Holds one flash image buffer, maps it onto target addresses for the bootloader in use, and finds
' the application header inside it. Every assignment of the image bytes replaces
' AppHeaderInfoParser with a new parser over those bytes, so header queries always work on the
' current buffer. The first index of the write window depends on the bootloader, and LD and
' HID_TLE987 have minimum offsets. parseAppHeader tries each target platform's fixed header offset
' in turn. If none matches, it hands the search to the parser's own scan.
Imports GarroVik.Communication
Imports GarroVik.Communication.IBootloader

Public Class clsFlashData
   Inherits clsFlashDataAbstract

   Friend Sub New()
      MyBase.New()
   End Sub
   Friend Sub New(ByVal oSupportedBootloaderType As GarroVik.Communication.Communication.EnumBootloader)
      MyBase.new(oSupportedBootloaderType)
   End Sub


   ''' <summary>
   ''' The base constructor assigns this property through createEmptyFlashImage, so this override
   ''' already runs during construction and a parser exists from then on.
   ''' </summary>
   Public Overrides Property FlashImageData As Byte()
      Get
         Return btarFlashImageData
      End Get
      Set(value As Byte())
         btarFlashImageData = value
         ' Rebuilding the parser here stops header fields from describing bytes that were
         ' replaced; results of an earlier parseAppHeader go away with the old parser.
         Me.AppHeaderInfoParser = New clsFlashAppHeaderInfoParser(btarFlashImageData)
      End Set
   End Property
   Protected Friend Overrides ReadOnly Property FirstAddressInByteArray4WritePage As Integer
      Get
         ' Only ClassC starts at the reset vector position instead of the first data index. LD and
         ' HID_TLE987 clamp the start upward: with FirstAddressInByteArray 4096, LD returns 16384
         ' and HID_TLE987 returns 8192, while 20000 passes through unchanged for both. IIf yields
         ' Object, which is converted back to Integer on return.
         Select Case SupportedBootloader
            Case GarroVik.Communication.Communication.EnumBootloader.ClassC : Return ResetVector_StartAddressInByteArray
            Case GarroVik.Communication.Communication.EnumBootloader.ClassLIN : Return FirstAddressInByteArray
            Case GarroVik.Communication.Communication.EnumBootloader.CStandard : Return FirstAddressInByteArray
            Case GarroVik.Communication.Communication.EnumBootloader.LD : Return IIf(FirstAddressInByteArray < 16384, 16384, FirstAddressInByteArray)
            Case GarroVik.Communication.Communication.EnumBootloader.HID : Return FirstAddressInByteArray
            Case GarroVik.Communication.Communication.EnumBootloader.HID_CC : Return FirstAddressInByteArray
            Case GarroVik.Communication.Communication.EnumBootloader.HID_STM32 : Return FirstAddressInByteArray
            Case GarroVik.Communication.Communication.EnumBootloader.HID_STM8 : Return FirstAddressInByteArray
            Case GarroVik.Communication.Communication.EnumBootloader.HID_Simplicity : Return FirstAddressInByteArray
            Case GarroVik.Communication.Communication.EnumBootloader.HID_TLE987 : Return IIf(FirstAddressInByteArray < 8192, 8192, FirstAddressInByteArray)
            Case GarroVik.Communication.Communication.EnumBootloader.CC, GarroVik.Communication.Communication.EnumBootloader.CCD : Return FirstAddressInByteArray
            Case Else : Return FirstAddressInByteArray
         End Select

      End Get
   End Property
   Protected Friend Overrides ReadOnly Property LastAddressInByteArray4WritePage As Integer
      Get
         Return LastAddressInByteArray
      End Get
   End Property
   ''' <summary>
   ''' When a parser exists, this returns the absolute address of the header it found: the
   ''' block's start address plus AppHeader_StartAddressInByteArray.
   ''' </summary>
   Protected Friend Overrides ReadOnly Property AppHeader_StartAddress As Integer
      Get
         If Me.AppHeaderInfoParser IsNot Nothing Then
            ' BlockStartAddress is FirstStartAddress rounded down to the block boundary, so adding
            ' the parser's in-block offset turns its buffer index back into a target address.
            Return Me.BlockStartAddress + Me.AppHeaderInfoParser.AppHeader_StartAddressInByteArray
         Else
            Return MyBase.AppHeader_StartAddress
         End If
      End Get
   End Property
   Protected Friend Overrides ReadOnly Property AppHeader_StartAddressInByteArray As Integer
      Get
         If Me.AppHeaderInfoParser IsNot Nothing Then
            Return Me.AppHeaderInfoParser.AppHeader_StartAddressInByteArray
         Else
            Return MyBase.AppHeader_StartAddressInByteArray
         End If
      End Get
   End Property

   Private ReadOnly Property AppHeaderAddress(ByVal oTargetPlatformType As enTargetPlatformType) As Integer
      Get
         ' Each value is an absolute target address, and AppHeaderAddressInByteArray reduces it to
         ' a buffer index. RENESAS has no fixed address and uses the first data address, so its
         ' header is looked for at the image's first data index. The platforms returning 0 are
         ' refused in parseAppHeader before this is read.
         Select Case oTargetPlatformType
            Case enTargetPlatformType.STM32 : Return C_ADDRESS_APPHEADER_START_STM32
            Case enTargetPlatformType.STM8 : Return C_ADDRESS_APPHEADER_START_STM8
            Case enTargetPlatformType.FM4 : Return C_ADDRESS_APPHEADER_START_FM4
            Case enTargetPlatformType.PIC : Return C_ADDRESS_APPHEADER_START_PIC
            Case enTargetPlatformType.FM3 : Return C_ADDRESS_APPHEADER_START_FM3
            Case enTargetPlatformType.NRF51 : Return C_ADDRESS_APPHEADER_START_NRF51
            Case enTargetPlatformType.TLE987 : Return 00 'fixed height vector ?!
            Case enTargetPlatformType.RL78 : Return C_ADDRESS_APPHEADER_START_RL78
            Case enTargetPlatformType.RENESAS : Return FirstStartAddress
            Case enTargetPlatformType.CYPRESS : Return 00 'Cypress has no AppHeader
            Case enTargetPlatformType.GIGADEVICE32 : Return 00
            Case Else : Return 00
         End Select

      End Get
   End Property

   Private ReadOnly Property AppHeaderAddressInByteArray(ByVal oTargetPlatformType As enTargetPlatformType) As Integer
      Get
         ' Drops the block part of the address and keeps the offset inside the block, the same
         ' reduction FirstAddressInByteArray applies.
         Return AppHeaderAddress(oTargetPlatformType) Mod C_ADDRESSMODULO
      End Get
   End Property

   Protected Friend Overrides Function parseAppHeader() As enCommunicationErrors
      Dim oResult As enCommunicationErrors = enCommunicationErrors.OK
      Dim oTargetPlatform As enTargetPlatformType = enTargetPlatformType.RENESAS
      ' Both magic numbers must have even and equal lengths before any search is tried; otherwise
      ' the result is FLASHIMAGE_GENERAL_ERROR and the parser is not used.
      If C_MAGICNUMBER_LE.Length Mod 2 = 0 And C_MAGICNUMBER_BE.Length Mod 2 = 0 And _
         C_MAGICNUMBER_LE.Length = C_MAGICNUMBER_BE.Length Then
         ' [Enum].GetValues returns the platforms in ascending order of their values, and the
         ' first platform whose fixed offset parses OK wins, so that order sets the priority when
         ' several would match.
         For Each oItem As enTargetPlatformType In [Enum].GetValues(GetType(enTargetPlatformType))
            oResult = parseAppHeader(oItem)
            If oResult = enCommunicationErrors.OK Then
               oTargetPlatform = oItem
               Exit For
            End If
         Next
         ' oTargetPlatform changes only on success, so this fallback always scans as RENESAS. With
         ' a HID_TLE987 bootloader every fixed-offset attempt is refused, so for that bootloader
         ' this scan is the only path taken.
         If oResult <> enCommunicationErrors.OK Then oResult = AppHeaderInfoParser.findAndParseAppHeader(oTargetPlatform)
      Else
         oResult = enCommunicationErrors.FLASHIMAGE_GENERAL_ERROR
      End If

      Return oResult
   End Function

   Private Overloads Function parseAppHeader(ByRef oTargetPlatformType As enTargetPlatformType) As enCommunicationErrors
      If Me.SupportedBootloader = GarroVik.Communication.Communication.EnumBootloader.HID_TLE987 Then Return enCommunicationErrors.FLASHIMAGE_INCOMPATIBLE_ERROR
      Select Case oTargetPlatformType
         ' The platforms in these three empty cases fall through to the parse below. TLE987,
         ' CYPRESS and GIGADEVICE32 are refused as incompatible, and an unlisted value is a
         ' general error.
         Case enTargetPlatformType.STM32, enTargetPlatformType.FM4, enTargetPlatformType.PIC, enTargetPlatformType.STM8
         Case enTargetPlatformType.FM3, enTargetPlatformType.NRF51, enTargetPlatformType.RL78
         Case enTargetPlatformType.RENESAS
         Case enTargetPlatformType.TLE987, enTargetPlatformType.CYPRESS, enTargetPlatformType.GIGADEVICE32
            Return enCommunicationErrors.FLASHIMAGE_INCOMPATIBLE_ERROR
         Case Else : Return enCommunicationErrors.FLASHIMAGE_GENERAL_ERROR
      End Select
      Return AppHeaderInfoParser.parseAppHeader(oTargetPlatformType, Me.AppHeaderAddressInByteArray(oTargetPlatformType))
   End Function

   ''' <summary>
   ''' Uses the same bootloader gate as the overload above, but skips the platform screen and takes
   ''' the caller's offset as given.
   ''' </summary>
   Private Overloads Function parseAppHeader(ByRef oTargetPlatformType As enTargetPlatformType, ByVal iStartAddress As Integer) As enCommunicationErrors
      If Me.SupportedBootloader = GarroVik.Communication.Communication.EnumBootloader.HID_TLE987 Then Return enCommunicationErrors.FLASHIMAGE_INCOMPATIBLE_ERROR
      Return AppHeaderInfoParser.parseAppHeader(oTargetPlatformType, iStartAddress)
   End Function


End Class
