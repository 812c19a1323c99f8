Imports GarroVik.Communication
Imports GarroVik.Communication.Communication

''' <summary>
''' Flasher for the secure bootloader. It reads the page size from the bootloader, then downloads
''' the selected image in one call, either encrypted or plain. killIDCodes, flashRam and
''' flashAlternativeFirmware always return BOOTLOADER_CMD_NOT_SUPPORTED.
''' </summary>
Public Class clsLDSFlasher : Implements IConcreteFlasher

#Region "Members"
    Protected oFlashData As clsFlashDataAbstract
    Protected oBootloader As IBootloader

    Protected oBootloaderInfo As IBootloader.StructBootloaderInfo

    Protected lstSupportedBootloader As New List(Of EnumBootloader)
#End Region

#Region "Properties"

    Public Property FlashData As clsFlashDataAbstract
        Get
            Return oFlashData
        End Get
        Set(ByVal value As clsFlashDataAbstract)
            oFlashData = value
        End Set
    End Property

    ''' <summary>
    ''' Picks the bytes to send. The main block is used when its type matches the mode: APPLICATION
    ''' when BootloaderUpdater is False, BOOTLOADER when it is True. Otherwise the first matching
    ''' additional block wins, and if none matches, an empty array is returned. With no additional
    ''' blocks, the main block's full buffer is returned. Null FlashData gives an empty array.
    ''' </summary>
    Private ReadOnly Property FlashImageData() As Byte()
        Get
            If Me.FlashData IsNot Nothing Then
                If TypeOf FlashData Is clsFlashDataJos Then
                    With CType(FlashData, clsFlashDataJos)
                        Select Case .FlashDataType
                            Case clsJosFileParser.EFlashImageType.APPLICATION
                                ' Flash Image Data : written via Write Page.
                                If Not BootloaderUpdater Then
                                    Select Case .ImageFormat
                                        Case clsJosFileParser.EFlashImageFormat.INTELHEX
                                            Dim iImageDataLen As Integer = .LastAddress - .FirstStartAddress - 1 + 1

                                            Dim bTempArray(iImageDataLen - 1) As Byte
                                            Array.Copy(.FlashImageData, .FirstAddressInByteArray, bTempArray, 0, bTempArray.Length)
                                            Return bTempArray
                                        Case clsJosFileParser.EFlashImageFormat.BINARY_BASE64
                                            Return .FlashImageData
                                        Case Else
                                            Return .FlashImageData
                                    End Select
                                End If

                            Case clsJosFileParser.EFlashImageType.BOOTLOADER
                                ' Flash Image Data : written via CMDBLWRITEPAGE.
                                If BootloaderUpdater Then
                                    Select Case .ImageFormat
                                        Case clsJosFileParser.EFlashImageFormat.INTELHEX
                                            ' Intel HEX bounds count both ends: FirstStartAddress
                                            ' 0x1000 and LastAddress 0x13FF give 1024 bytes. VB
                                            ' array bounds are upper indices, so (len - 1) yields
                                            ' exactly len elements.
                                            Dim iImageDataLen As Integer = .LastAddress - .FirstStartAddress + 1

                                            Dim bTempArray(iImageDataLen - 1) As Byte
                                            Array.Copy(.FlashImageData, .FirstAddressInByteArray, bTempArray, 0, bTempArray.Length)
                                            Return bTempArray
                                        Case clsJosFileParser.EFlashImageFormat.BINARY_BASE64
                                            Return .FlashImageData
                                        Case Else
                                            Return .FlashImageData
                                    End Select
                                End If
                        End Select

                        If Not .AdditionalDataBlocks Is Nothing Then

                            Dim bAdditionalData() As Byte = New Byte(-1) {}

                            For Each oAdditionalBlock As clsFlashDataAbstract In .AdditionalDataBlocks
                                If TypeOf oAdditionalBlock Is clsFlashDataJos Then
                                    With CType(oAdditionalBlock, clsFlashDataJos)
                                        Select Case .FlashDataType
                                            Case clsJosFileParser.EFlashImageType.APPLICATION
                                                ' Flash Image Data : written via Write Page.
                                                If Not BootloaderUpdater Then
                                                    ' An application block is taken whole here, even for
                                                    ' Intel HEX. The bootloader case below instead trims
                                                    ' to the address range.
                                                    bAdditionalData = .FlashImageData
                                                    Exit For
                                                End If

                                            Case clsJosFileParser.EFlashImageType.BOOTLOADER
                                                ' Flash Image Data : written via CMDBLWRITEPAGE.
                                                If BootloaderUpdater Then
                                                    Select Case .ImageFormat
                                                        Case clsJosFileParser.EFlashImageFormat.INTELHEX
                                                            Dim iImageDataLen As Integer = .LastAddress - .FirstStartAddress + 1

                                                            Dim bTempArray(iImageDataLen - 1) As Byte
                                                            Array.Copy(.FlashImageData, .FirstAddressInByteArray, bTempArray, 0, bTempArray.Length)
                                                            bAdditionalData = bTempArray
                                                            Exit For
                                                        Case clsJosFileParser.EFlashImageFormat.BINARY_BASE64
                                                            bAdditionalData = .FlashImageData
                                                            Exit For
                                                        Case Else
                                                            bAdditionalData = .FlashImageData
                                                            Exit For
                                                    End Select
                                                End If
                                        End Select
                                    End With
                                End If
                            Next

                            Return bAdditionalData
                        End If
                    End With
                    Return CType(FlashData, clsFlashDataJos).FlashImageData
                Else
                    ' Rounds the image up to whole pages: 2500 bytes with 1024-byte pages give
                    ' (2500 + 572) / 1024 = 3 pages. An exact multiple still gains a page, so 2048
                    ' bytes give 3. PageSize comes from readBootloaderData, so that step must run
                    ' first.
                    Dim iPages As Integer = CInt((FlashData.FlashImageSize + (FlashData.PageSize - (FlashData.FlashImageSize Mod FlashData.PageSize))) / FlashData.PageSize)    '+ null character
                    ' The array holds one byte more than is copied, so its last byte stays zero.
                    Dim bImageData(iPages * FlashData.PageSize) As Byte
                    Array.Copy(FlashData.FlashImageData, FlashData.FirstAddressInByteArray, bImageData, 0, iPages * FlashData.PageSize)
                    Return bImageData
                End If
            Else
                Return New Byte(-1) {}
            End If
        End Get
    End Property

    ''' <summary>
    ''' Chooses the main or an additional block by the same rules as FlashImageData. Only formats
    ''' other than Intel HEX and Base64 binary count as encrypted. No matching block, null
    ''' FlashData, or data that is not clsFlashDataJos all give False.
    ''' </summary>
    Private ReadOnly Property IsSecure() As Boolean
        Get
            If Me.FlashData IsNot Nothing Then
                If TypeOf FlashData Is clsFlashDataJos Then
                    With CType(FlashData, clsFlashDataJos)
                        Select Case .FlashDataType
                            Case clsJosFileParser.EFlashImageType.APPLICATION
                                ' Flash Image Data : written via Write Page.
                                If Not BootloaderUpdater Then
                                    Return CheckImageTypeForSecure(.ImageFormat)
                                End If

                            Case clsJosFileParser.EFlashImageType.BOOTLOADER
                                ' Flash Image Data : written via CMDBLWRITEPAGE.
                                If BootloaderUpdater Then
                                    Return CheckImageTypeForSecure(.ImageFormat)
                                End If
                        End Select

                        If Not .AdditionalDataBlocks Is Nothing Then
                            For Each oAdditionalBlock As clsFlashDataAbstract In .AdditionalDataBlocks
                                If TypeOf oAdditionalBlock Is clsFlashDataJos Then
                                    With CType(oAdditionalBlock, clsFlashDataJos)
                                        Select Case .FlashDataType
                                            Case clsJosFileParser.EFlashImageType.APPLICATION
                                                ' Flash Image Data : written via Write Page.
                                                If Not BootloaderUpdater Then
                                                    Return CheckImageTypeForSecure(.ImageFormat)
                                                End If

                                            Case clsJosFileParser.EFlashImageType.BOOTLOADER
                                                ' Flash Image Data : written via CMDBLWRITEPAGE.
                                                If BootloaderUpdater Then
                                                    Return CheckImageTypeForSecure(.ImageFormat)
                                                End If
                                        End Select
                                    End With
                                End If
                            Next
                        End If

                        Return False

                    End With
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

    Friend ReadOnly Property SupportedBootloader() As List(Of EnumBootloader) Implements IConcreteFlasher.SupportedBootloader
        Get
            Return Me.lstSupportedBootloader
        End Get
    End Property

    ''' <summary>
    ''' Only an UnknownLDSBootloader is kept; any other value fails the cast and clears the
    ''' bootloader to Nothing. The constructors assign the field directly and skip this check.
    ''' </summary>
    Public Property Bootloader() As IBootloader
        Get
            Return oBootloader
        End Get
        Set(ByVal value As IBootloader)
            Try
                oBootloader = CType(value, GarroVik.Communication.UnknownLDSBootloader)
            Catch ex As Exception
                oBootloader = Nothing
            End Try
        End Set
    End Property

    ''' <summary>
    ''' When True, bootloader images and the bootloader download calls are chosen; otherwise
    ''' application images are used.
    ''' </summary>
    Public Property BootloaderUpdater() As Boolean = False Implements IConcreteFlasher.BootloaderUpdater

    Public Property MulticastFlashing() As Boolean = True Implements IConcreteFlasher.MulticastFlashing

