' Stand-in for the maker's GarroVik.Communication library (not available): control boxes (firmware
' mode with a LIN service address of their own, entering the bootloader behind them, which then
' answers at that address), their structures and the supported products.
' Simulated devices; no real hardware.
Imports System.Collections.Generic
Imports System.Linq

Namespace GarroVik.Communication

   Public Interface IControlBox
      Structure StructVersionInfo
         ''' <summary>LIN service address(es); Nothing when unknown.</summary>
         Public ServiceAddress As Byte()
      End Structure

      Structure SDeviceClassification
         Public InternalProductType As ControlBox.EnumInternalDeviceIdentifier
         Public DeviceClass As Communication.EnumDeviceClass

         Public Sub New(eProduct As ControlBox.EnumInternalDeviceIdentifier, eClass As Communication.EnumDeviceClass)
            InternalProductType = eProduct
            DeviceClass = eClass
         End Sub
      End Structure
   End Interface

   ''' <summary>
   ''' A control box. Made with New(port, device, deviceClass, bootloaderBehind) it is put on the
   ''' port running its firmware, the n-th box on a port with LIN service address (n - 1) Mod 8;
   ''' EnterBootloader switches it so its BootloaderBehind answers on the port at that address. A
   ''' handle made with New(port) that is not on the port acts on the port's first control box in
   ''' firmware mode (preferring one of its own type).
   ''' </summary>
   Public Class ControlBox
      Inherits IBootloader

      ''' <summary>Product numbers, equal to the project's product type numbers.</summary>
      Public Enum EnumInternalDeviceIdentifier As Integer
         CBCTP = &H105
         AHB921110100AA = &H407
         AHB931110100AA = &H408
         AHB931110100AB = &H409
         AHB931110100AC = &H40A
         ALS951110101AC = &H40B
         ALS961110101AC = &H40C
         ALS1041110101AC = &H40D
         AHB014110101AA_HSUFL = &H40E
         AHB014110101AB_HSUFL = &H40F
         AHB014110101AA_HSU4FL = &H410
         PROD_TYPE_LOGICLINK = &H411
      End Enum

      Public Shared ReadOnly Property SupportedDevices As New List(Of IControlBox.SDeviceClassification) From {
         New IControlBox.SDeviceClassification(EnumInternalDeviceIdentifier.AHB921110100AA, Communication.EnumDeviceClass.LSU_LIN),
         New IControlBox.SDeviceClassification(EnumInternalDeviceIdentifier.AHB931110100AA, Communication.EnumDeviceClass.LSU_LIN),
         New IControlBox.SDeviceClassification(EnumInternalDeviceIdentifier.AHB931110100AB, Communication.EnumDeviceClass.LSU_LIN),
         New IControlBox.SDeviceClassification(EnumInternalDeviceIdentifier.AHB931110100AC, Communication.EnumDeviceClass.LSU_LIN),
         New IControlBox.SDeviceClassification(EnumInternalDeviceIdentifier.ALS951110101AC, Communication.EnumDeviceClass.LSU_LIN),
         New IControlBox.SDeviceClassification(EnumInternalDeviceIdentifier.ALS961110101AC, Communication.EnumDeviceClass.LSU_LIN),
         New IControlBox.SDeviceClassification(EnumInternalDeviceIdentifier.ALS1041110101AC, Communication.EnumDeviceClass.LSU_LIN),
         New IControlBox.SDeviceClassification(EnumInternalDeviceIdentifier.AHB014110101AA_HSUFL, Communication.EnumDeviceClass.HSU_MONO_MULTI),
         New IControlBox.SDeviceClassification(EnumInternalDeviceIdentifier.AHB014110101AB_HSUFL, Communication.EnumDeviceClass.HSU_MONO_MULTI),
         New IControlBox.SDeviceClassification(EnumInternalDeviceIdentifier.AHB014110101AA_HSU4FL, Communication.EnumDeviceClass.HSU_MONO_MULTI),
         New IControlBox.SDeviceClassification(EnumInternalDeviceIdentifier.PROD_TYPE_LOGICLINK, Communication.EnumDeviceClass.LOGIClink),
         New IControlBox.SDeviceClassification(EnumInternalDeviceIdentifier.CBCTP, Communication.EnumDeviceClass.LoadingDevice)}

      Private oVersionInfo As IControlBox.StructVersionInfo

      Public Property Device As Communication.EnumDevice
      Public Property DeviceClass As Communication.EnumDeviceClass
      Public Property BootloaderBehind As IBootloader
      ''' <summary>True once the box entered its bootloader (it then no longer runs its firmware).</summary>
      Public Property InBootloader As Boolean

      Public Sub New(port As IPortWrapper)
         oPort = port
         BootloaderClass = Communication.EnumBootloaderClass.ControlBox
      End Sub

      Public Sub New(port As IPortWrapper, eDevice As Communication.EnumDevice, eDeviceClass As Communication.EnumDeviceClass, oBootloaderBehind As IBootloader)
         Me.New(port)
         Device = eDevice
         DeviceClass = eDeviceClass
         BootloaderBehind = oBootloaderBehind
         If oBootloaderBehind IsNot Nothing Then oBootloaderBehind.oPort = port
         oVersionInfo.ServiceAddress = {CByte(SimulatedPort.DevicesOf(port).OfType(Of ControlBox)().Count() Mod 8)}
         TryCast(port, SimulatedPort)?.Connect(Me)
      End Sub

      ''' <summary>The simulated box this handle talks to, Nothing when none answers.</summary>
      Protected Function Box() As ControlBox
         If SimulatedPort.DevicesOf(oPort).Contains(Me) Then Return Me
         Dim lstBoxes = SimulatedPort.FirmwareBoxes(oPort)
         Return If(lstBoxes.FirstOrDefault(Function(c) c.GetType() Is Me.GetType()), lstBoxes.FirstOrDefault())
      End Function

      Public Property ControlboxVersionInfo As IControlBox.StructVersionInfo
         Get
            Dim oBox = Box()
            Return If(oBox Is Nothing, oVersionInfo, oBox.oVersionInfo)
         End Get
         Set(value As IControlBox.StructVersionInfo)
            oVersionInfo = value
         End Set
      End Property

      ''' <summary>True while the box answers running its firmware.</summary>
      Public ReadOnly Property IsOnline As Boolean
         Get
            Dim oBox = Box()
            Return oBox IsNot Nothing AndAlso Not oBox.InBootloader
         End Get
      End Property

      ''' <summary>Answers only while the box runs its firmware.</summary>
      Public Overrides Function Connect() As SCommunicationError
         Dim oBox = Box()
         If oBox Is Nothing OrElse oBox.InBootloader Then Return Fail(ECommunicationError.NoDevice)
         Return oBox.Record("Connect")
      End Function

      Public Overridable Function EnterBootloader() As SCommunicationError
         Dim oBox = Box()
         If oBox Is Nothing OrElse oBox.InBootloader Then Return Fail(ECommunicationError.NoDevice)
         Dim oResult = oBox.Record("EnterBootloader")
         If Not oResult.IsError Then
            oBox.InBootloader = True
            oBox.BootloaderBehind?.SetAddress(oBox.oVersionInfo.ServiceAddress(0))
         End If
         Return oResult
      End Function
   End Class

   Public Class ControlBoxXCP
      Inherits ControlBox

      Public Sub New(port As IPortWrapper)
         MyBase.New(port)
      End Sub
      Public Sub New(port As IPortWrapper, eDevice As Communication.EnumDevice, eDeviceClass As Communication.EnumDeviceClass, oBootloaderBehind As IBootloader)
         MyBase.New(port, eDevice, eDeviceClass, oBootloaderBehind)
      End Sub

      ''' <summary>The info of the bootloader behind the box (type, multicast support).</summary>
      Public Function GetExtendedBootloaderInfo(ByRef oInfo As StructBootloaderInfo) As SCommunicationError
         Dim oBox = Box()
         If oBox Is Nothing Then Return Fail(ECommunicationError.NoDevice)
         Dim oResult = oBox.Record("GetExtendedBootloaderInfo")
         If oResult.IsError Then Return oResult
         If oBox.BootloaderBehind Is Nothing Then Return Fail(ECommunicationError.NoDevice)
         oInfo = oBox.BootloaderBehind.BootloaderVersionInfo
         Return oResult
      End Function
   End Class

   Public Class UnknownXCPOnLINControlbox
      Inherits ControlBoxXCP

      Public Sub New(port As IPortWrapper)
         MyBase.New(port)
      End Sub
      Public Sub New(port As IPortWrapper, eDevice As Communication.EnumDevice, eDeviceClass As Communication.EnumDeviceClass, oBootloaderBehind As IBootloader)
         MyBase.New(port, eDevice, eDeviceClass, oBootloaderBehind)
      End Sub

      ''' <summary>True when one live bootloader (or a control box in firmware mode) answers at
      ''' abAddress(0); bBusFree is False when several bootloaders share that address. abSerial is
      ''' left as given (no serial numbers simulated).</summary>
      Public Shared Function PingNode(port As IPortWrapper, abAddress As Byte(), ByRef bBusFree As Boolean, abSerial As Byte()) As Boolean
         Dim iNodes = SimulatedPort.ActiveBootloaders(port).Where(Function(b) b.AddressOffset = abAddress(0) AndAlso SimulatedPort.IsAlive(b)).Count()
         bBusFree = iNodes <= 1
         Return iNodes = 1 OrElse iNodes = 0 AndAlso SimulatedPort.Answers(port, abAddress(0))
      End Function

      ''' <summary>Gives bRefId to the node that lost its address (an LDS bootloader not alive), else
      ''' to a node sharing its address with another; refused when a node already answers at bRefId
      ''' or no such node exists.</summary>
      Public Shared Function ReAssigenNode(port As IPortWrapper, bRefId As Byte) As SCommunicationError
         If SimulatedPort.Answers(port, bRefId) Then Return New SCommunicationError(ECommunicationError.Refused)
         Dim lstNodes = SimulatedPort.ActiveBootloaders(port)
         Dim oNode = If(lstNodes.FirstOrDefault(Function(b) Not SimulatedPort.IsAlive(b)), lstNodes.LastOrDefault(Function(b) lstNodes.Where(Function(o) o.AddressOffset = b.AddressOffset).Count() > 1))
         If oNode Is Nothing Then Return New SCommunicationError(ECommunicationError.NoDevice)
         oNode.SetAddress(bRefId)
         If TypeOf oNode Is UnknownLDSBootloader Then DirectCast(oNode, UnknownLDSBootloader).IsAlive = True
         Return New SCommunicationError(ECommunicationError.OK)
      End Function
   End Class

   Public Class DynamicMotion1
      Inherits ControlBox

      Public Sub New(port As IPortWrapper)
         MyBase.New(port)
      End Sub
   End Class

   Public Class DMUI_HSU_FL
      Inherits ControlBox

      Public Sub New(port As IPortWrapper)
         MyBase.New(port)
      End Sub
   End Class

   Public Class DMUI_C
      Inherits ControlBox

      Public Sub New(port As IPortWrapper)
         MyBase.New(port)
      End Sub
   End Class

   Public Class HSTouchGD32_UART
      Inherits ControlBox

      Public Sub New(port As IPortWrapper)
         MyBase.New(port)
      End Sub
   End Class

   Public Class HSTOUCH2
      Inherits ControlBox

      Public Sub New(port As IPortWrapper)
         MyBase.New(port)
      End Sub
   End Class

End Namespace
