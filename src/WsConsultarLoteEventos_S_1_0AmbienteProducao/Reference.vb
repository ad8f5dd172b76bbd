'------------------------------------------------------------------------------
' Service reference WsConsultarLoteEventos_S_1_0AmbienteProducao: WCF client of the eSocial batch-query (produção) service.
' Endpoint and binding come from app.config (contract "WsConsultarLoteEventos_S_1_0AmbienteProducao.ServicoConsultarLoteEventos").
'------------------------------------------------------------------------------
Namespace WsConsultarLoteEventos_S_1_0AmbienteProducao

    ''' <summary>
    ''' The namespace and actions are the same as in the produção restrita client and only
    ''' ConfigurationName differs, so the environment reached depends on which client class is
    ''' created and on its app.config endpoint.
    ''' </summary>
    <System.ServiceModel.ServiceContractAttribute([Namespace]:="http://www.esocial.gov.br/servicos/empregador/lote/eventos/envio/consulta/retornoProcessamento/v1_1_0", ConfigurationName:="WsConsultarLoteEventos_S_1_0AmbienteProducao.ServicoConsultarLoteEventos")>
    Public Interface ServicoConsultarLoteEventos
        ''' <summary>
        ''' The Action and ReplyAction strings match the other query client exactly, since both
        ''' environments expose the same operation.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://www.esocial.gov.br/servicos/empregador/lote/eventos/envio/consulta/retornoProcessamento/v1_1_0/ServicoConsultarLoteEventos/ConsultarLoteEventos", ReplyAction:="http://www.esocial.gov.br/servicos/empregador/lote/eventos/envio/consulta/retornoProcessamento/v1_1_0/ServicoConsultarLoteEventos/ConsultarLoteEventosResponse")>
        Function ConsultarLoteEventos(ByVal consulta As System.Xml.Linq.XElement) As System.Xml.Linq.XElement
    End Interface

    Public Class ServicoConsultarLoteEventosClient
        Inherits System.ServiceModel.ClientBase(Of ServicoConsultarLoteEventos)

        ''' <summary>
        ''' There is no retry or error handling, so any exception from the channel goes straight to
        ''' the caller.
        ''' </summary>
        Public Function ConsultarLoteEventos(ByVal consulta As System.Xml.Linq.XElement) As System.Xml.Linq.XElement
            Return Channel.ConsultarLoteEventos(consulta)
        End Function
    End Class

End Namespace
