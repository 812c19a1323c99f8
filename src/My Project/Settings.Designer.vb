Namespace My

   ''' <summary>
   ''' The project's settings (Settings.settings), read through My.Settings.
   ''' </summary>
   Partial Friend NotInheritable Class MySettings
      Inherits Global.System.Configuration.ApplicationSettingsBase

      Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

      Public Shared ReadOnly Property [Default]() As MySettings
         Get
            Return defaultInstance
         End Get
      End Property

      ''' <summary>Whether several LIN bootloaders are flashed at once.</summary>
      <Global.System.Configuration.ApplicationScopedSettingAttribute(),
       Global.System.Configuration.DefaultSettingValueAttribute("False")>
      Public ReadOnly Property UseMulticast() As Boolean
         Get
            Return CType(Me("UseMulticast"), Boolean)
         End Get
      End Property
   End Class

   <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
   Friend Module MySettingsProperty
      Friend ReadOnly Property Settings() As Global.GarroVik.FlashTool.My.MySettings
         Get
            Return Global.GarroVik.FlashTool.My.MySettings.Default
         End Get
      End Property
   End Module

End Namespace
