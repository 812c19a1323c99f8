' Implements IConcreteFlasher for the four LD4R8CSTM32FM4STM8 bootloader variants. It drives a
' bootloader through two jobs: flashFirmware writes a parsed image, and killIDCodes writes one
' page holding a fixed 16-byte pattern. Both jobs first connect and then call readBootloaderData,
' which fills oBootloaderInfo and copies the device page size into FlashData; every later write
' step depends on that state. Each step returns an enCommunicationErrors value, and any exception
' it throws becomes GENERAL_ERROR. A failing step disconnects and ends the job, and RAM and
' alternative-firmware flashing are reported as unsupported.
Option Explicit On 
Option Strict On

Imports Garrovik.Communication

''' <summary>
''' Verific daca bootloaderul are tipul LD4R8CSTM32FM4STM8.
''' </summary>
Friend Class clsLDFlasher4R8CSTM32FM4STM8
    Implements IConcreteFlasher

    ''' <summary>
    ''' Holds the parsed image and its address layout, and readBootloaderData overwrites its
    ''' PageSize. The single-argument constructor leaves it Nothing: flashFirmware then stops with
    ''' GENERAL_ERROR at the info read, while killIDCodes still reaches its page write.
    ''' </summary>
    Private oFlashData As clsFlashDataAbstract


    Private oBootloader As IBootloader
    ''' <summary>
    ''' readBootloaderData fills this, and every write call receives it or takes its page size from
    ''' it, so the read has to run before any write.
    ''' </summary>
    Private oBootloaderInfo As IBootloader.StructBootloaderInfo
    ''' <summary>
    ''' Every constructor rebuilds this through initSupportedBootloader, and SupportedBootloader
    ''' returns the same list instance, not a copy.
    ''' </summary>
    Private lstSupportedBootloader As New List(Of Communication.Communication.EnumBootloader)
    ''' <summary>
    ''' (15) Mai exist o Id-Code
    ''' </summary>
    ''' <remarks></remarks>
    Private btarKillIDCodes_LDFirmware As Byte() = {&HFF, &H0, &HFF, &H0, &HFF, &HFF, &HFF, &H0, &HFF, &H0, &HFF, &H0, &HFF, &H0, &HFF, &H0}
    ''' <summary>
    ''' byte last 16: offset = h + iIDCodesStartAddress_LDFirmware
    ''' </summary>
    ''' <remarks></remarks>
    Private iIDCodesStartAddress_LDFirmware As Integer = &HFFDF
    ''' <summary>
    ''' Initializes a new instance of the <see cref="clsLDFlasher4R8CSTM32FM4STM8"/> class.
    ''' </summary>
    ''' <param name="oLDBootloader4R8CSTM32FM4STM8">The bootloader.</param>
    ''' <param name="oParsedFlashData">The flash data.</param>
    Friend Sub New(ByVal oLDBootloader4R8CSTM32FM4STM8 As LDBootloader4R8CSTM32FM4STM8, ByVal oParsedFlashData As clsFlashDataAbstract)
        oBootloader = oLDBootloader4R8CSTM32FM4STM8

        oFlashData = oParsedFlashData
        initSupportedBootloader()
    End Sub

    ''' <summary>
    ''' Accepts any IBootloader, but the write steps DirectCast it to LDBootloader4R8CSTM32FM4STM8,
    ''' so another type fails there with GENERAL_ERROR.
    ''' </summary>
    Friend Sub New(ByVal oLDBootloader4R8CSTM32FM4STM8 As IBootloader, ByVal oParsedFlashData As clsFlashDataAbstract)
        oBootloader = oLDBootloader4R8CSTM32FM4STM8

        oFlashData = oParsedFlashData
        initSupportedBootloader()
    End Sub

    ''' <summary>
    ''' Leaves FlashData unset, so it only suits killIDCodes unless the FlashData setter is called
    ''' before flashFirmware.
    ''' </summary>
    Friend Sub New(ByVal oLDBootloader4R8CSTM32FM4STM8 As IBootloader)
        oBootloader = oLDBootloader4R8CSTM32FM4STM8
        initSupportedBootloader()
    End Sub

    ''' <summary>
    ''' Lists the plain, CAN, MODBUS and USB variants of the same bootloader family.
    ''' </summary>
    Private Sub initSupportedBootloader()
        lstSupportedBootloader = New List(Of Communication.Communication.EnumBootloader)
        lstSupportedBootloader.Add(Communication.Communication.EnumBootloader.LD4R8CSTM32FM4STM8)
        lstSupportedBootloader.Add(Communication.Communication.EnumBootloader.LD4R8CSTM32FM4STM8_CAN)
        lstSupportedBootloader.Add(Communication.Communication.EnumBootloader.LD4R8CSTM32FM4STM8_MODBUS)
        lstSupportedBootloader.Add(Communication.Communication.EnumBootloader.LD4R8CSTM32FM4STM8_USB)
    End Sub

    Friend Property FlashData() As clsFlashDataAbstract
        Get
            Return oFlashData
        End Get
        Set(ByVal value As clsFlashDataAbstract)
            oFlashData = value
        End Set
    End Property

    ''' <summary>
    ''' Property returning Endian By AppHeader
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property Endian() As IBootloader.enEndian
        Get
            Try
                ' Maps the app header's endianness to the bootloader enum, and this value goes
                ' into every write call. If reading the header throws, for example because
                ' FlashData is Nothing, the result is enEndian.Error.
                Select Case FlashData.AppHeaderInfoParser.AppInfoHeader.Endian
                    Case IAppInfoHeader.enEndian.BigEndian
                        Return IBootloader.enEndian.BigEndian
                    Case IAppInfoHeader.enEndian.LittleEndian
                        Return IBootloader.enEndian.LittleEndian
                End Select
            Catch ex As Exception
                Return IBootloader.enEndian.Error
            End Try
        End Get
    End Property

    Friend ReadOnly Property SupportedBootloader() As List(Of Communication.Communication.EnumBootloader) Implements IConcreteFlasher.SupportedBootloader
        Get
            Return lstSupportedBootloader
        End Get
    End Property

    Friend Property Bootloader() As IBootloader
        Get
            Return oBootloader
        End Get
        Set(ByVal value As IBootloader)
            Try
                ' A value of any other type leaves the field Nothing instead of raising an error,
                ' and Nothing passes through the cast unchanged.
                oBootloader = DirectCast(value, LDBootloader4R8CSTM32FM4STM8)
            Catch ex As Exception
                oBootloader = Nothing
            End Try
        End Set
    End Property

    Friend Property BootloaderUpdater() As Boolean Implements IConcreteFlasher.BootloaderUpdater

    Friend Property MulticastFlashing() As Boolean Implements IConcreteFlasher.MulticastFlashing

    Friend Function flashRam() As enCommunicationErrors Implements IConcreteFlasher.flashRam
        ' Both operations report BOOTLOADER_CMD_NOT_SUPPORTED without contacting the device.
        Return enCommunicationErrors.BOOTLOADER_CMD_NOT_SUPPORTED
    End Function

    Friend Function flashAlternativeFirmware() As enCommunicationErrors Implements IConcreteFlasher.flashAlternativeFirmware
        Return enCommunicationErrors.BOOTLOADER_CMD_NOT_SUPPORTED
    End Function

    Friend Function killIDCodes() As enCommunicationErrors Implements IConcreteFlasher.killIDCodes
        Dim iCommand As Integer
        Dim iResult As enCommunicationErrors = enCommunicationErrors.OK
        iCommand = 0

        '(1) Connect
        iResult = connect()
        If (iResult <> enCommunicationErrors.OK) Then
            disconnect()
            Return iResult
        End If

        '(2) Bootloader - read info
        Try
            iResult = readBootloaderData() 'fiind ca nu stim daca avem asa ceva in ofdProgramFile.FileName
        Catch ex As Exception
            iResult = enCommunicationErrors.GENERAL_ERROR
        End Try
        Windows.Forms.Application.DoEvents()

        ' A failed info read stops the kill. FlashData, whose page size the read also sets, is not
        ' needed for it.
        If (iResult = enCommunicationErrors.BOOTLOADER_CMDBLINF_ERROR) Then
            disconnect()
            Return iResult
        End If

        '(3) Bootloader Command BLWritePage
        Try
            ' This runs after any read result other than BOOTLOADER_CMDBLINF_ERROR, including
            ' GENERAL_ERROR. It then uses whatever GetBootloaderInfo left in oBootloaderInfo.
            iResult = writeIDCodeKillPage()
        Catch ex As Exception
            iResult = enCommunicationErrors.GENERAL_ERROR
        End Try
        Windows.Forms.Application.DoEvents()

        ' Every path through killIDCodes that gets past a successful connect ends here, and the
        ' result of the write is returned.
        disconnect()

        'Return
        Return iResult

    End Function

    ''' <summary>
    ''' The steps run in a fixed order: connect, read info, reset vectors, pages, app header, ready.
    ''' Each step relies on the page size and bootloader info stored by the read, and the first
    ''' non-OK result is returned after a disconnect.
    ''' </summary>
    Friend Function flashFirmware() As enCommunicationErrors Implements IConcreteFlasher.flashFirmware
        Dim iCommand As Integer
        Dim iResult As enCommunicationErrors = enCommunicationErrors.OK
        iCommand = 0
        Dim tStart As DateTime = DateTime.Now

        '(1) Connect
        iResult = connect()
        Windows.Forms.Application.DoEvents()

        tStart = DateTime.Now

        If (iResult <> enCommunicationErrors.OK) Then
            disconnect()
            Return iResult
        End If

        '(2) Bootloader - read info
        Try
            iResult = readBootloaderData() 'fiind ca nu stim daca avem asa ceva in ofdProgramFile.FileName
        Catch ex As Exception
            iResult = enCommunicationErrors.GENERAL_ERROR
        End Try
        Windows.Forms.Application.DoEvents()

        tStart = DateTime.Now

        If (iResult <> enCommunicationErrors.OK) Then
            disconnect()
            Return iResult
        End If

        '(3) Bootloader Command BLWriteResetVector
        Try
            ' The reset vectors go out before the page data, and writePages receives their byte
            ' range as well.
            iResult = writeResetVectors() 'Only For 8C
        Catch ex As Exception
            iResult = enCommunicationErrors.GENERAL_ERROR
        End Try
        Windows.Forms.Application.DoEvents()

        tStart = DateTime.Now

        If (iResult <> enCommunicationErrors.OK) Then
            disconnect()
            Return iResult
        End If

        '(4) Bootloader Command BLWritePage
        Try
            iResult = writePages()
        Catch ex As Exception
            iResult = enCommunicationErrors.GENERAL_ERROR
        End Try
        Windows.Forms.Application.DoEvents()

        tStart = DateTime.Now

        If (iResult <> enCommunicationErrors.OK) Then
            disconnect()
            Return iResult
        End If

        '(6) Bootloader Command BLWriteAppHeader
        Try
            ' The app header is sent only after every page has been written successfully.
            iResult = writeAppHeader()
        Catch ex As Exception
            iResult = enCommunicationErrors.GENERAL_ERROR
        End Try
        Windows.Forms.Application.DoEvents()

        tStart = DateTime.Now

        If (iResult <> enCommunicationErrors.OK) Then
            disconnect()
            Return iResult
        End If

        '(7) Bootloader Command BLReady
        Try
            iResult = sendReady()
        Catch ex As Exception
            iResult = enCommunicationErrors.GENERAL_ERROR
        End Try
        Windows.Forms.Application.DoEvents()

        tStart = DateTime.Now

        ' On success this returns OK without calling disconnect.
        If (iResult <> enCommunicationErrors.OK) Then
            disconnect()
        End If

        Return iResult
    End Function

    ''' <summary>
    ''' (1) Connect
    ''' </summary>
    ''' <remarks></remarks>
    Private Function connect() As enCommunicationErrors
        Dim iResult As Integer = 0
        Dim eReturn As enCommunicationErrors = enCommunicationErrors.OK

        Try
            ' A negative return from Connect counts as failure, while zero or any positive value
            ' is OK.
            iResult = oBootloader.Connect()
            If (iResult < 0) Then
                eReturn = enCommunicationErrors.CB_COMMUNICATION_ERROR
            End If

        Catch e As Exception
            eReturn = enCommunicationErrors.CB_COMMUNICATION_ERROR
        End Try

        Return eReturn
    End Function

    ''' <summary>
    '''  Disconnect
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub disconnect()
        ' Exceptions are swallowed so this can run on any failure path without replacing the
        ' result the caller returns.
        Try
            oBootloader.Disconnect()
        Catch e As Exception

        End Try
    End Sub
    ''' <summary>
    ''' (*) Read bootloader data
    ''' </summary>
    ''' <remarks></remarks>
    Private Function readBootloaderData() As enCommunicationErrors
        Dim eReturn As enCommunicationErrors = enCommunicationErrors.OK
        oBootloaderInfo = New IBootloader.StructBootloaderInfo

        ' A negative return maps to BOOTLOADER_CMDBLINF_ERROR. On success, SpecificBootloaderInfo
        ' must be an SLDBootloaderInfo or the DirectCast throws, and the caller turns that into
        ' GENERAL_ERROR.
        If (oBootloader.GetBootloaderInfo(oBootloaderInfo) < 0) Then
            eReturn = enCommunicationErrors.BOOTLOADER_CMDBLINF_ERROR
        Else
            'Here we should save the Bootloaderinfo in the FlashData
            FlashData.PageSize = DirectCast(oBootloaderInfo.SpecificBootloaderInfo, LDBootloader4R8CSTM32FM4STM8.SLDBootloaderInfo).PageSize()
        End If

        Return eReturn
    End Function
    ''' <summary>
    ''' Fills the last page with a 'KillIDCode' page.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function writeIDCodeKillPage() As enCommunicationErrors
        Dim iResult As enCommunicationErrors = enCommunicationErrors.OK
        Dim btarFlash As Byte()

        ' Single-page writes exist only on the concrete bootloader type, so a bootloader of
        ' another type throws here.
        Dim oMyBootloader As LDBootloader4R8CSTM32FM4STM8 = DirectCast(oBootloader, LDBootloader4R8CSTM32FM4STM8)
        ' An upper bound of PageSize - 1 makes the buffer exactly one page long.
        ReDim btarFlash(DirectCast(oBootloaderInfo.SpecificBootloaderInfo, LDBootloader4R8CSTM32FM4STM8.SLDBootloaderInfo).PageSize - 1)
        'fill last page with valid data
        'call BlWritePage Fcn 
        Dim iPageNumber As Integer
        Dim iPageOffset As Integer
        Dim x As Integer

        '=== Define flash image/data ===
        iPageNumber = iIDCodesStartAddress_LDFirmware \ DirectCast(oBootloaderInfo.SpecificBootloaderInfo, LDBootloader4R8CSTM32FM4STM8.SLDBootloaderInfo).PageSize
        iPageOffset = iIDCodesStartAddress_LDFirmware Mod DirectCast(oBootloaderInfo.SpecificBootloaderInfo, LDBootloader4R8CSTM32FM4STM8.SLDBootloaderInfo).PageSize


        ' Every byte of the page outside the 16-byte pattern is written as 0xFF.
        For x = 0 To btarFlash.Length - 1
            btarFlash(x) = &HFF
        Next
        ' CopyTo throws if the offset plus 16 exceeds the page size. killIDCodes then reports
        ' GENERAL_ERROR.
        btarKillIDCodes_LDFirmware.CopyTo(btarFlash, iPageOffset)

        '=== Write Page ===
        If (oMyBootloader.WriteSinglePage(btarFlash, Endian, oBootloaderInfo, iPageNumber) < 0) Then
            ' Only this page is written, and a negative return from WriteSinglePage maps to
            ' BOOTLOADER_CMDWRITEPAGE_ERROR.
            iResult = enCommunicationErrors.BOOTLOADER_CMDWRITEPAGE_ERROR
        End If
        Return iResult
    End Function

    ''' <summary>
    ''' (2) Bootloader Command BLWriteResetVector
    ''' </summary>
    ''' <remarks></remarks>
    Private Function writeResetVectors() As enCommunicationErrors
        Dim eReturn As enCommunicationErrors = enCommunicationErrors.OK
        ' The call receives the whole image and the index of the reset vectors within it, so the
        ' image must already hold them at that index.
        If (DirectCast(oBootloader, LDBootloader4R8CSTM32FM4STM8).WriteResetVector(FlashData.FlashImageData, Endian,
                                           FlashData.ResetVector_StartAddressInByteArray, oBootloaderInfo) < 0) Then

            eReturn = enCommunicationErrors.BOOTLOADER_CMDBLWRITERESETV_ERROR
        End If
        Return eReturn
    End Function

    ''' <summary>
    ''' (3) Bootloader Command WritePage
    ''' </summary>
    ''' <remarks></remarks>
    Private Function writePages() As enCommunicationErrors
        Dim eReturn As enCommunicationErrors = enCommunicationErrors.OK

        ' The last argument is an inclusive byte count: for example, first index 0x100 and last
        ' index 0x1FF give 0x1FF - 0x100 + 1 = 256 bytes. The reset-vector, app-header and exclude
        ' ranges are passed along with the image.
        If DirectCast(oBootloader, LDBootloader4R8CSTM32FM4STM8).WritePages(FlashData.FlashImageData, Endian,
                                    oBootloaderInfo, FlashData.ResetVector_StartAddressInByteArray,
                                    FlashData.ResetVector_DataLength, FlashData.AppHeader_StartAddressInByteArray,
                                    FlashData.AppHeader_DataLength, FlashData.ExcludeFlashDataAddressRanges,
                                    FlashData.FirstAddressInByteArray4WritePage, FlashData.LastAddressInByteArray - FlashData.FirstAddressInByteArray4WritePage + 1) < 0 Then

            eReturn = enCommunicationErrors.BOOTLOADER_CMDWRITEPAGE_ERROR
        End If
        Return eReturn
    End Function

    ''' <summary>
    ''' (3) Bootloader Command BLWriteAppHeader
    ''' </summary>
    ''' <remarks></remarks>
    Private Function writeAppHeader() As enCommunicationErrors
        Dim eReturn As enCommunicationErrors = enCommunicationErrors.OK
        ' The header is read from the same image at AppHeader_StartAddressInByteArray, so it goes
        ' out exactly as it is stored in the parsed file.
        If DirectCast(oBootloader, LDBootloader4R8CSTM32FM4STM8).WriteAppHeader(FlashData.FlashImageData, Endian,
                                        oBootloaderInfo, FlashData.AppHeader_StartAddressInByteArray) < 0 Then

            eReturn = enCommunicationErrors.BOOTLOADER_CMDBLWRITEAPPHDR_ERROR
        End If
        Return eReturn
    End Function

    ''' <summary>
    ''' (1) Bootloader Command Ready
    ''' </summary>
    ''' <remarks></remarks>
    Private Function sendReady() As enCommunicationErrors
        Dim eReturn As enCommunicationErrors = enCommunicationErrors.OK

        ' A negative return maps to BOOTLOADER_CMDREADY_ERROR, which is the last check before
        ' flashFirmware returns.
        If (DirectCast(oBootloader, LDBootloader4R8CSTM32FM4STM8).SendReadyCommand < 0) Then
            eReturn = enCommunicationErrors.BOOTLOADER_CMDREADY_ERROR
        End If
        Return eReturn
    End Function

End Class
