'My.Settings of ZalteRo: the SQL login its connections use (empty: Windows authentication). The
'program's .exe.config sets them under applicationSettings/ZalteRo.My.MySettings.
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
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property SqlUserId() As String
            Get
                Return CType(Me("SqlUserId"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property SqlPassword() As String
            Get
                Return CType(Me("SqlPassword"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.ZalteRo.My.MySettings
            Get
                Return Global.ZalteRo.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
