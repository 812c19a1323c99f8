' Builds on the header parser with a full 0x80000-byte image pre-filled with 0xFF, plus address
' bookkeeping for one 512 KiB block. Absolute addresses (header, reset vector, first and last data
' address) become buffer indexes through Mod 0x80000. BlockStartAddress and BlockEndAddress give
' the aligned block around FirstStartAddress. Changing SupportedBootloader rebuilds the exclusion
' ranges. readAppHeaderData probes each target platform's header location until one parses, then
' adopts the bootloader named by the header's MCU type, and saveFlashImageData dumps the buffer as
' text.
Imports Garrovik.Communication
Imports Garrovik.Communication.Communication
Imports System.IO

Public Class clsFlashData
    Inherits clsFlashAppHeaderInfo

    Private intAppInfoID As enAPPINFO_ID = enAPPINFO_ID.UNKNOWN
    Private intPageSize As Int32
    ''' <summary>
    ''' Starts at Int32.MaxValue, with LastAddress at 0; while unchanged, FirstAddressInByteArray is
    ''' 0x7FFFFFFF Mod 0x80000 = 0x7FFFF, the last buffer index.
    ''' </summary>
    Private intFirstStartAddress As Int32 = Int32.MaxValue
    Private intLastAddress As Int32 = 0
    ''' <summary>
    ''' Replaced, not cleared, by createExcludeAddressRanges, so a list obtained earlier from
    ''' ExcludeFlashDataAddressRanges stops reflecting later family changes.
    ''' </summary>
    Private lstExcludeFlashDataAddressRange As New List(Of IBootloader.SFlashDataRange)

    Friend Sub New()
        MyBase.New
        ' Replaces the base class's zero-filled buffer with an 0xFF-filled one and resets the
        ' address markers.
        createEmptyFlashImage()
    End Sub

    Friend Sub New(ByVal oSupportedBootloaderType As EnumBootloader)
        MyBase.New
        createEmptyFlashImage()
        ' Set after the image is created; going through the overridden setter also builds the
        ' exclusion ranges for this family.
        Me.SupportedBootloader = oSupportedBootloaderType
    End Sub

    Friend ReadOnly Property AppHeader_DataLength() As Int32
        Get
            Return C_APP_HEADER_DATA_LENGTH
        End Get
    End Property

    Friend ReadOnly Property ResetVector_StartAddressInByteArray() As Int32
        Get
            ' The absolute address is wrapped into the buffer, e.g. STM32 0x8001000 Mod 0x80000 =
            ' 0x1000; unlike the base public parser, AdressOffset is not applied.
            Return ResetVector_StartAddress Mod C_ADRESSMODULO
        End Get
    End Property

    Private ReadOnly Property ResetVector_StartAddress() As Int32
        Get
            Select Case Me.SupportedBootloader
                Case EnumBootloader.STM32F1
                    ResetVector_StartAddress = C_ADDRESS_RESETVECTOR_START_STM32
                Case EnumBootloader.STM8
                    ResetVector_StartAddress = C_ADDRESS_RESETVECTOR_START_STM8
                Case EnumBootloader.Cypress_FM4
                    ResetVector_StartAddress = C_ADDRESS_RESETVECTOR_START_FM4
                Case EnumBootloader.Cypress_FM3
                    ResetVector_StartAddress = C_ADDRESS_RESETVECTOR_START_FM3
                Case EnumBootloader.Renesas
                    ' Renesas vectors occupy the last page below 0x10000: with PageSize 0x100 this
                    ' gives 0xFFFF - 0x100 + 1 = 0xFF00. If PageSize is still 0, the start is
                    ' 0x10000 with a zero length.
                    ResetVector_StartAddress = C_ADDRESS_RESET_VECTORS_END_RENESAS - PageSize + 1
                Case EnumBootloader.PIC
                    ResetVector_StartAddress = 0
                Case EnumBootloader.NRF51
                    ResetVector_StartAddress = C_ADDRESS_RESETVECTOR_START_NRF51
                Case EnumBootloader.V850
                    ResetVector_StartAddress = 0
                Case EnumBootloader.Undefined, EnumBootloader.Generic
                    ResetVector_StartAddress = 0
                Case Else
                    ResetVector_StartAddress = 0
            End Select
        End Get
    End Property

    Friend ReadOnly Property ResetVector_EndAddressInByteArray() As Int32
        Get
            Return ResetVector_EndAddress Mod C_ADRESSMODULO
        End Get
    End Property

    Private ReadOnly Property ResetVector_EndAddress() As Int32
        Get
            Select Case Me.SupportedBootloader
                Case EnumBootloader.STM32F1
                    ResetVector_EndAddress = C_ADDRESS_RESET_VECTORS_END_STM32
                Case EnumBootloader.STM8
                    ResetVector_EndAddress = C_ADDRESS_RESET_VECTORS_END_STM8
                Case EnumBootloader.Cypress_FM4
                    ResetVector_EndAddress = C_ADDRESS_RESET_VECTORS_END_FM4
                Case EnumBootloader.Cypress_FM3
                    ResetVector_EndAddress = C_ADDRESS_RESET_VECTORS_END_FM3
                Case EnumBootloader.Renesas
                    ResetVector_EndAddress = C_ADDRESS_RESET_VECTORS_END_RENESAS
                Case EnumBootloader.PIC
                    ResetVector_EndAddress = 0
                Case EnumBootloader.NRF51
                    ResetVector_EndAddress = C_ADDRESS_RESET_VECTORS_END_NRF51
                Case EnumBootloader.V850
                    ResetVector_EndAddress = 0
                Case EnumBootloader.Undefined, EnumBootloader.Generic
                    ResetVector_EndAddress = 0
                Case Else
                    ResetVector_EndAddress = 0
            End Select
        End Get
    End Property

    Friend ReadOnly Property ResetVector_DataLength() As Int32
        Get
            Select Case Me.SupportedBootloader
                Case EnumBootloader.STM32F1
                    ResetVector_DataLength = C_RESETVECTOR_SIZE_STM32
                Case EnumBootloader.STM8
                    ResetVector_DataLength = C_RESETVECTOR_SIZE_STM8
                Case EnumBootloader.Cypress_FM4
                    ResetVector_DataLength = C_RESETVECTOR_SIZE_FM4
                Case EnumBootloader.Cypress_FM3
                    ResetVector_DataLength = C_RESETVECTOR_SIZE_FM3
                Case EnumBootloader.Renesas
                    ' Matches the Renesas start above, so the range spans exactly one page ending
                    ' at 0xFFFF.
                    ResetVector_DataLength = PageSize
                Case EnumBootloader.PIC
                    ResetVector_DataLength = 0
                Case EnumBootloader.NRF51
                    ResetVector_DataLength = C_RESETVECTOR_SIZE_NRF51
                Case EnumBootloader.V850
                    ResetVector_DataLength = 0
                Case EnumBootloader.Undefined, EnumBootloader.Generic
                    ResetVector_DataLength = 0
                Case Else
                    ResetVector_DataLength = 0
            End Select
        End Get
    End Property

    Friend Property PageSize() As Int32
        Get
            Return intPageSize
        End Get
        Set(ByVal intPageSize As Int32)
            Me.intPageSize = intPageSize
        End Set
    End Property

    Friend Property AddtionalDataBlocks As New List(Of clsFlashData)

    Friend ReadOnly Property ExcludeFlashDataAddressRanges() As List(Of IBootloader.SFlashDataRange)
        Get
            Return Me.lstExcludeFlashDataAddressRange
        End Get
    End Property

    Friend ReadOnly Property STM32AppHeaderAddress() As Int32
        Get
            Return C_ADDRESS_APPHEADER_START_STM32
        End Get
    End Property

    Friend ReadOnly Property STM32AppHeaderAddressInByteArray() As Int32
        Get
            Return STM32AppHeaderAddress Mod C_ADRESSMODULO
        End Get
    End Property

    Friend ReadOnly Property STM8AppHeaderAddress() As Int32
        Get
            Return C_ADDRESS_APPHEADER_START_STM8
        End Get
    End Property

    Friend ReadOnly Property STM8AppHeaderAddressInByteArray() As Int32
        Get
            Return STM8AppHeaderAddress Mod C_ADRESSMODULO
        End Get
    End Property

    Friend ReadOnly Property FM4AppHeaderAddress() As Int32
        Get
            Return C_ADDRESS_APPHEADER_START_FM4
        End Get
    End Property

    Friend ReadOnly Property FM3AppHeaderAddress() As Int32
        Get
            Return C_ADDRESS_APPHEADER_START_FM3
        End Get
    End Property

    Friend ReadOnly Property NRF51AppHeaderAddress() As Int32
        Get
            Return C_ADDRESS_APPHEADER_START_NRF51
        End Get
    End Property

    Friend ReadOnly Property FM4AppHeaderAddressInByteArray() As Int32
        Get
            Return FM4AppHeaderAddress Mod C_ADRESSMODULO
        End Get
    End Property

    Friend ReadOnly Property FM3AppHeaderAddressInByteArray() As Int32
        Get
            Return FM3AppHeaderAddress Mod C_ADRESSMODULO
        End Get
    End Property

    Friend ReadOnly Property NRF51AppHeaderAddressInByteArray() As Int32
        Get
            Return NRF51AppHeaderAddress Mod C_ADRESSMODULO
        End Get
    End Property

    Friend ReadOnly Property PICAppHeaderAddress() As Int32
        Get
            Return C_ADDRESS_APPHEADER_START_PIC
        End Get
    End Property

    Friend ReadOnly Property PICAppHeaderAddressInByteArray() As Int32
        Get
            Return PICAppHeaderAddress Mod C_ADRESSMODULO
        End Get
    End Property

    Friend ReadOnly Property RenesasAppHeaderAddress() As Int32
        Get
            ' Renesas has no fixed header address; the header is taken to be at the first address
            ' holding data, so FirstStartAddress must be set before this is read.
            Return Me.FirstStartAddress
        End Get
    End Property

    Friend ReadOnly Property RenesasAppHeaderAddressInByteArray() As Int32
        Get
            Return Me.FirstAddressInByteArray
        End Get
    End Property

    Friend ReadOnly Property FirstAddressInByteArray4WritePage() As Int32
        Get
            Select Case Me.SupportedBootloader
                Case EnumBootloader.STM32F1
                    ' STM32 writing begins at the reset-vector index 0x1000, whatever the first
                    ' data address is.
                    FirstAddressInByteArray4WritePage = Me.ResetVector_StartAddressInByteArray
                Case EnumBootloader.STM8
                    FirstAddressInByteArray4WritePage = Me.FirstAddressInByteArray
                Case EnumBootloader.Cypress_FM4
                    FirstAddressInByteArray4WritePage = Me.FirstAddressInByteArray
                Case EnumBootloader.Cypress_FM3
                    ' FM3 raises any start below 0x4000 up to 0x4000; IIf evaluates both branches
                    ' before choosing.
                    FirstAddressInByteArray4WritePage = IIf(FirstAddressInByteArray < C_ADDRESS_RESETVECTOR_START_FM3, C_ADDRESS_RESETVECTOR_START_FM3, Me.FirstAddressInByteArray)
                Case EnumBootloader.Renesas
                    FirstAddressInByteArray4WritePage = Me.FirstAddressInByteArray
                Case EnumBootloader.PIC
                    FirstAddressInByteArray4WritePage = Me.FirstAddressInByteArray
                Case EnumBootloader.NRF51
                    FirstAddressInByteArray4WritePage = Me.FirstAddressInByteArray
                Case EnumBootloader.V850
                    FirstAddressInByteArray4WritePage = Me.FirstAddressInByteArray
                Case EnumBootloader.Undefined, EnumBootloader.Generic
                    FirstAddressInByteArray4WritePage = Me.FirstAddressInByteArray
                Case Else
                    FirstAddressInByteArray4WritePage = Me.FirstAddressInByteArray
            End Select
        End Get
    End Property

    Friend ReadOnly Property FirstAddressInByteArray() As Int32
        Get
            Return FirstStartAddress Mod C_ADRESSMODULO
        End Get
    End Property

    Friend Property FirstStartAddress() As Int32
        Get
            Return Me.intFirstStartAddress
        End Get
        Set(ByVal intFirstStartAddress As Int32)
            Me.intFirstStartAddress = intFirstStartAddress
        End Set
    End Property

    Friend ReadOnly Property LastAddressInByteArray() As Int32
        Get
            Return LastAddress Mod C_ADRESSMODULO
        End Get
    End Property

    Friend Property LastAddress() As Int32
        Get
            Return Me.intLastAddress
        End Get
        Set(ByVal intLastAddress As Int32)
            Me.intLastAddress = intLastAddress
        End Set
    End Property

    Friend ReadOnly Property BlockStartAddress() As Int32
        Get
            ' Rounds down to a multiple of 0x80000, e.g. 0x08001200 gives 0x08000000.
            Return Me.FirstStartAddress - Me.FirstStartAddress Mod C_ADRESSMODULO
        End Get
    End Property

    Friend ReadOnly Property BlockEndAddress() As Int32
        Get
            ' Guard for the top block: with the initial first address 0x7FFFFFFF the block starts
            ' at 0x7FF80000, and adding 0x80000 before subtracting 1 would overflow Int32, so
            ' MaxValue is returned directly.
            If BlockStartAddress >= Int32.MaxValue - C_MAX_IMAGE_SIZE + 1 Then
                Return Int32.MaxValue
            Else
                Return BlockStartAddress + C_MAX_IMAGE_SIZE - 1
            End If
        End Get
    End Property

    Friend ReadOnly Property BlockSize() As Int32
        Get
            Try
                ' Normally 0x80000 (0x0807FFFF - 0x08000000 + 1); any exception from the
                ' arithmetic makes the size 0.
                Return (Me.BlockEndAddress - Me.BlockStartAddress + 1)
            Catch exp As Exception
                Return 0
            End Try
        End Get
    End Property

    Protected Friend Overrides Property SupportedBootloader() As EnumBootloader
        Get
            Return Me.oSupportedBootloader
        End Get
        Protected Set(ByVal value As EnumBootloader)
            Me.oSupportedBootloader = value
            ' Rebuilding here keeps the exclusion list tied to the current family, whichever path
            ' changes it.
            createExcludeAddressRanges()
        End Set
    End Property

    ''' <summary>Creates an flash image (empty = 0xFF)</summary>
    Private Sub createEmptyFlashImage()
        ' A fresh array replaces the previous buffer rather than clearing it in place, so arrays
        ' handed out earlier by FlashImageData are left untouched.
        Dim btarFlashImageData(C_MAX_IMAGE_SIZE - 1) As Byte
        Me.FlashImageData = btarFlashImageData
        For i = 0 To Me.FlashImageData.Length - 1
            Me.FlashImageData(i) = &HFF
        Next
        Me.FirstStartAddress = Int32.MaxValue
        Me.LastAddress = 0
    End Sub

    Private Sub createExcludeAddressRanges()
        Me.lstExcludeFlashDataAddressRange = New List(Of IBootloader.SFlashDataRange)
        Select Case Me.SupportedBootloader
            Case EnumBootloader.Cypress_FM4
                ' Only FM4 gets an entry, built from 0 and the execute-block length 0x2000; every
                ' other family ends up with an empty list.
                Me.lstExcludeFlashDataAddressRange.Add(New IBootloader.SFlashDataRange(0, C_ADDRESS_BOOTLOADER_EXECUTEBLOCK_LENGTH_FM4))
            Case Else
        End Select
    End Sub

    Friend Function readAppHeaderData() As enFlashToolErrors
        Dim oFlashToolError As enFlashToolErrors = enFlashToolErrors.OK
        ' Guards checkMagicNumber's pairwise slicing: both strings must hold whole bytes and have
        ' the same length, otherwise nothing is probed and GENERAL_ERROR is returned.
        If C_MAGICNUMBER_LE.Length Mod 2 = 0 And C_MAGICNUMBER_BE.Length Mod 2 = 0 And C_MAGICNUMBER_LE.Length = C_MAGICNUMBER_BE.Length Then
            ' Platforms are tried in the order GetValues returns them; the first OK wins, and if
            ' none succeeds, the last platform's error is returned.
            For Each oTargetPlatformType As enTargetPlatformType In [Enum].GetValues(GetType(enTargetPlatformType))
                oFlashToolError = parseAppHeader(oTargetPlatformType)
                If oFlashToolError = enFlashToolErrors.OK Then
                    Exit For
                End If
            Next
            If oFlashToolError = enFlashToolErrors.OK Then
                ' Only after a match is the family taken from the header itself, which also
                ' rebuilds the exclusion ranges through the overridden setter.
                Me.SupportedBootloader = Me.GetBootloaderType(Me.AppInfoHeader.MCUType)
            End If
        Else
            oFlashToolError = enFlashToolErrors.GENERAL_ERROR
        End If
        readAppHeaderData = oFlashToolError
    End Function

    Private Overloads Function parseAppHeader(ByVal oTargetPlatformType As enTargetPlatformType) As enFlashToolErrors
        ' Checked against the current family, not the platform being tried, so a V850 object fails
        ' every probe in readAppHeaderData.
        If Me.SupportedBootloader = EnumBootloader.V850 Then
            Return enFlashToolErrors.FLASHIMAGE_INCOMBATIBLE_ERROR
        End If

        Dim iAppHeaderStartAdress As Integer

        ' Fixed header addresses are wrapped by Mod 0x80000 directly; AdressOffset and
        ' StartAddressModulo from the base class are not used on this path.
        Select Case oTargetPlatformType
            Case enTargetPlatformType.STM32
                iAppHeaderStartAdress = Me.STM32AppHeaderAddressInByteArray
            Case enTargetPlatformType.STM8
                iAppHeaderStartAdress = Me.STM8AppHeaderAddressInByteArray
            Case enTargetPlatformType.FM4
                iAppHeaderStartAdress = Me.FM4AppHeaderAddressInByteArray
            Case enTargetPlatformType.PIC
                iAppHeaderStartAdress = Me.PICAppHeaderAddressInByteArray
            Case enTargetPlatformType.FM3
                iAppHeaderStartAdress = Me.FM3AppHeaderAddressInByteArray
            Case enTargetPlatformType.NRF51
                iAppHeaderStartAdress = Me.NRF51AppHeaderAddressInByteArray
            Case enTargetPlatformType.RENESAS
                ' Renesas probes at the first data index, which is 0x7FFFF while FirstStartAddress
                ' still holds its initial value.
                iAppHeaderStartAdress = Me.FirstAddressInByteArray
            Case Else
                ' Platforms without a known header location fail with GENERAL_ERROR, and the
                ' probing loop moves on to the next one.
                Return enFlashToolErrors.GENERAL_ERROR
        End Select

        Return Me.parseAppHeader(oTargetPlatformType, iAppHeaderStartAdress)
    End Function

    Public Function saveFlashImageData(ByVal strPath As String) As Boolean
        Dim blnIsOpened As Boolean = True
        ' The file is created or truncated before the Try, so a failure to open it is thrown to
        ' the caller rather than returned as False.
        Dim oFileStream As New FileStream(strPath, FileMode.Create)
        Dim strwr As New StreamWriter(oFileStream)
        Try
            For i As Integer = 0 To Me.FlashImageData.Length - 1
                ' Each byte is written as its decimal value on its own line, e.g. 0xFF becomes
                ' 255, giving one line per buffer byte (524288 for the default image).
                strwr.WriteLine(CInt(Me.FlashImageData(i)))
            Next
            strwr.Close()
            oFileStream.Close()
        Catch exp As Exception
            blnIsOpened = False
        End Try

        Return blnIsOpened
    End Function

End Class
