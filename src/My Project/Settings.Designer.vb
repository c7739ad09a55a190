Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property DefaultConnectionString() As String
            Get
                Return CType(Me("DefaultConnectionString"), String)
            End Get
            Set(value As String)
                Me("DefaultConnectionString") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ApplicationId() As String
            Get
                Return CType(Me("ApplicationId"), String)
            End Get
            Set(value As String)
                Me("ApplicationId") = value
            End Set
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Utilities.Data.OptionsProvider")>
        Public ReadOnly Property OptionsProvider() As String
            Get
                Return CType(Me("OptionsProvider"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Utilities.Data.PathProvider")>
        Public ReadOnly Property PathProvider() As String
            Get
                Return CType(Me("PathProvider"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.Utilities.My.MySettings
            Get
                Return Global.Utilities.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
