Option Strict On
Option Explicit On


Namespace My

    ''' <summary>
    ''' Application settings of the Cybetec library: the addresses of the web services its SOAP
    ''' clients call. Override them in the applicationSettings section of web.config.
    ''' </summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "8.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>
        ''' Portal.asmx of a remote portal (RemotePortal.Portal); callers set their own Url. The
        ''' default is this machine's own portal.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl), _
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8080/Portal.asmx")> _
        Public ReadOnly Property Cybetec_Core_RemotePortal_Portal() As String
            Get
                Return CType(Me("Cybetec_Core_RemotePortal_Portal"), String)
            End Get
        End Property

        ''' <summary>
        ''' The licence ticket service (TicketService.TicketService). It has no working address: the
        ''' default points at a local port where nothing answers.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl), _
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:9/TicketService.asmx")> _
        Public ReadOnly Property Cybetec_Core_TicketService_TicketService() As String
            Get
                Return CType(Me("Cybetec_Core_TicketService_TicketService"), String)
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
        Friend ReadOnly Property Settings() As Global.Cybetec.My.MySettings
            Get
                Return Global.Cybetec.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
