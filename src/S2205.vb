''' <summary>
''' Holds one worker record as plain auto-implemented properties with no logic of its own, and
''' S2205Dependente rows attach to it through listaDependente. Both classes carry IDTrabalhador, so
''' a dependent can be matched to its worker by that value. Most numeric and date fields are
''' nullable, so an unset value stays Nothing instead of becoming zero.
''' </summary>
Public Class S2205Mapping
    Public Property IDTrabalhador As Integer?
    Public Property indRetif As Integer?
    Public Property nrRecibo As String
    Public Property tpAmb As Integer?
    Public Property procEmi As Integer?
    Public Property verProc As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    ''' <summary>
    ''' Kept as String rather than a number, so leading zeros survive where an Integer would drop
    ''' them.
    ''' </summary>
    Public Property Cpf As String
    Public Property dtAlteracao As Date?
    Public Property nmTrab As String
    Public Property sexo As String
    Public Property racaCor As Integer?
    Public Property estCiv As Integer?
    Public Property grauInstr As String
    Public Property nmSoc As String
    Public Property paisNac As String
    Public Property tpLograd_brasil As String
    Public Property dscLograd_brasil As String
    Public Property nrLograd_brasil As String
    Public Property complemento_brasil As String
    Public Property bairro_brasil As String
    Public Property cep_brasil As String
    Public Property codMunic_brasil As Integer?
    Public Property uf_brasil As String
    Public Property tmpResid As Integer?
    Public Property condIng As Integer?
    Public Property defFisica As String
    Public Property defVisual As String
    Public Property defAuditiva As String
    Public Property defMental As String
    Public Property defIntelectual As String
    Public Property reabReadap As String
    Public Property infoCota As String
    Public Property observacao As String
    Public Property IDDependente As Integer?
    ''' <summary>
    ''' No initializer, so this is Nothing until a caller assigns a list; code that adds dependents
    ''' must create the list first.
    ''' </summary>
    Public Property listaDependente As List(Of S2205Dependente)
    Public Property trabAposent As String
    Public Property fonePrinc As String
    Public Property emailPrinc As String
    Public Property tpRegtrab As Integer?
    Public Property tpRegPrev As Integer?
    Public Property idESocial As String
    Public Property Protocolo As String
    ''' <summary>
    ''' Unlike the nullable fields, this is a plain Boolean, so it is False until set and "not yet
    ''' set" cannot be told apart from False.
    ''' </summary>
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property SituacaoEnvio As String
    Public Property idTipoRetorno As Integer?
    Public Property numeroRecibo As String
    Public Property IDOperacao As Integer?

#Region "Controle de Log"
    Public Property dataHora As Date?
    ''' <summary>
    ''' Nullable, so a record with no deletion flag set reads as Nothing, not False.
    ''' </summary>
    Public Property excluido As Boolean?
    Public Property Maquina As String
    Public Property Usuario As String
#End Region
#Region "Controle de versao"
    Public Property versaoEsocial As String
#End Region

End Class
''' <summary>
''' One dependent row, whose IDTrabalhador and IDEsocial fields parallel the parent's IDTrabalhador
''' and idESocial.
''' </summary>
Public Class S2205Dependente
    Public Property IDEsocial As String
    Public Property IDTrabalhador As Integer?
    Public Property IDDependente As Integer?
    Public Property tpDep As String
    Public Property nmDep As String
    Public Property dtNascto As Date?
    Public Property cpfDep As String
    Public Property sexoDep As String
    Public Property depIRRF As String
    Public Property depSf As String
    Public Property incTrab As String

End Class
