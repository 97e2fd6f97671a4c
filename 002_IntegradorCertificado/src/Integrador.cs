/*
 * Runs the main window of the integration tool. The constructor refuses a second running instance,
 * builds the controls, takes ACL rights on the working directory and loads certificates and users;
 * the Load handler then lists users and starts the service when the user setup is ready. The
 * start/stop button's state and caption are recomputed from ServicoIntegracao after each start,
 * stop, add, remove and finished verification. Log lines arrive through ExibirLog and are browsed
 * with four buttons that move the current row, since the log grid has no scroll bars. Closing is
 * refused until the service is stopped.
 */
using System;
using System.Windows.Forms;
using System.Diagnostics;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;

public partial class Integrador : Form
{
    public Integrador()
    {
        // Runs before InitializeComponent so a refused second instance exits before any control is
        // built.
        VerificarInstanciaEmExecucao();

        InitializeComponent(); //inicia os componentes do form

        DefinirInstanciaGlobal();
        // Rights on the working directory are requested before the certificate and user loads run;
        // a failure there exits the process.
        RequisitarAcessoDiretorioAplicacao();
        DesabilitarControleThreadCruzada(); //desabilita o controle de thread cruzada para fins de simplicidade e rapidez durante a implementacao

        AddVerificacaoConcluidaEventHandler(); //adiciona evento para tratar o finalizar da verificacao de XMLs

        // These loads run here, before Integrador_Load reads Globais.Utilizadores and
        // Globais.ConfiguracaoUtilizadoresOk.
        CarregarCertificados();
        CarregarUtilizadores();
    }

    private void DefinirInstanciaGlobal()
    {
        Globais.InstanciaFormPrincipal = this;
    }

    private void CarregarCertificados()
    {
        ServicoCertificado.CarregarCertificados();
    }

    private void CarregarUtilizadores()
    {
        ServicoConfiguracao.CarregarUtilizadores();
    }

    private void AddVerificacaoConcluidaEventHandler()
    {
        // The handler only refreshes the button, reading the service state at that moment, so the
        // caption follows whatever state the service reports once a verification ends.
        ServicoIntegracao.VerificacaoConcluida += AtualizarStatusVerificacaoConcluida;
    }

    private void DesabilitarControleThreadCruzada()
    {
        Control.CheckForIllegalCrossThreadCalls = false;
    }

    private void AtualizarStatusVerificacaoConcluida(object sender, EventArgs e)
    {
        AtualizarControleServico();
    }

    private void Integrador_Load(object sender, EventArgs e)
    {            
        // The grid shows what the constructor loaded, the button is set from the current state,
        // and a successful start refreshes the button again through IniciarServico.
        ListarUtilizadores();
        AtualizarControleServico();
        IniciarServicoSePossivel();            
    }

