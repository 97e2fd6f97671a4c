using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Serialization;

#pragma warning disable 1591

namespace WsEnum
{
    [GeneratedCodeAttribute("System.Xml", "4.6.1586.0")]
    [SerializableAttribute()]
    [XmlTypeAttribute(Namespace = "http://integracao-dfe.example/")]
    public enum IntegradorSolicitacaoTipo
    {

        /// <remarks/>
        [XmlEnumAttribute("1")]
        Consulta = 1,

        /// <remarks/>
        [XmlEnumAttribute("2")]
        Manifestacao = 2,
    }

    [GeneratedCodeAttribute("System.Xml", "4.6.1586.0")]
    [SerializableAttribute()]
    [XmlTypeAttribute(Namespace = "http://integracao-dfe.example/")]
    public enum IntegradorSolicitacaoStatus
    {

        /// <remarks/>
        [XmlEnumAttribute("1")]
        Solicitacao = 1,

        /// <remarks/>
        [XmlEnumAttribute("2")]
        Execucao = 2,

        /// <remarks/>
        [XmlEnumAttribute("3")]
        Concluida = 3,

        /// <remarks/>
        [XmlEnumAttribute("4")]
        NaoAtendida = 4,

        /// <remarks/>
        [XmlEnumAttribute("5")]
        SemComunicacao = 5,

        /// <remarks/>
        [XmlEnumAttribute("6")]
        ForcadaParada = 6,

        /// <remarks/>
        [XmlEnumAttribute("98")]
        FalhaIntegrador = 98,

        /// <remarks/>
        [XmlEnumAttribute("99")]
        FalhaSistema = 99,
    }

    [GeneratedCodeAttribute("System.Xml", "4.6.1586.0")]
    [SerializableAttribute()]
    [XmlTypeAttribute(Namespace = "http://integracao-dfe.example/")]
    public enum IntegradorPedidoResultado
    {

        /// <remarks/>
        [XmlEnumAttribute("1")]
        AtendidoProcessado = 1,

        /// <remarks/>
        [XmlEnumAttribute("2")]
        NovaSolicitacao = 2,

        /// <remarks/>
        [XmlEnumAttribute("3")]
        NenhumaSolicitacaoPendente = 3,

        /// <remarks/>
        [XmlEnumAttribute("4")]
        SolicitacaoNaoLocalizada = 4,

        /// <remarks/>
        [XmlEnumAttribute("5")]
        SolicitacaoFinalizada = 5,

        /// <remarks/>
        [XmlEnumAttribute("6")]
        MensagemIncompletaInvalida = 6,

        /// <remarks/>
        [XmlEnumAttribute("7")]
        CpfCnpjInvalido = 7,

        /// <remarks/>
        [XmlEnumAttribute("8")]
        TipoInvalido = 8,

        /// <remarks/>
        [XmlEnumAttribute("9")]
        NaoConfigurado = 9,

        /// <remarks/>
        [XmlEnumAttribute("10")]
        NaoPermitido = 10,

        /// <remarks/>
        [XmlEnumAttribute("11")]
        ChaveUsoIncorreta = 11,

        /// <remarks/>
        [XmlEnumAttribute("12")]
        DadosInvalidos = 12,

        /// <remarks/>
        [XmlEnumAttribute("99")]
        FalhaGenerica = 99,
    }

    [GeneratedCodeAttribute("System.Xml", "4.6.1586.0")]
    [SerializableAttribute()]
    [XmlTypeAttribute(Namespace = "http://integracao-dfe.example/")]
    public enum Estado
    {

        /// <remarks/>
        [XmlEnumAttribute("12")]
        [DescriptionAttribute("Acre")]
        AC = 12,

        /// <remarks/>
        [XmlEnumAttribute("27")]
        [DescriptionAttribute("Alagoas")]
        AL = 27,

        /// <remarks/>
        [XmlEnumAttribute("13")]
        [DescriptionAttribute("Amazonas")]
        AM = 13,

        /// <remarks/>
        [XmlEnumAttribute("16")]
        [DescriptionAttribute("Amapá")]
        AP = 16,

        /// <remarks/>
        [XmlEnumAttribute("29")]
        [DescriptionAttribute("Bahia")]
        BA = 29,

        /// <remarks/>
        [XmlEnumAttribute("23")]
        [DescriptionAttribute("Ceará")]
        CE = 23,

