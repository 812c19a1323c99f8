' Stand-in for the maker's GarroVik.Communication library (not available): the simulated
' bootloaders (LD, LD 4R8C, LDS over LIN, Cypress, FastLIN boot ROM, PIC). Each keeps what it is
' sent; a write that does not fit its flash is refused. An LDS application download reaches the
' node at the bootloader's LIN address, which then starts it. Simulated devices; no real hardware.
Imports System.Collections.Generic
Imports System.Linq

Namespace GarroVik.Communication

   ''' <summary>
   ''' LD bootloader. The reset vector and the app header are each written from their start index
   ''' to the end of the page holding it; WritePages writes [first, first+length) except the reset
   ''' vector, app header and excluded ranges; WriteSinglePage writes one page at page * PageSize.
   ''' </summary>
   Public Class UnknownLDBootloader
      Inherits UnknownBootloader

      Public Structure SLDBootloaderInfo
         Public PageSize As Integer
      End Structure

      Public Sub New(bootloaderClass As Communication.EnumBootloaderClass, bootloaderType As Communication.EnumBootloader, iPageSize As Integer, iFlashSize As Integer)
         MyBase.New(bootloaderClass, bootloaderType, iPageSize, iFlashSize)
      End Sub

      Public Property ReadyReceived As Boolean

      Protected Overrides Function SpecificInfo() As Object
         Return New SLDBootloaderInfo With {.PageSize = PageSize}
      End Function

      Public Function WriteSinglePage(abPage As Byte(), eEndian As enEndian, oInfo As StructBootloaderInfo, iPage As Integer) As SCommunicationError
         If abPage Is Nothing OrElse abPage.Length <> PageSize Then Record("WriteSinglePage") : Return Fail(ECommunicationError.Refused)
         Return WriteRange("WriteSinglePage", abPage, 0, iPage * PageSize, PageSize, Nothing)
      End Function

      Private Function WriteToPageEnd(strCall As String, abImage As Byte(), iStart As Integer, iPageSize As Integer) As SCommunicationError
         If iPageSize <= 0 OrElse iStart < 0 Then Record(strCall) : Return Fail(ECommunicationError.Refused)
         Return WriteRange(strCall, abImage, iStart, iStart, iPageSize - iStart Mod iPageSize, Nothing)
      End Function

      Public Function WriteResetVector(abImage As Byte(), eEndian As enEndian, iRVStart As Integer, oInfo As StructBootloaderInfo) As SCommunicationError
         Return WriteToPageEnd("WriteResetVector", abImage, iRVStart, PageSize)
      End Function
      Public Function WriteResetVector(abImage As Byte(), iTimeout As Integer, eEndian As enEndian, iRVStart As Integer, oInfo As StructBootloaderInfo) As SCommunicationError
         Return WriteToPageEnd("WriteResetVector", abImage, iRVStart, PageSize)
      End Function
      Public Function WriteResetVector(abImage As Byte(), iTimeout As Integer, eEndian As enEndian, iRVStart As Integer, iPageSize As Integer) As SCommunicationError
         Return WriteToPageEnd("WriteResetVector", abImage, iRVStart, iPageSize)
      End Function

      Public Function WriteAppHeader(abImage As Byte(), eEndian As enEndian, oInfo As StructBootloaderInfo, iAHStart As Integer) As SCommunicationError
         Return WriteToPageEnd("WriteAppHeader", abImage, iAHStart, PageSize)
      End Function
      Public Function WriteAppHeader(abImage As Byte(), iTimeout As Integer, eEndian As enEndian, oInfo As StructBootloaderInfo, iAHStart As Integer) As SCommunicationError
         Return WriteToPageEnd("WriteAppHeader", abImage, iAHStart, PageSize)
      End Function
      Public Function WriteAppHeader(abImage As Byte(), iTimeout As Integer, eEndian As enEndian, iPageSize As Integer, iAHStart As Integer) As SCommunicationError
         Return WriteToPageEnd("WriteAppHeader", abImage, iAHStart, iPageSize)
      End Function

      Private Function WritePagesSkipping(abImage As Byte(), iRVStart As Integer, iRVLength As Integer, iAHStart As Integer, iAHLength As Integer, lstExclude As List(Of SFlashDataRange), iFirst As Integer, iLength As Integer) As SCommunicationError
         Dim lstSkip As New List(Of SFlashDataRange) From {New SFlashDataRange(iRVStart, iRVLength), New SFlashDataRange(iAHStart, iAHLength)}
         If lstExclude IsNot Nothing Then lstSkip.AddRange(lstExclude)
         Return WriteRange("WritePages", abImage, iFirst, iFirst, iLength, lstSkip)
      End Function

      Public Function WritePages(abImage As Byte(), eEndian As enEndian, oInfo As StructBootloaderInfo, iRVStart As Integer, iRVLength As Integer, iAHStart As Integer, iAHLength As Integer, lstExclude As List(Of SFlashDataRange), iFirst As Integer, iLength As Integer) As SCommunicationError
         Return WritePagesSkipping(abImage, iRVStart, iRVLength, iAHStart, iAHLength, lstExclude, iFirst, iLength)
      End Function
      Public Function WritePages(abImage As Byte(), iTimeout As Integer, eEndian As enEndian, oInfo As StructBootloaderInfo, iRVStart As Integer, iRVLength As Integer, iAHStart As Integer, iAHLength As Integer, lstExclude As List(Of SFlashDataRange), iFirst As Integer, iLength As Integer) As SCommunicationError
         Return WritePagesSkipping(abImage, iRVStart, iRVLength, iAHStart, iAHLength, lstExclude, iFirst, iLength)
      End Function
      Public Function WritePages(abImage As Byte(), iTimeout As Integer, eEndian As enEndian, iPageSize As Integer, iRVStart As Integer, iRVLength As Integer, iAHStart As Integer, iAHLength As Integer, lstExclude As List(Of SFlashDataRange), iFirst As Integer, iLength As Integer, iReserved As Integer) As SCommunicationError
         Return WritePagesSkipping(abImage, iRVStart, iRVLength, iAHStart, iAHLength, lstExclude, iFirst, iLength)
      End Function

      Public Function SendReadyCommand() As SCommunicationError
         Dim oResult = Record("SendReadyCommand")
         If Not oResult.IsError Then ReadyReceived = True
         Return oResult
      End Function
      Public Function SendReadyCommand(iTimeout As Integer) As SCommunicationError
         Return SendReadyCommand()
      End Function
   End Class

   Public Class LDBootloader
      Inherits UnknownLDBootloader

      Public Sub New(bootloaderClass As Communication.EnumBootloaderClass, bootloaderType As Communication.EnumBootloader, iPageSize As Integer, iFlashSize As Integer)
         MyBase.New(bootloaderClass, bootloaderType, iPageSize, iFlashSize)
      End Sub
   End Class

   Public Class LDBootloader4R8CSTM32FM4STM8
      Inherits UnknownLDBootloader

      Public Shadows Structure SLDBootloaderInfo
         Public Property PageSize As Integer
      End Structure

      Public Sub New(bootloaderClass As Communication.EnumBootloaderClass, bootloaderType As Communication.EnumBootloader, iPageSize As Integer, iFlashSize As Integer)
         MyBase.New(bootloaderClass, bootloaderType, iPageSize, iFlashSize)
      End Sub

      Protected Overrides Function SpecificInfo() As Object
         Return New SLDBootloaderInfo With {.PageSize = PageSize}
      End Function
   End Class

   ''' <summary>
   ''' LDS bootloader on LIN (XModem download). Downloaded keeps the last download and
   ''' DownloadKind its method name; data larger than the flash is refused. An application
   ''' download acts on the node answering at AddressOffset, which starts it and stops answering
   ''' as a bootloader. After a bootloader update the node restarts without address (IsAlive
   ''' False) until it is enumerated again.
   ''' </summary>
   Public Class UnknownLDSBootloader
      Inherits UnknownBootloader
      Implements IMulticastBLDevice

      Public Structure SXModemBootloaderInfo
         Public PageSize As Integer
      End Structure

      Friend bMulticastActive As Boolean

      Public Sub New(bootloaderClass As Communication.EnumBootloaderClass, bootloaderType As Communication.EnumBootloader, iPageSize As Integer, iFlashSize As Integer)
         MyBase.New(bootloaderClass, bootloaderType, iPageSize, iFlashSize)
      End Sub

      Public ReadOnly Property Downloaded As Byte()
      Public ReadOnly Property DownloadKind As String
      Public Property IsAlive As Boolean = True

      ''' <summary>True while the bootloader takes part in a MulticastBLContainer.</summary>
      Public ReadOnly Property MulticastActive As Boolean Implements IMulticastBLDevice.MulticastActive
         Get
            Return bMulticastActive
         End Get
      End Property

      Protected Overrides Function SpecificInfo() As Object
         Return New SXModemBootloaderInfo With {.PageSize = PageSize}
      End Function

      ''' <summary>A bootloader update goes to this node. An application goes to the live node
      ''' answering at AddressOffset on the port (this one first), which then starts it: its box
      ''' runs its firmware again.</summary>
      Private Function Download(strCall As String, abData As Byte(), bBootloaderUpdate As Boolean) As SCommunicationError
         Dim oNode = If(bBootloaderUpdate, Me, SimulatedPort.ActiveBootloaders(oPort).OfType(Of UnknownLDSBootloader)().OrderBy(Function(b) b IsNot Me).FirstOrDefault(Function(b) b.AddressOffset = AddressOffset AndAlso b.IsAlive))
         If oNode Is Nothing Then
            Record(strCall)
            Return Fail(ECommunicationError.NoDevice)
         End If
         Dim oResult = oNode.Record(strCall)
         If oResult.IsError Then Return oResult
         If abData Is Nothing OrElse abData.Length = 0 OrElse abData.Length > oNode.Flash.Length Then Return Fail(ECommunicationError.OutOfRange)
         oNode._Downloaded = CType(abData.Clone(), Byte())
         oNode._DownloadKind = strCall
         If bBootloaderUpdate Then
            IsAlive = False
         Else
            SimulatedPort.DevicesOf(oPort).OfType(Of ControlBox)().Where(Function(c) c.BootloaderBehind Is oNode).ToList().ForEach(Sub(c) c.InBootloader = False)
         End If
         Return oResult
      End Function

      Public Function DownloadBootloaderEncrypted(abData As Byte()) As SCommunicationError
         Return Download("DownloadBootloaderEncrypted", abData, True)
      End Function
      Public Function DownloadAppEncrytped(abData As Byte()) As SCommunicationError
         Return Download("DownloadAppEncrytped", abData, False)
      End Function
      Public Function DownloadBootloaderUpdateNonEncrypted(abData As Byte()) As SCommunicationError
         Return Download("DownloadBootloaderUpdateNonEncrypted", abData, True)
      End Function
      Public Function DownloadAppNonEncrypted(abData As Byte()) As SCommunicationError
         Return Download("DownloadAppNonEncrypted", abData, False)
      End Function
   End Class

   ''' <summary>LIN node functions acting on the LDS bootloaders answering on the port.</summary>
   Public Class UnknownLDSBootloaderOnLIN
      ''' <summary>Moves the live node at bOldAddress to bNewAddress.</summary>
      Public Shared Sub ReAssignNode(port As IPortWrapper, bOldAddress As Byte, bNewAddress As Byte)
         Dim oNode = SimulatedPort.ActiveBootloaders(port).FirstOrDefault(Function(b) b.AddressOffset = bOldAddress AndAlso SimulatedPort.IsAlive(b))
         If oNode IsNot Nothing Then oNode.SetAddress(bNewAddress)
      End Sub

      ''' <summary>Gives each node without address (IsAlive False) the next address after bStart
      ''' (wrapping at 255), in port order.</summary>
      Public Shared Sub EnumerateNewNodes(port As IPortWrapper, bStart As Byte)
         Dim bNext = bStart
         For Each oNode In SimulatedPort.ActiveBootloaders(port).OfType(Of UnknownLDSBootloader)().Where(Function(b) Not b.IsAlive)
            bNext = CByte((bNext + 1) Mod 256)
            oNode.SetAddress(bNext)
            oNode.IsAlive = True
         Next
      End Sub

      Public Shared Function IsOnline(port As IPortWrapper, bAddress As Byte) As Boolean
         Return SimulatedPort.ActiveBootloaders(port).Any(Function(b) b.AddressOffset = bAddress AndAlso SimulatedPort.IsAlive(b))
      End Function
   End Class

   ''' <summary>
   ''' Cypress bootloader. TransferImage keeps the lines (ReceivedLines) and writes each line's
   ''' data at row * PageSize of Flash (aInfo = array id, row low byte, row high byte); a line
   ''' longer than a page or a row outside the flash refuses the whole transfer.
   ''' </summary>
   Public Class CypressBootloader
      Inherits UnknownBootloader

      Public Structure SCypressDataLine
         Public aInfo As Byte()
         Public aData As Byte()
         Public bCS As Byte
      End Structure

      Public Structure SCypressBootloaderInfo
         Public PageSize As Integer
      End Structure

      Public ReadOnly Property ReceivedLines As New List(Of SCypressDataLine)

      Public Sub New(bootloaderClass As Communication.EnumBootloaderClass, bootloaderType As Communication.EnumBootloader, iPageSize As Integer, iFlashSize As Integer)
         MyBase.New(bootloaderClass, bootloaderType, iPageSize, iFlashSize)
      End Sub

      Protected Overrides Function SpecificInfo() As Object
         Return New SCypressBootloaderInfo With {.PageSize = PageSize}
      End Function

      Private Function RowStart(oLine As SCypressDataLine) As Integer
         Return (CInt(oLine.aInfo(2)) << 8 Or oLine.aInfo(1)) * PageSize
      End Function

      Public Function TransferImage(lstLines As List(Of SCypressDataLine)) As SCommunicationError
         Dim oResult = Record("TransferImage")
         If oResult.IsError Then Return oResult
         If lstLines Is Nothing OrElse lstLines.Count = 0 Then Return Fail(ECommunicationError.Refused)
         For Each oLine In lstLines
            If oLine.aInfo Is Nothing OrElse oLine.aInfo.Length <> 3 OrElse oLine.aData Is Nothing OrElse oLine.aData.Length > PageSize OrElse Not Fits(RowStart(oLine), oLine.aData.Length) Then Return Fail(ECommunicationError.OutOfRange)
         Next
         ReceivedLines.Clear()
         ReceivedLines.AddRange(lstLines)
         For Each oLine In lstLines
            Array.Copy(oLine.aData, 0, Flash, RowStart(oLine), oLine.aData.Length)
         Next
         Return oResult
      End Function
   End Class

   ''' <summary>
   ''' FastLIN boot ROM bootloader (XMC). StructChipID.NVM_Size is the flash size. CheckNVMMass
   ''' compares the whole flash with the image (outside the excluded ranges).
   ''' </summary>
   Public Class FastLINBootROMBootloader
      Inherits UnknownBootloader

      Public Structure StructChipID
         Public NVM_Size As Integer
      End Structure

      Public Sub New(bootloaderClass As Communication.EnumBootloaderClass, bootloaderType As Communication.EnumBootloader, iPageSize As Integer, iFlashSize As Integer)
         MyBase.New(bootloaderClass, bootloaderType, iPageSize, iFlashSize)
      End Sub

      ''' <summary>What WriteIntoRam received, Nothing before.</summary>
      Public ReadOnly Property Ram As Byte()
      Public Property BlockStartAddress As Integer
      Public Property RamApplicationStarted As Boolean

      Protected Overrides Function SpecificInfo() As Object
         Return New StructChipID With {.NVM_Size = Flash.Length}
      End Function

      Public Function ClearNVMSectors() As SCommunicationError
         Dim oResult = Record("ClearNVMSectors")
         If Not oResult.IsError Then EraseFlash()
         Return oResult
      End Function

      Public Function WritePages(abImage As Byte(), iBlockStart As Integer, iFirst As Integer, iLength As Integer, lstExclude As List(Of SFlashDataRange)) As SCommunicationError
         BlockStartAddress = iBlockStart
         Return WriteRange("WritePages", abImage, iFirst, iFirst, iLength, lstExclude)
      End Function

      Public Function CheckNVMMass(abImage As Byte(), lstExclude As List(Of SFlashDataRange)) As SCommunicationError
         Dim oResult = Record("CheckNVMMass")
         If oResult.IsError Then Return oResult
         If abImage Is Nothing Then Return Fail(ECommunicationError.Refused)
         For i = 0 To Math.Min(Flash.Length, abImage.Length) - 1
            Dim iIndex = i
            If Flash(i) <> abImage(i) AndAlso (lstExclude Is Nothing OrElse Not lstExclude.Any(Function(r) r.Contains(iIndex))) Then Return Fail(ECommunicationError.VerifyFailed)
         Next
         Return oResult
      End Function

      Public Function WriteIntoRam(iFirst As Integer, abImage As Byte(), iLength As Integer) As SCommunicationError
         Dim oResult = Record("WriteIntoRam")
         If oResult.IsError Then Return oResult
         If abImage Is Nothing OrElse iFirst < 0 OrElse iLength <= 0 OrElse iFirst + iLength > abImage.Length Then Return Fail(ECommunicationError.OutOfRange)
         _Ram = abImage.Skip(iFirst).Take(iLength).ToArray()
         Return oResult
      End Function

      Public Function StartApplication() As SCommunicationError
         Return Record("StartApplication")
      End Function

      ''' <summary>Refused when nothing was written into RAM.</summary>
      Public Function StartRamApplication() As SCommunicationError
         Dim oResult = Record("StartRamApplication")
         If oResult.IsError Then Return oResult
         If _Ram Is Nothing Then Return Fail(ECommunicationError.Refused)
         RamApplicationStarted = True
         Return oResult
      End Function
   End Class

   ''' <summary>
   ''' PIC bootloader. WriteFlashMemory takes the whole image buffer: its first Flash.Length bytes
   ''' go to Flash; any programmed (non-&amp;HFF) byte beyond the flash refuses the write.
   ''' </summary>
   Public Class PICBootloader
      Inherits UnknownBootloader

      Public Sub New(bootloaderClass As Communication.EnumBootloaderClass, bootloaderType As Communication.EnumBootloader, iPageSize As Integer, iFlashSize As Integer)
         MyBase.New(bootloaderClass, bootloaderType, iPageSize, iFlashSize)
      End Sub

      Public Function EraseFlashMemory(oInfo As StructBootloaderInfo, bAll As Boolean) As SCommunicationError
         Dim oResult = Record("EraseFlashMemory")
         If oResult.IsError Then Return oResult
         EraseFlash()
         Return oResult
      End Function

      Public Function WriteFlashMemory(oInfo As StructBootloaderInfo, abImage As Byte()) As SCommunicationError
         If abImage Is Nothing OrElse abImage.Skip(Flash.Length).Any(Function(b) b <> &HFF) Then Record("WriteFlashMemory") : Return Fail(ECommunicationError.OutOfRange)
         Return WriteRange("WriteFlashMemory", abImage, 0, 0, Math.Min(Flash.Length, abImage.Length), Nothing)
      End Function

      Public Function EraseEEPROM(oInfo As StructBootloaderInfo) As SCommunicationError
         Return Record("EraseEEPROM")
      End Function

      Public Function RunApplication() As SCommunicationError
         Return Record("RunApplication")
      End Function
   End Class

End Namespace
