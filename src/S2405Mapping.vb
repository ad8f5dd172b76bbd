''' <summary>
''' Data-only classes with no methods: S2405Mapping carries one worker's record with its address
''' fields, a list of S2405Dependente entries, and a region of submission-status fields such as
''' Protocolo, numeroRecibo and SituacaoEnvio. Its Integer? and DateTime? properties stay Nothing
''' until assigned, so an unset value stays distinct from zero.
''' </summary>
Public Class S2405Mapping
    Public Property IDTrabalhador As Integer?
    Public Property indRetif As Integer?
    Public Property nrRecibo As String
    Public Property tpAmb As Integer?
    Public Property procEmi As Integer?
    Public Property verProc As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property Cpf As String
    Public Property dtAlteracao As DateTime?
    Public Property nmBenefic As String
    Public Property sexo As String
    Public Property racaCor As Integer?
    Public Property estCiv As Integer?

    'DadosEndereco'
    Public Property incFisMen As String
    ''' <summary>
    ''' These fields share the _brasil suffix; only codMunic_brasil is numeric, and the rest are
    ''' strings, which keeps any leading zeros in values like cep_brasil.
    ''' </summary>
    Public Property tpLograd_brasil As String
    Public Property dscLograd_brasil As String
    Public Property nrLograd_brasil As String
    Public Property complemento_brasil As String
    Public Property bairro_brasil As String
    Public Property cep_brasil As String
    Public Property codMunic_brasil As Integer?
    Public Property uf_brasil As String

    ''' <summary>
    ''' Starts as Nothing rather than an empty list, so code that adds dependents must create the
    ''' list first.
    ''' </summary>
    Public Property listaDependentes As List(Of S2405Dependente)

#Region "ESOCIAL"
    Public Property IdESocial As String
    Public Property Protocolo As String
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property numeroRecibo As String
    Public Property SituacaoEnvio As String
    Public Property IDOperacao As Integer?
    Public Property IDTipoRetorno As Integer?
    Public Property DataHora As DateTime?
    Public Property excluido As Boolean?
    Public Property usuario As String
    Public Property maquina As String
    Public Property versaoEsocial As String
#End Region

End Class

''' <summary>
''' Holds the same fields as S2400Dependente, in a different order and with Cpf in place of cpf.
''' </summary>
Public Class S2405Dependente
    Public Property IDEsocial As String
    Public Property IDTrabalhador As Integer?
    Public Property Cpf As String
    Public Property IDDependente As Integer?
    Public Property tpDep As String
    Public Property nmDep As String
    Public Property dtNascto As DateTime?
    Public Property cpfDep As String
    Public Property sexoDep As String
    Public Property depIRRF As String
    Public Property incFisMen As String
End Class
