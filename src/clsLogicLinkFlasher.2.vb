Imports Garrovik.Global.Bootloader_TalkerDef
Imports Garrovik.Communication

''' <summary>
''' Hands a firmware file to a LogicLink device, which flashes it itself. No page-level steps run
''' here, and flashing does not read FlashData.
''' </summary>
Public Class clsLogicLinkFlasher
    Implements IConcreteFlasher
    Private lstSupportedBootloader As New List(Of Communication.EnumBootloader)
    Property LogicLinkDevice As Communication.LogicLink
    Property Bootloader As Communication.IBootloader
    Property FilePath As String = ""
    Property FlashData As New clsFlashData

    Friend Sub New(ByVal oLogicLinkDevice As LogicLink, ByVal sFilePath As String)
        MyBase.New()
        Me.LogicLinkDevice = oLogicLinkDevice
        ' The device object also serves as the bootloader.
        Me.Bootloader = oLogicLinkDevice
        Me.FilePath = sFilePath
        initSupportedBootloader()
    End Sub

    Private Sub New(ByVal oLogicLinkDevice As LogicLink)
        MyBase.New()
        Me.LogicLinkDevice = oLogicLinkDevice
        Me.Bootloader = oLogicLinkDevice
        initSupportedBootloader()
    End Sub
    Private Sub New(ByVal oLogicLinkDevice As LogicLink, oParsedFlashData As clsFlashData)
        MyBase.New()
        Me.LogicLinkDevice = oLogicLinkDevice
        Me.Bootloader = oLogicLinkDevice
        Me.FlashData = oParsedFlashData
        initSupportedBootloader()
    End Sub

    Private Sub initSupportedBootloader()
        lstSupportedBootloader = New List(Of Communication.EnumBootloader)
        lstSupportedBootloader.Add(Communication.EnumBootloader.LogicLink)
    End Sub
    Public Function flashFirmware() As enFlashToolErrors Implements IConcreteFlasher.flashFirmware
        ' Only a return of 0 counts as success; any other value maps to FLASHING_GENERAL_ERROR.
        If LogicLinkDevice.FlashFirmwareThreading(FilePath) = 0 Then
            flashFirmware = enFlashToolErrors.OK
        Else
            flashFirmware = enFlashToolErrors.FLASHING_GENERAL_ERROR
        End If
    End Function

    Public Function flashFirmware(ByVal sFilePath As String) As enFlashToolErrors
        ' The path is stored, so later calls to the parameterless overload reuse it.
        FilePath = sFilePath
        Return flashFirmware()
    End Function

    Public Function killIDCodes() As enFlashToolErrors Implements IConcreteFlasher.killIDCodes
        ' Always reports the command as not supported; nothing is sent to the device.
        killIDCodes = enFlashToolErrors.BOOTLOADER_CMD_NOT_SUPPORTED
    End Function

    Public ReadOnly Property SupportedBootloader As List(Of Communication.EnumBootloader)
        Get
            Return lstSupportedBootloader
        End Get
    End Property


End Class
