Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' The program's settings: the applicationSettings section "R320.My.MySettings" of R320.exe.config
    ''' (App.config); a setting left out there takes the default written here.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>
        ''' User name and password of the logon that resets security when the administrator's password
        ''' is lost (clsSecurity.Logon).
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("security")> _
        Public ReadOnly Property ResetUser() As String
            Get
                Return CType(Me("ResetUser"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("<RESET_CODE>")> _
        Public ReadOnly Property ResetPassword() As String
            Get
                Return CType(Me("ResetPassword"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.R320.My.MySettings
            Get
                Return Global.R320.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
