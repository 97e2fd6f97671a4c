Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' Endereços dos serviços da SEFAZ; o .config do programa que usa a biblioteca pode substituí-los.
    ''' </summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "15.9.0.0")>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("https://mdfe.svrs.rs.gov.br/ws/MDFerecepcao/MDFeRecepcao.asmx")>
        Public ReadOnly Property Galnerel_NFe_br_gov_rs_sefaz_mdfe_MDFeRecepcao() As String
            Get
                Return CType(Me("Galnerel_NFe_br_gov_rs_sefaz_mdfe_MDFeRecepcao"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("https://mdfe.svrs.rs.gov.br/ws/MDFeRetRecepcao/MDFeRetRecepcao.asmx")>
        Public ReadOnly Property Galnerel_NFe_br_gov_rs_sefaz_mdfeRetRecepcao_MDFeRetRecepcao() As String
            Get
                Return CType(Me("Galnerel_NFe_br_gov_rs_sefaz_mdfeRetRecepcao_MDFeRetRecepcao"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("https://mdfe.svrs.rs.gov.br/ws/MDFeRecepcaoEvento/MDFeRecepcaoEvento.asmx")>
        Public ReadOnly Property Galnerel_NFe_br_gov_rs_sefaz_mdfeRecepcaoEvento_MDFeRecepcaoEvento() As String
            Get
                Return CType(Me("Galnerel_NFe_br_gov_rs_sefaz_mdfeRecepcaoEvento_MDFeRecepcaoEvento"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("https://mdfe.svrs.rs.gov.br/ws/MDFeStatusServico/MDFeStatusServico.asmx")>
        Public ReadOnly Property Galnerel_NFe_br_gov_rs_sefaz_mdfeStatusServico_MDFeStatusServico() As String
            Get
                Return CType(Me("Galnerel_NFe_br_gov_rs_sefaz_mdfeStatusServico_MDFeStatusServico"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("https://mdfe.svrs.rs.gov.br/ws/MDFeConsulta/MDFeConsulta.asmx")>
        Public ReadOnly Property Galnerel_NFe_br_gov_rs_sefaz_mdfe1_MDFeConsulta() As String
            Get
                Return CType(Me("Galnerel_NFe_br_gov_rs_sefaz_mdfe1_MDFeConsulta"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("https://mdfe-homologacao.svrs.rs.gov.br/ws/MDFerecepcao/MDFeRecepcao.asmx")>
        Public ReadOnly Property Galnerel_NFe_br_gov_rs_sefaz_mdfeRecepcaoH_MDFeRecepcao() As String
            Get
                Return CType(Me("Galnerel_NFe_br_gov_rs_sefaz_mdfeRecepcaoH_MDFeRecepcao"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("https://mdfe-homologacao.svrs.rs.gov.br/ws/MDFeRetRecepcao/MDFeRetRecepcao.asmx")>
        Public ReadOnly Property Galnerel_NFe_br_gov_rs_sefaz_mdfeHRetRecepcao_MDFeRetRecepcao() As String
            Get
                Return CType(Me("Galnerel_NFe_br_gov_rs_sefaz_mdfeHRetRecepcao_MDFeRetRecepcao"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("https://mdfe-homologacao.svrs.rs.gov.br/ws/MDFeRecepcaoEvento/MDFeRecepcaoEvento.asmx")>
        Public ReadOnly Property Galnerel_NFe_br_gov_rs_sefaz_mdfeHRecepcaoEvento_MDFeRecepcaoEvento() As String
            Get
                Return CType(Me("Galnerel_NFe_br_gov_rs_sefaz_mdfeHRecepcaoEvento_MDFeRecepcaoEvento"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("https://www1.nfe.fazenda.gov.br/NFeDistribuicaoDFe/NFeDistribuicaoDFe.asmx")>
        Public ReadOnly Property Galnerel_NFe_wsNFeDistribuicaoDFe_NFeDistribuicaoDFe() As String
            Get
                Return CType(Me("Galnerel_NFe_wsNFeDistribuicaoDFe_NFeDistribuicaoDFe"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("https://www1.cte.fazenda.gov.br/CTeDistribuicaoDFe/CTeDistribuicaoDFe.asmx")>
        Public ReadOnly Property Galnerel_NFe_wsCTeDistribuicaoDFe_CTeDistribuicaoDFe() As String
            Get
                Return CType(Me("Galnerel_NFe_wsCTeDistribuicaoDFe_CTeDistribuicaoDFe"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("https://hom.nfe.fazenda.gov.br/NFeDistribuicaoDFe/NFeDistribuicaoDFe.asmx")>
        Public ReadOnly Property NFeDistribuicaoDFeHomologacao() As String
            Get
                Return CType(Me("NFeDistribuicaoDFeHomologacao"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("https://hom1.cte.fazenda.gov.br/CTeDistribuicaoDFe/CTeDistribuicaoDFe.asmx")>
        Public ReadOnly Property CTeDistribuicaoDFeHomologacao() As String
            Get
                Return CType(Me("CTeDistribuicaoDFeHomologacao"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("https://hom1.nfe.fazenda.gov.br/NFeRecepcaoEvento4/NFeRecepcaoEvento4.asmx")>
        Public ReadOnly Property NFeRecepcaoEventoHomologacao() As String
            Get
                Return CType(Me("NFeRecepcaoEventoHomologacao"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("https://www.nfe.fazenda.gov.br/NFeRecepcaoEvento4/NFeRecepcaoEvento4.asmx")>
        Public ReadOnly Property NFeRecepcaoEventoProducao() As String
            Get
                Return CType(Me("NFeRecepcaoEventoProducao"), String)
            End Get
        End Property
    End Class
End Namespace
