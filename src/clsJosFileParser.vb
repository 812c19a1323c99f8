' Loads and saves an XML flash container file and turns its images into flash data for
' programming. clsJosFileParser reads the text through ParseRawXML into a FlashImageContainerFile.
' It then wraps the first image as FlashData and chains every later image into
' FlashData.AdditionalDataBlocks, where BootloaderOnly and ToString read them. The nested
' AppHeader and FlashImageElement classes decode their raw text when it is assigned, choosing the
' decoder from Format. For that reason Format must be set before the raw text. The shared
' Load/Save/Build/Parse helpers convert between the container object and its XML form, and they
' report failure as False instead of throwing.
Imports GarroVik.Communication
Imports System.Text
Imports System.IO
Imports System.Runtime.Serialization

''' <summary>
''' Parser class for proprietary *.Jos file, which hold either an APP only Intel Hex file or an APP+OS+EEprom Intel Hex file.
''' </summary>
''' <remarks></remarks>
Public Class clsJosFileParser
    Implements IHexFileParser

    ''' <summary>
    ''' Replaced on every readHexFile/readHexData call. ParseRawXML then swaps in the deserialized
    ''' instance through its ByRef parameter. AppInfoHeader reads only this field's first
    ''' FlashImageList entry.
    ''' </summary>
    Private flashImageContainerFile As FlashImageContainerFile

    ''' <summary>
    ''' Set only by readHexFile, and only after readHexData returns OK. Calling readHexData directly
    ''' keeps whatever path was stored before.
    ''' </summary>
    Protected Property FilePath As String = "" Implements IHexFileParser.FilePath

    Public ReadOnly Property FlashContainerFile As FlashImageContainerFile
        Get
            Return flashImageContainerFile
        End Get
    End Property

    ''' <summary>
    ''' Never returns Nothing and never throws. A missing container, an empty or Nothing
    ''' FlashImageList (whose index error is caught), or a header without a parser all fall back to
    ''' clsAppInfoHeaderRevNotSupported.
    ''' </summary>
    Public ReadOnly Property AppInfoHeader As IAppInfoHeader Implements IHexFileParser.AppInfoHeader
        Get
            Try
                If flashImageContainerFile IsNot Nothing Then
                    ' The parser is Nothing when the header's Format was TEA_BASE64, CYPRESS or
                    ' unrecognised, because the AppHeaderRAW setter attaches a parser only for
                    ' BINARY_BASE64 and INTELHEX.
                    If flashImageContainerFile.FlashImageList(0).AppHeader Is Nothing OrElse flashImageContainerFile.FlashImageList(0).AppHeader.AppHeaderParser Is Nothing Then
                        Return New clsAppInfoHeaderRevNotSupported
                    Else
                        Return flashImageContainerFile.FlashImageList(0).AppHeader.AppHeaderParser.AppInfoHeader
                    End If
                Else
                    Return New clsAppInfoHeaderRevNotSupported
                End If
            Catch ex As Exception
                Return New clsAppInfoHeaderRevNotSupported
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Built by readHexData from the first image element. Any further elements hang off its
    ''' AdditionalDataBlocks.
    ''' </summary>
    Public Property FlashData As clsFlashDataAbstract Implements IHexFileParser.FlashData

    ''' <summary>
    ''' Gets whether this file should only be used for bootloader flashing.
    ''' </summary>
    Public ReadOnly Property BootloaderOnly As Boolean
        Get
            ' Example: a main block flagged as bootloader plus one additional block not flagged
            ' gives False. A main block and all additional blocks flagged gives True.
            Dim flashDataJos = TryCast(Me.FlashData, clsFlashDataJos)

            ' Can't determine, as FlashData is null. We just assume, data can be flashed here
            If flashDataJos Is Nothing Then
                Return False
            End If

            ' Scenario: JosFile doesn't contain any Bootloader data. We should not determine, that J2.0 is used. It has only data, which could be used for J1.1.
            ' Show the same flow for older files. We can't check the input for this J1.1 file then.
            If Not flashDataJos.IsBootloader Then
                Return False
            End If

            ' Scenario: J2.0 file can be used for J1.1 and J2.0. Check both parts, if any J2.0 data is part of it. If so, we output accordingly.
            If flashDataJos.AdditionalDataBlocks IsNot Nothing Then
                ' Additional blocks that are not clsFlashDataJos are skipped by the TryCast, so
                ' they never make the result False.
                For Each element In flashDataJos.AdditionalDataBlocks
                    Dim flashDataJosInner = TryCast(element, clsFlashDataJos)
                    If flashDataJosInner IsNot Nothing AndAlso flashDataJosInner.IsBootloader = False Then
                        Return False
                    End If
                Next
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Parser method for input hex file string data.
    ''' </summary>
    ''' <param name="strHexData"></param>
    ''' <returns></returns>
    ''' <remarks>Interface method from IHexfileParser</remarks>
    Public Function readHexData(ByVal strHexData As String) As enCommunicationErrors Implements IHexFileParser.readHexData
        Return readHexData(strHexData, False)
    End Function

    ''' <summary>
    ''' Parser method for input hex file string data.
    ''' </summary>
    ''' <param name="strHexData"></param>
    ''' <param name="bIgnoreAppHeaderCheck">ignore any hex file content verification</param>
    ''' <returns></returns>
    ''' <remarks>Interface method from IHexfileParser</remarks>
    Public Function readHexData(ByVal strHexData As String, ByVal bIgnoreAppHeaderCheck As Boolean) As enCommunicationErrors Implements IHexFileParser.readHexData
        ' Starts as OK and becomes FLASHIMAGE_PARSING_ERROR only when deserialization fails or an
        ' exception is caught. An empty image makes the method return early with that error
        ' instead.
        Dim Result As New enCommunicationErrors

        Result = enCommunicationErrors.OK

        Try
            ' The fresh container is passed ByRef to ParseRawXML, which replaces it with the
            ' deserialized object when XML parsing succeeds.
            flashImageContainerFile = New FlashImageContainerFile()

            If ParseRawXML(strHexData, flashImageContainerFile) Then
                ' Flips after the first image, not after the first data block. Example: blocks [A:
                ' img1, img2] and [B: img3] give FlashData = img1 and AdditionalDataBlocks = img2,
                ' img3, each carrying its own block's header parser.
                Dim bFirstDataBlock = True
                For Each flashImageDataBlock In flashImageContainerFile.FlashImageList
                    For Each flashImage In flashImageDataBlock.FlashImageData
                        ' An element is accepted when it has decoded bytes, or, for the CYPRESS
                        ' format, a non-empty line list. INTELHEX or base64 images that decoded to
                        ' nothing are rejected.
                        If flashImage.ImageBinary Is Nothing OrElse flashImage.ImageBinary.Length <= 0 Then
                            If flashImage.CypressFlashImage Is Nothing Or flashImage.CypressFlashImage.Count = 0 Then
                                ' Returning here leaves FlashData as far as it was built. If the
                                ' first image is rejected, FlashData still holds the previous
                                ' file's data.
                                Return enCommunicationErrors.FLASHIMAGE_PARSING_ERROR
                            End If
                        End If
                        If bFirstDataBlock Then
                            ' The null-conditional operator passes Nothing as the header parser
                            ' when the block has no AppHeader element.
                            FlashData = New clsFlashDataJos(flashImage.Type, flashImage.Format, flashImage.ImageBinary, flashImage.AddressStart, flashImage.AddressEnd, flashImage.CypressFlashImage, flashImageDataBlock.AppHeader?.AppHeaderParser)
                            bFirstDataBlock = False
                        Else
                            FlashData.AdditionalDataBlocks.Add(New clsFlashDataJos(flashImage.Type, flashImage.Format, flashImage.ImageBinary, flashImage.AddressStart, flashImage.AddressEnd, flashImage.CypressFlashImage, flashImageDataBlock.AppHeader?.AppHeaderParser))
                        End If
                    Next
                Next
            Else
                ' Deserialization failed, and FlashData is left untouched.
                Result = enCommunicationErrors.FLASHIMAGE_PARSING_ERROR
            End If

        Catch ex As Exception
            Result = enCommunicationErrors.FLASHIMAGE_PARSING_ERROR
        End Try

        Return Result
    End Function


    ''' <summary>
    ''' Parser method for the hex file contentification.
    ''' </summary>
    ''' <param name="strPath"></param>
    ''' <param name="bIgnoreAppHeaderCheck">ignore any hex file content verification</param>
    ''' <returns></returns>
    ''' <remarks>Interface method from IHexfileParser</remarks>
    Public Function readHexFile(ByVal strPath As String, ByVal bIgnoreAppHeaderCheck As Boolean) As enCommunicationErrors Implements IHexFileParser.readHexFile
        Dim Result As New enCommunicationErrors

        Result = enCommunicationErrors.OK

        Try
            ' readHexData creates and replaces the container again. Any exception from reading the
            ' file, such as a missing path, is turned into FLASHIMAGE_PARSING_ERROR below.
            flashImageContainerFile = New FlashImageContainerFile()

            ' The file's text goes through readHexData, which fills the container and builds
            ' FlashData. FilePath changes only on success.
            Result = readHexData(File.ReadAllText(strPath), bIgnoreAppHeaderCheck)
            If Result = enCommunicationErrors.OK Then
                FilePath = strPath
            End If

        Catch ex As Exception
            Result = enCommunicationErrors.FLASHIMAGE_PARSING_ERROR
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Parser method for the hex file contentification.
    ''' </summary>
    ''' <param name="strPath"></param>
    ''' <returns></returns>
    ''' <remarks>Interface method from IHexfileParser</remarks>
    Public Function readHexFile(ByVal strPath As String) As enCommunicationErrors Implements IHexFileParser.readHexFile
        ' Same as calling the two-argument overload with header checking enabled (False).
        Return readHexFile(strPath, False)
    End Function


    ''' <summary>
    ''' Parses a string into a FlashImageContainerFile object
    ''' </summary>
    ''' <param name="sFileContent">string that needs to be parsed</param>
    ''' <param name="fileData">resulting FlashImageContainerFile object</param>
    ''' <returns>true if success, false otherwise</returns>
    ''' <remarks>throws exceptions if an error occures</remarks>
    Public Shared Function ParseRawXML(sFileContent As String, ByRef fileData As FlashImageContainerFile) As Boolean
        Try
            ' Any exception inside, including invalid XML or a decode error thrown by a property
            ' setter during deserialization, is swallowed and reported as False. On failure
            ' fileData keeps the value the caller passed in.
            Using reader As New StringReader(sFileContent)
                Dim serializer As System.Xml.Serialization.XmlSerializer
                serializer = New System.Xml.Serialization.XmlSerializer(GetType(FlashImageContainerFile))
                ' Deserialization runs the property setters, so AppHeader and image payloads are
                ' decoded here. The decoders read Format, which is an XML attribute and is read
                ' before the child Image element.
                fileData = serializer.Deserialize(reader)

                reader.Close()
            End Using
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' transforms a FlashimageContainerFile into a string
    ''' </summary>
    ''' <param name="sXML">resulting xml object</param>
    ''' <param name="fileData">FlashImageContainerFile object</param>
    ''' <returns>true if success, false otherwise</returns>
    ''' <remarks>throws exceptions if an error occures</remarks>
    Public Shared Function BuildRawXML(ByRef sXML As String, ByVal fileData As FlashImageContainerFile) As Boolean
        Try
            Dim xmlBuilder As StringBuilder = New StringBuilder()
            ' Because the target is a StringWriter, the XML declaration carries the writer's
            ' UTF-16 encoding, not the UTF-8 that SaveRawFile writes to a stream.
            Using writer As New StringWriter(xmlBuilder)
                Dim serializer As System.Xml.Serialization.XmlSerializer
                serializer = New System.Xml.Serialization.XmlSerializer(GetType(FlashImageContainerFile))
                Dim ns As New System.Xml.Serialization.XmlSerializerNamespaces()
                'No namespace!
                ns.Add("", "")

                ' The empty prefix/namespace pair stops the serializer from adding the xsi and xsd
                ' namespace declarations to the root element.
                serializer.Serialize(writer, fileData, ns)

                writer.Close()
            End Using
            ' sXML is assigned only after serialization succeeds. On failure the caller's string
            ' is left unchanged.
            sXML = xmlBuilder.ToString()
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Loads a file into a FlashimageContainerFile
    ''' </summary>
    ''' <param name="sFilePath"></param>
    ''' <param name="fileData">resulting FlashimageContainerFile</param>
    ''' <returns>true if success, false otherwise</returns>
    ''' <remarks>throws exceptions if an error occures</remarks>
    Public Shared Function LoadRawFile(ByVal sFilePath As String, ByRef fileData As FlashImageContainerFile) As Boolean
        Try
            ' FileMode.Open requires an existing file. A missing file or unreadable XML returns
            ' False, and fileData stays unchanged.
            Using reader As New FileStream(sFilePath, FileMode.Open)
                Dim serializer As System.Xml.Serialization.XmlSerializer
                serializer = New System.Xml.Serialization.XmlSerializer(GetType(FlashImageContainerFile))
                fileData = serializer.Deserialize(reader)

                reader.Close()
            End Using
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Loads a FlashimageContainerFile into a hex file
    ''' </summary>
    ''' <param name="sFilePath"></param>
    ''' <param name="fileData">FlashimageContainerFile to export</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SaveRawFile(ByVal sFilePath As String, ByVal fileData As FlashImageContainerFile) As Boolean
        Try
            ' File.Create truncates an existing file. An exception from serialization leaves a
            ' partly written file and returns False.
            Using writer As FileStream = File.Create(sFilePath)
                Dim serializer As System.Xml.Serialization.XmlSerializer
                serializer = New System.Xml.Serialization.XmlSerializer(GetType(FlashImageContainerFile))
                Dim ns As New System.Xml.Serialization.XmlSerializerNamespaces()
                'No namespace!
                ns.Add("", "")

                serializer.Serialize(writer, fileData, ns)

                writer.Close()
            End Using
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Accumulates all supported device classes in an application file.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getSupportedDeviceClasses() As GarroVik.Communication.Communication.EnumDeviceClass Implements IHexFileParser.getSupportedDeviceClasses
        ' Starts at the enum's zero value, which is returned when FlashData is Nothing or no
        ' product type matches.
        Dim devClass As GarroVik.Communication.Communication.EnumDeviceClass = Nothing
        If FlashData IsNot Nothing Then
            ' AppInfoHeader can be the not-supported fallback object, so this list comes from
            ' whatever that object exposes.
            For Each prodInfoEntry In AppInfoHeader.SupportedProductInfoList
                GarroVik.Communication.ControlBox.SupportedDevices.ForEach(Sub(ByVal sDC As GarroVik.Communication.IControlBox.SDeviceClassification)
                                                                                If prodInfoEntry.ProductType = sDC.InternalProductType Then
                                                                                    ' Bitwise OR accumulates every matching device's
                                                                                    ' class. Example: matches with class values 1 and 4
                                                                                    ' yield 5, and duplicate matches leave the value
                                                                                    ' unchanged.
                                                                                    devClass = devClass Or sDC.DeviceClass
                                                                                End If
                                                                            End Sub)
            Next
        End If

        Return devClass
    End Function

    Public Overrides Function ToString() As String Implements IHexFileParser.ToString
        Dim strTemp As String = ""
        Try
            strTemp &= "File Type:" & vbTab & "Jos Flash Container file" & vbCrLf & vbCrLf
            strTemp &= "File:" & vbTab & Me.FilePath & vbCrLf & vbCrLf
            strTemp &= Me.AppInfoHeader.ToString() & vbCrLf
            ' When FlashData is Nothing this line throws. The handler then appends the fallback
            ' text after the lines already built.
            strTemp &= "FlashData:" & vbCrLf & Me.FlashData.ToString()

        Catch ex As Exception
            strTemp &= "File:" & vbTab & vbTab & Me.FilePath & vbCrLf & vbCrLf
            strTemp &= "No further info available!"
        End Try

        Return strTemp
    End Function

    ''' <summary>
    ''' Several names share one value, so they are aliases. BINARY equals BINARY_BASE64 (2), and
    ''' TEA, ENCRYPTED and ENCRYPTED_BASE64 equal TEA_BASE64 (3). A Select Case on one alias
    ''' therefore also matches the others.
    ''' </summary>
    Public Enum EFlashImageFormat As Integer
        Unknown = 0
        NONE = -1
        INTELHEX = 1
        BINARY_BASE64 = 2
        BINARY = 2
        TEA_BASE64 = 3
        TEA = 3
        ENCRYPTED = 3
        ENCRYPTED_BASE64 = 3
        CYPRESS = 4
    End Enum

    ''' <summary>
    ''' Flag values are powers of two so types can be combined. Example: APPLICATION Or BOOTLOADER =
    ''' 3.
    ''' </summary>
    <Flags()>
    Public Enum EFlashImageType As Integer
        Unknown = 0
        APPLICATION = 1
        BOOTLOADER = 2
        INITSECTION = 4
        FACTORY_PARAM = 8
        GLOBAL_PARAM = 16
    End Enum

