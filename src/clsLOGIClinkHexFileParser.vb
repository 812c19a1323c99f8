' Builds flash image data and a small application header for LOGIClink devices, from either a file
' on disk or a Base64 string. File reads go through readHexFile, which loads the raw bytes and
' then asks GetFWFileInfo for the header fields, keeping the bytes only when that succeeds. Base64
' input goes through readHexData, which decodes it and fills the header from the first byte only.
' Both paths write the shared FlashData and LOGIClinkAppHeader, which ToString later formats into
' a tab-separated text report.
Imports GarroVik.Communication


Public Class clsLOGIClinkHexFileParser
    Implements IHexFileParser


    ''' <summary>
    ''' Comes from FlashData's own header parser, not from LOGIClinkAppHeader, so it reflects
    ''' whatever FlashData was created or injected with.
    ''' </summary>
    Public ReadOnly Property AppInfoHeader() As IAppInfoHeader Implements IHexFileParser.AppInfoHeader
        Get
            Return FlashData.AppHeaderInfoParser.AppInfoHeader
        End Get
    End Property


    Public Sub New()
    End Sub

    Public Sub New(ByVal sFilePath As String)
        FilePath = sFilePath
    End Sub

    Public Sub New(ByRef oFlashDataObject As clsFlashDataAbstract)
        FlashData = oFlashDataObject
    End Sub

    Public Sub New(ByVal sFilePath As String, ByRef oFlashDataObject As clsFlashDataAbstract)
        FilePath = sFilePath
        FlashData = oFlashDataObject
    End Sub

    ''' <summary>
    ''' Each instance gets its own LOGIClink flash data object unless a constructor replaces it.
    ''' </summary>
    Public Property FlashData() As clsFlashDataAbstract = New clsFlashData(Communication.Communication.EnumBootloader.LOGIClink) Implements IHexFileParser.FlashData

    Protected Property FilePath As String = "" Implements IHexFileParser.FilePath


    Public Function getSupportedDeviceClasses() As Communication.Communication.EnumDeviceClass Implements IHexFileParser.getSupportedDeviceClasses
        Return Communication.Communication.EnumDeviceClass.LOGIClink
    End Function

    Public Function readHexData(ByVal strHexData As String) As enCommunicationErrors Implements IHexFileParser.readHexData
        ' Marks the source as a string rather than a file, and ToString shows this in place of a
        ' path.
        FilePath = "embedded"
        ' A malformed Base64 string raises FormatException from here, since the decoding is
        ' outside any Try block.
        Dim btarReadData() As Byte = Convert.FromBase64String(strHexData)
        Return parseBinaryImage(btarReadData)
    End Function

    Public Function readHexData(ByVal strHexData As String, ByVal bIgnoreAppHeaderCheck As Boolean) As enCommunicationErrors Implements IHexFileParser.readHexData
        Return readHexData(strHexData)
    End Function

    Public Function readHexFile(ByVal strPath As String, ByVal bIgnoreAppHeaderCheck As Boolean) As enCommunicationErrors Implements IHexFileParser.readHexFile
        Return readHexFile(strPath)
    End Function

    Public Function readHexFile(strPath As String) As enCommunicationErrors Implements IHexFileParser.readHexFile
        'read16kBlob from file
        Dim btarFlashData() As Byte
        Dim sFullPath As String = ""
        ' Stored before reading, so ToString shows the requested path even if the read fails.
        FilePath = strPath
        Try
            sFullPath = IO.Path.GetFullPath(strPath)
            btarFlashData = My.Computer.FileSystem.ReadAllBytes(sFullPath)
        Catch ex As Exception
            Return enCommunicationErrors.FLASHIMAGE_READ_ERROR
        End Try
        ' Header parsing takes the path, not the bytes already read, so the file is opened a
        ' second time by GetFWFileInfo.
        Dim enResult As enCommunicationErrors = parseBinaryImage(strPath)
        ' FlashData is left unchanged on failure, so a bad file does not replace a previously
        ' loaded image.
        If enResult = enCommunicationErrors.OK Then
            FlashData.FlashImageData = btarFlashData
        End If
        Return enResult
    End Function

    Private Function parseBinaryImage(ByVal sFlashFilePath As String) As enCommunicationErrors
        Dim result As enCommunicationErrors = enCommunicationErrors.OK
        Dim deviceInterface As LOGIClink.EnumInterface = Nothing
        Dim CustomerID As UInteger = Nothing
        Dim minHWRev As Byte = Nothing
        Dim maxHWRev As Byte = Nothing
        Dim localChanges As Byte = Nothing
        Dim appVersion As New System.Version
        Try
            ' The locals are passed in as output arguments and filled by the call.
            Dim FWFileInfoResult As LOGIClink.CLinkReturnCode = LOGIClink.GetFWFileInfo(sFlashFilePath, deviceInterface, CustomerID, localChanges, minHWRev, maxHWRev, appVersion)

            If FWFileInfoResult.IsError Then
                result = enCommunicationErrors.FLASHIMAGE_READ_ERROR
            Else
                Dim oAppHeader As New SLOGIClinkAppHeader
                ' CustomerID is unsigned, so a value above Integer.MaxValue, such as
                ' 3,000,000,000, makes CInt throw OverflowException, which the Catch below turns
                ' into FLASHIMAGE_READ_ERROR.
                oAppHeader.Version = CInt(CustomerID)
                oAppHeader.DeviceInterface = deviceInterface
                oAppHeader.MinHWRev = minHWRev
                oAppHeader.MaxHWRev = maxHWRev
                oAppHeader.LocalChanges = localChanges
                oAppHeader.AppVersion = appVersion
                LOGIClinkAppHeader = oAppHeader
                result = enCommunicationErrors.OK
            End If

        Catch ex As Exception
            result = enCommunicationErrors.FLASHIMAGE_READ_ERROR
        End Try

        Return result
    End Function

    Private Function parseBinaryImage(ByVal btarImage() As Byte) As enCommunicationErrors
        Dim result As enCommunicationErrors = enCommunicationErrors.OK

        Try
            Dim oAppHeader As New SLOGIClinkAppHeader

            oAppHeader.Version = 0
            ' Only the first byte carries information in an embedded image, and an empty array
            ' throws here and is reported as FLASHIMAGE_READ_ERROR. Every other field is set to
            ' zero.
            oAppHeader.DeviceInterface = CType(btarImage(0), LOGIClink.EnumInterface)
            oAppHeader.MinHWRev = 0
            oAppHeader.MaxHWRev = 0
            oAppHeader.LocalChanges = 0
            oAppHeader.AppVersion = New Version(0, 0, 0, 0)

            LOGIClinkAppHeader = oAppHeader
            ' Unlike the file path, the bytes are stored even though nothing in the image was
            ' checked.
            FlashData.FlashImageData = btarImage

        Catch ex As Exception
            result = enCommunicationErrors.FLASHIMAGE_READ_ERROR
        End Try

        Return result
    End Function

    Structure SLOGIClinkAppHeader
        Public Version As Integer
        Public DeviceInterface As LOGIClink.EnumInterface
        Public MinHWRev As Byte
        Public MaxHWRev As Byte
        Public LocalChanges As Byte
        Public AppVersion As Version
    End Structure

    ''' <summary>
    ''' Starts as a default structure, so AppVersion is Nothing until one of the parsers runs.
    ''' </summary>
    Public Property LOGIClinkAppHeader() As SLOGIClinkAppHeader = New SLOGIClinkAppHeader

    Public Overrides Function ToString() As String Implements IHexFileParser.ToString
        Dim STR_FileInfo As String = ""
        Try
            STR_FileInfo += "File Type:" & vbTab & "Encrypted LOGIClink BIN Image file (not verified/CRC)" & vbCrLf & vbCrLf
            STR_FileInfo += "File:" & vbTab & FilePath & vbCrLf & vbCrLf
            ' IIf evaluates both branches before choosing one. A defined value 3 prints as its
            ' name followed by "(3)", while an undefined value 200 prints as "200 (Enum not
            ' defined)".
            STR_FileInfo += "Device/Interface:" & vbTab & vbTab & CType(IIf(System.Enum.IsDefined(GetType(LOGIClink.EnumInterface), LOGIClinkAppHeader.DeviceInterface), LOGIClinkAppHeader.DeviceInterface.ToString & " (" & CInt(LOGIClinkAppHeader.DeviceInterface).ToString & ")", CInt(LOGIClinkAppHeader.DeviceInterface).ToString & " (Enum not defined)"), String) & vbCrLf
            ' Guards against the initial header, whose AppVersion is Nothing.
            STR_FileInfo += "AppVersion:" & vbTab & vbTab & If(LOGIClinkAppHeader.AppVersion IsNot Nothing, LOGIClinkAppHeader.AppVersion.ToString(), "") & vbCrLf
            STR_FileInfo += "Version:" & vbTab & vbTab & vbTab & LOGIClinkAppHeader.Version.ToString() & vbCrLf
            STR_FileInfo += "Supported HW Rev.:" & vbTab & "Rev. " & LOGIClinkAppHeader.MinHWRev.ToString() & " up to Rev. " & LOGIClinkAppHeader.MaxHWRev.ToString() & vbCrLf
            STR_FileInfo += "Local Changes:" & vbTab & vbTab & LOGIClinkAppHeader.LocalChanges.ToString() & vbCrLf

        Catch ex As Exception
            ' Any formatting exception discards nothing already appended and adds a fallback line
            ' after it.
            STR_FileInfo += "File:" & vbTab & vbTab & FilePath & vbCrLf & vbCrLf
            STR_FileInfo += "No further info available!"
        End Try

        Return STR_FileInfo
    End Function
End Class
