using System;
using IntegradorCertificado.Properties;
using System.Xml;
using System.Collections.Generic;
using System.Threading.Tasks;
using WsIntegracaoCertificado;
using Galnerel.NFe.Servicos;
using Galnerel.NFe.DistribuicaoDFe;
using System.Linq;
using System.Threading;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using Galnerel.NFe;

public class ServicoIntegracao
{
    /// <summary>
    /// Status da verificação atual.
    /// </summary>
    public static string StatusAtual = StatusParado;
    /// <summary>
    /// StatusAtual's initializer reads this const, and consts are compile-time values, so the
    /// declaration order does not matter.
    /// </summary>
    private const string StatusParado = "Parado";
    private const string StatusExecutando = "Executando";
    private const string StatusAguardando = "Aguardando";
    private static readonly object BloqueioStatus = new object();
    /// <summary>
    /// Solicitações em andamento no processamento.
    /// Ao frente, o utilizador deverá consultar o status para verificar se realmente acabou.
    /// </summary>
    private static List<IntegradorSolicitacao> solicitacoesProcessamento = new List<IntegradorSolicitacao>();

    /// <summary>
    /// Identificador das solicitações em processamento.
    /// </summary>
    private static List<int> IdsSolicitacoesProcessamento = new List<int>();

    private static List<string> UtilizadoresEmExecucao = new List<string>();


    /// <summary>
    /// Envia um pedido para o WEBSERVICE do integrador.
    /// </summary>
    /// <param name="pedido"></param>
    /// <returns>Resposta desse pedido enviado.</returns>
    public static IntegradorPedidoRetorno EnviarPedido(IntegradorPedido pedido)
    {
        // Turning off Expect: 100-continue makes the POST send its body at once instead of waiting
        // for a 100 reply.
        ServicePointManager.Expect100Continue = false;

        RecepcaoPedido ws = new RecepcaoPedido();

        return ws.ReceberPedido(pedido);
    }

    /// <summary>
    /// Notifica quando as verificações de todos os CPFs/CNPJs forem concluídas.
    /// </summary>
    public static event EventHandler VerificacaoConcluida;

    /// <summary>
    /// Identifica se o serviço está em execução.
    /// </summary>
    public static bool IsExecucao()
    {
        lock (BloqueioStatus)
        {
            return StatusAtual.Equals(StatusExecutando);
        }
    }

    /// <summary>
    /// Identifica se o serviço está aguardando a conclusão das verificações.
    /// </summary>
    public static bool IsAguardando()
    {
        lock (BloqueioStatus)
        {
            return StatusAtual.Equals(StatusAguardando);
        }
    }

    /// <summary>
    /// Identifica se o serviço está parado.
    /// </summary>
    public static bool IsParado()
    {
        lock (BloqueioStatus)
        {
            return StatusAtual.Equals(StatusParado);
        }
    }

    /// <summary>
    /// Para o serviço depois das verificações na rede.
    /// </summary>
    public static void PararServico()
    {
        lock (BloqueioStatus)
        {
            if (!StatusAtual.Equals(StatusExecutando))
            {
                throw new Exception("O Serviço de Integração não está em execução.");
            }
            
            // Stopping only sets Aguardando; each polling loop ends its next cycle, and the last
            // one to end sets Parado.
            StatusAtual = StatusAguardando;
        }
    }

    /// <summary>
    /// Inicia a verificação no WEBSERVICE para cada utilizador.
    /// </summary>
    public static void IniciarServico()
    {
        if (Globais.Utilizadores == null || Globais.Utilizadores.Count == 0)
        {
            throw new Exception("Não há CPF/CNPJ configurado para executar o serviço.");
        }

        lock (UtilizadoresEmExecucao)
        lock (BloqueioStatus)
        {
            // Only a fully stopped service can start; Aguardando also refuses until every thread
            // has finished.
            if (!StatusAtual.Equals(StatusParado))
            {
                throw new Exception("O Serviço de Integração não está parado.");
            }

            // Each utilizador is counted before its thread starts, so EncerrarVerificacao can tell
            // when the last one ends, also one that could not start.
            Globais.Utilizadores.ForEach(u => AdicionarVerificacao(u.CpfCnpj));

            foreach (Utilizador utilizador in Globais.Utilizadores)
            {
                //Executa por CPF/CNPJ.
                Thread t = new Thread(() => VerificarWs(utilizador));
                // Each thread's IsExecucao waits for this lock, so its loop starts once this one has
                // set Executando.
                t.Start();

                //Dá um tempo entre um cpf/cnpj e o próximo.
                //Basicamente a interface irá mostrar o horário da verificação e evitar concorrência.
                Thread.Sleep(2000);
            }

            StatusAtual = StatusExecutando;
        }
    }

