Namespace wsEnviarLoteEventos

    ''' <summary>
    ''' Methods attached through this delegate must accept the sending object and then an
    ''' EnviarLoteEventosCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub EnviarLoteEventosCompletedEventHandler(ByVal sender As Object, ByVal e As EnviarLoteEventosCompletedEventArgs)

End Namespace
