''' <summary>
''' Puts the test certificate (without its key) into the user's store and removes it after each test.
''' The dialog tests need a display (Xvfb).
''' </summary>
Public Class CertificadoNaLojaTests
    Implements IDisposable

    ''' <summary>
    ''' Same instance that ClientWSTests loads from teste.pfx, so Remove in Dispose takes out
    ''' exactly what the constructor added.
    ''' </summary>
    Private ReadOnly cert As X509Certificate2 = ClientWSTests.Cert

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the certificate is in the store before every
    ''' test and leaves it after.
    ''' </summary>
    Public Sub New()
        MudarLoja(Sub(loja) loja.Add(cert))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        MudarLoja(Sub(loja) loja.Remove(cert))
    End Sub

    ''' <summary>
    ''' Opens the current user's personal store for writing and applies acao; both the constructor
    ''' and Dispose go through here.
    ''' </summary>
    Private Shared Sub MudarLoja(ByVal acao As Action(Of X509Store))
        Dim loja As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        loja.Open(OpenFlags.ReadWrite)
        acao(loja)
        loja.Close()
    End Sub

    <Fact>
    Public Sub SelectCertBySerial_AchaPeloSerialEMantemOAnteriorSemAchar()
        Dim cliente As New ClientWS
        ' The test expects a lower-cased serial to match, so the comparison must ignore case.
        Assert.True(cliente.SelectCertBySerial(cert.SerialNumber.ToLower()))
        Assert.Equal(cert.Thumbprint, cliente.cert.Thumbprint)

        ' An unknown serial still returns True and keeps the earlier certificate; only a fresh
        ' client with nothing selected returns False.
        Assert.True(cliente.SelectCertBySerial("0102030405"))
        Assert.Equal(cert.Thumbprint, cliente.cert.Thumbprint)
        Assert.False(New ClientWS().SelectCertBySerial("0102030405"))
    End Sub

    <Fact>
    Public Sub BySerialNumber_AchaPeloSerial()
        Dim seletor As New CertificateSelector
        Assert.True(seletor.BySerialNumber(cert.SerialNumber))
        Assert.Equal(cert.SerialNumber, seletor.GetSerialNumber())
        ' Unlike ClientWS.SelectCertBySerial above, the selector returns False for an unknown
        ' serial.
        Assert.False(seletor.BySerialNumber("0102030405"))
    End Sub

    ''' <summary>
    ''' The store holds the test certificate, without an alternative name, and one whose alternative
    ''' name has only an e-mail address (and an Authority Key Identifier, which Mono gives no friendly name).
    ''' </summary>
    <Fact>
    Public Sub ByDocument_SemCertificadoDoDocumento_DevolveFalseEEsqueceOAnterior()
        ' Try/Finally removes this extra certificate even when an assertion fails, so later tests
        ' see only the test certificate.
        Dim outro As New X509Certificate2("outro.cer")
        MudarLoja(Sub(loja) loja.Add(outro))
        Try
            Dim seletor As New CertificateSelector
            Assert.True(seletor.BySerialNumber(cert.SerialNumber))

            ' A miss here also clears the certificate found by BySerialNumber, so GetCertificate
            ' gives Nothing.
            Assert.False(seletor.ByDocument("12345678901"))
            Assert.Null(seletor.GetCertificate())
        Finally
            MudarLoja(Sub(loja) loja.Remove(outro))
        End Try
    End Sub

    <Fact>
    Public Sub WithUI_OLD_MostraOCertificadoEOkODevolve()
        ' Filled by the timer callback, which runs inside WithUI_OLD's modal loop, before the
        ' asserts below read it.
        Dim linha As DataGridViewRow = Nothing
        AoAbrir(Sub(janela)
                    Dim grade = CType(janela.Controls("DgCerts"), DataGridView)
                    ' Column 0 shows the name; column 1, checked below, joins name and document
                    ' number with a colon, as in Teste AlnoRa:12345678901.
                    linha = grade.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells(0).Value) = "Teste AlnoRa")
                    grade.ClearSelection()
                    linha.Selected = True
                    CType(janela.Controls("BtnOk"), Button).PerformClick()
                End Sub)
        Dim seletor As New CertificateSelector

        Assert.True(seletor.WithUI_OLD())
        Assert.Equal("Teste AlnoRa:12345678901", linha.Cells(1).Value)
        Assert.Equal(cert.Thumbprint, seletor.GetCertificate().Thumbprint)
    End Sub

    <Fact>
    Public Sub WithUI_OLD_ComCancelar_DevolveFalse()
        ' Cancel closes the dialog with no choice, so WithUI_OLD returns False.
        AoAbrir(Sub(janela) CType(janela.Controls("BtnCancel"), Button).PerformClick())
        Assert.False(New CertificateSelector().WithUI_OLD())
    End Sub

    <Fact>
    Public Sub SelectCert_ComOk_GuardaOCertificadoEscolhido()
        Dim titulo As String = Nothing
        AoAbrir(Sub(janela)
                    titulo = janela.Text
                    Dim lista = janela.Controls.OfType(Of ListView)().First()
                    ' Each item keeps its certificate in Tag, so the row is picked by thumbprint,
                    ' not by displayed text.
                    lista.Items.Cast(Of ListViewItem)().First(Function(i) CType(i.Tag, X509Certificate2).Thumbprint = cert.Thumbprint).Selected = True
                    janela.AcceptButton.PerformClick()
                End Sub)
        Dim cliente As New ClientWS

        Assert.True(cliente.SelectCert())
        Assert.Equal("Certificado Digital", titulo)
        Assert.Equal(cert.Thumbprint, cliente.cert.Thumbprint)
    End Sub

    ''' <summary>
    ''' Runs acao on the first window that opens, inside the dialog's own message loop.
    ''' </summary>
    Private Shared Sub AoAbrir(ByVal acao As Action(Of Form))
        ' A WinForms timer ticks on the UI thread, so ShowDialog's modal loop keeps it running. It
        ' ticks every 200 ms until a form is open, and stopping it before acao keeps it from
        ' firing again while acao clicks.
        Dim relogio As New Timer With {.Interval = 200}
        AddHandler relogio.Tick, Sub()
                                     Dim janela = Application.OpenForms.Cast(Of Form)().FirstOrDefault()
                                     If janela Is Nothing Then Return
                                     relogio.Stop()
                                     acao(janela)
                                 End Sub
        relogio.Start()
    End Sub
End Class
