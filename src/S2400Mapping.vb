''' <summary>
''' Flat, mutable property bag with no logic, grouped by the existing section comments. Every
''' value-type field except retornoProcessamento is nullable, so an unset field can be told apart
''' from zero, False or a default date.
''' </summary>
Public Class S2400Mapping
    Public Property IDTrabalhador As Integer?
    Public Property indRetif As Integer?
    Public Property nrRecibo As String

    'ideEmpregador
    Public Property tpAmb As Integer?
    Public Property procEmi As Integer?
    Public Property verProc As String

    'ideBenef
    Public Property tpInsc As Integer?
    Public Property nrInsc As String

    'infoBeneficio
    Public Property Cpf As String
    Public Property nmBenefic As String
    Public Property dtNascto As Date?
    Public Property dtInicio As Date?
    Public Property sexo As String
    Public Property racaCor As Integer?
    Public Property estCiv As Integer?
    Public Property incFisMen As String
    Public Property dtIncFisMen As Date?

    'brasil
    Public Property tpLograd_brasil As String
    Public Property dscLograd_brasil As String
    Public Property nrLograd_brasil As String
    Public Property complemento_brasil As String
    Public Property bairro_brasil As String
    ''' <summary>
    ''' Held as a string, so any leading zeros are kept.
    ''' </summary>
    Public Property cep_brasil As String
    Public Property codMunic_brasil As Integer?
    Public Property uf_brasil As String

    ''' <summary>
    ''' Not initialised here, so it is Nothing until a caller assigns a list; code that adds
    ''' dependents must create the list first.
    ''' </summary>
    Public Property listaDependentes As List(Of S2400Dependente)

    Public Property IdESocial As String
    Public Property Protocolo As String
    ''' <summary>
    ''' Unlike excluido below, this Boolean is not nullable, so it reads False when never set.
    ''' </summary>
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property numeroRecibo As String
    Public Property SituacaoEnvio As String
    Public Property IDOperacao As Integer?
    Public Property IDTipoRetorno As Integer?
    Public Property DataHora As Date?
    ''' <summary>
    ''' Nullable Boolean: Nothing means unset, which is distinct from False.
    ''' </summary>
    Public Property excluido As Boolean?
    Public Property usuario As String
    Public Property maquina As String
    Public Property versaoEsocial As String

End Class
