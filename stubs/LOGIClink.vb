' Stand-in for the maker's GarroVik.Communication library (not available): the LOGIClink device
' and its firmware file header reader. Simulated devices; no real hardware.
'
' LOGIClink firmware file header, as read by GetFWFileInfo (first 12 bytes of the file):
'   byte  0      interface (EnumInterface)
'   bytes 1-4    customer id, little-endian UInteger
'   byte  5      local changes
'   byte  6      minimum hardware revision
'   byte  7      maximum hardware revision
'   bytes 8-11   application version: major, minor, build, revision (one byte each)
' A file shorter than 12 bytes or one that cannot be read gives a CLinkReturnCode with IsError.
Imports System.IO
Imports System.Linq

Namespace GarroVik.Communication

   ''' <summary>
   ''' A LOGIClink. A LOGIClink put on the port (SimulatedPort.Connect) is a device that always
   ''' answers as a bootloader of class LOGIClink; a handle made with New(port) that is not on the
   ''' port acts on the first LOGIClink answering there (directly, or behind a control box that
   ''' entered its bootloader). FlashedFile keeps the path of the last firmware flashed.
   ''' </summary>
   Public Class LOGIClink
      Inherits ControlBox

      Public Enum EnumInterface As Byte
         Unknown = 0 : UART = 1 : LIN = 2 : CAN = 3 : USB = 4 : BLE = 5
      End Enum

      Public Class CLinkReturnCode
         Public ReadOnly Property Code As ECommunicationError

         Public Sub New(eCode As ECommunicationError)
            Code = eCode
         End Sub

         Public ReadOnly Property IsError As Boolean
            Get
               Return Code < 0
            End Get
         End Property
      End Class

      Public Sub New(port As IPortWrapper)
         MyBase.New(port)
         BootloaderClass = Communication.EnumBootloaderClass.LOGIClink
         BootloaderType = Communication.EnumBootloader.LOGIClink
         DeviceClass = Communication.EnumDeviceClass.LOGIClink
         Device = Communication.EnumDevice.CB
      End Sub

      Public ReadOnly Property FlashedFile As String

      Private Function LinkDevice() As LOGIClink
         If SimulatedPort.DevicesOf(oPort).Contains(Me) Then Return Me
         Return SimulatedPort.ActiveBootloaders(oPort).OfType(Of LOGIClink)().FirstOrDefault()
      End Function

      Public Overrides Function Connect() As SCommunicationError
         Dim oDevice = LinkDevice()
         Return If(oDevice Is Nothing, Fail(ECommunicationError.NoDevice), oDevice.Record("Connect"))
      End Function

      Public Overrides Function EnterBootloader() As SCommunicationError
         Dim oDevice = LinkDevice()
         If oDevice Is Nothing Then Return Fail(ECommunicationError.NoDevice)
         Dim oResult = oDevice.Record("EnterBootloader")
         If Not oResult.IsError Then oDevice.InBootloader = True
         Return oResult
      End Function

      ''' <summary>Flashes the firmware file: the device keeps the path. Refused without a device or
      ''' without a path.</summary>
      Public Function FlashFirmwareThreading(strPath As String) As SCommunicationError
         Dim oDevice = LinkDevice()
         If oDevice Is Nothing Then Return Fail(ECommunicationError.NoDevice)
         Dim oResult = oDevice.Record("FlashFirmwareThreading")
         If oResult.IsError Then Return oResult
         If String.IsNullOrEmpty(strPath) Then Return Fail(ECommunicationError.Refused)
         oDevice._FlashedFile = strPath
         Return oResult
      End Function

      ''' <summary>Reads the header fields of a firmware file (layout at the top of this file).</summary>
      Public Shared Function GetFWFileInfo(strPath As String, ByRef eInterface As EnumInterface, ByRef uiCustomerId As UInteger, ByRef bLocalChanges As Byte, ByRef bMinHWRev As Byte, ByRef bMaxHWRev As Byte, ByRef oAppVersion As Version) As CLinkReturnCode
         Dim abHeader(11) As Byte
         Try
            Using oStream = File.OpenRead(strPath)
               Dim iRead = 0
               Do While iRead < abHeader.Length
                  Dim iCount = oStream.Read(abHeader, iRead, abHeader.Length - iRead)
                  If iCount = 0 Then Return New CLinkReturnCode(ECommunicationError.OutOfRange)
                  iRead += iCount
               Loop
            End Using
         Catch ex As Exception
            Return New CLinkReturnCode(ECommunicationError.GeneralError)
         End Try
         eInterface = CType(abHeader(0), EnumInterface)
         uiCustomerId = CUInt(abHeader(1)) Or CUInt(abHeader(2)) << 8 Or CUInt(abHeader(3)) << 16 Or CUInt(abHeader(4)) << 24
         bLocalChanges = abHeader(5)
         bMinHWRev = abHeader(6)
         bMaxHWRev = abHeader(7)
         oAppVersion = New Version(abHeader(8), abHeader(9), abHeader(10), abHeader(11))
         Return New CLinkReturnCode(ECommunicationError.OK)
      End Function
   End Class

End Namespace
