' Drives a PIC bootloader through a full firmware update: connect, read bootloader info, erase
' flash, write the parsed image, erase EEPROM and start the application. flashFirmware runs these
' steps in that fixed order, stops at the first step that fails or throws, disconnects and returns
' that step's error. The info read in the second step is kept in oBootloaderInfo and passed to
' each later erase and write, so the steps cannot be reordered. Bootloader calls signal failure
' with a negative return value, which each helper maps to its own enFlashToolErrors code.
Imports Garrovik.Communication
Imports Garrovik.Communication.Communication

Friend Class clsPICFlasher
    Implements IConcreteFlasher
    Private oFlashData As clsFlashData
    Private oBootloader As IBootloader
    ''' <summary>
    ''' Filled by readBootloaderData and then read by the erase, write and EEPROM steps of the same
    ''' flashFirmware run.
    ''' </summary>
    Private oBootloaderInfo As IBootloader.StructBootloaderInfo
    ''' <summary>
    ''' Replaced by initSupportedBootloader in every constructor; after construction it holds only
    ''' PICBootloader.
    ''' </summary>
    Private lstSupportedBootloader As New List(Of EnumBootloader)

    Friend Sub New(ByVal oPICBootloader As UnknownBootloader, ByVal oParsedFlashData As clsFlashData)
        oBootloader = oPICBootloader
        oFlashData = oParsedFlashData
        Me.initSupportedBootloader()
    End Sub
    Friend Sub New(ByVal oPICBootloader As PICBootloader, ByVal oParsedFlashData As clsFlashData)
        oBootloader = oPICBootloader
        oFlashData = oParsedFlashData
        Me.initSupportedBootloader()
    End Sub
    ''' <summary>
    ''' Accepts any IBootloader without a check. Connect and info reading work through the
    ''' interface, but the later steps cast to PICBootloader, so another type makes them throw and
    ''' flashFirmware returns GENERAL_ERROR.
    ''' </summary>
    Friend Sub New(ByVal oPICBootloader As IBootloader, ByVal oParsedFlashData As clsFlashData)
        oBootloader = oPICBootloader
        oFlashData = oParsedFlashData
        Me.initSupportedBootloader()
    End Sub

#Region "properties"
    Private Sub initSupportedBootloader()
        lstSupportedBootloader = New List(Of EnumBootloader)
        lstSupportedBootloader.Add(EnumBootloader.PICBootloader)
    End Sub

    ''' <summary>
    ''' Returns the list instance itself, so a caller changing it changes this flasher's list.
    ''' </summary>
    Friend ReadOnly Property SupportedBootloader As List(Of EnumBootloader)
        Get
            Return lstSupportedBootloader
        End Get
    End Property
    Friend Property Bootloader As IBootloader
        Set(value As IBootloader)
            Try
                ' A value that is not a PICBootloader makes the cast throw, and the field becomes
                ' Nothing instead of keeping the old bootloader.
                oBootloader = CType(value, PICBootloader)
            Catch ex As Exception
                oBootloader = Nothing
            End Try
        End Set
        Get
            Return oBootloader
        End Get
    End Property
    Friend Property FlashData As clsFlashData
        Set(value As clsFlashData)
            oFlashData = value
        End Set
        Get
            Return oFlashData
        End Get
    End Property
#End Region

