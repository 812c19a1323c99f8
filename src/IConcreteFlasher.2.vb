''' <summary>
''' Contract for a device-specific flasher that flashes firmware or kills ID codes, reporting an
''' enFlashToolErrors result.
''' </summary>
Public Interface IConcreteFlasher
    Function flashFirmware() As enFlashToolErrors
    Function killIDCodes() As enFlashToolErrors
End Interface
