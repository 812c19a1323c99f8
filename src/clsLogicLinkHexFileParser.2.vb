' Reads LOGIClink firmware images, either from a file on disk or from a Base64 string, and keeps
' the image bytes in a clsFlashData along with a small application header. The file route checks
' the file through the LogicLink library's file-info query before the bytes are kept. The string
' route accepts the decoded bytes and takes only the device interface from the first byte. Both
' routes store the header in LOGIClinkAppHeader, which ToString formats for display together with
' FilePath.
Imports Garrovik.Communication.Communication
Imports Garrovik.Communication.LogicLink

Public Class clsLogicLinkHexFileParser
    Implements IHexFileParser


    Public Sub New()
    End Sub
    Public Sub New(ByVal sFilePath As String)
        FilePath = sFilePath
    End Sub
    ''' <summary>
    ''' Replaces the default FlashData object, so AppInfoHeader and the stored image then belong to
    ''' the caller's object.
    ''' </summary>
    Public Sub New(ByRef oFlashDataObject As clsFlashData)
        FlashData = oFlashDataObject
    End Sub
    Public Sub New(ByVal sFilePath As String, ByRef oFlashDataObject As clsFlashData)
        FilePath = sFilePath
        FlashData = oFlashDataObject
    End Sub

#Region "properties"
    Public ReadOnly Property AppInfoHeader As IAppInfoHeader Implements IHexFileParser.AppInfoHeader
        Get
            Return FlashData.AppInfoHeader
        End Get
    End Property
    ''' <summary>
    ''' Defaults to a flash data object set up for the LogicLink bootloader; AppInfoHeader reads its
    ''' header from whichever object is current here.
    ''' </summary>
    Public Property FlashData As New clsFlashData(EnumBootloader.LogicLinkBootloader) Implements IHexFileParser.FlashData
    ''' <summary>
    ''' Shown by ToString; set to the given path by readHexFile or to "embedded" by readHexData, so
    ''' it names the source of the last read.
    ''' </summary>
    Protected Property FilePath As String = ""
#End Region

#Region "public methods"
    Public Function getSupportedDeviceClasses() As EnumDeviceClass Implements IHexFileParser.getSupportedDeviceClasses
        Return EnumDeviceClass.LogicLink
    End Function
    Public Function readHexData(ByVal strHexData As String) As enFlashToolErrors Implements IHexFileParser.readHexData
        Dim btarLogicLinkImage() As Byte

        ' Marks the source as in-memory, so ToString does not show a path left over from an
        ' earlier file read.
        FilePath = "embedded"

        ' The string carries the raw image as Base64; the decoded bytes go straight to the
        ' byte-array parser, which stores them.
        btarLogicLinkImage = Convert.FromBase64String(strHexData)
        Return parseBinaryImage(btarLogicLinkImage)


    End Function
    Public Function readHexData(ByVal strHexData As String, ByVal bIgnoreAppHeaderCheck As Boolean) As enFlashToolErrors Implements IHexFileParser.readHexData
        Return readHexData(strHexData)
    End Function
    ''' <summary>
    ''' Reads the whole file first, then validates it through the library by path, and only keeps
    ''' the bytes when validation succeeds.
    ''' </summary>
    Public Function readHexFile(ByVal strPath As String) As enFlashToolErrors Implements IHexFileParser.readHexFile
        Dim sFullPath As String = ""
        Dim btarLogicLinkImage() As Byte
        Dim result As enFlashToolErrors

        FilePath = strPath
        ' A missing or unreadable file ends here with FLASHIMAGE_READ_ERROR, before the header or
        ' the stored image is touched.
        Try
            'get file path
            sFullPath = System.IO.Path.GetFullPath(strPath)
            'get file content
            btarLogicLinkImage = My.Computer.FileSystem.ReadAllBytes(sFullPath)
        Catch ex As Exception
            Return enFlashToolErrors.FLASHIMAGE_READ_ERROR
        End Try
        'Check if file data is of expected file type
        result = parseBinaryImage(strPath)
        ' On any failure the previously stored image in FlashData stays unchanged, while the bytes
        ' read above are dropped.
        If (result = enFlashToolErrors.OK) Then
            FlashData.FlashImageData = btarLogicLinkImage
        End If
        Return result

    End Function
#End Region

