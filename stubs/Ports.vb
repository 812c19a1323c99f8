' Stand-in for the maker's GarroVik.Communication library (not available): the port interface and
' the simulated port that holds the devices a caller connected. Simulated devices; no real hardware.
Imports System.Collections.Generic
Imports System.Linq

Namespace GarroVik.Communication

   Public Interface IPortWrapper
      Enum EPortType
         SERIAL = 0 : PEAK = 1 : LOGIClink = 2
         LINdrive_7PINlin = 3 : USB_CAN1 = 4 : USB_CDC = 5 : ETH_TCP = 6
         USB_BM_SERIAL = 7 : USB_HID_OVER_SERIAL = 8 : USB_HID_SERIAL_MC2 = 9 : UART = 10
      End Enum

      ReadOnly Property PortType As EPortType
   End Interface

   ''' <summary>
   ''' A port with simulated devices on it. Devices holds the control boxes and bootloaders the
   ''' caller connected (a control box made with the simulation constructor connects itself).
   ''' </summary>
   Public Class SimulatedPort
      Implements IPortWrapper

      Private ReadOnly ePortType As IPortWrapper.EPortType

      Public Sub New(portType As IPortWrapper.EPortType)
         ePortType = portType
      End Sub

      Public ReadOnly Property PortType As IPortWrapper.EPortType Implements IPortWrapper.PortType
         Get
            Return ePortType
         End Get
      End Property

      ''' <summary>False: Communication.Open never makes the port open.</summary>
      Public Property Opens As Boolean = True

      Public ReadOnly Property Devices As New List(Of IBootloader)

      ''' <summary>Puts a device on the port (a device already there is not added twice) and gives it
      ''' this port where it has none yet.</summary>
      Public Sub Connect(device As IBootloader)
         If device IsNot Nothing AndAlso Not Devices.Contains(device) Then Devices.Add(device)
         If device IsNot Nothing AndAlso device.oPort Is Nothing Then device.oPort = Me
      End Sub

      Friend Shared Function DevicesOf(port As IPortWrapper) As List(Of IBootloader)
         Dim oPort = TryCast(port, SimulatedPort)
         Return If(oPort Is Nothing, New List(Of IBootloader), oPort.Devices)
      End Function

      ''' <summary>Control boxes on the port running their firmware (LOGIClink devices excluded).</summary>
      Friend Shared Function FirmwareBoxes(port As IPortWrapper) As List(Of ControlBox)
         Return DevicesOf(port).OfType(Of ControlBox)().Where(Function(c) Not TypeOf c Is LOGIClink AndAlso Not c.InBootloader).ToList()
      End Function

      ''' <summary>Bootloaders answering on the port: bootloaders connected directly, the bootloader
      ''' behind each control box that entered it, and LOGIClink devices.</summary>
      Friend Shared Function ActiveBootloaders(port As IPortWrapper) As List(Of IBootloader)
         Dim lst As New List(Of IBootloader)
         For Each oDevice In DevicesOf(port)
            Dim oBox = TryCast(oDevice, ControlBox)
            If oBox Is Nothing OrElse TypeOf oBox Is LOGIClink Then
               lst.Add(oDevice)
            ElseIf oBox.InBootloader AndAlso oBox.BootloaderBehind IsNot Nothing Then
               lst.Add(oBox.BootloaderBehind)
            End If
         Next
         Return lst
      End Function

      ''' <summary>True when a live node answers at the LIN address: an active bootloader with that
      ''' AddressOffset, or a control box in firmware mode with that service address.</summary>
      Friend Shared Function Answers(port As IPortWrapper, bAddress As Byte) As Boolean
         Return ActiveBootloaders(port).Any(Function(b) b.AddressOffset = bAddress AndAlso IsAlive(b)) OrElse
                FirmwareBoxes(port).Any(Function(c) c.ControlboxVersionInfo.ServiceAddress IsNot Nothing AndAlso c.ControlboxVersionInfo.ServiceAddress.Length > 0 AndAlso c.ControlboxVersionInfo.ServiceAddress(0) = bAddress)
      End Function

      Friend Shared Function IsAlive(oBootloader As IBootloader) As Boolean
         Dim oLDS = TryCast(oBootloader, UnknownLDSBootloader)
         Return oLDS Is Nothing OrElse oLDS.IsAlive
      End Function
   End Class

   ''' <summary>A port tunnelled through a LOGIClink (no multicast over it).</summary>
   Public Class LOGIClink_TunnelWrapper
      Inherits SimulatedPort

      Public Sub New(portType As IPortWrapper.EPortType)
         MyBase.New(portType)
      End Sub
   End Class

   Public Class USB2LOGICdrive
      ''' <summary>Connects a LOGICdrive adapter on the port, if one is there; the simulated ports
      ''' have none, so this does nothing.</summary>
      Public Shared Sub Connect(port As IPortWrapper)
      End Sub
   End Class

End Namespace
