// Stand-in do diálogo de seleção de certificado do Windows (X509Certificate2UI de System.Security.dll),
// que o Mono não implementa. Compilado no programa WinForms só fora do Windows.
using System.Windows.Forms;

namespace System.Security.Cryptography.X509Certificates
{
    public enum X509SelectionFlag { SingleSelection = 0, MultiSelection = 1 }

    public static class X509Certificate2UI
    {
        /// <summary>Mostra os certificados (nome simples e validade) e devolve os escolhidos; vazio se cancelar.</summary>
        public static X509Certificate2Collection SelectFromCollection(X509Certificate2Collection certificates, string title, string message, X509SelectionFlag selectionFlag)
        {
            var escolhidos = new X509Certificate2Collection();
            using (var janela = new Form
            {
                Text = title, Width = 520, Height = 340, StartPosition = FormStartPosition.CenterScreen,
                FormBorderStyle = FormBorderStyle.FixedDialog, MinimizeBox = false, MaximizeBox = false, ShowInTaskbar = false,
            })
            {
                var rotulo = new Label { Text = message, Dock = DockStyle.Top, Height = 36, Padding = new Padding(6) };
                var lista = new ListView
                {
                    View = View.Details, FullRowSelect = true, HideSelection = false, Dock = DockStyle.Fill,
                    MultiSelect = selectionFlag == X509SelectionFlag.MultiSelection,
                };
                // The stub lists only each certificate's simple name and expiry date, whereas the
                // Windows dialog also shows the issuer and further columns such as intended
                // purposes and friendly name.
                lista.Columns.Add("Emitido para", 350);
                lista.Columns.Add("Válido até", 120);
                foreach (var c in certificates)
                    lista.Items.Add(new ListViewItem(new[] { c.GetNameInfo(X509NameType.SimpleName, false), c.NotAfter.ToString("dd/MM/yyyy") }) { Tag = c });
                var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
                var cancelar = new Button { Text = "Cancelar", DialogResult = DialogResult.Cancel };
                var botoes = new FlowLayoutPanel { Dock = DockStyle.Bottom, Height = 38, FlowDirection = FlowDirection.RightToLeft };
                botoes.Controls.AddRange(new Control[] { cancelar, ok });
                lista.DoubleClick += (s, e) => janela.DialogResult = DialogResult.OK;
                janela.Controls.AddRange(new Control[] { lista, botoes, rotulo });
                janela.AcceptButton = ok;
                janela.CancelButton = cancelar;
                if (janela.ShowDialog() == DialogResult.OK)
                    foreach (ListViewItem item in lista.SelectedItems) escolhidos.Add((X509Certificate2)item.Tag);
            }
            return escolhidos;
        }
    }
}
