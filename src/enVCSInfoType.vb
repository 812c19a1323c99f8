''' <summary>
''' Version control system whose info a Rev6 header holds (raw header byte).
''' </summary>
Public Enum enVCSInfoType
  SVN = 0
  GIT = 1
End Enum
