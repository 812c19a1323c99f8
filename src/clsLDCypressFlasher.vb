Imports GarroVik.Communication
Imports GarroVik.Communication.CypressBootloader

''' <summary>
''' Flasher for devices with a Cypress bootloader. CYPRESS_BL is the only entry in
''' SupportedBootloader.
''' </summary>
Public Class clsLDCypressFlasher
    Implements GarroVik.FlashTool.IConcreteFlasher

    Public Sub New(ByVal oLDSecureBootloader As UnknownBootloader, ByVal oParsedFlashData As clsFlashDataAbstract)

        oBootloader = oLDSecureBootloader
        oFlashData = oParsedFlashData
        initSupportedBootloader()
    End Sub
    Public Sub New(ByVal oLDSecureBootloader As IBootloader, ByVal oParsedFlashData As clsFlashDataAbstract)
        oBootloader = oLDSecureBootloader
        oFlashData = oParsedFlashData
        initSupportedBootloader()
    End Sub
    ''' <summary>
    ''' No flash data is set here. FlashData must be assigned before flashFirmware, because
    ''' readBootloaderData and writeImageEncrypted use it directly.
    ''' </summary>
    Public Sub New(ByVal oLDSecureBootloader As IBootloader)
        oBootloader = oLDSecureBootloader
        initSupportedBootloader()
    End Sub
    ''' <summary>
    ''' Called from every constructor. An override can replace the list of supported
    ''' bootloaders.
    ''' </summary>
    Protected Overridable Sub initSupportedBootloader()
        lstSupportedBootloader = New List(Of Communication.Communication.EnumBootloader)
        lstSupportedBootloader.Add(Communication.Communication.EnumBootloader.CYPRESS_BL)
    End Sub


#Region " Properties "

    Protected oFlashData As clsFlashDataAbstract
    Protected oBootloader As IBootloader

    Protected oBootloaderInfo As IBootloader.StructBootloaderInfo

    Protected lstSupportedBootloader As List(Of Communication.Communication.EnumBootloader) = New List(Of Communication.Communication.EnumBootloader)

    ''' <summary>
    ''' Gibt die mittels dieser Schnittstelle flashbaren Daten zurück.
    ''' </summary>
    Public Property FlashData() As clsFlashDataAbstract
        Get
            Return oFlashData
        End Get
        Set(ByVal value As clsFlashDataAbstract)
            oFlashData = value
        End Set
    End Property


    ''' <summary>
    ''' Picks the bytes to flash. Top-level APPLICATION data wins when BootloaderUpdater is off.
    ''' Otherwise the first APPLICATION block in AdditionalDataBlocks is used. Without
    ''' FlashData, the result is an empty array.
    ''' </summary>
    Private ReadOnly Property FlashImageData() As Byte()
        Get
            If FlashData IsNot Nothing Then
                If TypeOf FlashData Is clsFlashDataJos Then
                    ' dann Image Flashing --> bei Bootloader Software Update sind Bootloader-Daten
                    ' in AdditionalData!

                    ' danach sollten aber nur die APPLICATION-Daten direkt in FlashImageData stehen
                    Dim oFlashDataReal As clsFlashDataJos = CType(FlashData, clsFlashDataJos)

                    Select Case oFlashDataReal.FlashDataType
                        Case clsJosFileParser.EFlashImageType.APPLICATION
                            If Not BootloaderUpdater Then
                                Return oFlashDataReal.FlashImageData
                            End If
                    End Select

                    If oFlashDataReal.AdditionalDataBlocks IsNot Nothing Then
                        ' Stays empty when no additional block is APPLICATION data or
                        ' BootloaderUpdater is on.
                        Dim bAdditionalData() As Byte = New Byte() {}

                        For Each oFlashDataAbstract As clsFlashDataAbstract In oFlashDataReal.AdditionalDataBlocks
                            If TypeOf oFlashDataAbstract Is clsFlashDataJos Then
                                Dim oFlashDataJosElement As clsFlashDataJos = CType(oFlashDataAbstract, clsFlashDataJos)

                                Select Case oFlashDataJosElement.FlashDataType
                                    Case clsJosFileParser.EFlashImageType.APPLICATION
                                        If Not BootloaderUpdater Then
                                            bAdditionalData = oFlashDataJosElement.FlashImageData
                                            Exit For
                                        End If
                                End Select
                            End If
                        Next

                        Return bAdditionalData
                    Else
                        ' Without additional blocks, the top-level data is returned whatever
                        ' its type.
                        Return oFlashDataReal.FlashImageData
                    End If


                Else
                    Return FlashData.FlashImageData
                End If

            Else
                Return New Byte() {}
            End If
        End Get
    End Property

    Friend ReadOnly Property SupportedBootloader() As List(Of Communication.Communication.EnumBootloader) Implements IConcreteFlasher.SupportedBootloader
        Get
            Return lstSupportedBootloader
        End Get
    End Property


    Public Property Bootloader() As IBootloader
        Get
            Return oBootloader
        End Get
        Set(ByVal value As IBootloader)
            ' Anything that is not a CypressBootloader makes the cast throw, and the property
            ' then holds Nothing.
            Try
                oBootloader = CType(value, CypressBootloader)
            Catch ex As Exception
                oBootloader = Nothing
            End Try
        End Set
    End Property

    Private _BootloaderUpdater As Boolean = False
    Public Property BootloaderUpdater() As Boolean Implements IConcreteFlasher.BootloaderUpdater
        Get
            Return _BootloaderUpdater
        End Get
        Set(ByVal value As Boolean)
            _BootloaderUpdater = value
        End Set
    End Property

    Private _MulticastFlashing As Boolean = False
    Public Property MulticastFlashing() As Boolean Implements IConcreteFlasher.MulticastFlashing
        Get
            Return _MulticastFlashing
        End Get
        Set(ByVal value As Boolean)
            _MulticastFlashing = value
        End Set
    End Property

