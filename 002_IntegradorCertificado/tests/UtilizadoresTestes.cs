using System;
using System.Collections.Generic;
using System.IO;
using WsIntegracaoCertificado;
using Xunit;

[Collection("Servicos")]
public class UtilizadoresTestes
{
    public UtilizadoresTestes(Servicos servicos)
    {
        Environment.CurrentDirectory = servicos.Dados;
        Globais.Utilizadores = new List<Utilizador>();
    }

    [Fact]
    public void AdicionarGuardaSoOUtilizadorAceitoPeloServico()
    {
        var pedido = new IntegradorPedido { chave = "ERRADA", cpfCnpj = Servicos.Cnpj, info = new IntegradorPedidoInfo { versao = "6.0", dataHoraEfetivacaoCertificado = Servicos.Certificado.NotBefore, dataHoraVencimentoCertificado = Servicos.Certificado.NotAfter } };
        var recusado = ServicoIntegracao.EnviarPedido(pedido);
        Assert.Equal(IntegradorPedidoResultado.ChaveUsoIncorreta, recusado.resultado);
        Assert.False(string.IsNullOrEmpty(recusado.descricao));

        pedido.chave = Servicos.Chave;
        Assert.Equal(IntegradorPedidoResultado.AtendidoProcessado, ServicoIntegracao.EnviarPedido(pedido).resultado);
        Assert.True(ServicoConfiguracao.AdicionarUtilizador(Servicos.Utilizador()));
        ServicoConfiguracao.SalvarUtilizadores();
        Assert.Contains("<cpfCnpj>" + Servicos.Cnpj + "</cpfCnpj>", File.ReadAllText(Globais.ArquivoUtilizadores));

        // The same CPF/CNPJ again is refused.
        Assert.False(ServicoConfiguracao.AdicionarUtilizador(Servicos.Utilizador()));
        Assert.Single(Globais.Utilizadores);
    }

    [Fact]
    public void RemoverTiraOUtilizadorDoArquivo()
    {
        Globais.Utilizadores.Add(Servicos.Utilizador());
        Globais.Utilizadores.Add(new Utilizador { CpfCnpj = "12345678909", ChaveIntegrador = "K", NomeCertificado = "OUTRO" });
        ServicoConfiguracao.SalvarUtilizadores();

        Assert.True(ServicoConfiguracao.RemoverUtilizador(Servicos.Cnpj));

        var arquivo = File.ReadAllText(Globais.ArquivoUtilizadores);
        // The removed CNPJ must be gone from the file while the other user stays. So
        // RemoverUtilizador also saves the list, with no separate SalvarUtilizadores call.
        Assert.DoesNotContain(Servicos.Cnpj, arquivo);
        Assert.Contains("12345678909", arquivo);
    }
}
