' Client proxy for a SOAP query operation that sends one XmlElement and receives one XmlElement
' back. The main class derives from SoapHttpClientProtocol. Its blocking method calls Invoke. Its
' Async overloads call InvokeAsync with a callback created on first use, and that callback raises
' an event carrying a ConsultarLoteEventosCompletedEventArgs. The endpoint comes from application
' settings. The shadowed Url and UseDefaultCredentials properties share a flag, so credentials
' that were enabled automatically for a localhost endpoint are disabled again when the endpoint
' moves elsewhere.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsConsultarLoteEventos
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="Servicos.Empregador_ServicoConsultarLoteEventos", [Namespace]:="http://www.esocial.gov.br/servicos/empregador/lote/eventos/envio/consulta/re"& _ 
        "tornoProcessamento/v1_1_0")>  _
    Partial Public Class ServicoConsultarLoteEventos
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion delegate, created on the first asynchronous call and reused by every later
        ''' one.
        ''' </summary>
        Private ConsultarLoteEventosOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only when the constructor itself enabled default credentials for a local endpoint.
        ''' It becomes True once any caller assigns UseDefaultCredentials, after which the Url
        ''' setter leaves credentials alone.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            Me.Url = My.MySettings.Default.BWSocial_wsConsultarLoteEventos_ServicoConsultarLoteEventos
            ' A localhost endpoint on port 8080 passes this check, so default credentials are
            ' turned on without the caller asking, and the flag records that.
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
                ' All three conditions must hold: the old endpoint is local, credentials were
                ' enabled automatically, and the new endpoint is not local. Moving from localhost
                ' port 8080 to a remote host clears them, and so does moving to localhost port 80,
                ' because ports below 1024 do not count as local.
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
                ' Any assignment, even of the current value, marks the setting as explicit so
                ' later Url changes keep it.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event ConsultarLoteEventosCompleted As ConsultarLoteEventosCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.esocial.gov.br/servicos/empregador/lote/eventos/envio/consulta/retornoPr"& _ 
            "ocessamento/v1_1_0/ServicoConsultarLoteEventos/ConsultarLoteEventos", RequestNamespace:="http://www.esocial.gov.br/servicos/empregador/lote/eventos/envio/consulta/re"& _ 
            "tornoProcessamento/v1_1_0", ResponseNamespace:="http://www.esocial.gov.br/servicos/empregador/lote/eventos/envio/consulta/re"& _ 
            "tornoProcessamento/v1_1_0", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ConsultarLoteEventos(ByVal consulta As System.Xml.XmlElement) As System.Xml.XmlElement
            ' Invoke sends the element as the wrapped literal body of the operation named in the
            ' attribute and blocks until the reply arrives. A SOAP fault or transport error
            ' surfaces as an exception here.
            Dim results() As Object = Me.Invoke("ConsultarLoteEventos", New Object() {consulta})
            Return CType(results(0),System.Xml.XmlElement)
        End Function
        
        '''<remarks/>
        Public Overloads Sub ConsultarLoteEventosAsync(ByVal consulta As System.Xml.XmlElement)
            Me.ConsultarLoteEventosAsync(consulta, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ConsultarLoteEventosAsync(ByVal consulta As System.Xml.XmlElement, ByVal userState As Object)
            If (Me.ConsultarLoteEventosOperationCompleted Is Nothing) Then
                Me.ConsultarLoteEventosOperationCompleted = AddressOf Me.OnConsultarLoteEventosOperationCompleted
            End If
            ' userState tags this call so that CancelAsync can target it and the completion event
            ' can return it.
            Me.InvokeAsync("ConsultarLoteEventos", New Object() {consulta}, Me.ConsultarLoteEventosOperationCompleted, userState)
        End Sub
        
        Private Sub OnConsultarLoteEventosOperationCompleted(ByVal arg As Object)
            ' Checks the event's implicit backing field; with no subscriber the reply is
            ' discarded.
            If (Not (Me.ConsultarLoteEventosCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ConsultarLoteEventosCompleted(Me, New ConsultarLoteEventosCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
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
            ' New Uri throws for a relative or malformed string, and that exception reaches
            ' whoever set Url.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' The host match ignores case; an http URL with no port reads as port 80 and so is
            ' never local.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ConsultarLoteEventosCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Xml.XmlElement
            Get
                ' Throws if the call failed or was cancelled, so a result is only read from a
                ' successful completion.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlElement)
            End Get
        End Property
    End Class
End Namespace
