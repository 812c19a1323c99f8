Option Strict Off
''' <summary>
''' Specifies the CRC checksum type.
''' </summary>
Public Enum enCRCType
#Region "Properties"
  ''' <summary>
  ''' There is no UNKNOWN member, so an unset value means CRC16CCITT.
  ''' </summary>
  CRC16CCITT = 0
  CRC32 = 1
#End Region
End Enum
