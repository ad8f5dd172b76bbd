' Client proxy for a SOAP operation that submits an XmlElement batch and returns the service's
' XmlElement reply. The ServicoEnviarLoteEventos class sends synchronously through Invoke, or
' asynchronously through InvokeAsync, whose completion raises EnviarLoteEventosCompleted with the
' results wrapped in EnviarLoteEventosCompletedEventArgs. The constructor takes the endpoint from
' application settings. The Url and UseDefaultCredentials shadows coordinate through a flag that
' records whether credentials were chosen by a caller or enabled automatically for localhost.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsEnviarLoteEventos
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WsEnviarLoteEventos", [Namespace]:="http://www.esocial.gov.br/servicos/empregador/lote/eventos/envio/v1_1_0")>  _
    Partial Public Class ServicoEnviarLoteEventos
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created lazily by the two-argument Async overload and kept for every later call.
        ''' </summary>
        Private EnviarLoteEventosOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Stays False only after the constructor auto-enables credentials for a localhost
        ''' endpoint. Both the non-local constructor path and the property setter make it True.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            Me.Url = My.MySettings.Default.BWSocial_wsEnviarLoteEventos_ServicoEnviarLoteEventos
            ' For example, localhost on port 5000 counts as local here, but localhost on port 443
            ' does not.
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
                ' Credentials are reset only when an automatically enabled local setup is pointed
                ' at a non-local address. If a caller set them, or the old endpoint was remote,
                ' they carry over unchanged.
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
                ' Once this is set, the Url setter never overrides the caller's choice.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event EnviarLoteEventosCompleted As EnviarLoteEventosCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.esocial.gov.br/servicos/empregador/lote/eventos/envio/v1_1_0/ServicoEn"& _ 
            "viarLoteEventos/EnviarLoteEventos", RequestNamespace:="http://www.esocial.gov.br/servicos/empregador/lote/eventos/envio/v1_1_0", ResponseNamespace:="http://www.esocial.gov.br/servicos/empregador/lote/eventos/envio/v1_1_0", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function EnviarLoteEventos(ByVal loteEventos As System.Xml.XmlElement) As System.Xml.XmlElement
            ' Blocks until the service answers. The wrapped parameter style puts the element
            ' inside the operation's request wrapper, and the first result is the reply body.
            Dim results() As Object = Me.Invoke("EnviarLoteEventos", New Object() {loteEventos})
            Return CType(results(0),System.Xml.XmlElement)
        End Function
        
        '''<remarks/>
        Public Overloads Sub EnviarLoteEventosAsync(ByVal loteEventos As System.Xml.XmlElement)
            Me.EnviarLoteEventosAsync(loteEventos, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub EnviarLoteEventosAsync(ByVal loteEventos As System.Xml.XmlElement, ByVal userState As Object)
            ' The delegate is built once, so repeated asynchronous calls share the same completion
            ' handler.
            If (Me.EnviarLoteEventosOperationCompleted Is Nothing) Then
                Me.EnviarLoteEventosOperationCompleted = AddressOf Me.OnEnviarLoteEventosOperationCompleted
            End If
            ' The call returns immediately; the result arrives later through
            ' OnEnviarLoteEventosOperationCompleted.
            Me.InvokeAsync("EnviarLoteEventos", New Object() {loteEventos}, Me.EnviarLoteEventosOperationCompleted, userState)
        End Sub
        
        Private Sub OnEnviarLoteEventosOperationCompleted(ByVal arg As Object)
            ' Without a subscriber, nothing is raised and the reply is lost.
            If (Not (Me.EnviarLoteEventosCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent EnviarLoteEventosCompleted(Me, New EnviarLoteEventosCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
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
            ' A string that is not an absolute URI makes this constructor throw.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Both tests must pass: the port must be 1024 or higher, and the host must be
            ' localhost in any letter case.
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
    Partial Public Class EnviarLoteEventosCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw results of the invocation; Result reads only the first element.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Xml.XmlElement
            Get
                ' Throws for a failed or cancelled call instead of returning a missing reply.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlElement)
            End Get
        End Property
    End Class
End Namespace
