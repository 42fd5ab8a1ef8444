' Stand-in for Windows' certificate selection dialog (X509Certificate2UI throws NotImplementedException
' on Mono), with only the member called. The build compiles it into the library only off Windows.
Namespace Global.System.Security.Cryptography.X509Certificates

    Friend NotInheritable Class X509Certificate2UI

        ''' <summary>
        ''' Shows the certificates and returns the chosen one on OK, none on Cancel or close.
        ''' </summary>
        Public Shared Function SelectFromCollection(ByVal certificates As X509Certificate2Collection, ByVal title As String,
                                                    ByVal message As String, ByVal selectionFlag As X509SelectionFlag) As X509Certificate2Collection
            ' selectionFlag is ignored because MultiSelect is always False, so at most one
            ' certificate comes back; the Windows dialog allows several with MultiSelection.
            Dim lista As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
            lista.Columns.Add("Emitido para", 220)
            lista.Columns.Add("Emitido por", 220)
            lista.Columns.Add("Válido de", 80)
            lista.Columns.Add("Válido até", 80)
            For Each cert As X509Certificate2 In certificates
                lista.Items.Add(New ListViewItem(New String() {cert.Subject, cert.Issuer, cert.NotBefore.ToShortDateString(), cert.NotAfter.ToShortDateString()}) With {.Tag = cert})
            Next
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Right}
            Dim cancelar As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Right}
            Dim botoes As New Panel With {.Dock = DockStyle.Bottom, .Height = 28}
            botoes.Controls.Add(cancelar)
            botoes.Controls.Add(ok)
            Dim escolhidos As New X509Certificate2Collection
            Using dialogo As New Form With {.Text = title, .Width = 640, .Height = 320, .AcceptButton = ok, .CancelButton = cancelar}
                dialogo.Controls.Add(lista)
                dialogo.Controls.Add(New Label With {.Text = message, .Dock = DockStyle.Top})
                dialogo.Controls.Add(botoes)
                If dialogo.ShowDialog() = DialogResult.OK Then
                    For Each item As ListViewItem In lista.SelectedItems
                        escolhidos.Add(CType(item.Tag, X509Certificate2))
                    Next
                End If
            End Using
            Return escolhidos
        End Function
    End Class
End Namespace
