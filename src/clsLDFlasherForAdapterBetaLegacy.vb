Imports GarroVik.Communication.Communication


''' <summary>
''' Runs the legacy adapter's flash sequence: read info, write reset vectors, write pages, then send
''' CMDREADY. The write steps cast the bootloader to UnknownLDBootloader, so with any other
''' bootloader type the reset vector step throws InvalidCastException, which is reported as
''' FLASHER_GENERAL_ERROR.
''' </summary>
Friend Class clsLDFlasherForAdapterBetaLegacy : Inherits clsLDFlasher

#Region "Konstanten"
    ''' <summary>
    ''' Flash Page Size (byte)
    ''' </summary>
    Const PAGESIZE As Integer = 1024

    '<----- GarroVik Kernel V2.5 Protocol 1.01 ----->

    ''' <summary>
    ''' GarroVik Kernel V2.5 Protocol 1.01 -> CMDBLINF (500 ms * 3)
    ''' </summary>
    Const BOOTLOADER_COMMAND_TIMEOUT_CMDBLINF As Integer = 1500 '500 * 3


    ''' <summary>
    ''' GarroVik Kernel V2.5 Protocol 1.01 -> CMDBLWRITERESETV
    ''' </summary>
    Const WRITEFLASHPAGE_TIMEOUT_WRITE_RESET_VECTORS_DEFAULT As Integer = 30000

    ''' <summary>
    ''' GarroVik Kernel V2.5 Protocol 1.01 -> CMDBLWRITEPAGE (only normal Data pages)
    ''' </summary>
    Const WRITEFLASHPAGE_TIMEOUT_GENERAL As Integer = 2500

    ''' <summary>
    ''' GarroVik Kernel V3.0 Protocol 1.02 -> CMDREADY
    ''' </summary>
    Const BOOTLOADER_COMMAND_TIMEOUT_COMMAND_READY As Integer = 10000

    ''' <summary>
    ''' GarroVik Kernel V3.0 Protocol 1.02 -> CMDREADY On Error
    ''' </summary>
    Const BOOTLOADER_COMMAND_TIMEOUT_COMMAND_READY_ONERROR As Integer = 6000

