Imports Garrovik.Communication

''' <summary>
''' Flasher for the LogicLinkAdapter bootloader. It runs the same sequence as the base class but
''' passes timeouts to most commands.
''' </summary>
Friend Class clsLDFlasherForAdapter
    Inherits clsLDFlasher

    ''' <summary>
    ''' Values passed to the bootloader's timeout parameters.
    ''' </summary>
    Private Const BOOTLOADER_COMMAND_TIMEOUT_CMDBLINF As Integer = 200
    Private Const WRITEFLASHPAGE_TIMEOUT_WRITE_RESET_VECTORS_DEFAULT As Integer = 30000
    Private Const WRITEFLASHPAGE_TIMEOUT_GENERAL As Integer = 200
    Private Const BOOTLOADER_COMMAND_TIMEOUT_COMMAND_READY As Integer = 5000

    Friend Sub New(ByVal oLDBootloader As UnknownBootloader, oParsedFlashData As clsFlashDataAbstract)
        MyBase.New(oLDBootloader, oParsedFlashData)
    End Sub

    Friend Sub New(ByVal oLDBootloader As UnknownLDBootloader, oParsedFlashData As clsFlashDataAbstract)
        MyBase.New(oLDBootloader, oParsedFlashData)
    End Sub

    Friend Sub New(ByVal oLDBootloader As Communication.IBootloader, oParsedFlashData As clsFlashDataAbstract)
        MyBase.New(oLDBootloader, oParsedFlashData)
    End Sub

    Friend Sub New(ByVal oLDBootloader As Communication.IBootloader)
        MyBase.New(oLDBootloader)
    End Sub
    ''' <summary>
    ''' Replaces the base list, so this flasher reports only LogicLinkAdapter as supported. It runs
    ''' from the base constructor, before this class's constructor body.
    ''' </summary>
    Protected Overrides Sub initSupportedBootloader()
        lstSupportedBootloader = New List(Of Communication.Communication.EnumBootloader)

        lstSupportedBootloader.Add(Communication.Communication.EnumBootloader.LogicLinkAdapter)

    End Sub

    ''' <summary>
    ''' Bootloader info uses BOOTLOADER_COMMAND_TIMEOUT_CMDBLINF, pages and the app header use
    ''' WRITEFLASHPAGE_TIMEOUT_GENERAL, and ready uses BOOTLOADER_COMMAND_TIMEOUT_COMMAND_READY. Reset vectors go through the overload without a
    ''' timeout. A failed step disconnects and returns that step's error.
    ''' </summary>
    Friend Overrides Function flashFirmware() As enCommunicationErrors
        Dim T1, T2 As DateTime
        flashFirmware = enCommunicationErrors.OK

        'LDBL V1.1.0 and LDBL V1.5.1
        T1 = DateTime.Now
        connect()
        Application.DoEvents()
        T2 = DateTime.Now
        If flashFirmware <> enCommunicationErrors.OK Then
            'Not connected to a LDBL V1.1.0 or a LDBL V1.5.1
            'Disconnect from device
            disconnect()
            Exit Function
        End If

        'Read Bootloader data - BLINF Command
        Try
            flashFirmware = readBootloaderData(BOOTLOADER_COMMAND_TIMEOUT_CMDBLINF)
        Catch ex As Exception
            flashFirmware = enCommunicationErrors.GENERAL_ERROR
        End Try
        Application.DoEvents()
        T2 = DateTime.Now
        If flashFirmware <> enCommunicationErrors.OK Then
            disconnect()
            Exit Function
        End If

        'Write Reset vectors
        Try
            flashFirmware = writeResetVectors()
        Catch ex As Exception
            flashFirmware = enCommunicationErrors.GENERAL_ERROR
        End Try
        Application.DoEvents()
        T2 = DateTime.Now
        If flashFirmware <> enCommunicationErrors.OK Then
            disconnect()
            Exit Function
        End If

        'Write Pages
        Try
            flashFirmware = writePages(WRITEFLASHPAGE_TIMEOUT_GENERAL)
        Catch ex As Exception
            flashFirmware = enCommunicationErrors.GENERAL_ERROR
        End Try
        Application.DoEvents()
        T2 = DateTime.Now
        If flashFirmware <> enCommunicationErrors.OK Then
            disconnect()
            Exit Function
        End If

        'Writes AppInfo-Header
        Try
            flashFirmware = writeAppHeader(WRITEFLASHPAGE_TIMEOUT_GENERAL)
        Catch ex As Exception
            flashFirmware = enCommunicationErrors.GENERAL_ERROR
        End Try
        Application.DoEvents()
        T2 = DateTime.Now
        If flashFirmware <> enCommunicationErrors.OK Then
            disconnect()
            Exit Function
        End If

        'Send ready command
        Try
            flashFirmware = sendReady(BOOTLOADER_COMMAND_TIMEOUT_COMMAND_READY)
        Catch ex As Exception
            flashFirmware = enCommunicationErrors.GENERAL_ERROR
        End Try
        Application.DoEvents()
        T2 = DateTime.Now
    End Function

End Class
