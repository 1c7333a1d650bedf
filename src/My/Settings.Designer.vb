Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://cfdi.stamp-service.example/cfdi/wsTimbrado.asmx")>  _
        Public ReadOnly Property SYRELIN_CFD_WSTimbrado_Service1() As String
            Get
                Return CType(Me("SYRELIN_CFD_WSTimbrado_Service1"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://test.stamp-service.example/cfdi/wstimbrado.asmx")>  _
        Public ReadOnly Property SYRELIN_CFD_WSTimbradoTST_ServicioTimbradoPruebas() As String
            Get
                Return CType(Me("SYRELIN_CFD_WSTimbradoTST_ServicioTimbradoPruebas"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("https://cfdi.stamp-service.example/cancelacfdi/WS_Cancela.asmx")>  _
        Public ReadOnly Property SYRELIN_CFD_WSCancela_CancelaService() As String
            Get
                Return CType(Me("SYRELIN_CFD_WSCancela_CancelaService"),String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),  _
         Global.System.Configuration.DefaultSettingValueAttribute("http://test.stamp-service.example/cfdi/wsTimbradoSP.asmx")>  _
        Public ReadOnly Property SYRELIN_CFD_WSTimbradoSP_TST_TimbreSPPruebas() As String
            Get
                Return CType(Me("SYRELIN_CFD_WSTimbradoSP_TST_TimbreSPPruebas"),String)
            End Get
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.SYRELIN.CFD.My.MySettings
            Get
                Return Global.SYRELIN.CFD.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
