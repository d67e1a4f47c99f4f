Namespace My

    ''' <summary>
    ''' The project's settings, as Settings.settings describes them: the user-scoped registration key.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property key() As String
            Get
                Return CType(Me("key"), String)
            End Get
            Set(ByVal value As String)
                Me("key") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.galriDor.My.MySettings
            Get
                Return Global.galriDor.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
