/*
 * Exercises CertificadoToken through its public statics. XML signatures are checked with
 * SignedXml, CMS output is checked with SignedCms and EnvelopedCms, log lines are read back from
 * the file, and the certificate dialog is cancelled by a timer.
 */
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Windows.Forms;
using System.Xml;
using Galdador.CertificadoToken;
using Xunit;

public class CertificadoTokenTests
{
    /// <summary>
    /// Loaded from the working directory; it serves both as the signer and as the recipient whose
    /// private key decrypts.
    /// </summary>
    private static readonly X509Certificate2 Cert = new X509Certificate2("teste.pfx", "teste");
    private static readonly byte[] Dados = { 1, 2, 3, 4, 5 };

    [Fact]
    public void SignXml_AcrescentaAssinaturaQueVerifica()
    {
        XmlDocument doc = new XmlDocument();
        doc.LoadXml("<Paciente><Nome>Maria</Nome></Paciente>");

        CertificadoToken.SignXml(doc, Cert);

        SignedXml signed = new SignedXml(doc);
        signed.LoadXml((XmlElement)doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)[0]);
        // The second argument true checks only the signature, not the certificate chain.
        Assert.True(signed.CheckSignature(Cert, true));
    }

    [Fact]
    public void SignXml_SemDocumentoOuCertificado_DaArgumentException()
    {
        XmlDocument doc = new XmlDocument();
        doc.LoadXml("<a/>");
        Assert.Throws<ArgumentException>(() => CertificadoToken.SignXml(null, Cert));
        Assert.Throws<ArgumentException>(() => CertificadoToken.SignXml(doc, null));
    }

    [Fact]
    public void SignP7_GeraSignedCmsComOsDadosQueVerifica()
    {
        SignedCms cms = new SignedCms();
        cms.Decode(CertificadoToken.SignP7(Dados, Cert));

        Assert.Equal(Dados, cms.ContentInfo.Content);
        // Also checks the signature only; it throws if the signature does not verify.
        cms.CheckSignature(true);
        Assert.Equal(Cert.Thumbprint, cms.SignerInfos[0].Certificate.Thumbprint);
    }

    [Fact]
    public void SignedEncryptP7S_DecifraComAChaveDoDestinatario()
    {
        EnvelopedCms cms = new EnvelopedCms();
        cms.Decode(CertificadoToken.SignedEncryptP7S(Dados, Cert));
        // Content that differs from the input shows it was encrypted.
        Assert.NotEqual(Dados, cms.ContentInfo.Content);

        cms.Decrypt(new X509Certificate2Collection(Cert));
        Assert.Equal(Dados, cms.ContentInfo.Content);
    }

    [Fact]
    public void EscreveLog_AcrescentaUmaLinhaPorChamada()
    {
        string arquivo = @"c:\teste.txt";
        // Counts existing lines so the check holds when the log already exists.
        int antes = File.Exists(arquivo) ? File.ReadAllLines(arquivo).Length : 0;

        CertificadoToken.escreveLog("primeira");
        CertificadoToken.escreveLog("segunda");

        string[] linhas = File.ReadAllLines(arquivo);
        Assert.Equal(antes + 2, linhas.Length);
        Assert.Equal(new[] { "primeira", "segunda" }, linhas.Skip(antes));
    }

    [Fact]
    public void AddSigner_ComCancelar_DevolveNull()
    {
        string titulo = null;
        // This Windows Forms timer ticks only while a message loop runs, which AddSigner's modal
        // dialog supplies. Every 200 ms it looks for an open form, stops itself, records the title
        // and presses Cancel.
        Timer timer = new Timer { Interval = 200 };
        timer.Tick += (s, e) =>
        {
            Form dialogo = Application.OpenForms.Cast<Form>().FirstOrDefault();
            if (dialogo == null) return;
            timer.Stop();
            titulo = dialogo.Text;
            dialogo.CancelButton.PerformClick();
        };
        timer.Start();

        Assert.Null(CertificadoToken.AddSigner());
        Assert.Equal("Assinador", titulo);
    }
}
