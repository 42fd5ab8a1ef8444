' Builds XML or JSON messages, sends them by HTTP POST and, on web or general errors, returns a
' serialized Falha XML document instead of throwing. ClientWS keeps per-instance settings (URL,
' namespace, SOAP flag, content type, extra headers, client certificate) that ProcessaXML and
' ProcessaJSON read on each call, so they must be set before sending. SelectCert or
' SelectCertBySerial fill the certificate that ProcessaXML attaches and that CompactaMsgGaldador
' signs with. CompactaMsgGaldador and DescompactaMsgGaldador turn a message into signed,
' compressed Base64 and back, while the other helpers strip accents, Base64- or HTML-encode text
' and pull a SOAP faultstring out of a reply.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Web
Imports Galdador.CertificadoToken
Imports System.Web.Script.Serialization


''' <summary>
''' Exposed to COM with fixed class, interface and event GUIDs that are repeated in the constants
''' below, so both copies must be changed together.
''' </summary>
<Microsoft.VisualBasic.ComClass("30f865b2-e14c-4057-a39e-fc1d2f2a1239", "6402be8a-662e-4bfb-a1d8-197dd537cea5", "339f2fd7-bcfb-4607-91e3-3df89f1a3ba5")> _
Public Class ClientWS
#Region "COM Registration"
    Public Const ClassId As String = "30f865b2-e14c-4057-a39e-fc1d2f2a1239"
    Public Const InterfaceId As String = "6402be8a-662e-4bfb-a1d8-197dd537cea5"
    Public Const EventsId As String = "339f2fd7-bcfb-4607-91e3-3df89f1a3ba5"
