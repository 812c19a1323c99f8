' Parses colon-prefixed hex record text, from a string or from a file, into an ordered list of
' records, each with a three-byte info field, a block of data bytes and a trailing checksum byte.
' readHexData and readHexFile each reset the FlashData address bounds and the shared address
' fields, build a fresh list, then pass lines one at a time to parseHexFileLine. Reading stops at
' the first non-OK result or once bEOF is set. parseHexFileLine turns each line into bytes through
' GetByteArray and appends one record. The remaining members report device classes from the app
' info header and a text summary.
Imports GarroVik.Communication
Imports GarroVik.Communication.Communication
Imports GarroVik.Communication.ControlBox
Imports GarroVik.Communication.CypressBootloader

Public Class clsCypressParser
    Implements IHexFileParser

    Public Sub New()

        _FlashData = New clsFlashData
        _FlashDataBlocks = New clsFlashData() {}
        FilePath = ""
        CypressFlashImage = Nothing
    End Sub

    ''' <summary>
    ''' Chains to the default constructor so the other members are set up first, then puts the
    ''' caller's flash data object in place of the default one.
    ''' </summary>
    Public Sub New(ByRef oFlashDataObject As clsFlashDataAbstract)
        Me.New()
        _FlashData = oFlashDataObject
    End Sub

    Public ReadOnly Property AppInfoHeader As IAppInfoHeader Implements IHexFileParser.AppInfoHeader
        Get
            Return FlashData.AppHeaderInfoParser.AppInfoHeader
        End Get
    End Property

    Public Property FlashData As clsFlashDataAbstract Implements IHexFileParser.FlashData
    Friend Property FlashDataBlocks As clsFlashDataAbstract()
    Protected Property FilePath As String Implements IHexFileParser.FilePath
    Public Property CypressFlashImage As List(Of SCypressDataLine)


    Public Function readHexData(strHexData As String, bIgnoreAppHeaderCheck As Boolean) As enCommunicationErrors Implements IHexFileParser.readHexData
        Dim uError As enCommunicationErrors = enCommunicationErrors.OK
        Dim bEOF As Boolean = False


        ' Both bounds are reset before every parse, so values from an earlier image never carry
        ' over.
        FlashData.FirstStartAddress = Integer.MaxValue
        FlashData.LastAddress = &H0
        FilePath = "embedded"


        Try
            Dim oFile As New System.IO.StringReader(strHexData)
            intAddress = &H0
            intSegmentAddress = &H0

            Try
                ' A new list is built on every call, so records from a previous read are discarded
                ' even if this parse fails partway.
                CypressFlashImage = New List(Of SCypressDataLine)

                While oFile.Peek >= 0
                    uError = parseHexFileLine(oFile.ReadLine(), bEOF)

                    If uError <> enCommunicationErrors.OK OrElse bEOF Then
                        Exit While
                    End If
                End While

            Catch ex As Exception
                uError = enCommunicationErrors.FLASHIMAGE_PARSING_ERROR
            End Try

            oFile.Close()

        Catch ex As Exception
            uError = enCommunicationErrors.FLASHIMAGE_PARSING_ERROR
        End Try

        Return uError
    End Function


    Public Function readHexData(strHexData As String) As enCommunicationErrors Implements IHexFileParser.readHexData
        Return readHexData(strHexData, False)
    End Function


    Public Function readHexFile(strPath As String, bIgnoreAppHeaderCheck As Boolean) As enCommunicationErrors Implements IHexFileParser.readHexFile
        Dim uError As enCommunicationErrors = enCommunicationErrors.OK
        Dim bEOF As Boolean = False
        Dim stHexFilePath As String = ""

        Try
            ' An empty or malformed path makes GetFullPath throw, which returns a read error
            ' before any state is changed.
            stHexFilePath = System.IO.Path.GetFullPath(strPath)

        Catch ex As Exception
            Return enCommunicationErrors.FLASHIMAGE_READ_ERROR
        End Try


        ' When the file is missing, FilePath, FlashData and the list keep their earlier values.
        If System.IO.File.Exists(stHexFilePath) = True Then
            FilePath = stHexFilePath

            FlashData.FirstStartAddress = Integer.MaxValue
            FlashData.LastAddress = &H0

            FlashDataBlocks = Nothing

            Try

                Dim oFileInfo As New System.IO.FileInfo(stHexFilePath)

                Dim oFileStream As New System.IO.FileStream(stHexFilePath, IO.FileMode.Open, IO.FileAccess.Read)
                Dim oFile As New System.IO.StreamReader(oFileStream)
                intAddress = &H0
                intSegmentAddress = &H0

                Try
                    CypressFlashImage = New List(Of SCypressDataLine)
                    While oFile.EndOfStream = False
                        uError = parseHexFileLine(oFile.ReadLine(), bEOF)
                        If uError <> enCommunicationErrors.OK OrElse bEOF Then
                            Exit While
                        End If
                    End While

                Catch ex As Exception
                    uError = enCommunicationErrors.FLASHIMAGE_PARSING_ERROR
                End Try

                oFile.Close()
                oFileStream.Close()

            Catch ex As Exception
                uError = enCommunicationErrors.FLASHIMAGE_PARSING_ERROR
            End Try

        Else
            uError = enCommunicationErrors.FLASHIMAGE_READ_ERROR
        End If

        Return uError
    End Function


    Public Function readHexFile(strPath As String) As enCommunicationErrors Implements IHexFileParser.readHexFile
        Return readHexFile(strPath, False)
    End Function


    ''' <summary>
    ''' These are Shared, so every parser instance uses the same pair, and each read resets both to
    ''' zero.
    ''' </summary>
    Shared intAddress As Integer = &H0
    Shared intSegmentAddress As Integer = &H0

    Private Function parseHexFileLine(strHexRecordLine As String, ByRef bEOF As Boolean) As enCommunicationErrors
        Dim uError As enCommunicationErrors = enCommunicationErrors.OK

        Dim bData(0) As Byte
        Dim bytAddress(0) As Byte

        ' Lines without a leading colon return OK and are skipped, so blank or foreign lines do
        ' not stop the read.
        If strHexRecordLine.StartsWith(":") = False Then
            Return enCommunicationErrors.OK
        End If

        Dim sCyDataLine As SCypressDataLine
        sCyDataLine = Nothing

        Dim bLineData(0) As Byte

        ' GetByteArray returns -1 for odd-length or non-hex text. A bare ":" gives zero bytes, and
        ' reading bLineData(0) then throws into the caller's catch.
        If GetByteArray(strHexRecordLine.Remove(0, 1), bLineData) < 0 Then
            Return enCommunicationErrors.IMAGEFILE_READ_ERROR
        End If

        bytAddress = New Byte(2) {}
        'Byte Adress Low First
        'Byte Adress Upper Second
        bData = New Byte(1) {}
        ' Example: the bytes 0A 1B 2C 00 03 11 22 33 CC give an info field of {0A, 2C, 1B}. The
        ' first byte is kept as is and the next two are swapped.
        bytAddress(0) = bLineData(0)
        Array.Copy(bLineData, 1, bData, 0, 2)
        Array.Reverse(bData)
        Array.Copy(bData, 0, bytAddress, 1, 2)

        sCyDataLine.aInfo = bytAddress

        bData = New Byte(1) {}
        Array.Copy(bLineData, 3, bData, 0, 2)
        Array.Reverse(bData)
        Dim nLength As Integer = 0
        ' The two length bytes are reversed before BitConverter reads them, so on a little-endian
        ' host 00 03 gives 3. The data is then 11 22 33. A length of zero gives an empty array.
        nLength = BitConverter.ToUInt16(bData, 0)
        bytAddress = New Byte(nLength - 1) {}
        Array.Copy(bLineData, 5, bytAddress, 0, nLength)

        sCyDataLine.aData = bytAddress

        ' The checksum is always the last byte of the line, whatever the declared length says.
        sCyDataLine.bCS = bLineData(bLineData.Length - 1)

        CypressFlashImage.Add(sCyDataLine)

        Return uError
    End Function

    Public Function getSupportedDeviceClasses() As EnumDeviceClass Implements IHexFileParser.getSupportedDeviceClasses
        ' Starts at zero, so no matching product, or a Nothing FlashData, returns zero.
        Dim eDeviceClass As EnumDeviceClass = Nothing

        If FlashData IsNot Nothing Then

            For Each sInfoEntry As clsAppInfoHeaderAbstract.clsProductInfoTableEntry In FlashData.AppHeaderInfoParser.AppInfoHeader.SupportedProductInfoList
                ' ORs in the DeviceClass flag of every supported device whose internal product
                ' type matches a product entry in the header, so several matches combine.
                SupportedDevices.ForEach(Sub(o As IControlBox.SDeviceClassification)
                                             If sInfoEntry.ProductType = o.InternalProductType Then
                                                 eDeviceClass = eDeviceClass Or o.DeviceClass
                                             End If
                                         End Sub)
            Next
        End If
        Return eDeviceClass
    End Function

    Public Overrides Function ToString() As String Implements IHexFileParser.ToString
        Dim buf As String = ""
        ' Any exception while reading the header adds a fallback note instead of propagating, so
        ' ToString does not throw.
        Try
            buf &= "File Type:" & vbTab & "Cypress Image file" & vbCrLf & vbCrLf
            buf &= "File:" & vbTab & FilePath & vbCrLf & vbCrLf

            buf &= AppInfoHeader.ToString

        Catch ex As Exception
            buf &= "File:" & vbTab & vbTab & FilePath & vbCrLf & vbCrLf
            buf &= "No further info available!"

        End Try
        Return buf
    End Function

    Private Function GetByteArray(sHex As String, ByRef aBytes As Byte()) As Integer
        Try
            ' An odd number of hex digits is no whole number of bytes and is refused.
            If sHex.Length Mod 2 <> 0 Then Return -1
            ' The length is already known to be even, so the division is exact. For example,
            ' "0A1B" gives a two-byte array.
            aBytes = New Byte(CInt(sHex.Length / 2) - 1) {}

            For i As Integer = 0 To aBytes.Length - 1
                ' Convert.ToByte with base 16 throws on any non-hex pair, and the catch below
                ' turns that into -1.
                aBytes(i) = Convert.ToByte(sHex.Substring((i * 2), 2), 16)
            Next

        Catch ex As Exception
            Return -1
        End Try

        Return aBytes.Length
    End Function

End Class
