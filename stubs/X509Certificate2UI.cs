// Stand-in for Windows' certificate selection dialog (X509Certificate2UI throws NotImplementedException
// on Mono), with only the member called. The build compiles it into the library only off Windows.
using System.Windows.Forms;

namespace System.Security.Cryptography.X509Certificates
{
    internal static class X509Certificate2UI
    {
        /// <summary>
        /// Shows the certificates and returns the chosen one on OK, none on Cancel or close.
        /// </summary>
        public static X509Certificate2Collection SelectFromCollection(X509Certificate2Collection certificates, string title, string message, X509SelectionFlag selectionFlag)
        {
            ListView lista = new ListView { Dock = DockStyle.Fill, View = View.Details, FullRowSelect = true, MultiSelect = false, HideSelection = false };
            lista.Columns.Add("Emitido para", 220);
            lista.Columns.Add("Emitido por", 220);
            lista.Columns.Add("Válido de", 80);
            lista.Columns.Add("Válido até", 80);
            foreach (X509Certificate2 cert in certificates)
                lista.Items.Add(new ListViewItem(new[] { cert.Subject, cert.Issuer, cert.NotBefore.ToShortDateString(), cert.NotAfter.ToShortDateString() }) { Tag = cert });
            Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Right };
            Button cancelar = new Button { Text = "Cancelar", DialogResult = DialogResult.Cancel, Dock = DockStyle.Right };
            Panel botoes = new Panel { Dock = DockStyle.Bottom, Height = 28 };
            botoes.Controls.Add(cancelar);
            botoes.Controls.Add(ok);
            Form dialogo = new Form { Text = title, Width = 640, Height = 320, AcceptButton = ok, CancelButton = cancelar };
            dialogo.Controls.Add(lista);
            dialogo.Controls.Add(new Label { Text = message, Dock = DockStyle.Top });
            dialogo.Controls.Add(botoes);
            X509Certificate2Collection escolhidos = new X509Certificate2Collection();
            using (dialogo)
                if (dialogo.ShowDialog() == DialogResult.OK)
                    foreach (ListViewItem item in lista.SelectedItems)
                        escolhidos.Add((X509Certificate2)item.Tag);
            return escolhidos;
        }
    }
}
