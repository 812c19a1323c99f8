' Keeps a flash image in a byte array and, from the bootloader value a subclass sets, works out
' where each microcontroller family's reset vectors and 16-byte app header sit. It gives both
' absolute addresses and offsets into the array (address Mod &H80000). A subclass passes the
' buffer to the only constructor, then sets SupportedBootloader (possibly from GetBootloaderType)
' and, for R8C, PageSize before the layout properties are read. Until then the NRF_FLASHER2
' default makes the address and reset-vector properties return 0. clsFlashToolTools adds shared,
' synchronized helpers for byte conversion, bit masking, alignment and hex dumps.
Option Strict Off
Imports System.Runtime.CompilerServices

''' <summary>
''' MustInherit and with no parameterless constructor, so every subclass must hand its image array
''' to New.
''' </summary>
Public MustInherit Class clsFlashImageStructure
#Region "Constants"
  'Magic number
  Protected Friend Const C_MAGICNUMBER_LE As String = "BEBAFECA"
  Protected Friend Const C_MAGICNUMBER_BE As String = "FEEDFACE"
  ''' <summary>
  ''' Eight characters halved gives 4; under Option Strict Off the Double from / is narrowed to
  ''' Integer without a cast.
  ''' </summary>
  Protected intMagicNumberLength As Integer = C_MAGICNUMBER_LE.Length / 2
  'App header data length
  Protected Friend Const C_APP_HEADER_DATA_LENGTH As Integer = 16

  'STRUCT distance resetvectors - appheader
  Protected Const C_ADDRESS_BOOTLOADER_START_FM4 As Integer = &H200C0000
  'FM4 (Cortex M4)
  Protected Friend Const C_ADDRESS_RESETVECTOR_START_FM4 As Integer = &H2000
  ''' <summary>
  ''' Reset vectors span &amp;H2000 through &amp;H223F, since &amp;H2000 + 576 - 1 = &amp;H223F; the
  ''' app header follows at &amp;H2240 and code at &amp;H2250, 16 bytes later. NRF51 and STM32 below
  ''' keep the same start + size - 1 = end and header + 16 = code pattern.
  ''' </summary>
  Protected Friend Const C_RESETVECTOR_SIZE_FM4 As Integer = 576
  Protected Friend Const C_ADDRESS_RESET_VECTORS_END_FM4 As Integer = &H223F
  'FM4 (Cortex M4)
  Friend Const C_ADDRESS_APPHEADER_START_FM4 As Integer = &H2240
  Protected Const C_ADDRESS_START_FM4 As Integer = &H2250
  ''' <summary>
  ''' The execute block spans &amp;H0 to &amp;H1FFF, &amp;H2000 bytes, ending just before the FM4
  ''' reset vectors begin.
  ''' </summary>
  Protected Friend Const C_ADDRESS_BOOTLOADER_EXECUTEBLOCK_START_FM4 As Integer = &H0
  Protected Friend Const C_ADDRESS_BOOTLOADER_EXECUTEBLOCK_LENGTH_FM4 As Integer = &H2000
  Protected Friend Const C_ADDRESS_BOOTLOADER_EXECUTEBLOCK_END_FM4 As Integer = &H1FFF

  'FM3
  Protected Friend Const C_ADDRESS_RESETVECTOR_START_FM3 As Integer = &H4000
  ''' <summary>
  ''' 152 bytes from &amp;H4000 end at &amp;H4097; the header at &amp;H4100 leaves a gap from
  ''' &amp;H4098 to &amp;H40FF, and code starts 16 bytes after the header at &amp;H4110.
  ''' </summary>
  Protected Friend Const C_RESETVECTOR_SIZE_FM3 As Integer = 152
  Protected Friend Const C_ADDRESS_RESET_VECTORS_END_FM3 As Integer = &H4097
  'FM3
  Protected Friend Const C_ADDRESS_APPHEADER_START_FM3 As Integer = &H4100
  Protected Const C_ADDRESS_DATA_START_FM3 As Integer = &H4000
  Protected Const C_ADDRESS_START_FM3 As Integer = &H4110


  'NRF51
  Protected Const C_MAX_CODESIZE_NRF51 As Integer = 262144 '256 pages
  Protected Const C_ADDRESS_BOOTLOADER_START_NRF51 As Integer = &H0
  Protected Friend Const C_ADDRESS_RESETVECTOR_START_NRF51 As Integer = &H3000
  Protected Friend Const C_RESETVECTOR_SIZE_NRF51 As Integer = 192
  Protected Friend Const C_ADDRESS_RESET_VECTORS_END_NRF51 As Integer = &H30BF
  'NRF51
  Protected Friend Const C_ADDRESS_APPHEADER_START_NRF51 As Integer = &H30C0
  Protected Const C_ADDRESS_DATA_START_NRF51 As Integer = &H3000
  Protected Const C_ADDRESS_START_NRF51 As Integer = &H30D0

  'STM32
  Protected Const C_MAX_CODESIZE_STM32 As Integer = 262144
  Protected Const C_ADDRESS_BOOTLOADER_START_STM32 As Integer = &H8000000
  Protected Friend Const C_ADDRESS_RESETVECTOR_START_STM32 As Integer = &H8001000 '4096
  Protected Friend Const C_RESETVECTOR_SIZE_STM32 As Integer = 512
  Protected Friend Const C_ADDRESS_RESET_VECTORS_END_STM32 As Integer = &H80011FF
  'STM32
  Protected Friend Const C_ADDRESS_APPHEADER_START_STM32 As Integer = &H8001200 '4608
  Protected Const C_ADDRESS_START_STM32 As Integer = &H8001210 '4624
  Protected Friend Const C_ADDRESS_IGNORE_BOOTLOADER2RESETVECTOR As Boolean = True


  'STM8
  Protected Const C_MAX_CODESIZE_STM8 As Integer = &H2000
  Protected Const C_ADDRESS_BOOTLOADER_START_STM8 As Integer = &H8000
  Protected Const C_ADDRESS_BOOTLOADER_END_STM8 As Integer = &H87FF
  ''' <summary>
  ''' STM8 places the header at &amp;H8800, just past the bootloader end &amp;H87FF and ahead of the
  ''' 4-byte reset vectors at &amp;H8840 to &amp;H8843; code starts right after the vectors at
  ''' &amp;H8844, not after the header.
  ''' </summary>
  Protected Friend Const C_ADDRESS_RESETVECTOR_START_STM8 As Integer = &H8840
  Protected Friend Const C_RESETVECTOR_SIZE_STM8 As Integer = 4
  Protected Friend Const C_ADDRESS_RESET_VECTORS_END_STM8 As Integer = &H8843
  'STM8
  Protected Friend Const C_ADDRESS_APPHEADER_START_STM8 As Integer = &H8800
  Protected Const C_ADDRESS_START_STM8 As Integer = &H8844

  'PIC
  'PIC
  Friend Const C_ADDRESS_APPHEADER_START_PIC As Integer = &H1000

  'RENESAS
  Protected Const C_MAX_CODESIZE_RENESAS As Integer = &H20000 '128kb
  Protected Const C_ADDRESS_BOOTLOADER_START_RENESAS As Integer = &H2400
  'RENESAS
  Protected Friend Const C_ADDRESS_APPHEADER_START_RENESAS As Integer = &H4000 'This value is unused in case an app header
  ''' <summary>
  ''' Only the end of the R8C reset vector area is fixed; ResetVector_StartAddress derives its start
  ''' from PageSize, so the area is the last page below &amp;H10000.
  ''' </summary>
  Protected Friend Const C_ADDRESS_RESET_VECTORS_END_RENESAS As Integer = &HFFFF
  Protected Const C_DATA_END_RENESAS As Integer = &H23FFF

  'INFINEON_TLE
  Protected Const C_MAX_CODESIZE_TLE987 As Integer = &H20000 '128kb
  Protected Const C_ADDRESS_BOOTLOADER_START_TLE987 As Integer = &H11000000
  'INFINEON_TLE
  Protected Friend Const C_ADDRESS_NAC_NAD_START_TLE987 As Integer = 272
  Protected Friend Const C_NAC_NAD_INFO_SIZE_TLE987 As Integer = 4

  'RENESAS_RL78
  Protected Const C_MAX_CODESIZE_RL78 As Integer = 187903
  Protected Const C_ADDRESS_DATA_START_RL78 As Integer = &H2000
  'RENESAS_RL78
  Protected Friend Const C_ADDRESS_RESETVECTOR_START_RL78 As Integer = &H2000
  Protected Friend Const C_RESETVECTOR_SIZE_RL78 As Integer = 4 'size of reset vectors total=2 words BL and BRK
  ''' <summary>
  ''' 4 bytes from &amp;H2000 end at &amp;H2003; the header is kept apart at &amp;H2100.
  ''' </summary>
  Protected Friend Const C_ADDRESS_RESET_VECTORS_END_RL78 As Integer = &H2003
  'RENESAS_RL78
  Protected Friend Const C_ADDRESS_APPHEADER_START_RL78 As Integer = &H2100

  'CYPRESS_FM4
  Protected Const C_MAX_CODESIZE_FM4 As Integer = &H80000 '512kb
#End Region
#Region "Properties"
  ''' <summary>
  ''' 524288 bytes, equal to C_ADDRESSMODULO, so non-negative addresses map through the InByteArray
  ''' properties to offsets below 524288, inside a buffer of this size.
  ''' </summary>
  Protected Friend Const C_MAX_IMAGE_SIZE As Integer = &H80000
  '-----------------------------------------------------------------------------
  Protected btarFlashImageData() As Byte = New Byte(C_MAX_IMAGE_SIZE - 1) {}
  ''' <summary>
  ''' Hands out the stored array itself, so writes through the result change the image; the setter
  ''' swaps the reference without updating StartAddressModulo.
  ''' </summary>
  Public Overridable Property FlashImageData() As Byte()
    Get
      Return btarFlashImageData
    End Get
    Set(ByVal value() As Byte)
      btarFlashImageData = value
    End Set
  End Property
  '-----------------------------------------------------------------------------
  Protected Friend Const C_ADDRESSMODULO As Integer = &H80000
  'CONSTUCTOR
  Public Sub New(ByVal btarFlashImageData() As Byte)
    ' Keeps the caller's array by reference rather than copying it, replacing the 524288-byte
    ' array the field initializer created.
    Me.btarFlashImageData = btarFlashImageData
    ' StartAddressModulo takes the buffer length, e.g. 524288 for a full image; a Nothing array
    ' throws NullReferenceException here.
    StartAddressModulo = btarFlashImageData.Length
  End Sub
  '-----------------------------------------------------------------------------
  Protected oSupportedBootloader As Communication.Communication.EnumBootloader = Communication.Communication.EnumBootloader.NRF_FLASHER2
  ''' <summary>
  ''' Every layout property below switches on this value; only subclasses can set it, and the
  ''' NRF_FLASHER2 default yields 0 addresses.
  ''' </summary>
  Protected Friend Overridable Property SupportedBootloader() As Communication.Communication.EnumBootloader
    Get
      Return oSupportedBootloader
    End Get
    Protected Set(ByVal value As Communication.Communication.EnumBootloader)
      oSupportedBootloader = value
    End Set
  End Property
  '-----------------------------------------------------------------------------
  'CAUTION-------------------------------------------------------------------
  Friend Property NRF51_USE_OLD_MEMORY_LAYOUT_LEGACY_SUPPORT As Boolean = False
  '-----------------------------------------------------------------------------
  Friend Property StartAddressModulo As Integer = C_MAX_IMAGE_SIZE
  '-----------------------------------------------------------------------------
  Protected Friend Property PageSize As Integer = 0
#End Region
#Region "Methods"
  ''' <summary>
  ''' Maps an MCU type to a bootloader value without storing it; the caller must assign
  ''' SupportedBootloader itself for the layout properties to change.
  ''' </summary>
  Protected Friend Function GetBootloaderType(ByVal eMCUType As enMCUType) As Communication.Communication.EnumBootloader
    Select Case eMCUType
      Case enMCUType.RENESAS_R8C_TINY : Return Communication.Communication.EnumBootloader.RENESAS_R8C
      Case enMCUType.STM32F10X : Return Communication.Communication.EnumBootloader.STM32F10X
      Case enMCUType.STM8 : Return Communication.Communication.EnumBootloader.STM8
      Case enMCUType.SPANSION_CYPRESS_FM4 : Return Communication.Communication.EnumBootloader.SPANSION_CYPRESS_FM4
      Case enMCUType.PIC18 : Return Communication.Communication.EnumBootloader.PIC18
      Case enMCUType.SPANSION_CYPRESS_FM3 : Return Communication.Communication.EnumBootloader.SPANSION_CYPRESS_FM3
      Case enMCUType.NRF51 : Return Communication.Communication.EnumBootloader.NRF51
      Case enMCUType.RENESAS_RL78 : Return Communication.Communication.EnumBootloader.RENESAS_RL78
      Case enMCUType.INFINEON_TLE : Return Communication.Communication.EnumBootloader.INFINEON_TLE
      Case enMCUType.CYPRESS_PSOC4 : Return Communication.Communication.EnumBootloader.CYPRESS_PSOC4
      Case enMCUType.GIGADEVICE32 : Return Communication.Communication.EnumBootloader.INFINEON_TLE
      Case Else
        ' UNKNOWN, like any unlisted MCU type, sends the address properties to their 0 branch.
        Return Communication.Communication.EnumBootloader.UNKNOWN
    End Select
  End Function
  '-----------------------------------------------------------------------------
  Protected Friend Overridable ReadOnly Property AppHeader_StartAddress() As Integer
    Get
      ' Only STM32F10X, STM8, FM4, FM3, R8C, NRF51 and RL78 have a fixed header address; every
      ' other value, including the default, returns 0.
      Select Case SupportedBootloader
        Case Communication.Communication.EnumBootloader.STM32F10X : Return C_ADDRESS_APPHEADER_START_STM32
        Case Communication.Communication.EnumBootloader.STM8 : Return C_ADDRESS_APPHEADER_START_STM8
        Case Communication.Communication.EnumBootloader.SPANSION_CYPRESS_FM4 : Return C_ADDRESS_APPHEADER_START_FM4
        Case Communication.Communication.EnumBootloader.SPANSION_CYPRESS_FM3 : Return C_ADDRESS_APPHEADER_START_FM3
        Case Communication.Communication.EnumBootloader.RENESAS_R8C : Return C_ADDRESS_APPHEADER_START_RENESAS
        Case Communication.Communication.EnumBootloader.PIC18 : Return 0
        Case Communication.Communication.EnumBootloader.PSOC4 : Return 0
        Case Communication.Communication.EnumBootloader.NRF51 : Return C_ADDRESS_APPHEADER_START_NRF51
        Case Communication.Communication.EnumBootloader.STM8_APP : Return 0
        Case Communication.Communication.EnumBootloader.INFINEON_TLE : Return 0
        Case Communication.Communication.EnumBootloader.RENESAS_RL78 : Return C_ADDRESS_APPHEADER_START_RL78
        Case Communication.Communication.EnumBootloader.UNKNOWN : Return 0
        Case Communication.Communication.EnumBootloader.NRF_FLASHER2 : Return 0
        Case Else : Return 0
      End Select
    End Get
  End Property
  '-----------------------------------------------------------------------------
  Protected Friend Overridable ReadOnly Property ResetVector_StartAddress() As Integer
    Get
      Select Case SupportedBootloader
        Case Communication.Communication.EnumBootloader.STM32F10X : Return C_ADDRESS_RESETVECTOR_START_STM32
        Case Communication.Communication.EnumBootloader.STM8 : Return C_ADDRESS_RESETVECTOR_START_STM8
        Case Communication.Communication.EnumBootloader.SPANSION_CYPRESS_FM4 : Return C_ADDRESS_RESETVECTOR_START_FM4
        Case Communication.Communication.EnumBootloader.SPANSION_CYPRESS_FM3 : Return C_ADDRESS_RESETVECTOR_START_FM3
        Case Communication.Communication.EnumBootloader.RENESAS_R8C
          ' The reset area is the last page ending at &HFFFF: with PageSize 256 it starts at
          ' &HFF00. With PageSize still 0 the result is &H10000, one past the end.
          Return C_ADDRESS_RESET_VECTORS_END_RENESAS - PageSize + 1
        Case Communication.Communication.EnumBootloader.PIC18
          Return 0
        Case Communication.Communication.EnumBootloader.NRF51 : Return C_ADDRESS_RESETVECTOR_START_NRF51
        Case Communication.Communication.EnumBootloader.PSOC4 : Return 0
        Case Communication.Communication.EnumBootloader.STM8_APP : Return 0
        Case Communication.Communication.EnumBootloader.INFINEON_TLE : Return 0
        Case Communication.Communication.EnumBootloader.RENESAS_RL78 : Return C_ADDRESS_RESETVECTOR_START_RL78
        Case Communication.Communication.EnumBootloader.UNKNOWN : Return 0
        Case Communication.Communication.EnumBootloader.NRF_FLASHER2 : Return 0
        Case Else : Return 0
      End Select
    End Get
  End Property
  '-----------------------------------------------------------------------------
  Protected Friend Overridable ReadOnly Property ResetVector_EndAddress() As Integer
    Get
      Select Case SupportedBootloader
        Case Communication.Communication.EnumBootloader.STM32F10X : Return C_ADDRESS_RESET_VECTORS_END_STM32
        Case Communication.Communication.EnumBootloader.STM8 : Return C_ADDRESS_RESET_VECTORS_END_STM8
        Case Communication.Communication.EnumBootloader.SPANSION_CYPRESS_FM4 : Return C_ADDRESS_RESET_VECTORS_END_FM4
        Case Communication.Communication.EnumBootloader.SPANSION_CYPRESS_FM3 : Return C_ADDRESS_RESET_VECTORS_END_FM3
        Case Communication.Communication.EnumBootloader.RENESAS_R8C : Return C_ADDRESS_RESET_VECTORS_END_RENESAS
        Case Communication.Communication.EnumBootloader.PIC18 : Return 0
        Case Communication.Communication.EnumBootloader.NRF51 : Return C_ADDRESS_RESET_VECTORS_END_NRF51
        Case Communication.Communication.EnumBootloader.PSOC4 : Return 0
        Case Communication.Communication.EnumBootloader.STM8_APP : Return 0
        Case Communication.Communication.EnumBootloader.INFINEON_TLE : Return 0
        Case Communication.Communication.EnumBootloader.RENESAS_RL78 : Return C_ADDRESS_RESET_VECTORS_END_RL78
        Case Communication.Communication.EnumBootloader.UNKNOWN : Return 0
        Case Communication.Communication.EnumBootloader.NRF_FLASHER2 : Return 0
        Case Else : Return 0
      End Select
    End Get
  End Property
  '-----------------------------------------------------------------------------
  Protected Friend Overridable ReadOnly Property ResetVector_DataLength() As Integer
    Get
      Select Case SupportedBootloader
        Case Communication.Communication.EnumBootloader.STM32F10X : Return C_RESETVECTOR_SIZE_STM32
        Case Communication.Communication.EnumBootloader.STM8 : Return C_RESETVECTOR_SIZE_STM8
        Case Communication.Communication.EnumBootloader.SPANSION_CYPRESS_FM4 : Return C_RESETVECTOR_SIZE_FM4
        Case Communication.Communication.EnumBootloader.SPANSION_CYPRESS_FM3 : Return C_RESETVECTOR_SIZE_FM3
        ' Uses the same PageSize as the start address, so the R8C area stays exactly one page
        ' long; with PageSize 0 the length is 0.
        Case Communication.Communication.EnumBootloader.RENESAS_R8C : Return PageSize
        Case Communication.Communication.EnumBootloader.PIC18 : Return 0
        Case Communication.Communication.EnumBootloader.NRF51 : Return C_RESETVECTOR_SIZE_NRF51
        Case Communication.Communication.EnumBootloader.PSOC4 : Return 0
        Case Communication.Communication.EnumBootloader.STM8_APP : Return 0
        Case Communication.Communication.EnumBootloader.INFINEON_TLE : Return 0
        Case Communication.Communication.EnumBootloader.RENESAS_RL78 : Return C_RESETVECTOR_SIZE_RL78
        Case Communication.Communication.EnumBootloader.UNKNOWN : Return 0
        Case Communication.Communication.EnumBootloader.NRF_FLASHER2 : Return 0
        Case Else : Return 0
      End Select
    End Get
  End Property
  '-----------------------------------------------------------------------------
  Protected Friend Overridable ReadOnly Property AppHeader_StartAddressInByteArray() As Integer
    Get
      ' Folds the absolute address into the image buffer: STM32 &H8001200 Mod &H80000 is &H1200
      ' (4608), while FM4 &H2240 is already below &H80000 and stays. Uses the constant, not
      ' StartAddressModulo.
      Return AppHeader_StartAddress Mod C_ADDRESSMODULO

    End Get
  End Property
  '-----------------------------------------------------------------------------
  Protected Friend ReadOnly Property AppHeader_DataLength() As Integer
    Get
      ' 16 for every bootloader, including those whose header address is 0.
      Return C_APP_HEADER_DATA_LENGTH
    End Get
  End Property
  '-----------------------------------------------------------------------------
  Protected Friend ReadOnly Property ResetVector_StartAddressInByteArray() As Integer
    Get
      ' Not overridable itself, but an override of ResetVector_StartAddress changes its result;
      ' e.g. R8C with PageSize 256 gives &HFF00.
      Return ResetVector_StartAddress Mod C_ADDRESSMODULO

    End Get
  End Property
  '-----------------------------------------------------------------------------
  Protected Friend ReadOnly Property ResetVector_EndAddressInByteArray() As Integer
    Get
      ' STM32 &H80011FF becomes &H11FF, so with start offset &H1000 the inclusive span holds 512
      ' bytes, matching ResetVector_DataLength.
      Return ResetVector_EndAddress Mod C_ADDRESSMODULO

    End Get
  End Property
  '-----------------------------------------------------------------------------
  Public Function saveFlashImageData(ByVal strPath As String) As Boolean
    Dim bResult As Boolean = True
    ' FileMode.Create truncates an existing file; errors opening the path are raised here, outside
    ' the Try, rather than returned as False.
    Dim oFileStream As IO.FileStream = New IO.FileStream(strPath, IO.FileMode.Create)
    Dim oStreamWriter As IO.StreamWriter = New IO.StreamWriter(oFileStream)

    Try
      For i As Integer = 0 To Me.FlashImageData.Length - 1
        ' CInt turns each byte into a number, so &HFF is written as 255 and a full 524288-byte
        ' image gives 524288 lines.
        oStreamWriter.WriteLine(CInt(Me.FlashImageData(i)))
      Next
      ' Closing the writer flushes its buffered text into the file stream before the stream itself
      ' is closed.
      oStreamWriter.Close()
      oFileStream.Close()
    Catch ex As Exception
      bResult = False
    End Try

    Return bResult
  End Function
#End Region
End Class

''' <summary>
''' Shared helpers marked Synchronized; on shared methods that locks on the type, so calls from
''' different threads into any of them run one at a time.
''' </summary>
Public Class clsFlashToolTools
    ''' <summary>
    ''' Reads up to four bytes at iStart as an integer: lengths up to 2 go through a 16-bit
    ''' conversion, 3 and 4 through Int32. E.g. {&amp;H12, &amp;H34}, length 2, big-endian becomes
    ''' buffer {&amp;H34, &amp;H12} and 4660 on a little-endian machine.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Shared Function ConvertByteArray2Int(ByVal bValue() As Byte, ByVal iStart As Integer, ByVal iLength As Integer, ByVal bBigEndian As Boolean, ByVal bSigned As Boolean) As Int32
        Dim bInput() As Byte = New Byte(3) {}
        Dim iOutput As Int32 = 0
        If iLength > 4 Then iLength = 4
        ' Buffer sizing: length 1 gets one byte (widened below), 0 or 2 get two, 3 and 4 keep
        ' four. Unfilled top slots stay 0, so three bytes form a 24-bit value; length 0 or less
        ' copies nothing and returns 0.
        If iLength = 1 Then
            bInput = New Byte(0) {}
        ElseIf iLength <= 2 Then
            bInput = New Byte(1) {}
        End If
        ' A read past the end of bValue fails in this loop, outside the Try, and propagates to the
        ' caller.
        For i As Integer = 0 To iLength - 1
            If bBigEndian Then
                ' Big-endian input is reversed into the buffer because BitConverter reads in the
                ' machine's byte order, little-endian on x86 and x64. The last byte read lands in
                ' slot 0, also for 3 bytes.
                bInput(iLength - 1 - i) = bValue(iStart + i)
            Else
                bInput(i) = bValue(iStart + i)
            End If
        Next
        Try
            If iLength = 1 Then
                ' ToInt16 and ToUInt16 need two bytes, so the single byte gains a zero partner:
                ' {&H7F} reads as 127.
                ReDim Preserve bInput(0 + 1)
            End If
            If iLength <= 2 Then
                If bSigned Then
                    ' ToInt16 gives -32768 to 32767 and ToUInt16 0 to 65535, so {&HFF, &HFF}
                    ' returns -1 signed and 65535 unsigned.
                    iOutput = System.BitConverter.ToInt16(bInput, 0)
                Else
                    iOutput = System.BitConverter.ToUInt16(bInput, 0)
                End If
            Else
                ' Signed or not: an Int32 cannot hold an unsigned value above Integer.MaxValue, so
                ' the 32 bits are returned as they are.
                iOutput = System.BitConverter.ToInt32(bInput, 0)
            End If
        Catch ex As Exception
            'Catch exception e.g. for too long length parameter
        End Try
        ' Still 0 when the conversion threw.
        Return iOutput
    End Function
    ''' <summary>
    ''' Returns the low intLength bytes of intValue in machine order: 4660 with length 2 gives
    ''' {&amp;H34, &amp;H12} on little-endian hardware. ReDim Preserve drops higher bytes, pads with
    ''' zeros past 4, and length 0 yields an empty array.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Shared Function ConvertInteger2ByteArray(ByVal intValue As Integer, ByVal intLength As Integer) As Byte()
        Dim btarResult() As Byte = System.BitConverter.GetBytes(intValue)
        ReDim Preserve btarResult(intLength - 1)
        Return btarResult
    End Function
    ''' <summary>
    ''' Joins two uppercase hex digits per byte with no separator, e.g. {&amp;H0A, &amp;HFF} gives
    ''' 0AFF; a Nothing array lands in the Catch and returns an empty string.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Shared Function ConvertByteArray2HexString(ByVal bValue() As Byte) As String
        'Convert to string
        Dim hex As String = ""
        Try
            For i As Integer = 0 To bValue.Length - 1
                hex += Format(bValue(i), "X2")
            Next
        Catch ex As Exception
            hex = ""
        End Try

        Return hex
    End Function
    ''' <summary>
    ''' Mask binary string and convert to integer e.g. 
    ''' </summary>
    ''' <param name="btByte"></param>
    ''' <param name="intIndex"></param>
    ''' <param name="intCount"></param>
    ''' <returns></returns>
    ''' <remarks>e.g. maskBinary(255, 50, 2) -> 
    ''' String.PadLeft(50, "0").PadLeft(52, "1").PadLeft(8, "0")</remarks>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Shared Function maskBinary(ByVal btByte As Byte, ByVal intIndex As Integer, ByVal intCount As Integer) As Integer
        ' Builds a mask of intCount ones starting intIndex bits up, keeps those bits of btByte and
        ' shifts them down: &HB4 (10110100) with index 2, count 3 is masked with 00011100, leaving
        ' 00010100, which shifts to 5.
        Return (btByte And convertBinaryToInteger(createBinaryString(intIndex, intCount))) >> intIndex
    End Function
    ''' <summary>
    ''' Pads to intIndex zeros, prepends intCount ones, then left-fills zeros to 8 characters: index
    ''' 2, count 3 gives 00011100. When intIndex + intCount exceeds 8 the string is longer, since
    ''' PadLeft never truncates.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Shared Function createBinaryString(ByVal intIndex As Integer, ByVal intCount As Integer) As String
        Return "".PadLeft(intIndex, "0"c).PadLeft(intIndex + intCount, "1"c).PadLeft(8, "0"c)
    End Function
    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Shared Function convertBinaryToInteger(ByVal strPlainBinaryString As String) As Integer
        ' Parses base 2; characters other than 0 and 1, or more than 32 digits, raise an
        ' exception.
        Return System.Convert.ToInt32(strPlainBinaryString, 2)
    End Function
    ''' <summary>
    ''' Places bytes from the back of a fixed buffer (two slots for lengths up to 2, otherwise
    ''' four), so unused slots stay zero at the front: {1, 2, 3} with length 3 gives {0, 3, 2, 1},
    ''' and one byte &amp;HAB gives {0, &amp;HAB}. Lengths over 4 are cut to 4.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Friend Shared Function reverseByteArray(ByVal bValue() As Byte, ByVal iStart As Integer, ByVal iLength As Integer) As Byte()
        Dim bInput() As Byte = {0, 0, 0, 0}
        If iLength > 4 Then iLength = 4
        If iLength <= 2 Then bInput = {0, 0}
        For i As Integer = 0 To iLength - 1
            bInput(bInput.Length - 1 - i) = bValue(iStart + i)
        Next
        Return bInput
    End Function
    ''' <summary>    ''' 
    ''' </summary>
    ''' <param name="iBitCount"></param>
    ''' <returns></returns>
    ''' <remarks>E.g. 15 -> 2 Bytes</remarks>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function getNumberOfBytes(ByVal iBitCount As Integer) As Integer
        ' Rounds the bit count up to whole bytes: 17 bits give 2 with remainder 1, so 3; 16 give
        ' 2; 0 gives 0.
        Dim iReturn As Integer = 0
        iReturn = iBitCount \ 8
        If iBitCount Mod 8 > 0 Then
            iReturn = iReturn + 1
        End If
        Return iReturn
    End Function
    ''' <summary>    ''' Calculates the number of bytes for the given number of bits. E.g. a bit count of 7 would return 1 byte.
    ''' </summary>
    ''' <param name="intNumberOfBits"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function calcNumberOfBytesFromBitCount(ByVal intNumberOfBits As Integer) As Integer
        ' Same rounding as getNumberOfBytes: 9 bits give 1 with remainder 1, so 2 bytes.
        Dim iReturn As Integer = 0
        iReturn = intNumberOfBits \ 8
        If intNumberOfBits Mod 8 > 0 Then
            iReturn = iReturn + 1
        End If
        Return iReturn
    End Function
    ''' <summary>    ''' Gets the byte aligned offset for the given byte offset and its alignment.
    ''' </summary>
    ''' <param name="iByteOffset">Byte offset to be taken to align</param>
    ''' <param name="iAlignment">Alignment to be taken</param>
    ''' <returns></returns>
    ''' <remarks>E.g. input ByteOffset of 2 and and alignment of 4 would return 4.</remarks>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function getAlignedOffsetForByte(ByVal iByteOffset As Integer, ByVal iAlignment As Integer) As Integer
        ' Rounds up to the next multiple of iAlignment: 5 with alignment 4 leaves remainder 1, so
        ' 5 + 4 - 1 = 8; 8 stays 8. An alignment of 0 makes Mod throw DivideByZeroException.
        Dim iReturn As Integer = iByteOffset
        Dim imod As Integer = iByteOffset Mod iAlignment
        If imod > 0 Then
            iReturn = iByteOffset + iAlignment - imod
        End If
        Return iReturn
    End Function
    ''' <summary>    ''' Gets the byte aligned offset for the given bit offset and its alignment.
    ''' </summary>
    ''' <param name="iBitOffset">Bit offset to be taken to align</param>
    ''' <param name="iAlignment">Alignment to be taken (byte alignment)</param>
    ''' <returns></returns>
    ''' <remarks>E.g. input BitOffset of 40 and and alignment of 4 bytes would return 64</remarks>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function getAlignedOffset(ByVal iBitOffset As Integer, ByVal iAlignment As Integer) As Integer
        ' Rounds the bit offset up to bytes, aligns that byte count and returns bits: 41 bits give
        ' 6 bytes, remainder 2 with alignment 4, so (6 + 4 - 2) * 8 = 64. When the byte count is
        ' already aligned the bit offset is returned as given, e.g. 32 stays 32.
        Dim iReturn As Integer = iBitOffset
        Dim iByteOffset As Integer = calcNumberOfBytesFromBitCount(iBitOffset)
        Dim imod As Integer = iByteOffset Mod iAlignment
        If imod > 0 Then
            iReturn = (iByteOffset + iAlignment - imod) * 8
        End If
        Return iReturn
    End Function
    ''' <summary>    ''' Calculates the bit offset for the byte alignment.
    ''' </summary>
    ''' <param name="ibitoffset"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function getByteAlignedAddress(ByVal iBitOffset As Integer) As Integer
        ' Rounds up to a multiple of 8: 13 leaves remainder 5, giving 13 + 8 - 5 = 16; 16 is
        ' returned unchanged.
        Dim iReturn As Integer = 0
        Dim imod As Integer = iBitOffset Mod 8
        If imod > 0 Then
            iReturn = iBitOffset + 8 - imod
        Else
            iReturn = iBitOffset
        End If
        Return iReturn
    End Function
    ''' <summary>    ''' Gets the hex dump of the input byte array.
    ''' </summary>
    ''' <param name="aData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Shared Function getByteHexDump(ByVal aData() As Byte) As String
        ' Each byte becomes two uppercase hex digits and a space, trailing space included: {&H01,
        ' &HAB} gives 01 AB followed by a space. No Try here, so a Nothing array throws.
        Dim strOut As String = ""
        For i As Integer = 0 To aData.Length - 1
            strOut += Format(aData(i), "X2") & " "
        Next
        Return strOut
    End Function
End Class
