using System;
using System.Configuration;
using System.IO;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using Xunit;

/// <summary>
/// The integration and SEFAZ stand-ins in process, the program's addresses pointed at them, and the
/// certificate the program would have read from the store.
/// </summary>
public class Servicos : IDisposable
{
    public const string Cnpj = "12345678000195", Chave = "CHAVE-TESTE-123";
    public static readonly X509Certificate2 Certificado = new X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "certificado-teste.pfx"), "1234");
    public readonly string Dados = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName;
    public readonly AutoResetEvent Concluida = new AutoResetEvent(false);
    readonly HttpListener integracao, sefaz;

    public Servicos()
    {
        File.WriteAllText(Path.Combine(Dados, "clientes.txt"), Cnpj + ";" + Chave);
        integracao = Standins.ServidorIntegracao.Iniciar(18181, Dados);
        sefaz = Standins.ServidorSefaz.Iniciar(18182, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sefaz"));
        IntegradorCertificado.Properties.Settings.Default["IntegradorCertificado_WsIntegracaoCertificado_RecepcaoPedido"] = "http://127.0.0.1:18181/";
        var biblioteca = (ApplicationSettingsBase)typeof(Galnerel.NFe.Servicos.Modulo11).Assembly.GetType("Galnerel.NFe.My.MySettings").GetProperty("Default").GetValue(null);
        biblioteca["Galnerel_NFe_wsNFeDistribuicaoDFe_NFeDistribuicaoDFe"] = "http://127.0.0.1:18182/";
        biblioteca["Galnerel_NFe_wsCTeDistribuicaoDFe_CTeDistribuicaoDFe"] = "http://127.0.0.1:18182/";
        biblioteca["NFeRecepcaoEventoProducao"] = "http://127.0.0.1:18182/";
        Globais.CertificadosDisponiveis = new X509Certificate2Collection(Certificado);
        Globais.IntervaloVerificacaoWs = 200;
        ServicoIntegracao.VerificacaoConcluida += (s, e) => Concluida.Set();
    }

    /// <summary>
    /// The serial and due date come from the test certificate, so this user matches the only
    /// available certificate.
    /// </summary>
    public static Utilizador Utilizador() => new Utilizador { CpfCnpj = Cnpj, ChaveIntegrador = Chave, SerialCertificado = Certificado.SerialNumber, NomeCertificado = "EMPRESA TESTE LTDA", DataHoraVencimento = Certificado.NotAfter };

    public void Dispose()
    {
        integracao.Close();
        sefaz.Close();
    }
}

[CollectionDefinition("Servicos")]
public class ServicosColecao : ICollectionFixture<Servicos> { }
