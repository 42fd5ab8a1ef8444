' Client proxy for the ServiceTeste SOAP service: ManterPaciente sends a Paciente and returns a
' Resposta, either synchronously through Invoke or asynchronously through InvokeAsync, whose
' completion callback raises ManterPacienteCompleted. The constructor takes the endpoint from
' application settings. The shadowed Url and UseDefaultCredentials properties share the
' useDefaultCredentialsSetExplicitly flag: default credentials are switched on automatically only
' for a localhost endpoint on port 1024 or above, and switched back off when Url leaves such an
' endpoint unless the caller had set them explicitly.
Option Strict On
Option Explicit On


Namespace WSTeste
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5483"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ServiceTesteSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class ServiceTeste
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private ManterPacienteOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller sets UseDefaultCredentials, or from the start when the initial URL
        ''' is not local; it keeps the Url setter from undoing a caller's choice.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            Me.Url = Global.AlnoRa.Cert.My.MySettings.Default.InteropHPWS_WSTeste_ServiceTeste
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event ManterPacienteCompleted As ManterPacienteCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ManterPaciente", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ManterPaciente(ByVal objPaciente As Paciente) As Resposta
            Dim results() As Object = Me.Invoke("ManterPaciente", New Object() {objPaciente})
            ' Invoke returns the unwrapped response parts; the first is the Resposta, and CType
            ' throws if it is some other type.
            Return CType(results(0),Resposta)
        End Function
        
        '''<remarks/>
        Public Overloads Sub ManterPacienteAsync(ByVal objPaciente As Paciente)
            Me.ManterPacienteAsync(objPaciente, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ManterPacienteAsync(ByVal objPaciente As Paciente, ByVal userState As Object)
            ' The callback delegate is created on the first asynchronous call and reused for every
            ' later one.
            If (Me.ManterPacienteOperationCompleted Is Nothing) Then
                Me.ManterPacienteOperationCompleted = AddressOf Me.OnManterPacienteOperationCompleted
            End If
            Me.InvokeAsync("ManterPaciente", New Object() {objPaciente}, Me.ManterPacienteOperationCompleted, userState)
        End Sub
        
        Private Sub OnManterPacienteOperationCompleted(ByVal arg As Object)
            ' ManterPacienteCompletedEvent is the event's backing delegate and is Nothing when no
            ' handler is attached, so no event arguments are built in that case.
            If (Not (Me.ManterPacienteCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ManterPacienteCompleted(Me, New ManterPacienteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