    private void Integrador_FormClosing(object sender, FormClosingEventArgs e)
    {            
        // Cancelling keeps the form open; when stopped, Environment.Exit ends the whole process
        // with Globais.SaidaOK, including any other threads.
        if (!ServicoIntegracao.IsParado())
        {
            MessageBox.Show("Para encerrar o Integrador é necessário que o serviço de integração esteja parado.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            e.Cancel = true;
            return;
        }

        Environment.Exit(Globais.SaidaOK);            
    }

    private void btnIniciarPararServico_Click(object sender, EventArgs e)
    {            
        // Any state other than stopped is treated as a stop request.
        if (ServicoIntegracao.IsParado())
        {                
            IniciarServico();
            return;
        }

        SolicitarParadaServico();
    }

    /// <summary>
    /// Three outcomes: waiting gives a disabled "Aguardando" button; otherwise the button is
    /// enabled only when the user configuration is ready and reads "Parar" while executing or
    /// "Iniciar" in any other state.
    /// </summary>
    public void AtualizarControleServico()
    {                                                                                  
        if (ServicoIntegracao.IsAguardando())
        {
            this.btnIniciarPararServico.Enabled = false;
            this.btnIniciarPararServico.Text = "Aguardando";
        }
        else
        {
            this.btnIniciarPararServico.Enabled = Globais.ConfiguracaoUtilizadoresOk;                
            this.btnIniciarPararServico.Text = ServicoIntegracao.IsExecucao() ? "Parar" : "Iniciar";

        }                
    }

    private void IniciarServicoSePossivel()
    {
        // With no valid user configuration nothing starts, and the button keeps the disabled state
        // set just before in Integrador_Load.
        if(Globais.ConfiguracaoUtilizadoresOk)
        {
            IniciarServico();
        }
    }

    private void IniciarServico()
    {
        try
        {
            // If IniciarServico throws, the refresh is skipped and only the message is shown, so
            // the caption keeps the state from before the attempt.
            ServicoIntegracao.IniciarServico();
            AtualizarControleServico();
        }
        catch (Exception exc)
        {
            MessageBox.Show(exc.Message);
        }
    }

    private void SolicitarParadaServico()
    {
        try
        {
            // Same pattern as IniciarServico: a thrown exception skips the button refresh.
            ServicoIntegracao.PararServico();
            AtualizarControleServico();
        }
        catch (Exception exc)
        {
            MessageBox.Show(exc.Message);
        }
    }

    private void VerificarInicioAutomaticoServico()
    {
        if (IntegradorCertificado.Properties.Settings.Default.iniciarServicoAutomaticamente)
        {
            ServicoIntegracao.IniciarServico();
            AtualizarControleServico();         
        }
    }

    private void VerificarUtilizadores()
    {
        try
        {
            ServicoConfiguracao.CarregarUtilizadores();
            
            if (!Globais.ConfiguracaoUtilizadoresOk)
            {
                MessageBox.Show("Ainda não há utilizadores configurados para usar o aplicativo." + Environment.NewLine + "Acesse a guia Utilizadores e adicione um utilizador!", "Informação", MessageBoxButtons.OK, MessageBoxIcon.Information);
                AtualizarControleServico();
            }
            else
            {
                ListarUtilizadores();
            }
        }
        catch (FileNotFoundException)
        {
            //aviso de primeira execucao
            if (IntegradorCertificado.Properties.Settings.Default.primeiraExecucao)
            {
                IntegradorCertificado.Properties.Settings.Default.primeiraExecucao = false;
                IntegradorCertificado.Properties.Settings.Default.Save();
                MessageBox.Show("Na primeira execução do aplicativo é necessário configurar um utilizador (CPF/CNPJ)." + Environment.NewLine + "Acesse a guia Utilizadores e faça o cadastro.", "AVISO", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            else
            {
                MessageBox.Show("A lista de utilizadores não foi encontrada." + Environment.NewLine + "Se a configuração já foi feita, o arquivo pode ter sido apagado acidentalmente por um usuário ou excluído/bloqueado indevidamente por algum programa anti-malware." + Environment.NewLine + "Será necessário configurar novamente os utilizadores." + Environment.NewLine + "Se tiver dúvidas, entre em contato com o suporte!", "ALERTA", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }
        catch (Exception exc)
        {
            MessageBox.Show("Não foi possível carregar a lista de utilizadores." + Environment.NewLine + "Motivo: " + exc.Message + Environment.NewLine + "Acesse a guia Utilizadores e cadastre os CPFs/CNPJs para utilizar o serviço." + "Se preferir, entre em contato com o suporte!", "ALERTA", MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }
    }

    /// <summary>
    /// Rebuilds the grid from Globais.Utilizadores on each call; a null list leaves it empty. Cell
    /// order must match the designer's columns, since RemoverUtilizador reads the CPF/CNPJ from
    /// cell 0.
    /// </summary>
    private void ListarUtilizadores()
    {
        //limpa o list box
        dgvUtilizadores.Rows.Clear();

        //carrega os utilizadores
        if (Globais.Utilizadores != null)
        {                
            string[] row;
            foreach (Utilizador utilizador in Globais.Utilizadores)
            {                    
                // The grid holds display strings only, not Utilizador objects.
                row = new string[] { utilizador.CpfCnpj, utilizador.ChaveIntegrador, utilizador.NomeCertificado, ServicoTexto.DataHoraToddMMYYHHmmss(utilizador.DataHoraVencimento) };
                dgvUtilizadores.Rows.Add(row);
            }
        }
    }

    public void ExibirLog(MensagemLog msg)
    {
        try
        {
            // Time is shown as HH:mm:ss; a non-empty CpfCnpj prefixes the text, e.g. CpfCnpj "A"
            // and Mensagem "B" give "A - B", while a null or empty CpfCnpj shows the message
            // alone.
            var rows = new string[] { msg.DataHora.ToString("HH:mm:ss"), string.IsNullOrEmpty(msg.CpfCnpj) ? msg.Mensagem : msg.CpfCnpj + " - " + msg.Mensagem };
            // The add and the auto-scroll happen under one lock, so concurrent ExibirLog calls
            // cannot slip a row in between them.
            lock (dgvLog)
            {
                dgvLog.Rows.Add(rows);
                // Auto-scroll makes the newest row current via 'l'; unchecked, the current row
                // stays where the user left it.
                if (ckbRolarLogAutomaticamente.Checked)
                    this.AlterarPrimeiraLinhaExibicaoDgvLog('l');
            }
        }
        catch (Exception exc)
        {
            // A display failure goes to ServicoLog instead of propagating to the caller.
            ServicoLog.GravarLog("Não foi possível exibir a mensagem de log.", msg.CpfCnpj, exc, false);
        }
    }

    private void btnRemover_Click(object sender, EventArgs e)
    {
        RemoverUtilizador();
    }

    private void RemoverUtilizador() 
    {
        if (!ServicoIntegracao.IsParado())
        {
            MessageBox.Show("É necessário parar o Serviço de Integração para remover um utilizador.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            return;
        }
      
        // The count check comes first, so SelectedRows[0] is read only when a row is selected.
        if (this.dgvUtilizadores.SelectedRows.Count == 0 || dgvUtilizadores.SelectedRows[0].Index == -1)
        {
            MessageBox.Show("É necessário selecionar um utilizador para remover.", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            return;
        }

        try
        {
            // The key comes from the first cell, the CPF/CNPJ column; RemoverUtilizador returns
            // false when no configured user has it.
            var cpfCnpj = dgvUtilizadores.SelectedRows[0].Cells[0].Value.ToString();
            if (ServicoConfiguracao.RemoverUtilizador(cpfCnpj))
            {
                MessageBox.Show("O CPF/CNPJ " + cpfCnpj + " foi removido.", "Concluído", MessageBoxButtons.OK,MessageBoxIcon.Information);                    
                // After a removal the grid is rebuilt and the button recomputed, since the user
                // configuration may no longer be ready.
                ListarUtilizadores();
                AtualizarControleServico();
            }
            else
            { 
                MessageBox.Show("O CPF/CNPJ " + cpfCnpj + " não foi encontrado nos utilizadores configurados." + Environment.NewLine + "Reinicie o Integrador e verifique se o mesmo aparece na lista de utilizadores!", "ALERTA", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }
        catch (Exception exc) 
        {
            MessageBox.Show("Não foi possível remover o utilizador." + Environment.NewLine + "Detalhes: " + exc.Message + Environment.NewLine + "Tente novamente ou reinicie o Integrador." + Environment.NewLine + "Se o problema persistir, contate o suporte!", "FALHA", MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }
    }
 
    private void VerificarInstanciaEmExecucao()
    {
        //verifica se já está em execução
        try
        {
            // A running process named "integrador" stops this start with Globais.SaidaErro; if the
            // query itself fails, the start continues after a notice.
            var processos = Process.GetProcessesByName("integrador");
            if (processos.Length > 0)
            {
                MessageBox.Show("O Integrador já está em execução." + Environment.NewLine + "Não é possível utilizar duas instâncias da aplicação.", "INFORMAÇÃO", MessageBoxButtons.OK, MessageBoxIcon.Stop);
                Environment.Exit(Globais.SaidaErro);
            }
        }
        catch (Exception exc) 
        {
            MessageBox.Show("Não foi possível verificar se há outra instância do Integrador em execução." + Environment.NewLine + "Detalhes: " + exc.Message + Environment.NewLine + "Caso queira verificar, abra o Gerenciador de Processos do Windows." + Environment.NewLine + "A aplicação será executada normalmente.", "ALERTA", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }
    }

    private void btnPrimeiraMensagem_Click(object sender, EventArgs e)
    {
        this.AlterarPrimeiraLinhaExibicaoDgvLog('f');
    }

    private void btnMensagemAnterior_Click(object sender, EventArgs e)
    {
        this.AlterarPrimeiraLinhaExibicaoDgvLog('p');
    }

    private void btnProximaMensagem_Click(object sender, EventArgs e)
    {
        this.AlterarPrimeiraLinhaExibicaoDgvLog('n');
    }

    private void btnUltimaMensagem_Click(object sender, EventArgs e)
    {
        this.AlterarPrimeiraLinhaExibicaoDgvLog('l');
    }

    /// <summary>
    /// Sets the log grid's current cell, which selects and scrolls to that row: 'f' first, 'l'
    /// last, 'n' next, any other char previous.
    /// </summary>
    private void AlterarPrimeiraLinhaExibicaoDgvLog(char pos)
    {            
        int linha;
        if (pos == 'f')
        {
            linha = 0;        
        }
        else if (pos == 'l')
        {
            linha = dgvLog.RowCount - 1;
        }
        else if (pos == 'n')
        {
            // Next and previous step from the first selected row, or go to 0 when nothing is
            // selected.
            linha = dgvLog.SelectedRows.Count > 0 ? dgvLog.SelectedRows[0].Index + 1 : 0;
        }
        else 
        {
            linha = dgvLog.SelectedRows.Count > 0 ? dgvLog.SelectedRows[0].Index - 1 : 0;
        }

        // Clamping, e.g. 5 rows with row 4 selected and 'n' gives 5, cut to 4; 'p' on row 0 gives
        // -1, raised to 0. On an empty grid 'l' gives -1, becomes 0, and Rows[0] throws, which the
        // catch below logs.
        if (linha < 0)
        {
            linha = 0;
        }
        else if (linha >= dgvLog.RowCount)
        {
            linha = dgvLog.RowCount - 1;
        }

        try
        {
            this.dgvLog.CurrentCell = dgvLog.Rows[linha].Cells[0];
        }
        catch (Exception exc) 
        {
            ServicoLog.GravarLog("Não foi possível navegar pelas mensagens de log na tela.", string.Empty, exc, false);
        }
    }

    /// <summary>
    /// Grants the current Windows user FullControl on the working directory, inherited by its files
    /// and subfolders; NoPropagateInherit limits the inherited entry to direct children. A missing
    /// directory is skipped without a message.
    /// </summary>
    private static void RequisitarAcessoDiretorioAplicacao()
    {
        var diretorio = Environment.CurrentDirectory;

        try
        {
            // Check if specified directory exists
            if (Directory.Exists(diretorio))
            {
                DirectoryInfo directoryInfo = new DirectoryInfo(diretorio);

                // Setting access rules  
                DirectorySecurity directorySecurity = directoryInfo.GetAccessControl();
                directorySecurity.AddAccessRule(new FileSystemAccessRule(
                    WindowsIdentity.GetCurrent().User,
                    FileSystemRights.FullControl,
                    InheritanceFlags.ObjectInherit | InheritanceFlags.ContainerInherit,
                    PropagationFlags.NoPropagateInherit,
                    AccessControlType.Allow));
                // The rule takes effect only when SetAccessControl writes it back; editing
                // directorySecurity alone changes nothing on disk.
                directoryInfo.SetAccessControl(directorySecurity);
            }
        }
        catch (PlatformNotSupportedException)
        {
            // The platform has no directory ACL to request (Mono off Windows): the start goes on.
        }
        catch
        {
            // Any other failure, including a missing right to change the ACL, ends the application.
            IntegradorCertificado.MessageApp.ShowMessageAlert("Não foi possível adquirir a permissão para criar os arquivos utilizados pelo Integrador." + Environment.NewLine + "Tente 'Executar como Administrador' ou colocar o Integrador em outro diretório!");
            Environment.Exit(Globais.SaidaErro);
        }            
    }

    private void btnAdicionar_Click(object sender, EventArgs e)
    {
        // ShowDialog blocks until the dialog closes; the grid and button are then refreshed
        // whether or not a user was added.
        AdicionarUtilizador formAdicionarUtilizador = new AdicionarUtilizador();
        formAdicionarUtilizador.ShowDialog();

        ListarUtilizadores();
        AtualizarControleServico();
    }
}
