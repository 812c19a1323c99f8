''' <summary>
''' Type of an entry in the flash block table of a Rev6 header (raw header byte).
''' </summary>
Public Enum enFlashBlockType
  UNKNOWN = 0
  APPLICATION = 1
  RESET_VECTOR = 2
  FLASHBLOCKTYPE_HEADER = 3
  FACTORY_PARAMETER = 4
  USER_PARAMETER = 5
  DEVICE_SETTINGS = 6
End Enum
