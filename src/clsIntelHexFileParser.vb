Imports System.IO
Imports GarroVik.Communication.Communication
Imports GarroVik.Communication.ControlBox

''' <summary>
''' Parses Intel HEX text into one or more flash data blocks. It then makes the first block whose
''' application header parses the main FlashData, and keeps the other blocks as its additional data
''' blocks.
''' </summary>
Public Class clsIntelHexFileParser
    Implements IHexFileParser

#Region "Constants"
    'SPECIFICATION: Intel Hex File Format

    'Defines the data size of one single file [bytes]
    Private Const C_IHEX_MAX_DATA_LEN As Integer = 32

    'Defines the maxium length of one line (record) in the hex file
    Private Const C_IHEX_MAX_REC_LEN As Integer = 75

    'Defines the minimum length of one line (record) in the hex file
    Private Const C_IHEX_MIN_REC_LEN As Integer = 11

    'Defines the maximum offset
    Private Const C_IHEX_MAX_OFFSET As Integer = &HFFFF

    'Defines the type "DATA"
    Private Const C_IHEX_TYPE_DATA As Integer = 0

    'Defines the type "EOF"
    Private Const C_IHEX_TYPE_EOF As Integer = 1

    'Defines the type "SEGMENT ADDRESS RECORD"
    Private Const C_IHEX_TYPE_SEGMENT As Integer = 2

    'Defines the type "LINEAR ADDRESS RECORD"
    Private Const C_IHEX_TYPE_LINADDR As Integer = 4

    'Defines the length of the line start marker
    Private Const C_STARTMARKER_LENGTH As Integer = 1

    'Defines the length of the RECLEN tag
    Private Const C_RECLEN_LENGTH As Integer = 2

    'Defines the length of the OFFSET tag
    Private Const C_OFFSET_LENGTH As Integer = 4

    'Defines the length of the RECTYP tag
    Private Const C_RECTYP_LENGTH As Integer = 2

    'Defines the start marker
    Private Const C_STARTMARKER As Integer = &H3A

#End Region

    'current address calculated from segment/linear address record field and data record's offset field
    Private Shared intAddress As Integer = 0
    'current segment address set by a segment/linear address record
    Private Shared intSegmentAddress As Integer = 0

#Region "Constructors"
    'Default constructor
    'Note: Required by deserialization of object (dataserialization inside remoting)
    'See also how serialization works at: http://msdn.microsoft.com/library/en-us/cpconSerialization.asp?frame=true
    Public Sub New()
        Me.FlashData = New clsFlashData
        ' An empty array, not Nothing, so the Length checks in readHexData can run before any file
        ' has been read.
        Me.FlashDataBlocks = New clsFlashData() {}
        Me.FilePath = ""
    End Sub

    'Constructor
    Public Sub New(ByRef oFlashDataObject As clsFlashDataAbstract)
        Me.FlashData = New clsFlashData
        Me.FlashDataBlocks = New clsFlashData() {}
        Me.FilePath = ""
        ' The supplied object replaces the default block created above.
        Me.FlashData = oFlashDataObject
    End Sub
#End Region

#Region "Properties"

    Public ReadOnly Property AppInfoHeader() As IAppInfoHeader Implements IHexFileParser.AppInfoHeader
        Get
            Return FlashData.AppHeaderInfoParser.AppInfoHeader
        End Get
    End Property

    'Flashdata object
    Public Property FlashData() As clsFlashDataAbstract Implements IHexFileParser.FlashData

    'Datablocks of flashed data objects
    Friend Property FlashDataBlocks() As clsFlashDataAbstract()

    'Defines the file path
    Protected Property FilePath As String Implements IHexFileParser.FilePath

#End Region

#Region "Public methods"
    'Reads Intel Hex Image Data and stores it in clsFlashData objects()

    'SPECIFICATION
    'Hex File Line Format
    ':aaaattdddd...ddbb
    ':         - Start marker
    'aaaa      - Byte count
    'tt        - Type (00=Data, 01=End of File, 04=extended Linear Address Record)
    'dddddd    - Data
    'bb        - Modulo 256 checksum

    'Two special data record (reset vectors) are implemented: 
    'Segment Address Record / Extended Segment Address Record
    ':aaaa040000bb
    'Start Segment Address Record
    ':aaaa030000dddddddd
    'Extended Linear Address Record 
    ':aaaa020000dddd 

    Public Function readHexData(ByVal strHexData As String, ByVal bIgnoreAppHeaderCheck As Boolean) As enCommunicationErrors Implements IHexFileParser.readHexData
        'Variable that holds the actual error state
        Dim enResult As enCommunicationErrors = enCommunicationErrors.OK
        'Variable that indicates if EOF record was reached
        Dim bolEOF As Boolean = False
        ' Int32.MaxValue makes the first data address always lower the start address. LastAddress
        ' starts at 0 so any data raises it.
        FlashData.FirstStartAddress = Int32.MaxValue
        FlashData.LastAddress = 0
        FilePath = "embedded"
        Me.FlashDataBlocks = New clsFlashData() {}
        Try
            'Create a StringReader for the given StringBuilder
            Dim srHexData As New StringReader(strHexData)
            'Set address pointer to zero
            intAddress = 0
            ' Both fields are Shared. They keep values from any earlier parse on any instance
            ' unless they are reset here.
            intSegmentAddress = 0
            'Read the file linewise
            Try
                ' Peek returns -1 at end of text, which ends the loop.
                Do While (srHexData.Peek() >= 0)
                    enResult = parseHexFileLine(srHexData.ReadLine, bolEOF)
                    ' Parsing stops at the first bad record or at the EOF record. Lines after EOF
                    ' are never read.
                    If enResult <> enCommunicationErrors.OK OrElse bolEOF = True Then
                        Exit Do
                    End If
                Loop
            Catch ex As Exception
                'Something went wrong during parsing of the file
                enResult = enCommunicationErrors.FLASHIMAGE_PARSING_ERROR
            End Try
            'Close the file
            srHexData.Close()
        Catch ex As Exception
            'Something went wrong during opening of the file
            enResult = enCommunicationErrors.FLASHIMAGE_PARSING_ERROR
        End Try

        'Fix App Header
        If enResult = enCommunicationErrors.OK Then
            ' Only the first block whose header parses OK becomes FlashData. Every other block,
            ' valid or not, goes to AdditionalDataBlocks. When the header check is skipped,
            ' enResult stays OK, so the first block is chosen.
            If Me.FlashDataBlocks.Length > 1 Then
                Dim oAdditionalDataBlocks As New List(Of clsFlashDataAbstract)
                Dim bFlashDataFound As Boolean = False
                For Each FlashDataBlock As clsFlashDataAbstract In Me.FlashDataBlocks
                    If bIgnoreAppHeaderCheck = False Then
                        enResult = FlashDataBlock.parseAppHeader()
                    Else
                        'do not parse app header for bootloader (raw data). Create a NotImplemented AppInfoHeader, otherwise use an empty header
                        FlashDataBlock.AppHeaderInfoParser.AppInfoHeader = New clsAppInfoHeaderNotImplemented
                    End If
                    If enResult = enCommunicationErrors.OK And bFlashDataFound = False Then
                        Me.FlashData = FlashDataBlock
                        bFlashDataFound = True
                    Else
                        oAdditionalDataBlocks.Add(FlashDataBlock)
                    End If
                Next
                If bFlashDataFound Then
                    ' Reset because enResult may still hold the header error of the last block
                    ' checked.
                    enResult = enCommunicationErrors.OK
                    Me.FlashData.AdditionalDataBlocks = oAdditionalDataBlocks
                Else
                    ' No block carried a parsable application header.
                    enResult = enCommunicationErrors.FLASHIMAGE_INCOMPATIBLE_ERROR
                End If
            ElseIf Me.FlashDataBlocks.Length = 1 Then
                ' With a single block its header result is returned directly, with no fallback
                ' block.
                Me.FlashData = Me.FlashDataBlocks(0)
                If bIgnoreAppHeaderCheck = False Then
                    enResult = Me.FlashData.parseAppHeader()
                Else
                    'do not parse app header for bootloader (raw data). Create a NotImplemented AppInfoHeader, otherwise use an empty header
                    Me.FlashData.AppHeaderInfoParser.AppInfoHeader = New clsAppInfoHeaderNotImplemented
                End If
            Else
                'No Flashdata found!
                enResult = enCommunicationErrors.FLASHIMAGE_INCOMPATIBLE_ERROR
            End If

        End If


        'Return the result
        Return enResult
    End Function

    ''' <summary>
    ''' Defaults to checking the application header.
    ''' </summary>
    Public Function readHexData(ByVal strHexData As String) As enCommunicationErrors Implements IHexFileParser.readHexData
        Return Me.readHexData(strHexData, False)
    End Function

    'Reads an Intel Hex file into a Flashdata object
    Public Function readHexFile(ByVal strPath As String, ByVal bIgnoreAppHeaderCheck As Boolean) As enCommunicationErrors Implements IHexFileParser.readHexFile
        'Variable that holds the actual error state
        Dim enResult As enCommunicationErrors = enCommunicationErrors.OK
        'Variable that indicates if EOA record was reached
        Dim bolEOF As Boolean = False
        'Get validated full path
        Dim strAbsolutePath As String = ""
        Try
            ' GetFullPath throws on malformed or unsupported paths. That is reported as a read
            ' error, not a parse error.
            strAbsolutePath = Path.GetFullPath(strPath)
        Catch ex As Exception
            Return enCommunicationErrors.FLASHIMAGE_READ_ERROR
        End Try

        'Check if file exists
        If File.Exists(strAbsolutePath) Then
            FilePath = strAbsolutePath
            FlashData.FirstStartAddress = Int32.MaxValue
            FlashData.LastAddress = 0
            ' Without this, the first valid line would not create a fresh block list and blocks
            ' from an earlier read would be reused.
            FlashDataBlocks = Nothing
            Try
                Dim fInputFileFI As New FileInfo(strAbsolutePath)
                'Create a filestream object
                Dim fsInputHexFile As New FileStream(strAbsolutePath, FileMode.Open, FileAccess.Read)
                'Create a StreamReader for this file object
                Dim srHexFile As New StreamReader(fsInputHexFile)
                'Set address pointer to zero
                intAddress = 0
                intSegmentAddress = 0
                'Read the file linewise
                Try
                    Do Until srHexFile.EndOfStream
                        enResult = parseHexFileLine(srHexFile.ReadLine, bolEOF)
                        If enResult <> enCommunicationErrors.OK OrElse bolEOF = True Then
                            Exit Do
                        End If
                    Loop
                Catch ex As Exception
                    'Something went wrong during parsing of the file
                    enResult = enCommunicationErrors.FLASHIMAGE_PARSING_ERROR
                End Try
                'Close the file
                srHexFile.Close()
                fsInputHexFile.Close()
            Catch ex As Exception
                'Something went wrong during opening of the file
                enResult = enCommunicationErrors.FLASHIMAGE_PARSING_ERROR
            End Try
        Else
            ' A missing file leaves all flash data unchanged.
            enResult = enCommunicationErrors.FLASHIMAGE_READ_ERROR
        End If

        'Fix App Header
        If enResult = enCommunicationErrors.OK Then
            ' The list is still Nothing when the file had no valid record line, for example an
            ' empty file.
            If Me.FlashDataBlocks IsNot Nothing AndAlso Me.FlashDataBlocks.Length > 1 Then
                Dim oAdditionalDataBlocks As New List(Of clsFlashDataAbstract)
                Dim bFlashDataFound As Boolean = False
                For Each FlashDataBlock As clsFlashDataAbstract In Me.FlashDataBlocks
                    If bIgnoreAppHeaderCheck = False Then
                        enResult = FlashDataBlock.parseAppHeader()
                    Else
                        'do not parse app header for bootloader (raw data). Create a NotImplemented AppInfoHeader, otherwise use an empty header
                        FlashDataBlock.AppHeaderInfoParser.AppInfoHeader = New clsAppInfoHeaderNotImplemented
                    End If
                    If enResult = enCommunicationErrors.OK And bFlashDataFound = False Then
                        Me.FlashData = FlashDataBlock
                        bFlashDataFound = True
                    Else
                        oAdditionalDataBlocks.Add(FlashDataBlock)
                    End If
                Next
                If bFlashDataFound Then
                    enResult = enCommunicationErrors.OK
                    Me.FlashData.AdditionalDataBlocks = oAdditionalDataBlocks
                Else
                    enResult = enCommunicationErrors.FLASHIMAGE_INCOMPATIBLE_ERROR
                End If
            ElseIf Me.FlashDataBlocks IsNot Nothing AndAlso Me.FlashDataBlocks.Length = 1 Then
                Me.FlashData = Me.FlashDataBlocks(0)
                If bIgnoreAppHeaderCheck = False Then
                    enResult = Me.FlashData.parseAppHeader()
                Else
                    'do not parse app header for bootloader (raw data). Create a NotImplemented AppInfoHeader, otherwise use an empty header
                    Me.FlashData.AppHeaderInfoParser.AppInfoHeader = New clsAppInfoHeaderNotImplemented
                End If
            Else
                'No Flashdata found!
                enResult = enCommunicationErrors.FLASHIMAGE_INCOMPATIBLE_ERROR
            End If
        End If
        'Return the result
        Return enResult
    End Function

    'Reads an Intel Hex file into a Flashdata object
    Public Function readHexFile(ByVal strPath As String) As enCommunicationErrors Implements IHexFileParser.readHexFile
        ' Defaults to checking the application header.
        Return Me.readHexFile(strPath, False)
    End Function

