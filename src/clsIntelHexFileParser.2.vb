' Parses Intel HEX text, taken from a string or from a file, into one or more clsFlashData blocks,
' one line at a time. readHexData and readHexFile reset the parse state and feed each line to the
' three-argument parseHexFileLine. That wrapper calls the six-argument overload, which validates
' the line through checkRecordLine, tracks address records and copies data bytes into the block
' whose address range covers them. The wrapper then widens that block's FirstStartAddress and
' LastAddress. After the last line, the first block whose app header reads without error becomes
' FlashData, and every other block goes to AddtionalDataBlocks. The running address lives in two
' Shared fields, so every instance of the class works on the same values.
Imports Garrovik.Communication

Public Class clsIntelHexFileParser
    Implements IHexFileParser

#Region " Constants "
    ' Intel HEX Limits
    Private Const C_IHEX_MAX_DATA_LEN As Integer = 32
    ''' <summary>
    ''' A full record is 1 start character, plus 2 + 4 + 2 header hex characters, plus 32 data bytes
    ''' written as 64 characters, plus 2 checksum characters, which gives 75.
    ''' </summary>
    Private Const C_IHEX_MAX_REC_LEN As Integer = 75
    ''' <summary>
    ''' The smallest record has no data bytes: 1 + 2 + 4 + 2 + 2 = 11 characters.
    ''' </summary>
    Private Const C_IHEX_MIN_REC_LEN As Integer = 11
    ''' <summary>
    ''' Also serves as the 16-bit mask in CalculateChecksumCRC16CCITT.
    ''' </summary>
    Private Const C_IHEX_MAX_OFFSET As Integer = 65535

    ' Intel HEX Record Types
    Private Const C_IHEX_TYPE_DATA As Integer = 0
    Private Const C_IHEX_TYPE_EOF As Integer = 1
    Private Const C_IHEX_TYPE_SEGMENT As Integer = 2
    Private Const C_IHEX_TYPE_LINADDR As Integer = 4

    ' Intel HEX Line Parts
    Private Const C_STARTMARKER_LENGTH As Integer = 1
    ''' <summary>
    ''' These widths are counted in hex characters, so the fields start at character positions 1, 3,
    ''' 7 and 9 of a line.
    ''' </summary>
    Private Const C_RECLEN_LENGTH As Integer = 2
    Private Const C_OFFSET_LENGTH As Integer = 4
    Private Const C_RECTYP_LENGTH As Integer = 2
    Private Const C_STARTMARKER As Integer = 58
#End Region

