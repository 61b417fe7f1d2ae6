Option Strict On
Option Explicit On

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("127.0.0.1,14330")>
        Public ReadOnly Property WS_Serwer() As String
            Get
                Return CType(Me("WS_Serwer"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("CDN_Firma_Demo")>
        Public ReadOnly Property WS_Serwer_Baza() As String
            Get
                Return CType(Me("WS_Serwer_Baza"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("KNF_Konfiguracja")>
        Public ReadOnly Property WS_Serwer_Konfiguracja() As String
            Get
                Return CType(Me("WS_Serwer_Konfiguracja"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("sa")>
        Public ReadOnly Property WS_Serwer_User() As String
            Get
                Return CType(Me("WS_Serwer_User"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("JkApi.2026")>
        Public ReadOnly Property WS_Serwer_Haslo() As String
            Get
                Return CType(Me("WS_Serwer_Haslo"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public ReadOnly Property WS_Serwer_Integrated_Security() As Boolean
            Get
                Return CType(Me("WS_Serwer_Integrated_Security"), Boolean)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("/var/lib/jk_api_optima/Logi")>
        Public ReadOnly Property WS_LOGI() As String
            Get
                Return CType(Me("WS_LOGI"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("/var/lib/jk_api_optima/Wzory")>
        Public ReadOnly Property Sciezka_do_wzorow_baz_Optimy() As String
            Get
                Return CType(Me("Sciezka_do_wzorow_baz_Optimy"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("/var/lib/jk_api_optima/Kopie")>
        Public ReadOnly Property Sciezka_do_kopii_baz_Optimy() As String
            Get
                Return CType(Me("Sciezka_do_kopii_baz_Optimy"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("/var/lib/jk_api_optima/Bazy")>
        Public ReadOnly Property Sciezka_do_baz_Optimy() As String
            Get
                Return CType(Me("Sciezka_do_baz_Optimy"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property Serwer_HASP() As String
            Get
                Return CType(Me("Serwer_HASP"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property Wymagane_moduly_Optimy() As String
            Get
                Return CType(Me("Wymagane_moduly_Optimy"), String)
            End Get
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.JK_API_Optima.My.MySettings
            Get
                Return Global.JK_API_Optima.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