#End Region

    Public _strNamespace As String = "http://tempuri.org/"
    Public strServerURL As String = "http://203.0.113.10:57772"
    Private _strURL As String
    Private _boolSoap As Boolean = True
    ''' <summary>
    ''' Set only after a successful ProcessaXML read; failed calls and ProcessaJSON leave the
    ''' previous status in place.
    ''' </summary>
    Private _statusResp As Integer
    ''' <summary>
    ''' Empty means ProcessaXML sends text/xml; charset=utf-8, and ProcessaJSON ignores this value.
    ''' </summary>
    Private _strContentType As String = ""
    ''' <summary>
    ''' Extra headers added to every ProcessaXML request for the life of the instance; nothing in
    ''' the class removes them.
    ''' </summary>
    Private _lstHeader As New Dictionary(Of String, String)

    Private oCertificateSelector As CertificateSelector

    Private _cert As X509Certificate2

    Public Property boolSOAP As Boolean
        Get
            Return Me._boolSoap
        End Get
        Set(value As Boolean)
            Me._boolSoap = value
        End Set
    End Property

    Public Property strContentType() As String
        Get
            Return Me._strContentType
        End Get
        Set(ByVal value As String)
            Me._strContentType = value
        End Set
    End Property

    Public Property statusResp() As Integer
        Get
            Return Me._statusResp
        End Get
        Set(ByVal value As Integer)
            Me._statusResp = value
        End Set
    End Property

    Public Property strURL As String
        Get
            Return Me._strURL
        End Get
        Set(value As String)
            Me._strURL = value
        End Set
    End Property

    Public Property strNamespace As String
        Get
            Return Me._strNamespace
        End Get
        Set(value As String)
            Me._strNamespace = value
        End Set
    End Property


    Public Property cert() As X509Certificate2
        Get
            Return Me._cert
        End Get
        Set(ByVal value As X509Certificate2)
            Me._cert = value
        End Set
    End Property

    ''' <summary>
    ''' Dictionary.Add throws ArgumentException when the same key is added twice, so each header
    ''' name can be registered only once per instance.
    ''' </summary>
    Public Sub addHeader(ByVal chave As String, ByVal valor As String)
        _lstHeader.Add(chave, valor)
    End Sub
    ''' <summary>
    ''' Carrega o certificado digital
    ''' </summary>
    Public Function SelectCert() As Boolean
        ' Whatever GetCertificate returns replaces any earlier certificate, so if it returns
        ' Nothing the previous one is lost and the result is False.
        oCertificateSelector = New CertificateSelector
        oCertificateSelector.WithUI("Certificado Digital", "Selecione o Certificado Digital")
        _cert = oCertificateSelector.GetCertificate()
        Return Not _cert Is Nothing
    End Function

    ''' <summary>
    ''' Carrega o certificado digital
    ''' </summary>
    Public Function SelectCertBySerial(ByVal SerialNumber As String) As Boolean
        oCertificateSelector = New CertificateSelector

        ' When BySerialNumber fails, _cert keeps its previous value, so the result can still be
        ' True from an earlier selection.
        If oCertificateSelector.BySerialNumber(SerialNumber) Then
            _cert = oCertificateSelector.GetCertificate()
        End If
        Return Not _cert Is Nothing
    End Function

    ''' <summary>
    ''' Assina e compacta uma mensagem para ser enviada ao Galdador
    ''' </summary>
    Public Function CompactaMsgGaldador(ByVal strMensagem As String, ByVal bSign As Boolean) As String
        Dim strRet As String = ""
        Dim xmlSign As String = ""
        Try
            Dim arBytes As Byte()
            If bSign Then
                'remove o cabecalho de versao do arquivo XML
                Dim doc As New XmlDocument
                ' Whitespace is kept so the signature covers the text as given rather than a
                ' reformatted copy.
                doc.PreserveWhitespace = True
                doc.LoadXml(strMensagem)
                ' Removes the first child node, which is the <?xml ...?> declaration when the
                ' message starts with one.
                doc.RemoveChild(doc.FirstChild)

                'assina a mensagem com o certificado digital
                Call CertificadoToken.SignXml(doc, cert)
                ' InnerXml is read after signing so the returned text includes any changes SignXml
                ' made to doc.
                xmlSign = doc.InnerXml
            Else
                xmlSign = strMensagem
            End If

            'compacta o valor da mensagem usando GZIP
            arBytes = Galdador.Utilitario.Utilitario.comprimeMsg(xmlSign)

            'transforma o array de bytes em string
            strRet = Convert.ToBase64String(arBytes)

        Catch ex As Exception

        End Try
        ' Any failure in parsing, signing or compressing is swallowed and yields an empty string.
        Return strRet
    End Function

    ''' <summary>
    ''' Reverses the Base64 step of CompactaMsgGaldador. Invalid Base64, or data that fails to
    ''' decompress, yields "".
    ''' </summary>
    Public Function DescompactaMsgGaldador(ByVal sMensagem As String) As String
        Dim strRet As String = ""
        Try
            'converte para bytes
            Dim arBytes() As Byte = Convert.FromBase64String(sMensagem)

            'descompacta a mensagem 
            strRet = Galdador.Utilitario.Utilitario.descomprimeMsg(arBytes)
        Catch ex As Exception

        End Try
        Return strRet
    End Function

    ''' <summary>
    ''' Posts xml as UTF-8 to strURL and returns the response body; a WebException or other error
    ''' returns a serialized Falha, while a SoapException returns what was read so far, normally an
    ''' empty string.
    ''' </summary>
    Public Function ProcessaXML(ByVal xml As String, ByVal metodo As String) As String
        Dim sURL As String = Me.strURL
        Dim strResult As String = ""
        Dim request As System.Net.HttpWebRequest
        Dim respStream As System.IO.Stream = Nothing

        Try
            ' A Nothing URL throws on Trim and a blank one throws here; both reach the general
            ' handler with request still Nothing, so no second GetResponse is tried.
            If sURL.Trim() = String.Empty Then
                Throw New Exception("Método não encontrado ou URL não definida.")
            End If
            Debug.Print(String.Format("[ClientWS.SendMessage] XML In: {0} ", xml))
            'criando byte array
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(xml)
            request = HttpWebRequest.Create(sURL)
            request.Method = "POST"
            If Me.boolSOAP Then
                If Me.strNamespace.Trim() <> String.Empty Or metodo.Trim() <> String.Empty Then
                    request.Headers.Add("SOAPAction", String.Concat(Me.strNamespace, metodo))
                Else
                    request.Headers.Add("SOAPAction", "")
                End If

            End If

            If Me.strContentType.Length > 0 Then
                request.ContentType = Me.strContentType
            Else
                request.ContentType = "text/xml; charset=utf-8"
            End If
            ' Restricted headers such as Content-Type cannot be set through Headers.Add; the
            ' ArgumentException goes to the general handler and comes back as a Falha.
            For Each registro As KeyValuePair(Of String, String) In _lstHeader
                request.Headers.Add(registro.Key, registro.Value)
            Next
            ' ContentLength is the UTF-8 byte count, not the character count, so a "ç" counts as
            ' two bytes.
            request.ContentLength = byteArray.Length
            If Not Me.cert Is Nothing Then
                request.ClientCertificates.Add(Me.cert)
            End If
            ' This replaces the process-wide callback, so from this call on every HttpWebRequest
            ' in the process accepts a server certificate only when there are no SSL policy
            ' errors.
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf Me.CheckValidationResult

            'Client authentication method
            request.Credentials = System.Net.CredentialCache.DefaultCredentials

            'Writing request 
            Dim dataStream As Stream = request.GetRequestStream
            ' The body has to be written and the stream closed before GetResponse is called.
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()
            'Response from request
            Dim response As System.Net.HttpWebResponse = request.GetResponse()

            ' Get the stream containing content returned by the server.
            respStream = response.GetResponseStream()

            Dim reader As New StreamReader(respStream)

            Debug.Print(String.Format("[ClientWS.SendMessage] StatusCode: {0} ", response.StatusCode))
            'Reading string
            strResult = reader.ReadToEnd()
            'retorna status code
            Me.statusResp = response.StatusCode
            Debug.Print(String.Format("[ClientWS.SendMessage] StatusCode: {0} ", Me.statusResp))
            Debug.Print(String.Format("[ClientWS.SendMessage] XML Out: {0} ", strResult))
            response.Close()
        Catch exS As System.Web.Services.Protocols.SoapException

        Catch err As System.Net.WebException
            Dim Mensagem As String = ""
            ' An HTTP error status carries the server's response, whose body becomes the Erro
            ' text; a failure without a response, such as a refused connection, uses the exception
            ' message.
            If err.Response IsNot Nothing Then
                Dim errStream As Stream = err.Response.GetResponseStream()
                Dim reader As New StreamReader(errStream)
                Mensagem = reader.ReadToEnd()
                err.Response.Close()
            Else
                Mensagem = err.Message
            End If
            Dim xml_doc As New XmlDocument
            Dim ms As New MemoryStream
            Dim falha As New Falha
            falha.Erro = Mensagem
            ' strResult is normally still empty here because it is assigned only after the
            ' response has been read.
            falha.XML = strResult
            Dim serial As New XmlSerializer(falha.GetType)
            ' XmlSerializer writes a Falha root element with Erro and XML children, and loading it
            ' into an XmlDocument gives that markup back as InnerXml.
            serial.Serialize(ms, falha)
            ms.Position = 0
            xml_doc.Load(ms)
            strResult = xml_doc.InnerXml
            ProcessaXML = strResult
            Exit Function
        Catch ex As Exception

            Try
                If Not request Is Nothing Then

                    ' For errors other than WebException the same request is asked for its
                    ' response again; if that also fails the inner exception is ignored and
                    ' strResult keeps whatever was read.
                    Dim response As System.Net.HttpWebResponse = request.GetResponse
                    ' Get the stream containing content returned by the server.
                    respStream = response.GetResponseStream()
                    ' Open the stream using a StreamReader for easy access.
                    Dim reader As New StreamReader(respStream)
                    ' Read the content.
                    strResult = reader.ReadToEnd()
                    response.Close()


                End If
            Catch ex2 As Exception

            End Try

            Dim xml_doc As New XmlDocument
            Dim ms As New MemoryStream
            Dim falha As New Falha
            falha.Erro = ex.Message
            falha.XML = strResult
            Dim serial As New XmlSerializer(falha.GetType)
            serial.Serialize(ms, falha)
            ms.Position = 0
            xml_doc.Load(ms)
            strResult = xml_doc.InnerXml
            ProcessaXML = strResult
            Exit Function
        End Try
        Return strResult
    End Function


    ''' <summary>
    ''' Sends xml wrapped as one JSON string value and converts the JSON reply to XML; unlike
    ''' ProcessaXML it sends no client certificate, extra headers or credentials and always uses the
    ''' JSON content type, and any failure returns a Falha holding only the exception message.
    ''' </summary>
    Public Function ProcessaJSON(ByVal xml As String, ByVal metodo As String) As String
        Dim sURL As String = Me.strURL
        Dim resp As String = ""
        Dim strResult As String = ""
        Dim message As String = ""
        Dim respStream As System.IO.Stream = Nothing
        Try
            If sURL.Trim() = String.Empty Then
                Throw New Exception("Método não encontrado ou URL não definida.")
            End If
            Debug.Print(String.Format("[ClientWS.SendMessage] XML In: {0} ", xml))

            ' The whole input becomes a single JSON string literal, so abc is sent as "abc" with
            ' the quotes, and inner quotes are escaped.
            message = getJSONString(xml)
            Debug.Print(String.Format("[ClientWS.SendMessage] XML In: {0} ", message))

            'criando byte array
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(message)
            Dim request As System.Net.HttpWebRequest
            request = CType(HttpWebRequest.Create(sURL), HttpWebRequest)
            request.Method = "POST"
            If Me.boolSOAP Then
                ' No blank check here, so a SOAPAction header is sent even when namespace and
                ' metodo are both empty.
                request.Headers.Add("SOAPAction", String.Concat(strNamespace, metodo))
            End If

            request.ContentType = "application/json; charset=utf-8"

            request.ContentLength = byteArray.Length

            'Writing request 
            Dim dataStream As Stream = request.GetRequestStream
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()
            'Response from request
            Dim response As System.Net.HttpWebResponse = request.GetResponse()

            ' Get the stream containing content returned by the server.
            respStream = response.GetResponseStream()

            Dim reader As New StreamReader(respStream)

            'Reading string 
            resp = reader.ReadToEnd()
            response.Close()

            ' A reply of {"a":1} becomes <root type="object"><a type="number">1</a></root>,
            ' following the JSON-to-XML mapping of JsonReaderWriterFactory.
            strResult = getXMLString(resp)
            Debug.Print(String.Format("[ClientWS.SendMessage] XML Out: {0} ", resp))

            Debug.Print(String.Format("[ClientWS.SendMessage] XML Out: {0} ", strResult))
        Catch ex As Exception
            Dim xml_doc As New XmlDocument
            Dim ms As New MemoryStream
            Dim falha As New Falha
            falha.Erro = ex.Message
            Dim serial As New XmlSerializer(falha.GetType)
            serial.Serialize(ms, falha)
            ms.Position = 0
            xml_doc.Load(ms)
            strResult = xml_doc.InnerXml
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' The two arrays are parallel, 23 entries each, and the character at index i is replaced by
    ''' the one at the same index, so "Ação" becomes "Acao"; unlisted characters pass through
    ''' unchanged.
    ''' </summary>
    Public Function RemoveAcentos(ByVal texto As String) As String
        Dim comAcento As Char() = {"á"c, "à"c, "â"c, "ã"c, "Á"c, "À"c, "Ã"c, "É"c, "é"c, "Í"c, "í"c, "Ó"c, "ó"c, "Õ"c, "õ"c, "Ô"c, "ô"c, "ú"c, "Ú"c, "ü"c, "Ü"c, "ç"c, "Ç"c}
        Dim semAcento As Char() = {"a"c, "a"c, "a"c, "a"c, "A"c, "A"c, "A"c, "E"c, "e"c, "I"c, "i"c, "O"c, "o"c, "O"c, "o"c, "O"c, "o"c, "u"c, "U"c, "u"c, "U"c, "c"c, "C"c}


        Dim i As Integer = 0
        Dim limite As Integer = comAcento.Length - 1
        While i <= limite
            texto = texto.Replace(comAcento(i), semAcento(i))
            i += 1
        End While

        Return texto
    End Function
    ''' <summary>
    ''' Returns the Base64 text of the UTF-8 bytes, not the array itself; "abc" gives "YWJj".
    ''' </summary>
    Public Function GetByteArray(ByVal texto As String) As String
        Dim utf8 As New UTF8Encoding()
        Dim byteArray As Byte() = utf8.GetBytes(texto)

        Return Convert.ToBase64String(byteArray)
    End Function

    Private Function getJSONString(ByVal xml As String) As String
        Dim js As New JavaScriptSerializer
        Return js.Serialize(xml)

    End Function

    Private Function getXMLString(ByVal json As String) As String
        Dim xmlDoc As New XmlDocument
        Dim strmJson As New MemoryStream
        With strmJson
            ' StreamWriter writes UTF-8, which the JSON reader detects, and the stream is rewound
            ' after flushing so the reader starts at the first byte.
            Dim jsonWriter As New StreamWriter(strmJson)
            jsonWriter.Write(json)
            jsonWriter.Flush()
            strmJson.Position = 0
            Dim jsonReader As XmlDictionaryReader = System.Runtime.Serialization.Json.JsonReaderWriterFactory.CreateJsonReader(strmJson, XmlDictionaryReaderQuotas.Max)
            With jsonReader
                ' One Read moves onto the root element so ReadOuterXml returns the whole converted
                ' tree; invalid JSON throws, and ProcessaJSON turns that into a Falha.
                jsonReader.Read()
                xmlDoc.LoadXml(jsonReader.ReadOuterXml)
            End With
            jsonWriter.Close()
        End With
        Return xmlDoc.InnerXml 'convert to xml
    End Function

    ''' <summary>
    ''' Installed by ProcessaXML as the process-wide server certificate check; it accepts only a
    ''' certificate with no name, chain or availability errors.
    ''' </summary>
    Public Function CheckValidationResult(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal errors As System.Net.Security.SslPolicyErrors) As Boolean
        Return errors = System.Net.Security.SslPolicyErrors.None
    End Function

	Public Function Encode(ByVal msg As String) As String
	    ' Replaces characters such as <, > and & with entities, so "<a>" becomes "&lt;a&gt;";
	    ' Decode reverses the mapping.
	    Return HttpUtility.HtmlEncode(msg)
	End Function
	Public Function Decode(ByVal msg As String) As String
	    Return HttpUtility.HtmlDecode(msg)
	End Function

	Public Function GetFaultString(ByVal msg As String) As String
		Try
			Dim doc As New XmlDocument
			Dim strRet As String = msg
			doc.LoadXml(msg)
			' The path matches the first element named faultstring anywhere in the document and in
			' no namespace, the form a SOAP 1.1 fault uses.
			Dim oNode As XmlNode = doc.SelectSingleNode("//faultstring")
			If Not oNode Is Nothing Then
				strRet = oNode.InnerText
			End If
			Return strRet
		Catch ex As Exception

			' Text that is not well-formed XML is returned unchanged, just as it is when no
			' faultstring element exists.
			Return msg
		End Try
	End Function

End Class


''' <summary>
''' Error document serialized by ProcessaXML and ProcessaJSON: Erro holds the error text and XML any
''' response text read before the failure.
''' </summary>
Public Class Falha
    Public Erro As String
    Public [XML] As String
End Class

Public Class AcceptAllCertificatePolicy
    Implements System.Net.ICertificatePolicy
    Public Function CheckValidationResult(ByVal srvPoint As ServicePoint, _
            ByVal certificate As X509Certificate, ByVal request As WebRequest, _
            ByVal certificateProblem As Integer) As Boolean _
            Implements ICertificatePolicy.CheckValidationResult
        ' Returns True only when the certificate problem code is zero.
        Return certificateProblem = 0
    End Function
End Class
