'My.Settings of ZalteRo: the SQL login its connections use (empty: Windows authentication).
Namespace My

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
        Public Property SqlUserId() As String
            Get
                Return CType(Me("SqlUserId"), String)
            End Get
            Set(value As String)
                Me("SqlUserId") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property SqlPassword() As String
            Get
                Return CType(Me("SqlPassword"), String)
            End Get
            Set(value As String)
                Me("SqlPassword") = value
            End Set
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