#End Region

#Region "Constructors"

    Public Sub New(ByVal oLDSecureBootloader As GarroVik.Communication.UnknownBootloader, _
                   ByVal oParsedFlashData As clsFlashDataAbstract)

        Me.oBootloader = oLDSecureBootloader
        Me.oFlashData = oParsedFlashData
        initSupportedBootloader()
    End Sub

    Public Sub New(ByVal oLDSecureBootloader As GarroVik.Communication.UnknownLDSBootloader, _
                   ByVal oParsedFlashData As clsFlashDataAbstract)
        Me.oBootloader = oLDSecureBootloader
        Me.oFlashData = oParsedFlashData
        initSupportedBootloader()
    End Sub

    Public Sub New(ByVal oLDSecureBootloader As GarroVik.Communication.IBootloader, _
                   ByVal oParsedFlashData As clsFlashDataAbstract)
        Me.oBootloader = oLDSecureBootloader
        Me.oFlashData = oParsedFlashData
        initSupportedBootloader()
    End Sub

    Public Sub New(ByVal oLDSecureBootloader As GarroVik.Communication.IBootloader)
        Me.oBootloader = oLDSecureBootloader
        initSupportedBootloader()
    End Sub

#End Region

    Protected Overridable Sub initSupportedBootloader()
        lstSupportedBootloader = New List(Of EnumBootloader)
        lstSupportedBootloader.Add(EnumBootloader.LD_IMMO_BOOTLOADER)
    End Sub


    Public Function killIDCodes() As enCommunicationErrors Implements IConcreteFlasher.killIDCodes
        Return enCommunicationErrors.BOOTLOADER_CMD_NOT_SUPPORTED
    End Function

    ''' <summary>
    ''' Steps run in order: read info, download image, start application. Each runs only after OK,
    ''' and a failure disconnects and returns that step's code. Exceptions become
    ''' FLASHER_GENERAL_ERROR.
    ''' </summary>
    Public Function flashFirmware() As enCommunicationErrors Implements IConcreteFlasher.flashFirmware
        Dim tStart As DateTime = Nothing

        Dim mEnmRetVal As enCommunicationErrors = enCommunicationErrors.OK

        tStart = DateTime.Now

        Me.connect()
        System.Windows.Forms.Application.DoEvents()

        tStart = DateTime.Now

        If mEnmRetVal <> enCommunicationErrors.OK Then
            Me.disconnect()
            flashFirmware = mEnmRetVal
            Exit Function
        Else
            Try
                'ReadBootloaderData
                mEnmRetVal = Me.readBootloaderData()
            Catch ex As Exception
                mEnmRetVal = enCommunicationErrors.FLASHER_GENERAL_ERROR
            End Try

            System.Windows.Forms.Application.DoEvents()

            tStart = DateTime.Now

            If mEnmRetVal <> enCommunicationErrors.OK Then
                Me.disconnect()
                flashFirmware = mEnmRetVal
                Exit Function
            Else
                Try
                    'WriteImageEncrypted
                    mEnmRetVal = Me.writeImageEncrypted
                Catch ex As Exception
                    mEnmRetVal = enCommunicationErrors.FLASHER_GENERAL_ERROR
                End Try
            End If
            System.Windows.Forms.Application.DoEvents()

            tStart = DateTime.Now

            If mEnmRetVal <> enCommunicationErrors.OK Then
                Me.disconnect()
                flashFirmware = mEnmRetVal
                Exit Function
            Else
                Try
                    'StartApplication
                    mEnmRetVal = Me.startApplication
                Catch ex As Exception
                    mEnmRetVal = enCommunicationErrors.FLASHER_GENERAL_ERROR
                End Try
            End If

            System.Windows.Forms.Application.DoEvents()

            tStart = DateTime.Now

            flashFirmware = mEnmRetVal
        End If
    End Function

    Public Function flashRam() As enCommunicationErrors Implements IConcreteFlasher.flashRam
        Return enCommunicationErrors.BOOTLOADER_CMD_NOT_SUPPORTED
    End Function

    Public Function flashAlternativeFirmware() As enCommunicationErrors Implements GarroVik.FlashTool.IConcreteFlasher.flashAlternativeFirmware
        Return enCommunicationErrors.BOOTLOADER_CMD_NOT_SUPPORTED
    End Function

    ''' <summary>
    ''' Both an IsError result and an exception map to BOOTLOADER_CONNECT_ERROR, so callers see one
    ''' code for any connect failure.
    ''' </summary>
    Protected Function connect() As enCommunicationErrors
        Dim mEnmRetVal As enCommunicationErrors = enCommunicationErrors.OK
        Try
            If Me.oBootloader.Connect().IsError Then
                mEnmRetVal = enCommunicationErrors.BOOTLOADER_CONNECT_ERROR
            End If
        Catch ex As Exception
            mEnmRetVal = enCommunicationErrors.BOOTLOADER_CONNECT_ERROR
        End Try
        connect = mEnmRetVal
    End Function

    ''' <summary>
    ''' Swallows every exception, so it can be called on any error path, including after a failed
    ''' connect.
    ''' </summary>
    Protected Sub disconnect()
        Try
            Me.oBootloader.Disconnect()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Must run before the download, because it sets FlashData.PageSize, which FlashImageData uses
    ''' to pad data that is not clsFlashDataJos. The specific info must be SXModemBootloaderInfo, or
    ''' the cast throws.
    ''' </summary>
    Protected Function readBootloaderData() As enCommunicationErrors

        Dim mEnmRetVal As enCommunicationErrors = enCommunicationErrors.OK

        oBootloaderInfo = New IBootloader.StructBootloaderInfo
        If (Me.oBootloader.GetBootloaderInfo(oBootloaderInfo).IsError()) Then


            mEnmRetVal = enCommunicationErrors.BOOTLOADER_CMDBLINF_ERROR
        Else
            'Den Wert für die PageSize setzen
            Me.FlashData.PageSize = CType(oBootloaderInfo.SpecificBootloaderInfo, GarroVik.Communication.UnknownLDSBootloader.SXModemBootloaderInfo).PageSize
        End If
        readBootloaderData = mEnmRetVal

    End Function

    ''' <summary>
    ''' Covers encrypted and plain images alike: it picks one of four downloads by IsSecure and
    ''' BootloaderUpdater. Every failure maps to BOOTLOADER_CMDWRITEPAGE_ERROR.
    ''' </summary>
    Protected Function writeImageEncrypted() As enCommunicationErrors


        Dim mEnmRetVal As enCommunicationErrors = enCommunicationErrors.OK

        If Me.IsSecure Then
            If BootloaderUpdater Then
                If CType(oBootloader, GarroVik.Communication.UnknownLDSBootloader).DownloadBootloaderEncrypted(Me.FlashImageData).IsError() Then
                    mEnmRetVal = enCommunicationErrors.BOOTLOADER_CMDWRITEPAGE_ERROR
                End If
            Else
                If CType(oBootloader, GarroVik.Communication.UnknownLDSBootloader).DownloadAppEncrytped(Me.FlashImageData).IsError() Then
                    mEnmRetVal = enCommunicationErrors.BOOTLOADER_CMDWRITEPAGE_ERROR
                End If
            End If
        Else
            If BootloaderUpdater Then
                If CType(oBootloader, GarroVik.Communication.UnknownLDSBootloader).DownloadBootloaderUpdateNonEncrypted(Me.FlashImageData).IsError() Then
                    mEnmRetVal = enCommunicationErrors.BOOTLOADER_CMDWRITEPAGE_ERROR
                End If
            Else
                If CType(oBootloader, GarroVik.Communication.UnknownLDSBootloader).DownloadAppNonEncrypted(Me.FlashImageData).IsError() Then
                    mEnmRetVal = enCommunicationErrors.BOOTLOADER_CMDWRITEPAGE_ERROR
                End If
            End If
        End If

        writeImageEncrypted = mEnmRetVal


    End Function

    ''' <summary>
    ''' Plain download only, with the same image selection and error code as writeImageEncrypted.
    ''' </summary>
    Protected Function writeImageNonEncrypted() As enCommunicationErrors


        Dim mEnmRetVal As enCommunicationErrors = enCommunicationErrors.OK

        If BootloaderUpdater Then
            If CType(oBootloader, GarroVik.Communication.UnknownLDSBootloader).DownloadBootloaderUpdateNonEncrypted(Me.FlashImageData).IsError() Then
                mEnmRetVal = enCommunicationErrors.BOOTLOADER_CMDWRITEPAGE_ERROR
            End If
        Else
            If CType(oBootloader, GarroVik.Communication.UnknownLDSBootloader).DownloadAppNonEncrypted(Me.FlashImageData).IsError() Then
                mEnmRetVal = enCommunicationErrors.BOOTLOADER_CMDWRITEPAGE_ERROR
            End If
        End If

        writeImageNonEncrypted = mEnmRetVal

    End Function


    Protected Function startApplication() As enCommunicationErrors
        Return enCommunicationErrors.OK
    End Function



    ''' <summary>
    ''' Intel HEX and Base64 binary are plain images. Every other format, including values added to
    ''' the enum later, is treated as encrypted.
    ''' </summary>
    Private Function CheckImageTypeForSecure(ByVal enImageFormat As clsJosFileParser.EFlashImageFormat) As Boolean
        Select Case enImageFormat
            Case clsJosFileParser.EFlashImageFormat.INTELHEX
                Return False
            Case clsJosFileParser.EFlashImageFormat.BINARY_BASE64
                Return False
            Case Else
                Return True
        End Select
    End Function

End Class
