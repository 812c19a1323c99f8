' Provides the shared state of a flash image: a buffer pre-filled with 255, the lowest and highest
' data addresses, and block arithmetic that splits absolute addresses into a block start plus a
' buffer index. The bootloader type decides which address ranges are excluded. That type can be
' set at construction or resolved later from the parsed application header, and both paths rebuild
' the exclusion list. Subclasses supply the write window and the header parsing.
Imports GarroVik.Communication
Imports GarroVik.Communication.IBootloader
Imports GarroVik.Communication.IFlashData

Public MustInherit Class clsFlashDataAbstract
   Inherits clsFlashImageStructure
   Protected lstExcludeFlashDataAddressRange As New List(Of SFlashDataRange)

   ''' <summary>
   ''' Created by the subclass's FlashImageData setter; the SupportedBootloader getter reads it
   ''' whenever no bootloader was given.
   ''' </summary>
   Protected Friend AppHeaderInfoParser As clsFlashAppHeaderInfoParser
   Protected Friend MustOverride ReadOnly Property FirstAddressInByteArray4WritePage As Integer
   Protected Friend MustOverride ReadOnly Property LastAddressInByteArray4WritePage As Integer
   Protected Friend MustOverride Function parseAppHeader() As enCommunicationErrors

   Protected Friend Sub New()
      MyBase.New(New Byte() {})
      createEmptyFlashImage()

   End Sub
   ''' <summary>
   ''' The image is created before the bootloader is set, so when the setter rebuilds the exclusion
   ''' ranges, the parser over the empty buffer already exists.
   ''' </summary>
   Protected Friend Sub New(ByVal oSupportedBootloaderType As GarroVik.Communication.Communication.EnumBootloader)
      MyBase.new(New Byte() {})
      createEmptyFlashImage()
      Me.SupportedBootloader = oSupportedBootloaderType
   End Sub
   Protected Friend Overrides Property SupportedBootloader As GarroVik.Communication.Communication.EnumBootloader
      Get
         ' With no bootloader given, the type is taken from the header once the parser has
         ' identified an application info ID. It is then cached in the field and the exclusion
         ' ranges are rebuilt for it. Until then None is returned and nothing is cached.
         If oSupportedBootloader = GarroVik.Communication.Communication.EnumBootloader.None AndAlso AppHeaderInfoParser.AppInfoID <> enAPPINFO_ID.UNKNOWN Then
            oSupportedBootloader = AppHeaderInfoParser.GetBootloaderType()
            createExcludeAddressRanges()
         End If
         Return oSupportedBootloader
      End Get
      Protected Set(value As GarroVik.Communication.Communication.EnumBootloader)
         oSupportedBootloader = value
         createExcludeAddressRanges()
      End Set
   End Property

   Private Sub createExcludeAddressRanges()
      ' A new list replaces the old one, so ranges from a previous bootloader never remain.
      ' Bootloaders other than FirstGenSTMFLASH and CC get an empty list.
      lstExcludeFlashDataAddressRange = New List(Of SFlashDataRange)
      Select Case SupportedBootloader
         Case GarroVik.Communication.Communication.EnumBootloader.FirstGenSTMFLASH
            'Add first 8k for write protection
            lstExcludeFlashDataAddressRange.Add(New SFlashDataRange(0, 8192))
         Case GarroVik.Communication.Communication.EnumBootloader.CC
            ' CC protects the TLE987 NAC/NAD information area, given by its start constant and its
            ' size constant.
            lstExcludeFlashDataAddressRange.Add(New SFlashDataRange(C_ADDRESS_NAC_NAD_START_TLE987, C_NAC_NAD_INFO_SIZE_TLE987))
      End Select
   End Sub

   Protected Friend Property Empty As Boolean = True

   Protected Friend Overrides ReadOnly Property ResetVector_DataLength As Integer
      Get
         Return ResetVector_EndAddress - ResetVector_StartAddress
      End Get
   End Property
   Protected Friend Property AdditionalDataBlocks As List(Of clsFlashDataAbstract) = New List(Of clsFlashDataAbstract)

   Protected Friend ReadOnly Property ExcludeFlashDataAddressRanges As List(Of SFlashDataRange)
      Get
         Return lstExcludeFlashDataAddressRange
      End Get
   End Property

   Protected Friend ReadOnly Property FirstAddressInByteArray() As Integer
      Get
         Return FirstStartAddress Mod C_ADDRESSMODULO
      End Get
   End Property

   ''' <summary>
   ''' Integer.MaxValue here and LastAddress 0 are the values createEmptyFlashImage resets to for an
   ''' image with no data.
   ''' </summary>
   Protected Friend Property FirstStartAddress As Integer = Integer.MaxValue
   Protected Friend ReadOnly Property LastAddressInByteArray() As Integer
      Get
         Return LastAddress Mod C_ADDRESSMODULO
      End Get
   End Property

   Protected Friend Property LastAddress As Integer = 0
   Protected Friend ReadOnly Property BlockStartAddress As Integer
      Get
         ' Rounds down to a multiple of C_ADDRESSMODULO, so FirstStartAddress equals
         ' BlockStartAddress plus FirstAddressInByteArray.
         Return FirstStartAddress - (FirstStartAddress Mod C_ADDRESSMODULO)
      End Get
   End Property
   Protected Friend ReadOnly Property BlockEndAddress As Integer
      Get
         ' From start addresses of 2146959360 upward, the end is fixed at Integer.MaxValue rather
         ' than computed by the addition below.
         If BlockStartAddress >= 2146959360 Then Return Integer.MaxValue
         Return BlockStartAddress + C_ADDRESSMODULO - 1
      End Get
   End Property
   Protected Friend ReadOnly Property BlockSize As Integer
      Get
         ' Any exception in the arithmetic yields 0 instead of propagating to the caller.
         Try
            Return BlockEndAddress - BlockStartAddress + 1
         Catch ex As Exception
            Return 0
         End Try
      End Get
   End Property
   Public ReadOnly Property FlashImageSize As Integer
      Get
         ' End index minus start index with no +1, using the window bounds the subclass defines
         ' for the bootloader.
         Return LastAddressInByteArray4WritePage - FirstAddressInByteArray4WritePage
      End Get
   End Property

   Protected Function createEmptyFlashImage() As Byte()
      ' Allocates C_MAX_IMAGE_SIZE bytes, all set to 255, the erased state of flash, so regions
      ' without data read as erased. Assigning through the property lets a subclass override
      ' react, even while a constructor runs.
      Me.FlashImageData = New Byte(C_MAX_IMAGE_SIZE - 1) {}
      For i As Integer = 0 To Me.FlashImageData.Length - 1
         Me.FlashImageData(i) = 255
      Next
      Me.FirstStartAddress = Integer.MaxValue
      Me.LastAddress = 0
      Return Me.FlashImageData
   End Function


End Class
