' Flashes firmware onto a LOGIClink-type device through a shared Communication object and a
' hex-file parser, and reports progress through optional callbacks. The abstract base holds the
' parser, the connection and the callbacks. A caller must set them through the Friend properties
' before calling the concrete flashFirmware. The base also finds which connected control boxes and
' bootloaders can be flashed in parallel. The LOGIClink subclass picks the device, puts it into
' its bootloader, checks that the hex file targets that bootloader, and hands a
' clsLOGIClinkFlasher to FlashFirmwareThreading, which runs the transfer on a background thread
' while the calling thread keeps pumping window messages; each step records an
' enCommunicationErrors value, and later steps run only while it is still OK.
Imports System.Threading
Imports GarroVik.Communication

Public MustInherit Class clsSubFlasher

    Protected Const C_USE_SF_BLE_BETA_BOOTLOADER_UPDATE_FAILS As Boolean = False
    Protected Const C_FLASH_NOT_DETECTED_LOGICLINK As Boolean = False

    ''' <summary>
    ''' Source of the hex image; flashFirmware reads its AppInfoHeader, FlashData and FilePath
    ''' without checking it for Nothing, so it must be set before flashing.
    ''' </summary>
    Protected oFlashImageParser As IHexFileParser
    ''' <summary>
    ''' Connection whose ControlBoxes, BootloaderList and SerialPort drive device selection;
    ''' flashFirmware also replaces its Bootloader with a new LOGIClink on the same serial port.
    ''' </summary>
    Protected oComm As Communication.Communication

    ''' <summary>
    ''' When True, flashFirmware rejects images whose supported bootloader is not LUM_Cereal and
    ''' treats unknown bootloader classes as unsupported; flashFirmware can set it but never clears
    ''' it, so it stays on for later runs on the same instance.
    ''' </summary>
    Protected bCheckHexFileControlboxIdentifier As Boolean = False
    ''' <summary>
    ''' All three callbacks are optional; the invoke helpers skip any that is Nothing.
    ''' </summary>
    Protected oInfoDelegate As Action(Of String)
    Protected oPercentageDelegate As Action(Of Integer)
    Protected oDeviceCountUpdate As Action(Of Integer, Integer)
    Private bBootloaderUpdater As Boolean
    Private _MulticastFlashing As Boolean = False

    Friend Property FlashImageParser() As IHexFileParser
        Get
            Return oFlashImageParser
        End Get
        Set(ByVal value As IHexFileParser)
            oFlashImageParser = value
        End Set
    End Property

    Friend Property InfoUpdateDelegate() As Action(Of String)
        Get
            Return oInfoDelegate
        End Get
        Set(ByVal value As Action(Of String))
            oInfoDelegate = value
        End Set
    End Property

    Friend Property PercentageUpdateDelegate() As Action(Of Integer)
        Get
            Return oPercentageDelegate
        End Get
        Set(ByVal value As Action(Of Integer))
            oPercentageDelegate = value
        End Set
    End Property

    Friend Property CheckHexFileControlboxIdentifier() As Boolean
        Get
            Return bCheckHexFileControlboxIdentifier
        End Get
        Set(ByVal value As Boolean)
            bCheckHexFileControlboxIdentifier = value
        End Set
    End Property

    Friend Property CBCommunicationObject() As Communication.Communication
        Get
            Return oComm
        End Get
        Set(ByVal value As Communication.Communication)
            oComm = value
        End Set
    End Property

    Friend Property DeviceCountUpdate As Action(Of Integer, Integer)
        Get
            Return oDeviceCountUpdate
        End Get
        Set(value As Action(Of Integer, Integer))
            oDeviceCountUpdate = value
        End Set
    End Property

    Friend Property BootloaderUpdater As Boolean
        Get
            Return Me.bBootloaderUpdater
        End Get
        Set(value As Boolean)
            Me.bBootloaderUpdater = value
        End Set
    End Property

    Friend Property SIMPLICITYframe_Adapter_BETA_LEGACY_SUPPORT As Boolean

    Public Property MulticastFlashing As Boolean
        Get
            Return _MulticastFlashing
        End Get
        Set(value As Boolean)
            _MulticastFlashing = value
        End Set
    End Property

    ''' <summary>
    ''' Calls the info callback synchronously, so the flashing code waits until the callback has
    ''' returned.
    ''' </summary>
    Protected Sub invokeInfoUpdate(ByVal strInfo As String)
        If oInfoDelegate IsNot Nothing Then
            oInfoDelegate.Invoke(strInfo)
        End If
    End Sub

    ''' <summary>
    ''' BeginInvoke queues the callback on a thread pool thread and returns at once, so percentage
    ''' reports do not block the transfer and can be handled after later flashing steps have
    ''' started.
    ''' </summary>
    Protected Sub invokePercentageUpdate(ByVal iPercentage As Integer)
        If oPercentageDelegate IsNot Nothing Then
            oPercentageDelegate.BeginInvoke(iPercentage, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Queued asynchronously like the percentage update; flashFirmware passes a 1-based index, for
    ''' example (1, 1) for its single device.
    ''' </summary>
    Protected Sub invokeDeviceCountUpdate(ByVal iActiveDeviceIndex As Integer, ByVal iDeviceCount As Integer)
        If oDeviceCountUpdate IsNot Nothing Then
            oDeviceCountUpdate.BeginInvoke(iActiveDeviceIndex, iDeviceCount, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Runs the concrete flasher on a background thread at Highest priority, raises the process to
    ''' High priority class, and polls until the thread reports completion. The original priority
    ''' class is read before the Try, so the Finally restores it even if creating or starting the
    ''' thread throws.
    ''' </summary>
    Public Function FlashFirmwareThreading(ByVal oConcreteFlasher As IConcreteFlasher) As enCommunicationErrors
        Dim enReturnCode As enCommunicationErrors = enCommunicationErrors.OK
        Dim flashThread As Thread
        Dim bFlashDone As Boolean
        Dim priority As System.Threading.ThreadPriority = Threading.ThreadPriority.Highest
        Dim processPriority As ProcessPriorityClass = Diagnostics.ProcessPriorityClass.High
        Dim i As Integer = 0

        bFlashDone = False
        Dim origProcP As ProcessPriorityClass = Process.GetCurrentProcess().PriorityClass

        Try
            flashThread = New Thread(Sub()
                                         ' An exception of the flasher becomes the general error
                                         ' its callers give any exception while flashing.
                                         Try
                                             enReturnCode = FlashFirmwareNonThreading(oConcreteFlasher)
                                         Catch ex As Exception
                                             enReturnCode = enCommunicationErrors.FLASHING_GENERAL_ERROR
                                         End Try
                                         ' Set only after enReturnCode holds the final result, and
                                         ' also after an exception, so the polling loop below
                                         ' always ends.
                                         bFlashDone = True
                                     End Sub) With {.IsBackground = True, .Priority = priority, .Name = "FlashThread"}
            flashThread.Start()
            ' Raised only after the thread has started; the Finally puts back the value read
            ' earlier.
            Diagnostics.Process.GetCurrentProcess().PriorityClass = processPriority

            ' Sleeps 100 ms per pass; i runs 0, 1, 2 and is reset on reaching 3, so DoEvents runs
            ' on passes 1, 4, 7 and so on, roughly every 300 ms, which keeps a UI thread
            ' responsive during a long flash.
            While (Not bFlashDone)
                If (i Mod 3) = 0 Then
                    i = 0
                    Application.DoEvents()
                End If
                Thread.Sleep(100)
                i = i + 1
            End While
            ' Join waits until the thread has actually ended before its result is returned.
            flashThread.Join()

            Return enReturnCode

        Finally
            Process.GetCurrentProcess().PriorityClass = origProcP
        End Try
    End Function


    ''' <summary>
    ''' Runs the flasher on the current thread with no exception handling; FlashFirmwareThreading
    ''' wraps this call to turn exceptions into FLASHING_GENERAL_ERROR.
    ''' </summary>
    Public Function FlashFirmwareNonThreading(ByVal oConcreteFlasher As IConcreteFlasher) As enCommunicationErrors
        Return oConcreteFlasher.flashFirmware()
    End Function

    ''' <summary>
    ''' Flashes through oComm using oFlashImageParser; oLimitToDeviceClass narrows which connected
    ''' device is chosen.
    ''' </summary>
    Friend MustOverride Function flashFirmware(oLimitToDeviceClass As Communication.Communication.EnumDeviceClass) As enCommunicationErrors

    ''' <summary>
    ''' Returns supported devices, which can be flashed in parallel
    ''' </summary>
    Friend Function GetMulticastBLSupportedCBDevices() As List(Of ControlBoxXCP)
        ' Through the tunnel wrapper no device is offered for parallel flashing.
        If TypeOf oComm?.SerialPort Is LOGIClink_TunnelWrapper Then
            Return New List(Of ControlBoxXCP)
        End If

        ' Keeps only ControlBoxXCP entries that connect and then return extended bootloader info
        ' with MultiCastSupport set; a failed connect or info read drops the box, and non-XCP
        ' boxes are dropped, so the Cast only sees ControlBoxXCP objects. Each XCP box is
        ' connected as a side effect of this filter.
        Return oComm.ControlBoxes.Where(
            Function(o As ControlBox)

                If TypeOf o Is ControlBoxXCP Then
                    Dim oExtendedBLInfo = New IBootloader.StructBootloaderInfo(True)
                    Dim oXcpControlBox As ControlBoxXCP
                    oXcpControlBox = o
                    If Not oXcpControlBox.Connect.IsError Then
                        If (Not oXcpControlBox.GetExtendedBootloaderInfo(oExtendedBLInfo).IsError) Then
                            Return oExtendedBLInfo.MultiCastSupport
                        End If
                    End If
                End If
                Return False
            End Function
        ).Cast(Of ControlBoxXCP).ToList()
    End Function

    ''' <summary>
    ''' Returns supported devices, which can be flashed in parallel
    ''' </summary>
    Friend Function GetMulticastBLSupportedBLDevices() As List(Of IMulticastBLDevice)
        If TypeOf oComm?.SerialPort Is LOGIClink_TunnelWrapper Then
            Return New List(Of IMulticastBLDevice)
        End If

        ' Each bootloader whose version info reports MultiCastSupport must implement
        ' IMulticastBLDevice, otherwise the Cast raises InvalidCastException when ToList runs.
        Return oComm.BootloaderList.Where(
            Function(o As IBootloader) o.BootloaderVersionInfo.MultiCastSupport
            ).Cast(Of IMulticastBLDevice).ToList()
    End Function

    ''' <summary>
    ''' Checks , if two multicast dev are found
    ''' </summary>
    Friend Function GetMulticastBLSupportedDevices(ByRef lstMulticastControlbox As List(Of ControlBoxXCP), ByRef lstMulticastBootloader As List(Of IMulticastBLDevice)) As Boolean
        ' Fewer than two devices in total can never form a parallel set, so both lists come back
        ' empty without any device being connected; for example one control box and no bootloaders
        ' returns False at once.
        If (oComm.ControlBoxes.Count + oComm.BootloaderList.Count) < 2 Then
            lstMulticastControlbox = New List(Of ControlBoxXCP)
            lstMulticastBootloader = New List(Of IMulticastBLDevice)
            Return False
        End If

        ' Both ByRef lists are assigned on every path, so callers always get non-Nothing lists.
        If TypeOf oComm?.SerialPort Is LOGIClink_TunnelWrapper Then
            ' setup logiclink problem
            lstMulticastControlbox = New List(Of ControlBoxXCP)
            lstMulticastBootloader = New List(Of IMulticastBLDevice)
            Return False
        End If
        ' Example: two control boxes of which one supports multicast, plus one multicast
        ' bootloader, gives 1 + 1 = 2 and returns True.
        lstMulticastControlbox = GetMulticastBLSupportedCBDevices()
        lstMulticastBootloader = GetMulticastBLSupportedBLDevices()

        Return (lstMulticastBootloader.Count + lstMulticastControlbox.Count) >= 2
    End Function