End Class



''' <summary>
''' Root of the XML document. It is written as a flashImageContainer element with Version,
''' CreationDate and CreationTime attributes and one FlashImageData child per list entry.
''' </summary>
<Serializable()>
<DataContract(Name:="flashImageContainer", [Namespace]:="")>
<Xml.Serialization.XmlRoot("flashImageContainer")>
Public Class FlashImageContainerFile
    Public Const C_FLASHIMAGECONTAINER_FILE_TAG As String = "flashImageContainer"

    Public Const C_FILE_VERSION As Integer = 1

    Public Const C_FLASHIMAGEDATA_TAG As String = "FlashImageData"
    Public Const C_APPHEADER_TAG As String = "AppHeader"
    Public Const C_IMAGE_TAG As String = "Image"

    ''' <summary>
    ''' Also used by XmlSerializer before it fills the object. The stamped version, date and time
    ''' are therefore overwritten by the file's own attributes when they are present.
    ''' </summary>
    Sub New()
        Version = C_FILE_VERSION
        ' The date is fixed to the year.month.day pattern and the time to 24-hour HH:mm:ss text,
        ' so both stay plain strings in the XML.
        CreationDate = DateTime.Today.ToString("yyyy.MM.dd")
        CreationTime = DateTime.Now.ToString("HH:mm:ss")
    End Sub

    Sub New(appHdr As AppHeader, flashImageData As FlashImageElement)
        Version = C_FILE_VERSION
        CreationDate = DateTime.Today.ToString("yyyy.MM.dd")
        CreationTime = DateTime.Now.ToString("HH:mm:ss")
        FlashImageList = New List(Of FlashImageData)
        FlashImageList.Add(New FlashImageData(appHdr, flashImageData))
    End Sub

    Sub New(appHdr As AppHeader, flashImageDataList As List(Of FlashImageElement))
        Version = C_FILE_VERSION
        CreationDate = DateTime.Today.ToString("yyyy.MM.dd")
        CreationTime = DateTime.Now.ToString("HH:mm:ss")
        FlashImageList = New List(Of FlashImageData)
        FlashImageList.Add(New FlashImageData(appHdr, flashImageDataList))
    End Sub

    Sub New(flashImageData As FlashImageData)
        Version = C_FILE_VERSION
        CreationDate = DateTime.Today.ToString("yyyy.MM.dd")
        CreationTime = DateTime.Now.ToString("HH:mm:ss")
        FlashImageList = New List(Of FlashImageData)
        FlashImageList.Add(flashImageData)
    End Sub

    Sub New(flashImageDataList As List(Of FlashImageData))
        Version = C_FILE_VERSION
        CreationDate = DateTime.Today.ToString("yyyy.MM.dd")
        CreationTime = DateTime.Now.ToString("HH:mm:ss")
        ' Keeps the caller's list reference, so later changes to that list show up in the
        ' container.
        FlashImageList = flashImageDataList
    End Sub

    <DataMember(Name:="Version")>
    <Xml.Serialization.XmlAttribute("Version")>
    Public Property Version As Integer
    <DataMember(Name:="CreationDate")>
    <Xml.Serialization.XmlAttribute("CreationDate")>
    Public Property CreationDate As String
    <DataMember(Name:="CreationTime")>
    <Xml.Serialization.XmlAttribute("CreationTime")>
    Public Property CreationTime As String

    ''' <summary>
    ''' The XmlElement attribute on a list writes each entry as a repeated FlashImageData element
    ''' directly under the root, with no wrapping element.
    ''' </summary>
    <DataMember(Name:="FlashImageData")>
    <Xml.Serialization.XmlElement(C_FLASHIMAGEDATA_TAG)>
    Public Property FlashImageList As List(Of FlashImageData)

    ''' <summary>
    ''' Groups an optional AppHeader with the image elements it describes. readHexData hands this
    ''' header's parser to every image in the group.
    ''' </summary>
    <Serializable()>
    <DataContract(Name:="FlashImageData", [Namespace]:="")>
    <Xml.Serialization.XmlRoot(C_FLASHIMAGEDATA_TAG)>
    Public Class FlashImageData

        Sub New()

        End Sub

        Sub New(appHdr As AppHeader, flashImageData As FlashImageElement)
            Me.AppHeader = appHdr
            ' Wraps the single element in a new list. The list-taking constructor below instead
            ' stores the caller's list itself.
            Me.FlashImageData = New List(Of FlashImageElement) From {flashImageData}
        End Sub

        Sub New(appHdr As AppHeader, flashImageDataList As List(Of FlashImageElement))
            Me.AppHeader = appHdr
            Me.FlashImageData = flashImageDataList
        End Sub

        <DataMember(Name:="AppHeader")>
        <Xml.Serialization.XmlElement(C_APPHEADER_TAG)>
        Public Property AppHeader As AppHeader
        <DataMember(Name:="FlashImageDataElement")>
        <Xml.Serialization.XmlElement("FlashImageDataElement")>
        Public Property FlashImageData As List(Of FlashImageElement) = New List(Of FlashImageElement)
    End Class

    ''' <summary>
    ''' Holds a header image as raw text plus the bytes and parser derived from it. Setting
    ''' AppHeaderRAW recomputes both from the current Format.
    ''' </summary>
    <Serializable()>
    <DataContract(Name:="AppHeader", [Namespace]:="")>
    <Xml.Serialization.XmlRoot(C_APPHEADER_TAG)>
    Public Class AppHeader

        Sub New()

        End Sub

        ''' <summary>
        ''' Format is assigned first because the AppHeaderRAW setter picks its decoder from it.
        ''' Reversing the two lines would decode with the default Unknown format.
        ''' </summary>
        Sub New(formatAppHdr As clsJosFileParser.EFlashImageFormat, image As String)
            Format = formatAppHdr
            Me.AppHeaderRAW = image
        End Sub

        ''' <summary>
        ''' Remains Nothing unless the raw text is set while Format is BINARY_BASE64 or INTELHEX.
        ''' </summary>
        Private appHeaderInfoParser As clsFlashAppHeaderInfoParser = Nothing
        Private sAppHeaderRAW As String = ""
        Private bAppHeader As Byte() = New Byte() {}

        <DataMember(Name:="Rev")>
        <Xml.Serialization.XmlAttribute("Rev")>
        Public Property Rev As Integer = -1
        <DataMember(Name:="Format")>
        <Xml.Serialization.XmlAttribute("Format")>
        Public Property Format As clsJosFileParser.EFlashImageFormat = clsJosFileParser.EFlashImageFormat.Unknown

        <DataMember(Name:="Image")>
        <Xml.Serialization.XmlIgnore()>
        Public Property AppHeaderRAW As String
            Get
                Return sAppHeaderRAW
            End Get
            Set(value As String)
                sAppHeaderRAW = value

                ' The same case also matches BINARY because of the shared value 2.
                Select Case Format
                    Case clsJosFileParser.EFlashImageFormat.BINARY_BASE64
                        bAppHeader = Convert.FromBase64String(sAppHeaderRAW)
                        ' Builds a header parser over the decoded bytes starting at 0, then
                        ' searches them with an unknown target platform.
                        Dim parser = New clsFlashAppHeaderInfoParser(bAppHeader, 0)
                        appHeaderInfoParser = parser
                        parser.findAndParseAppHeader(enTargetPlatformType.Unknown)
                    ' These formats are only base64-decoded. No parser is created, so
                    ' AppHeaderParser keeps its previous value, Nothing by default.
                    Case clsJosFileParser.EFlashImageFormat.TEA_BASE64,
                         clsJosFileParser.EFlashImageFormat.CYPRESS
                        bAppHeader = Convert.FromBase64String(sAppHeaderRAW)
                    Case clsJosFileParser.EFlashImageFormat.INTELHEX
                        Dim parser As New clsIntelHexFileParser
                        ' The result code is not checked, so the parser's FlashData is read even
                        ' after a failed parse. An exception there propagates out of the setter.
                        parser.readHexData(sAppHeaderRAW)
                        appHeaderInfoParser = parser.FlashData.AppHeaderInfoParser
                        bAppHeader = parser.FlashData.FlashImageData
                    ' Unrecognised formats, including Unknown, clear the bytes but leave any
                    ' earlier parser in place.
                    Case Else
                        bAppHeader = New Byte() {}
                End Select

            End Set
        End Property
        <Xml.Serialization.XmlIgnore()>
        Public ReadOnly Property AppHeaderBinary As Byte()
            Get
                Return bAppHeader
            End Get
        End Property
        <Xml.Serialization.XmlIgnore()>
        Public ReadOnly Property AppHeaderParser As clsFlashAppHeaderInfoParser
            Get
                Return appHeaderInfoParser
            End Get
        End Property

        ''' <summary>
        ''' This is the property the XML serializer actually reads and writes as the Image element.
        ''' AppHeaderRAW is excluded with XmlIgnore.
        ''' </summary>
        <Xml.Serialization.XmlElement(C_IMAGE_TAG)>
        Public Property AppHeaderCDATA As Xml.XmlCDataSection
            Get
                Dim doc As New Xml.XmlDocument()
                ' The XmlDocument serves only as a factory for the CDATA node, so the raw text is
                ' written unescaped inside CDATA.
                Return doc.CreateCDataSection(AppHeaderRAW)
            End Get
            Set(value As Xml.XmlCDataSection)
                ' Routing through AppHeaderRAW makes deserialization trigger the format-specific
                ' decoding.
                Me.AppHeaderRAW = value.Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One image payload with its type flags, format and address range as attribute strings. The
    ''' payload is decoded into bytes or a line list when ImageRAW is assigned.
    ''' </summary>
    <Serializable()>
    <DataContract(Name:="FlashImageDataElement", [Namespace]:="")>
    <Xml.Serialization.XmlRoot("FlashImageDataElement")>
    Public Class FlashImageElement

        Sub New()

        End Sub

        ''' <summary>
        ''' Addresses given as integers are stored as decimal text. Example: 4096 becomes "4096",
        ''' and AddressStart reads it back as 4096 through CInt.
        ''' </summary>
        Sub New(flashType As clsJosFileParser.EFlashImageType, flashFormat As clsJosFileParser.EFlashImageFormat, startAddr As Integer, endAddr As Integer, image As String)
            Type = flashType
            Format = flashFormat

            Address_Start = startAddr.ToString()
            Address_End = endAddr.ToString()

            Me.ImageRAW = image
        End Sub

        ''' <summary>
        ''' String addresses are stored as given, so "0x1000" is kept in hex form and read back as
        ''' 4096.
        ''' </summary>
        Sub New(flashType As clsJosFileParser.EFlashImageType, flashFormat As clsJosFileParser.EFlashImageFormat, startAddr As String, endAddr As String, image As String)
            Type = flashType
            Format = flashFormat

            Address_Start = startAddr.ToString()
            Address_End = endAddr.ToString()

            Me.ImageRAW = image
        End Sub

        Private sImageRAW As String = ""
        Private bImage As Byte() = New Byte() {}
        Private liCypressFlashImage As List(Of Communication.CypressBootloader.SCypressDataLine)

        ''' <summary>
        ''' Serialized as the TypeEnum attribute. Because the enum has the Flags attribute, combined
        ''' values are written as space-separated names.
        ''' </summary>
        <DataMember(Name:="TypeEnum")>
        <Xml.Serialization.XmlAttribute("TypeEnum")>
        Public Property Type As clsJosFileParser.EFlashImageType = clsJosFileParser.EFlashImageType.Unknown
        ''' <summary>
        ''' Integer view of the same Type value, written as the Type attribute. Example: APPLICATION
        ''' Or BOOTLOADER reads as 3, and setting 4 gives INITSECTION.
        ''' </summary>
        <DataMember(Name:="Type")>
        <Xml.Serialization.XmlAttribute("Type")>
        Public Property TypeInt As Integer
            Get
                Return Type
            End Get
            Set(value As Integer)
                Type = value
            End Set
        End Property
        <DataMember(Name:="Format")>
        <Xml.Serialization.XmlAttribute("Format")>
        Public Property Format As clsJosFileParser.EFlashImageFormat = clsJosFileParser.EFlashImageFormat.Unknown

        <DataMember(Name:="Address_Start")>
        <Xml.Serialization.XmlAttribute("Address_Start")>
        Public Property Address_Start As String = "0x0"
        <Xml.Serialization.XmlIgnore()>
        Public ReadOnly Property AddressStart As Integer
            Get
                ' The prefix test is case-insensitive, so "0X1F" and "0x1f" both give 31. Text
                ' without the prefix is converted as a decimal number, and non-numeric text
                ' throws.
                If Address_Start.ToLower.StartsWith("0x") Then
                    Return Convert.ToInt32(Address_Start.Substring(2), 16)
                Else
                    Return CInt(Address_Start)
                End If
            End Get
        End Property

        <DataMember(Name:="Address_End")>
        <Xml.Serialization.XmlAttribute("Address_End")>
        Public Property Address_End As String = "0x0"
        <Xml.Serialization.XmlIgnore()>
        Public ReadOnly Property AddressEnd As Integer
            Get
                If Address_End.ToLower.StartsWith("0x") Then
                    Return Convert.ToInt32(Address_End.Substring(2), 16)
                Else
                    Return CInt(Address_End)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Filled only by the CYPRESS branch of the ImageRAW setter. For all other formats it stays
        ''' Nothing unless an earlier CYPRESS assignment set it.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()>
        Public ReadOnly Property CypressFlashImage As List(Of Communication.CypressBootloader.SCypressDataLine)
            Get
                Return liCypressFlashImage
            End Get
        End Property
        <DataMember(Name:="Image")>
        <Xml.Serialization.XmlIgnore()>
        Public Property ImageRAW As String
            Get
                Return sImageRAW
            End Get
            Set(value As String)
                sImageRAW = value

                ' Reads the current Format, so the constructors set Format before ImageRAW. In XML
                ' the Format attribute is read before the Image element.
                Select Case Format
                    Case clsJosFileParser.EFlashImageFormat.BINARY_BASE64
                        bImage = Convert.FromBase64String(sImageRAW)
                    Case clsJosFileParser.EFlashImageFormat.TEA_BASE64
                        bImage = Convert.FromBase64String(sImageRAW)
                    ' CYPRESS images keep no byte array. readHexData accepts them only through a
                    ' non-empty CypressFlashImage list.
                    Case clsJosFileParser.EFlashImageFormat.CYPRESS
                        Dim parser As New clsCypressParser
                        bImage = New Byte() {}
                        If parser.readHexData(sImageRAW, True) = enCommunicationErrors.OK Then
                            liCypressFlashImage = parser.CypressFlashImage
                        Else
                            liCypressFlashImage = Nothing
                        End If
                    ' A failed Intel hex parse gives empty bytes, which readHexData then rejects
                    ' as a parsing error.
                    Case clsJosFileParser.EFlashImageFormat.INTELHEX
                        Dim parser As New clsIntelHexFileParser
                        If parser.readHexData(sImageRAW, True) = enCommunicationErrors.OK Then
                            bImage = parser.FlashData.FlashImageData
                        Else
                            bImage = New Byte() {}
                        End If
                    ' Unknown or NONE formats produce no bytes and leave the CYPRESS line list
                    ' untouched.
                    Case Else
                        bImage = New Byte() {}
                End Select

            End Set
        End Property
        <Xml.Serialization.XmlIgnore()>
        Public ReadOnly Property ImageBinary As Byte()
            Get
                Return bImage
            End Get
        End Property
        ''' <summary>
        ''' Serialized as the Image element in CDATA. Its setter sends the text through ImageRAW, so
        ''' decoding happens during deserialization.
        ''' </summary>
        <Xml.Serialization.XmlElement(C_IMAGE_TAG)>
        Public Property ImageCDATA As Xml.XmlCDataSection
            Get
                Dim doc As New Xml.XmlDocument()
                Return doc.CreateCDataSection(ImageRAW)
            End Get
            Set(value As Xml.XmlCDataSection)
                Me.ImageRAW = value.Value
            End Set
        End Property


    End Class

End Class
