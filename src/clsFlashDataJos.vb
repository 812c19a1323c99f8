Imports GarroVik.Communication
Imports GarroVik.Communication.CypressBootloader

''' <summary>
''' Flash data for one image. Unless the image is a bootloader, the write window and the
''' reset-vector and header addresses come from the flash block organization in the app header.
''' </summary>
Public Class clsFlashDataJos : Inherits clsFlashDataAbstract


    ''' <summary>
    ''' Stays Unknown unless a constructor sets it. With Unknown, parseAppHeader returns an
    ''' error as soon as it meets an APPLICATION block.
    ''' </summary>
    Private _FlashImageFormat As clsJosFileParser.EFlashImageFormat = clsJosFileParser.EFlashImageFormat.Unknown
    Private _FlashDataType As clsJosFileParser.EFlashImageType = clsJosFileParser.EFlashImageType.APPLICATION
    Private _CypressFlashImage As System.Collections.Generic.List(Of SCypressDataLine) = Nothing

    ''' <summary>
    ''' These fields are reset to 0 at the start of each parseAppHeader run and stay 0 for block
    ''' types the header does not list.
    ''' </summary>
    Private iResetVector_StartAddress As Integer = 0
    Private iResetVector_EndAddress As Integer = 0
    Private iAppHeader_StartAddress As Integer = 0
    Private iFirstAddressInByteArray4WritePage As Integer = 0
    Private iLastAddressInByteArray4WritePage As Integer = 0


    Friend Sub New(ByVal oSupportedBootloaderType As Communication.Communication.EnumBootloader)
        MyBase.New(oSupportedBootloaderType)
    End Sub
    ''' <summary>
    ''' Konstruktor für Bootloader-Updater
    ''' (Daten befinden sich immer in KeyIdenifier Blöcken bzw. binären Blöcken)
    ''' Der Typ wird auf BOOTLOADER gesetzt, da nur der Bootloader Blöcke als ZIP
    ''' ausgeliefert wird.
    ''' </summary>
    ''' <param name="flashImageData">Bootloader Daten (für App-Header, Key-Id, Master-ECU-ID, Appl.-Software-ID, Checksumme, SW-Versionen)</param>
    ''' <remarks>Konstruktor wird bei der Übergabe von ZIP-Files (Bootloader Updater) verwendet.</remarks>
    Private Sub New(ByVal flashImageData As FlashImageContainerFile.FlashImageData)
        ' Only the first element of FlashImageData is used. Any further entries are ignored.
        Me.New(flashImageData.FlashImageData(0).Type, _
               flashImageData.FlashImageData(0).Format, _
               flashImageData.FlashImageData(0).ImageBinary, _
               flashImageData.FlashImageData(0).AddressStart, _
               flashImageData.FlashImageData(0).AddressEnd, _
               Nothing, _
               flashImageData.AppHeader.AppHeaderParser)
    End Sub

    ''' <summary>
    '''     Konstruktor für Image-Loader.
    ''' </summary>
    ''' <param name="flashImage">
    '''     Image Daten; Startadresse und
    '''     Endadresse SIND BEREITS SUBTRAHIERT! Entweder wurde der Image-Daten Bereich gelesen und danach
    '''     wurden die RESET_VECTOR und APP_META_DATEN wieder in die Image-Daten (vor das Array) eingefügt, oder,
    '''     es sind Encryptete Nettodaten für den BL-Download, die nicht subtrahiert werden müssen.
    ''' </param>
    Friend Sub New(ByVal flashImage As FlashImageContainerFile.FlashImageElement, ByVal appHeaderParser As clsFlashAppHeaderInfoParser)
        ' Start and end are passed as 0. For a valid non-bootloader header, parseAppHeader
        ' later replaces them with the APPLICATION block range.
        Me.New(flashImage.Type, flashImage.Format, flashImage.ImageBinary, 0, 0, Nothing, appHeaderParser)
    End Sub
    ''' <summary>
    '''     Konstruktor für Image-Loader.
    ''' </summary>
    ''' <param name="flashImage">
    '''     Image Daten; Startadresse und
    '''     Endadresse SIND BEREITS SUBTRAHIERT! Entweder wurde der Image-Daten Bereich gelesen und danach
    '''     wurden die RESET_VECTOR und APP_META_DATEN wieder in die Image-Daten (vor das Array) eingefügt, oder,
    '''     es sind Encryptete Nettodaten für den BL-Download, die nicht subtrahiert werden müssen.
    ''' </param>
    Friend Sub New(ByVal flashDataType As clsJosFileParser.EFlashImageType, ByVal flashImageFormat As clsJosFileParser.EFlashImageFormat, ByVal flashImage As Byte(), ByVal appHeaderParser As clsFlashAppHeaderInfoParser)
        Me.New(flashDataType, flashImageFormat, flashImage, 0, 0, Nothing, appHeaderParser)
    End Sub

    ''' <summary>
    ''' Konstruktor für Image-Loader.
    ''' </summary>
    ''' <param name="flashImage">
    ''' Image Daten; Startadresse und Endadresse NICHT subtrahieren, 
    ''' denn es enthält zumindest den RESET_VECTOR und den APPLICATION_META_DATA 
    ''' Bereich!
    ''' </param>
    ''' <param name="iStartAddr">Startadresse der Image Daten</param>
    ''' <param name="iEndAddr">Endadresse der Image Daten (die ersten472 Bytes / Header, ID-Block, Bootloader Software-ID und Reset-Vector werden abgezogen!</param>
    Friend Sub New(ByVal flashDataType As clsJosFileParser.EFlashImageType, ByVal flashImageFormat As clsJosFileParser.EFlashImageFormat, ByVal flashImage As Byte(), ByVal iStartAddr As Integer, ByVal iEndAddr As Integer, ByVal CypressFlashImage As List(Of SCypressDataLine), ByVal appHeaderParser As clsFlashAppHeaderInfoParser)
        ' The base constructor gets no bootloader type here. SupportedBootloader is set
        ' further down from the header parser.
        MyBase.New()
        Me.FlashImageFormat = flashImageFormat
        ' Image bytes and the header parser must be set before parseAppHeader runs. It reads
        ' AppHeaderInfoParser and, for TEA and bootloader images, FlashImageData.Length.
        FlashImageData = flashImage
        AppHeaderInfoParser = appHeaderParser

        ' aufpassen! Flash Image Bereich startet nicht bei STARTADRESSE der Anwendersoftware,
        ' weil der Reset-Vector "ausgetauscht" wird und vorher noch die Basisadresse
        ' des Steuergeräts schreibt.
        FirstStartAddress = iStartAddr ' Startadresse der Hexdatei
        ' These values are provisional. A valid APPLICATION block in the header overwrites
        ' both.
        LastAddress = iEndAddr

        Me.CypressFlashImage = CypressFlashImage


        ' Without a header parser, the data is tied to LD_SECURE_BL.
        If AppHeaderInfoParser Is Nothing Then
            SupportedBootloader = Communication.Communication.EnumBootloader.LD_SECURE_BL
        Else
            SupportedBootloader = AppHeaderInfoParser.SupportedBootloader
        End If

        ' Set before parsing, because IsBootloader decides which branch parseAppHeader takes.
        Me.FlashDataType = flashDataType

        ' The result code is dropped here. An invalid header leaves every derived address at
        ' 0, and IsValid reports it.
        parseAppHeader()
    End Sub

    Friend ReadOnly Property IsValid() As Boolean
        Get
            ' A header with an AppInfoID below 6 counts as invalid, so every address property
            ' below then returns 0.
            Return AppHeaderInfoParser IsNot Nothing AndAlso AppHeaderInfoParser.AppInfoID >= enAPPINFO_ID.Rev6
        End Get
    End Property

    ''' <summary>
    ''' Liefert das Format, in dem das Flash Image
    ''' vorliegt. Also ob als:
    ''' - HEX Daten (aktuell nicht verwendet)
    ''' - TEA Base64 kodierte Daten
    '''   oder als
    ''' - Binary Base64
    ''' - CYPRESS (CYACD Format)
    ''' </summary>
    Private Property FlashImageFormat() As clsJosFileParser.EFlashImageFormat
        Get
            Return _FlashImageFormat
        End Get
        Set(ByVal value As clsJosFileParser.EFlashImageFormat)
            _FlashImageFormat = value
        End Set
    End Property
#Region " Properties of parsed flash image "
    Public Property FlashDataType() As clsJosFileParser.EFlashImageType
        Get
            Return _FlashDataType
        End Get
        Set(ByVal value As clsJosFileParser.EFlashImageType)
            _FlashDataType = value
        End Set
    End Property

    ''' <summary>
    ''' Daten direkt aus der HEX-Datei (um Verfälschungen auszuschließen).
    ''' </summary>
    Public Property CypressFlashImage() As System.Collections.Generic.List(Of SCypressDataLine)
        Get
            Return _CypressFlashImage
        End Get
        Set(ByVal value As System.Collections.Generic.List(Of SCypressDataLine))
            _CypressFlashImage = value
        End Set
    End Property

#End Region

    Public ReadOnly Property ImageFormat() As clsJosFileParser.EFlashImageFormat
        Get
            Return FlashImageFormat
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 whenever IsValid is false, whatever the field holds.
    ''' </summary>
    Protected Friend Overrides ReadOnly Property FirstAddressInByteArray4WritePage() As Integer
        Get
            If IsValid Then
                Return iFirstAddressInByteArray4WritePage
            Else
                Return 0
            End If
        End Get
    End Property

    Protected Friend Overrides ReadOnly Property LastAddressInByteArray4WritePage() As Integer
        Get
            If IsValid Then
                Return iLastAddressInByteArray4WritePage
            Else
                Return 0
            End If
        End Get
    End Property

    Protected Friend Overrides ReadOnly Property AppHeader_StartAddress() As Integer
        Get
            If IsValid Then
                Return iAppHeader_StartAddress
            Else
                Return 0
            End If
        End Get
    End Property

    Protected Friend Overrides ReadOnly Property ResetVector_StartAddress() As Integer
        Get
            If IsValid Then
                Return iResetVector_StartAddress
            Else
                Return 0
            End If
        End Get
    End Property

    Protected Friend Overrides ReadOnly Property ResetVector_EndAddress() As Integer
        Get
            If IsValid Then
                Return iResetVector_EndAddress
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gibt zurück, ob die geladene Software Teil eines Bootloader Updates ist.
    ''' </summary>
    Public ReadOnly Property IsBootloader() As Boolean
        Get
            Return FlashDataType = clsJosFileParser.EFlashImageType.BOOTLOADER
        End Get
    End Property

    ''' <summary>
    ''' Fills the address fields from the header's flash block list. End addresses are one past
    ''' the last byte: base 4096 with size 512 gives end 4608.
    ''' </summary>
    Protected Friend Overrides Function parseAppHeader() As enCommunicationErrors
        ' Fields are cleared first so a second parse never keeps addresses from an earlier
        ' header.
        iResetVector_StartAddress = 0
        iResetVector_EndAddress = 0
        iAppHeader_StartAddress = 0
        iFirstAddressInByteArray4WritePage = 0
        iLastAddressInByteArray4WritePage = 0

        If Me.IsValid Then
            If Not IsBootloader Then
                ' Blocks are taken in list order, and a later block of the same type
                ' overwrites an earlier one. An early Return keeps whatever earlier blocks
                ' already set.
                For Each oFlashBlockOrgType As clsAppInfoHeaderAbstract.SFlashBlockOrganization In AppHeaderInfoParser.AppInfoHeader.FlashBlockOrganization
                    Select Case oFlashBlockOrgType.BlockType
                        Case enFlashBlockType.APPLICATION

                            ' The APPLICATION block replaces the addresses given to the
                            ' constructor.
                            FirstStartAddress = oFlashBlockOrgType.BaseAddress
                            LastAddress = oFlashBlockOrgType.BaseAddress + oFlashBlockOrgType.Size

                            iFirstAddressInByteArray4WritePage = 0
                            iLastAddressInByteArray4WritePage = 0

                            Select Case FlashImageFormat
                                Case clsJosFileParser.EFlashImageFormat.INTELHEX
                                    ' Daten zeilen- / seitenweise aus Datei lesen
                                    iFirstAddressInByteArray4WritePage = FirstStartAddress
                                    iLastAddressInByteArray4WritePage = LastAddress

                                Case clsJosFileParser.EFlashImageFormat.BINARY_BASE64
                                    ' Der Datenpointer wird am Anfang auf 0 gestellt
                                    ' und nach jedem Transfer erhöht.
                                    iFirstAddressInByteArray4WritePage = FirstStartAddress
                                    iLastAddressInByteArray4WritePage = LastAddress

                                ' TEA data is addressed by byte offset in the image array and
                                ' not by flash address, so the window is the whole array from
                                ' 0 to its length.
                                Case clsJosFileParser.EFlashImageFormat.TEA_BASE64
                                    iFirstAddressInByteArray4WritePage = 0
                                    iLastAddressInByteArray4WritePage = FlashImageData.Length

                                Case clsJosFileParser.EFlashImageFormat.CYPRESS
                                    iFirstAddressInByteArray4WritePage = FirstStartAddress
                                    iLastAddressInByteArray4WritePage = LastAddress

                                ' An unknown or unlisted format aborts parsing. Reset-vector
                                ' and header fields from blocks seen earlier keep their
                                ' values.
                                Case clsJosFileParser.EFlashImageFormat.Unknown

                                    Return enCommunicationErrors.FLASHIMAGE_GENERAL_ERROR

                                Case Else
                                    Return enCommunicationErrors.FLASHIMAGE_GENERAL_ERROR

                            End Select

                        Case enFlashBlockType.RESET_VECTOR

                            iResetVector_StartAddress = oFlashBlockOrgType.BaseAddress
                            iResetVector_EndAddress = oFlashBlockOrgType.BaseAddress + oFlashBlockOrgType.Size

                        Case enFlashBlockType.FLASHBLOCKTYPE_HEADER

                            iAppHeader_StartAddress = oFlashBlockOrgType.BaseAddress

                        ' One UNKNOWN block makes the whole header fail, even after valid
                        ' blocks.
                        Case enFlashBlockType.UNKNOWN

                            Return enCommunicationErrors.FLASHIMAGE_GENERAL_ERROR

                        ' Parameter and settings blocks are accepted but not used for any
                        ' address.
                        Case enFlashBlockType.FACTORY_PARAMETER

                        Case enFlashBlockType.USER_PARAMETER

                        Case enFlashBlockType.DEVICE_SETTINGS

                    End Select
                Next

                Return enCommunicationErrors.OK
            Else
                ' Bootloader images are written as the whole byte array. Reset vector and
                ' header start stay 0.
                iFirstAddressInByteArray4WritePage = 0
                iLastAddressInByteArray4WritePage = FlashImageData.Length
            End If
        Else
            Return enCommunicationErrors.FLASHIMAGE_GENERAL_ERROR
        End If
    End Function

    Public Overrides Function ToString() As String
        Dim sReturn As String = "Flash Block: " & FlashDataType.ToString()

        ' Each additional block gets its own line. Blocks whose text is empty are left out.
        If AdditionalDataBlocks IsNot Nothing AndAlso AdditionalDataBlocks.Count > 0 Then
            For Each oFlashDataAbstract As clsFlashDataAbstract In AdditionalDataBlocks
                Dim sAdditionalData As String = oFlashDataAbstract.ToString

                If Not sAdditionalData.Equals(String.Empty) Then
                    sReturn = sReturn & vbCrLf & sAdditionalData & " (Additional Data Block)"
                End If
            Next
        End If

        Return sReturn
    End Function

End Class
