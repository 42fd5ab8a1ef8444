' Shows the certificates of the current user's personal store in a grid and lets the user pick
' one. Load clears any earlier choice and fills the grid. The store stays open from load until OK
' or Cancel closes it, because OK reads the chosen certificate from the open store. It uses the
' selected row's index as the position in store.Certificates. ChosenCertificate stays Nothing
' after Cancel, or after OK with no row selected.
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports System.Security.Permissions
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography
Imports System.String
Imports System.xml


Public Class CertificatePicker
    Private cert As X509Certificate2
    ''' <summary>
    ''' Opened in LoadingCerts and closed by the OK and Cancel buttons.
    ''' </summary>
    Private store As X509Store


    Public ReadOnly Property ChosenCertificate() As X509Certificate2
        Get
            Return cert
        End Get
    End Property

    Private Structure MyGrid
        Dim Col1 As String
        Dim Col2 As String
        Dim Col3 As Date
        Dim Col4 As Date
    End Structure

    Private Sub BtnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        store.Close()
        Me.Close()
    End Sub


    Private Sub BtnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnOk.Click
        ' Grid row i describes store.Certificates(i).
        If DgCerts.SelectedRows.Count > 0 Then
            cert = store.Certificates(DgCerts.SelectedRows(0).Index)
        End If
        store.Close()
        Me.Close()
    End Sub

    Private Sub CertificatePicker_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        ' Clearing the choice here means a cancelled dialog reports no certificate.
        cert = Nothing
        LoadingCerts()
    End Sub

    Private Sub LoadingCerts()

        Dim MyDt As New DataTable
        Dim myRow As DataRow
        Dim i As Integer
        '''Variaveis básicas do Certificado
        MyDt.Columns.Add("Responável", GetType(String))
        MyDt.Columns.Add("Emissor", GetType(String))
        MyDt.Columns.Add("Válido a partir de", GetType(Date))
        MyDt.Columns.Add("Válido até", GetType(Date))

        DgCerts.DataSource = MyDt

        store = New X509Store(StoreName.My, StoreLocation.CurrentUser)

        ' MaxAllowed opens the store with the highest access the user is granted.
        store.Open(OpenFlags.MaxAllowed)

        ' Rows are appended in the store's own order, which is what lets OK turn a row index back
        ' into a certificate.
        For i = 0 To store.Certificates.Count - 1
            myRow = MyDt.NewRow

            myRow.Item(0) = FormatName(store.Certificates(i).GetNameInfo(X509NameType.SimpleName, False))
            myRow.Item(1) = FormatIssuer(store.Certificates(i).Issuer)
            myRow.Item(2) = store.Certificates(i).NotBefore
            myRow.Item(3) = store.Certificates(i).NotAfter

            MyDt.Rows.Add(myRow)

        Next i
        ' Indexes 0 to 3 follow the order in which the DataTable columns were added.
        DgCerts.Columns(0).Width = 180
        DgCerts.Columns(1).Width = 130
        DgCerts.Columns(2).Width = 115
        DgCerts.Columns(3).Width = 115
    End Sub
    Private Function FormatName(ByVal value As String) As String
        ''Localize os dois pontos, se não se tiver quer dizer que não tem
        ''dois pontos e portanto não precisa ser formatada.
        Dim Pos As Integer = value.IndexOf(":")
        If Pos < 0 Then
            Return value
        End If
        ' Keeps only the text before the first colon, so "Name:123" becomes "Name".
        Return Microsoft.VisualBasic.Left(value, Pos)
    End Function

    Private Function FormatIssuer(ByVal value As String) As String
        Dim Pos As Integer = value.IndexOf("CN=")
        Dim Pos2 As Integer = value.IndexOf(",")
        If Pos2 < 0 Then
            Return Microsoft.VisualBasic.Right(value, Len(value) - 3)
        End If
        ' Mid is 1-based, so Pos + 4 starts just after "CN=". For "CN=Test CA, O=X", Pos is 0 and
        ' Pos2 is 10, giving Mid(value, 4, 7), which is "Test CA".
        Return Mid(value, Pos + 4, Pos2 - 3)
    End Function

End Class
