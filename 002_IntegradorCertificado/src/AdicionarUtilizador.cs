/*
 * Windows form that registers a user from a digits-only CPF/CNPJ, an integrator key and a
 * certificate picked from Globais.CertificadosDisponiveis. Picking a certificate only keeps its
 * serial number, and Adicionar refuses to continue until one is set, so the certificate button
 * must be used before Salvar. At save time the certificate is looked up again by serial. Its
 * validity dates go into a request to ServicoIntegracao.EnviarPedido. Only an AtendidoProcessado
 * reply adds and stores the user and closes the form; any other reply shows the returned
 * description.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Security.Cryptography.X509Certificates;
using System.Text.RegularExpressions;

public class AdicionarUtilizador : Form
{
	private System.ComponentModel.IContainer components;
	internal TextBox txtCpfCnpj;
	private Button btnSelecionar;
	private Label label1;
	private Label label3;
	internal TextBox txtChaveIntegrador;
	private Button btnSalvar;
	private TextBox txtCertificadoSelecionado;
	/// <summary>
	/// Serial of the last certificate that passed the validity and private-key checks; empty or
	/// null means nothing usable is selected, which makes Adicionar stop with an error.
	/// </summary>
	private String SerialCertificadoSelecionado = String.Empty;

	public AdicionarUtilizador()
	{
		this.InitializeComponent();
	}

	private void btnSalvar_Click(object sender, EventArgs e)
	{
		Adicionar();
	}

	private void Adicionar()
	{
		Utilizador novo = new Utilizador();

		try
		{
			// Removes every non-digit, so "123.456.789-09" becomes "12345678909"; input made only
			// of punctuation becomes empty and fails the check below.
			novo.CpfCnpj = Regex.Replace(txtCpfCnpj.Text, @"\D", String.Empty);
			novo.ChaveIntegrador = txtChaveIntegrador.Text;

			novo.SerialCertificado = String.Empty;

			if (novo.CpfCnpj.Length == 0
				|| novo.ChaveIntegrador.Length == 0 
				)
			{
				MessageBox.Show("É necessário informar o CPF/CNPJ e a chave do Integrador.", "Erro", MessageBoxButtons.OK);
				return;
			}

			if (string.IsNullOrEmpty(this.SerialCertificadoSelecionado))
			{
				MessageBox.Show("É necessário selecionar um certificado.", "Erro", MessageBoxButtons.OK);
				return;
			}

			// If the list is null, the null-conditional result is not true, so no duplicate is
			// reported.
			if (Globais.Utilizadores?.Exists(x => x.CpfCnpj == novo.CpfCnpj) == true)
			{
				MessageBox.Show("O " + ServicoTexto.DescricaoCpfCnpj(novo.CpfCnpj) + " já está configurado.");
				return;
			}

			// The certificate is resolved from the stored serial here, not kept from the selection
			// dialog.
			X509Certificate2 certificado = ServicoCertificado.SelecionarCertificado(this.SerialCertificadoSelecionado);

			if (certificado == null)
			{
				MessageBox.Show("O certificado digital selecionado parece não estar disponível.\r\nTente executar a aplicação novamente!\r\nSe o problema persistir, configure novamente o certificado.\r\nSe necessário, chame o suporte!", 
					"ATENÇÃO", MessageBoxButtons.OK, MessageBoxIcon.Question);

				// The process ends here, so the code below never runs with a null certificate.
				Environment.Exit(Globais.SaidaErro);
			}

			var pedido = new WsIntegracaoCertificado.IntegradorPedido()
			{
				chave = novo.ChaveIntegrador,
				cpfCnpj = novo.CpfCnpj,
				info = new WsIntegracaoCertificado.IntegradorPedidoInfo()
				{
					versao = Globais.CurrentVersion,
					dataHoraEfetivacaoCertificado = certificado.NotBefore,
					dataHoraVencimentoCertificado = certificado.NotAfter,
				},
			};

			// Filled after the request is built, but they only reach storage if the service
			// answers AtendidoProcessado.
			novo.DataHoraVencimento = certificado.NotAfter;
			novo.NomeCertificado = certificado.GetNameInfo(X509NameType.SimpleName, false);
			novo.SerialCertificado = certificado.SerialNumber;

			WsIntegracaoCertificado.IntegradorPedidoRetorno result = ServicoIntegracao.EnviarPedido(pedido);

			if (result.resultado == WsIntegracaoCertificado.IntegradorPedidoResultado.AtendidoProcessado)
			{
				try
				{
					// Storage is written only when adding returns true, yet the success message
					// and close happen either way.
					if (ServicoConfiguracao.AdicionarUtilizador(novo))
					{
						ServicoConfiguracao.SalvarUtilizadores();
					}

					MessageBox.Show("O " + ServicoTexto.DescricaoCpfCnpj(novo.CpfCnpj) + " " + novo.CpfCnpj + " foi configurado. Já é possível executar o serviço de integração para este CPF/CNPJ.",
						"CONCLUÍDO", MessageBoxButtons.OK, MessageBoxIcon.Information);
					this.Close();

				}
				catch (Exception ex)
				{
					// Storage failures are reported without closing the form, so the user can
					// retry.
					MessageBox.Show("Não foi possível salvar os dados do utilizador." + Environment.NewLine + "Motivo: " + ex.Message +
						Environment.NewLine + "Entre em contato com o suporte!", "FALHA", MessageBoxButtons.OK, MessageBoxIcon.Warning);

				}
			}
			else
			{
				MessageBox.Show(result.descricao, "Não configurado", MessageBoxButtons.OK, MessageBoxIcon.Error);
			}

		}
		catch (Exception ex)
		{
			// Catches everything else, including exceptions from the service call.
			MessageBox.Show("Não foi possível configurar o utilizador." + Environment.NewLine + "Motivo: " + ex.Message +
				Environment.NewLine + "Entre em contato com o suporte!", "FALHA", MessageBoxButtons.OK, MessageBoxIcon.Warning);
		}

	}

	private void btnSelecionar_Click(object sender, EventArgs e)
	{
		this.SelecionarCertificado();
	}

	private void SelecionarCertificado()
	{

		X509Certificate2Collection certs = X509Certificate2UI.SelectFromCollection(Globais.CertificadosDisponiveis, "Certificado digital", "Selecione o certificado digital desejado!", X509SelectionFlag.SingleSelection);

		// With SingleSelection the dialog returns at most one certificate; zero means it was
		// cancelled, which falls through to clearing.
		if (certs.Count == 1)
		{

			this.SerialCertificadoSelecionado = certs[0].SerialNumber;

			this.txtCertificadoSelecionado.Visible = true;

			this.txtCertificadoSelecionado.Text = certs[0].GetNameInfo(X509NameType.SimpleName, false) + Environment.NewLine + certs[0].GetExpirationDateString();

			// The certificate must be valid now, between NotBefore and NotAfter; one that expired
			// yesterday is rejected here.
			if (certs[0].NotAfter < DateTime.Now || certs[0].NotBefore > DateTime.Now)
			{
				MessageBox.Show(
					"O certificado selecionado não está vigente. Selecione outro certificado!",
					"Erro", MessageBoxButtons.OK, MessageBoxIcon.Error);

			}
			else if (!certs[0].HasPrivateKey)
			{
				MessageBox.Show(
					"O certificado selecionado não possui chave privada. Selecione outro certificado!",
					"Erro", MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			else
			{
				// Only the accepted case returns early, keeping the serial and the visible
				// preview.
				return;
			}
		}

		// Reached after a cancel or either failed check: hides the preview and clears the serial,
		// so Salvar will refuse.
		this.txtCertificadoSelecionado.Visible = false;
		this.SerialCertificadoSelecionado = null;
	}

	private void AdicionarUtilizador_Load(object sender, EventArgs e)
	{

	}

	protected override void Dispose(bool disposing)
	{
		if (disposing && this.components != null)
		{
			this.components.Dispose();
		}
		base.Dispose(disposing);
	}


	private void InitializeComponent()
	{
		this.txtCpfCnpj = new System.Windows.Forms.TextBox();
		this.btnSelecionar = new System.Windows.Forms.Button();
		this.label1 = new System.Windows.Forms.Label();
		this.label3 = new System.Windows.Forms.Label();
		this.txtChaveIntegrador = new System.Windows.Forms.TextBox();
		this.btnSalvar = new System.Windows.Forms.Button();
		this.txtCertificadoSelecionado = new System.Windows.Forms.TextBox();
		this.SuspendLayout();
		// 
		// txtCpfCnpj
		// 
		this.txtCpfCnpj.Location = new System.Drawing.Point(16, 31);
		this.txtCpfCnpj.Margin = new System.Windows.Forms.Padding(4);
		this.txtCpfCnpj.Name = "txtCpfCnpj";
		this.txtCpfCnpj.Size = new System.Drawing.Size(287, 22);
		this.txtCpfCnpj.TabIndex = 0;
		// 
		// btnSelecionar
		// 
		this.btnSelecionar.BackColor = System.Drawing.SystemColors.Control;
		this.btnSelecionar.Location = new System.Drawing.Point(16, 111);
		this.btnSelecionar.Margin = new System.Windows.Forms.Padding(4);
		this.btnSelecionar.Name = "btnSelecionar";
		this.btnSelecionar.Size = new System.Drawing.Size(288, 39);
		this.btnSelecionar.TabIndex = 2;
		this.btnSelecionar.Text = "Selecionar certificado";
		this.btnSelecionar.UseVisualStyleBackColor = false;
		this.btnSelecionar.Click += new System.EventHandler(this.btnSelecionar_Click);
		// 
		// label1
		// 
		this.label1.AutoSize = true;
		this.label1.Location = new System.Drawing.Point(20, 11);
		this.label1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
		this.label1.Name = "label1";
		this.label1.Size = new System.Drawing.Size(77, 17);
		this.label1.TabIndex = 26;
		this.label1.Text = "CPF/CNPJ:";
		// 
		// label3
		// 
		this.label3.AutoSize = true;
		this.label3.Location = new System.Drawing.Point(20, 59);
		this.label3.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
		this.label3.Name = "label3";
		this.label3.Size = new System.Drawing.Size(141, 17);
		this.label3.TabIndex = 29;
		this.label3.Text = "Chave do Integrador:";
		// 
		// txtChaveIntegrador
		// 
		this.txtChaveIntegrador.Location = new System.Drawing.Point(16, 79);
		this.txtChaveIntegrador.Margin = new System.Windows.Forms.Padding(4);
		this.txtChaveIntegrador.Name = "txtChaveIntegrador";
		this.txtChaveIntegrador.Size = new System.Drawing.Size(287, 22);
		this.txtChaveIntegrador.TabIndex = 1;

		// 
		// btnSalvar
		// 
		this.btnSalvar.BackColor = System.Drawing.SystemColors.Control;
		this.btnSalvar.Location = new System.Drawing.Point(16, 266);
		this.btnSalvar.Margin = new System.Windows.Forms.Padding(4);
		this.btnSalvar.Name = "btnSalvar";
		this.btnSalvar.Size = new System.Drawing.Size(288, 43);
		this.btnSalvar.TabIndex = 4;
		this.btnSalvar.Text = "Salvar";
		this.btnSalvar.UseVisualStyleBackColor = false;
		this.btnSalvar.Click += new System.EventHandler(this.btnSalvar_Click);
		// 
		// txtCertificadoSelecionado
		// 
		this.txtCertificadoSelecionado.Enabled = false;
		this.txtCertificadoSelecionado.Location = new System.Drawing.Point(16, 158);
		this.txtCertificadoSelecionado.Margin = new System.Windows.Forms.Padding(4);
		this.txtCertificadoSelecionado.Multiline = true;
		this.txtCertificadoSelecionado.Name = "txtCertificadoSelecionado";
		this.txtCertificadoSelecionado.Size = new System.Drawing.Size(287, 100);
		this.txtCertificadoSelecionado.TabIndex = 3;
		this.txtCertificadoSelecionado.Visible = false;
		// 
		// AdicionarUtilizador
		// 
		this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.ClientSize = new System.Drawing.Size(320, 324);
		this.Controls.Add(this.txtCertificadoSelecionado);
		this.Controls.Add(this.btnSalvar);
		this.Controls.Add(this.label3);
		this.Controls.Add(this.txtChaveIntegrador);
		this.Controls.Add(this.txtCpfCnpj);
		this.Controls.Add(this.btnSelecionar);
		this.Controls.Add(this.label1);
		this.Margin = new System.Windows.Forms.Padding(4);
		this.MaximizeBox = false;
		this.MinimizeBox = false;
		this.Name = "AdicionarUtilizador";
		this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
		this.Text = "Adicionar";
		this.Load += new System.EventHandler(this.AdicionarUtilizador_Load);
		this.ResumeLayout(false);
		this.PerformLayout();

	}
}
