using System;
using System.IO;
using System.Collections.Generic;
using System.Windows.Forms;
using IntegradorCertificado.Properties;

/// <summary>
/// Serviço responsável pela gravação de todos os logs.
/// </summary>
public class ServicoLog
{
    /// <summary>
    /// Grava log interno de falha ou de informações.
    /// </summary>
    /// <param name="mensagem">Mensagem a ser mostrada sobre o evento ocorrido.</param>
    /// <param name="cpfCnpj">CPF/CNPJ relacionado ao evento.</param>
    /// <param name="ex">Exceção relacionada ao evento.</param>
    /// <param name="exibir">Identifica se deseja exibir a mensagem na área de informações.</param>
    public static void GravarLog(string mensagem, string cpfCnpj = null, Exception ex = null, bool exibir = true)
    {
        MensagemLog msgLog = new MensagemLog(mensagem, cpfCnpj, ex);

        GravarLog(ref msgLog, exibir);
    }

    /// <summary>
    /// Grava log interno de falha ou de informações usando uma instância da classe MensagemLog.
    /// </summary>
    /// <param name="msgLog">Instância de MenságemLog.</param>
    /// <param name="exibir">Identifica se deseja exibir a mensagem na área de informações.</param>
    public static void GravarLog(ref MensagemLog msgLog, bool exibir)
    {
        try
        {
            //Manter sempre apenas uma instância de gravação de log por vez.
            lock (Globais.HistoricoLog)
            {
                // This null check comes too late to matter, since the lock above already needs a
                // non-null list.
                if (Globais.HistoricoLog == null)
                {
                    Globais.HistoricoLog = new List<MensagemLog>();
                }

                lock (Globais.HistoricoLog)
                {
                    //Armazena na memória para mostrar na tela, enquanto a aplicação estiver aberta.
                    Globais.HistoricoLog.Add(msgLog);
                }

                //Exibe a mensagem na tela, se solicitado.
                if (exibir)
                {
                    // This throws if the main form is not set yet, and the outer catch then skips
                    // writing the file.
                    Globais.InstanciaFormPrincipal.ExibirLog(msgLog);
                }

                //Eventos só são gravados em arquivo se configurado; falhas sempre são gravadas.
                if (!msgLog.IsFalha() && !Settings.Default.gravarLogEventos)
                {
                    return;
                }

                // One file per hour under a per-day folder, e.g. log\falha\250314\9.txt at 09:xx.
                string pathCompleto = Path.Combine(msgLog.IsFalha() ? Globais.DiretorioLogFalha : Globais.DiretorioLogEvento, DateTime.Now.ToString("yyMMdd"), DateTime.Now.Hour + ".txt");

                ServicoArquivo.VerificarCriarDiretorio(pathCompleto);

                using (StreamWriter w = new StreamWriter(pathCompleto, true))
                {
                    if (!String.IsNullOrEmpty(msgLog.CpfCnpj))
                    {
                        w.WriteLine("CPF/CNPJ: " + msgLog.CpfCnpj);
                    }

                    w.WriteLine("Hora: " + DateTime.Now.ToLongTimeString());
                    w.WriteLine("Mensagem: " + msgLog.Mensagem);

                    if (msgLog.Ex != null)
                    {
                        w.WriteLine("Exceção (mensagem): " + msgLog.Ex.Message);
                        w.WriteLine("Exceção (dump): " + msgLog.Ex.ToString());
                    }
                }
            }
        }
        catch { } //Problemas na hora de gravar a log? Não executa nada, deixa a aplicação continuar a execução.
    }
}
