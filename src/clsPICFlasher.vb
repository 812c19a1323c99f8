Option Explicit On
Option Strict On

''' <summary>
''' Drives a PIC bootloader through a fixed sequence: read info, erase flash, write image, erase
''' EEPROM, run. Each step runs only when the step before it returned OK.
''' </summary>
Friend Class clsPICFlasher
    Implements IConcreteFlasher

    Private oFlashData As clsFlashDataAbstract
    Private oBootloader As GarroVik.Communication.IBootloader ' PIC Bootloader
    Private oBootloaderInfo As Communication.IBootloader.StructBootloaderInfo

    ''' <summary>
    ''' Every constructor replaces this list through initSupportedBootloader, so the list built
    ''' by the initializer never survives construction.
    ''' </summary>
    Private lstSupportedBootloader As New System.Collections.Generic.List(Of GarroVik.Communication.Communication.EnumBootloader)

    Public Sub New(ByVal oPICBootloader As GarroVik.Communication.UnknownBootloader, ByVal oParsedFlashData As clsFlashDataAbstract)
        BootloaderUpdater = False
        MulticastFlashing = False
        oBootloader = oPICBootloader
        oFlashData = oParsedFlashData
        initSupportedBootloader()
    End Sub

    Public Sub New(ByVal oPICBootloader As GarroVik.Communication.PICBootloader, ByVal oParsedFlashData As clsFlashDataAbstract)
        BootloaderUpdater = False
        MulticastFlashing = False
        oBootloader = oPICBootloader
        oFlashData = oParsedFlashData
        initSupportedBootloader()
    End Sub


    ''' <summary>
    ''' Overload resolution picks the most specific of the three constructors. All of them store
    ''' the bootloader without a cast, so a bootloader that is not a PICBootloader only shows up
    ''' later, when a step casts it.
    ''' </summary>
    Public Sub New(ByVal oPICBootloader As GarroVik.Communication.IBootloader, ByVal oParsedFlashData As clsFlashDataAbstract)
        BootloaderUpdater = False
        MulticastFlashing = False
        oBootloader = oPICBootloader
        oFlashData = oParsedFlashData
        initSupportedBootloader()
    End Sub

    ''' <summary>
    ''' PICBootloader is the only entry. SupportedBootloader hands out this same list, so any
    ''' change a caller makes to it persists.
    ''' </summary>
    Private Sub initSupportedBootloader()
        lstSupportedBootloader = New System.Collections.Generic.List(Of GarroVik.Communication.Communication.EnumBootloader)
        lstSupportedBootloader.Add(GarroVik.Communication.Communication.EnumBootloader.PICBootloader)
    End Sub

    Friend ReadOnly Property SupportedBootloader() As System.Collections.Generic.List(Of GarroVik.Communication.Communication.EnumBootloader) Implements IConcreteFlasher.SupportedBootloader
        Get
            Return lstSupportedBootloader
        End Get
    End Property

    Friend Property Bootloader() As GarroVik.Communication.IBootloader
        Get
            Return oBootloader
        End Get
        Set(ByVal value As GarroVik.Communication.IBootloader)
            ' CType throws InvalidCastException for any IBootloader that is not a
            ' PICBootloader, and the setter then stores Nothing instead of the value. Nothing
            ' itself casts without error and is stored as is.
            Try
                oBootloader = CType(value, GarroVik.Communication.PICBootloader)
            Catch ex As Exception
                oBootloader = Nothing
            End Try
        End Set
    End Property

    Public Property BootloaderUpdater() As Boolean Implements IConcreteFlasher.BootloaderUpdater

    Public Property MulticastFlashing() As Boolean Implements IConcreteFlasher.MulticastFlashing


    Friend Property FlashData() As clsFlashDataAbstract
        Get
            Return oFlashData
        End Get
        Set(ByVal value As clsFlashDataAbstract)
            oFlashData = value
        End Set
    End Property

    Friend Function flashFirmware() As enCommunicationErrors Implements IConcreteFlasher.flashFirmware
        Dim iCommError As enCommunicationErrors = enCommunicationErrors.OK
        Dim dtmStart As DateTime = DateTime.Now
        connect()
        ' DoEvents pumps the Windows Forms message queue so the UI can repaint between long
        ' bootloader steps. UI event handlers can run re-entrantly at this point.
        System.Windows.Forms.Application.DoEvents()
        Dim dtmEnd As DateTime = DateTime.Now
        If iCommError = enCommunicationErrors.OK Then
            ' An exception thrown by a step becomes FLASHER_GENERAL_ERROR, including a failed
            ' cast in a step helper. The next check then disconnects and returns that code.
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
        ' oBootloaderInfo, filled by readBootloaderData, is passed to every later PIC command,
        ' so the read has to come first.
        If iCommError = enCommunicationErrors.OK Then
            Try
                iCommError = eraseFlashMemory()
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
                iCommError = writeFlashDataPages()
            Catch ex As Exception
                iCommError = enCommunicationErrors.FLASHER_GENERAL_ERROR
            End Try
            System.Windows.Forms.Application.DoEvents()
            dtmEnd = DateTime.Now
        Else
            disconnect()
            Return iCommError
        End If
        ' The EEPROM erase reports the same BOOTLOADER_CMDERASEPAGE_ERROR as the flash erase,
        ' so the returned code alone does not say which erase failed.
        If iCommError = enCommunicationErrors.OK Then
            Try
                iCommError = eraseEEPROMData()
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
                iCommError = sendReady()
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
    ''' Only the flash sequence is supported. RAM loading, alternative firmware and killIDCodes
    ''' return BOOTLOADER_CMD_NOT_SUPPORTED without touching the bootloader.
    ''' </summary>
    Public Function flashRam() As enCommunicationErrors Implements IConcreteFlasher.flashRam
        Return enCommunicationErrors.BOOTLOADER_CMD_NOT_SUPPORTED
    End Function

    Public Function flashAlternativeFirmware() As enCommunicationErrors Implements IConcreteFlasher.flashAlternativeFirmware
        Return enCommunicationErrors.BOOTLOADER_CMD_NOT_SUPPORTED
    End Function


    Private Function connect() As enCommunicationErrors
        Dim iCommError As enCommunicationErrors = enCommunicationErrors.OK
        Try
            ' An error result and a thrown exception both map to BOOTLOADER_CONNECT_ERROR.
            If (oBootloader.Connect.IsError) Then
                iCommError = enCommunicationErrors.BOOTLOADER_CONNECT_ERROR
            End If
        Catch ex As Exception
            iCommError = enCommunicationErrors.BOOTLOADER_CONNECT_ERROR
        End Try
        Return iCommError
    End Function

    Private Sub disconnect()
        ' Exceptions from Disconnect are swallowed, so a failure path still returns the error
        ' code of the step that failed.
        Try
            oBootloader.Disconnect()
        Catch ex As Exception

        End Try
    End Sub

    Private Function readBootloaderData() As enCommunicationErrors
        Dim iCommError As enCommunicationErrors = enCommunicationErrors.OK
        oBootloaderInfo = New Communication.IBootloader.StructBootloaderInfo
        If (oBootloader.GetBootloaderInfo(oBootloaderInfo).IsError) Then
            iCommError = enCommunicationErrors.BOOTLOADER_CMDBLINF_ERROR
        End If
        Return iCommError
    End Function

    Private Function eraseFlashMemory() As enCommunicationErrors
        Dim iCommError As enCommunicationErrors = enCommunicationErrors.OK
        ' The cast throws for any bootloader that is not a PICBootloader, and flashFirmware
        ' reports that as FLASHER_GENERAL_ERROR. The same holds for the write, EEPROM and run
        ' steps.
        If CType(oBootloader, GarroVik.Communication.PICBootloader).EraseFlashMemory(oBootloaderInfo, True).IsError Then
            iCommError = enCommunicationErrors.BOOTLOADER_CMDERASEPAGE_ERROR
        End If
        Return iCommError
    End Function

    Private Function writeFlashDataPages() As enCommunicationErrors
        Dim iCommError As enCommunicationErrors = enCommunicationErrors.OK
        If CType(oBootloader, GarroVik.Communication.PICBootloader).WriteFlashMemory(oBootloaderInfo, FlashData.FlashImageData).IsError Then
            iCommError = enCommunicationErrors.BOOTLOADER_CMDWRITEPAGE_ERROR
        End If
        Return iCommError
    End Function

    Private Function eraseEEPROMData() As enCommunicationErrors
        Dim iCommError As enCommunicationErrors = enCommunicationErrors.OK
        If CType(oBootloader, GarroVik.Communication.PICBootloader).EraseEEPROM(oBootloaderInfo).IsError Then
            iCommError = enCommunicationErrors.BOOTLOADER_CMDERASEPAGE_ERROR
        End If
        Return iCommError
    End Function

    Private Function sendReady() As enCommunicationErrors
        Dim iCommError As enCommunicationErrors = enCommunicationErrors.OK
        If CType(oBootloader, GarroVik.Communication.PICBootloader).RunApplication.IsError Then
            iCommError = enCommunicationErrors.BOOTLOADER_CMDREADY_ERROR
        End If
        Return iCommError
    End Function

    Friend Function killIDCodes() As enCommunicationErrors Implements IConcreteFlasher.killIDCodes
        Return enCommunicationErrors.BOOTLOADER_CMD_NOT_SUPPORTED
    End Function

End Class
