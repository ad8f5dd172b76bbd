'------------------------------------------------------------------------------
' Service reference WsEnviarLoteEventos_S_1_0AmbienteProducao: WCF client of the eSocial batch-sending (produção) service.
' Endpoint and binding come from app.config (contract "WsEnviarLoteEventos_S_1_0AmbienteProducao.ServicoEnviarLoteEventos").
'------------------------------------------------------------------------------
Namespace WsEnviarLoteEventos_S_1_0AmbienteProducao

    ''' <summary>
    ''' Calls go to the address and binding that app.config gives this ConfigurationName, and both
    ''' the event batch and the reply travel as raw XElement, so the caller builds and reads that
    ''' XML itself.
    ''' </summary>
    <System.ServiceModel.ServiceContractAttribute([Namespace]:="http://www.esocial.gov.br/servicos/empregador/lote/eventos/envio/v1_1_0", ConfigurationName:="WsEnviarLoteEventos_S_1_0AmbienteProducao.ServicoEnviarLoteEventos")>
    Public Interface ServicoEnviarLoteEventos
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.esocial.gov.br/servicos/empregador/lote/eventos/envio/v1_1_0/ServicoEnviarLoteEventos/EnviarLoteEventos", ReplyAction:="http://www.esocial.gov.br/servicos/empregador/lote/eventos/envio/v1_1_0/ServicoEnviarLoteEventos/EnviarLoteEventosResponse")>
        Function EnviarLoteEventos(ByVal loteEventos As System.Xml.Linq.XElement) As System.Xml.Linq.XElement
    End Interface

    Public Class ServicoEnviarLoteEventosClient
        Inherits System.ServiceModel.ClientBase(Of ServicoEnviarLoteEventos)

        Public Function EnviarLoteEventos(ByVal loteEventos As System.Xml.Linq.XElement) As System.Xml.Linq.XElement
            ' Channel is the proxy that ClientBase opens from that configuration, and once a call
            ' has faulted it, later calls on this client throw.
            Return Channel.EnviarLoteEventos(loteEventos)
        End Function
    End Class

End Namespace
