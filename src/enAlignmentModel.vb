''' <summary>
''' Alignment model. Use UNKNOWN as default input value if you want to get an error.
''' </summary>
Public Enum enAlignmentModel
#Region "Properties"
  ''' <summary>
  ''' An unset field defaults to 0, which is UNKNOWN.
  ''' </summary>
  UNKNOWN = 0
  LINEAR = 1
#End Region
End Enum
