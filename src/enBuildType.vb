''' <summary>
''' Build type.
''' </summary>
Public Enum enBuildType As Integer
#Region "Properties"
  ''' <summary>
  ''' Being 0, UNKNOWN is the value of any unset field.
  ''' </summary>
  UNKNOWN = 0
  DEBUG = 1
  RELEASE = 2
#End Region
End Enum
