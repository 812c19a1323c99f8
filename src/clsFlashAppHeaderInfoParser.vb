' Locates and reads the application info header inside a flash image byte array, and picks the
' header class that matches the revision byte found right after the header marker.
' findAndParseAppHeader scans the whole image for the marker and infers the target platform from
' the MCU model field. The public parseAppHeader instead starts from a known MCU type and a caller
' address. Both paths end in the ByRef parseAppHeader, which checks the marker, builds the header
' object, runs its parsing and maps its MCU type back to a platform. The parser and the header
' object hold each other: the header receives Me, and the parser keeps it in AppInfoHeader, which
' SupportedBootloader and ToString read.
Imports GarroVik.FlashTool
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports GarroVik.Communication

Namespace Global.GarroVik
    Namespace FlashTool

        ''' <summary>
        ''' Stands in as the header when the revision byte matches no known revision, or before any
        ''' parsing has happened. It keeps the raw revision value so that it can still be shown.
        ''' </summary>
        Public Class clsAppInfoHeaderRevNotSupported

            Inherits clsAppInfoHeaderAbstract

            ''' <summary>
            ''' Holds -1 until parseAppHeader copies a revision byte here, so a parser that was
            ''' never parsed shows "AppInfo Rev. -1".
            ''' </summary>
            Private intAppInfoRev As Int32 = -1


