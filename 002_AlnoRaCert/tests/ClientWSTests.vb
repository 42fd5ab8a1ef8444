Imports System.Security.Cryptography.Xml

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test parallelism is off for the whole assembly, so tests that change the user store or open
''' dialogs never overlap.
''' </summary>
Public Class ClientWSTests
    ''' <summary>
    ''' Loaded once with its private key, which signed compaction needs; CertificadoNaLojaTests
    ''' reuses this instance.
    ''' </summary>
    Friend Shared ReadOnly Cert As New X509Certificate2("teste.pfx", "teste")
    Private ReadOnly cliente As New ClientWS

    <Fact>
    Public Sub CompactaEDescompacta_SemAssinatura_VoltaAoTexto()
        Dim texto As String = "<Paciente><Nome>José da Conceição</Nome></Paciente>"
        ' With signing off, the round trip must give back the exact text, accents included.
        Assert.Equal(texto, cliente.DescompactaMsgGaldador(cliente.CompactaMsgGaldador(texto, False)))
    End Sub

    <Fact>
    Public Sub CompactaMsgGaldador_Assinada_TemAssinaturaValidaSemDeclaracao()
        cliente.cert = Cert
        ' The test expects the XML declaration to be dropped and the Signature appended as the
        ' root's last child.
        Dim xml As String = cliente.DescompactaMsgGaldador(cliente.CompactaMsgGaldador("<?xml version=""1.0"" encoding=""utf-8""?><Paciente><Nome>José</Nome></Paciente>", True))

        Assert.StartsWith("<Paciente><Nome>José</Nome><Signature", xml)
        ' PreserveWhitespace keeps the text exactly as signed, so CheckSignature canonicalizes the
        ' same content.
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        doc.LoadXml(xml)
        Dim assinatura As New SignedXml(doc)
        assinatura.LoadXml(CType(doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0), XmlElement))
        ' With verifySignatureOnly True, only the certificate's key is checked, not its chain.
        Assert.True(assinatura.CheckSignature(Cert, True))
    End Sub

    <Fact>
    Public Sub CompactaEDescompacta_ComEntradaInvalida_DevolvemVazio()
        cliente.cert = Cert
        ' An unclosed root and non-base64 text both give an empty string instead of an exception.
        Assert.Equal("", cliente.CompactaMsgGaldador("<?xml version=""1.0""?><Paciente>", True))
        Assert.Equal("", cliente.DescompactaMsgGaldador("não é base64"))
    End Sub

    <Fact>
    Public Sub ConversoesDeTexto()
        Assert.Equal("Coracao Sao Joao ê", cliente.RemoveAcentos("Coração São João ê"))
        ' GetByteArray gives base64 of the UTF-8 bytes: ã is C3 A3, which encodes to w6M=.
        Assert.Equal("w6M=", cliente.GetByteArray("ã"))
        Assert.Equal("&lt;a href=&quot;x&quot;&gt;", cliente.Encode("<a href=""x"">"))
        Assert.Equal("<a href=""x"">", cliente.Decode("&lt;a href=&quot;x&quot;&gt;"))
    End Sub

    <Fact>
    Public Sub GetFaultString_DevolveAFaultstringOuAEntrada()
        Dim falha As String = "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><soap:Fault><faultcode>soap:Server</faultcode><faultstring>Paciente inválido</faultstring></soap:Fault></soap:Body></soap:Envelope>"
        Assert.Equal("Paciente inválido", cliente.GetFaultString(falha))
        Assert.Equal("não é XML", cliente.GetFaultString("não é XML"))
        Assert.Equal("<a><b>1</b></a>", cliente.GetFaultString("<a><b>1</b></a>"))
    End Sub

    <Fact>
    Public Sub AcceptAllCertificatePolicy_AceitaSoSemProblema()
        Dim politica As New AcceptAllCertificatePolicy
        Assert.True(politica.CheckValidationResult(Nothing, Nothing, Nothing, 0))
        ' Any nonzero problem code, here a negative one, is rejected.
        Assert.False(politica.CheckValidationResult(Nothing, Nothing, Nothing, -2146762495))
    End Sub
End Class
