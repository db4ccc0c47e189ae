'------------------------------------------------------------------------------
' The user settings of the plug-in (My.Settings), from Settings.settings.
'------------------------------------------------------------------------------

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
         Global.System.Configuration.DefaultSettingValueAttribute("2000-01-01")>
        Public Property LastUpdateCheck() As Date
            Get
                Return CType(Me("LastUpdateCheck"), Date)
            End Get
            Set(value As Date)
                Me("LastUpdateCheck") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property OfflineLicenseHash() As String
            Get
                Return CType(Me("OfflineLicenseHash"), String)
            End Get
            Set(value As String)
                Me("OfflineLicenseHash") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("2000-01-01")>
        Public Property Protected_LastValidActivation() As Date
            Get
                Return CType(Me("Protected_LastValidActivation"), Date)
            End Get
            Set(value As Date)
                Me("Protected_LastValidActivation") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LicenseMode_ReleaseOnLeave() As String
            Get
                Return CType(Me("LicenseMode_ReleaseOnLeave"), String)
            End Get
            Set(value As String)
                Me("LicenseMode_ReleaseOnLeave") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.My.MySettings
            Get
                Return Global.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