    private static void VerificarConsultaAutomatica(Utilizador utilizador)
    {
    }

    /// <summary>
    /// Cria a XmlNode de "pedido" que será passada para o Integrador.
    /// </summary>
    /// <param name="cpfCnpj"></param>
    /// <param name="chave"></param>
    /// <param name="acao"></param>
    /// <param name="dados"></param>
    /// <returns></returns>
    private static XmlNode GerarPedido(string cpfCnpj, string chave, string acao, string dados = "")
    {
        XmlDocument doc = new XmlDocument();
        // The values are concatenated with no escaping, so a '<' or '&' in any of them breaks
        // LoadXml.
        doc.LoadXml("<pedido>" +
            "<versao>" + Globais.CurrentVersion + "</versao>" +
            "<cpfCnpj>" + cpfCnpj + "</cpfCnpj>" +
            "<chave>" + chave + "</chave>" +
            "<acao>" + acao + "</acao>" +
            "<dados>" + dados + "</dados>" +
            "</pedido>");

        return doc.DocumentElement;
    }

    /// <summary>
    /// Verificar a existência de solicitações no WEBSERVICE.
    /// </summary>
    /// <param name="utilizador">Origem da verificação.</param>
    private static void VerificarWs(Utilizador utilizador)
    {
        IntegradorPedido pedido;
        int numeroErros = 0;

        try
        {
            ServicoLog.GravarLog("Iniciando serviço de integração...", utilizador.CpfCnpj);

            pedido = new IntegradorPedido();

            //Verificar se existe algum certificado vinculado a este CPF/CNPJ.
            if (ServicoCertificado.SelecionarCertificado(utilizador.SerialCertificado) == null)
            {
                //Este usuário não possui nenhum certificado vinculado. Abandona a execução.
                ServicoLog.GravarLog("O certificado configurado não está disponível.", utilizador.CpfCnpj);
                EncerrarVerificacao(utilizador.CpfCnpj);
                return;
            }

            //Preparar o envio ao Integrador.
            pedido.chave = utilizador.ChaveIntegrador;
            pedido.cpfCnpj = utilizador.CpfCnpj;
        }
        catch (Exception ex)
        {
            ServicoLog.GravarLog("Não foi possível iniciar o serviço de integração.", utilizador.CpfCnpj, ex);
            EncerrarVerificacao(utilizador.CpfCnpj);
            return;
        }

        while (IsExecucao())
        {
            ServicoLog.GravarLog("Verificando servidor remoto...", utilizador.CpfCnpj);

            try
            {
                IntegradorPedidoRetorno resposta = EnviarPedido(pedido);
                numeroErros = 0;

                if (resposta.resultado == IntegradorPedidoResultado.NovaSolicitacao)
                {
                    ProcessarSolicitacao(ref utilizador, ref resposta);
                }
                else
                {
                    ServicoLog.GravarLog("Nenhuma solicitação encontrada...", utilizador.CpfCnpj);
                }
            }
            catch (Exception ex)
            {
                // Only exceptions count as errors, and any reply ends a run of them.
                numeroErros++;

                ServicoLog.GravarLog("Não foi possível conectar-se ao servidor remoto.", utilizador.CpfCnpj, ex);
            }

            //Verifica se ocorreram falhas de conexão até o limite de tentativas, então interrompe o serviço.
            if (numeroErros >= Globais.MaximoTentativasConexaoWs)
            {
                ServicoLog.GravarLog("Não foi possível conectar-se ao servidor remoto após " + numeroErros + " tentativas. O serviço de integração será parado para este CPF/CNPJ.", utilizador.CpfCnpj);
                break;
            }

            // Sleeps 3 s between polls, even after a processed request.
            Thread.Sleep(Globais.IntervaloVerificacaoWs);
        }

        EncerrarVerificacao(utilizador.CpfCnpj);
    }

    private static void AdicionarVerificacao(string cpfCnpj)
    {
        lock (UtilizadoresEmExecucao)
        {
            UtilizadoresEmExecucao.Add(cpfCnpj);
        }
    }

