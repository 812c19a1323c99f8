''' <summary>
''' Both classes add nothing to clsSubFlasher and are visible only inside this assembly.
''' </summary>
Friend Class clsFlasherCAN
    Inherits clsSubFlasher
End Class


Friend Class clsFlasherCOM
    Inherits clsSubFlasher
End Class