#Region "public methods"
    ''' <summary>
    ''' Each bootloader step is wrapped so that an exception becomes GENERAL_ERROR, while a negative
    ''' return gives the step's own error code.
    ''' </summary>
    Friend Function flashFirmware() As enFlashToolErrors Implements IConcreteFlasher.flashFirmware
        'init variables
        Dim returnFlashToolError As enFlashToolErrors = enFlashToolErrors.OK
        Dim dtStart As DateTime = DateTime.Now

        'Connect
        returnFlashToolError = connect()
        ' Lets the Windows Forms message loop run between the blocking bootloader steps.
        System.Windows.Forms.Application.DoEvents()
        Dim dtStopConnect As DateTime = DateTime.Now


        ' A failed connect is still followed by disconnect; disconnect swallows errors, so this
        ' cannot throw.
        If returnFlashToolError <> enFlashToolErrors.OK Then
            disconnect()
            Return returnFlashToolError
        End If

        'Send Bootloader Command and read Device/Bootloader Info
        Try
            returnFlashToolError = readBootloaderData()

        Catch ex As Exception
            returnFlashToolError = enFlashToolErrors.GENERAL_ERROR
        End Try
        System.Windows.Forms.Application.DoEvents()
        Dim dtStopBootloardData As DateTime = DateTime.Now

        If returnFlashToolError <> enFlashToolErrors.OK Then
            disconnect()
            Return returnFlashToolError
        End If

        'Erase Flash Memory
        Try
            ' Erasing comes only after the bootloader info has been read, because that info is
            ' passed to the erase call.
            returnFlashToolError = eraseFlashMemory()
        Catch ex As Exception
            returnFlashToolError = enFlashToolErrors.GENERAL_ERROR
        End Try
        System.Windows.Forms.Application.DoEvents()
        Dim dtStopFlashErase As DateTime = DateTime.Now

        If returnFlashToolError <> enFlashToolErrors.OK Then
            disconnect()
            Return returnFlashToolError
        End If

        'Flash Data Pages
        Try
            returnFlashToolError = writeFlashDataPages()
        Catch ex As Exception
            returnFlashToolError = enFlashToolErrors.GENERAL_ERROR
        End Try
        System.Windows.Forms.Application.DoEvents()
        Dim dtStopFlash As DateTime = DateTime.Now

        If returnFlashToolError <> enFlashToolErrors.OK Then
            disconnect()
            Return returnFlashToolError
        End If

        'Erase EEPROM
        Try
            ' The EEPROM is erased after the flash write has succeeded, so a failed write leaves
            ' the EEPROM as it was.
            returnFlashToolError = eraseEEPROMData()
        Catch ex As Exception
            returnFlashToolError = enFlashToolErrors.GENERAL_ERROR
        End Try
        System.Windows.Forms.Application.DoEvents()
        Dim dtStoppEEPROM As DateTime = DateTime.Now

        If returnFlashToolError <> enFlashToolErrors.OK Then
            disconnect()
            Return returnFlashToolError
        End If

        'Send Ready Command
        Try
            returnFlashToolError = sendReady()
        Catch ex As Exception
            returnFlashToolError = enFlashToolErrors.GENERAL_ERROR
        End Try
        System.Windows.Forms.Application.DoEvents()
        Dim dtStopReady As DateTime = DateTime.Now

        ' Only a failed run-application step is followed by a disconnect, as every other
        ' failing step is.
        If returnFlashToolError <> enFlashToolErrors.OK Then
            disconnect()
        End If
        Return returnFlashToolError

    End Function
    Private Function connect() As enFlashToolErrors
        Dim returnFlashToolError As enFlashToolErrors = enFlashToolErrors.OK

        Try
            ' A negative result or an exception both give CB_COMMUNICATION_ERROR; zero or positive
            ' counts as connected.
            If Me.oBootloader.Connect() < 0 Then
                returnFlashToolError = enFlashToolErrors.CB_COMMUNICATION_ERROR
            End If
        Catch ex As Exception
            returnFlashToolError = enFlashToolErrors.CB_COMMUNICATION_ERROR
        End Try

        Return returnFlashToolError
    End Function

    ''' <summary>
    ''' Ignores every exception so it can run on any failure path, including after a connect that
    ''' never succeeded.
    ''' </summary>
    Private Sub disconnect()
        Try
            Me.oBootloader.Disconnect()
        Catch ex As Exception

        End Try
    End Sub
    Private Function readBootloaderData() As enFlashToolErrors
        'create new bootloader info struct
        Dim returnFlashToolError As enFlashToolErrors = enFlashToolErrors.OK
        'clear bootloader info
        Me.oBootloaderInfo = New IBootloader.StructBootloaderInfo
        If Me.oBootloader.GetBootloaderInfo(Me.oBootloaderInfo) < 0 Then
            returnFlashToolError = enFlashToolErrors.BOOTLOADER_CMDBLINF_ERROR
        End If

        Return returnFlashToolError
    End Function
    Private Function eraseFlashMemory() As enFlashToolErrors
        'Default error handling
        Dim returnFlashToolError As enFlashToolErrors = enFlashToolErrors.OK

        ' The second argument is passed as True to the PIC-specific erase, together with the info
        ' read earlier.
        If (CType(Me.oBootloader, PICBootloader).EraseFlashMemory(Me.oBootloaderInfo, True) < 0) Then
            returnFlashToolError = enFlashToolErrors.BOOTLOADER_CMDERASEPAGE_ERROR
        End If

        Return returnFlashToolError
    End Function
    Private Function writeFlashDataPages() As enFlashToolErrors
        Dim returnFlashToolError As enFlashToolErrors = enFlashToolErrors.OK

        ' Writes the image bytes held by the current FlashData object, which may have been
        ' replaced through the FlashData property after construction.
        If CType(Me.oBootloader, PICBootloader).WriteFlashMemory(Me.oBootloaderInfo, Me.FlashData.FlashImageData) < 0 Then
            returnFlashToolError = enFlashToolErrors.BOOTLOADER_CMDWRITEPAGE_ERROR
        End If

        Return returnFlashToolError
    End Function
    Private Function eraseEEPROMData() As enFlashToolErrors
        Dim returnFlashToolError As enFlashToolErrors = enFlashToolErrors.OK

        ' Reports BOOTLOADER_CMDERASEPAGE_ERROR, the same code as the flash erase step.
        If CType(Me.oBootloader, PICBootloader).EraseEEPROM(Me.oBootloaderInfo) < 0 Then
            returnFlashToolError = enFlashToolErrors.BOOTLOADER_CMDERASEPAGE_ERROR
        End If

        Return returnFlashToolError
    End Function
    Private Function sendReady() As enFlashToolErrors
        Dim returnFlashToolError As enFlashToolErrors = enFlashToolErrors.OK

        ' Starting the application is the last step; on success flashFirmware returns OK without
        ' calling disconnect.
        If CType(Me.oBootloader, PICBootloader).RunApplication() < 0 Then
            returnFlashToolError = enFlashToolErrors.BOOTLOADER_CMDREADY_ERROR
        End If

        Return returnFlashToolError

    End Function
    ''' <summary>
    ''' Always reports BOOTLOADER_CMD_NOT_SUPPORTED without contacting the bootloader.
    ''' </summary>
    Friend Function killIDCodes() As enFlashToolErrors Implements IConcreteFlasher.killIDCodes
        Return enFlashToolErrors.BOOTLOADER_CMD_NOT_SUPPORTED
    End Function
#End Region
End Class