#Region "contructor"

            ''' <summary>
            ''' The basic constructor
            ''' </summary>
            ''' <remarks></remarks>
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' This constructor is to be used if the target platform type is not known. In that case, it will try to 'guess' it from the AppInfo head parsing (which will give also the targetmcu)
            ''' </summary>
            ''' <param name="oFlashAppHeaderInfoParser"></param>
            ''' <remarks></remarks>
            Public Sub New(ByRef oFlashAppHeaderInfoParser As clsFlashAppHeaderInfoParser, oEndianess As IAppInfoHeader.enEndian)
                MyBase.New(oFlashAppHeaderInfoParser, oEndianess)
            End Sub

            ''' <summary>
            ''' This constructor is to be used if the target platform type is KNOWN. In this case, it will save us from parsing while AppInfoHeader object creation!
            ''' </summary>
            ''' <param name="oFlashAppHeaderInfoParser"></param>
            ''' <param name="oTargetPlatform"></param>
            ''' <remarks></remarks>
            Public Sub New(ByRef oFlashAppHeaderInfoParser As clsFlashAppHeaderInfoParser, oTargetPlatform As enTargetPlatformType, oEndianess As IAppInfoHeader.enEndian)
                MyBase.New(oFlashAppHeaderInfoParser, oTargetPlatform, oEndianess)
            End Sub


#End Region

#Region "properties"

            ''' <summary>
            ''' The app info rev.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Overrides ReadOnly Property AppInfoID As enAPPINFO_ID
                Get
                    ' Fixed to UNKNOWN for any revision this class holds, so SupportedBootloader
                    ' never works out a bootloader from an unsupported header.
                    Return enAPPINFO_ID.UNKNOWN
                End Get
            End Property

            ''' <summary>
            ''' Holds the raw revision value that parseAppHeader read from the image; its Case Else
            ''' branch sets it.
            ''' </summary>
            Public Property AppInfoRev As Int32
                Get
                    Return intAppInfoRev
                End Get
                Set(value As Int32)
                    intAppInfoRev = value
                End Set
            End Property

#End Region

            Public Overrides Function ToString() As String
                ' For example, a revision byte of 9 gives "AppInfo Rev. 9".
                Return "AppInfo Rev. " & AppInfoRev
            End Function

        End Class

        Partial Public Class clsFlashAppHeaderInfoParser

            Inherits clsFlashImageStructure

            ''' <summary>
            ''' Subtracted from the caller's address only in parseAppHeader(enMCUType, Int32),
            ''' turning a device address into an array index; it stays 0 when the one-argument
            ''' constructor is used.
            ''' </summary>
            Friend Property AddressOffset As Int32 = 0
            ''' <summary>
            ''' Set only when checkMagicNumber succeeds, so it holds the array index where the last
            ''' verified marker starts.
            ''' </summary>
            Friend Property AppHeader_StartAddressInByteArray As Int32

            Protected Friend ReadOnly Property MagicNumberLength As Int32
                Get
                    Return Me.intMagicNumberLength
                End Get
            End Property

            ''' <summary>
            ''' Holds the revision byte read right after the marker; it stays UNKNOWN until
            ''' parseAppHeader has verified a marker.
            ''' </summary>
            Protected Friend Property AppInfoID As enAPPINFO_ID = enAPPINFO_ID.UNKNOWN
            ''' <summary>
            ''' Starts as an unsupported-revision header made by the parameterless constructor, so
            ''' it is never Nothing, and ToString works before parsing.
            ''' </summary>
            Protected Friend Property AppInfoHeader As IAppInfoHeader = New clsAppInfoHeaderRevNotSupported

            ''' <summary>
            ''' Worked out lazily: while the cached value is UNKNOWN and the header has a known
            ''' revision, the getter derives it from the header's MCU type and keeps the result.
            ''' Before a successful parse, the header ID is UNKNOWN and the getter keeps returning
            ''' UNKNOWN.
            ''' </summary>
            Protected Friend Overrides Property SupportedBootloader As Communication.Communication.EnumBootloader
                Get
                    If (oSupportedBootloader = Communication.Communication.EnumBootloader.UNKNOWN) Then
                        If (AppInfoHeader.AppInfoID <> enAPPINFO_ID.UNKNOWN) Then oSupportedBootloader = GetBootloaderType()
                    End If
                    Return oSupportedBootloader
                End Get
                Protected Set(value As Communication.Communication.EnumBootloader)
                    oSupportedBootloader = value
                End Set
            End Property

            ''' <summary>
            ''' Uses no address offset, so addresses passed to parseAppHeader are treated as direct
            ''' array indexes.
            ''' </summary>
            Public Sub New(btarFlashImageData() As Byte)
                MyBase.New(btarFlashImageData)
            End Sub

            ''' <summary>
            ''' iAddressOffset is the device address of index 0 in the array. For example, an offset
            ''' of &amp;H8000 turns a header address of &amp;H9200 into index &amp;H1200.
            ''' </summary>
            Public Sub New(btarFlashImageData() As Byte, iAddressOffset As Int32)
                MyBase.New(btarFlashImageData)
                AddressOffset = iAddressOffset
            End Sub

            ''' <summary>
            ''' Compares MagicNumberLength bytes at the given index against both marker strings at
            ''' once, two hex characters per byte. It reports through oEndian which marker matched.
            ''' Start + length must fit inside FlashImageData, or the array access throws
            ''' IndexOutOfRangeException.
            ''' </summary>
            Private Function checkMagicNumber(iMagicNumberStartAddress As Int32, ByRef oEndian As IAppInfoHeader.enEndian) As enCommunicationErrors

                Dim oErrorCode As enCommunicationErrors = enCommunicationErrors.OK
                Dim sMagicNumberFromFlash As String = ""
                ' One flag per marker, index 0 for little-endian and index 1 for big-endian. Each
                ' starts True and is cleared at the first byte that differs; after that it is
                ' never compared again.
                Dim bMagicNumberIsOK() As Boolean = {True, True}

                For intCounter As Int32 = 0 To Me.MagicNumberLength - 1

                    ' Hex gives uppercase digits, so the marker constants must use uppercase to
                    ' compare equal.
                    sMagicNumberFromFlash = Hex(Me.FlashImageData(iMagicNumberStartAddress + intCounter))

                    If (bMagicNumberIsOK(0) = True) Then 'do the check only once!
                        bMagicNumberIsOK(0) = (sMagicNumberFromFlash = C_MAGICNUMBER_LE.Substring(intCounter * 2, 2))
                    End If

                    If (bMagicNumberIsOK(1) = True) Then 'do the check only once!
                        bMagicNumberIsOK(1) = (sMagicNumberFromFlash = C_MAGICNUMBER_BE.Substring(intCounter * 2, 2))
                    End If

                    ' Stops scanning as soon as neither marker can still match, so the remaining
                    ' bytes are never read.
                    If (bMagicNumberIsOK(0) = False And bMagicNumberIsOK(1) = False) Then
                        oErrorCode = enCommunicationErrors.WRONG_MAGICNUMBER_ERROR
                        Exit For
                    End If

                Next

                ' If both markers still match, little-endian wins because it is tested first.
                If bMagicNumberIsOK(0) = True Then
                    oEndian = IAppInfoHeader.enEndian.LittleEndian
                    oErrorCode = enCommunicationErrors.OK
                ElseIf (bMagicNumberIsOK(1) = True) Then
                    oEndian = IAppInfoHeader.enEndian.BigEndian
                    oErrorCode = enCommunicationErrors.OK
                Else
                    ' Reached only when both flags are False: neither marker matched.
                    oErrorCode = enCommunicationErrors.WRONG_MAGICNUMBER_ERROR
                End If

                ' The start address is stored only on success, so a failed check leaves the
                ' previous value in place.
                If (oErrorCode = enCommunicationErrors.OK) Then AppHeader_StartAddressInByteArray = iMagicNumberStartAddress

                Return oErrorCode

            End Function

            ''' <summary>
            ''' Verifies the marker, reads the revision byte and makes the matching header object,
            ''' then has that object parse its own fields. On success with revision 1 or later, it
            ''' overwrites oTargetPlatformType with the platform named by the header's MCU type. For
            ''' revision 0, the caller's platform stays as given.
            ''' </summary>
            Protected Friend Function parseAppHeader(ByRef oTargetPlatformType As enTargetPlatformType, iAppHeaderStartAddress As Int32) As enCommunicationErrors

                Dim oErrorCode As enCommunicationErrors = enCommunicationErrors.OK
                Dim oEndian As IAppInfoHeader.enEndian = IAppInfoHeader.enEndian.LittleEndian

                'iAppHeaderStartAddress is loaded with the start address currently given by the appinfoloc!! We need to truncate it to the chip dependent address
                iAppHeaderStartAddress = iAppHeaderStartAddress Mod C_ADDRESSMODULO

                ' The Mod C_ADDRESSMODULO (&H80000) above keeps only the offset within a 512 KiB window, so &H81200
                ' becomes &H1200. A negative address stays negative, since Mod keeps the sign of
                ' the dividend. The marker must begin at the resulting index.
                oErrorCode = Me.checkMagicNumber(iAppHeaderStartAddress, oEndian)
                ' Every step below runs only when the marker was found, so on a marker error
                ' AppInfoID and AppInfoHeader keep their earlier values.
                If (oErrorCode = enCommunicationErrors.OK) Then

                    ' The revision byte sits directly after the marker. With a 4-byte marker at
                    ' &H1200, it is read from &H1204.
                    Me.AppInfoID = FlashImageData(iAppHeaderStartAddress + MagicNumberLength)

                    ' Each supported revision gets its own header class, built with the caller's
                    ' platform and the detected byte order. Later steps then work only through
                    ' IAppInfoHeader.
                    Select Case Me.AppInfoID

                        Case enAPPINFO_ID.Rev0

                            AppInfoHeader = New clsAppInfoHeaderRev0(Me, oTargetPlatformType, oEndian)

                        Case enAPPINFO_ID.Rev1

                            AppInfoHeader = New clsAppInfoHeaderRev1(Me, oTargetPlatformType, oEndian)

                        Case enAPPINFO_ID.Rev2

                            AppInfoHeader = New clsAppInfoHeaderRev2(Me, oTargetPlatformType, oEndian)

                        Case enAPPINFO_ID.Rev3

                            AppInfoHeader = New clsAppInfoHeaderRev3(Me, oTargetPlatformType, oEndian)

                        Case enAPPINFO_ID.Rev4

                            AppInfoHeader = New clsAppInfoHeaderRev4(Me, oTargetPlatformType, oEndian)

                        Case enAPPINFO_ID.Rev5

                            AppInfoHeader = New clsAppInfoHeaderRev5(Me, oTargetPlatformType, oEndian)

                        Case enAPPINFO_ID.Rev6

                            AppInfoHeader = New clsAppInfoHeaderRev6(Me, oTargetPlatformType, oEndian)

                        Case Else

                            ' Keeps the raw byte on the unsupported header so that ToString can
                            ' show which revision was found.
                            AppInfoHeader = New clsAppInfoHeaderRevNotSupported(Me, oTargetPlatformType, oEndian) : DirectCast(AppInfoHeader, clsAppInfoHeaderRevNotSupported).AppInfoRev = Me.AppInfoID

                    End Select

                    ' Revision 3 is refused when the detected byte order is big-endian, before its
                    ' header fields are parsed.
                    If (Me.AppInfoID = enAPPINFO_ID.Rev3 AndAlso oEndian = IAppInfoHeader.enEndian.BigEndian) Then
                        Return enCommunicationErrors.FLASHIMAGE_PARSING_ERROR
                    End If

                    ' The header object reads its fields from this parser's image. A False result
                    ' turns into a parsing error, and no platform mapping happens after it.
                    If (oErrorCode = enCommunicationErrors.OK AndAlso AppInfoHeader.parseAppHeaderInfo() = False) Then  'parse the appinfo!
                        oErrorCode = enCommunicationErrors.FLASHIMAGE_PARSING_ERROR
                    End If


                    If (oErrorCode = enCommunicationErrors.OK AndAlso AppInfoHeader IsNot Nothing) Then
                        ' For headers of revision 1 and later, the MCU type in the header decides
                        ' the platform. An UNKNOWN MCU type fails the whole parse, and any MCU
                        ' type not listed here leaves the caller's platform as it was.
                        If (AppInfoHeader.AppInfoID >= enAPPINFO_ID.Rev1) Then 'legacy AppInfoID then change the target platform!
                            Select Case (AppInfoHeader.MCUType)

                                Case enMCUType.UNKNOWN
                                    Return enCommunicationErrors.FLASHIMAGE_PARSING_ERROR

                                Case enMCUType.RENESAS_R8C_TINY
                                    oTargetPlatformType = enTargetPlatformType.RENESAS

                                Case enMCUType.RENESAS_RL78
                                    oTargetPlatformType = enTargetPlatformType.RL78

                                Case enMCUType.STM32F10X
                                    oTargetPlatformType = enTargetPlatformType.STM32

                                Case enMCUType.SPANSION_CYPRESS_FM3
                                    oTargetPlatformType = enTargetPlatformType.FM3

                                Case enMCUType.SPANSION_CYPRESS_FM4
                                    oTargetPlatformType = enTargetPlatformType.FM4

                                Case enMCUType.NRF51
                                    oTargetPlatformType = enTargetPlatformType.NRF51

                                Case enMCUType.PIC18
                                    oTargetPlatformType = enTargetPlatformType.PIC

                                Case enMCUType.STM8
                                    oTargetPlatformType = enTargetPlatformType.STM8

                                Case enMCUType.INFINEON_TLE
                                    oTargetPlatformType = enTargetPlatformType.TLE987

                                Case enMCUType.CYPRESS_PSOC4
                                    oTargetPlatformType = enTargetPlatformType.CYPRESS


                                Case (enMCUType.GIGADEVICE32)
                                    oTargetPlatformType = enTargetPlatformType.GIGADEVICE32

                            End Select
                        End If
                    End If

                End If

                ' OK at this point means the marker matched, the header fields parsed and the
                ' platform, where it applies, has been updated.
                Return oErrorCode

            End Function

            ''' <summary>
            ''' NoInlining keeps this method as its own stack frame, so that frame 1 is always the
            ''' method that called it.
            ''' </summary>
            <MethodImpl(MethodImplOptions.NoInlining)>
            Public Function GetCurrentClassName() As String

                Dim stackTrace As StackTrace
                Dim frame As StackFrame
                Dim method As MethodBase
                Dim callingType As Type

                ' StackFrame(1) skips this method's own frame, so frame 0 of the new trace is the
                ' caller. The result is the Name of the type that declares the calling method.
                stackTrace = New StackTrace(New StackFrame(1))
                frame = stackTrace.GetFrame(0)
                method = frame.GetMethod()
                callingType = method.DeclaringType

                Return callingType.Name

            End Function


            ''' <summary>
            ''' Starts from a known MCU type and a device address. It sets SupportedBootloader from
            ''' the MCU type first, even if the type then turns out to have no platform. Any MCU
            ''' type not listed returns UNKNOWN_DEVICE_TYPE before any image byte is read.
            ''' </summary>
            Public Function parseAppHeader(eMCUType As enMCUType, lAppHeaderStartAddress As Int32) As enCommunicationErrors

                SupportedBootloader = Me.GetBootloaderType(eMCUType)

                Dim oTargetPlatformType As enTargetPlatformType
                Select eMCUType
                    Case enMCUType.RENESAS_R8C_TINY
                        oTargetPlatformType = enTargetPlatformType.RENESAS

                    Case enMCUType.RENESAS_RL78
                        oTargetPlatformType = enTargetPlatformType.RL78

                    Case enMCUType.STM32F10X
                        oTargetPlatformType = enTargetPlatformType.STM32

                    Case enMCUType.STM8
                        oTargetPlatformType = enTargetPlatformType.STM8

                    Case enMCUType.SPANSION_CYPRESS_FM4
                        oTargetPlatformType = enTargetPlatformType.FM4

                    Case enMCUType.PIC18
                        oTargetPlatformType = enTargetPlatformType.PIC

                    Case enMCUType.SPANSION_CYPRESS_FM3
                        oTargetPlatformType = enTargetPlatformType.FM3
                    Case enMCUType.NRF51
                        oTargetPlatformType = enTargetPlatformType.NRF51
                    Case enMCUType.INFINEON_TLE
                        oTargetPlatformType = enTargetPlatformType.TLE987
                    Case (enMCUType.GIGADEVICE32)
                        oTargetPlatformType = enTargetPlatformType.GIGADEVICE32
                    Case Else
                        Return enCommunicationErrors.UNKNOWN_DEVICE_TYPE
                End Select

                ' Turns the device address into an array index by removing AddressOffset;
                ' parseAppHeader then applies its own Mod to the result.
                Return parseAppHeader(oTargetPlatformType, lAppHeaderStartAddress - Me.AddressOffset)

            End Function

            ''' <summary>
            ''' Scans the whole image for either marker, reads the revision and the MCU model field
            ''' after it, maps the model to a platform and then runs the full parse at the found
            ''' address. The platform is returned through oTargetPlatForm, and the full parse can
            ''' still replace it with one taken from the header's MCU type.
            ''' </summary>
            Public Function findAndParseAppHeader(ByRef oTargetPlatForm As enTargetPlatformType) As enCommunicationErrors

                Dim iAppHeaderStartAddress As Int32 = 0

                Dim oEndianess As IAppInfoHeader.enEndian

                ' Running match counts for the little-endian marker (index 0) and the big-endian
                ' marker (index 1). Each count is how many marker bytes in a row end at the
                ' current byte.
                Dim iMagicHITS As Int32() = {0, 0}

                ' The little-endian marker is tested before the big-endian one on each byte, so if
                ' both complete on the same byte, little-endian wins.
                For intCounter As Int32 = 0 To Me.FlashImageData.Length - 1

                    Dim sMagicNumberFromFlash As String = Hex(Me.FlashImageData(intCounter))

                    ' On a mismatch the current byte may itself start the marker, so it is counted
                    ' as its first byte.
                    If (sMagicNumberFromFlash = C_MAGICNUMBER_LE.Substring(iMagicHITS(0) * 2, 2)) Then iMagicHITS(0) += 1 Else iMagicHITS(0) = If(sMagicNumberFromFlash = C_MAGICNUMBER_LE.Substring(0, 2), 1, 0)

                    ' A full match means the marker ends at intCounter. For example, a 4-byte
                    ' marker ending at index &H1203 starts at &H1200.
                    If ((iMagicHITS(0) * 2) = C_MAGICNUMBER_LE.Length) Then
                        iAppHeaderStartAddress = intCounter - Me.MagicNumberLength + 1
                        oEndianess = IAppInfoHeader.enEndian.LittleEndian
                        Exit For
                    End If

                    If (sMagicNumberFromFlash = C_MAGICNUMBER_BE.Substring(iMagicHITS(1) * 2, 2)) Then iMagicHITS(1) += 1 Else iMagicHITS(1) = If(sMagicNumberFromFlash = C_MAGICNUMBER_BE.Substring(0, 2), 1, 0)

                    If ((iMagicHITS(1) * 2) = C_MAGICNUMBER_BE.Length) Then
                        iAppHeaderStartAddress = intCounter - Me.MagicNumberLength + 1
                        oEndianess = IAppInfoHeader.enEndian.BigEndian
                        Exit For
                    End If

                Next

                'now check AppHeader and determine which appheader is!

                Dim iAppHeaderRevOffset As Int32 = iAppHeaderStartAddress + Me.MagicNumberLength
                ' If the loop ends with no full match, iAppHeaderStartAddress stays 0, so the
                ' revision byte below is read at index MagicNumberLength.
                Dim eMCUModel As IBootloader.enMCUModel
                ' Revisions 0 to 2 and unknown values end the search with GENERAL_ERROR. Only
                ' revisions 3 to 6 go on to read an MCU model.
                Select Case Me.FlashImageData(iAppHeaderRevOffset)

                    Case enAPPINFO_ID.Rev0
                        Return enCommunicationErrors.GENERAL_ERROR

                    Case enAPPINFO_ID.Rev1
                        Return enCommunicationErrors.GENERAL_ERROR


                    Case enAPPINFO_ID.Rev2
                        Return enCommunicationErrors.GENERAL_ERROR


                    Case enAPPINFO_ID.Rev3

                        ' The 2-byte model field is read at a fixed five bytes from the marker
                        ' start, not from the revision byte. For Rev3, the detected byte order is
                        ' passed to the conversion.
                        iAppHeaderRevOffset = iAppHeaderStartAddress + 5 '5 Offset normally
                        eMCUModel = CType(clsFlashToolTools.ConvertByteArray2Int(FlashImageData, iAppHeaderRevOffset, 2, (oEndianess = IAppInfoHeader.enEndian.BigEndian), False), IBootloader.enMCUModel) 'eMCUModel is an Int16 value (2bytes)

                    Case enAPPINFO_ID.Rev4

                        iAppHeaderRevOffset = iAppHeaderStartAddress + 5
                        ' Rev4 combines the two bytes high byte first, whatever the detected
                        ' order. For example, bytes &H01 and &H23 give &H0123.
                        eMCUModel = CType((CInt(FlashImageData(iAppHeaderRevOffset)) << 8) + FlashImageData(iAppHeaderRevOffset + 1), IBootloader.enMCUModel)

                    Case enAPPINFO_ID.Rev5

                        iAppHeaderRevOffset = iAppHeaderStartAddress + 5
                        ' Same fixed offset and high-byte-first combination as Rev4.
                        eMCUModel = CType((CInt(FlashImageData(iAppHeaderRevOffset)) << 8) + FlashImageData(iAppHeaderRevOffset + 1), IBootloader.enMCUModel)

                    Case enAPPINFO_ID.Rev6

                        iAppHeaderRevOffset = iAppHeaderStartAddress + 5
                        ' Same fixed offset and high-byte-first combination as Rev4 and Rev5.
                        eMCUModel = CType((CInt(FlashImageData(iAppHeaderRevOffset)) << 8) + FlashImageData(iAppHeaderRevOffset + 1), IBootloader.enMCUModel)

                    Case Else

                        Return enCommunicationErrors.GENERAL_ERROR

                End Select

                ' Groups each known model under one platform. An UNKNOWN model does not fail here:
                ' it passes Unknown on to parseAppHeader. Any model not listed returns
                ' BOOTLOADER_NOT_SUPPORTED.
                Select Case eMCUModel


                    Case IBootloader.enMCUModel.UNKNOWN
                        oTargetPlatForm = enTargetPlatformType.Unknown

                    Case IBootloader.enMCUModel.RENESAS_R8C_36S, IBootloader.enMCUModel.RENESAS_R8C_37S, IBootloader.enMCUModel.RENESAS_R8C_38S, IBootloader.enMCUModel.RENESAS_R8C_39S
                        oTargetPlatForm = enTargetPlatformType.RENESAS

                    ' RL78 models map to RENESAS here, whereas parseAppHeader maps the
                    ' RENESAS_RL78 MCU type to RL78. For Rev1 and later headers, that later
                    ' mapping replaces this one.
                    Case IBootloader.enMCUModel.RENESAS_RL78_40K, IBootloader.enMCUModel.RENESAS_RL78_60K, IBootloader.enMCUModel.RENESAS_RL78_96K, IBootloader.enMCUModel.RENESAS_RL78_130K
                        oTargetPlatForm = enTargetPlatformType.RENESAS

                    Case IBootloader.enMCUModel.RENESAS_R8C_F99F, IBootloader.enMCUModel.RENESAS_R8C_FA8T, IBootloader.enMCUModel.RENESAS_R8C_FA7T, IBootloader.enMCUModel.RENESAS_R8C_FA6T
                        oTargetPlatForm = enTargetPlatformType.RENESAS

                    Case IBootloader.enMCUModel.RENESAS_R8C_FZ0P, IBootloader.enMCUModel.RENESAS_R8C_FZ8F, IBootloader.enMCUModel.RENESAS_R8C_FZ8D, IBootloader.enMCUModel.RENESAS_R8C_FZ8E, IBootloader.enMCUModel.RENESAS_R8C_FZ8P
                        oTargetPlatForm = enTargetPlatformType.RENESAS

                    Case IBootloader.enMCUModel.RENESAS_RL78_G13_64K, IBootloader.enMCUModel.RENESAS_RL78_G13_128K, IBootloader.enMCUModel.RENESAS_RL78_G13_256K, IBootloader.enMCUModel.RENESAS_RL78_G13_512K
                        oTargetPlatForm = enTargetPlatformType.RENESAS

                    Case IBootloader.enMCUModel.RENESAS_RL78_G14_64K, IBootloader.enMCUModel.RENESAS_RL78_G14_128K, IBootloader.enMCUModel.RENESAS_RL78_G14_256K, IBootloader.enMCUModel.RENESAS_RL78_G14_512K
                        oTargetPlatForm = enTargetPlatformType.RENESAS

                    Case IBootloader.enMCUModel.RENESAS_RL78_F13_16K, IBootloader.enMCUModel.RENESAS_RL78_F13_32K, IBootloader.enMCUModel.RENESAS_RL78_F13_64K, IBootloader.enMCUModel.RENESAS_RL78_F13_128K, IBootloader.enMCUModel.RENESAS_RL78_F13_256K
                        oTargetPlatForm = enTargetPlatformType.RENESAS

                    Case IBootloader.enMCUModel.STM32F103_BOOTLOADER_96K, IBootloader.enMCUModel.STM32F103_BOOTLOADER_256K, IBootloader.enMCUModel.STM32F103_BOOTLOADER_512K, IBootloader.enMCUModel.STM32F103_BOOTLOADER_1024K
                        oTargetPlatForm = enTargetPlatformType.STM32

                    Case IBootloader.enMCUModel.PIC18_FLASH_16K, IBootloader.enMCUModel.PIC18_FLASH_32K, IBootloader.enMCUModel.PIC18_FLASH_64K
                        oTargetPlatForm = enTargetPlatformType.PIC

                    Case IBootloader.enMCUModel.SPANSION_CYPRESS_FM4, IBootloader.enMCUModel.SPANSION_CYPRESS_FM0_64K, IBootloader.enMCUModel.SPANSION_CYPRESS_FM0_128K
                        oTargetPlatForm = enTargetPlatformType.FM4
                    Case IBootloader.enMCUModel.SPANSION_CYPRESS_FM0_32_50K, IBootloader.enMCUModel.SPANSION_CYPRESS_FM0_32_100K
                        oTargetPlatForm = enTargetPlatformType.FM4

                    Case IBootloader.enMCUModel.SPANSION_CYPRESS_FM3_V0, IBootloader.enMCUModel.SPANSION_CYPRESS_FM3_V1, IBootloader.enMCUModel.SPANSION_CYPRESS_FM3_V2
                        oTargetPlatForm = enTargetPlatformType.FM3

                    Case IBootloader.enMCUModel.STM8S207S8
                        oTargetPlatForm = enTargetPlatformType.STM8
                    Case (IBootloader.enMCUModel.STM8L05xFx)
                        oTargetPlatForm = enTargetPlatformType.STM8

                    Case IBootloader.enMCUModel.NRF51422_X, IBootloader.enMCUModel.NRF51422_Y, IBootloader.enMCUModel.NRF51422_Z
                        oTargetPlatForm = enTargetPlatformType.NRF51

                    Case IBootloader.enMCUModel.TLE987CB1CD, IBootloader.enMCUModel.TLE987CB1CDBMS
                        'special case: it's an AppInfo Infineon TLE chip!
                        oTargetPlatForm = enTargetPlatformType.TLE987
                    Case IBootloader.enMCUModel.PSOC4_164K
                        oTargetPlatForm = enTargetPlatformType.CYPRESS

                    Case IBootloader.enMCUModel.GD32F307_BOOTLOADER_512K, IBootloader.enMCUModel.GD32F307_BOOTLOADER_256K, IBootloader.enMCUModel.GD32F307_BOOTLOADER_1024K
                        oTargetPlatForm = enTargetPlatformType.GIGADEVICE32


                    Case Else
                        Return enCommunicationErrors.BOOTLOADER_NOT_SUPPORTED

                End Select

                ' The found index is already an array index, so AddressOffset is not subtracted;
                ' parseAppHeader still applies its Mod to it.
                Return Me.parseAppHeader(oTargetPlatForm, iAppHeaderStartAddress)

            End Function

            ''' <summary>
            ''' This function parses the target CPU architecture: enMCUType based.
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Friend Overloads Function GetBootloaderType() As Communication.Communication.EnumBootloader

                ' Relies on AppInfoHeader being set. Before a parse it is the default unsupported
                ' header, and SupportedBootloader only calls this once the header ID is known.
                Return Me.GetBootloaderType(Me.AppInfoHeader.MCUType)

            End Function

            Public Overrides Function ToString() As String

                ' AppInfoHeader starts out non-Nothing, so the empty string is returned only if
                ' something later sets the property to Nothing.
                If (Me.AppInfoHeader IsNot Nothing) Then

                    Return Me.AppInfoHeader.ToString()

                End If

                Return ""

            End Function

        End Class


    End Namespace

End Namespace