#Region " Fields "
    ''' <summary>
    ''' Holds the absolute address of the most recent data record. It keeps that value through the
    ''' address and EOF records that follow it. Each read resets it to 0 because, being Shared, it
    ''' would otherwise carry over from an earlier parse on any instance.
    ''' </summary>
    Private Shared intAddress As Integer = 0
    ''' <summary>
    ''' Base added to every data record offset. A type 2 record sets it to value × 16 and a type 4
    ''' record sets it to value × 65536.
    ''' </summary>
    Private Shared intSegmentAddress As Integer = 0
#End Region

#Region " Enums "
    ''' <summary>
    ''' The values match the record type field. checkRecordLine accepts types 0 to 5, but the parser
    ''' acts only on 0, 1, 2 and 4. Types 3 and 5 pass validation and otherwise have no effect.
    ''' </summary>
    Private Enum enRecordType
        DATA_RECORD = 0
        EOF_RECORD = 1
        EXTENDED_SEGMENT_ADDRESS_RECORD = 2
        START_SEGMENT_ADDRESS_RECORD = 3
        EXTENDED_LINEAR_ADDRESS_RECORD = 4
        START_LINEAR_ADDRESS_RECORD = 5
    End Enum
#End Region

#Region " Constructor "
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Keeps the given object as FlashData. A later successful read replaces FlashData with a
    ''' parsed block.
    ''' </summary>
    Public Sub New(ByRef oFlashDataObject As clsFlashData)
        Me.FlashData = oFlashDataObject
    End Sub
#End Region

#Region " Properties "
    ''' <summary>
    ''' Delegates to the current FlashData, so after a read it reports the header of whichever block
    ''' was selected as the main one.
    ''' </summary>
    Public ReadOnly Property AppInfoHeader As IAppInfoHeader Implements IHexFileParser.AppInfoHeader
        Get
            Return Me.FlashData.AppInfoHeader
        End Get
    End Property

    Public Property FlashData As clsFlashData = New clsFlashData() Implements IHexFileParser.FlashData
    ''' <summary>
    ''' Filled while parsing. It is emptied at the start of each read and grows by one entry
    ''' whenever a data record falls outside every existing block's range.
    ''' </summary>
    Friend Property FlashDataBlocks As clsFlashData() = New clsFlashData() {}
    Protected Property FilePath As String = ""
#End Region

#Region " Functions "
    ''' <summary>
    ''' Parses the whole string line by line and then picks the main block. When
    ''' bIgnoreAppHeaderCheck is True, no header is read and the first parsed block simply becomes
    ''' FlashData.
    ''' </summary>
    Public Function readHexData(strHexData As String, bIgnoreAppHeaderCheck As Boolean) As enFlashToolErrors Implements IHexFileParser.readHexData
        Dim tmpReturn As enFlashToolErrors = enFlashToolErrors.OK
        Dim bEOF As Boolean = False

        ' Integer.MaxValue acts as a sentinel, so the first data address seen is always lower and
        ' gets stored.
        Me.FlashData.FirstStartAddress = Integer.MaxValue
        Me.FlashData.LastAddress = 0
        Me.FilePath = "embedded"
        Me.FlashDataBlocks = New clsFlashData() {}

        Try
            Dim oStringpReader As New System.IO.StringReader(strHexData)
            intAddress = 0 ' Hex file always starts with 0 in an Intel Hex file
            intSegmentAddress = 0 ' Hex file always starts with Segment 0 in an Intel Hex file
            Dim bIsFirstLine As Boolean = True
            Try
                While oStringpReader.Peek() >= 0
                    ' Only the first line gets bFirst = True. That lets its data go into the block
                    ' created for it without opening another block.
                    tmpReturn = parseHexFileLine(oStringpReader.ReadLine(), bEOF, bIsFirstLine)
                    bIsFirstLine = False
                    ' Parsing stops at the first failing line or at the EOF record. Lines after an
                    ' EOF record are never read.
                    If tmpReturn <> enFlashToolErrors.OK OrElse bEOF = True Then
                        Exit While
                    End If
                End While

            Catch ex As Exception
                ' Any exception while parsing becomes a parsing error. For example, non-hex
                ' characters make Int32.Parse throw, and data placed beyond FlashImageData makes
                ' Array.Copy throw.
                tmpReturn = enFlashToolErrors.FLASHIMAGE_PARSING_ERROR
            End Try
            oStringpReader.Close()

        Catch ex As Exception
            tmpReturn = enFlashToolErrors.FLASHIMAGE_PARSING_ERROR
        End Try

        If tmpReturn = enFlashToolErrors.OK Then
            If FlashDataBlocks.Length > 1 Then
                Dim aoAddtionalDatablocks As List(Of clsFlashData) = New List(Of clsFlashData)
                Dim bFirstbankfound As Boolean = False
                For Each o In FlashDataBlocks

                    ' If this is skipped, tmpReturn stays OK for every block, so the first block
                    ' wins.
                    If bIgnoreAppHeaderCheck = False Then
                        tmpReturn = o.readAppHeaderData
                    End If

                    ' For example, with blocks A (header fails), B (OK) and C (OK), FlashData
                    ' becomes B and AddtionalDataBlocks becomes [A, C].
                    If tmpReturn = enFlashToolErrors.OK And bFirstbankfound = False Then
                        Me.FlashData = o
                        bFirstbankfound = True
                    Else
                        aoAddtionalDatablocks.Add(o)
                    End If

                Next
                If bFirstbankfound = True Then
                    ' Discards any header error left over from blocks that were not selected.
                    tmpReturn = enFlashToolErrors.OK
                    Me.FlashData.AddtionalDataBlocks = aoAddtionalDatablocks
                Else
                    tmpReturn = enFlashToolErrors.FLASHIMAGE_INCOMBATIBLE_ERROR
                End If
            ElseIf FlashDataBlocks.Length = 1 Then
                Me.FlashData = FlashDataBlocks(0)
                If bIgnoreAppHeaderCheck = False Then
                    tmpReturn = Me.FlashData.readAppHeaderData
                End If
            Else
                ' No block exists only when no line was processed, for example when the input is
                ' empty.
                tmpReturn = enFlashToolErrors.FLASHIMAGE_INCOMBATIBLE_ERROR
            End If
        End If

        Return tmpReturn
    End Function

    ''' <summary>
    ''' This overload always reads the app header.
    ''' </summary>
    Public Function readHexData(strHexData As String) As enFlashToolErrors Implements IHexFileParser.readHexData
        Return readHexData(strHexData, False)
    End Function

    ''' <summary>
    ''' Same flow as readHexData, but the text comes from a file and the app header is always read.
    ''' FilePath records the absolute path.
    ''' </summary>
    Public Function readHexFile(strPath As String) As enFlashToolErrors Implements IHexFileParser.readHexFile
        Dim tmpReturn As enFlashToolErrors = enFlashToolErrors.OK
        Dim bEOF As Boolean = False
        Dim strAbsPath As String = ""

        Try
            ' GetFullPath throws on an empty or malformed path. The method then returns before any
            ' state is changed.
            strAbsPath = System.IO.Path.GetFullPath(strPath)
        Catch ex As Exception
            Return enFlashToolErrors.FLASHIMAGE_READ_ERROR
        End Try

        ' If the file is missing, the method returns FLASHIMAGE_READ_ERROR and leaves FilePath,
        ' FlashData and FlashDataBlocks untouched.
        If System.IO.File.Exists(strAbsPath) = True Then            ' File exists?
            Me.FilePath = strAbsPath                                ' Save absolute path
            Me.FlashData.FirstStartAddress = Integer.MaxValue
            Me.FlashData.LastAddress = 0
            Me.FlashDataBlocks = New clsFlashData() {}

            Try
                Dim objFileInfo As System.IO.FileInfo = New System.IO.FileInfo(strAbsPath)
                Dim objFileStream As System.IO.FileStream = New System.IO.FileStream(strAbsPath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Dim objStreamReader As System.IO.StreamReader = New System.IO.StreamReader(objFileStream)
                intAddress = 0 ' Hex file always starts with 0 in an Intel Hex file
                intSegmentAddress = 0 ' Hex file always starts with Segment 0 in an Intel Hex file
                Dim bIsFirstLine As Boolean = True
                Try
                    While objStreamReader.EndOfStream = False
                        tmpReturn = parseHexFileLine(objStreamReader.ReadLine(), bEOF, bIsFirstLine)
                        bIsFirstLine = False
                        If tmpReturn <> enFlashToolErrors.OK OrElse bEOF = True Then
                            Exit While
                        End If
                    End While

                Catch ex As Exception
                    tmpReturn = enFlashToolErrors.FLASHIMAGE_PARSING_ERROR
                End Try
                ' The inner Try catches all parse exceptions, so the streams are still closed
                ' after a failing line.
                objStreamReader.Close()
                objFileStream.Close()

            Catch ex As Exception
                tmpReturn = enFlashToolErrors.FLASHIMAGE_PARSING_ERROR
            End Try
        Else
            tmpReturn = enFlashToolErrors.FLASHIMAGE_READ_ERROR
        End If

        If tmpReturn = enFlashToolErrors.OK Then
            If FlashDataBlocks.Length > 1 Then
                Dim aoAddtionalDatablocks As List(Of clsFlashData) = New List(Of clsFlashData)
                Dim bFirstbankfound As Boolean = False
                For Each o In FlashDataBlocks

                    ' Unlike readHexData, the header check here cannot be skipped.
                    tmpReturn = o.readAppHeaderData
                    If tmpReturn = enFlashToolErrors.OK And bFirstbankfound = False Then
                        Me.FlashData = o
                        bFirstbankfound = True
                    Else
                        aoAddtionalDatablocks.Add(o)
                    End If

                Next
                If bFirstbankfound = True Then
                    tmpReturn = enFlashToolErrors.OK
                    Me.FlashData.AddtionalDataBlocks = aoAddtionalDatablocks
                Else
                    tmpReturn = enFlashToolErrors.FLASHIMAGE_INCOMBATIBLE_ERROR
                End If
            ElseIf FlashDataBlocks.Length = 1 Then
                Me.FlashData = FlashDataBlocks(0)
                tmpReturn = Me.FlashData.readAppHeaderData
            Else
                tmpReturn = enFlashToolErrors.FLASHIMAGE_INCOMBATIBLE_ERROR
            End If
        End If

        Return tmpReturn
    End Function

    ''' <summary>
    ''' Wrapper used by both read methods. It parses one line and then extends the current block's
    ''' address range.
    ''' </summary>
    Private Function parseHexFileLine(strHexRecordLine As String, ByRef bEOF As Boolean, bFirst As Boolean) As enFlashToolErrors
        Dim tmpReturn As enFlashToolErrors = enFlashToolErrors.OK
        ' A Static local in an instance method lives per instance. It keeps the block chosen for
        ' the previous line and carries it into the next read on the same instance. It is passed
        ' ByRef so the inner overload can switch blocks.
        Static _currentFlashDataBlock As clsFlashData = Nothing
        Dim intByteCount As Integer = 0
        Dim intRecordType As enRecordType = -1

        ' The argument order differs between the overloads: here bFirst comes before bEOF.
        tmpReturn = parseHexFileLine(strHexRecordLine, bFirst, bEOF, intByteCount, intRecordType, _currentFlashDataBlock)

        ' The block is still Nothing only when no line has yet produced a block, for example when
        ' a fresh instance's first line fails validation. In that case the specific error is
        ' replaced by GENERAL_ERROR.
        If _currentFlashDataBlock IsNot Nothing Then
            If tmpReturn = enFlashToolErrors.OK Then

                If bEOF = True Then
                    Return tmpReturn
                Else
                    ' Only data records may lower the start address. intAddress still holds the
                    ' previous data address when an address or EOF record is processed.
                    If intAddress < _currentFlashDataBlock.FirstStartAddress AndAlso intRecordType = enRecordType.DATA_RECORD Then
                        _currentFlashDataBlock.FirstStartAddress = intAddress
                    End If

                    ' For example, 16 bytes at address 256 give a last address of 271. Non-data
                    ' records report 0 bytes, so their candidate, intAddress − 1, cannot exceed
                    ' the value already set from that address.
                    If (intAddress + intByteCount - 1) > _currentFlashDataBlock.LastAddress Then
                        _currentFlashDataBlock.LastAddress = (intAddress + intByteCount - 1)
                    End If
                End If
            Else
                Return tmpReturn
            End If
        Else
            tmpReturn = enFlashToolErrors.GENERAL_ERROR
        End If

        Return tmpReturn
    End Function

    ''' <summary>
    ''' Validates one record and applies it: it copies data, raises bEOF, or updates the segment
    ''' base. It ensures FlashDataBlocks holds at least one block before any record is applied.
    ''' </summary>
    Private Function parseHexFileLine(strRecordLine As String, bFirst As Boolean, ByRef bEOF As Boolean, ByRef intByteCount As Integer, ByRef intRecordType As enRecordType, ByRef oCurrentFlashDataBlock As clsFlashData) As enFlashToolErrors
        Dim tmpReturn As enFlashToolErrors = enFlashToolErrors.OK
        Dim intRECLEN As Integer = 0
        Dim intOffset As Integer = 0
        Dim intRECTYP As enRecordType = enRecordType.DATA_RECORD
        Dim intAddr As Integer = 0
        Dim arrintDataAr As Byte() = Nothing

        ' Resetting the outputs means non-data records report 0 bytes and no EOF unless they are
        ' the EOF record.
        bEOF = False
        intByteCount = 0

        tmpReturn = checkRecordLine(strRecordLine, intRECLEN, intOffset, intRECTYP, arrintDataAr, intAddr)
        If tmpReturn = enFlashToolErrors.OK Then
            Dim intAddressOffset As Integer

            ' Creates the first block on the first valid line, even when that line is an address
            ' record.
            If Me.FlashDataBlocks Is Nothing OrElse Me.FlashDataBlocks.Length = 0 Then
                oCurrentFlashDataBlock = New clsFlashData()
                Me.FlashDataBlocks = New clsFlashData() {oCurrentFlashDataBlock}
            End If
            intRecordType = intRECTYP

            Select Case intRECTYP

                Case enRecordType.DATA_RECORD

                    ' Consider segment
                    intAddress = intSegmentAddress + intOffset

                    ' Check array
                    If Me.FlashDataBlocks Is Nothing OrElse Me.FlashDataBlocks.Length = 0 Then
                        ' Create array if not already created
                        oCurrentFlashDataBlock = New clsFlashData()
                        Me.FlashDataBlocks = New clsFlashData() {oCurrentFlashDataBlock}

                    Else

                        Dim bAddressMatches As Boolean = False
                        ' Search a Datablock with the right address
                        For Each o In FlashDataBlocks
                            ' The loop does not exit on a match, so if ranges overlap, the last
                            ' matching block wins.
                            If intAddress >= o.BlockStartAddress And intAddress <= o.BlockEndAddress Then
                                oCurrentFlashDataBlock = o
                                bAddressMatches = True
                            End If
                        Next

                        ' On the first line the block created above is used even when no range
                        ' matched.
                        If bFirst = False Then

                            ' An address outside every range opens a new block, which then becomes
                            ' current for the lines that follow.
                            If bAddressMatches = False OrElse oCurrentFlashDataBlock Is Nothing Then
                                oCurrentFlashDataBlock = New clsFlashData()
                                ' ReDim Preserve extends the array by one slot and keeps the
                                ' existing blocks. The new block goes in the last slot.
                                ReDim Preserve Me.FlashDataBlocks(Me.FlashDataBlocks.Length)
                                Me.FlashDataBlocks(Me.FlashDataBlocks.Length - 1) = oCurrentFlashDataBlock
                            End If
                        End If

                    End If
                    ' The block buffer is indexed by the address modulo 524288. For example,
                    ' address 524304 lands at index 16.
                    intAddressOffset = intAddress Mod 524288
                    System.Array.Copy(arrintDataAr, 0, oCurrentFlashDataBlock.FlashImageData, intAddressOffset, arrintDataAr.Length)

                    intByteCount = arrintDataAr.Length

                Case enRecordType.EOF_RECORD
                    bEOF = True

                Case enRecordType.EXTENDED_LINEAR_ADDRESS_RECORD
                    ' The converted value is multiplied by 65536, so a converted value of 2 gives
                    ' a base of 131072.
                    intSegmentAddress = clsFlashToolTools.ConvertByteArray2Int(arrintDataAr, 0, arrintDataAr.Length, True, False) * 64 * 1024

                Case enRecordType.EXTENDED_SEGMENT_ADDRESS_RECORD
                    ' The converted value is multiplied by 16, so a converted value of 4096 gives
                    ' a base of 65536.
                    intSegmentAddress = clsFlashToolTools.ConvertByteArray2Int(arrintDataAr, 0, arrintDataAr.Length, True, False) * 16

            End Select
        End If

        Return tmpReturn
    End Function

    ' Calculations of the checksum.
    Private Shared Function CalculateChecksumCRC16CCITT(ByVal intChecksum As Integer, ByVal aData() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer, Optional ByVal iInitChecksum As Integer = 0) As Integer
        intChecksum = iInitChecksum
        Dim tmp As Integer
        For j As Integer = 0 To iLength - 1
            ' Moves the byte into the upper 8 bits of a 16-bit value, so its bits reach bit 15 one
            ' at a time.
            tmp = (aData(iOffset + j) * 256) And C_IHEX_MAX_OFFSET
            For i As Integer = 0 To 7
                ' When the top bits of the CRC and the data differ, the shifted CRC is XORed with
                ' 4129. Masking after each shift keeps the value within 16 bits.
                If ((intChecksum Xor tmp) And 32768) = 32768 Then
                    intChecksum = ((intChecksum * 2) And C_IHEX_MAX_OFFSET) Xor 4129
                Else
                    intChecksum = (intChecksum * 2) And C_IHEX_MAX_OFFSET
                End If
                tmp *= 2
            Next
        Next
        Return (intChecksum And C_IHEX_MAX_OFFSET)
    End Function

    ''' <summary>
    ''' Checks run in order: length, prefix, header fields, record type, checksum, and finally data
    ''' extraction. Each stage runs only if all earlier stages passed, so the first failure decides
    ''' the returned error.
    ''' </summary>
    Private Function checkRecordLine(strRecordLine As String, ByRef intRECLEN As Integer, ByRef intOffset As Integer, ByRef intRECTYP As enRecordType, ByRef btarData() As Byte, Optional ByRef intChecksum As Integer = 0) As enFlashToolErrors
        Dim tmpReturn As enFlashToolErrors = enFlashToolErrors.OK
        Dim intLength As Integer = strRecordLine.Length

        ' A valid line has odd length between 11 and 75: the start character followed by whole
        ' byte pairs.
        If intLength < C_IHEX_MIN_REC_LEN Then        ' Length check (minimal)
            tmpReturn = enFlashToolErrors.RECORDLINE_LENGTH_ERROR
        ElseIf intLength > C_IHEX_MAX_REC_LEN Then    ' Length check (maximal)
            tmpReturn = enFlashToolErrors.RECORDLINE_LENGTH_ERROR
        ElseIf ((intLength Mod 2) <> 1) Then          ' Length check (mod 2 is 1)
            tmpReturn = enFlashToolErrors.RECORDLINE_LENGTH_ERROR
        End If

        If tmpReturn = enFlashToolErrors.OK Then    ' No error?
            If (strRecordLine.StartsWith(":")) = False Then ' The prefix check
                tmpReturn = enFlashToolErrors.RECORDLINE_PREFIX_ERROR
            End If
        End If

        If tmpReturn = enFlashToolErrors.OK Then    ' No error?

            ' RECLEN = Record Length
            intRECLEN = Int32.Parse(strRecordLine.Substring(C_STARTMARKER_LENGTH, C_RECLEN_LENGTH), Globalization.NumberStyles.HexNumber)

            ' OFFSET = Offset
            intOffset = Int32.Parse(strRecordLine.Substring(C_STARTMARKER_LENGTH + C_RECLEN_LENGTH, C_OFFSET_LENGTH), Globalization.NumberStyles.HexNumber)

            ' Max length check
            If intRECLEN > C_IHEX_MAX_DATA_LEN Then
                tmpReturn = enFlashToolErrors.RECORDLINE_LENGTH_ERROR
            End If

            ' Max Offset check
            If intOffset > C_IHEX_MAX_OFFSET Then
                tmpReturn = enFlashToolErrors.RECORDLINE_OFFSET_ERROR
            End If
        End If

        If tmpReturn = enFlashToolErrors.OK Then ' No error?
            ' RECTYP = Record Types
            intRECTYP = Int32.Parse(strRecordLine.Substring(C_STARTMARKER_LENGTH + C_RECLEN_LENGTH + C_OFFSET_LENGTH, C_RECTYP_LENGTH), Globalization.NumberStyles.HexNumber)
            Select Case intRECTYP
                Case enRecordType.DATA_RECORD
                    ' made no differences

                Case enRecordType.EOF_RECORD
                    ' made no differences

                Case enRecordType.EXTENDED_SEGMENT_ADDRESS_RECORD
                    ' made no differences

                Case enRecordType.START_SEGMENT_ADDRESS_RECORD
                    ' made no differences

                Case enRecordType.EXTENDED_LINEAR_ADDRESS_RECORD
                    ' made no differences

                Case enRecordType.START_LINEAR_ADDRESS_RECORD
                    ' made no differences

                Case Else
                    ' Unknown Rectype!!!!
                    tmpReturn = enFlashToolErrors.RECORDLINE_UNKNOWN_RECTYPE_ERROR
            End Select
        End If

        If tmpReturn = enFlashToolErrors.OK Then ' No error?

            intChecksum = 0

            ' Adds every byte pair, including the checksum itself, modulo 256. A valid record sums
            ' to 0: for ":00000001FF" the sum is 0 + 0 + 0 + 1 + 255 = 256, and 256 mod 256 = 0.
            For intIndex As Integer = 1 To intLength - 1 Step 2
                intChecksum = (intChecksum + Int32.Parse(strRecordLine.Substring(intIndex, 2), Globalization.NumberStyles.HexNumber)) Mod 256
            Next

            If intChecksum <> 0 Then
                tmpReturn = enFlashToolErrors.RECORDLINE_CHECKSUM_ERROR
            End If
        End If

        If tmpReturn = enFlashToolErrors.OK Then
            ' Data starts at character 9. When RECLEN is 0, ReDim to −1 yields an empty array, so
            ' EOF records return no bytes.
            ReDim btarData(intRECLEN - 1)
            Dim intCurrentIndex As Integer = C_STARTMARKER_LENGTH + C_RECLEN_LENGTH + C_OFFSET_LENGTH + C_RECTYP_LENGTH
            For intIndex As Integer = 0 To intRECLEN - 1
                Dim bValue = Int32.Parse(strRecordLine.Substring(intCurrentIndex + (intIndex * 2), 2), Globalization.NumberStyles.HexNumber)
                btarData(intIndex) = Byte.Parse(strRecordLine.Substring(intCurrentIndex + (intIndex * 2), 2), Globalization.NumberStyles.HexNumber)
            Next

        End If

        Return tmpReturn
    End Function

