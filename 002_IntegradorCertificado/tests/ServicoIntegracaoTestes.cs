using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml;
using Xunit;

[Collection("Servicos")]
public class ServicoIntegracaoTestes
{
    readonly Servicos servicos;

    public ServicoIntegracaoTestes(Servicos servicos)
    {
        this.servicos = servicos;
        Environment.CurrentDirectory = servicos.Dados;
        Globais.Utilizadores = new List<Utilizador> { Servicos.Utilizador() };
    }

    /// <summary>
    /// Drops the request into the stand-in's folder, runs the service until the final reply is
    /// recorded, stops it, and returns that reply.
    /// </summary>
    XmlDocument Processar(int id, string corpo)
    {
        var pasta = Directory.CreateDirectory(Path.Combine(servicos.Dados, "solicitacoes", Servicos.Cnpj)).FullName;
        File.WriteAllText(Path.Combine(pasta, id + ".xml"), "<IntegradorSolicitacao xmlns=\"http://dfe-storage.example/\"><Id>" + id + "</Id>" + corpo + "</IntegradorSolicitacao>");
        var arquivo = Path.Combine(servicos.Dados, "respostas", id + ".xml");
        var resposta = new XmlDocument();

        ServicoIntegracao.IniciarServico();
        // Polls every 200 ms, up to 150 times (about 30 s), until the reply file exists and its
        // Status is no longer 2 (Execucao).
        for (int i = 0; i < 150 && !(File.Exists(arquivo) && Status(arquivo) != "2"); i++) Thread.Sleep(200);
        ServicoIntegracao.PararServico();
        // Concluida is set by the fixture's VerificacaoConcluida handler. Waiting on it, for up to
        // 10 s, lets the service's run end before the reply is read and before the next test
        // starts.
        Assert.True(servicos.Concluida.WaitOne(10000));

        resposta.Load(arquivo);
        return resposta;
    }

    static string Status(string arquivo)
    {
        // Any failure to read the file gives null instead of an exception. Examples are a file
        // still being written or a file with no Status element.
        try { var d = new XmlDocument(); d.Load(arquivo); return d.DocumentElement["Status"].InnerText; }
        catch (Exception) { return null; }
    }

    static string ArquivoGuardado(string acao)
    {
        // Single fails the test unless exactly one file sits under
        // <diretorioArquivos>/<CNPJ>/<acao>/<current yyMM>.
        return Directory.GetFiles(Path.Combine(IntegradorCertificado.Properties.Settings.Default.diretorioArquivos, Servicos.Cnpj, acao, DateTime.Now.ToString("yyMM"))).Single();
    }

    [Fact]
    public void ConsultaRecebidaVoltaComAColecaoEFicaGuardada()
    {
        // In the service enums, Tipo 1 is Consulta, CodigoUf 41 is PR and tipoDFe 1 is NFe.
        // ultimoNsu 0 asks for every document after NSU 0.
        var resposta = Processar(1, "<Tipo>1</Tipo><CodigoUf>41</CodigoUf><Consulta><tipoDFe>1</tipoDFe><ultimoNsu>0</ultimoNsu></Consulta>");

        // In IntegradorSolicitacaoStatus, 3 is Concluida.
        Assert.Equal("3", resposta.DocumentElement["Status"].InnerText);
        var colecao = new XmlDocument();
        colecao.LoadXml(resposta.DocumentElement["Resposta"].InnerText);
        Assert.Equal(4, colecao.GetElementsByTagName("Documento").Count);
        Assert.Equal("138", colecao.GetElementsByTagName("Codigo")[0].InnerText);

        var guardado = new XmlDocument();
        guardado.Load(ArquivoGuardado("Distribuicao NFe"));
        // The stored file must hold the same collection the reply carried.
        Assert.Equal(colecao.DocumentElement.OuterXml, guardado.DocumentElement.OuterXml);
    }

    [Fact]
    public void ManifestacaoRecebidaVoltaComOResultadoDeCadaChave()
    {
        var resposta = Processar(2, "<Tipo>2</Tipo><CodigoUf>41</CodigoUf><Manifestacao><idLote>7</idLote><codigoEvento>210240</codigoEvento>" +
            "<chaves><string>41250111222333000181550010000001231123456780</string><string>41250111222333000181550010000001241234567897</string></chaves>" +
            "<justificativa>Mercadoria devolvida ao fornecedor</justificativa></Manifestacao>");

        Assert.Equal("3", resposta.DocumentElement["Status"].InnerText);
        var pedido = new XmlDocument();
        pedido.LoadXml(resposta.DocumentElement["Resposta"].InnerText);
        Assert.Equal(new[] { "135", "135" }, pedido.GetElementsByTagName("CodigoRetornoSefaz").Cast<XmlNode>().Select(n => n.InnerText));
        Assert.Contains("Manifestacao", ArquivoGuardado("Manifestacao"));
        Assert.Equal(210240, (int)WsIntegracaoCertificado.ManifestacaoDestinatarioNFe.OperacaoNaoRealizada);
    }

