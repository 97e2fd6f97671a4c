partial class Integrador
{
    private System.ComponentModel.IContainer components = null;

    protected override void Dispose(bool disposing)
    {
        if (disposing && (components != null))
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
        System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Integrador));
        System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
        System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
        this.label2 = new System.Windows.Forms.Label();
        this.btnIniciarPararServico = new System.Windows.Forms.Button();
        this.tbpUtilizadores = new System.Windows.Forms.TabPage();
        this.btnAdicionar = new System.Windows.Forms.Button();
        this.btnRemover = new System.Windows.Forms.Button();
        this.lblUtilizadoresConfigurados = new System.Windows.Forms.Label();
        this.dgvUtilizadores = new System.Windows.Forms.DataGridView();
        this.cpfCnpj = new System.Windows.Forms.DataGridViewTextBoxColumn();
        this.chave = new System.Windows.Forms.DataGridViewTextBoxColumn();
        this.certificado = new System.Windows.Forms.DataGridViewTextBoxColumn();
        this.validade = new System.Windows.Forms.DataGridViewTextBoxColumn();
        this.tbpServico = new System.Windows.Forms.TabPage();
        this.ckbRolarLogAutomaticamente = new System.Windows.Forms.CheckBox();
        this.btnUltimaMensagem = new System.Windows.Forms.Button();
        this.btnProximaMensagem = new System.Windows.Forms.Button();
        this.btnMensagemAnterior = new System.Windows.Forms.Button();
        this.btnPrimeiraMensagem = new System.Windows.Forms.Button();
        this.dgvLog = new System.Windows.Forms.DataGridView();
        this.hora = new System.Windows.Forms.DataGridViewTextBoxColumn();
        this.mensagem = new System.Windows.Forms.DataGridViewTextBoxColumn();
        this.tabControl1 = new System.Windows.Forms.TabControl();
        this.tbpUtilizadores.SuspendLayout();
        ((System.ComponentModel.ISupportInitialize)(this.dgvUtilizadores)).BeginInit();
        this.tbpServico.SuspendLayout();
        ((System.ComponentModel.ISupportInitialize)(this.dgvLog)).BeginInit();
        this.tabControl1.SuspendLayout();
        this.SuspendLayout();
        // 
        // label2
        // 
        this.label2.AutoSize = true;
        this.label2.Location = new System.Drawing.Point(9, 379);
        this.label2.Name = "label2";
        this.label2.Size = new System.Drawing.Size(316, 17);
        this.label2.TabIndex = 3;
        this.label2.Text = "Versão: 6.0 - Julho de 2020 - TALMEVEL Sistemas";
        this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
        // 
        // btnIniciarPararServico
        // 
        this.btnIniciarPararServico.BackColor = System.Drawing.SystemColors.Control;
        this.btnIniciarPararServico.Font = new System.Drawing.Font("Verdana", 10F);
        this.btnIniciarPararServico.Location = new System.Drawing.Point(406, 371);
        this.btnIniciarPararServico.Name = "btnIniciarPararServico";
        this.btnIniciarPararServico.Size = new System.Drawing.Size(166, 31);
        this.btnIniciarPararServico.TabIndex = 2;
        this.btnIniciarPararServico.Text = "Iniciar";
        this.btnIniciarPararServico.UseVisualStyleBackColor = false;
        this.btnIniciarPararServico.Click += new System.EventHandler(this.btnIniciarPararServico_Click);
        // 
        // tbpUtilizadores
        // 
        this.tbpUtilizadores.Controls.Add(this.btnAdicionar);
        this.tbpUtilizadores.Controls.Add(this.btnRemover);
        this.tbpUtilizadores.Controls.Add(this.lblUtilizadoresConfigurados);
        this.tbpUtilizadores.Controls.Add(this.dgvUtilizadores);
        this.tbpUtilizadores.Location = new System.Drawing.Point(4, 26);
        this.tbpUtilizadores.Name = "tbpUtilizadores";
        this.tbpUtilizadores.Padding = new System.Windows.Forms.Padding(3);
        this.tbpUtilizadores.Size = new System.Drawing.Size(556, 323);
        this.tbpUtilizadores.TabIndex = 1;
        this.tbpUtilizadores.Text = "Utilizadores";
        this.tbpUtilizadores.UseVisualStyleBackColor = true;
        // 
        // btnAdicionar
        // 
        this.btnAdicionar.BackColor = System.Drawing.SystemColors.Control;
        this.btnAdicionar.Location = new System.Drawing.Point(364, 285);
        this.btnAdicionar.Name = "btnAdicionar";
        this.btnAdicionar.Size = new System.Drawing.Size(87, 23);
        this.btnAdicionar.TabIndex = 30;
        this.btnAdicionar.Text = "Adicionar";
        this.btnAdicionar.UseVisualStyleBackColor = false;
        this.btnAdicionar.Click += new System.EventHandler(this.btnAdicionar_Click);
        // 
        // btnRemover
        // 
        this.btnRemover.BackColor = System.Drawing.SystemColors.Control;
        this.btnRemover.Location = new System.Drawing.Point(457, 285);
        this.btnRemover.Name = "btnRemover";
        this.btnRemover.Size = new System.Drawing.Size(87, 23);
        this.btnRemover.TabIndex = 29;
        this.btnRemover.Text = "Remover";
        this.btnRemover.UseVisualStyleBackColor = false;
        this.btnRemover.Click += new System.EventHandler(this.btnRemover_Click);
        // 
        // lblUtilizadoresConfigurados
        // 
        this.lblUtilizadoresConfigurados.AutoSize = true;
        this.lblUtilizadoresConfigurados.Location = new System.Drawing.Point(9, 9);
        this.lblUtilizadoresConfigurados.Name = "lblUtilizadoresConfigurados";
        this.lblUtilizadoresConfigurados.Size = new System.Drawing.Size(191, 17);
        this.lblUtilizadoresConfigurados.TabIndex = 2;
        this.lblUtilizadoresConfigurados.Text = "Utilizadores configurados:";
        // 
        // dgvUtilizadores
        // 
        this.dgvUtilizadores.AllowUserToAddRows = false;
        this.dgvUtilizadores.AllowUserToDeleteRows = false;
        this.dgvUtilizadores.AllowUserToResizeColumns = false;
        this.dgvUtilizadores.AllowUserToResizeRows = false;
        this.dgvUtilizadores.BackgroundColor = System.Drawing.SystemColors.Control;
        this.dgvUtilizadores.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
        this.dgvUtilizadores.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
        this.cpfCnpj,
        this.chave,
        this.certificado,
        this.validade});
        this.dgvUtilizadores.Location = new System.Drawing.Point(6, 25);
        this.dgvUtilizadores.Name = "dgvUtilizadores";
        this.dgvUtilizadores.ReadOnly = true;
        this.dgvUtilizadores.RowHeadersVisible = false;
        this.dgvUtilizadores.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
        this.dgvUtilizadores.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
        this.dgvUtilizadores.Size = new System.Drawing.Size(538, 254);
        this.dgvUtilizadores.TabIndex = 1;
        // 
        // cpfCnpj
        // 
        this.cpfCnpj.Frozen = true;
        this.cpfCnpj.HeaderText = "CPF/CNPJ";
        this.cpfCnpj.Name = "cpfCnpj";
        this.cpfCnpj.ReadOnly = true;
        this.cpfCnpj.Width = 120;
        // 
        // chave
        // 
        this.chave.Frozen = true;
        this.chave.HeaderText = "Chave";
        this.chave.Name = "chave";
        this.chave.ReadOnly = true;
        // 
        // certificado
        // 
        this.certificado.Frozen = true;
        this.certificado.HeaderText = "Certificado";
        this.certificado.Name = "certificado";
        this.certificado.ReadOnly = true;
        this.certificado.Width = 200;
        // 
        // validade
        // 
        this.validade.Frozen = true;
        this.validade.HeaderText = "Validade";
        this.validade.Name = "validade";
        this.validade.ReadOnly = true;
        this.validade.Width = 140;
        // 
        // tbpServico
        // 
        this.tbpServico.Controls.Add(this.ckbRolarLogAutomaticamente);
        this.tbpServico.Controls.Add(this.btnUltimaMensagem);
        this.tbpServico.Controls.Add(this.btnProximaMensagem);
        this.tbpServico.Controls.Add(this.btnMensagemAnterior);
        this.tbpServico.Controls.Add(this.btnPrimeiraMensagem);
        this.tbpServico.Controls.Add(this.dgvLog);
        this.tbpServico.Location = new System.Drawing.Point(4, 26);
        this.tbpServico.Name = "tbpServico";
        this.tbpServico.Padding = new System.Windows.Forms.Padding(3);
        this.tbpServico.Size = new System.Drawing.Size(556, 323);
        this.tbpServico.TabIndex = 0;
        this.tbpServico.Text = "Serviço";
        this.tbpServico.UseVisualStyleBackColor = true;
        // 
        // ckbRolarLogAutomaticamente
        // 
        this.ckbRolarLogAutomaticamente.AutoSize = true;
        this.ckbRolarLogAutomaticamente.Checked = true;
        this.ckbRolarLogAutomaticamente.CheckState = System.Windows.Forms.CheckState.Checked;
        this.ckbRolarLogAutomaticamente.Location = new System.Drawing.Point(192, 300);
        this.ckbRolarLogAutomaticamente.Name = "ckbRolarLogAutomaticamente";
        this.ckbRolarLogAutomaticamente.Size = new System.Drawing.Size(194, 21);
        this.ckbRolarLogAutomaticamente.TabIndex = 8;
        this.ckbRolarLogAutomaticamente.Text = "Rolar Automaticamente";
        this.ckbRolarLogAutomaticamente.UseVisualStyleBackColor = true;
        // 
        // btnUltimaMensagem
        // 
        this.btnUltimaMensagem.Image = ((System.Drawing.Image)(resources.GetObject("btnUltimaMensagem.Image")));
        this.btnUltimaMensagem.Location = new System.Drawing.Point(141, 295);
        this.btnUltimaMensagem.Name = "btnUltimaMensagem";
        this.btnUltimaMensagem.Size = new System.Drawing.Size(37, 25);
        this.btnUltimaMensagem.TabIndex = 7;
        this.btnUltimaMensagem.UseVisualStyleBackColor = true;
        this.btnUltimaMensagem.Click += new System.EventHandler(this.btnUltimaMensagem_Click);
        // 
        // btnProximaMensagem
        // 
        this.btnProximaMensagem.Image = ((System.Drawing.Image)(resources.GetObject("btnProximaMensagem.Image")));
        this.btnProximaMensagem.Location = new System.Drawing.Point(98, 295);
        this.btnProximaMensagem.Name = "btnProximaMensagem";
        this.btnProximaMensagem.Size = new System.Drawing.Size(37, 25);
        this.btnProximaMensagem.TabIndex = 6;
        this.btnProximaMensagem.UseVisualStyleBackColor = true;
        this.btnProximaMensagem.Click += new System.EventHandler(this.btnProximaMensagem_Click);
        // 
        // btnMensagemAnterior
        // 
        this.btnMensagemAnterior.Image = ((System.Drawing.Image)(resources.GetObject("btnMensagemAnterior.Image")));
        this.btnMensagemAnterior.Location = new System.Drawing.Point(55, 295);
        this.btnMensagemAnterior.Name = "btnMensagemAnterior";
        this.btnMensagemAnterior.Size = new System.Drawing.Size(37, 25);
        this.btnMensagemAnterior.TabIndex = 5;
        this.btnMensagemAnterior.UseVisualStyleBackColor = true;
        this.btnMensagemAnterior.Click += new System.EventHandler(this.btnMensagemAnterior_Click);
        // 
        // btnPrimeiraMensagem
        // 
        this.btnPrimeiraMensagem.Image = ((System.Drawing.Image)(resources.GetObject("btnPrimeiraMensagem.Image")));
        this.btnPrimeiraMensagem.Location = new System.Drawing.Point(12, 295);
        this.btnPrimeiraMensagem.Name = "btnPrimeiraMensagem";
        this.btnPrimeiraMensagem.Size = new System.Drawing.Size(37, 25);
        this.btnPrimeiraMensagem.TabIndex = 4;
        this.btnPrimeiraMensagem.UseVisualStyleBackColor = true;
        this.btnPrimeiraMensagem.Click += new System.EventHandler(this.btnPrimeiraMensagem_Click);
        // 
        // dgvLog
        // 
        this.dgvLog.AllowUserToAddRows = false;
        this.dgvLog.AllowUserToDeleteRows = false;
        this.dgvLog.AllowUserToResizeColumns = false;
        this.dgvLog.AllowUserToResizeRows = false;
        this.dgvLog.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells;
        this.dgvLog.BackgroundColor = System.Drawing.SystemColors.Control;
        this.dgvLog.ColumnHeadersHeight = 22;
        this.dgvLog.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
        this.dgvLog.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
        this.hora,
        this.mensagem});
        this.dgvLog.Location = new System.Drawing.Point(12, 15);
        this.dgvLog.MultiSelect = false;
        this.dgvLog.Name = "dgvLog";
        this.dgvLog.ReadOnly = true;
        this.dgvLog.RowHeadersVisible = false;
        this.dgvLog.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing;
        dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
        dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
        this.dgvLog.RowsDefaultCellStyle = dataGridViewCellStyle1;
        this.dgvLog.RowTemplate.DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
        this.dgvLog.RowTemplate.DefaultCellStyle.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
        this.dgvLog.ScrollBars = System.Windows.Forms.ScrollBars.None;
        this.dgvLog.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
        this.dgvLog.Size = new System.Drawing.Size(531, 274);
        this.dgvLog.TabIndex = 1;
        // 
        // hora
        // 
        this.hora.Frozen = true;
        this.hora.HeaderText = "Hora";
        this.hora.Name = "hora";
        this.hora.ReadOnly = true;
        this.hora.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
        this.hora.Width = 75;
        // 
        // mensagem
        // 
        dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
        this.mensagem.DefaultCellStyle = dataGridViewCellStyle2;
        this.mensagem.Frozen = true;
        this.mensagem.HeaderText = "Mensagem";
        this.mensagem.Name = "mensagem";
        this.mensagem.ReadOnly = true;
        this.mensagem.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
        this.mensagem.Width = 543;
        // 
        // tabControl1
        // 
        this.tabControl1.Controls.Add(this.tbpServico);
        this.tabControl1.Controls.Add(this.tbpUtilizadores);
        this.tabControl1.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
        this.tabControl1.Location = new System.Drawing.Point(8, 12);
        this.tabControl1.Name = "tabControl1";
        this.tabControl1.SelectedIndex = 0;
        this.tabControl1.Size = new System.Drawing.Size(564, 353);
        this.tabControl1.TabIndex = 0;
        // 
        // Integrador
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(9F, 17F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.ClientSize = new System.Drawing.Size(584, 412);
        this.Controls.Add(this.label2);
        this.Controls.Add(this.tabControl1);
        this.Controls.Add(this.btnIniciarPararServico);
        this.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
        this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
        this.MaximizeBox = false;
        this.Name = "Integrador";
        this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
        this.Text = "Integrador de Certificado";
        this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Integrador_FormClosing);
        this.Load += new System.EventHandler(this.Integrador_Load);
        this.tbpUtilizadores.ResumeLayout(false);
        this.tbpUtilizadores.PerformLayout();
        ((System.ComponentModel.ISupportInitialize)(this.dgvUtilizadores)).EndInit();
        this.tbpServico.ResumeLayout(false);
        this.tbpServico.PerformLayout();
        ((System.ComponentModel.ISupportInitialize)(this.dgvLog)).EndInit();
        this.tabControl1.ResumeLayout(false);
        this.ResumeLayout(false);
        this.PerformLayout();
    }

    private System.Windows.Forms.Label label2;
    private System.Windows.Forms.Button btnIniciarPararServico;
    private System.Windows.Forms.TabPage tbpUtilizadores;
    private System.Windows.Forms.Button btnAdicionar;
    private System.Windows.Forms.Button btnRemover;
    private System.Windows.Forms.Label lblUtilizadoresConfigurados;
    private System.Windows.Forms.DataGridView dgvUtilizadores;
    private System.Windows.Forms.DataGridViewTextBoxColumn cpfCnpj;
    private System.Windows.Forms.DataGridViewTextBoxColumn chave;
    private System.Windows.Forms.DataGridViewTextBoxColumn certificado;
    private System.Windows.Forms.DataGridViewTextBoxColumn validade;
    private System.Windows.Forms.TabPage tbpServico;
    private System.Windows.Forms.CheckBox ckbRolarLogAutomaticamente;
    private System.Windows.Forms.Button btnUltimaMensagem;
    private System.Windows.Forms.Button btnProximaMensagem;
    private System.Windows.Forms.Button btnMensagemAnterior;
    private System.Windows.Forms.Button btnPrimeiraMensagem;
    private System.Windows.Forms.DataGridView dgvLog;
    private System.Windows.Forms.DataGridViewTextBoxColumn hora;
    private System.Windows.Forms.DataGridViewTextBoxColumn mensagem;
    private System.Windows.Forms.TabControl tabControl1;
}
