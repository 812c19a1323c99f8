' Flashes a firmware image into control boxes and bootloaders on a serial bus, one device per loop
' pass. The product types in the image header choose the device classes. The bus is then queried
' for a connected device and for bootloaders, and in multicast mode the eligible boxes are first
' switched into their bootloaders before the method calls itself once more. Each pass gets a
' control box driver, enters its bootloader, picks the matching bootloader object, checks it
' against the image, builds a concrete flasher and runs FlashFirmwareThreading, then fixes bus
' addresses. Shared state is oComm, oFlashImageParser, BootloaderUpdater and
' bCheckHexFileControlboxIdentifier; the first error met, or OK, is returned.
Imports System.Threading
Imports GarroVik.Communication

Partial Class clsFlasherLIN
    Inherits clsSubFlasher

    ''' <summary>
    ''' Entry point. It always starts a non-reentrant pass, so the multicast preparation below can
    ''' switch the boxes into their bootloaders once before any flashing.
    ''' </summary>
    Friend Overrides Function flashFirmware(ByVal oLimitToDeviceClass As Communication.Communication.EnumDeviceClass) As enCommunicationErrors

        Return flashFirmware(False, oLimitToDeviceClass)

    End Function

    ''' <summary>
    ''' bReentrant is True only for the single recursive call made after the multicast boxes have
    ''' entered their bootloaders. That pass does not switch boxes again; it rebuilds the multicast
    ''' bootloader list instead.
    ''' </summary>
    Private Overloads Function flashFirmware(ByVal bReentrant As Boolean, ByVal oLimitToDeviceClass As Communication.Communication.EnumDeviceClass) As enCommunicationErrors

        Dim oResultCBControl As New GarroVik.Communication.SCommunicationError(0)
        Dim oError As enCommunicationErrors = enCommunicationErrors.OK
        Dim dtStart As Date = Date.Now
        Dim dtEnd As Date = Date.Now
        Dim enSelectedDevice As GarroVik.Communication.Communication.EnumDevice
        Dim oCBConnected As Boolean = False
        ' The property is copied into a local so that the multicast mode can be switched off below
        ' without changing the shared setting.
        Dim bCurrentMulticast As Boolean = MulticastFlashing

        ' NONE means the caller sets no limit, so both LSU_LIN and HSU_MONO_MULTI are allowed
        ' before the image narrows the choice.
        If oLimitToDeviceClass = GarroVik.Communication.Communication.EnumDeviceClass.NONE Then
            oLimitToDeviceClass = Communication.Communication.EnumDeviceClass.LSU_LIN Or Communication.Communication.EnumDeviceClass.HSU_MONO_MULTI
        End If
        ' The supported product types from the image header narrow the allowed classes with a
        ' bitwise And, so only class bits the caller allowed can remain. An image that matches
        ' none of the listed types returns before the bus is touched.
        If oFlashImageParser.AppInfoHeader.isProductTypeSupported(enProductType.AHB921110100AA) OrElse
           oFlashImageParser.AppInfoHeader.isProductTypeSupported(enProductType.AHB931110100AA) OrElse
           oFlashImageParser.AppInfoHeader.isProductTypeSupported(enProductType.AHB931110100AB) OrElse
           oFlashImageParser.AppInfoHeader.isProductTypeSupported(enProductType.AHB931110100AC) Then
            oLimitToDeviceClass = oLimitToDeviceClass And Communication.Communication.EnumDeviceClass.LSU_LIN
        ElseIf oFlashImageParser.AppInfoHeader.isProductTypeSupported(enProductType.ALS951110101AC) OrElse
               oFlashImageParser.AppInfoHeader.isProductTypeSupported(enProductType.ALS961110101AC) OrElse
               oFlashImageParser.AppInfoHeader.isProductTypeSupported(enProductType.ALS1041110101AC) Then
            oLimitToDeviceClass = oLimitToDeviceClass And Communication.Communication.EnumDeviceClass.LSU_LIN

        ElseIf oFlashImageParser.AppInfoHeader.isProductTypeSupported(enProductType.AHB014110101AA_HSUFL) OrElse
               oFlashImageParser.AppInfoHeader.isProductTypeSupported(enProductType.AHB014110101AB_HSUFL) OrElse
               oFlashImageParser.AppInfoHeader.isProductTypeSupported(enProductType.AHB014110101AA_HSU4FL) Then
            oLimitToDeviceClass = oLimitToDeviceClass And Communication.Communication.EnumDeviceClass.HSU_MONO_MULTI

        Else
            Return enCommunicationErrors.CONTROLBOX_TYPE_NOT_SUPPORTED
        End If
        ' The detected device decides whether the control box list counts as devices to flash.
        ' NONE gives zero further down and also sends every pass into the first case of the driver
        ' selection.
        enSelectedDevice = oComm.GetConnectedDevice(oLimitToDeviceClass, False, oCBConnected)

        If enSelectedDevice <> GarroVik.Communication.Communication.EnumDevice.CONTROLBOX1 AndAlso
           enSelectedDevice <> GarroVik.Communication.Communication.EnumDevice.CONTROLBOX2 AndAlso
           enSelectedDevice <> GarroVik.Communication.Communication.EnumDevice.HS4_LIN_HVMTR AndAlso
           enSelectedDevice <> GarroVik.Communication.Communication.EnumDevice.HSU_MTR AndAlso
           enSelectedDevice <> GarroVik.Communication.Communication.EnumDevice.DMUI_C AndAlso
           enSelectedDevice <> GarroVik.Communication.Communication.EnumDevice.HSU_FL_L AndAlso
           enSelectedDevice <> GarroVik.Communication.Communication.EnumDevice.DMUI_LSU_L Then

        End If
        Dim oBootloaderclass As Communication.Communication.EnumBootloaderClass
        Dim bOnlineRead As Boolean

        Dim iCBClientController As Integer
        Dim iBootloaderController As Integer
        Dim iDevicesToFlash As Integer
        Dim iAdditionalDevices As Integer
        Dim iBootloadersDetected As Integer
        Dim iBootloaderConnectedControllers As Integer
        Dim iDevicesDone As Integer
        Dim iFirstMulticastIndex As Integer

        Dim bCheckHexFile As Boolean = bCheckHexFileControlboxIdentifier
        dtStart = Date.Now
        ' Processes pending UI messages before the long bus work starts.
        Application.DoEvents()

        bOnlineRead = False
        Dim oVersionInfoList As New List(Of IControlBox.StructVersionInfo)
        oBootloaderclass = Communication.Communication.EnumBootloaderClass.NONE
        iCBClientController = 0
        iBootloaderController = 0
        iDevicesToFlash = 1
        iAdditionalDevices = 0
        iBootloadersDetected = 0
        iBootloaderConnectedControllers = 0
        iDevicesDone = 0
        iFirstMulticastIndex = -1
        ' This is the number of control boxes to walk when no bootloaders are found. For example,
        ' three boxes and a detected device give 3, and no detected device gives 0.
        iDevicesToFlash = IIf(enSelectedDevice <> GarroVik.Communication.Communication.EnumDevice.NONE, oComm.ControlBoxes.Count, 0)
        dtStart = Date.Now

        ' LSU_LIN is tested first, so a limit that still holds both classes is searched with the
        ' LSU_SHARED classification. When neither bit survived the narrowing, the limit is reset
        ' to NONE and the search is unclassified.
        If (oLimitToDeviceClass And Communication.Communication.EnumDeviceClass.LSU_LIN) = Communication.Communication.EnumDeviceClass.LSU_LIN Then
            oBootloaderclass = oComm.GetConnectedBootloader(Communication.Communication.EnumBootloaderClass.LSU_SVC, True, Communication.Communication.EDeviceClassification.LSU_SHARED)
        ElseIf (oLimitToDeviceClass And Communication.Communication.EnumDeviceClass.HSU_MONO_MULTI) = Communication.Communication.EnumDeviceClass.HSU_MONO_MULTI Then
            oBootloaderclass = oComm.GetConnectedBootloader(Communication.Communication.EnumBootloaderClass.LSU_SVC, True, Communication.Communication.EDeviceClassification.HSU_SHARED)
        Else
            oLimitToDeviceClass = Communication.Communication.EnumDeviceClass.NONE
            oBootloaderclass = oComm.GetConnectedBootloader(Communication.Communication.EnumBootloaderClass.LSU_SVC, True, Communication.Communication.EDeviceClassification.UNDEFINED)
        End If
        '########## Multicast preinit##################################
        Static oMulticastSupportedCBList As New List(Of Communication.ControlBoxXCP)
        Static oMulticastSupportedBLList As New List(Of Communication.IMulticastBLDevice)

        If bCurrentMulticast Then


            ' The first pass switches every multicast-capable box into its bootloader. The first
            ' box that fails ends the whole call with BOOTLOADER_ENTERBL_ERROR, and the boxes
            ' already switched stay in their bootloaders.
            If Not bReentrant AndAlso GetMulticastBLSupportedDevices(oMulticastSupportedCBList, oMulticastSupportedBLList) Then
                Dim iLoopCount As Integer
                iLoopCount = 0

                For Each oCB As ControlBoxXCP In oMulticastSupportedCBList

                    oResultCBControl = oCB.Connect()
                    invokeInfoUpdate("Enter Bootloader MC (Device: " & CStr(iLoopCount + 1) & ")...")
                    invokePercentageUpdate(0)
                    oResultCBControl = oCB.EnterBootloader()

                    If oResultCBControl.IsError Then
                        Return enCommunicationErrors.BOOTLOADER_ENTERBL_ERROR
                    End If

                    iLoopCount += 1
                Next

                ' The recursive call starts detection from the top, so bootloaders that appeared
                ' after the boxes switched are found. Its result is returned unchanged.
                Return flashFirmware(True, oLimitToDeviceClass)

            Else
                If bReentrant Then
                    'reentrant already done
                    oMulticastSupportedCBList = New List(Of Communication.ControlBoxXCP)
                    ' On the reentrant pass, multicast is kept only for two or more bootloaders.
                    ' With one or none, the list is emptied and the devices are flashed one by
                    ' one.
                    oMulticastSupportedBLList = GetMulticastBLSupportedBLDevices()

                    bCurrentMulticast = oMulticastSupportedBLList.Count > 1
                    If Not bCurrentMulticast Then
                        oMulticastSupportedBLList.Clear()
                    End If
                Else
                    ' No multicast candidates were found on the first pass, so multicast flashing
                    ' is switched off for this run.
                    oMulticastSupportedCBList = New List(Of Communication.ControlBoxXCP)
                    oMulticastSupportedBLList = New List(Of Communication.IMulticastBLDevice)
                    bCurrentMulticast = False
                End If

            End If

        Else
            oMulticastSupportedCBList = New List(Of Communication.ControlBoxXCP)
            oMulticastSupportedBLList = New List(Of Communication.IMulticastBLDevice)
        End If
        '############################################################
        bOnlineRead = oBootloaderclass <> Communication.Communication.EnumBootloaderClass.NONE
        ' bOnlineRead selects the bootloader-driven loop, which walks bootloaders instead of
        ' control boxes. If the list is empty, the class is cleared so that the loop walks the
        ' control boxes instead.
        If bOnlineRead Then
            iBootloadersDetected = oComm.BootloaderList.Count
            iBootloaderConnectedControllers = iBootloadersDetected
            If iBootloadersDetected = 0 Then
                oBootloaderclass = Communication.Communication.EnumBootloaderClass.NONE
                bOnlineRead = False
            End If
        End If


        dtStart = Date.Now

        If oLimitToDeviceClass = Communication.Communication.EnumDeviceClass.NONE Or
           (oLimitToDeviceClass And Communication.Communication.EnumDeviceClass.LSU_LIN) = Communication.Communication.EnumDeviceClass.LSU_LIN Or
           (oLimitToDeviceClass And Communication.Communication.EnumDeviceClass.HSU_MONO_MULTI) = Communication.Communication.EnumDeviceClass.HSU_MONO_MULTI Then

            ' With no bootloader and no control box to flash, the error stops the loop before it
            ' runs once. iAdditionalDevices keeps the box count for the bound check in the
            ' bootloader update branch.
            If bOnlineRead = False And
               iDevicesToFlash = 0 Then
                oError = enCommunicationErrors.FLASHING_INV_DEVICE_COUNT_ERROR
            End If

            iAdditionalDevices = iDevicesToFlash
        Else
            iDevicesToFlash = 1
        End If

        'beim Serialnummernflashen dürfen nur alle cb Refidentifiziert werden werden nachdem alle gecountet wurden
        If iBootloaderConnectedControllers <> 0 AndAlso iDevicesToFlash <> 0 Then
            ' Each bootloader gets the lowest of addresses 0 to 7 not already used as a control
            ' box service address and held by no other bootloader. For example, control boxes at 0
            ' and 2 leave {1, 3, 4, 5, 6, 7}: a bootloader at 5 is moved to 1, and a next one
            ' already at 3 stays there; with no boxes, a bootloader at 5 is moved to 1 when a later
            ' one is at 0. Bootloaders beyond the free addresses make First throw.
            Dim lstFreeAddresses As New List(Of Integer) From {0, 1, 2, 3, 4, 5, 6, 7}
            ' The ?. operator skips the removal when there is no box list. Removing an address
            ' that is not in the list does nothing.
            oComm.ControlBoxes?.ForEach(Sub(x) lstFreeAddresses.Remove(CInt(x.ControlboxVersionInfo.ServiceAddress(0))))
            oComm.BootloaderList.ForEach(Sub(x)
                                             Dim iFree As Integer = lstFreeAddresses.First(Function(iAddress) iAddress = x.AddressOffset OrElse Not oComm.BootloaderList.Any(Function(o) o.AddressOffset = iAddress))
                                             If x.AddressOffset <> CByte(iFree) Then
                                                 ' The node is moved on the bus first, and then the
                                                 ' object is updated. This keeps AddressOffset equal
                                                 ' to the bus address for the Any checks on the
                                                 ' bootloaders that follow and for the service
                                                 ' address match inside the loop.
                                                 GarroVik.Communication.UnknownLDSBootloaderOnLIN.ReAssignNode(Me.oComm.SerialPort, x.AddressOffset, CByte(iFree))
                                                 x.SetAddress(CByte(iFree))
                                             End If
                                             lstFreeAddresses.Remove(iFree)
                                         End Sub)
        End If


        ' The container wraps the multicast bootloaders and is disposed when the loop ends,
        ' including on the early Return in the bootloader update branch. Multicast stays on only
        ' for more than one device and only when every device reports MulticastActive.
        Using oConManager As New GarroVik.Communication.MulticastBLContainer(oMulticastSupportedBLList)
            oMulticastSupportedBLList = oConManager.DeviceList
            bCurrentMulticast = (oMulticastSupportedBLList.Count > 1) AndAlso oMulticastSupportedBLList.TrueForAll(Function(o) TypeOf o Is GarroVik.Communication.IMulticastBLDevice AndAlso o.MulticastActive)

            ' The loop stops at the first error. Otherwise it runs while control boxes remain to
            ' be walked, or while the bootloader-driven mode is still on.
            While oError = enCommunicationErrors.OK And
              (iCBClientController < iDevicesToFlash Or bOnlineRead)

                Dim oCBDevice As GarroVik.Communication.ControlBox = Nothing
                Dim oBootloaderDevice As IBootloader = Nothing
                Dim bIsMulticastDevice As Boolean = False
                ' The progress total is the number of control boxes plus the number of bootloaders
                ' found before the loop. For example, two boxes and three bootloaders give "1 of
                ' 5" on the first pass.
                invokeDeviceCountUpdate(iDevicesDone + 1, iDevicesToFlash + iBootloadersDetected)

                Dim bCommError As Boolean = False

                If oComm Is Nothing Then
                    oError = enCommunicationErrors.BOOTLOADER_COMMUNICATION_ERROR
                End If

                If oError = enCommunicationErrors.OK Then

                    oCBDevice = Nothing
                    oBootloaderDevice = Nothing

                    ' The first true case wins. Without a connected box, a driver is built on the
                    ' serial port from the port type and the image. HSU_MTR and DMUI_C pick a
                    ' driver by bootloader type. Box mode takes the next listed box, and
                    ' bootloader mode with a known box leaves oCBDevice as Nothing.
                    Select Case True

                        Case oComm.ControlBox Is Nothing Or enSelectedDevice = Communication.Communication.EnumDevice.NONE
                            'Interprete FW XCP as FW
                            Select Case True

                                ' These direct serial port types get a driver chosen from the
                                ' image's product type. Any other port type, or a product type not
                                ' listed, falls back to UnknownXCPOnLINControlbox.
                                Case oComm.SerialPort.PortType = Communication.IPortWrapper.EPortType.USB_BM_SERIAL,
                                     oComm.SerialPort.PortType = Communication.IPortWrapper.EPortType.USB_HID_OVER_SERIAL,
                                     oComm.SerialPort.PortType = Communication.IPortWrapper.EPortType.USB_HID_SERIAL_MC2,
                                     oComm.SerialPort.PortType = Communication.IPortWrapper.EPortType.UART
                                    'ControlBoxes with Firmware actually not supporting XCP over LIN
                                    If oFlashImageParser.AppInfoHeader.isProductTypeSupported(enProductType.AHB921110100AA) OrElse
                                       oFlashImageParser.AppInfoHeader.isProductTypeSupported(enProductType.AHB931110100AB) OrElse
                                       oFlashImageParser.AppInfoHeader.isProductTypeSupported(enProductType.AHB931110100AA) OrElse
                                       oFlashImageParser.AppInfoHeader.isProductTypeSupported(enProductType.AHB931110100AC) Then

                                        oCBDevice = New Communication.DynamicMotion1(oComm.SerialPort)
                                    ElseIf oFlashImageParser.AppInfoHeader.isProductTypeSupported(enProductType.AHB014110101AB_HSUFL) Then
                                        oCBDevice = New Communication.DMUI_HSU_FL(oComm.SerialPort)
                                    ElseIf oFlashImageParser.AppInfoHeader.isProductTypeSupported(enProductType.AHB014110101AA_HSUFL) Then
                                        oCBDevice = New Communication.DMUI_C(oComm.SerialPort)
                                    ElseIf oFlashImageParser.AppInfoHeader.isProductTypeSupported(enProductType.AHB014110101AA_HSU4FL) Then
                                        oCBDevice = New Communication.HSTouchGD32_UART(oComm.SerialPort)
                                    Else
                                        oCBDevice = New Communication.UnknownXCPOnLINControlbox(oComm.SerialPort)
                                    End If
                                Case Else
                                    oCBDevice = New Communication.UnknownXCPOnLINControlbox(oComm.SerialPort)
                            End Select
                        Case enSelectedDevice = Communication.Communication.EnumDevice.HSU_MTR OrElse
                             enSelectedDevice = Communication.Communication.EnumDevice.DMUI_C
                            'Interprete FW XCP as FW

                            Select Case oComm.Bootloader.BootloaderVersionInfo.BootloaderType
                                Case Communication.Communication.EnumBootloader.LSU_SVC
                                    oCBDevice = New Communication.UnknownXCPOnLINControlbox(oComm.SerialPort)
                                Case Communication.Communication.EnumBootloader.HSU_BSL
                                    oCBDevice = New Communication.HSTOUCH2(oComm.SerialPort)
                                Case Else
                                    oCBDevice = New Communication.UnknownXCPOnLINControlbox(oComm.SerialPort)
                            End Select

                        Case Not bOnlineRead
                            ' In control box mode, iCBClientController walks oComm.ControlBoxes in
                            ' order. The serial interface is prepared before Connect is called
                            ' below.
                            oCBDevice = oComm.ControlBoxes(iCBClientController)
                            oCBDevice.InitSerialInterface()

                        Case Else


                    End Select

                    If oError = enCommunicationErrors.OK Then
                        ' A failed Connect sets bCommError. The flag suppresses both the retry and
                        ' BOOTLOADER_ENTERBL_ERROR, so a box that cannot be reached still goes on
                        ' to the bootloader search, where its bootloader may already be listening.
                        If Not bOnlineRead Then
                            oResultCBControl = oCBDevice.Connect()
                            If oResultCBControl.IsError Then
                                bCommError = True
                            End If
                            invokeInfoUpdate("Enter Bootloader (Device: " & CStr(iDevicesDone + 1) & ")...")
                            invokePercentageUpdate(0)

                            oResultCBControl = oCBDevice.EnterBootloader()

                            ' The single retry after 100 ms happens only when Connect succeeded
                            ' but entering the bootloader failed.
                            If Not bCommError And oResultCBControl.IsError Then
                                'NI Problem Wiederholung
                                Thread.Sleep(100)
                                oResultCBControl = oCBDevice.EnterBootloader()
                            End If

                            If Not bCommError And oResultCBControl.IsError Then

                                oError = enCommunicationErrors.BOOTLOADER_ENTERBL_ERROR
                            End If

                        End If

                        dtEnd = Date.Now

                        If oError = enCommunicationErrors.OK Then

                            Dim oFlasher As IConcreteFlasher = Nothing
                            oBootloaderDevice = Nothing
                            If oComm Is Nothing Then
                                oError = enCommunicationErrors.BOOTLOADER_COMMUNICATION_ERROR
                            Else

                                Try


                                    ' For an application flash, the image's supported bootloader
                                    ' maps to a class: LSU_SVC or LSU_SVC_BSL give LSU_SVC,
                                    ' HSU_BSL gives HSU_BSL, and any other value gives CYXL07.
                                    If BootloaderUpdater = False Then

                                        Dim enBootloaderClass As Communication.Communication.EnumBootloaderClass = Communication.Communication.EnumBootloaderClass.LSU_SVC
                                        If oFlashImageParser.FlashData.SupportedBootloader = Communication.Communication.EnumBootloader.LSU_SVC OrElse
                                            oFlashImageParser.FlashData.SupportedBootloader = Communication.Communication.EnumBootloader.LSU_SVC_BSL Then
                                            enBootloaderClass = Communication.Communication.EnumBootloaderClass.LSU_SVC
                                        ElseIf oFlashImageParser.FlashData.SupportedBootloader = Communication.Communication.EnumBootloader.HSU_BSL Then
                                            enBootloaderClass = Communication.Communication.EnumBootloaderClass.HSU_BSL
                                        Else
                                            enBootloaderClass = Communication.Communication.EnumBootloaderClass.CYXL07
                                        End If

                                        'Search Bootloader to program
                                        If oBootloaderclass = Communication.Communication.EnumBootloaderClass.NONE Then
                                            If enBootloaderClass = Communication.Communication.EnumBootloaderClass.NONE Then
                                                enBootloaderClass = Communication.Communication.EnumBootloaderClass.LSU_SVC
                                            End If
                                            ' Bootloaders are searched here only when none are
                                            ' known yet, for example in box mode. A successful
                                            ' search restarts the bootloader index at 0 and
                                            ' records how many bootloaders answered.
                                            oBootloaderclass = oComm.GetConnectedBootloader(enBootloaderClass, False, Communication.Communication.EDeviceClassification.UNDEFINED)
                                            If oBootloaderclass <> Communication.Communication.EnumBootloaderClass.NONE Then
                                                iBootloaderController = 0
                                                iBootloaderConnectedControllers = oComm.BootloaderList.Count
                                            End If
                                        Else
                                        End If

                                        ' In multicast mode, the index walks the container's list.
                                        ' Otherwise it walks oComm.BootloaderList. In both cases,
                                        ' an index past the end stops the loop with
                                        ' FLASHING_INV_DEVICE_COUNT_ERROR.
                                        If bCurrentMulticast Then
                                            If iBootloaderController <= oMulticastSupportedBLList.Count - 1 Then
                                                oBootloaderDevice = oMulticastSupportedBLList(iBootloaderController)
                                                oBootloaderDevice.InitSerialInterface()
                                            Else
                                                oError = enCommunicationErrors.FLASHING_INV_DEVICE_COUNT_ERROR
                                            End If

                                        Else
                                            If iBootloaderController <= oComm.BootloaderList.Count - 1 Then
                                                oBootloaderDevice = oComm.BootloaderList(iBootloaderController)
                                                If bCurrentMulticast AndAlso TypeOf oBootloaderDevice Is GarroVik.Communication.IMulticastBLDevice AndAlso CType(oBootloaderDevice, GarroVik.Communication.IMulticastBLDevice).MulticastActive Then
                                                    iBootloaderController += 1

                                                    Continue While

                                                End If
                                                oBootloaderDevice.InitSerialInterface()
                                            Else
                                                oError = enCommunicationErrors.FLASHING_INV_DEVICE_COUNT_ERROR
                                            End If
                                        End If
                                    Else

                                        If oBootloaderclass = Communication.Communication.EnumBootloaderClass.NONE Then

                                            Dim enBootloaderClass As Communication.Communication.EnumBootloaderClass = Communication.Communication.EnumBootloaderClass.LSU_SVC
                                            If enBootloaderClass = Communication.Communication.EnumBootloaderClass.NONE Then
                                                enBootloaderClass = Communication.Communication.EnumBootloaderClass.LSU_SVC
                                            End If
                                            oBootloaderclass = oComm.GetConnectedBootloader(enBootloaderClass, False, Communication.Communication.EDeviceClassification.UNDEFINED)
                                            If oBootloaderclass <> Communication.Communication.EnumBootloaderClass.NONE Then
                                                iBootloaderController = 0
                                                iBootloaderConnectedControllers = oComm.BootloaderList.Count
                                            End If
                                        ElseIf bCurrentMulticast = False Then

                                            ' When updating the bootloader, the list is queried
                                            ' again after the first device, or when it is empty.
                                            ' If fewer than iDevicesDone + 1 bootloaders answer,
                                            ' the method returns at once. For example, with 2
                                            ' bootloaders, 1 extra box and 3 done, 3 >= 3 passes,
                                            ' and then 4 bootloaders must answer.
                                            If iDevicesDone <> 0 OrElse oComm.BootloaderList.Count = 0 Then

                                                If (iBootloaderConnectedControllers + iAdditionalDevices) >= iDevicesDone Then
                                                    Dim enBootloaderClass As Communication.Communication.EnumBootloaderClass = oComm.Bootloader.GetDeviceType
                                                    oBootloaderclass = oComm.GetConnectedBootloader(enBootloaderClass, False, Communication.Communication.EDeviceClassification.UNDEFINED)
                                                    If oComm.BootloaderList.Count >= iDevicesDone + 1 Then

                                                    Else
                                                        Return enCommunicationErrors.FLASHING_INV_DEVICE_COUNT_ERROR
                                                    End If
                                                Else
                                                    oError = enCommunicationErrors.FLASHING_INV_DEVICE_COUNT_ERROR
                                                End If
                                            End If
                                        End If
                                        'decide if bootloader is already known to reduce part of the overhead on slower networks
                                        If oCBDevice IsNot Nothing AndAlso oCBDevice.ControlboxVersionInfo.ServiceAddress IsNot Nothing AndAlso oCBDevice.ControlboxVersionInfo.ServiceAddress.Length > 0 AndAlso oComm.BootloaderList.Any(Function(x) x.AddressOffset = oCBDevice.ControlboxVersionInfo.ServiceAddress(0)) Then
                                            oBootloaderDevice = oComm.BootloaderList.First(Function(x) x.AddressOffset = oCBDevice.ControlboxVersionInfo.ServiceAddress(0))
                                            If oBootloaderDevice Is Nothing Then
                                                oError = enCommunicationErrors.FLASHING_INV_DEVICE_COUNT_ERROR
                                            End If
                                        Else
                                            oBootloaderDevice = oComm.BootloaderList(iDevicesDone)
                                        End If

                                        oBootloaderDevice.InitSerialInterface()


                                    End If
                                    ' The detected bootloader class must match the bootloader the
                                    ' image was built for. Classes not listed here pass this check
                                    ' and are handled by the flasher selection below.
                                    If bCheckHexFileControlboxIdentifier Then
                                        Select Case oBootloaderclass
                                            Case Communication.Communication.EnumBootloaderClass.XMC1400
                                                If oFlashImageParser.FlashData.SupportedBootloader = Communication.Communication.EnumBootloader.XMC_BSL Then
                                                Else
                                                    oError = enCommunicationErrors.HEXFILE_INCOMPATIBLE_ERROR
                                                End If
                                            Case Communication.Communication.EnumBootloaderClass.LSU_SVC
                                                If oFlashImageParser.FlashData.SupportedBootloader = Communication.Communication.EnumBootloader.LSU_SVC OrElse
                                                    oFlashImageParser.FlashData.SupportedBootloader = Communication.Communication.EnumBootloader.LSU_SVC_BSL Then
                                                Else
                                                    oError = enCommunicationErrors.HEXFILE_INCOMPATIBLE_ERROR
                                                End If
                                            Case Communication.Communication.EnumBootloaderClass.HSU_BSL

                                                If oFlashImageParser.FlashData.SupportedBootloader = Communication.Communication.EnumBootloader.HSU_BSL Then
                                                Else
                                                    oError = enCommunicationErrors.HEXFILE_INCOMPATIBLE_ERROR
                                                End If
                                        End Select
                                    End If

                                    ' This only runs when flashing an application onto an LSU_SVC
                                    ' bootloader with a known box service address. The bus node is
                                    ' moved first and the object second, so that the later
                                    ' address-based ping and lookups use the box's address.
                                    If BootloaderUpdater = False AndAlso oBootloaderclass = Communication.Communication.EnumBootloaderClass.LSU_SVC AndAlso oCBDevice IsNot Nothing AndAlso oCBDevice.ControlboxVersionInfo.ServiceAddress IsNot Nothing AndAlso oCBDevice.ControlboxVersionInfo.ServiceAddress.Length > 0 AndAlso oBootloaderDevice.AddressOffset <> oCBDevice.ControlboxVersionInfo.ServiceAddress(0) Then
                                        'reassign detected LDSBootloaders to the values of attached controlboxes: avoids error creation in production because of flipped units
                                        Communication.UnknownLDSBootloaderOnLIN.ReAssignNode(oComm.SerialPort, oBootloaderDevice.AddressOffset, oCBDevice.ControlboxVersionInfo.ServiceAddress(0))
                                        oBootloaderDevice.SetAddress(oCBDevice.ControlboxVersionInfo.ServiceAddress(0))
                                    End If

                                    If oError = enCommunicationErrors.OK Then

                                        ' Records whether this pass used a multicast bootloader.
                                        ' The index bookkeeping after the pass depends on this
                                        ' flag.
                                        bIsMulticastDevice = bCurrentMulticast AndAlso TypeOf oBootloaderDevice Is GarroVik.Communication.IMulticastBLDevice AndAlso CType(oBootloaderDevice, GarroVik.Communication.IMulticastBLDevice).MulticastActive

                                        ' Each known class registers the progress delegates and
                                        ' then wraps the bootloader in its concrete flasher. A
                                        ' cast that does not fit the device throws and ends as
                                        ' FLASHING_GENERAL_ERROR. With the check switch on, the
                                        ' flasher must list the image's bootloader.
                                        Select Case oBootloaderclass

                                            Case Communication.Communication.EnumBootloaderClass.XMC1400

                                                oBootloaderDevice.InfoUpdateDelegate = oInfoDelegate
                                                oBootloaderDevice.PercentageUpdate = oPercentageDelegate
                                                ' Unlike the other cases, the XMC1400 flasher takes
                                                ' oComm.Bootloader rather than the bootloader object
                                                ' chosen for this pass.
                                                oFlasher = New clsTLEFastLINFlasher(CType(oComm.Bootloader, GarroVik.Communication.FastLINBootROMBootloader), oFlashImageParser.FlashData)
                                                If bCheckHexFileControlboxIdentifier Then
                                                    If oFlasher.SupportedBootloader.Contains(oFlashImageParser.FlashData.SupportedBootloader) Then
                                                    Else
                                                        oError = enCommunicationErrors.BOOTLOADER_NOT_SUPPORTED
                                                    End If
                                                End If
                                            Case Communication.Communication.EnumBootloaderClass.LSU_SVC
                                                oBootloaderDevice.InfoUpdateDelegate = oInfoDelegate
                                                oBootloaderDevice.PercentageUpdate = oPercentageDelegate
                                                oFlasher = New clsLDSFlasher(CType(oBootloaderDevice, GarroVik.Communication.UnknownLDSBootloader), oFlashImageParser.FlashData)
                                                If bCheckHexFileControlboxIdentifier Then
                                                    If oFlasher.SupportedBootloader.Contains(oFlashImageParser.FlashData.SupportedBootloader) Then
                                                    Else
                                                        oError = enCommunicationErrors.BOOTLOADER_NOT_SUPPORTED
                                                    End If
                                                End If
                                            Case Communication.Communication.EnumBootloaderClass.HSU_BSL
                                                oBootloaderDevice.InfoUpdateDelegate = oInfoDelegate
                                                oBootloaderDevice.PercentageUpdate = oPercentageDelegate
                                                oFlasher = New clsLDCypressFlasher(CType(oBootloaderDevice, GarroVik.Communication.CypressBootloader), oFlashImageParser.FlashData)
                                                If bCheckHexFileControlboxIdentifier Then
                                                    If oFlashImageParser.AppInfoHeader IsNot Nothing Then
                                                        If oFlasher.SupportedBootloader.Contains(oFlashImageParser.FlashData.SupportedBootloader) Then
                                                        Else
                                                            oError = enCommunicationErrors.BOOTLOADER_NOT_SUPPORTED
                                                        End If
                                                    End If
                                                End If

                                            ' With no usable bootloader class, the check switch
                                            ' always ends the pass with an error. It is
                                            ' BOOTLOADER_ENTERBL_ERROR if the box still answers
                                            ' Connect, since it did not switch, and
                                            ' UNKNOWN_DEVICE_TYPE otherwise. Without the switch,
                                            ' the image's target platform chooses the flasher.
                                            Case Communication.Communication.EnumBootloaderClass.NONE,
                                                 Communication.Communication.EnumBootloaderClass.ControlBoxBSL
                                                If bCheckHexFileControlboxIdentifier Then
                                                    If Not oCBDevice.Connect().IsError Then

                                                        oError = enCommunicationErrors.BOOTLOADER_ENTERBL_ERROR
                                                    Else
                                                        oError = enCommunicationErrors.UNKNOWN_DEVICE_TYPE

                                                    End If

                                                Else
                                                    If oFlashImageParser.AppInfoHeader IsNot Nothing Then


                                                        Select Case oFlashImageParser.AppInfoHeader.TargetPlatform
                                                            Case enTargetPlatformType.TLE987
                                                                oBootloaderDevice.InfoUpdateDelegate = oInfoDelegate
                                                                oBootloaderDevice.PercentageUpdate = oPercentageDelegate
                                                                oFlasher = New clsLDSFlasher(oBootloaderDevice, oFlashImageParser.FlashData)

                                                            Case enTargetPlatformType.CYPRESS
                                                                oBootloaderDevice.InfoUpdateDelegate = oInfoDelegate
                                                                oBootloaderDevice.PercentageUpdate = oPercentageDelegate
                                                                oFlasher = New clsLDCypressFlasher(oBootloaderDevice, oFlashImageParser.FlashData)

                                                            Case Else
                                                                If Not oCBDevice.Connect().IsError Then

                                                                    oError = enCommunicationErrors.BOOTLOADER_ENTERBL_ERROR
                                                                Else
                                                                    oError = enCommunicationErrors.UNKNOWN_DEVICE_TYPE

                                                                End If

                                                        End Select
                                                    Else
                                                        oError = enCommunicationErrors.UNKNOWN_DEVICE_TYPE
                                                    End If
                                                End If
                                            Case Else
                                                If bCheckHexFileControlboxIdentifier Then
                                                    oError = enCommunicationErrors.BOOTLOADER_NOT_SUPPORTED
                                                Else
                                                    If Not oCBDevice.Connect().IsError Then
                                                        oError = enCommunicationErrors.BOOTLOADER_ENTERBL_ERROR
                                                    Else
                                                        oError = enCommunicationErrors.UNKNOWN_DEVICE_TYPE
                                                    End If
                                                End If

                                        End Select
                                        dtEnd = Date.Now

                                        If oError = enCommunicationErrors.OK Then
                                            ' The flasher takes over the update mode.
                                            ' FlashFirmwareThreading performs the transfer and its
                                            ' error code becomes the loop result.
                                            oFlasher.BootloaderUpdater = BootloaderUpdater
                                            oError = FlashFirmwareThreading(oFlasher)

                                            dtEnd = Date.Now

                                        End If
                                    End If

                                Catch ex As Exception
                                    ' Any exception from the selection, the casts or the flashing
                                    ' becomes a general error, which ends the loop after the
                                    ' bookkeeping below.
                                    oError = enCommunicationErrors.FLASHING_GENERAL_ERROR

                                End Try
                            End If


                        End If
                    End If

                End If


                ' cB
                If bOnlineRead Then
                    ' The index of the first multicast bootloader flashed is recorded once, before
                    ' the index advances.
                    If bIsMulticastDevice And iFirstMulticastIndex < 0 Then
                        iFirstMulticastIndex = iBootloaderController
                    End If
                    iBootloaderController += 1
                    If oComm.SerialPort.PortType = Communication.IPortWrapper.EPortType.USB_BM_SERIAL OrElse
                       oComm.SerialPort.PortType = Communication.IPortWrapper.EPortType.USB_HID_OVER_SERIAL OrElse
                       oComm.SerialPort.PortType = Communication.IPortWrapper.EPortType.USB_HID_SERIAL_MC2 OrElse
                       oComm.SerialPort.PortType = Communication.IPortWrapper.EPortType.UART Then
                        ' A multicast pass continues while indexes remain in the multicast list.
                        ' For example, with 3 multicast devices the index reaches 3, and with 5
                        ' listed bootloaders, 3 < 5 keeps the mode on, turns multicast off and
                        ' restarts the index at 0 on the plain list.
                        If bIsMulticastDevice Then
                            If iBootloaderController < oMulticastSupportedBLList.Count Then
                                bOnlineRead = True
                            Else
                                bOnlineRead = iBootloaderController < oComm.BootloaderList.Count
                                If Not bOnlineRead Then
                                    oBootloaderclass = Communication.Communication.EnumBootloaderClass.NONE
                                End If
                                bCurrentMulticast = False
                                iBootloaderController = 0
                            End If
                        Else
                            ' Without multicast the added count is 0. For example, with 2
                            ' bootloaders the index becomes 1, and 1 < 2 continues; after the
                            ' second pass, 2 < 2 ends the bootloader-driven mode. On other port
                            ' types bOnlineRead is not recomputed here.
                            If BootloaderUpdater Then
                                bOnlineRead = iBootloaderController + IIf(bCurrentMulticast, oMulticastSupportedBLList.Count, 0) < oComm.BootloaderList.Count
                            Else
                                ' As for the bootloader update, this continues while the index
                                ' plus the multicast count is still below the bootloader count.
                                bOnlineRead = iBootloaderController + IIf(bCurrentMulticast, oMulticastSupportedBLList.Count, 0) < oComm.BootloaderList.Count
                            End If
                        End If
                    End If
                Else
                    ' In control box mode, only the box index advances. The loop condition
                    ' compares it with the box count.
                    iCBClientController += 1
                End If

                If BootloaderUpdater = False AndAlso oError = enCommunicationErrors.OK Then

                    If oComm.SerialPort.PortType = Communication.IPortWrapper.EPortType.USB_BM_SERIAL OrElse
                        oComm.SerialPort.PortType = Communication.IPortWrapper.EPortType.USB_HID_OVER_SERIAL OrElse
                        oComm.SerialPort.PortType = Communication.IPortWrapper.EPortType.USB_HID_SERIAL_MC2 OrElse
                        oComm.SerialPort.PortType = Communication.IPortWrapper.EPortType.UART Then
                        'set product addresses based on serial numbers in control to old refrence => must be unique, serial number dublicateten are filtered before this is called ->

                        If oBootloaderclass = Communication.Communication.EnumBootloaderClass.LSU_SVC Then
                            ' After an application flash on an office product line device, the
                            ' node must answer at its expected address. The reference id is the
                            ' box's first service address; without one, it is the box count plus
                            ' the bootloader count, so 2 boxes and 1 bootloader give 3.
                            If oFlashImageParser.AppInfoHeader.ProductLine = enProductLine.OFFICE Then


                                'Reassign nodes

                                'detect used reference number
                                Dim bRefIDToSet As Byte

                                If oCBDevice Is Nothing OrElse
                                    oCBDevice.ControlboxVersionInfo.ServiceAddress Is Nothing OrElse
                                    oCBDevice.ControlboxVersionInfo.ServiceAddress.Length < 1 Then
                                    bRefIDToSet = oComm.ControlBoxes.Count + oComm.BootloaderList.Count
                                Else
                                    bRefIDToSet = oCBDevice.ControlboxVersionInfo.ServiceAddress(0)
                                End If


                                Dim abSerialNumberTestRead(3) As Byte

                                Dim bBusFreeLastCommand As Boolean = False

                                ' An online box with a service address needs no action. Otherwise
                                ' the bootloader's address is pinged, and if there is no answer
                                ' the node is reassigned to the reference id. A failed reassign
                                ' stops the loop with COMMUNICATION_OR_ADDRESS_CONFLICT_ERROR.
                                If oCBDevice IsNot Nothing AndAlso
                                oCBDevice.ControlboxVersionInfo.ServiceAddress IsNot Nothing AndAlso
                                oCBDevice.ControlboxVersionInfo.ServiceAddress.Length > 0 AndAlso
                                oCBDevice.IsOnline Then
                                    'nothing to do
                                Else

                                    If Communication.UnknownXCPOnLINControlbox.PingNode(oComm.SerialPort, {oBootloaderDevice.AddressOffset}, bBusFreeLastCommand, abSerialNumberTestRead) Then
                                        'nothing to do
                                    Else
                                        'possible collision
                                        If Communication.UnknownXCPOnLINControlbox.ReAssigenNode(oComm.SerialPort, bRefIDToSet).IsError Then
                                            oError = enCommunicationErrors.COMMUNICATION_OR_ADDRESS_CONFLICT_ERROR

                                        End If
                                    End If
                                End If

                                ' Clearing the class makes the next pass search for bootloaders
                                ' again at the search above. A successful search also restarts the
                                ' bootloader index at 0.
                                If bCurrentMulticast = False Then
                                    oBootloaderclass = Communication.Communication.EnumBootloaderClass.NONE
                                End If
                            End If
                        End If
                    End If
                End If

                If BootloaderUpdater Then
                    If oBootloaderDevice IsNot Nothing Then

                        If oError = enCommunicationErrors.OK Then

                            If oComm.SerialPort.PortType = Communication.IPortWrapper.EPortType.USB_BM_SERIAL OrElse
                            oComm.SerialPort.PortType = Communication.IPortWrapper.EPortType.USB_HID_OVER_SERIAL OrElse
                            oComm.SerialPort.PortType = Communication.IPortWrapper.EPortType.USB_HID_SERIAL_MC2 OrElse
                            oComm.SerialPort.PortType = Communication.IPortWrapper.EPortType.UART Then
                                'set product addresses based on serial numbers in control to old refrence => must be unique, serial number dublicateten are filtered before this is called ->


                                If TypeOf oBootloaderDevice Is GarroVik.Communication.UnknownLDSBootloader AndAlso CType(oBootloaderDevice, GarroVik.Communication.UnknownLDSBootloader).IsAlive = False Then

                                    ' A bootloader that no longer answers after its update is
                                    ' searched for again, starting at the address one below its
                                    ' own, and must then be online at its own address. For
                                    ' example, offset 3 starts the search at 2, and offset 0 wraps
                                    ' to 255.
                                    GarroVik.Communication.UnknownLDSBootloaderOnLIN.EnumerateNewNodes(oComm.SerialPort, CByte(If(oBootloaderDevice.AddressOffset = 0, 255, oBootloaderDevice.AddressOffset - 1)))
                                    If GarroVik.Communication.UnknownLDSBootloaderOnLIN.IsOnline(oComm.SerialPort, oBootloaderDevice.AddressOffset) Then
                                    Else
                                        oError = enCommunicationErrors.COMMUNICATION_OR_ADDRESS_CONFLICT_ERROR
                                    End If

                                End If



                            End If
                        End If
                    End If

                End If
                ' Every pass counts as a done device, including a failed one. The count also
                ' indexes BootloaderList and drives the progress display.
                iDevicesDone += 1
            End While

        End Using

        ' When the loop never ran, the result is always the device count error, even if an earlier
        ' check had already set the same error.
        If iDevicesDone = 0 Then
            oError = enCommunicationErrors.FLASHING_INV_DEVICE_COUNT_ERROR
        End If

        Return oError

    End Function

End Class
