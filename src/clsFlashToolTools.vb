Option Strict On
Imports System.Text
Public Class clsFlashToolTools

    ''' <summary>
    ''' Reads up to 4 bytes from iStart. Longer lengths are cut to 4, and a length of 0 or less
    ''' gives 0. bValue must hold iStart + iLength bytes, because the copy loop is outside the Try.
    ''' Big-endian example: {&amp;H12, &amp;H34} with length 2 gives &amp;H1234 = 4660.
    ''' </summary>
    Friend Shared Function ConvertByteArray2Int(ByVal bValue() As Byte, ByVal iStart As Integer, ByVal iLength As Integer, _
        ByVal bBigEndian As Boolean, ByVal bSigned As Boolean) As Integer
        Dim bTmp(3) As Byte
        Dim iReturnValue As Integer = 0

        'init temp array with "empty" 0 bytes array 
        'assure max length of 4
        If iLength > 4 Then iLength = 4
        If iLength = 1 Then
            ReDim bTmp(0)
        ElseIf iLength <= 2 Then
            ReDim bTmp(1)
        End If
        'copy into temp array
        For i As Integer = 0 To iLength - 1
            ' Bytes are reversed only when the requested order differs from the host order that
            ' BitConverter uses. The last byte read lands in slot 0, also for 3 bytes.
            If bBigEndian And System.BitConverter.IsLittleEndian Then
                bTmp(iLength - 1 - i) = bValue(iStart + i)
            Else
                bTmp(i) = bValue(iStart + i)
            End If
        Next i

        Try
            ' A single byte is zero-extended to 16 bits, so bSigned has no effect: {&HFF} gives
            ' 255.
            If iLength = 1 Then
                ReDim Preserve bTmp(1)
            End If

            If iLength <= 2 Then
                If bSigned Then
                    iReturnValue = CInt(System.BitConverter.ToInt16(bTmp, 0))
                Else
                    iReturnValue = CInt(System.BitConverter.ToUInt16(bTmp, 0))
                End If
            Else
                If bSigned Then
                    iReturnValue = System.BitConverter.ToInt32(bTmp, 0)
                Else
                    ' An unsigned value above Integer.MaxValue overflows CInt; the exception is
                    ' swallowed and 0 is returned.
                    iReturnValue = CInt(System.BitConverter.ToUInt32(bTmp, 0))
                End If
            End If

        Catch ex As Exception

        End Try

        Return (iReturnValue)

    End Function
    ''' <summary>
    ''' Bytes come in host order and are cut or zero-padded to intLength: 258 with length 2 gives
    ''' {2, 1} on a little-endian host.
    ''' </summary>
    Friend Shared Function ConvertInteger2ByteArray(ByVal intValue As Integer, ByVal intLength As Integer) As Byte()
        Dim bytTemp() As Byte

        bytTemp = System.BitConverter.GetBytes(intValue)
        ReDim Preserve bytTemp(intLength - 1)
        Return bytTemp
    End Function
    Friend Shared Function ConvertByteArray2HexString(ByVal bValue() As Byte) As String
        Dim strHexValue As String = ""
        'format each byte
        Try
            For i As Integer = 0 To bValue.Length - 1
                strHexValue = strHexValue & Format$(bValue(i), "X2")
            Next i
        Catch ex As Exception
            strHexValue = ""
        End Try

        Return strHexValue
    End Function
    ''' <summary>
    ''' Returns intCount bits starting at bit intIndex, shifted down to bit 0. For example, &amp;HB6
    ''' with index 1 and count 3 uses mask &amp;H0E and gives 3.
    ''' </summary>
    Friend Shared Function maskBinary(ByVal btByte As Byte, ByVal intIndex As Integer, ByVal intCount As Integer) As Integer
        Dim strFormatted As String
        Dim intRetVal As Integer
        strFormatted = createBinaryString(intIndex, intCount)
        'use simplified version
        'computes the decimal value for a value with bits set from intIndex to intIndex+intCount-1 -> e.g. 000...00001110...0000)
        intRetVal = (btByte And convertBinaryToInteger(createBinaryString(intIndex, intCount))) >> intIndex
        Return intRetVal
    End Function
    Friend Shared Function createBinaryString(ByVal intIndex As Integer, ByVal intCount As Integer) As String
        Dim strValue As String
        'this is the "new" version: takes into account that byte-ordering might be random -> mask bits anyway then shift
        'needs to compute the value of a string 0...001..10...0 with enough leading 0s to make up a byte
        strValue = "".PadLeft(intIndex, "0"c).PadLeft(intIndex + intCount, "1"c).PadLeft(8, "0"c)
        Return strValue
    End Function
    Friend Shared Function convertBinaryToInteger(ByVal strPlainBinaryString As String) As Integer
        Dim intRetVal As Integer

        intRetVal = Convert.ToInt32(strPlainBinaryString, 2)
        Return intRetVal
    End Function
    Friend Shared Function reverseByteArray(ByVal bValue() As Byte, ByVal iStart As Integer, ByVal iLength As Integer) As Byte()
        ' The result is 2 bytes for lengths up to 2 and 4 bytes otherwise, filled from the end:
        ' {a, b, c} becomes {0, c, b, a}.
        Dim bTmp(3) As Byte

        'init temp array with "empty" 0 bytes array 
        'assure max length of 4
        If iLength > 4 Then iLength = 4
        If iLength <= 2 Then
            ReDim bTmp(1)
        End If
        'copy into temp array
        For i As Integer = 0 To iLength - 1
            bTmp(bTmp.Length - 1 - i) = bValue(iStart + i)
        Next i

        Return bTmp
    End Function
    Public Shared Function getNumberOfBytes(ByVal iBitCount As Integer) As Integer
        getNumberOfBytes = iBitCount \ 8
        If iBitCount Mod 8 > 0 Then
            getNumberOfBytes += 1
        End If
    End Function
    Public Shared Function calcNumberOfBytesFromBitCount(ByVal intNumberOfBits As Integer) As Integer
        Dim intNumberOfBytes As Integer
        intNumberOfBytes = intNumberOfBits \ 8
        If intNumberOfBits Mod 8 > 0 Then
            intNumberOfBytes += 1
        End If
        Return intNumberOfBytes
    End Function
    ''' <summary>
    ''' Rounds up to the next multiple of iAlignment, so 10 with 4 gives 12. iAlignment must not be
    ''' 0.
    ''' </summary>
    Public Shared Function getAlignedOffsetForByte(ByVal iByteOffset As Integer, ByVal iAlignment As Integer) As Integer
        Dim iByteOffsetAligned As Integer
        Dim iModulo As Integer
        'init retVal
        iByteOffsetAligned = iByteOffset
        'check for modulo (if modulo = 0 then return the given offset anyway which is the default)
        iModulo = iByteOffset Mod iAlignment
        If iModulo > 0 Then
            iByteOffsetAligned = iByteOffset + iAlignment - iModulo
        End If
        Return iByteOffsetAligned
    End Function
    ''' <summary>
    ''' Takes and returns bits but aligns the rounded-up byte count. 20 bits with alignment 4 is 3
    ''' bytes, giving 32. 30 bits is 4 bytes, already aligned, so 30 is returned unchanged.
    ''' </summary>
    Public Shared Function getAlignedOffset(ByVal iBitOffset As Integer, ByVal iAlignment As Integer) As Integer
        Dim iByteOffsetAligned As Integer
        Dim iBitOffsetAligned As Integer
        Dim iByteOffset As Integer
        Dim iModulo As Integer
        'init return value
        iBitOffsetAligned = iBitOffset
        'compute current byte offset
        iByteOffset = calcNumberOfBytesFromBitCount(iBitOffset)
        'check for modulo (if modulo = 0 then return the given offset anyway which is the default)
        iModulo = iByteOffset Mod iAlignment
        If iModulo > 0 Then
            iByteOffsetAligned = iByteOffset + iAlignment - iModulo
            iBitOffsetAligned = iByteOffsetAligned * 8
        End If
        Return iBitOffsetAligned
    End Function

    Public Shared Function getByteAlignedAddress(ByVal iBitOffset As Integer) As Integer
        getByteAlignedAddress = 0
        Dim intModulo As Integer = iBitOffset Mod 8
        If intModulo > 0 Then
            getByteAlignedAddress = iBitOffset + 8 - intModulo
        Else
            getByteAlignedAddress = iBitOffset
        End If
    End Function


    Public Shared Function getByteHexDump(ByVal aData As Byte()) As String
        Dim result As String = ""
        'loop over byte array and add hex-rep
        For i As Integer = 0 To aData.Length - 1
            result &= Format$(aData(i), "X2") & " "
        Next
        Return result
    End Function
End Class
