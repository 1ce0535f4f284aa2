Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("edoka-betrieb@localhost")>
        Public ReadOnly Property MailEmpfaenger() As String
            Get
                Return CType(Me("MailEmpfaenger"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public ReadOnly Property DebugMode() As String
            Get
                Return CType(Me("DebugMode"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("EDKB16_debug.txt")>
        Public ReadOnly Property DebugFile() As String
            Get
                Return CType(Me("DebugFile"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.EDKB16.My.MySettings
            Get
                Return Global.EDKB16.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
