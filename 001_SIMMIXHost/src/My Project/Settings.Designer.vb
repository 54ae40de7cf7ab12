Option Strict On
Option Explicit On

Namespace My

    'NOTE: generated from Settings.settings; the values live in app.config.
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.Configuration.SettingsProviderAttribute(GetType(Global.System.Configuration.LocalFileSettingsProvider))> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>The company's server, which the start-up check asks.</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:18080/")> _
        Public ReadOnly Property ServidorURL() As String
            Get
                Return CType(Me("ServidorURL"), String)
            End Get
        End Property

        ''' <summary>The company's data web service (webDs).</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:18080/ServicioDatos.asmx")> _
        Public ReadOnly Property ServicioDatosURL() As String
            Get
                Return CType(Me("ServicioDatosURL"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.SIMMIX_Host.My.MySettings
            Get
                Return Global.SIMMIX_Host.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
