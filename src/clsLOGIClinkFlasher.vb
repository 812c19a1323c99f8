Imports GarroVik.Communication
Imports GarroVik.Communication.Communication


''' <summary>
''' Hands flashing to the link device itself, which receives only FilePath; flashFirmware does not
''' use FlashData. MulticastFlashing defaults to False here.
''' </summary>
Public Class clsLOGIClinkFlasher : Implements IConcreteFlasher
    Private lstSupportedBootloader As New List(Of EnumBootloader)
    Public Property LogicLinkDevice() As GarroVik.Communication.LOGIClink
    Public Property Bootloader() As IBootloader
    Public Property BootloaderUpdater() As Boolean = False Implements IConcreteFlasher.BootloaderUpdater
    Public Property MulticastFlashing() As Boolean = False Implements IConcreteFlasher.MulticastFlashing
    Public Property FilePath() As String = ""
    Property FlashData() As clsFlashDataAbstract = New clsFlashData

    Public Sub New(ByVal oLogicLinkDevice As GarroVik.Communication.LOGIClink, ByVal sFilePath As String)

        Me.LogicLinkDevice = oLogicLinkDevice
        ' Bootloader and LogicLinkDevice refer to the same object.
        Me.Bootloader = oLogicLinkDevice
        Me.FilePath = sFilePath
        Me.initSupportedBootloader()

    End Sub

    Public Sub New(ByVal oLogicLinkDevice As GarroVik.Communication.LOGIClink)

        Me.LogicLinkDevice = oLogicLinkDevice
        Me.Bootloader = oLogicLinkDevice
        Me.initSupportedBootloader()

    End Sub

    Public Sub New(ByVal oLogicLinkDevice As GarroVik.Communication.LOGIClink, ByVal oParsedFlashData As clsFlashDataAbstract)

        Me.LogicLinkDevice = oLogicLinkDevice
        Me.Bootloader = oLogicLinkDevice
        Me.FlashData = oParsedFlashData
        Me.initSupportedBootloader()

    End Sub

    Private Sub initSupportedBootloader()
        lstSupportedBootloader = New List(Of EnumBootloader)
        lstSupportedBootloader.Add(EnumBootloader.LCI_BOOTLOADER)
    End Sub

    ''' <summary>
    ''' Any IsError result becomes FLASHING_GENERAL_ERROR. After a constructor without a path,
    ''' FilePath is an empty string unless it is set first.
    ''' </summary>
    Public Function flashFirmware() As enCommunicationErrors Implements IConcreteFlasher.flashFirmware
        If Not Me.LogicLinkDevice.FlashFirmwareThreading(Me.FilePath).IsError() Then
            Return enCommunicationErrors.OK
        Else
            Return enCommunicationErrors.FLASHING_GENERAL_ERROR
        End If

    End Function

    Public Function flashRam() As enCommunicationErrors Implements IConcreteFlasher.flashRam
        Return enCommunicationErrors.BOOTLOADER_CMD_NOT_SUPPORTED
    End Function

    Public Function flashAlternativeFirmware() As enCommunicationErrors Implements GarroVik.FlashTool.IConcreteFlasher.flashAlternativeFirmware
        Return enCommunicationErrors.BOOTLOADER_CMD_NOT_SUPPORTED
    End Function

    ''' <summary>
    ''' Stores the path before flashing, so later calls without an argument reuse it.
    ''' </summary>
    Public Function flashFirmware(ByVal sFilePath As String) As enCommunicationErrors
        Me.FilePath = sFilePath
        Return Me.flashFirmware()

    End Function


    Public Function killIDCodes() As enCommunicationErrors Implements IConcreteFlasher.killIDCodes
        Return enCommunicationErrors.BOOTLOADER_CMD_NOT_SUPPORTED
    End Function

    Public ReadOnly Property SupportedBootloader() As List(Of EnumBootloader) Implements IConcreteFlasher.SupportedBootloader
        Get
            Return Me.lstSupportedBootloader
        End Get
    End Property

End Class