    private static void EncerrarVerificacao(string cpfCnpj)
    {
        lock (UtilizadoresEmExecucao)
        {
            // Remove deletes one matching entry, so a CPF/CNPJ running on two threads is counted
            // twice.
            UtilizadoresEmExecucao.Remove(cpfCnpj);

            if (!UtilizadoresEmExecucao.Any())
            {
                lock (BloqueioStatus)
                {
                    StatusAtual = StatusParado;
                }

                // Raises the event without a null check, so it throws if no handler is subscribed;
                // it is also raised while holding the list's lock.
                VerificacaoConcluida(null, null);
            }
        }
    }

    /// <summary>
    /// Processa a solicitação recebida pelo Integrador.
    /// </summary>
    /// <param name="pedidoRetorno">Resposta do pedido enviado.</param>
    private static void ProcessarSolicitacao(ref Utilizador utilizador, ref IntegradorPedidoRetorno pedidoRetorno)
    {
        // A request is processed only when it has a positive Id.
        if (pedidoRetorno.solicitacao != null && pedidoRetorno.solicitacao.Id > 0)
        {
            // The certificate is looked up again at processing time and may be null if the
            // collection changed.
            X509Certificate2 certificado = ServicoCertificado.SelecionarCertificado(utilizador.SerialCertificado);
            
            IntegradorSolicitacao solicitacao = pedidoRetorno.solicitacao;

            try
            {
                lock (solicitacoesProcessamento)
                {
                    solicitacoesProcessamento.Add(pedidoRetorno.solicitacao);
                }

                //Abre a thread para ficar informando ao Integrador sobre o andamento.
                NotificarWsAndamentoSolicitacao(utilizador.CpfCnpj, pedidoRetorno.solicitacao.Id);

                string acaoLog, resposta;

                if (solicitacao.Tipo == IntegradorSolicitacaoTipo.Consulta)
                {
                    //Processamento de solicitação do tipo "Consulta".
                    Galnerel.NFe.DistribuicaoDFe.TipoDocumento tipoDocumento;
                    IntegradorSolicitacaoConsulta consulta = solicitacao.Consulta;

                    if (consulta.tipoDFe == DistribuicaoDFeTipoDFe.NFe)
                    {
                        //Consulta à Sefaz tipo "NFe".
                        acaoLog = "Distribuicao NFe";
                        ServicoLog.GravarLog("Solicitação encontrada: Consulta à Sefaz - NF-e.", utilizador.CpfCnpj);
                        tipoDocumento = Galnerel.NFe.DistribuicaoDFe.TipoDocumento.NFe;
                    }
                    else
                    {
                        //Consulta à Sefaz tipo "CTE".
                        acaoLog = "Distribuicao CTe";
                        ServicoLog.GravarLog("Solicitação encontrada: Consulta à Sefaz - CT-e.", utilizador.CpfCnpj);
                        tipoDocumento = Galnerel.NFe.DistribuicaoDFe.TipoDocumento.CTe;
                    }

                    //Dispara a consulta.
                    ServicoDistribuicaoDFe servDistribuicaoDFe = new ServicoDistribuicaoDFe(utilizador.CpfCnpj, tipoDocumento, solicitacao.CodigoUf, certificado);

                    //Verifica se a remessa é por NSU ou pelo último NSU.
                    PedidoCollection resultado;

                    if (consulta.nsus != null && consulta.nsus.Length > 0)
                    {
                        ServicoLog.GravarLog("Executando consulta de NSUs...", utilizador.CpfCnpj);

                        // NSUs take priority over chaves, and chaves over the plain last-NSU
                        // query.
                        resultado = servDistribuicaoDFe.ConsultarDFeNsus(consulta.nsus.ToList<long>());
                    }
                    else if (consulta.chaves != null && consulta.chaves.Length > 0)
                    {
                        ServicoLog.GravarLog("Executando consulta de chaves...", utilizador.CpfCnpj);

                        //Processa por chaves de documentos fiscais.
                        List<string> chaves = consulta.chaves.ToList<string>();

                        resultado = servDistribuicaoDFe.ConsultarDFeNFeChaves(ref chaves);
                    }
                    else
                    {
                        ServicoLog.GravarLog("Executando a consulta normal...", utilizador.CpfCnpj);

                        resultado = servDistribuicaoDFe.ConsultarDFeUltimoNsu(consulta.ultimoNsu, false);
                    }

                    pedidoRetorno.solicitacao.Resposta = PedidoCollection.Serializar(ref resultado);
                }
                else
                {
                    //Processamento de solicitação do tipo "Manifestação".
                    acaoLog = "Manifestacao";

                    ServicoLog.GravarLog("Solicitação encontrada: Manifestação do destinatário.", utilizador.CpfCnpj);

                    //Dispara a manifestação.
                    ManifestacaoDestinatario servManifestacao = new ManifestacaoDestinatario(utilizador.CpfCnpj, pedidoRetorno.solicitacao.CodigoUf, certificado);

                    IntegradorSolicitacaoManifestacao manifestacao = pedidoRetorno.solicitacao.Manifestacao;

                    List<string> chaves = manifestacao.chaves.ToList<string>();

                    Galnerel.NFe.ManifestacaoDestinatario.Pedido resultado = servManifestacao.Manifestar(manifestacao.idLote, chaves, (int)manifestacao.codigoEvento, manifestacao.justificativa);

                    pedidoRetorno.solicitacao.Resposta = Galnerel.NFe.ManifestacaoDestinatario.Pedido.Serializar(ref resultado);
                }

                //Grava para manter um histórico.
                resposta = pedidoRetorno.solicitacao.Resposta;

                // The reply is archived only when processing succeeds.
                ServicoArquivo.SalvarXml(ref utilizador.CpfCnpj, ref resposta, acaoLog);

                // Setting the status is what lets the notifier task send the final reply and stop.
                pedidoRetorno.solicitacao.Status = IntegradorSolicitacaoStatus.Concluida;
            }
            catch (Exception ex)
            {
                ServicoLog.GravarLog("Falha ao processar a solicitação remota.", utilizador.CpfCnpj, ex);

                pedidoRetorno.solicitacao.Status = IntegradorSolicitacaoStatus.FalhaIntegrador;
                // On failure the utilizador still gets a reply, now with FalhaIntegrador and the
                // exception message.
                pedidoRetorno.solicitacao.Resposta = "Algo inesperado aconteceu com o Integrador." + Environment.NewLine + "Não foi possível concluir a solicitação." + Environment.NewLine + "Detalhes: " + ex.Message + Environment.NewLine + "Se desejar saber mais detalhes, chame o suporte!";
            }

            ServicoLog.GravarLog("Solicitação concluída pelo Integrador...", utilizador.CpfCnpj);
        }
    }

