using System.IO ;
using System.Text ;
using System ;
using System.Xml ;
using System.Security.Cryptography.Xml ;
using System.Xml.Serialization ;
using System.Security.Cryptography ;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates ;
namespace Galdador.CertificadoToken
{

  public class CertificadoToken
  {
    private byte[] SignCertificate(string text)
    {
      RSACryptoServiceProvider prov = null;
      X509Store store = new X509Store(StoreName.My, StoreLocation.CurrentUser);
      store.Open(OpenFlags.ReadOnly);

      // Every matching certificate overwrites prov, so when several match, the last one in store
      // order is used.
      foreach (X509Certificate2 cert in store.Certificates)
      {
        //Only consider certificates with the correct subject
        if (cert.Subject.Contains("CN=EXAMPLECORP\\signer"))
        {
          prov = (RSACryptoServiceProvider)cert.PrivateKey;
        }
      }

      if (prov == null)
        throw new Exception("Valid certificate was not found");

      SHA1Managed sha1 = new SHA1Managed();
      UnicodeEncoding encoding = new UnicodeEncoding();
      // Text is hashed as UTF-16, so VerifyCommand must encode with the same encoding for the
      // hashes to match.
      byte[] data = encoding.GetBytes(text);
      byte[] hash = sha1.ComputeHash(data);

      return prov.SignHash(hash, CryptoConfig.MapNameToOID("SHA1"));
    }

    private bool VerifyCommand(string text, byte[] signature, string certPath)
    {
      X509Certificate2 cert = new X509Certificate2(certPath);

      //Get its associated CSP and public key
      RSACryptoServiceProvider key = (RSACryptoServiceProvider)cert.PublicKey.Key;
      SHA1Managed sha1 = new SHA1Managed();
      UnicodeEncoding encoding = new UnicodeEncoding();

      byte[] data = encoding.GetBytes(text);
      byte[] hash = sha1.ComputeHash(data);

      return key.VerifyHash(hash, CryptoConfig.MapNameToOID("SHA1"), signature);
    }

    public static void escreveLog(string texto)
    {
      // The file is opened in append mode, so each call adds one line rather than replacing the
      // log.
      StreamWriter arqWrite = new StreamWriter(@"c:\teste.txt", true);
      arqWrite.WriteLine(texto);
      arqWrite.Close();

    }

    /// <summary>
    /// Assinatura XML
    /// </summary>
    /// <param name="Doc">Documento XML que será assinado</param>
    /// <param name="cert">Certificado do assinante</param>
    public static void SignXml(XmlDocument Doc, X509Certificate2 cert)
    {
      if (Doc == null)
        throw new ArgumentException("Documento não deve ser nulo.");

      if (cert == null)
        throw new ArgumentException("Certificado não deve ser nulo.");

      SignedXml signedXml = GetCertSignature(cert, Doc);

      // Append the element to the XML document.
      XmlElement sig = signedXml.GetXml();
      // The signature element belongs to another document, so it must be imported before it can be
      // appended under the root.
      Doc.DocumentElement.AppendChild(Doc.ImportNode(sig, true));
    }

    /// <summary>
    /// Assinatura de pacote P7
    /// </summary>
    /// <param name="data">Data to sign.</param>
    /// <param name="signingCert">Certificate to sign with.</param>
    public static byte[] SignP7(byte[] data, X509Certificate2 signingCert)
    {
      //Get a ContentInfo object based on the data to sign.
      ContentInfo contentInfo = new ContentInfo(data);
      SignedCms signedCms = new SignedCms(contentInfo);

      //Sign the CMS/PKCS #7 message.
      CmsSigner signer = new CmsSigner(signingCert);
      // Only the signer's own certificate is embedded; a verifier needs the rest of the chain from
      // elsewhere.
      signer.IncludeOption = X509IncludeOption.EndCertOnly;

      // Passing false makes the signer computation fail rather than prompt if the key cannot be
      // used silently.
      signedCms.ComputeSignature(signer, false);

      //Encode the CMS/PKCS #7 message.
      return signedCms.Encode();
    }

    public static byte[] SignedEncryptP7S(byte[] data, X509Certificate2 encryptingCert)
    {
      ContentInfo contentInfo = new ContentInfo(data);
      // The content is encrypted for the recipient only, not signed.
      EnvelopedCms envelopedCms = new EnvelopedCms(contentInfo);

      CmsRecipient recipient = new CmsRecipient(encryptingCert);

      envelopedCms.Encrypt(recipient);
      return envelopedCms.Encode();
    }
    /// <summary>
    /// Gera assinatura tipo Enveloped
    /// </summary>
    /// <param name="cert">Certificate to sign with</param>
    /// <param name="xmlDoc">Document to be signed</param>
    /// <returns></returns>
    private static SignedXml GetCertSignature(X509Certificate2 cert, XmlDocument xmlDoc)
    {
      // Whitespace must be preserved before the SignedXml is built, since reformatting the
      // document after signing changes the canonical bytes and breaks verification.
      xmlDoc.PreserveWhitespace = true;

      // Create a signed XML.
      SignedXml signedXml = new SignedXml(xmlDoc);

      KeyInfo keyInfo = new KeyInfo();
      keyInfo.AddClause(new KeyInfoX509Data(cert));

      signedXml.KeyInfo = keyInfo;

      // Canonicalization with comments means XML comments in the document are part of what gets
      // signed, so editing a comment invalidates the signature.
      signedXml.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigC14NWithCommentsTransformUrl;
      // Get the private key of the certificate.
      RSACryptoServiceProvider key = (RSACryptoServiceProvider)cert.PrivateKey;

      signedXml.SigningKey = key;

      // Create a reference to be signed.
      Reference reference = new Reference();
      // An empty Uri references the whole document, so the signature covers the root element and
      // everything in it.
      reference.Uri = "";

      // Add an enveloped transformation to the reference.
      XmlDsigEnvelopedSignatureTransform env = new XmlDsigEnvelopedSignatureTransform();
      // The enveloped transform excludes the Signature element itself from the digest, which is
      // what lets SignXml append it inside the signed document.
      reference.AddTransform(env);
      // Add the reference to the SignedXml object.
      signedXml.AddReference(reference);

      // Compute the signature.
      signedXml.ComputeSignature();

      return signedXml;
    }

    /// <summary>
    ///     This routine is responsible for opening certificates from
    ///     the current user's My store and letting the user choose
    ///     the signing certificate
    /// </summary>
    public static X509Certificate2 AddSigner()
    {
      X509Store stStore = new X509Store(StoreName.My, StoreLocation.CurrentUser);
      stStore.Open(OpenFlags.ReadOnly);
      X509Certificate2Collection collection = X509Certificate2UI.SelectFromCollection(
      stStore.Certificates, "Assinador",
      "Selecione o certificado para a assinatura", X509SelectionFlag.SingleSelection
      );

      stStore.Close();
      // Cancelling the dialog yields an empty collection, so callers must handle a null result.
      if (collection.Count == 1)
        return collection[0];
      else
        return null;
    }
  }
}
