Namespace My.Resources

   ''' <summary>
   ''' The project's string resources (Resources.resx), read through My.Resources.
   ''' </summary>
   Friend Module Resources

      Private resourceMan As Global.System.Resources.ResourceManager

      Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
         Get
            If resourceMan Is Nothing Then
               resourceMan = New Global.System.Resources.ResourceManager("GarroVik.FlashTool.Resources", GetType(Resources).Assembly)
            End If
            Return resourceMan
         End Get
      End Property

      Friend ReadOnly Property STR_XML_PIC18_ELEMENT() As String
         Get
            Return ResourceManager.GetString("STR_XML_PIC18_ELEMENT")
         End Get
      End Property

      Friend ReadOnly Property STR_XML_FM3_ELEMENT() As String
         Get
            Return ResourceManager.GetString("STR_XML_FM3_ELEMENT")
         End Get
      End Property

      Friend ReadOnly Property STR_XML_FM4_ELEMENT() As String
         Get
            Return ResourceManager.GetString("STR_XML_FM4_ELEMENT")
         End Get
      End Property

      Friend ReadOnly Property STR_XML_BLE_ELEMENT() As String
         Get
            Return ResourceManager.GetString("STR_XML_BLE_ELEMENT")
         End Get
      End Property

   End Module

End Namespace
