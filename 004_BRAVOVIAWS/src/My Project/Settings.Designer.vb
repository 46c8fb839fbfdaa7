Option Strict Off
Option Explicit On

Namespace My

    ''' <summary>
    ''' The library's settings: the addresses of the three web services. The defaults point at this
    ''' machine; a host program's config file may set others under its applicationSettings section
    ''' "BRAVOVIA_WS.My.MySettings".
    ''' </summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.10.0.0"),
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
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8081/CentralDongBoService.asmx")>
        Public ReadOnly Property BRAVOVIA_WS_BRAVOVIA_DongBoService() As String
            Get
                Return CType(Me("BRAVOVIA_WS_BRAVOVIA_DongBoService"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8081/DongBoService.asmx")>
        Public ReadOnly Property BRAVOVIA_WS_DONG_BO_WEBSITE_DongBoService() As String
            Get
                Return CType(Me("BRAVOVIA_WS_DONG_BO_WEBSITE_DongBoService"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8081/SSDBConnection.asmx")>
        Public ReadOnly Property BRAVOVIA_WS_SSDBConnection_SSDBConnection() As String
            Get
                Return CType(Me("BRAVOVIA_WS_SSDBConnection_SSDBConnection"), String)
            End Get
        End Property
    End Class
End Namespace
