Imports Microsoft.VisualBasic
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Permissions

''' <summary>
''' Classe para selecionar certificado apartir da UI, SerialNumber ou CPF
''' </summary>
''' <remarks></remarks>

Public Class CertificateSelector
    Private Cert As X509Certificate2
#Region "Métodos Privados"
    Public Function GetCertificate() As System.Security.Cryptography.X509Certificates.X509Certificate2
        Return Cert
    End Function
#End Region

#Region "Métodos Públicos"
    ''' <summary>
    ''' Obtém o serial number do certificado
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' De acordo com a norma 
    ''' http://www.ietf.org/rfc/rfc3280.txt 
    ''' o serial number encontra-se configurado para 
    ''' RDN (Relative Distinguished Name) com 8 octetos.
    ''' A presença de 0 do inicio do serial number não é relevante.
    ''' </remarks>
    Public Function GetSerialNumber() As String
        ' Call this only after a lookup has set Cert; with Nothing this throws
        ' NullReferenceException.
        Return Cert.SerialNumber

    End Function

    Public Function WithUI_OLD() As Boolean
        Cert = Nothing

        Dim selector As New CertificatePicker()
        selector.ShowDialog()

        Cert = selector.ChosenCertificate

        ' True only when the picker form left a certificate in ChosenCertificate.
        Return Cert IsNot Nothing
    End Function
    ''' <summary>
    ''' Seleciona o certificado com a UI padrão
    ''' </summary>
    ''' <returns>Bool retornando true ou false de acordo com a operação</returns>
    ''' <remarks></remarks>
    ''' <url>http://support.microsoft.com/kb/323809/pt-br</url>
    Public Function WithUI(Optional ByVal titulo As String = "Certificado Digital",
                           Optional ByVal mensagem As String = "Selecione o Certificado Digital") As Boolean

        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)

        ' Shows the standard Windows dialog. Cancelling returns an empty collection, which leads
        ' to False.
        Dim selectedCerts As X509Certificate2Collection =
          X509Certificate2UI.SelectFromCollection(store.Certificates,
          titulo, mensagem, X509SelectionFlag.SingleSelection)

        If selectedCerts.Count > 0 Then
            Cert = selectedCerts.Item(0)
        Else
            Cert = Nothing
        End If
        Return Cert IsNot Nothing
    End Function

    ''' <summary>
    ''' Adquire o certificado a partir do Número do Certificado.
    ''' Se não encontrar o certificado retorna o valor FALSE
    ''' </summary>
    ''' <param name="serialNumber">Número de Série</param>
    ''' <returns>Bool retornando true ou false de acordo com a operação</returns>
    ''' <remarks></remarks> 
    Public Function BySerialNumber(ByVal serialNumber As String) As Boolean
        ''' Inicialização das variáveis usadas
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        Me.Cert = Nothing
        ' Taken once, so every certificate is tested against the same instant.
        Dim currentDate As DateTime = DateTime.Now

        store.Open(OpenFlags.MaxAllowed)
        For i As Integer = 0 To store.Certificates.Count - 1

            ' Both bounds are inclusive. The serial comparison ignores case, but leading zeros
            ' must match because it compares strings.
            If (currentDate >= store.Certificates(i).NotBefore) And (currentDate <= store.Certificates(i).NotAfter) Then
                If serialNumber.ToUpper() = store.Certificates(i).SerialNumber.ToUpper() Then
                    Cert = store.Certificates(i)
                    Exit For
                End If
            End If
        Next i
        Return Cert IsNot Nothing
    End Function

    ''' <summary>
    ''' Adquire o certificado a partir do pelo CPF tratado na coleção AlternativeNames
    ''' Se não for enonctrado o certificado retorna FALSO
    ''' </summary>
    ''' <param name="docNum">Número Documento</param>
    ''' <returns>Bool retornando true ou false de acordo com a operação</returns>
    ''' <remarks></remarks>
    Public Function ByDocument(ByVal docNum As String) As Boolean
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        Me.Cert = Nothing

        Dim ext As X509Extension
        Dim certificado As X509Certificate2

        store.Open(OpenFlags.MaxAllowed)

        ' Both sides are zero-padded to 16 characters, so "123" matches "0000000000000123".
        docNum = docNum.Trim.PadLeft(16, "0"c)

        Dim s As String
        Dim certNum As String = Nothing

        ' FindByTimeValid with validOnly False filters by validity dates only and does not check
        ' the chain.
        For Each certificado In _
           store.Certificates.Find( _
              X509FindType.FindByTimeValid, DateTime.Now, False)

            ' Extensions are looked up by friendly name, which depends on the OS language, so the
            ' Portuguese name is tried before the English one.
            ext = certificado.Extensions("Nome Alternativo Para o Requerente")
            If ext Is Nothing Then
                ext = certificado.Extensions("Subject Alternative Name")
            End If
            If ext Is Nothing Then
                'se não tiver nenhuma extensão com o nome acima, então vamos procurar uma
                'extensão que tenha o nome parecido.
                For Each candidateExt As X509Extension In certificado.Extensions
                    If candidateExt.Oid.FriendlyName IsNot Nothing AndAlso (candidateExt.Oid.FriendlyName.IndexOf("Nome Alternativo") > -1 _
                   OrElse candidateExt.Oid.FriendlyName.IndexOf("Subject Alternative") > -1) Then
                        ext = candidateExt
                    End If
                Next
            End If
            If ext Is Nothing Then
                ' A valid certificate without an alternative name is skipped.
                Continue For
            End If
            s = ext.Format(True)

            ' Takes the text from the 2.16.76.1.3.3 entry up to the end of its line. A certificate
            ' without that entry is skipped.
            Dim posicao As Integer = s.IndexOf("2.16.76.1.3.3")
            If posicao < 0 Then Continue For
            Dim posicao2 As Integer = s.IndexOf(vbCrLf, posicao)

            s = s.Substring(posicao, (posicao2 - posicao))

            s = s.Split("="c)(1)

            Dim octetos() As String = s.Split(" "c)

            certNum = ""
            ' The value is space-separated hex bytes. The first two are skipped and the rest
            ' become characters, e.g. "04 0B 31 32" gives "12".
            For j As Integer = 2 To octetos.Length - 1
                certNum &= Convert.ToChar(Convert.ToUInt32(octetos(j), 16)).ToString
            Next

            ' The first matching certificate wins.
            If docNum = certNum.Trim.PadLeft(16, "0"c) Then
                Cert = certificado
                Exit For
            End If
        Next
        Return Cert IsNot Nothing
    End Function

#End Region

End Class
