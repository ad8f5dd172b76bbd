Namespace wsConsultarLoteEventos

    ''' <summary>
    ''' Any method that handles this completion callback must match this signature: it takes the
    ''' raising object and a ConsultarLoteEventosCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")>  _
    Public Delegate Sub ConsultarLoteEventosCompletedEventHandler(ByVal sender As Object, ByVal e As ConsultarLoteEventosCompletedEventArgs)

End Namespace
