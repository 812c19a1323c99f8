' Contract for a concrete flasher: four parameterless operations each returning an
' enCommunicationErrors value, two Boolean mode flags and a read-only list of supported
' EnumBootloader values.
Option Strict On
Public Interface IConcreteFlasher
#Region "Methods"
  Function flashFirmware() As enCommunicationErrors
  Function flashRam() As enCommunicationErrors
  Function flashAlternativeFirmware() As enCommunicationErrors
  Function killIDCodes() As enCommunicationErrors
#End Region
#Region "Properties"
  Property BootloaderUpdater() As Boolean
  Property MulticastFlashing() As Boolean
  ReadOnly Property SupportedBootloader() As List(Of Communication.Communication.EnumBootloader)
#End Region
End Interface
