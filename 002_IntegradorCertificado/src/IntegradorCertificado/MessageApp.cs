/*
 * Static helpers that show a modal Windows Forms box with one OK button, titled "OK" with an
 * asterisk icon or "Aviso" with a warning icon.
 */
using System.Windows.Forms;

namespace IntegradorCertificado
{
    public class MessageApp
    {
        public static void ShowMessageOk(string text)
        {
            ShowMessage(text, "OK", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
        }

        public static void ShowMessageAlert(string text)
        {
            ShowMessage(text, "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }

        /// <summary>
        /// Both public helpers route through here, and the dialog result is discarded.
        /// </summary>
        static void ShowMessage(string texto, string titulo, MessageBoxButtons messageBoxButtons, MessageBoxIcon icon)
        {
            MessageBox.Show(texto, titulo, messageBoxButtons, icon);
        }
    }
}
