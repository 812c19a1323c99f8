Imports Comm = GarroVik.Communication.Communication

''' <summary>
''' Reads the image file named on the command line with the parser its extension names (.hex Intel
''' HEX, .jos JOS container, .cyacd Cypress, .tea encrypted TEA, .bin LOGIClink) and prints the
''' result code and the parser's report. With a port type as second argument (for example
''' LINdrive_7PINlin, SERIAL or LOGIClink) it then flashes the image into a simulated device of the
''' stand-in on such a port and prints the result and what the device received.
''' </summary>
Module Program

   Function Main(args As String()) As Integer
      If args.Length < 1 Then
         Console.WriteLine("usage: GarroVikFlashTool.Example.exe <image file> [<port type>]")
         Return 2
      End If
      Dim oParser As IHexFileParser
      Select Case Path.GetExtension(args(0)).ToLowerInvariant()
         Case ".jos" : oParser = New clsJosFileParser()
         Case ".cyacd" : oParser = New clsCypressParser()
         Case ".tea" : oParser = New clsTeaHexFileParser()
         Case ".bin" : oParser = New clsLOGIClinkHexFileParser()
         Case Else : oParser = New clsIntelHexFileParser()
      End Select
      Dim eResult As enCommunicationErrors = oParser.readHexFile(args(0))
      Console.WriteLine("Result: " & eResult.ToString())
      Console.WriteLine(oParser.ToString())
      If eResult = enCommunicationErrors.OK AndAlso args.Length > 1 Then eResult = Flash(oParser, CType([Enum].Parse(GetType(IPortWrapper.EPortType), args(1)), IPortWrapper.EPortType))
      Return If(eResult = enCommunicationErrors.OK, 0, 1)
   End Function

   ''' <summary>
   ''' A LOGIClink port holds a LOGIClink, a SERIAL or PEAK port an LD bootloader, any other port a
   ''' control box in firmware mode with an LDS bootloader behind it.
   ''' </summary>
   Private Function Flash(oParser As IHexFileParser, ePort As IPortWrapper.EPortType) As enCommunicationErrors
      Dim oPort As New SimulatedPort(ePort)
      Dim oDevice As IBootloader
      Select Case ePort
         Case IPortWrapper.EPortType.LOGIClink
            oDevice = New LOGIClink(oPort)
            oPort.Connect(oDevice)
         Case IPortWrapper.EPortType.SERIAL, IPortWrapper.EPortType.PEAK
            oDevice = New LDBootloader(Comm.EnumBootloaderClass.LD, Comm.EnumBootloader.LDBL_V3_0_0, 256, &H80000)
            oPort.Connect(oDevice)
         Case Else
            oDevice = New UnknownLDSBootloader(Comm.EnumBootloaderClass.LSU_SVC, Comm.EnumBootloader.LSU_SVC, 256, &H80000)
            Dim oBox As New ControlBox(oPort, Comm.EnumDevice.CONTROLBOX1, oParser.getSupportedDeviceClasses(), oDevice)
      End Select
      Dim oFlasher As IFlasher = New clsFlasher(New Comm(oPort), oParser)
      Dim eResult As enCommunicationErrors = oFlasher.flashFirmware()
      Console.WriteLine("Flash over " & ePort.ToString() & ": " & eResult.ToString())
      Console.WriteLine("Device received: " & String.Join(", ", oDevice.Calls))
      If TypeOf oDevice Is LOGIClink Then Console.WriteLine("File: " & CType(oDevice, LOGIClink).FlashedFile)
      If TypeOf oDevice Is UnknownLDSBootloader AndAlso CType(oDevice, UnknownLDSBootloader).Downloaded IsNot Nothing Then Console.WriteLine("Bytes: " & CType(oDevice, UnknownLDSBootloader).Downloaded.Length)
      If TypeOf oDevice Is LDBootloader Then Console.WriteLine("Bytes written: " & CType(oDevice, LDBootloader).Flash.Count(Function(b) b <> &HFF))
      Return eResult
   End Function

End Module
