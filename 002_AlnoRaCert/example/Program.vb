''' <summary>
''' Uses ClientWS late bound, as a COM client would: picks the certificate by serial, signs and compacts
''' an XML file, then posts a ManterPaciente SOAP envelope to the URL.
''' Uso: mono AlnoRaCert.Example.exe SERIAL ARQUIVO.xml URL
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length <> 3 Then
            Console.Error.WriteLine("Uso: AlnoRaCert.Example.exe SERIAL ARQUIVO.xml URL")
            Return 2
        End If
        Dim cliente As Object = CreateObject("AlnoRa.Cert.ClientWS")

        Console.WriteLine("SelectCertBySerial: " & cliente.SelectCertBySerial(args(0)))
        Console.WriteLine("CompactaMsgGaldador: " & cliente.CompactaMsgGaldador(File.ReadAllText(args(1)), True))

        cliente.strURL = args(2)
        Dim envelope As String = "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
            "<ManterPaciente xmlns=""http://tempuri.org/""><objPaciente><Nome>Maria</Nome></objPaciente></ManterPaciente>" &
            "</soap:Body></soap:Envelope>"
        Console.WriteLine("ProcessaXML: " & cliente.ProcessaXML(envelope, "ManterPaciente"))
        Console.WriteLine("statusResp: " & cliente.statusResp)
        Return 0
    End Function
End Module