#Region "private methods"
    ''' <summary>
    ''' Builds the header from the values returned by the library's file-info query; any exception
    ''' from the library is turned into FLASHIMAGE_READ_ERROR.
    ''' </summary>
    Private Function parseBinaryImage(ByVal sFlashFilePath As String) As enFlashToolErrors
        Dim returnFlashToolErrors As enFlashToolErrors = enFlashToolErrors.OK
        Dim [Interface] As Garrovik.Communication.LogicLink.EnumInterface = Communication.LogicLink.EnumInterface.none
        Dim version As UInt32 = 0
        Dim localchanges, minHWRev, maxHWRev As Byte
        Dim appVersion As New Version

        Try
            'Query DLL 'LogicLink.dll' for Image File Info
            Dim DLLReturnvalue As Integer = Garrovik.Communication.LogicLink.GetFWFileInfo(sFlashFilePath, [Interface], version, localchanges, minHWRev, maxHWRev, appVersion)
            ' The header is replaced only when the query returns 0; otherwise the previous
            ' LOGIClinkAppHeader stays in place and the file is refused.
            If DLLReturnvalue = 0 Then
                'create new data object
                Dim oAppHeader As New SLOGIClinkAppHeader
                oAppHeader.Version = version
                oAppHeader.DeviceInterface = [Interface]
                oAppHeader.MinHWRev = minHWRev
                oAppHeader.MaxHWRev = maxHWRev
                oAppHeader.LocalChanges = localchanges
                oAppHeader.AppVersion = appVersion
                'save App Header data to member variable 
                Me.LOGIClinkAppHeader = oAppHeader
                returnFlashToolErrors = enFlashToolErrors.OK
            Else
                returnFlashToolErrors = enFlashToolErrors.FLASHIMAGE_READ_ERROR
            End If
        Catch ex As Exception
            returnFlashToolErrors = enFlashToolErrors.FLASHIMAGE_READ_ERROR
        End Try

        Return returnFlashToolErrors
    End Function
    ''' <summary>
    ''' Fills a header that has only the device interface; version, hardware revisions and local
    ''' changes are all zero, because the raw bytes are not inspected further.
    ''' </summary>
    Private Function parseBinaryImage(ByVal btarImage As Byte()) As enFlashToolErrors
        Dim returnFlashToolErrors As enFlashToolErrors = enFlashToolErrors.OK

        Try
            'create new data object
            Dim oAppHeader As New SLOGIClinkAppHeader
            oAppHeader.Version = 0 'no version here
            ' The first byte becomes the interface code even if EnumInterface has no such member.
            ' An empty array throws here, which leaves both the header and the stored image
            ' unchanged and returns FLASHIMAGE_READ_ERROR.
            oAppHeader.DeviceInterface = btarImage(0)
            oAppHeader.MinHWRev = 0
            oAppHeader.MaxHWRev = 0
            oAppHeader.LocalChanges = 0
            oAppHeader.AppVersion = New Version(0, 0, 0, 0)
            'save App Header data to member variable 
            Me.LOGIClinkAppHeader = oAppHeader
            'now save to flash data object
            Me.FlashData.FlashImageData = btarImage

        Catch ex As Exception
            returnFlashToolErrors = enFlashToolErrors.FLASHIMAGE_READ_ERROR
        End Try

        Return returnFlashToolErrors
    End Function
#End Region

    'Hex file "structure" 
    '**********************************************************************************************************
    'AppHeader
    Public Structure SLOGIClinkAppHeader
        Public Version As Integer
        Public DeviceInterface As EnumInterface
        Public MinHWRev As Byte
        Public MaxHWRev As Byte
        Public LocalChanges As Byte
        Public AppVersion As Version
    End Structure
    ''' <summary>
    ''' Starts as a default structure whose AppVersion is Nothing until a parse succeeds; ToString
    ''' allows for that.
    ''' </summary>
    Public Property LOGIClinkAppHeader As New SLOGIClinkAppHeader

    Public Overrides Function ToString() As String Implements IHexFileParser.ToString
        Dim strInfo As String = ""

        Try
            strInfo &= "File Type:" & vbTab & "Encrypted LOGIClink BIN Image file (not verified/CRC)" & vbNewLine & vbNewLine
            strInfo &= "File:" & vbTab & FilePath & vbNewLine & vbNewLine
            ' For a defined interface value this prints the name followed by the number in
            ' brackets; for an undefined one, for example a first byte of 200, it prints "200
            ' (Enum not defined)".
            strInfo &= "Device/Interface:" & vbTab & vbTab & CStr(IIf(System.Enum.IsDefined(GetType(EnumInterface), LOGIClinkAppHeader.DeviceInterface),
                             String.Concat(LOGIClinkAppHeader.DeviceInterface.ToString(), " (", CInt(LOGIClinkAppHeader.DeviceInterface).ToString(), ")"),
                            String.Concat(CInt(LOGIClinkAppHeader.DeviceInterface).ToString(), " (Enum not defined)"))) & vbNewLine
            strInfo &= "AppVersion:" & vbTab & vbTab & If(LOGIClinkAppHeader.AppVersion IsNot Nothing, LOGIClinkAppHeader.AppVersion.ToString(), "") & vbNewLine
            strInfo &= "Version:" & vbTab & vbTab & vbTab & LOGIClinkAppHeader.Version.ToString & vbNewLine
            strInfo &= "Supported HW Rev.:" & vbTab & "Rev. " & LOGIClinkAppHeader.MinHWRev.ToString & " up to Rev. " & LOGIClinkAppHeader.MaxHWRev.ToString & vbNewLine
            strInfo &= "Local Changes:" & vbTab & vbTab & LOGIClinkAppHeader.LocalChanges.ToString & vbNewLine

        Catch ex As Exception
            ' Text already built before the exception is kept, and the file line plus a notice is
            ' appended after it.
            strInfo &= "File:" & vbTab & vbTab & FilePath & vbNewLine & vbNewLine
            strInfo &= "No further info available!"
        End Try

        Return strInfo
    End Function

End Class
