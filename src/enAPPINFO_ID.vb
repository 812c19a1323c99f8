' Revision identifiers Rev0 to Rev6 valued 0 to 6, with UNKNOWN at -1.
Option Strict Off
Public Enum enAPPINFO_ID
#Region "Properties"
  UNKNOWN = -1
  Rev0 = 0
  Rev1 = 1
  Rev2 = 2
  Rev3 = 3
  Rev4 = 4
  Rev5 = 5
  Rev6 = 6
#End Region
End Enum
