' Locates and decodes the application header inside a flash image byte buffer. Per-bootloader
' constants give each family's absolute header address. The public parseAppHeader(eMCUType) picks
' the bootloader family and maps that address into the buffer using AdressOffset and
' StartAddressModulo. It then hands the resulting index to the protected overload. That overload
' calls checkMagicNumber, which records the byte order and the header index, reads the revision
' byte after the magic number, and builds a matching header object that receives a reference back
' to this instance. SupportedBootloader must be set before AppHeader_StartAddress is read, which
' the public entry point does first.
Imports Garrovik.Communication
Imports Garrovik.Communication.Communication

Public Class clsFlashAppHeaderInfo

    ''' <summary>
    ''' Each pair of hex characters is matched against one image byte, in order, so image byte i
    ''' must equal characters 2i and 2i+1; a full match on this string reports little-endian.
    ''' </summary>
    Protected Friend Const C_MAGICNUMBER_LE As String = "BEBAFECA"
    ''' <summary>
    ''' Same layout as the little-endian string; a match here reports big-endian, but only when the
    ''' little-endian string did not also match.
    ''' </summary>
    Protected Friend Const C_MAGICNUMBER_BE As String = "FEEDFACE"
    ''' <summary>
    ''' 8 characters / 2 = 4 bytes; the revision byte is read directly after these bytes.
    ''' </summary>
    Private intMagicNumberLength As Int32 = C_MAGICNUMBER_LE.Length / 2

    ''' <summary>
    ''' Equals the 16 that is added to each header address below to get the code start, e.g. STM32
    ''' header 0x8001200 gives code start 0x8001210.
    ''' </summary>
    Protected Friend Const C_APP_HEADER_DATA_LENGTH As Int32 = 16

    Protected Const C_ADDRESS_BOOTLOADER_START_FM4 As Int32 = &H200C0000
    Protected Friend Const C_ADDRESS_RESETVECTOR_START_FM4 As Int32 = &H2000
    Protected Friend Const C_RESETVECTOR_SIZE_FM4 As Int32 = -576
    Protected Friend Const C_ADDRESS_RESET_VECTORS_END_FM4 As Int32 = C_ADDRESS_RESETVECTOR_START_FM4 + C_RESETVECTOR_SIZE_FM4 - 1
    Friend Const C_ADDRESS_APPHEADER_START_FM4 As Int32 = C_ADDRESS_RESET_VECTORS_END_FM4 + 1152 + 1
    Protected Const C_ADDRESS_START_FM4 As Int32 = C_ADDRESS_APPHEADER_START_FM4 + 16
    Protected Friend Const C_ADDRESS_BOOTLOADER_EXECUTEBLOCK_START_FM4 As Int32 = 0
    Protected Friend Const C_ADDRESS_BOOTLOADER_EXECUTEBLOCK_LENGTH_FM4 As Int32 = &H2000
    ''' <summary>
    ''' 0 + 0x2000 - 1 = 0x1FFF, the last address of the execute block.
    ''' </summary>
    Protected Friend Const C_ADDRESS_BOOTLOADER_EXECUTEBLOCK_END_FM4 As Int32 = C_ADDRESS_BOOTLOADER_EXECUTEBLOCK_START_FM4 + C_ADDRESS_BOOTLOADER_EXECUTEBLOCK_LENGTH_FM4 - 1

    Protected Friend Const C_ADDRESS_RESETVECTOR_START_FM3 As Int32 = &H4000
    Protected Friend Const C_RESETVECTOR_SIZE_FM3 As Int32 = 152
    ''' <summary>
    ''' 0x4000 + 152 - 1 = 0x4097; the header then lands at 0x4097 + 1 + 104 = 0x4100 and the code
    ''' start at 0x4110.
    ''' </summary>
    Protected Friend Const C_ADDRESS_RESET_VECTORS_END_FM3 As Int32 = C_ADDRESS_RESETVECTOR_START_FM3 + C_RESETVECTOR_SIZE_FM3 - 1
    Protected Friend Const C_ADDRESS_APPHEADER_START_FM3 As Int32 = C_ADDRESS_RESET_VECTORS_END_FM3 + 1 + 104 'Bootloader = 0x10000-0x4000 = 0xC000, Reservered = 0x68
    Protected Const C_ADDRESS_DATA_START_FM3 As Int32 = &H4000
    Protected Const C_ADDRESS_START_FM3 As Int32 = C_ADDRESS_APPHEADER_START_FM3 + 16

    Protected Const C_MAX_CODESIZE_NRF51 As Int32 = &H40000

    Protected Const C_ADDRESS_BOOTLOADER_START_NRF51 As Int32 = &H0

    Protected Friend Const C_ADDRESS_RESETVECTOR_START_NRF51 As Int32 = &H3000
    Protected Friend Const C_RESETVECTOR_SIZE_NRF51 As Int32 = 192
    ''' <summary>
    ''' 0x3000 + 192 - 1 = 0x30BF, so the header directly follows at 0x30C0 and the code starts at
    ''' 0x30D0.
    ''' </summary>
    Protected Friend Const C_ADDRESS_RESET_VECTORS_END_NRF51 As Int32 = C_ADDRESS_RESETVECTOR_START_NRF51 + C_RESETVECTOR_SIZE_NRF51 - 1
    Protected Friend Const C_ADDRESS_APPHEADER_START_NRF51 As Int32 = C_ADDRESS_RESET_VECTORS_END_NRF51 + 1
    Protected Const C_ADDRESS_DATA_START_NRF51 As Int32 = &H3000
    Protected Const C_ADDRESS_START_NRF51 As Int32 = C_ADDRESS_APPHEADER_START_NRF51 + 16

    Protected Const C_MAX_CODESIZE_STM32 As Int32 = &H40000 '262144 bytes = 256 kb
    Protected Const C_ADDRESS_BOOTLOADER_START_STM32 As Int32 = &H8000000
    Protected Friend Const C_ADDRESS_RESETVECTOR_START_STM32 As Int32 = &H8001000
    Protected Friend Const C_RESETVECTOR_SIZE_STM32 As Int32 = 512
    ''' <summary>
    ''' 0x8001000 + 512 - 1 = 0x80011FF; the header follows at 0x8001200 and the code at 0x8001210.
    ''' </summary>
    Protected Friend Const C_ADDRESS_RESET_VECTORS_END_STM32 As Int32 = C_ADDRESS_RESETVECTOR_START_STM32 + C_RESETVECTOR_SIZE_STM32 - 1
    Friend Const C_ADDRESS_APPHEADER_START_STM32 As Int32 = C_ADDRESS_RESET_VECTORS_END_STM32 + 1
    Protected Const C_ADDRESS_START_STM32 As Int32 = C_ADDRESS_APPHEADER_START_STM32 + 16
    Protected Friend Const C_ADDRESS_IGNORE_BOOTLOADER2RESETVECTOR As Boolean = True

    Protected Const C_MAX_CODESIZE_STM8 As Int32 = &H2000
    Protected Const C_ADDRESS_BOOTLOADER_START_STM8 As Int32 = &H8000
    ''' <summary>
    ''' 0x8000 + 0x800 - 1 = 0x87FF, the byte just before the STM8 header at 0x8800.
    ''' </summary>
    Protected Const C_ADDRESS_BOOTLOADER_END_STM8 As Int32 = C_ADDRESS_BOOTLOADER_START_STM8 + (&H8800 - &H8000) - 1
    Protected Friend Const C_ADDRESS_RESETVECTOR_START_STM8 As Int32 = &H8840
    Protected Friend Const C_RESETVECTOR_SIZE_STM8 As Int32 = 4
    Protected Friend Const C_ADDRESS_RESET_VECTORS_END_STM8 As Int32 = C_ADDRESS_RESETVECTOR_START_STM8 + C_RESETVECTOR_SIZE_STM8 - 1
    Protected Friend Const C_ADDRESS_APPHEADER_START_STM8 As Int32 = &H8800
    ''' <summary>
    ''' Unlike the other code-start constants, this one follows the reset vector (0x8843 + 1 =
    ''' 0x8844) rather than header + 16, because the STM8 header at 0x8800 sits below the vector at
    ''' 0x8840.
    ''' </summary>
    Protected Const C_ADDRESS_START_STM8 As Int32 = C_ADDRESS_RESET_VECTORS_END_STM8 + 1

    Friend Const C_ADDRESS_APPHEADER_START_PIC As Int32 = 4096

    Protected Const C_MAX_CODESIZE_RENESAS As Int32 = &H20000 '131072 bytes = 128kByte
    Protected Const C_ADDRESS_BOOTLOADER_START_RENESAS As Int32 = 9216
    Protected Friend Const C_ADDRESS_APPHEADER_START_RENESAS As Int32 = &H4000
    ''' <summary>
    ''' The Renesas reset-vector region ends here; clsFlashData derives its start from PageSize.
    ''' </summary>
    Protected Friend Const C_ADDRESS_RESET_VECTORS_END_RENESAS As Int32 = &HFFFF
    Protected Const C_DATA_END_RENESAS As Int32 = &H23FFF

    ''' <summary>
    ''' Revision byte read from the image by parseAppHeader; any byte value is stored, including
    ''' values with no matching revision.
    ''' </summary>
    Private intAppInfoID As enAPPINFO_ID
    ''' <summary>
    ''' Buffer index where the magic number matched; written only by checkMagicNumber on success, so
    ''' a failed check leaves the previous value in place.
    ''' </summary>
    Private iAppHeaderStartAddressInByteArray As Int32
    Private Const C_MAX_CODESIZE_FM4 As Int32 = &H80000

    Friend Const C_MAX_IMAGE_SIZE As Int32 = &H80000
    Protected oSupportedBootloader As EnumBootloader = EnumBootloader.Generic
    ''' <summary>
    ''' Default 512 KiB (0x80000) zero-filled buffer; the byte-array constructor replaces it with
    ''' the caller's array, and the derived class replaces it with one filled with 0xFF.
    ''' </summary>
    Protected btarFlashImageData(C_MAX_IMAGE_SIZE - 1) As Byte
    Friend Const C_ADRESSMODULO As Int32 = &H80000

#Region "New"
    Public Sub New()
        ' Without an explicit buffer, header addresses are wrapped by the full 0x80000 buffer size
        ' and no offset is subtracted.
        StartAddressModulo = C_MAX_IMAGE_SIZE
        AdressOffset = 0
    End Sub
#End Region

    Public Sub New(btarFlashImageData As Byte(), iAdressOffset As Integer)
        ' The caller's array is stored by reference and its length becomes the wrap size, so a
        ' 0x2000-byte image with offset 0x8001000 maps absolute 0x8001200 to index (0x200) Mod
        ' 0x2000 = 0x200.
        Me.btarFlashImageData = btarFlashImageData
        Me.StartAddressModulo = btarFlashImageData.Length
        Me.AdressOffset = iAdressOffset
    End Sub


    Friend Property AppHeader_StartAddressInByteArray() As Int32
        Get
            Return Me.iAppHeaderStartAddressInByteArray
        End Get
        Set(ByVal value As Int32)
            Me.iAppHeaderStartAddressInByteArray = value
        End Set
    End Property

    Protected Friend ReadOnly Property MagicNumberLength() As Int32
        Get
            Return Me.intMagicNumberLength
        End Get
    End Property

    ''' <summary>
    ''' Overridable so the derived class can rebuild its exclusion ranges whenever the family
    ''' changes; the setter is protected, so only this hierarchy chooses the family.
    ''' </summary>
    Protected Friend Overridable Property SupportedBootloader() As EnumBootloader
        Get
            Return Me.oSupportedBootloader
        End Get
        Protected Set(ByVal value As EnumBootloader)
            Me.oSupportedBootloader = value
        End Set
    End Property

    Public Property FlashImageData() As Byte()
        Get
            Return Me.btarFlashImageData
        End Get
        Set(ByVal value As Byte())
            Me.btarFlashImageData = value
        End Set
    End Property

    Protected Friend Property AppInfoID As enAPPINFO_ID
        Get
            Return Me.intAppInfoID
        End Get
        Set(value As enAPPINFO_ID)
            Me.intAppInfoID = value
        End Set
    End Property

    ''' <summary>
    ''' Set by parseAppHeader to the revision-specific reader; stays Nothing until a magic number
    ''' matches.
    ''' </summary>
    Protected Friend Property AppInfoHeader As IAppInfoHeader

    ''' <summary>
    ''' Absolute header address for the current family; V850, Generic, Undefined and any other value
    ''' give 0.
    ''' </summary>
    Protected ReadOnly Property AppHeader_StartAddress() As Int32
        Get
            Select Case Me.SupportedBootloader
                Case EnumBootloader.STM32F1
                    Return C_ADDRESS_APPHEADER_START_STM32
                Case EnumBootloader.STM8
                    Return C_ADDRESS_APPHEADER_START_STM8
                Case EnumBootloader.Cypress_FM4
                    Return C_ADDRESS_APPHEADER_START_FM4
                Case EnumBootloader.Cypress_FM3
                    Return C_ADDRESS_APPHEADER_START_FM3
                Case EnumBootloader.Renesas
                    Return C_ADDRESS_APPHEADER_START_RENESAS
                Case EnumBootloader.PIC
                    Return C_ADDRESS_APPHEADER_START_PIC
                Case EnumBootloader.V850
                    Return 0
                Case EnumBootloader.NRF51
                    Return C_ADDRESS_APPHEADER_START_NRF51
                Case EnumBootloader.Undefined, EnumBootloader.Generic
                    Return 0
                Case Else
                    Return 0
            End Select
        End Get
    End Property

    Friend Property StartAddressModulo As Integer

    Friend Property AdressOffset As Integer

    ''' <summary>
    ''' The magic check must run first because it sets both the byte order passed to the header
    ''' reader and AppHeader_StartAddressInByteArray, which locates the revision byte.
    ''' </summary>
    Protected Friend Function parseAppHeader(ByVal oTargetPlatformType As enTargetPlatformType, ByVal iAppHeaderStartAdress As Int32) As enFlashToolErrors
        Dim oFlashToolError As enFlashToolErrors = enFlashToolErrors.OK
        Dim oEndian As IAppInfoHeader.enEndian = IAppInfoHeader.enEndian.LittleEndian
        oFlashToolError = checkMagicNumber(iAppHeaderStartAdress, oEndian)
        If oFlashToolError = enFlashToolErrors.OK Then
            ' The revision byte sits right after the 4 magic bytes, e.g. header index 0x1200 gives
            ' the revision at 0x1204.
            Me.AppInfoID = Me.FlashImageData(Me.AppHeader_StartAddressInByteArray + MagicNumberLength)
            Select Case Me.AppInfoID
                Case enAPPINFO_ID.Rev0
                    AppInfoHeader = New clsAppInfoHeaderRev0(Me, oTargetPlatformType, oEndian)
                Case enAPPINFO_ID.Rev1
                    Me.AppInfoHeader = New clsAppInfoHeaderRev1(Me, oTargetPlatformType, oEndian)
                Case enAPPINFO_ID.Rev2
                    Me.AppInfoHeader = New clsAppInfoHeaderRev2(Me, oTargetPlatformType, oEndian)
                Case enAPPINFO_ID.Rev3
                    Me.AppInfoHeader = New clsAppInfoHeaderRev3(Me, oTargetPlatformType, oEndian)

                Case enAPPINFO_ID.Rev4
                    Me.AppInfoHeader = New clsAppInfoHeaderRev4(Me, oTargetPlatformType, oEndian)

                Case enAPPINFO_ID.Rev5
                    Me.AppInfoHeader = New clsAppInfoHeaderRev5(Me, oTargetPlatformType, oEndian)

                Case Else
                    ' Unknown revisions still get a header object carrying the raw revision value;
                    ' its own parseAppHeaderInfo then decides the result.
                    Me.AppInfoHeader = New clsAppInfoHeaderRevNotSupported(Me, oTargetPlatformType, oEndian)
                    CType(Me.AppInfoHeader, clsAppInfoHeaderRevNotSupported).AppInfoRev = Me.AppInfoID
            End Select

            ' A Rev3 header is accepted only with big-endian magic; AppInfoHeader has already been
            ' replaced at this point, so it stays set even though an error is returned.
            If Me.AppInfoID = enAPPINFO_ID.Rev3 AndAlso oEndian = IAppInfoHeader.enEndian.LittleEndian Then
                oFlashToolError = enFlashToolErrors.FLASHIMAGE_PARSING_ERROR
            End If

            If oFlashToolError = enFlashToolErrors.OK Then
                ' Field decoding is delegated to the revision object, and a False result becomes a
                ' parsing error.
                If Not Me.AppInfoHeader.parseAppHeaderInfo() Then
                    oFlashToolError = enFlashToolErrors.FLASHIMAGE_PARSING_ERROR
                End If

            End If

        End If
        Return oFlashToolError
    End Function

    ''' <summary>
    ''' Matches both byte orders in one pass by keeping a still-matching flag for each; oEndian is
    ''' written only when one of them matches.
    ''' </summary>
    Private Function checkMagicNumber(ByVal iMagicNumberStartAddress As Int32, ByRef oEndian As IAppInfoHeader.enEndian) As enFlashToolErrors
        Dim oFlashToolError As enFlashToolErrors = enFlashToolErrors.OK
        Dim HexCurrentDataByte As String = ""

        'To want detcted both little and big endian
        Dim bMagicNumberStatus As Boolean() = {True, True}
        For i = 0 To MagicNumberLength - 1
            ' Hex yields uppercase digits with no prefix, so the result is compared directly with
            ' the uppercase constants.
            HexCurrentDataByte = Hex(FlashImageData(iMagicNumberStartAddress + i))
            If bMagicNumberStatus(0) Then
                If HexCurrentDataByte <> C_MAGICNUMBER_LE.Substring(i * 2, 2) Then
                    bMagicNumberStatus(0) = False
                End If
            End If

            If bMagicNumberStatus(1) Then
                If HexCurrentDataByte <> C_MAGICNUMBER_BE.Substring(i * 2, 2) Then
                    bMagicNumberStatus(1) = False
                End If
            End If

            ' Stops reading as soon as neither candidate can still match, so at most 4 bytes are
            ' read, and fewer on an early mismatch.
            If Not bMagicNumberStatus(0) And Not bMagicNumberStatus(1) Then
                oFlashToolError = enFlashToolErrors.WRONG_MAGICNUMBER_ERROR
                Exit For
            End If
        Next


        ' Little-endian is checked first and takes precedence. A full mismatch ends as
        ' WRONG_MAGICNUMBER_ERROR.
        If bMagicNumberStatus(0) Then
            oEndian = IAppInfoHeader.enEndian.LittleEndian
            oFlashToolError = enFlashToolErrors.OK
        ElseIf bMagicNumberStatus(1) Then
            oEndian = IAppInfoHeader.enEndian.BigEndian
            oFlashToolError = enFlashToolErrors.OK
        Else
            oFlashToolError = enFlashToolErrors.WRONG_MAGICNUMBER_ERROR
        End If

        If oFlashToolError = enFlashToolErrors.OK Then
            Me.AppHeader_StartAddressInByteArray = iMagicNumberStartAddress
        End If
        Return oFlashToolError
    End Function

    Public Function parseAppHeader(eMCUType As enMCUType) As enFlashToolErrors
        ' Set first because AppHeader_StartAddress below depends on it; in the derived class this
        ' also rebuilds the exclusion ranges.
        Me.SupportedBootloader = Me.GetBootloaderType(eMCUType)
        Dim oTargetPlatformType As enTargetPlatformType
        Select Case eMCUType
            Case enMCUType.RENESAS_R8C_TINY
                oTargetPlatformType = enTargetPlatformType.RENESAS
            Case enMCUType.STM32F10X
                oTargetPlatformType = enTargetPlatformType.STM32
            Case enMCUType.STM8
                oTargetPlatformType = enTargetPlatformType.STM8
            Case enMCUType.SPANSION_CYPRESS_FM4
                oTargetPlatformType = enTargetPlatformType.FM4
            Case enMCUType.PIC18
                oTargetPlatformType = enTargetPlatformType.PIC
            Case enMCUType.SPANSION_CYPRESS_FM3
                oTargetPlatformType = enTargetPlatformType.FM3
            Case enMCUType.NRF51
                oTargetPlatformType = enTargetPlatformType.NRF51
            ' MCU types without a platform stop here before any image byte is read; by then the
            ' bootloader type has already been set to Generic.
            Case Else
                Return enFlashToolErrors.UNKNOWN_DEVICE_TYPE
        End Select

        ' The absolute header address minus AdressOffset is wrapped into the buffer, so
        ' 0x08001200 becomes index 0x1200.
        Return Me.parseAppHeader(oTargetPlatformType, (AppHeader_StartAddress - AdressOffset) Mod StartAddressModulo)
    End Function


    Public Overrides Function ToString() As String
        ' Empty when no header object exists yet; otherwise the revision object's text, even if
        ' its parse failed.
        If Me.AppInfoHeader IsNot Nothing Then
            Return Me.AppInfoHeader.ToString()
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Uses the same MCU list as parseAppHeader(eMCUType); unlisted types fall back to Generic,
    ''' whose header and reset-vector addresses are 0.
    ''' </summary>
    Friend Function GetBootloaderType(eMCUType As enMCUType) As EnumBootloader

        Select Case eMCUType
            Case enMCUType.RENESAS_R8C_TINY
                Return EnumBootloader.Renesas
            Case enMCUType.STM32F10X
                Return EnumBootloader.STM32F1
            Case enMCUType.STM8
                Return EnumBootloader.STM8
            Case enMCUType.SPANSION_CYPRESS_FM4
                Return EnumBootloader.Cypress_FM4
            Case enMCUType.PIC18
                Return EnumBootloader.PIC
            Case enMCUType.SPANSION_CYPRESS_FM3
                Return EnumBootloader.Cypress_FM3
            Case enMCUType.NRF51
                Return EnumBootloader.NRF51
            Case Else
                Return EnumBootloader.Generic
        End Select

    End Function

End Class