        /// <remarks/>
        [XmlEnumAttribute("53")]
        [DescriptionAttribute("Distrito Federal")]
        DF = 53,

        /// <remarks/>
        [XmlEnumAttribute("32")]
        [DescriptionAttribute("Espírito Santo")]
        ES = 32,

        /// <remarks/>
        [XmlEnumAttribute("52")]
        [DescriptionAttribute("Goiás")]
        GO = 52,

        /// <remarks/>
        [XmlEnumAttribute("21")]
        [DescriptionAttribute("Maranhão")]
        MA = 21,

        /// <remarks/>
        [XmlEnumAttribute("31")]
        [DescriptionAttribute("Minas Gerais")]
        MG = 31,

        /// <remarks/>
        [XmlEnumAttribute("50")]
        [DescriptionAttribute("Mato Grosso do Sul")]
        MS = 50,

        /// <remarks/>
        [XmlEnumAttribute("51")]
        [DescriptionAttribute("Mato Grosso")]
        MT = 51,

        /// <remarks/>
        [XmlEnumAttribute("15")]
        [DescriptionAttribute("Pará")]
        PA = 15,

        /// <remarks/>
        [XmlEnumAttribute("25")]
        [DescriptionAttribute("Paraíba")]
        PB = 25,

        /// <remarks/>
        [XmlEnumAttribute("26")]
        [DescriptionAttribute("Pernambuco")]
        PE = 26,

        /// <remarks/>
        [XmlEnumAttribute("22")]
        [DescriptionAttribute("Piauí")]
        PI = 22,

        /// <remarks/>
        [XmlEnumAttribute("41")]
        [DescriptionAttribute("Paraná")]
        PR = 41,

        /// <remarks/>
        [XmlEnumAttribute("33")]
        [DescriptionAttribute("Rio de Janeiro")]
        RJ = 33,

        /// <remarks/>
        [XmlEnumAttribute("24")]
        [DescriptionAttribute("Rio Grande do Norte")]
        RN = 24,

        /// <remarks/>
        [XmlEnumAttribute("11")]
        [DescriptionAttribute("Rondônia")]
        RO = 11,

        /// <remarks/>
        [XmlEnumAttribute("14")]
        [DescriptionAttribute("Rorraima")]
        RR = 14,

        /// <remarks/>
        [XmlEnumAttribute("43")]
        [DescriptionAttribute("Rio Grande do Sul")]
        RS = 43,

        /// <remarks/>
        [XmlEnumAttribute("42")]
        [DescriptionAttribute("Santa Catarina")]
        SC = 42,

        /// <remarks/>
        [XmlEnumAttribute("28")]
        [DescriptionAttribute("Sergipe")]
        SE = 28,

        /// <remarks/>
        [XmlEnumAttribute("35")]
        [DescriptionAttribute("São Paulo")]
        SP = 35,

        /// <remarks/>
        [XmlEnumAttribute("17")]
        [DescriptionAttribute("Tocantins")]
        TO = 17,

        /// <remarks/>
        [XmlEnumAttribute("99")]
        [DescriptionAttribute("Exterior")]
        EX = 99,

        /// <remarks/>
        [XmlEnumAttribute("91")]
        [DescriptionAttribute("Ambiente nacional")]
        AN = 91,
    }

    [GeneratedCodeAttribute("System.Xml", "4.6.1586.0")]
    [SerializableAttribute()]
    [XmlTypeAttribute(Namespace = "http://integracao-dfe.example/")]
    public enum CodigoEventoManifestacao
    {

        /// <remarks/>
        [XmlEnumAttribute("0")]
        Item0 = 0,

        /// <remarks/>
        [XmlEnumAttribute("210200")]
        Confirmacao = 210200,

        /// <remarks/>
        [XmlEnumAttribute("210210")]
        Ciencia = 210210,

        /// <remarks/>
        [XmlEnumAttribute("210220")]
        Desconhecimento = 210220,

        /// <remarks/>
        [XmlEnumAttribute("210240")]
        NaoRealizada = 210240,
    }

    [GeneratedCodeAttribute("System.Xml", "4.6.1586.0")]
    [SerializableAttribute()]
    [XmlTypeAttribute(Namespace = "http://integracao-dfe.example/")]
    public enum DistribuicaoDFeTipoDFe
    {

        /// <remarks/>
        [XmlEnumAttribute("1")]
        NFe = 1,

        /// <remarks/>
        [XmlEnumAttribute("2")]
        CTe = 2,
    }
}