    private static void EnviarRespostaSolicitacao(Utilizador util, IntegradorSolicitacao solic)
    {
        try
        {
            ServicoLog.GravarLog("Enviando informação da solicitação para o servidor remoto..", util.CpfCnpj);

            // Errors are only logged, so a lost update is not sent again except by the notifier
            // loop.
            EnviarPedido(new IntegradorPedido { chave = util.ChaveIntegrador, cpfCnpj = util.CpfCnpj, respostaSolicitacao = solic });
        }
        catch (Exception ex)
        {
            ServicoLog.GravarLog("Falha ao atualizar a solicitação no servidor.", util.CpfCnpj, ex);
        }
    }

    /// <summary>
    /// Verifica se a solicitação foi concluída e envio as informações ao integrador.
    /// </summary>
    /// <param name="cpfCnpj"></param>
    /// <param name="idSolicitacao"></param>
    private static void NotificarWsAndamentoSolicitacao(string cpfCnpj, int idSolicitacao)
    {
        // First throws if the Id is not in the list, or if the CPF/CNPJ is not among the
        // utilizadores.
        IntegradorSolicitacao solicitacao;
        lock (solicitacoesProcessamento)
        {
            solicitacao = solicitacoesProcessamento.First(x => x.Id == idSolicitacao);
        }

        Utilizador util = Globais.Utilizadores.First(x => x.CpfCnpj.Equals(cpfCnpj));

        //Inicia a thread de envio das atualizações.
        Task t = new Task(() => {

            while (true)
            {
                // Any status other than Execucao counts as finished, so the reply is sent once
                // more and the task ends.
                if (solicitacao.Status != IntegradorSolicitacaoStatus.Execucao)
                {
                    EnviarRespostaSolicitacao(util, solicitacao);

                    //Já finalizou o processamento dessa solicitação.
                    lock (solicitacoesProcessamento)
                    {
                        solicitacoesProcessamento.RemoveAll(x => x.Id == idSolicitacao);
                    }

                    break;
                }

                // While the request is running, its current state is sent every 3 s.
                EnviarRespostaSolicitacao(util, solicitacao);

                //Agurada um intervalo de verificação.
                Thread.Sleep(Globais.IntervaloVerificacaoWs);
            }
        });

        t.Start();
    }
}
