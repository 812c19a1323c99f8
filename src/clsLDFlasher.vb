Imports Garrovik.Global.Bootloader_TalkerDef
Imports Garrovik.Communication
Imports Garrovik.Communication.Communication

''' <summary>
''' Drives one unit's bootloader through the flash sequence. Every write step casts the bootloader
''' to UnknownLDBootloader. A bootloader of another type throws InvalidCastException at the first
''' write, and the callers turn that into GENERAL_ERROR.
''' </summary>
Friend Class clsLDFlasher
        Implements IConcreteFlasher
    Protected oFlashData As clsFlashDataAbstract
    Protected oBootloader As Communication.IBootloader
    Protected oBootloaderInfo As Communication.IBootloader.StructBootloaderInfo
    Protected lstSupportedBootloader As New List(Of Communication.Communication.EnumBootloader)
    ''' <summary>
    ''' 16-byte pattern written over the protection codes. CopyTo in writeIDCodeKillPage needs it to
    ''' fit inside one page, starting at the computed offset.
    ''' </summary>
    Private btarKillIDCodes_LDFirmware() As Byte = {&HFF, 0, &HFF, 0, &HFF, &HFF, &HFF, 0, &HFF, 0, &HFF, 0, &HFF, 0, &HFF, 0}
    ''' <summary>
    ''' Byte address of the first protection code. writeIDCodeKillPage splits it into a page number
    ''' and an offset within that page.
    ''' </summary>
    Private iIDCodesStartAddress_LDFirmware As Integer = &HFFDF
    Friend Sub New(ByVal oLDBootloader As UnknownBootloader, oParsedFlashData As clsFlashDataAbstract)
        oBootloader = oLDBootloader
        oFlashData = oParsedFlashData
        initSupportedBootloader()
    End Sub
    Friend Sub New(ByVal oLDBootloader As UnknownLDBootloader, oParsedFlashData As clsFlashDataAbstract)
        oBootloader = oLDBootloader
        oFlashData = oParsedFlashData
        initSupportedBootloader()
    End Sub

    Friend Sub New(ByVal oLDBootloader As IBootloader, oParsedFlashData As clsFlashDataAbstract)
        oBootloader = oLDBootloader
        oFlashData = oParsedFlashData
        initSupportedBootloader()
    End Sub

    ''' <summary>
    ''' Leaves FlashData Nothing. It must be set through the FlashData property before bootloader
    ''' data is read, because that step writes FlashData.PageSize.
    ''' </summary>
    Friend Sub New(ByVal oLDBootloader As IBootloader)
        oBootloader = oLDBootloader
        initSupportedBootloader()
    End Sub

    ''' <summary>
    ''' Overridable and called from the base constructors. An override therefore runs before the
    ''' derived constructor body and must only touch base fields.
    ''' </summary>
    Protected Overridable Sub initSupportedBootloader()
        lstSupportedBootloader = New List(Of EnumBootloader)

        lstSupportedBootloader.Add(EnumBootloader.LDBL_V1_5_1_S)
        lstSupportedBootloader.Add(EnumBootloader.LDBL_V1_9_1_L171)
        lstSupportedBootloader.Add(EnumBootloader.LDBL_V2_0_1_S)
        lstSupportedBootloader.Add(EnumBootloader.LDBL_V2_1_0_L171)
        lstSupportedBootloader.Add(EnumBootloader.LDBL_V3_0_0)
    End Sub
    
    
    Friend Property FlashData As clsFlashDataAbstract
        Get
            Return oFlashData
        End Get
        Set(value As clsFlashDataAbstract)
            oFlashData = value
        End Set
    End Property

    Protected ReadOnly Property Endian As IBootloader.enEndian
        Get
            Dim endResult As IBootloader.enEndian
            ' Any exception, for example FlashData or its header being Nothing, yields -1 instead
            ' of propagating. A header value matching neither case leaves the default of 0.
            Try
                Dim enFW_Endian As Communication.IBootloader.enEndian = 0

                Select Case FlashData.AppHeaderInfoParser.AppInfoHeader.Endian
                    Case IAppInfoHeader.enEndian.BigEndian
                        enFW_Endian = Communication.IBootloader.enEndian.BigEndian
                    Case IAppInfoHeader.enEndian.LittleEndian
                        enFW_Endian = Communication.IBootloader.enEndian.LittleEndian
                End Select

                endResult = enFW_Endian
            Catch ex As Exception
                endResult = -1
            End Try

            Return endResult
        End Get

    End Property

    Friend ReadOnly Property SupportedBootloader As List(Of Communication.Communication.EnumBootloader) Implements IConcreteFlasher.SupportedBootloader
        Get
            Return lstSupportedBootloader
        End Get
    End Property

    Friend Property Bootloader() As Communication.IBootloader

        Get
            Return oBootloader
        End Get
        Set(ByVal value As Communication.IBootloader)
            Try
                ' Only an UnknownLDBootloader is kept. Any other type throws InvalidCastException
                ' here and the field becomes Nothing, so later calls fail with a null reference.
                oBootloader = CType(value, Communication.UnknownLDBootloader)
            Catch ex As Exception
                oBootloader = Nothing
            End Try

        End Set
    End Property


    Friend Property BootloaderUpdater As Boolean Implements IConcreteFlasher.BootloaderUpdater

    Friend Property MulticastFlashing As Boolean Implements IConcreteFlasher.MulticastFlashing

    Friend Function flashRam() As enCommunicationErrors Implements IConcreteFlasher.flashRam
        Return enCommunicationErrors.BOOTLOADER_CMD_NOT_SUPPORTED
    End Function

    Friend Function flashAlternativeFirmware() As enCommunicationErrors Implements IConcreteFlasher.flashAlternativeFirmware
        Return enCommunicationErrors.BOOTLOADER_CMD_NOT_SUPPORTED
    End Function

    ''' <summary>
    ''' Overwrites the unit's protection codes with a single page write. The page buffer and the
    ''' target page are both sized from the page size that readBootloaderData stores in
    ''' oBootloaderInfo.
    ''' </summary>
    Friend Function killIDCodes() As enCommunicationErrors Implements IConcreteFlasher.killIDCodes
        killIDCodes = enCommunicationErrors.OK

        'LDBL V1.1.0 and LDBL V1.5.1
        connect()

        If killIDCodes <> enCommunicationErrors.OK Then
            'Not connected to a LDBL V1.1.0 or a LDBL V1.5.1
            'Disconnect from device
            disconnect()
            Exit Function
        End If

        'Read Bootloader data - BLINF Command
        Try
            ' Must run before the page write. It fills oBootloaderInfo, whose page size sizes the
            ' buffer and locates the target page.
            killIDCodes = readBootloaderData()
        Catch ex As Exception
            killIDCodes = enCommunicationErrors.GENERAL_ERROR
        End Try
        ' Processes pending window messages so the form stays responsive between blocking steps.
        ' Other UI events can also run at this point.
        Application.DoEvents()

        ' A failed info read stops the kill. FlashData, whose page size the read also sets, is not
        ' needed for it.
        If killIDCodes = enCommunicationErrors.BOOTLOADER_CMDBLINF_ERROR Then
            disconnect()
            Exit Function
        End If

        'Write ID Kill Page
        Try
            killIDCodes = writeIDCodeKillPage()
        Catch ex As Exception
            killIDCodes = enCommunicationErrors.GENERAL_ERROR
        End Try
        Application.DoEvents()

    End Function

    ''' <summary>
    ''' Order matters. Bootloader info fills oBootloaderInfo and FlashData.PageSize, which every
    ''' later write uses. The header is written after the pages, and ready is sent last. A failed
    ''' step disconnects and returns its own error code; exceptions map to GENERAL_ERROR.
    ''' </summary>
    Friend Overridable Function flashFirmware() As enCommunicationErrors Implements IConcreteFlasher.flashFirmware
        Dim T1, T2 As DateTime
        flashFirmware = enCommunicationErrors.OK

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

        Try
            'Read Bootloader data - BLINF Command
            flashFirmware = readBootloaderData()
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
            flashFirmware = writePages()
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
            flashFirmware = writeAppHeader()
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
            flashFirmware = sendReady()
        Catch ex As Exception
            flashFirmware = enCommunicationErrors.GENERAL_ERROR
        End Try
        Application.DoEvents()
        T2 = DateTime.Now
    End Function

    Protected Function connect() As enCommunicationErrors
        connect = enCommunicationErrors.OK

        Try
            ' Any negative return counts as a communication failure; zero and positive values are
            ' success.
            If oBootloader.Connect() < 0 Then
                connect = enCommunicationErrors.CB_COMMUNICATION_ERROR
            End If

        Catch ex As Exception
            connect = enCommunicationErrors.CB_COMMUNICATION_ERROR
        End Try

    End Function

    Protected Sub disconnect()
        Try
            ' Errors here are swallowed so the caller keeps the error code of the step that
            ' failed.
            oBootloader.Disconnect()
        Catch ex As Exception

        End Try
    End Sub

    Protected Function readBootloaderData() As enCommunicationErrors
        'initialize return value
        readBootloaderData = enCommunicationErrors.OK

        'Initialize array for structure connection
        oBootloaderInfo = New IBootloader.StructBootloaderInfo

        'Read Bootlaoder-data
        If oBootloader.GetBootloaderInfo(oBootloaderInfo) < 0 Then
            ' On a negative return FlashData.PageSize is left unchanged.
            Return enCommunicationErrors.BOOTLOADER_CMDBLINF_ERROR
        End If

        'Read Bootlaoder-data - successfully
        'Read used pagesize

        FlashData.PageSize = CType(oBootloaderInfo.SpecificBootloaderInfo, UnknownLDBootloader.SLDBootloaderInfo).PageSize

    End Function

    ''' <summary>
    ''' Same as the overload above, with iTimeout passed through to GetBootloaderInfo.
    ''' </summary>
    Protected Function readBootloaderData(ByVal iTimeout As Integer) As enCommunicationErrors
        'initialize return value
        readBootloaderData = enCommunicationErrors.OK

        'Initialize array for structure connection
        oBootloaderInfo = New IBootloader.StructBootloaderInfo

        'Read Bootlaoder-data
        If oBootloader.GetBootloaderInfo(oBootloaderInfo, iTimeout) < 0 Then
            Return enCommunicationErrors.BOOTLOADER_CMDBLINF_ERROR
        End If

        'Read Bootlaoder-data - successfully
        'Read used pagesize

        FlashData.PageSize = CType(oBootloaderInfo.SpecificBootloaderInfo, UnknownLDBootloader.SLDBootloaderInfo).PageSize

    End Function

    Protected Function writeIDCodeKillPage() As enCommunicationErrors
        'initialize return value
        writeIDCodeKillPage = enCommunicationErrors.OK

        Dim bl As UnknownLDBootloader = DirectCast(oBootloader, UnknownLDBootloader)

        'Initialize write address
        Dim iPageNumber, iPageOffset As Integer, c As Integer

        'Initialize Byte-Array for Data to write
        Dim bData(CType(oBootloaderInfo.SpecificBootloaderInfo, UnknownLDBootloader.SLDBootloaderInfo).PageSize - 1) As Byte
        ' Example with PageSize 256: &HFFDF = 65503, so the page is 65503 \ 256 = 255 and the
        ' offset is 65503 Mod 256 = 223. The 16 codes then fill bytes 223 to 238. A page size of 0
        ' throws DivideByZeroException here.
        iPageNumber = iIDCodesStartAddress_LDFirmware \ CType(oBootloaderInfo.SpecificBootloaderInfo, UnknownLDBootloader.SLDBootloaderInfo).PageSize
        iPageOffset = iIDCodesStartAddress_LDFirmware Mod CType(oBootloaderInfo.SpecificBootloaderInfo, UnknownLDBootloader.SLDBootloaderInfo).PageSize

        ' Every byte of the page other than the 16 codes is written as &HFF.
        For c = 0 To bData.Length - 1
            bData(c) = &HFF
        Next
        ' Throws ArgumentException when iPageOffset + 16 exceeds the page size. For example, PageSize
        ' 32 gives iPageOffset 31, which needs 47 bytes.
        btarKillIDCodes_LDFirmware.CopyTo(bData, iPageOffset)

        'Write ID-Kill-Page
        If (CType(oBootloader, UnknownLDBootloader).WriteSinglePage(bData, Endian, oBootloaderInfo, iPageNumber) < 0) Then
            Return enCommunicationErrors.BOOTLOADER_CMDWRITEPAGE_ERROR
        End If

    End Function

    Protected Function writeResetVectors() As enCommunicationErrors
        'Write Reset-Vectors
        writeResetVectors = enCommunicationErrors.OK

        If CType(oBootloader, UnknownLDBootloader).WriteResetVector(FlashData.FlashImageData, Endian, FlashData.ResetVector_StartAddressInByteArray, oBootloaderInfo) < 0 Then
            Return enCommunicationErrors.BOOTLOADER_CMDBLWRITERESETV_ERROR
        End If
    End Function

    Protected Overridable Function writeResetVectors(ByVal iTimeout As Integer) As enCommunicationErrors
        'Write Reset-Vectors
        writeResetVectors = enCommunicationErrors.OK

        If CType(oBootloader, UnknownLDBootloader).WriteResetVector(FlashData.FlashImageData, iTimeout, Endian, FlashData.ResetVector_StartAddressInByteArray, oBootloaderInfo) < 0 Then
            Return enCommunicationErrors.BOOTLOADER_CMDBLWRITERESETV_ERROR
        End If
    End Function

    Protected Function writePages() As enCommunicationErrors
        'Write Page  
        writePages = enCommunicationErrors.OK

        ' The length counts both ends: first 0 and last &H3FF give 1024 bytes.
        If CType(oBootloader, UnknownLDBootloader).WritePages(FlashData.FlashImageData, Endian, oBootloaderInfo, FlashData.ResetVector_StartAddressInByteArray, FlashData.ResetVector_DataLength, FlashData.AppHeader_StartAddressInByteArray, FlashData.AppHeader_DataLength, FlashData.ExcludeFlashDataAddressRanges, FlashData.FirstAddressInByteArray4WritePage, FlashData.LastAddressInByteArray - FlashData.FirstAddressInByteArray4WritePage + 1) < 0 Then
            Return enCommunicationErrors.BOOTLOADER_CMDWRITEPAGE_ERROR
        End If

    End Function

    Protected Overridable Function writePages(ByVal iTimeout As Integer) As enCommunicationErrors
        'Write Page  
        writePages = enCommunicationErrors.OK

        If CType(oBootloader, UnknownLDBootloader).WritePages(FlashData.FlashImageData, iTimeout, Endian, oBootloaderInfo, FlashData.ResetVector_StartAddressInByteArray, FlashData.ResetVector_DataLength, FlashData.AppHeader_StartAddressInByteArray, FlashData.AppHeader_DataLength, FlashData.ExcludeFlashDataAddressRanges, FlashData.FirstAddressInByteArray4WritePage, FlashData.LastAddressInByteArray - FlashData.FirstAddressInByteArray4WritePage + 1) < 0 Then
            Return enCommunicationErrors.BOOTLOADER_CMDWRITEPAGE_ERROR
        End If

    End Function

    Protected Function writeAppHeader() As enCommunicationErrors
        'Writes AppInfo-Header
        writeAppHeader = enCommunicationErrors.OK

        If CType(oBootloader, UnknownLDBootloader).WriteAppHeader(FlashData.FlashImageData, Endian, oBootloaderInfo, FlashData.AppHeader_StartAddressInByteArray) < 0 Then
            Return enCommunicationErrors.BOOTLOADER_CMDBLWRITEAPPHDR_ERROR
        End If
    End Function

    Protected Overridable Function writeAppHeader(ByVal iTimeout As Integer) As enCommunicationErrors
        'Writes AppInfo-Header
        writeAppHeader = enCommunicationErrors.OK

        If CType(oBootloader, UnknownLDBootloader).WriteAppHeader(FlashData.FlashImageData, iTimeout, Endian, oBootloaderInfo, FlashData.AppHeader_StartAddressInByteArray) < 0 Then
            Return enCommunicationErrors.BOOTLOADER_CMDBLWRITEAPPHDR_ERROR
        End If
    End Function

    Protected Function sendReady() As enCommunicationErrors

        'Send ready command
        sendReady = enCommunicationErrors.OK

        If CType(oBootloader, UnknownLDBootloader).SendReadyCommand() < 0 Then
            Return enCommunicationErrors.BOOTLOADER_CMDREADY_ERROR
        End If

    End Function

    Protected Function sendReady(ByVal iTimeout As Integer) As enCommunicationErrors

        'Send ready command
        sendReady = enCommunicationErrors.OK

        If CType(oBootloader, UnknownLDBootloader).SendReadyCommand(iTimeout) < 0 Then
            Return enCommunicationErrors.BOOTLOADER_CMDREADY_ERROR
        End If
    End Function

End Class
