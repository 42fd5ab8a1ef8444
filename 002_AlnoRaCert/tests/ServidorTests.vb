Imports System.Net.Sockets
Imports AlnoRa.Cert.WSTeste

''' <summary>
''' ClientWS against a listener on loopback that answers from what it received, and ServiceTeste
''' against the test service stand-in (stubs/ServiceTeste, served on localhost:4631).
''' </summary>
Public Class ServidorTests
    ''' <summary>
    ''' Sent by the ProcessaXML tests; the echo test expects the server to get exactly this text.
    ''' </summary>
    Private Const Envelope As String = "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><ManterPaciente xmlns=""http://tempuri.org/""><objPaciente><Nome>Maria</Nome></objPaciente></ManterPaciente></soap:Body></soap:Envelope>"

    <Fact>
    Public Sub ProcessaXML_EnviaCabecalhosEDevolveOCorpo()
        ' The responder wraps whatever it received, so the reply shows exactly what ClientWS sent.
        Using servidor As New Servidor(200, Function(corpo) "<eco>" & corpo & "</eco>")
            Dim cliente As New ClientWS With {.strURL = servidor.Url}
            cliente.addHeader("X-Token", "abc")

            Assert.Equal("<eco>" & Envelope & "</eco>", cliente.ProcessaXML(Envelope, "ManterPaciente"))
            Assert.Equal(200, cliente.statusResp)
            ' SOAPAction is the tempuri.org namespace followed by the method name passed to
            ' ProcessaXML.
            Assert.Equal("http://tempuri.org/ManterPaciente", servidor.Cabecalhos("SOAPAction"))
            ' This is the content type sent when strContentType is not set; the second server
            ' checks that setting it replaces this value.
            Assert.Equal("text/xml; charset=utf-8", servidor.Cabecalhos("Content-Type"))
            Assert.Equal("abc", servidor.Cabecalhos("X-Token"))
        End Using
        Using servidor As New Servidor(200, Function(corpo) corpo)
            Dim cliente As New ClientWS With {.strURL = servidor.Url, .strContentType = "application/soap+xml; charset=utf-8"}
            cliente.ProcessaXML(Envelope, "ManterPaciente")
            Assert.Equal("application/soap+xml; charset=utf-8", servidor.Cabecalhos("Content-Type"))
        End Using
    End Sub

    <Fact>
    Public Sub ProcessaXML_ComFalhaSoap_DevolveFalhaComOCorpo()
        Dim fault As String = "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><soap:Fault><faultcode>soap:Client</faultcode><faultstring>Paciente sem nome</faultstring></soap:Fault></soap:Body></soap:Envelope>"
        ' Status 500 with a SOAP fault body: ProcessaXML is expected to return the body wrapped in
        ' Falha/Erro instead of throwing.
        Using servidor As New Servidor(500, Function(corpo) fault)
            Dim cliente As New ClientWS With {.strURL = servidor.Url}
            Dim doc As New XmlDocument
            doc.LoadXml(cliente.ProcessaXML(Envelope, "ManterPaciente"))

            Assert.Equal("Falha", doc.DocumentElement.Name)
            Assert.Equal(fault, doc.SelectSingleNode("/Falha/Erro").InnerText)
            ' Erro holds the raw fault envelope as text, so GetFaultString can still pull out its
            ' faultstring.
            Assert.Equal("Paciente sem nome", cliente.GetFaultString(doc.SelectSingleNode("/Falha/Erro").InnerText))
        End Using
    End Sub

    <Fact>
    Public Sub ProcessaXML_SemURL_DevolveFalha()
        Dim doc As New XmlDocument
        ' An empty URL gives a Falha document with a fixed message, and no request is made.
        doc.LoadXml(New ClientWS With {.strURL = ""}.ProcessaXML(Envelope, "ManterPaciente"))
        Assert.Equal("Método não encontrado ou URL não definida.", doc.SelectSingleNode("/Falha/Erro").InnerText)
    End Sub

    <Fact>
    Public Sub ProcessaJSON_EnviaUmaStringJSONEDevolveXML()
        Using servidor As New Servidor(200, Function(corpo) "{""recebido"":" & corpo & "}")
            Dim cliente As New ClientWS With {.strURL = servidor.Url}

            ' ProcessaJSON sends the string as a JSON string and turns the JSON reply into XML:
            ' the object becomes root, each member carries a type attribute, and < and > are
            ' escaped on output.
            Assert.Equal("<root type=""object""><recebido type=""string"">a""b &lt;c&gt;</recebido></root>", cliente.ProcessaJSON("a""b <c>", "Eco"))
            Assert.Equal("""a\""b \u003cc\u003e""", servidor.Corpo)
            Assert.StartsWith("application/json", servidor.Cabecalhos("Content-Type"))
        End Using
    End Sub

    <Fact>
    Public Sub ServiceTeste_ManterPaciente_DevolveResposta()
        ' Called synchronously first, then through the async method and its Completed event.
        Dim servico As New ServiceTeste
        Assert.Equal("Paciente Maria mantido.", servico.ManterPaciente(New Paciente With {.Nome = "Maria"}).Mensagem)

        ' The Completed handler signals this event; WaitOne limits the wait to 30 seconds.
        Dim concluido As New Threading.ManualResetEvent(False)
        Dim resposta As Resposta = Nothing
        AddHandler servico.ManterPacienteCompleted, Sub(sender, e)
                                                        ' If the call failed, e.Result throws here, Set is
                                                        ' skipped, and WaitOne returns False after the
                                                        ' timeout.
                                                        resposta = e.Result
                                                        concluido.Set()
                                                    End Sub
        servico.ManterPacienteAsync(New Paciente With {.Nome = "José"})
        Assert.True(concluido.WaitOne(30000))
        Assert.Equal("Paciente José mantido.", resposta.Mensagem)
    End Sub

    ''' <summary>
    ''' Answers one request on a free loopback port with the given status and a body made from the
    ''' request's body, and keeps what it received.
    ''' </summary>
    Private Class Servidor
        Implements IDisposable

        Private ReadOnly ouvinte As New HttpListener
        Private ReadOnly status As Integer
        Private ReadOnly responder As Func(Of String, String)
        Public ReadOnly Url As String
        Public Cabecalhos As Specialized.NameValueCollection
        Public Corpo As String

        Public Sub New(ByVal status As Integer, ByVal responder As Func(Of String, String))
            ' Binding to port 0 makes the system pick a free loopback port, which is read and then
            ' released for HttpListener.
            Dim porta As New TcpListener(IPAddress.Loopback, 0)
            porta.Start()
            Url = "http://127.0.0.1:" & CType(porta.LocalEndpoint, IPEndPoint).Port & "/"
            porta.Stop()
            Me.status = status
            Me.responder = responder
            ' HttpListener requires a prefix that ends in a slash.
            ouvinte.Prefixes.Add(Url)
            ouvinte.Start()
            ' BeginGetContext is called only once, so exactly one request is answered.
            ouvinte.BeginGetContext(AddressOf Atender, Nothing)
        End Sub

        Private Sub Atender(ByVal resultado As IAsyncResult)
            Dim contexto As HttpListenerContext = ouvinte.EndGetContext(resultado)
            ' The fields are set before the response is sent, so they are filled by the time the
            ' client's call returns.
            Cabecalhos = contexto.Request.Headers
            Corpo = New StreamReader(contexto.Request.InputStream, Encoding.UTF8).ReadToEnd()
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(responder(Corpo))
            ' StatusCode must be set before writing to OutputStream, because the first write sends
            ' the headers.
            contexto.Response.StatusCode = status
            contexto.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ' Close ends the response, so the client's read of the body completes.
            contexto.Response.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stops the listener and frees its prefix for later servers.
            ouvinte.Close()
        End Sub
    End Class
End Class