#End Region

#Region " IDeviceToolSupport functions  "
    ''' <summary>
    ''' Returns all supported device classes based on the flash image and the app header data
    ''' </summary>
    Public Function getSupportedDeviceClasses() As Communication.Communication.EnumDeviceClass Implements IHexFileParser.getSupportedDeviceClasses
        ' Builds a flag set by ORing together the DeviceClass of every ControlBox.SupportedDevices
        ' entry whose InternalProductType matches a product type in the app header. Duplicate
        ' matches do not change the result because OR is idempotent.
        Dim intReturn As Communication.Communication.EnumDeviceClass = 0
        If FlashData IsNot Nothing Then
            For Each oEntry As Garrovik.FlashTool.clsAppInfoHeaderAbstract.clsProductInfoTableEntry In FlashData.AppInfoHeader.SupportedProductInfoList
                ControlBox.SupportedDevices.ForEach(Sub(o)
                                                        If oEntry.ProductType = o.InternalProductType Then
                                                            intReturn = intReturn Or o.DeviceClass
                                                        End If
                                                    End Sub)
            Next
        End If
        Return intReturn
    End Function
#End Region

    ''' <summary>
    ''' Returns the file type, the path and the app header text. Text appended before a failure is
    ''' kept, so the fallback path line can follow an earlier one.
    ''' </summary>
    Public Overrides Function ToString() As String Implements IHexFileParser.ToString
        Dim strReturn As String = ""

        Try
            strReturn &= "File Type:" & vbTab & "Intel Hex Image file" & vbNewLine & vbNewLine
            ' FilePath is "embedded" after readHexData, the absolute path after readHexFile, and
            ' "" before any read.
            strReturn &= "File:" & vbTab & Me.FilePath & vbNewLine & vbNewLine

            strReturn &= Me.AppInfoHeader.ToString
        Catch ex As Exception
            strReturn &= "File:" & vbTab & vbTab & Me.FilePath & vbNewLine & vbNewLine
            strReturn &= "No further info available!"
        End Try

        Return strReturn
    End Function
End Class