#End Region

#Region " Public Functions "

    Public Function killIDCodes() As enCommunicationErrors Implements IConcreteFlasher.killIDCodes
        Return enCommunicationErrors.BOOTLOADER_CMD_NOT_SUPPORTED
    End Function

    ''' <summary>
    ''' Schreibt das Programm in den ROM-Bereich.
    ''' </summary>
    Public Function flashFirmware() As enCommunicationErrors Implements IConcreteFlasher.flashFirmware
        ' Steps run in a fixed order: connect, read page size, transfer, start. The page size
        ' must be known before the transfer. Every failed step disconnects before returning.
        ' After a successful run the connection stays open.
        Dim enReturnValue As enCommunicationErrors = enCommunicationErrors.OK
        Dim lastTime As DateTime = DateTime.Now

        ' verbinden
        enReturnValue = connect()
        ' Lets the Windows Forms message loop run between the blocking bootloader calls.
        Application.DoEvents()
        lastTime = DateTime.Now

        If enReturnValue <> enCommunicationErrors.OK Then
            disconnect()
            Return enReturnValue
        End If

        ' Bootloader-Daten lesen
        Try
            ' Exceptions become FLASHER_GENERAL_ERROR, so callers only ever get a result code.
            ' This also covers casts in readBootloaderData and writeImageEncrypted that fail.
            enReturnValue = readBootloaderData()
        Catch ex As Exception
            enReturnValue = enCommunicationErrors.FLASHER_GENERAL_ERROR
        End Try

        Application.DoEvents()
        lastTime = DateTime.Now

        If enReturnValue <> enCommunicationErrors.OK Then
            disconnect()
            Return enReturnValue
        End If

        Try
            enReturnValue = writeImageEncrypted()
        Catch ex As Exception
            enReturnValue = enCommunicationErrors.FLASHER_GENERAL_ERROR
        End Try

        Application.DoEvents()
        lastTime = DateTime.Now

        If enReturnValue <> enCommunicationErrors.OK Then
            disconnect()
            Return enReturnValue
        End If

        ' Starten
        Try
            ' startApplication sends nothing and always reports OK.
            enReturnValue = startApplication()
        Catch ex As Exception
            enReturnValue = enCommunicationErrors.FLASHER_GENERAL_ERROR
        End Try

        Application.DoEvents()
        lastTime = DateTime.Now

        Return enReturnValue
    End Function

    ''' <summary>
    ''' Schreibt das Programm in den RAM.
    ''' (Darum muss es normalerweise bei einer Flashfreigabe umgeladen werden...)
    ''' </summary>
    ''' <remarks>wird Derzeit beim Freigeben im Flashtool aufgerufen.</remarks>
    Public Function flashRam() As enCommunicationErrors Implements IConcreteFlasher.flashRam
        Return enCommunicationErrors.BOOTLOADER_CMD_NOT_SUPPORTED
    End Function

    ''' <summary>
    ''' Entspricht flashRam, wird aber bei der Erstprogrammierung verwendet!
    ''' </summary>
    Public Function flashAlternativeFirmware() As enCommunicationErrors Implements IConcreteFlasher.flashAlternativeFirmware
        Return enCommunicationErrors.BOOTLOADER_CMD_NOT_SUPPORTED
    End Function

    ''' <summary>
    ''' A reported error and a thrown exception both map to BOOTLOADER_CONNECT_ERROR.
    ''' </summary>
    Protected Function connect() As enCommunicationErrors
        Dim enCommunicationError As enCommunicationErrors = enCommunicationErrors.OK

        ' Bootloader verbinden
        Try
            If oBootloader.Connect().IsError Then
                enCommunicationError = enCommunicationErrors.BOOTLOADER_CONNECT_ERROR
            End If
        Catch ex As Exception
            enCommunicationError = enCommunicationErrors.BOOTLOADER_CONNECT_ERROR
        End Try

        Return enCommunicationError
    End Function

    ''' <summary>
    ''' Exceptions are swallowed so cleanup on an error path cannot replace the error code
    ''' already being returned.
    ''' </summary>
    Protected Sub disconnect()
        ' Bootloader disconnecten
        Try
            oBootloader.Disconnect()
        Catch ex As Exception
        End Try
    End Sub


    Protected Function readBootloaderData() As enCommunicationErrors
        '---------------------------------------------------------------------------
        ' Bootloader Laden
        '---------------------------------------------------------------------------

        Dim enCommunicationError As enCommunicationErrors = enCommunicationErrors.OK

        ' Cleared first so bootloader info from an earlier run is never reused.
        oBootloaderInfo = Nothing

        If oBootloader.GetBootloaderInfo(oBootloaderInfo).IsError Then
            enCommunicationError = enCommunicationErrors.BOOTLOADER_CMDBLINF_ERROR
        Else
            ' Assumes SpecificBootloaderInfo is an SCypressBootloaderInfo. Any other type
            ' throws, and flashFirmware reports that as a general error.
            oFlashData.PageSize = CType(oBootloaderInfo.SpecificBootloaderInfo, SCypressBootloaderInfo).PageSize
        End If

        Return enCommunicationError
    End Function


    Protected Function writeImageEncrypted() As enCommunicationErrors
        Dim enCommunicationError As enCommunicationErrors = enCommunicationErrors.OK
        ' Only clsFlashDataJos can be written. Other flash data types throw here.
        Dim oFlashDataReal As clsFlashDataJos = CType(oFlashData, clsFlashDataJos)

        ' Bootloader updates are refused before any transfer, so nothing is written to the
        ' device.
        If BootloaderUpdater Then
            enCommunicationError = enCommunicationErrors.BOOTLOADER_CMD_NOT_SUPPORTED
        ElseIf CType(oBootloader, CypressBootloader).TransferImage(oFlashDataReal.CypressFlashImage).IsError Then
            enCommunicationError = enCommunicationErrors.BOOTLOADER_CMDWRITEPAGE_ERROR
        End If

        Return enCommunicationError
    End Function


    ''' <summary>
    ''' No start command is sent. The result is always OK.
    ''' </summary>
    Protected Function startApplication() As enCommunicationErrors
        Return enCommunicationErrors.OK
    End Function

#End Region
End Class
