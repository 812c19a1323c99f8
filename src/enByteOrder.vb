''' <summary>
''' Byte order choice; NATIVE is 0, so an unset field of this type reads as NATIVE.
''' </summary>
Public Enum enByteOrder As Integer
#Region "Properties"
  NATIVE = 0
  LITTLE_ENDIAN = 1
  BIG_ENDIAN = 2
#End Region
End Enum