End Class

''' <summary>
''' Flashes one device per call: it selects the device, enters its bootloader, checks the image
''' against that bootloader, then runs the transfer.
''' </summary>
Friend Class clsFlasherLOGIClink
    Inherits clsSubFlasher

    ''' <summary>
    ''' Returns the first error met, or the transfer's own result; once sRet leaves OK no later step
    ''' runs.
    ''' </summary>
    Friend Overrides Function flashFirmware(oLimitToDeviceClass As Communication.Communication.EnumDeviceClass) As enCommunicationErrors
        Dim oRet As New SCommunicationError(ECommunicationError.OK)
        Dim sRet As enCommunicationErrors = enCommunicationErrors.OK
        Dim dtStart As DateTime = Date.Now
        Dim dtEnd As DateTime = Date.Now
        Dim oDeviceFound As Communication.Communication.EnumDevice
        Dim bCBFound As Boolean = False
        Dim bSetupLogiclinkFound As Boolean = False

        ' Cereal checks are switched on only when the image header lists LOGIClink or BLE hub
        ' product support; without a header, the flag keeps whatever value it already had.
        If oFlashImageParser.AppInfoHeader IsNot Nothing Then
            bSetupLogiclinkFound = oFlashImageParser.AppInfoHeader.isProductTypeSupported(enProductType.PROD_TYPE_LOGICLINK) OrElse oFlashImageParser.AppInfoHeader.isProductTypeSupported(enProductType.PROD_TYPE_BLE_HUB_NF)
        End If

        If oFlashImageParser.AppInfoHeader Is Nothing Then
            bSetupLogiclinkFound = False
        End If

        If bSetupLogiclinkFound Then
            Me.bCheckHexFileControlboxIdentifier = True
        End If

        'now we have to reset the deviceClass, because the cereal and the display are at the same time a "loading device"
        oLimitToDeviceClass = oLimitToDeviceClass And Communication.Communication.EnumDeviceClass.LoadingDevice
        ' The And keeps only LoadingDevice bits; if the caller passed none of them the result is 0
        ' and the whole LoadingDevice class is used, so the search always stays within loading
        ' devices.
        If oLimitToDeviceClass = CType(0, Communication.Communication.EnumDeviceClass) Then
            oLimitToDeviceClass = Communication.Communication.EnumDeviceClass.LoadingDevice
        End If
        ' The returned device decides below whether a running application (CB) or an already
        ' active bootloader is addressed.
        oDeviceFound = oComm.GetConnectedDevice(oLimitToDeviceClass, False, bCBFound)

        'until we found the cereal (version 3) bootloader code, we must deny flashing a CB V3! (hot fix)
        'bugfix for issue 12338: only flash V3 LOGIClink with Cereal HEX files
        If bCheckHexFileControlboxIdentifier Then
            ' Only a device reported as CB is checked here; a rejected image sets
            ' HEXFILE_INCOMPATIBLE_ERROR before the loop, so the loop body never runs and no
            ' bootloader is entered.
            If oDeviceFound <> CType(0, Communication.Communication.EnumDevice) AndAlso oDeviceFound <> CType(1, Communication.Communication.EnumDevice) AndAlso oDeviceFound = Communication.Communication.EnumDevice.CB Then
                If oFlashImageParser.FlashData.SupportedBootloader <> Communication.Communication.EnumBootloader.LUM_Cereal Then
                    sRet = enCommunicationErrors.HEXFILE_INCOMPATIBLE_ERROR
                End If
            End If
        End If

        dtStart = Date.Now 'Start timestamp

        'now start the flashing procedure
        Application.DoEvents()

        'Enter the bootloader and check for logic display
        'First check for the bootloader version --> Determine upgradability
        Dim oBootloadClass As Communication.Communication.EnumBootloaderClass = 0
        Dim idx As Integer = 0
        Dim maxDevices As Integer = 1
        Dim deviceCount As Integer = 0

        If oDeviceFound <> Communication.Communication.EnumDevice.CB Then
            'only if there is a bootloader currently active --> get the deviceclass of the Bootloader
            oBootloadClass = Me.oComm.GetConnectedBootloader(Communication.Communication.EnumBootloaderClass.LOGIClink, True, Communication.Communication.EDeviceClassification.Bootloader)
        Else
            ' A device still running as CB is assumed to carry the LOGIClink bootloader, so the
            ' Cereal check in the flashing step applies to it as well.
            oBootloadClass = Communication.Communication.EnumBootloaderClass.LOGIClink
        End If

        ' One device per call, so the loop body runs at most once and idx 0 selects the first
        ' control box.
        maxDevices = 1

        'now flash the device in normal mode
        While (sRet = enCommunicationErrors.OK And idx < maxDevices)
            Dim oCBxcp As ControlBox = Nothing
            Dim oBootloaderXcp As IBootloader = Nothing

            'init new progressbar
            invokeDeviceCountUpdate(deviceCount + 1, maxDevices)

            Dim bNotFirstRun As Boolean = False

            If oComm Is Nothing Then
                sRet = enCommunicationErrors.BOOTLOADER_COMMUNICATION_ERROR
            End If

            'Enter bootloader
            If sRet = enCommunicationErrors.OK Then
                oCBxcp = Nothing
                oBootloaderXcp = Nothing
                'set the bootloader param to nothing

                If oComm.ControlBox Is Nothing Or oDeviceFound = 0 Then 'no Controlbox found just enter the bootloader
                    ' Devices 0 and 1 or a missing ControlBox get a new LOGIClink on the shared
                    ' serial port; any other device reuses the connection's control box at idx
                    ' after reinitialising its serial interface.
                    oCBxcp = New LOGIClink(oComm.SerialPort)
                ElseIf oDeviceFound = CType(1, Communication.Communication.EnumDevice) Then
                    oCBxcp = New LOGIClink(oComm.SerialPort)
                Else
                    oCBxcp = oComm.ControlBoxes(idx)
                    oCBxcp.InitSerialInterface()
                End If
                If sRet = enCommunicationErrors.OK Then
                    'if we already have an error, then we must retry!
                    If oRet.IsError Then
                        bNotFirstRun = True
                    End If
                    invokeInfoUpdate("Enter Bootloader...")
                    invokePercentageUpdate(0)
                    ' oRet starts as OK, so on the first pass bNotFirstRun is False: a failed
                    ' entry is retried once after 100 ms, and a second failure stops with
                    ' BOOTLOADER_ENTERBL_ERROR. On a pass that follows an error there is no retry
                    ' and a failed entry does not set sRet.
                    oRet = oCBxcp.EnterBootloader()
                    'if we come from "bootloader" mode, only try once more
                    If Not bNotFirstRun And oRet.IsError Then
                        Thread.Sleep(100)
                        oRet = oCBxcp.EnterBootloader()
                    End If
                    If Not bNotFirstRun And oRet.IsError Then
                        sRet = enCommunicationErrors.BOOTLOADER_ENTERBL_ERROR
                    End If
                    dtEnd = Date.Now 'End timestamp
                End If
            End If

            'Flash the Logic device
            If sRet = enCommunicationErrors.OK Then
                Dim oFlasher As IConcreteFlasher = Nothing
                oBootloaderXcp = Nothing


                If oComm Is Nothing Then
                    sRet = enCommunicationErrors.BOOTLOADER_COMMUNICATION_ERROR
                Else
                    Try
                        ' The transfer uses this new LOGIClink object, stored in oComm.Bootloader,
                        ' rather than the object that entered the bootloader; both share the same
                        ' serial port.
                        oComm.Bootloader = New LOGIClink(oComm.SerialPort)
                        oBootloaderXcp = oComm.Bootloader

                        'Init the serial connection with Display and enter bootloader
                        oBootloaderXcp.InitSerialInterface()
                        'Set bootloader mode and check for errors during communication

                        'bugfix for issue 12338: only flash V3 LOGIClink with Cereal HEX files
                        If bCheckHexFileControlboxIdentifier = True AndAlso oBootloadClass = Communication.Communication.EnumBootloaderClass.LOGIClink Then
                            If oFlashImageParser.FlashData.SupportedBootloader <> Communication.Communication.EnumBootloader.LUM_Cereal Then
                                sRet = enCommunicationErrors.HEXFILE_INCOMPATIBLE_ERROR
                            End If
                        End If

                        If sRet = enCommunicationErrors.OK Then
                            ' Only the LOGIClink class leads to a transfer. For None or ControlBox
                            ' with Cereal checks on, a control box that still connects reports
                            ' failed bootloader entry, one that does not reports an unknown
                            ' device; without the checks the result is NO_DEVICE_DETECTED_ERROR.
                            Select Case oBootloadClass
                                Case Communication.Communication.EnumBootloaderClass.None, Communication.Communication.EnumBootloaderClass.ControlBox
                                    If bCheckHexFileControlboxIdentifier = True Then
                                        If oCBxcp.Connect.IsError = False Then
                                            sRet = enCommunicationErrors.BOOTLOADER_ENTERBL_ERROR
                                        Else
                                            sRet = enCommunicationErrors.UNKNOWN_DEVICE_TYPE
                                        End If
                                    Else
                                        'No supported bootloader found
                                        sRet = enCommunicationErrors.NO_DEVICE_DETECTED_ERROR
                                    End If

                                Case Communication.Communication.EnumBootloaderClass.LOGIClink
                                    oBootloaderXcp.InfoUpdateDelegate = oInfoDelegate
                                    oBootloaderXcp.PercentageUpdate = oPercentageDelegate
                                    ' The flasher gets the file path rather than the parser, and
                                    ' its bootloader reports through the same info and percentage
                                    ' callbacks as this class.
                                    oFlasher = New clsLOGIClinkFlasher(CType(oBootloaderXcp, LOGIClink), oFlashImageParser.FilePath)

                                    'second security check if we have a different bootloader than new manifest for flash, after reread
                                    If bCheckHexFileControlboxIdentifier Then
                                        ' Checks the image again, this time against the
                                        ' bootloaders that the new flasher reports as supported.
                                        If Not oFlasher.SupportedBootloader.Contains(oFlashImageParser.FlashData.SupportedBootloader) Then
                                            sRet = enCommunicationErrors.BOOTLOADER_NOT_SUPPORTED
                                        End If
                                    End If

                                Case Else 'Not known bootloader class
                                    ' With Cereal checks on, an unknown bootloader class is
                                    ' refused outright; otherwise the control box connection
                                    ' decides between failed entry and unknown device, as for
                                    ' None.
                                    If bCheckHexFileControlboxIdentifier Then
                                        sRet = enCommunicationErrors.BOOTLOADER_NOT_SUPPORTED
                                    ElseIf oCBxcp.Connect.IsError = False Then
                                        sRet = enCommunicationErrors.BOOTLOADER_ENTERBL_ERROR
                                    Else
                                        sRet = enCommunicationErrors.UNKNOWN_DEVICE_TYPE
                                    End If

                            End Select
                        End If
                        dtEnd = Date.Now 'End timestamp

                        If sRet = enCommunicationErrors.OK Then
                            ' FlashFirmwareThreading returns only after the background flash
                            ' thread has ended, and any exception on that thread arrives here as
                            ' FLASHING_GENERAL_ERROR.
                            oFlasher.BootloaderUpdater = Me.BootloaderUpdater
                            sRet = FlashFirmwareThreading(oFlasher)
                            dtEnd = Date.Now 'End timestamp
                        End If
                    Catch ex As Exception
                        ' Any exception while creating the bootloader, opening its serial
                        ' interface or checking the image also becomes a general flashing error.
                        sRet = enCommunicationErrors.FLASHING_GENERAL_ERROR
                    End Try
                End If
            End If

            ' Both counters advance even after an error; the loop condition then ends the loop.
            idx += 1
            deviceCount += 1
        End While

        ' Reports a count error only when no device was processed and no other error had already
        ' been recorded.
        If deviceCount = 0 AndAlso sRet = enCommunicationErrors.OK Then
            sRet = enCommunicationErrors.FLASHING_INV_DEVICE_COUNT_ERROR
        End If

        Return sRet

    End Function

End Class
