''' <summary>
''' Holds the values of one S2306 record as auto-implemented properties with no logic of its own;
''' the numeric, date and Boolean-flag fields are nullable, so an absent value stays Nothing rather
''' than becoming zero, a minimum date or False.
''' </summary>
Public Class S2306Mapping
    Property IDTrabalhador As Integer?
    Property indRetif As Integer?
    Property nrRecibo As String
    Property tpAmb As Integer?
    Property procEmi As Integer?
    Property verProc As String
    Property tpInsc As Integer?
    Property nrInsc As String
    Property nmTrab As String
    Property Cpf As String
    ''' <summary>
    ''' Not filled anywhere (the event's cpfTrab is held in Cpf); see S2300Mapping.CPFTrab.
    ''' </summary>
    Property CPFTrab As String
    Property matricula As String
    Property codCateg As Integer?
    Property dtAlteracao As Date?
    Property natAtividade As Integer?
    Property nmCargo As String
    Property CBOCargo As String
    Property nmFuncao As String
    Property CBOFuncao As String
    ''' <summary>
    ''' Nothing here means no value was given, which is distinct from a fixed value of 0.
    ''' </summary>
    Property vrSalFx As Decimal?
    Property undSalFixo As Integer?
    Property dscSalVar As String
    ''' <summary>
    ''' Three fields share the base name tpRegPrev and are told apart only by the suffix naming
    ''' their group.
    ''' </summary>
    Property tpRegPrev_infoDirigenteSindical As Integer?
    Property tpRegPrev_infoTrabCedido As Integer?
    Property indRemunCargo_infoMandElet As String
    Property tpRegPrev_infoMandElet As Integer?
    Property natEstagio As String
    Property nivEstagio As Integer?
    Property areaAtuacao As String
    Property nrApol As String
    Property dtPrevTerm As Date?
    ''' <summary>
    ''' The fields suffixed _instEnsino form one group; codMunic_instEnsino is its only nullable
    ''' integer, and the rest are strings.
    ''' </summary>
    Property cnpjInstEnsino_instEnsino As String
    Property nmRazao_instEnsino As String
    Property dscLograd_instEnsino As String
    Property nrLograd_instEnsino As String
    Property bairro_instEnsino As String
    Property cep_instEnsino As String
    Property codMunic_instEnsino As Integer?
    Property uf_instEnsino As String
    Property cnpjAgntInteg_ageIntegracao As String
    Property cpfSupervisor As String

    Property IdESocial As String
    Property Protocolo As String
    ''' <summary>
    ''' Unlike excluido below, this Boolean is not nullable, so an unset record reads as False.
    ''' </summary>
    Property retornoProcessamento As Boolean
    Property mensagemProcessamento As String
    Property SituacaoEnvio As String
    Property IDOperacao As Integer?
    Property IDTipoRetorno As Integer?
    Property numeroRecibo As String
    Property dataHora As Date?
    Property excluido As Boolean?
    Property usuario As String
    Property maquina As String
    Property versaoEsocial As String

End Class
