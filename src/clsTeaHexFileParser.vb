' Wraps a TEAbox flash image as raw bytes, loaded from a file or from a Base64 string, without
' reading any header from it. readHexFile loads the file and then calls a path-based
' parseBinaryImage that returns OK, so the outcome depends only on whether the file could be read.
' readHexData decodes the string and hands the bytes to the byte-based parseBinaryImage, which
' stores them in FlashData. ToString reports only the file type and the source path.
Imports GarroVik.Communication

Public Class clsTeaHexFileParser
    Implements IHexFileParser

    ''' <summary>
    ''' Reads the header from FlashData's parser; this class fills in no header of its own.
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
    ''' Each instance gets its own TEAbox flash data object unless a constructor replaces it.
    ''' </summary>
    Public Property FlashData() As clsFlashDataAbstract = New clsFlashData(Communication.Communication.EnumBootloader.TEAbox) Implements IHexFileParser.FlashData

    Protected Property FilePath As String = "" Implements IHexFileParser.FilePath

    Public Function getSupportedDeviceClasses() As Communication.Communication.EnumDeviceClass Implements IHexFileParser.getSupportedDeviceClasses
        Return Communication.Communication.EnumDeviceClass.TEAbox
    End Function

    Public Function readHexData(ByVal strHexData As String) As enCommunicationErrors Implements IHexFileParser.readHexData
        ' Marks the source as a string for ToString.
        FilePath = "embedded"
        ' Invalid Base64 throws FormatException to the caller instead of returning an error code.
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
        ' Set before the read, so a failed read still leaves the path for ToString.
        FilePath = strPath
        Try
            sFullPath = IO.Path.GetFullPath(strPath)
            btarFlashData = My.Computer.FileSystem.ReadAllBytes(sFullPath)
        Catch ex As Exception
            Return enCommunicationErrors.FLASHIMAGE_READ_ERROR
        End Try
        ' This overload returns OK without touching the file, so the stored bytes are exactly what
        ' ReadAllBytes returned.
        Dim enResult As enCommunicationErrors = parseBinaryImage(strPath)
        If enResult = enCommunicationErrors.OK Then
            FlashData.FlashImageData = btarFlashData
        End If
        Return enResult
    End Function

    Private Function parseBinaryImage(sFlashFilePath As String) As enCommunicationErrors
        Dim result As enCommunicationErrors = enCommunicationErrors.OK
        Try
            ' No header is parsed for TEA images.
            result = enCommunicationErrors.OK
        Catch ex As Exception
            result = enCommunicationErrors.FLASHIMAGE_READ_ERROR
        End Try
        Return result
    End Function

    Private Function parseBinaryImage(btarImage() As Byte) As enCommunicationErrors
        Dim result As enCommunicationErrors = enCommunicationErrors.OK
        Try
            ' An exception from the FlashData setter is reported as FLASHIMAGE_READ_ERROR.
            FlashData.FlashImageData = btarImage
        Catch ex As Exception
            result = enCommunicationErrors.FLASHIMAGE_READ_ERROR
        End Try
        Return result
    End Function

    Public Overrides Function ToString() As String Implements IHexFileParser.ToString
        Dim STR_FileInfo As String = ""
        Try
            ' Only the file type and path are reported, because no header fields exist for this
            ' format.
            STR_FileInfo += "File Type:" & vbTab & "Encrypted TEA Image file (not verified/CRC)" & vbCrLf & vbCrLf
            STR_FileInfo += "File:" & vbTab & FilePath & vbCrLf & vbCrLf
        Catch ex As Exception
            STR_FileInfo += "File:" & vbTab & vbTab & FilePath & vbCrLf & vbCrLf
            STR_FileInfo += "No further info available!"
        End Try
        Return STR_FileInfo
    End Function

End Class
