using System;
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;

class Globais
{
    public const string CurrentVersion = "6.0";

    //Arquivos de configuração.
    public const string ArquivoCustomizacao = "cusotmize.xml";
    public const string ArquivoUtilizadores = "utilizadores.xml";

    public static X509Certificate2Collection CertificadosDisponiveis = null;

    public static List<Utilizador> Utilizadores = new List<Utilizador>();

    public static Boolean ConfiguracaoUtilizadoresOk
    {
        get
        {
            // True only when at least one utilizador is in memory.
            return (Utilizadores != null && Utilizadores.Count > 0);
        }
    }

    public static int SaidaOK = 0;
    public static int SaidaErro = 1;

    /// <summary>
    /// Failures for each CPF/CNPJ count up until a reply arrives, so the loop stops after 25
    /// failures in a row.
    /// </summary>
    public static int MaximoTentativasConexaoWs = 25;
    /// <summary>
    /// Intervals are in milliseconds: 3000 is 3 s, and 7200000 is 2 h.
    /// </summary>
    public static int IntervaloVerificacaoWs = 3000;
    public static int IntervaloConsultaAutomatica = 7200000;
    public static int IntervaloVerificacaoServico = 3000;
    public static int IntervaloAtualizacaoLog = 3000;

    public static string DiretorioLogFalha = "log\\falha";
    public static string DiretorioLogEvento = "log\\evento";

    public static Integrador InstanciaFormPrincipal = null;

    /// <summary>
    /// Histórico de logs em memória usado para exibir em tela.
    /// </summary>
    public static List<MensagemLog> HistoricoLog = new List<MensagemLog>();
}

class Locks
{ }
