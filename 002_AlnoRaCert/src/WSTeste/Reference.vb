Option Strict On
Option Explicit On


Namespace WSTeste

    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")> _
    Partial Public Class Paciente
        ''' <summary>
        ''' Serialized as the Nome element in the tempuri.org namespace; ManterPaciente sends it
        ''' inside objPaciente.
        ''' </summary>
        Public Property Nome As String
    End Class

    '''<remarks/>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/")> _
    Partial Public Class Resposta
        Public Property Mensagem As String
    End Class

    '''<remarks/>
    Public Delegate Sub ManterPacienteCompletedEventHandler(ByVal sender As Object, ByVal e As ManterPacienteCompletedEventArgs)

    '''<remarks/>
    Partial Public Class ManterPacienteCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Holds the completed call's return values; Result reads only the first one.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Friend, so only this assembly builds these args; exception and cancelled are what
        ''' RaiseExceptionIfNecessary acts on in Result.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As Resposta
            Get
                ' Rethrows the call's error, if any, before the result is read.
                Me.RaiseExceptionIfNecessary()
                ' A Nothing first element gives Nothing; an element of any other type makes CType
                ' throw InvalidCastException.
                Return CType(Me.results(0), Resposta)
            End Get
        End Property
    End Class
End Namespace
