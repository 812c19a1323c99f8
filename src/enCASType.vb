''' <summary>
''' Specifies the type of communication protocol.
''' </summary>
''' <remarks></remarks>
Public Enum enCASType
#Region "Properties"
  ''' <summary>
  ''' UNKNOWN is 0, the default of any unset field.
  ''' </summary>
  UNKNOWN = 0
  OFFICECAS__MOTORCONTROLBOX_RS485 = 1
  LOGICDRIVE_CAN = 2
  DYNAMICMOTION_LIN = 3
#End Region
End Enum
