Namespace My

    ' The application's settings, read from the <applicationSettings> section of app.config.
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl), _
         Global.System.Configuration.DefaultSettingValueAttribute("http://webservices.example/SelvaLix/SelvaLix.asmx")> _
        Public ReadOnly Property OrphanedAttachmentDeleter_SelvaLix_SelvaLix() As String
            Get
                Return CType(Me("OrphanedAttachmentDeleter_SelvaLix_SelvaLix"), String)
            End Get
        End Property

        ' The sa password that GetSAPass.GetConn signs in with; empty by default.
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public ReadOnly Property SAPassword() As String
            Get
                Return CType(Me("SAPassword"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.OrphanedAttachmentDeleter.My.MySettings
            Get
                Return Global.OrphanedAttachmentDeleter.My.MySettings.Default
            End Get
        End Property

    End Module

End Namespace
