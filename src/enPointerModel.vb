''' <summary>
''' Pointer model of a Rev6 header: bits 2-3 of its flags byte. Only NEAR_4_FAR_4 gives 4-byte
''' pointers.
''' </summary>
Public Enum enPointerModel
  NEAR_2_FAR_2 = 0
  NEAR_2_FAR_4 = 1
  NEAR_4_FAR_4 = 2
End Enum
