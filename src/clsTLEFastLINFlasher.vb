Option Strict On
Option Explicit On

''' <summary>
''' Flashes through the FastLIN boot ROM: read the chip ID, clear NVM sectors, write pages,
''' check the NVM, then write initialization info. It can also load and start a program in RAM,
''' or write pages alone. Steps are Protected so derived flashers can reuse them.
''' </summary>
Public Class clsTLEFastLINFlasher
    Implements IConcreteFlasher

    Protected oFlashData As clsFlashDataAbstract
    Protected oBootloader As GarroVik.Communication.IBootloader
    Protected oBootloaderInfo As GarroVik.Communication.IBootloader.StructBootloaderInfo

    Protected lstSupportedBootloader As New System.Collections.Generic.List(Of GarroVik.Communication.Communication.EnumBootloader)
    Private iIDCodesStartAddress_LDFirmware As Integer = 65503

    Public Sub New(ByVal oFastLINBootloader As GarroVik.Communication.UnknownBootloader, ByVal oParsedFlashData As clsFlashDataAbstract)
        BootloaderUpdater = False
        MulticastFlashing = False
        oBootloader = oFastLINBootloader
        oFlashData = oParsedFlashData
        initSupportedBootloader()
    End Sub

    Public Sub New(ByVal oFastLINBootloader As GarroVik.Communication.FastLINBootROMBootloader, ByVal oParsedFlashData As clsFlashDataAbstract)
        BootloaderUpdater = False
        MulticastFlashing = False
        oBootloader = oFastLINBootloader
        oFlashData = oParsedFlashData
        initSupportedBootloader()
    End Sub

    Public Sub New(ByVal oFastLINBootloader As GarroVik.Communication.IBootloader, ByVal oParsedFlashData As clsFlashDataAbstract)
        BootloaderUpdater = False
        MulticastFlashing = False
        oBootloader = oFastLINBootloader
        oFlashData = oParsedFlashData
        initSupportedBootloader()
    End Sub

    ''' <summary>
    ''' This overload leaves FlashData as Nothing. It must be set before any run, otherwise the
    ''' first use of FlashData throws and the run returns FLASHER_GENERAL_ERROR.
    ''' </summary>
    Public Sub New(ByVal oFastLINBootloader As GarroVik.Communication.IBootloader)
        BootloaderUpdater = False
        MulticastFlashing = False
        oBootloader = oFastLINBootloader
        initSupportedBootloader()
    End Sub

    ''' <summary>
    ''' Every constructor calls this. An override in a derived class runs before that class's
    ''' field initializers and constructor body, so it must not rely on them.
    ''' </summary>
    Protected Overridable Sub initSupportedBootloader()
        lstSupportedBootloader = New System.Collections.Generic.List(Of GarroVik.Communication.Communication.EnumBootloader)
        lstSupportedBootloader.Add(GarroVik.Communication.Communication.EnumBootloader.FastLINBootROMBootloader)
    End Sub


    Public Property FlashData() As clsFlashDataAbstract
        Get
            Return oFlashData
        End Get
        Set(ByVal value As clsFlashDataAbstract)
            oFlashData = value
        End Set
    End Property

    ''' <summary>
    ''' Maps the image header's endian value onto the bootloader's enum. A header value matching
    ''' neither case leaves the enum's default value. Any exception, such as a missing FlashData
    ''' or header, returns -1 cast to the enum instead of propagating.
    ''' </summary>
    Protected ReadOnly Property Endian() As Communication.IBootloader.enEndian
        Get
            Dim iEndian As Communication.IBootloader.enEndian
            Try
                Select Case FlashData.AppHeaderInfoParser.AppInfoHeader.Endian
                    Case IAppInfoHeader.enEndian.BigEndian
                        iEndian = Communication.IBootloader.enEndian.BigEndian
                    Case IAppInfoHeader.enEndian.LittleEndian
                        iEndian = Communication.IBootloader.enEndian.LittleEndian
                End Select
                Return iEndian
            Catch ex As Exception
                Return CType(-1, Communication.IBootloader.enEndian)
            End Try
        End Get
    End Property

    Friend ReadOnly Property SupportedBootloader() As System.Collections.Generic.List(Of GarroVik.Communication.Communication.EnumBootloader) Implements IConcreteFlasher.SupportedBootloader
        Get
            Return lstSupportedBootloader
        End Get
    End Property

    Public Property Bootloader() As GarroVik.Communication.IBootloader
        Get
            Return oBootloader
        End Get
        Set(ByVal value As GarroVik.Communication.IBootloader)
            Try
                ' CType throws for anything that is not a FastLINBootROMBootloader, and the
                ' setter then stores Nothing.
                oBootloader = CType(value, GarroVik.Communication.FastLINBootROMBootloader)
            Catch ex As Exception
                oBootloader = Nothing
            End Try
        End Set
    End Property

    Public Property BootloaderUpdater() As Boolean Implements IConcreteFlasher.BootloaderUpdater

    Public Property MulticastFlashing() As Boolean Implements IConcreteFlasher.MulticastFlashing

    Public Function killIDCodes() As enCommunicationErrors Implements IConcreteFlasher.killIDCodes
        Return enCommunicationErrors.BOOTLOADER_CMD_NOT_SUPPORTED
    End Function


    Public Function flashFirmware() As enCommunicationErrors Implements IConcreteFlasher.flashFirmware
        Dim iCommError As enCommunicationErrors = enCommunicationErrors.OK
        Dim dtmStart As DateTime = DateTime.Now
        connect()
        ' DoEvents keeps the Windows Forms UI repainting between steps. UI events can run
        ' re-entrantly here.
        System.Windows.Forms.Application.DoEvents()
        Dim dtmEnd As DateTime = DateTime.Now
        If iCommError = enCommunicationErrors.OK Then
            Try
                iCommError = readBootloaderData()
            Catch ex As Exception
                iCommError = enCommunicationErrors.FLASHER_GENERAL_ERROR
            End Try
            System.Windows.Forms.Application.DoEvents()
            dtmEnd = DateTime.Now
        Else
            disconnect()
            Return iCommError
        End If
        If iCommError = enCommunicationErrors.OK Then
            Try
                ' readBootloaderData must run before writePages, because it sets
                ' FlashData.PageSize from the chip's NVM_Size.
                iCommError = clearNVMSectors()
            Catch ex As Exception
                iCommError = enCommunicationErrors.FLASHER_GENERAL_ERROR
            End Try
            System.Windows.Forms.Application.DoEvents()
            dtmEnd = DateTime.Now
        Else
            disconnect()
            Return iCommError
        End If
        If iCommError = enCommunicationErrors.OK Then
            Try
                iCommError = writePages()
            Catch ex As Exception
                iCommError = enCommunicationErrors.FLASHER_GENERAL_ERROR
            End Try
            System.Windows.Forms.Application.DoEvents()
            dtmEnd = DateTime.Now
        Else
            disconnect()
            Return iCommError
        End If

        If iCommError = enCommunicationErrors.OK Then
            Try
                ' After writing, CheckNVMMass is given the same image data and exclusion
                ' ranges that writePages used. A failure here is reported as
                ' BOOTLOADER_CMDREADY_ERROR.
                iCommError = checkNVWCS()
            Catch ex As Exception
                iCommError = enCommunicationErrors.FLASHER_GENERAL_ERROR
            End Try
            System.Windows.Forms.Application.DoEvents()
            dtmEnd = DateTime.Now
        Else
            disconnect()
            Return iCommError
        End If
        If iCommError = enCommunicationErrors.OK Then
            Try
                ' writeInitializationInfo always returns OK, so the outcome of this run is
                ' decided by the earlier steps.
                iCommError = writeInitializationInfo()
            Catch ex As Exception
                iCommError = enCommunicationErrors.FLASHER_GENERAL_ERROR
            End Try
            System.Windows.Forms.Application.DoEvents()
            dtmEnd = DateTime.Now
        Else
            disconnect()
        End If
        Return iCommError
    End Function


    ''' <summary>
    ''' RAM loading skips the chip-ID read and the NVM clear, so neither oBootloaderInfo nor
    ''' FlashData.PageSize is refreshed. The RAM program is started only after every page has
    ''' been written.
    ''' </summary>
    Public Function flashRam() As enCommunicationErrors Implements IConcreteFlasher.flashRam
        Dim iCommError As enCommunicationErrors = enCommunicationErrors.OK
        Dim dtmStart As DateTime = DateTime.Now
        connect()
        System.Windows.Forms.Application.DoEvents()
        Dim dtmEnd As DateTime = DateTime.Now
        If iCommError = enCommunicationErrors.OK Then
            Try
                iCommError = writeRamPages()
            Catch ex As Exception
                iCommError = enCommunicationErrors.FLASHER_GENERAL_ERROR
            End Try
            System.Windows.Forms.Application.DoEvents()
            dtmEnd = DateTime.Now
        Else
            disconnect()
            Return iCommError
        End If
        If iCommError = enCommunicationErrors.OK Then
            Try
                iCommError = startRamApplication()
            Catch ex As Exception
                iCommError = enCommunicationErrors.FLASHER_GENERAL_ERROR
            End Try
            System.Windows.Forms.Application.DoEvents()
            dtmEnd = DateTime.Now
        Else
            disconnect()
        End If
        Return iCommError
    End Function


    ''' <summary>
    ''' Writes pages only, with no chip-ID read, sector clear or check. FlashData.PageSize keeps
    ''' whatever value it already had.
    ''' </summary>
    Public Function flashAlternativeFirmware() As enCommunicationErrors Implements IConcreteFlasher.flashAlternativeFirmware
        Dim iCommError As enCommunicationErrors = enCommunicationErrors.OK
        Dim dtmStart As DateTime = DateTime.Now
        connect()
        System.Windows.Forms.Application.DoEvents()
        Dim dtmEnd As DateTime = DateTime.Now
        If iCommError = enCommunicationErrors.OK Then
            Try
                iCommError = writePages()
            Catch ex As Exception
                iCommError = enCommunicationErrors.FLASHER_GENERAL_ERROR
            End Try
            System.Windows.Forms.Application.DoEvents()
            dtmEnd = DateTime.Now
        Else
            disconnect()
        End If
        Return iCommError
    End Function

    Protected Function connect() As enCommunicationErrors
        Dim iCommError As enCommunicationErrors = enCommunicationErrors.OK
        Try
            If oBootloader.Connect().IsError Then
                iCommError = enCommunicationErrors.BOOTLOADER_CONNECT_ERROR
            End If
        Catch ex As Exception
            iCommError = enCommunicationErrors.BOOTLOADER_CONNECT_ERROR
        End Try
        Return iCommError
    End Function

    Protected Sub disconnect()
        Try
            ' Exceptions from Disconnect are swallowed, so a failure path still returns the
            ' step's own code.
            oBootloader.Disconnect()
        Catch ex As Exception

        End Try
    End Sub

    Protected Function readBootloaderData() As enCommunicationErrors
        Dim iCommError As enCommunicationErrors = enCommunicationErrors.OK

        oBootloaderInfo = New Communication.IBootloader.StructBootloaderInfo
        If oBootloader.GetBootloaderInfo(oBootloaderInfo).IsError Then
            iCommError = enCommunicationErrors.BOOTLOADER_CMDBLINF_ERROR
        Else
            ' The cast throws if SpecificBootloaderInfo is not a StructChipID, and
            ' flashFirmware turns that into FLASHER_GENERAL_ERROR. The chip's NVM_Size becomes
            ' FlashData.PageSize.
            FlashData.PageSize = CType(oBootloaderInfo.SpecificBootloaderInfo, GarroVik.Communication.FastLINBootROMBootloader.StructChipID).NVM_Size
        End If
        Return iCommError
    End Function

    Protected Function clearNVMSectors() As enCommunicationErrors
        Dim iCommError As enCommunicationErrors = enCommunicationErrors.OK
        If CType(oBootloader, GarroVik.Communication.FastLINBootROMBootloader).ClearNVMSectors.IsError Then
            iCommError = enCommunicationErrors.BOOTLOADER_CMDERASEPAGE_ERROR
        End If
        Return iCommError
    End Function

    Protected Function writePages() As enCommunicationErrors
        Dim iCommError As enCommunicationErrors = enCommunicationErrors.OK
        ' The length counts both ends of the range: a write range of 0x1000 to 0x1FFF gives
        ' 0x1FFF - 0x1000 + 1 = 0x1000 bytes. The length uses the *4WritePage addresses, while
        ' the array offset is FirstAddressInByteArray.
        If CType(oBootloader, GarroVik.Communication.FastLINBootROMBootloader).WritePages(FlashData.FlashImageData, FlashData.BlockStartAddress, FlashData.FirstAddressInByteArray, FlashData.LastAddressInByteArray4WritePage - FlashData.FirstAddressInByteArray4WritePage + 1, FlashData.ExcludeFlashDataAddressRanges).IsError Then
            iCommError = enCommunicationErrors.BOOTLOADER_CMDWRITEPAGE_ERROR
        End If
        Return iCommError
    End Function

    Protected Function writeRamPages() As enCommunicationErrors
        Dim iCommError As enCommunicationErrors = enCommunicationErrors.OK
        ' The length here is Last minus First with no +1: a range of 0x2000 to 0x20FF gives
        ' 0xFF.
        If CType(oBootloader, GarroVik.Communication.FastLINBootROMBootloader).WriteIntoRam(FlashData.FirstAddressInByteArray, FlashData.FlashImageData, FlashData.LastAddressInByteArray - FlashData.FirstAddressInByteArray).IsError Then
            iCommError = enCommunicationErrors.BOOTLOADER_CMDWRITEPAGE_ERROR
        End If
        Return iCommError
    End Function


    Protected Function checkNVWCS() As enCommunicationErrors
        Dim iCommError As enCommunicationErrors = enCommunicationErrors.OK
        If CType(oBootloader, GarroVik.Communication.FastLINBootROMBootloader).CheckNVMMass(FlashData.FlashImageData, FlashData.ExcludeFlashDataAddressRanges).IsError Then
            iCommError = enCommunicationErrors.BOOTLOADER_CMDREADY_ERROR
        End If
        Return iCommError
    End Function

    Protected Function writeInitializationInfo() As enCommunicationErrors
        Return enCommunicationErrors.OK
    End Function

    Protected Function startApplication() As enCommunicationErrors
        Dim iCommError As enCommunicationErrors = enCommunicationErrors.OK
        If CType(oBootloader, GarroVik.Communication.FastLINBootROMBootloader).StartApplication.IsError Then
            iCommError = enCommunicationErrors.BOOTLOADER_CMDREADY_ERROR
        End If
        Return iCommError
    End Function

    Protected Function startRamApplication() As enCommunicationErrors
        Dim iCommError As enCommunicationErrors = enCommunicationErrors.OK
        If CType(oBootloader, GarroVik.Communication.FastLINBootROMBootloader).StartRamApplication.IsError Then
            iCommError = enCommunicationErrors.BOOTLOADER_CMDREADY_ERROR
        End If
        Return iCommError
    End Function

End Class