    [Fact]
    public void SolicitacaoQueFalhaVoltaComoFalhaIntegrador()
    {
        // 123 is not a 44-digit key. The request is expected to end with status 98
        // (FalhaIntegrador) and to carry the program's message in Resposta.
        var resposta = Processar(3, "<Tipo>1</Tipo><CodigoUf>41</CodigoUf><Consulta><tipoDFe>1</tipoDFe><ultimoNsu>0</ultimoNsu><chaves><string>123</string></chaves></Consulta>");

        Assert.Equal("98", resposta.DocumentElement["Status"].InnerText);
        Assert.Contains("As chaves devem ser válidas", resposta.DocumentElement["Resposta"].InnerText);
    }

    [Fact]
    public void PararPassaPorAguardandoAteParado()
    {
        ServicoIntegracao.IniciarServico();
        Assert.True(ServicoIntegracao.IsExecucao());

        ServicoIntegracao.PararServico();

        Assert.True(ServicoIntegracao.IsAguardando());
        Assert.True(servicos.Concluida.WaitOne(10000));
        Assert.True(ServicoIntegracao.IsParado());
    }

    [Fact]
    public void UtilizadorSemCertificadoNaoPrendeOServico()
    {
        // Serial 00 matches no certificate in Globais.CertificadosDisponiveis. The run must end by
        // itself, without PararServico, and leave the service stopped.
        Globais.Utilizadores = new List<Utilizador> { new Utilizador { CpfCnpj = Servicos.Cnpj, ChaveIntegrador = Servicos.Chave, SerialCertificado = "00" } };

        ServicoIntegracao.IniciarServico();

        Assert.True(servicos.Concluida.WaitOne(10000));
        Assert.True(ServicoIntegracao.IsParado());
    }

    static int Contar(string mensagem)
    {
        // HistoricoLog is locked while it is counted because the service keeps writing to it while
        // it runs.
        lock (Globais.HistoricoLog) return Globais.HistoricoLog.Count(m => m.Mensagem == mensagem);
    }

    static void Esperar(string mensagem, int antes)
    {
        // Waits up to 100 × 50 ms (about 5 s) until the count of the message differs from the
        // count taken before.
        for (int i = 0; i < 100 && Contar(mensagem) == antes; i++) Thread.Sleep(50);
    }

    [Fact]
    public void SoFalhasSeguidasParamOServico()
    {
        // With MaximoTentativasConexaoWs at 2, each round first waits for a connection failure
        // against a dead address, then for a normal reply once the address is restored. The
        // service must still be running after two rounds. So a successful reply has to clear the
        // failure count, and only failures in a row stop the service.
        const string falha = "Não foi possível conectar-se ao servidor remoto.", resposta = "Nenhuma solicitação encontrada...", chave = "IntegradorCertificado_WsIntegracaoCertificado_RecepcaoPedido";
        var configuracao = IntegradorCertificado.Properties.Settings.Default;
        var endereco = configuracao[chave];
        Globais.MaximoTentativasConexaoWs = 2;
        try
        {
            ServicoIntegracao.IniciarServico();
            for (int i = 0; i < 2; i++)
            {
                int falhas = Contar(falha);
                // Nothing listens on port 1 of the loopback address, so each poll fails to
                // connect.
                configuracao[chave] = "http://127.0.0.1:1/";
                Esperar(falha, falhas);
                int respostas = Contar(resposta);
                configuracao[chave] = endereco;
                Esperar(resposta, respostas);
            }
            Assert.True(ServicoIntegracao.IsExecucao());
            ServicoIntegracao.PararServico();
            Assert.True(servicos.Concluida.WaitOne(10000));
        }
        finally
        {
            // Puts back the address and the limit of 25 even if an assert failed, because later
            // tests share the same settings and Globais.
            configuracao[chave] = endereco;
            Globais.MaximoTentativasConexaoWs = 25;
        }
    }

    [Fact]
    public void InicioEParadaSoNoEstadoCerto()
    {
        // Assert.Throws<Exception> passes only when the thrown type is exactly Exception, not a
        // subclass. The three cases are stopping while stopped, starting while running, and
        // starting with no users.
        Assert.Throws<Exception>(() => ServicoIntegracao.PararServico());

        ServicoIntegracao.IniciarServico();
        Assert.Throws<Exception>(() => ServicoIntegracao.IniciarServico());
        ServicoIntegracao.PararServico();
        Assert.True(servicos.Concluida.WaitOne(10000));

        Globais.Utilizadores.Clear();
        Assert.Throws<Exception>(() => ServicoIntegracao.IniciarServico());
    }
}
