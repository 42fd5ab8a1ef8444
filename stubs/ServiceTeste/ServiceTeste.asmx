<%@ WebService Language="C#" Class="ServiceTeste" %>
// Stand-in for the test web service that the WSTeste proxy of AlnoRaCert calls (SOAP 1.1,
// namespace http://tempuri.org/): ManterPaciente answers with a Resposta made from the Paciente.
using System.Web.Services;

[WebService(Namespace = "http://tempuri.org/")]
public class ServiceTeste : WebService
{
    [WebMethod]
    public Resposta ManterPaciente(Paciente objPaciente)
    {
        return new Resposta { Mensagem = "Paciente " + objPaciente.Nome + " mantido." };
    }
}

public class Paciente
{
    public string Nome;
}

public class Resposta
{
    public string Mensagem;
}
