Option Strict On
Option Explicit On

Namespace My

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
        Public Property BlockNameFilter() As String
            Get
                Return CType(Me("BlockNameFilter"), String)
            End Get
            Set(ByVal value As String)
                Me("BlockNameFilter") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("")> _
        Public Property TORTERIOAcadAppsPath() As String
            Get
                Return CType(Me("TORTERIOAcadAppsPath"), String)
            End Get
            Set(ByVal value As String)
                Me("TORTERIOAcadAppsPath") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.TORTERIO.My.MySettings
            Get
                Return Global.TORTERIO.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