#End Region

#Region "Private methods"

#Region "Managed Methods"

    ''' <summary>
    ''' Parses one line into the current block and widens that block's first and last address. It
    ''' reports EOF through bEOF.
    ''' </summary>
    Private Function parseHexFileLine(ByVal strHexRecordLine As String, ByRef bEOF As Boolean) As enCommunicationErrors
        'Variable that holds the actual error state
        Dim enResult As enCommunicationErrors = enCommunicationErrors.OK

        ' Static, so it keeps pointing at the block last used, from line to line and from one read
        ' to the next on this instance. Lines that are not data records still update that block's
        ' address range.
        Static oCurrentFlashDataBlock As clsFlashDataAbstract = Nothing

        Dim intLength As Integer = 0

        ' The -1 is not a record type. If the line is rejected before a type is set, the
        ' DATA_RECORD test below stays false.
        Dim intRecType As enRecordType = CType(-1, enRecordType)

        'Parse the line into the current flashdata block
        enResult = parseHexFileLine(strHexRecordLine, bEOF, intLength, intRecType, oCurrentFlashDataBlock)

        ' Still Nothing only when the first line failed validation. In that case the specific
        ' record error is replaced by FLASHIMAGE_GENERAL_ERROR.
        If oCurrentFlashDataBlock IsNot Nothing Then
            If enResult = enCommunicationErrors.OK Then
                If bEOF Then
                    Return enResult
                End If
                'Update FirstStart Address and LastAddress
                If intAddress < oCurrentFlashDataBlock.FirstStartAddress AndAlso intRecType = enRecordType.DATA_RECORD Then
                    oCurrentFlashDataBlock.FirstStartAddress = intAddress
                End If
                ' A 16-byte data record at 0x1000 gives a last address of 0x100F. For other
                ' records intLength is 0, so the value tested is intAddress - 1.
                If intAddress + intLength - 1 > oCurrentFlashDataBlock.LastAddress Then
                    oCurrentFlashDataBlock.LastAddress = intAddress + intLength - 1
                End If
            Else
                Return enResult
            End If
        Else
            enResult = enCommunicationErrors.FLASHIMAGE_GENERAL_ERROR
        End If

        Return enResult
    End Function

    ''' <summary>
    ''' Applies one validated record. Data records are copied into the matching block; address
    ''' records set the base for later data records.
    ''' </summary>
    Private Function parseHexFileLine(ByVal strRecordLine As String, ByRef bEOF As Boolean, ByRef intByteCount As Integer, ByRef intRecordType As enRecordType, ByRef oCurrentFlashDataBlock As clsFlashDataAbstract) As enCommunicationErrors
        'Variable that holds the actual error state
        Dim enResult As enCommunicationErrors = enCommunicationErrors.OK

        Dim outByteCount As Integer = 0
        Dim outOffset As Integer = 0
        Dim outRecordType As enRecordType = enRecordType.DATA_RECORD
        Dim outDataArray As Byte() = Nothing
        Dim intChecksum As Integer = 0
        bEOF = False
        intByteCount = 0

        'Check if line is Hex line
        enResult = Me.checkRecordLine(strRecordLine, outByteCount, outOffset, outRecordType, outDataArray, intChecksum)

        If enResult = enCommunicationErrors.OK Then
            'First flashdata block must be initialized
            If FlashDataBlocks Is Nothing OrElse FlashDataBlocks.Length = 0 Then
                ' The first valid line of any type creates block 0. A block therefore exists
                ' before any data record arrives, and that empty block takes the first data.
                oCurrentFlashDataBlock = New clsFlashData
                ReDim FlashDataBlocks(0)
                FlashDataBlocks(0) = oCurrentFlashDataBlock
            End If
            intRecordType = outRecordType
            'Choice on record type
            Select Case outRecordType
                Case enRecordType.START_LINEAR_ADDRESS_RECORD
                    'Start address is ignored

                Case enRecordType.DATA_RECORD
                    'Calculate the absolute address
                    intAddress = intSegmentAddress + outOffset
                    'Check if all space is initialized
                    If Me.FlashDataBlocks Is Nothing OrElse Me.FlashDataBlocks.Length = 0 Then
                        'First block!
                        oCurrentFlashDataBlock = New clsFlashData
                        ReDim FlashDataBlocks(0)
                        FlashDataBlocks(0) = oCurrentFlashDataBlock
                    Else
                        'block already initialised => find block to fit the current address
                        Dim bNewBlockAquired As Boolean = False
                        For Each BlockItem As clsFlashDataAbstract In Me.FlashDataBlocks
                            ' An unused block accepts any address. The loop does not stop at the
                            ' first match, so when several blocks qualify, the last one in the
                            ' array wins.
                            If BlockItem.Empty OrElse ((intAddress >= BlockItem.BlockStartAddress) And (intAddress <= BlockItem.BlockEndAddress)) Then
                                oCurrentFlashDataBlock = BlockItem
                                bNewBlockAquired = True
                            End If
                        Next

                        'if no fitting block is available, a new one is created
                        If Not bNewBlockAquired OrElse oCurrentFlashDataBlock Is Nothing Then
                            'add new memory chunk
                            oCurrentFlashDataBlock = New clsFlashData
                            ' Grows the array by one and keeps the existing blocks, so the new
                            ' block is the last element.
                            ReDim Preserve Me.FlashDataBlocks(Me.FlashDataBlocks.Length)
                            Me.FlashDataBlocks(Me.FlashDataBlocks.Length - 1) = oCurrentFlashDataBlock
                        End If
                    End If

                    ' Reduces the absolute address to its position inside a 0x80000-byte (512 KiB)
                    ' window. For example, 0x00081234 gives 0x1234. If the copy would run past the
                    ' end of FlashImageData, Array.Copy throws, and the caller turns that into
                    ' FLASHIMAGE_PARSING_ERROR.
                    Dim offset As Integer = intAddress Mod clsFlashImageStructure.C_ADDRESSMODULO
                    'Copy data directly into array
                    Array.Copy(outDataArray, 0, oCurrentFlashDataBlock.FlashImageData, offset, outDataArray.Length)

                    ' Marking the block as used stops a later record at an unrelated address from
                    ' claiming it through the Empty test.
                    If oCurrentFlashDataBlock.Empty Then
                        oCurrentFlashDataBlock.Empty = False
                    End If

                    'Return the size of the current data segment
                    intByteCount = outDataArray.Length

                Case enRecordType.EOF_RECORD
                    'Tell the calling procedure that EOF is reached
                    bEOF = True

                Case enRecordType.EXTENDED_SEGMENT_ADDRESS_RECORD
                    ' The segment base is the record value times 16. For example, 0x1200 gives a
                    ' base of 0x12000, and a data offset of 0x0034 then lands at 0x12034.
                    intSegmentAddress = clsFlashToolTools.ConvertByteArray2Int(outDataArray, 0, outDataArray.Length, True, False) * 16

                Case enRecordType.EXTENDED_LINEAR_ADDRESS_RECORD
                    ' The linear base is the record value times 65536. For example, 0x0001 gives
                    ' 0x10000, and a data offset of 0x0010 lands at 0x10010.
                    intSegmentAddress = clsFlashToolTools.ConvertByteArray2Int(outDataArray, 0, outDataArray.Length, True, False) * 64 * 1024

                Case enRecordType.START_SEGMENT_ADDRESS_RECORD
                    'Ignore all other record types

                Case Else
                    'Ignore all other record types

            End Select
        End If
        Return enResult
    End Function

    ''' <summary>
    ''' Validates one record line and returns its fields. The line must be odd in length (':' plus
    ''' hex pairs), at least 11 characters (':' + count + offset + type + checksum) and at most 75
    ''' (11 + 32 data bytes × 2).
    ''' </summary>
    Private Function checkRecordLine(ByVal strRecordLine As String, ByRef intRECLEN As Integer, ByRef intOffset As Integer, ByRef intRECTYP As enRecordType, ByRef btarData() As Byte, Optional ByRef intChecksum As Integer = 0) As enCommunicationErrors
        'Variable that holds the actual error state
        Dim enResult As enCommunicationErrors = enCommunicationErrors.OK
        'Get the actual record line length
        Dim intLineLength As Integer = strRecordLine.Length
        'Test if length of record line is within limits
        If intLineLength < C_IHEX_MIN_REC_LEN Then
            'The record line is to short
            enResult = enCommunicationErrors.RECORDLINE_LENGTH_ERROR
        ElseIf intLineLength > C_IHEX_MAX_REC_LEN Then
            'The record line is to long
            enResult = enCommunicationErrors.RECORDLINE_LENGTH_ERROR
        ElseIf (intLineLength Mod 2) <> 1 Then
            'The record line length must always be uneven
            enResult = enCommunicationErrors.RECORDLINE_LENGTH_ERROR
        End If
        'Test if the line begins with the record mark
        If enResult = enCommunicationErrors.OK Then
            ' Every record must begin with ':'. Leading whitespace is not skipped.
            If strRecordLine.StartsWith(":") = False Then
                'No record mark found!
                enResult = enCommunicationErrors.RECORDLINE_PREFIX_ERROR
            End If
        End If
        'Test if the data field has the correct size
        If enResult = enCommunicationErrors.OK Then
            'Convert the data bytelength (hex string) into integer
            intRECLEN = Integer.Parse(strRecordLine.Substring(C_STARTMARKER_LENGTH, C_RECLEN_LENGTH), Globalization.NumberStyles.HexNumber)
            'Convert the data offset (hex string) into integer
            intOffset = Integer.Parse(strRecordLine.Substring(C_STARTMARKER_LENGTH + C_RECLEN_LENGTH, C_OFFSET_LENGTH), Globalization.NumberStyles.HexNumber)

            'If data bytelength found > C_IHEX_MAX_DATA_LEN 
            If intRECLEN > C_IHEX_MAX_DATA_LEN Then
                ' Data records longer than 32 bytes are rejected, matching the 75-character line
                ' limit.
                enResult = enCommunicationErrors.RECORDLINE_LENGTH_ERROR
            End If
            If intOffset > C_IHEX_MAX_OFFSET Then
                enResult = enCommunicationErrors.RECORDLINE_OFFSET_ERROR
            End If
        End If

        'Check if type of data record is correct
        If enResult = enCommunicationErrors.OK Then
            'Convert the record type (hex string) into integer
            intRECTYP = CType(Integer.Parse(strRecordLine.Substring(C_STARTMARKER_LENGTH + C_RECLEN_LENGTH + C_OFFSET_LENGTH, C_RECTYP_LENGTH), Globalization.NumberStyles.HexNumber), enRecordType)

            ' Types 00 to 05 pass. Any other type, such as 06, is rejected.
            Select Case intRECTYP
                Case enRecordType.DATA_RECORD
                Case enRecordType.EOF_RECORD
                Case enRecordType.EXTENDED_SEGMENT_ADDRESS_RECORD
                Case enRecordType.START_SEGMENT_ADDRESS_RECORD
                Case enRecordType.EXTENDED_LINEAR_ADDRESS_RECORD
                Case enRecordType.START_LINEAR_ADDRESS_RECORD
                Case Else
                    enResult = enCommunicationErrors.RECORDLINE_UNKNOWN_RECTYPE_ERROR
            End Select

            'Check checksum
            If enResult = enCommunicationErrors.OK Then
                intChecksum = 0
                'loop thru whole record line
                Dim i As Integer = 1
                ' Sums every byte after ':', including the checksum, modulo 256. A valid line sums
                ' to 0. For example, ":00000001FF" gives 0x00+0x00+0x00+0x01+0xFF = 0x100, which
                ' is 0 modulo 256. A non-hex character makes Integer.Parse throw, and the reader
                ' reports that as a parsing error.
                Do While i <= intLineLength - 1
                    intChecksum = (intChecksum + Integer.Parse(strRecordLine.Substring(i, 2), Globalization.NumberStyles.HexNumber)) Mod 256
                    i = i + 2
                Loop
                'Checksum must be 0
                If intChecksum <> 0 Then
                    enResult = enCommunicationErrors.RECORDLINE_CHECKSUM_ERROR
                End If
            End If

            'Extract data bytes 
            If enResult = enCommunicationErrors.OK Then
                'prepare array
                ReDim btarData(intRECLEN - 1)
                'loop thru data
                Dim intStartIndex As Integer = C_STARTMARKER_LENGTH + C_RECLEN_LENGTH + C_OFFSET_LENGTH + C_RECTYP_LENGTH
                Dim i As Integer = 0
                Do While i <= (intRECLEN - 1)
                    Integer.Parse(strRecordLine.Substring(intStartIndex + (i * 2), 2), Globalization.NumberStyles.HexNumber)
                    ' Data bytes start at index 9, after ':', count, offset and type. If the count
                    ' claims more bytes than the line holds, Substring throws.
                    btarData(i) = Byte.Parse(strRecordLine.Substring(intStartIndex + (i * 2), 2), Globalization.NumberStyles.HexNumber)
                    i += 1
                Loop
            End If
        End If
        Return enResult
    End Function

    Private Shared Function CalculateChecksumCRC16CCITT(ByVal intChecksum As Integer, ByVal aData As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer, Optional ByVal iInitChecksum As Integer = 0) As Integer
        intChecksum = iInitChecksum

        'CRC-16-CCITT
        'X16+X12+X5+1

        Dim i As Integer
        Dim iValue As Integer
        For i = 0 To iLength - 1
            iValue = (aData(iOffset + i) * 256) And C_IHEX_MAX_OFFSET
            For bit = 0 To 7
                If ((intChecksum Xor iValue) And &H8000) = &H8000 Then
                    intChecksum = ((intChecksum * 2) And &HFFFF) Xor &H1021
                Else
                    intChecksum = (intChecksum * 2) And &HFFFF
                End If
                iValue = iValue * 2
            Next bit
        Next i


        'Return resulting checksum (16 bit value)
        CalculateChecksumCRC16CCITT = intChecksum And C_IHEX_MAX_OFFSET
    End Function

    Public Function getSupportedDeviceClasses() As EnumDeviceClass Implements IHexFileParser.getSupportedDeviceClasses
        Dim supportedDeviceClasses As EnumDeviceClass = 0
        If Not FlashData Is Nothing Then
            For Each item As clsAppInfoHeaderAbstract.clsProductInfoTableEntry In FlashData.AppHeaderInfoParser.AppInfoHeader.SupportedProductInfoList
                ' Each product entry adds the device class of every matching supported device. The
                ' result is 0 when nothing matches or when FlashData is Nothing.
                SupportedDevices.ForEach(Sub(s) If CType(item.ProductType, EnumInternalDeviceIdentifier) = s.InternalProductType Then supportedDeviceClasses = supportedDeviceClasses Or s.DeviceClass)
            Next
        End If
        Return supportedDeviceClasses
    End Function

    Public Overrides Function ToString() As String Implements IHexFileParser.ToString
        Dim strResult As String = ""
        ' If reading the header throws, text already appended stays in the result and the fallback
        ' lines follow it.
        Try
            strResult &= "File Type:" & vbTab & "Intel Hex Image file" & vbNewLine & vbNewLine
            strResult &= "File:" & vbTab & FilePath & vbNewLine & vbNewLine
            strResult &= Me.AppInfoHeader.ToString()
        Catch ex As Exception
            strResult &= "File:" & vbTab & vbTab & FilePath & vbNewLine & vbNewLine
            strResult &= "No further info available!"
        End Try
        Return strResult
    End Function
#End Region

#Region "Autogenerated Methods"

#Region "Intel Hex File Bytes and Records"

    'Record types
    Private Enum enRecordType
        'Defines the type "DATA"
        DATA_RECORD = 0
        'Defines the type "EOF"
        EOF_RECORD = 1
        'Defines the type "EXTENDED SEGMENT ADDRESS RECORD"
        EXTENDED_SEGMENT_ADDRESS_RECORD = 2
        'Defines the type "START SEGMENT ADDRESS RECORD"
        START_SEGMENT_ADDRESS_RECORD = 3
        'Defines the type "EXTENDED LINEAR ADDRESS RECORD"
        EXTENDED_LINEAR_ADDRESS_RECORD = 4
        'Defines the type "START LINEAR ADDRESS RECORD"
        START_LINEAR_ADDRESS_RECORD = 5
    End Enum

#End Region

#End Region

#End Region

End Class
