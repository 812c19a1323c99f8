''' <summary>
''' Flashes over a PEAK (CAN) port with the body of clsFlasherCOM.
''' </summary>
Friend Class clsFlasherCAN
    Inherits clsFlasherCOM
End Class


''' <summary>
''' Flashes one device over a serial port: a control box found in firmware mode enters its
''' bootloader first, and the bootloader that answers picks the concrete flasher.
''' </summary>
Friend Class clsFlasherCOM
    Inherits clsSubFlasher

    Friend Overrides Function flashFirmware(oLimitToDeviceClass As Communication.Communication.EnumDeviceClass) As enCommunicationErrors
        Dim sRet As enCommunicationErrors = enCommunicationErrors.OK
        Dim oFlasher As IConcreteFlasher = Nothing
        Dim bCBFound As Boolean = False

        ' A single device is flashed per call, so the count is always reported as one of one.
        invokeDeviceCountUpdate(1, 1)
        ' A control box that is still running its firmware is first switched into its bootloader;
        ' if none is found, the code goes straight on to look for a bootloader that is already
        ' running.
        If oComm.GetConnectedDevice(oLimitToDeviceClass, False, bCBFound) <> Communication.Communication.EnumDevice.NONE AndAlso oComm.ControlBox IsNot Nothing Then
            invokeInfoUpdate("Enter Bootloader...")
            invokePercentageUpdate(0)
            ' OrElse short-circuits, so EnterBootloader runs only after Connect succeeds; either
            ' failure returns before the Try, and exceptions up to here reach the caller.
            If oComm.ControlBox.Connect().IsError OrElse oComm.ControlBox.EnterBootloader().IsError Then Return enCommunicationErrors.BOOTLOADER_ENTERBL_ERROR
        End If

        Try
            ' The bootloader that answers picks the flasher: for these three classes the runtime
            ' type of the bootloader object decides, with the PIC type tested first.
            Select Case oComm.GetConnectedBootloader(Communication.Communication.EDeviceClassification.ipccDevice)
                Case Communication.Communication.EnumBootloaderClass.CC, Communication.Communication.EnumBootloaderClass.HID_LD, Communication.Communication.EnumBootloaderClass.LD
                    If TypeOf oComm.Bootloader Is Communication.PICBootloader Then
                        oFlasher = New clsPICFlasher(oComm.Bootloader, oFlashImageParser.FlashData)
                    ElseIf TypeOf oComm.Bootloader Is Communication.LDBootloader4R8CSTM32FM4STM8 Then
                        oFlasher = New clsLDFlasher4R8CSTM32FM4STM8(oComm.Bootloader, oFlashImageParser.FlashData)
                    Else
                        oFlasher = New clsLDFlasher(oComm.Bootloader, oFlashImageParser.FlashData)
                    End If
                Case Communication.Communication.EnumBootloaderClass.SF_BLE
                    ' Either flag selects the legacy adapter flasher.
                    If SIMPLICITYframe_Adapter_BETA_LEGACY_SUPPORT OrElse C_USE_SF_BLE_BETA_BOOTLOADER_UPDATE_FAILS Then
                        oFlasher = New clsLDFlasherForAdapterBetaLegacy(oComm.Bootloader, oFlashImageParser.FlashData)
                    Else
                        oFlasher = New clsLDFlasherForAdapter(oComm.Bootloader, oFlashImageParser.FlashData)
                    End If
                ' Any other bootloader class ends the call here, before the progress delegates are
                ' attached.
                Case Else
                    Return enCommunicationErrors.CONTROLBOX_TYPE_NOT_SUPPORTED
            End Select

            ' Progress from the bootloader goes to the same info and percentage callbacks as this
            ' flasher's own updates.
            oComm.Bootloader.InfoUpdateDelegate = oInfoDelegate
            oComm.Bootloader.PercentageUpdate = oPercentageDelegate
            ' The image's bootloader must appear in the flasher's supported list, and only when
            ' the check is switched on.
            If bCheckHexFileControlboxIdentifier AndAlso Not oFlasher.SupportedBootloader.Contains(oFlashImageParser.FlashData.SupportedBootloader) Then
                Return enCommunicationErrors.BOOTLOADER_NOT_SUPPORTED
            End If
            oFlasher.BootloaderUpdater = Me.BootloaderUpdater
            sRet = FlashFirmwareThreading(oFlasher)
        Catch ex As Exception
            ' Any exception becomes the general flashing error and its details are dropped.
            sRet = enCommunicationErrors.FLASHING_GENERAL_ERROR
        End Try

        Return sRet
    End Function
End Class