#End Region


    Public Sub New(ByVal oLDBootloader As GarroVik.Communication.UnknownBootloader, _
                   ByVal oParsedFlashData As clsFlashDataAbstract)
        MyBase.New(oLDBootloader, oParsedFlashData)
    End Sub

    Public Sub New(ByVal oLDBootloader As GarroVik.Communication.UnknownLDBootloader, _
                   ByVal oParsedFlashData As clsFlashDataAbstract)
        MyBase.New(oLDBootloader, oParsedFlashData)
    End Sub

    Public Sub New(ByVal oLDBootloader As GarroVik.Communication.IBootloader, _
                   ByVal oParsedFlashData As clsFlashDataAbstract)
        MyBase.New(oLDBootloader, oParsedFlashData)
    End Sub

    Public Sub New(ByVal oLDBootloader As GarroVik.Communication.IBootloader)
        MyBase.New(oLDBootloader)
    End Sub


    ''' <summary>
    ''' Only LD_BETA_LEGACY is listed, and the base list is replaced rather than extended.
    ''' </summary>
    Protected Overrides Sub initSupportedBootloader()
        lstSupportedBootloader = New List(Of EnumBootloader)
        lstSupportedBootloader.Add(EnumBootloader.LD_BETA_LEGACY)
    End Sub


    ''' <summary>
    ''' Each step runs only if the previous one returned OK. A failure disconnects and returns that
    ''' step's code, and an exception inside a step becomes FLASHER_GENERAL_ERROR instead of
    ''' escaping. DoEvents between the blocking device calls keeps the Windows Forms message loop
    ''' running.
    ''' </summary>
    Friend Overrides Function flashFirmware() As enCommunicationErrors
        Dim tStart As DateTime = Nothing

        Dim mEnmRetVal As enCommunicationErrors = enCommunicationErrors.OK
        tStart = DateTime.Now

        Call Me.connect()
        System.Windows.Forms.Application.DoEvents()

        tStart = DateTime.Now

        '<----- GarroVik Kernel V2.5 Protocol 1.01 ----->
        'ReadBootloaderData
        If mEnmRetVal <> enCommunicationErrors.OK Then
            Me.disconnect()
            flashFirmware = mEnmRetVal
            Exit Function
        Else
            Try
                ' CMDBLINF gets 1500 ms, which is 3 × 500 ms. The page size is then forced to 1024
                ' bytes, so all later page math in this run uses PAGESIZE.
                mEnmRetVal = readBootloaderData(BOOTLOADER_COMMAND_TIMEOUT_CMDBLINF)
                flashData.PageSize = PAGESIZE
            Catch ex As Exception
                mEnmRetVal = enCommunicationErrors.FLASHER_GENERAL_ERROR
            End Try
        End If
        System.Windows.Forms.Application.DoEvents()

        tStart = DateTime.Now

        '<----- GarroVik Kernel V2.5 Protocol 1.01 ----->
        'WriteResetVectors
        If mEnmRetVal <> enCommunicationErrors.OK Then
            Me.disconnect()
            flashFirmware = mEnmRetVal
            Exit Function
        Else
            Try
                ' MaxDataSize is set to the page size before the first write command. The reset
                ' vector write gets 30000 ms, and the page write gets 2500 ms.
                oBootloader.MaxDataSize = PAGESIZE
                mEnmRetVal = WriteResetVectors(WRITEFLASHPAGE_TIMEOUT_WRITE_RESET_VECTORS_DEFAULT)
            Catch ex As Exception
                mEnmRetVal = enCommunicationErrors.FLASHER_GENERAL_ERROR
            End Try
        End If
        System.Windows.Forms.Application.DoEvents()

        tStart = DateTime.Now

        '<----- GarroVik Kernel V2.5 Protocol 1.01 ----->
        'WritePages
        If mEnmRetVal <> enCommunicationErrors.OK Then
            Disconnect()
            flashFirmware = mEnmRetVal
            Exit Function
        Else
            Try
                mEnmRetVal = writePages(WRITEFLASHPAGE_TIMEOUT_GENERAL)
            Catch ex As Exception
                mEnmRetVal = enCommunicationErrors.FLASHER_GENERAL_ERROR
            End Try
        End If
        System.Windows.Forms.Application.DoEvents()

        tStart = DateTime.Now

        '<----- GarroVik Kernel V2.5 Protocol 1.01 ----->
        'WriteAppHeader
        If mEnmRetVal <> enCommunicationErrors.OK Then
            Disconnect()
            flashFirmware = mEnmRetVal
            Exit Function
        Else
            System.Windows.Forms.Application.DoEvents()
            tStart = DateTime.Now
            If mEnmRetVal <> enCommunicationErrors.OK Then
                Disconnect()
                flashFirmware = mEnmRetVal
                Exit Function
            End If
        End If



        'Send CMDREADY
        Try
            '<----- GarroVik Kernel V3.0 Protocol 1.02 ----->
            mEnmRetVal = sendReady(BOOTLOADER_COMMAND_TIMEOUT_COMMAND_READY)
            'Add a wait time after CMDREADY if an error flag is set
            If mEnmRetVal <> enCommunicationErrors.OK Then
                ' A failed CMDREADY is not reported. The code is reset to OK and the thread sleeps
                ' 6000 ms, so the run still ends with OK unless sendReady throws.
                mEnmRetVal = enCommunicationErrors.OK
                Threading.Thread.Sleep(BOOTLOADER_COMMAND_TIMEOUT_COMMAND_READY_ONERROR)
            End If
        Catch ex As Exception
            mEnmRetVal = enCommunicationErrors.FLASHER_GENERAL_ERROR
        End Try
        System.Windows.Forms.Application.DoEvents()

        tStart = DateTime.Now

        flashFirmware = mEnmRetVal
    End Function

    ''' <summary>
    ''' Any IsError result maps to BOOTLOADER_CMDBLWRITERESETV_ERROR. The reset vector offset and
    ''' PageSize come from FlashData, so PageSize must already be set.
    ''' </summary>
    Protected Overrides Function writeResetVectors(iTimeout As Integer) As enCommunicationErrors

        Dim mEnmRetVal As enCommunicationErrors = enCommunicationErrors.OK

        ''Kompatibel für alle 16Bit und 32Bit Datentypen(ECUs)
        If (CType(oBootloader, GarroVik.Communication.UnknownLDBootloader) _
            .WriteResetVector(FlashData.FlashImageData, _
                                             iTimeout, _
                                             Endian, _
                                             FlashData.ResetVector_StartAddressInByteArray, _
                                             FlashData.PageSize _
                                            ) _
            .IsError) Then
            mEnmRetVal = enCommunicationErrors.BOOTLOADER_CMDBLWRITERESETV_ERROR
        End If

        WriteResetVectors = mEnmRetVal

    End Function

    Protected Overrides Function writePages(iTimeout As Integer) As enCommunicationErrors

        Dim mEnmRetVal As enCommunicationErrors = enCommunicationErrors.OK

        ' The length argument counts both ends: first 0x0400 and last 0x7FFF give 0x7C00 = 31744
        ' bytes.
        If CType(oBootloader, GarroVik.Communication.UnknownLDBootloader) _
            .WritePages(FlashData.FlashImageData, _
                                iTimeout, _
                                Endian, _
                                FlashData.PageSize, _
                                FlashData.ResetVector_StartAddressInByteArray, _
                                FlashData.ResetVector_DataLength, _
                                FlashData.ResetVector_StartAddressInByteArray, _
                                FlashData.ResetVector_DataLength, _
                                FlashData.ExcludeFlashDataAddressRanges, _
                                FlashData.FirstAddressInByteArray4WritePage, _
                                FlashData.LastAddressInByteArray4WritePage - FlashData.FirstAddressInByteArray4WritePage + 1, _
                                -1) _
            .IsError Then

            mEnmRetVal = enCommunicationErrors.BOOTLOADER_CMDWRITEPAGE_ERROR
        End If

        WritePages = mEnmRetVal

    End Function

    ''' <summary>
    ''' Maps an IsError result to BOOTLOADER_CMDBLWRITEAPPHDR_ERROR.
    ''' </summary>
    Protected Overrides Function writeAppHeader(iTimeout As Integer) As enCommunicationErrors

        Dim mEnmRetVal As enCommunicationErrors = enCommunicationErrors.OK

        If CType(oBootloader, GarroVik.Communication.UnknownLDBootloader) _
            .WriteAppHeader(FlashData.FlashImageData, _
                              iTimeout, _
                              Endian, _
                              FlashData.PageSize, _
                              FlashData.AppHeader_StartAddressInByteArray) _
            .IsError Then
            mEnmRetVal = enCommunicationErrors.BOOTLOADER_CMDBLWRITEAPPHDR_ERROR
        End If
        WriteAppHeader = mEnmRetVal

    End Function

End Class
