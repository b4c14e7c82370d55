'------------------------------------------------------------------------------
' The application settings of SyneTec (Settings.settings); app.config holds the same defaults.
'------------------------------------------------------------------------------

Option Strict On
Option Explicit On

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("localhost")> _
        Public ReadOnly Property SMTPHost() As String
            Get
                Return CType(Me("SMTPHost"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("8025")> _
        Public ReadOnly Property SMTPPort() As String
            Get
                Return CType(Me("SMTPPort"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("synetec")> _
        Public ReadOnly Property SMTPUserName() As String
            Get
                Return CType(Me("SMTPUserName"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("errors@localhost")> _
        Public ReadOnly Property ErrorsEmailAddrTo() As String
            Get
                Return CType(Me("ErrorsEmailAddrTo"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("backupissues@localhost")> _
        Public ReadOnly Property BackupIssuesEmailAddrFrom() As String
            Get
                Return CType(Me("BackupIssuesEmailAddrFrom"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl), _
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost:8080/wsSupport.asmx")> _
        Public ReadOnly Property SyneTec_ca_jalnedex_support_wsSupport() As String
            Get
                Return CType(Me("SyneTec_ca_jalnedex_support_wsSupport"), String)
            End Get
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.SyneTec.My.MySettings
            Get
                Return Global.SyneTec.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
