using System;
using System.Security.Cryptography.X509Certificates;
using System.Xml;
using Galdador.CertificadoToken;

// Assina um arquivo XML com o certificado de um PFX e escreve o XML assinado.
// Uso: mono GaldadorCertificadoToken.Example.exe ARQUIVO.xml CERTIFICADO.pfx SENHA
class Program
{
    static int Main(string[] args)
    {
        if (args.Length != 3)
        {
            Console.Error.WriteLine("Uso: GaldadorCertificadoToken.Example.exe ARQUIVO.xml CERTIFICADO.pfx SENHA");
            return 2;
        }
        XmlDocument doc = new XmlDocument { PreserveWhitespace = true };
        doc.Load(args[0]);
        CertificadoToken.SignXml(doc, new X509Certificate2(args[1], args[2]));
        Console.WriteLine(doc.OuterXml);
        return 0;
    }
}
