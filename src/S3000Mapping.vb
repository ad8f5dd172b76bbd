''' <summary>
''' Two property-only classes with no methods, used as plain data holders that other code fills and
''' reads. Most numeric, date and flag properties are Nullable, so Nothing can mark a value that was
''' never set, while each retornoProcessamento is a plain Boolean that starts as False.
''' </summary>
Public Class S2420Mapping

#Region "Propriedades"
    Public Property IDTrabalhador As Integer?
    Public Property indRetif As Integer?
    Public Property nrRecibo As String
    Public Property tpAmb As Integer?
    Public Property procEmi As Integer?
    Public Property verProc As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property Cpf As String
    Public Property nrBeneficio As String
    Public Property nmBeneficiario As String
    ''' <summary>
    ''' Nullable Date, so an unset value stays Nothing instead of defaulting to the minimum Date.
    ''' </summary>
    Public Property dtTermBeneficio As Date?
    Public Property mtvTermino As String
    Public Property cnpjOrgaoSuc As String
    Public Property novoCPF As String
    Public Property IdESocial As String
    Public Property Protocolo As String
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property idTipoRetorno As Integer?
    Public Property numeroRecibo As String
    Public Property IDOperacao As Integer?
    Public Property dataHora As Date?
    Public Property Usuario As String
    Public Property Maquina As String
    ''' <summary>
    ''' Nullable Boolean: True, False, or Nothing when never assigned.
    ''' </summary>
    Public Property excluido As Boolean?
    Public Property versaoEsocial As String
#End Region
End Class
''' <summary>
''' Repeats several property names from S2420Mapping, but the two classes share no base type, so
''' code handling both must copy those values separately.
''' </summary>
Public Class S3000Mapping
#Region "Propriedades"
    Public Property nome As String
    Public Property dataHora As Date?
    Public Property tpAmb As Integer?
    Public Property procEmi As Integer?
    Public Property verProc As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property tpEvento As String
    Public Property nrRecEvt As String
    Public Property Cpf As String
    Public Property indApuracao As Integer?
    Public Property perApur As String
    Public Property IdESocial As String
    Public Property Protocolo As String
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    ''' <summary>
    ''' Plain text; no allowed values are enforced here.
    ''' </summary>
    Public Property SituacaoEnvio As String
    Public Property idTipoRetorno As Integer?
    Public Property IDOperacao As Integer?
    Public Property numeroRecibo As String
    Public Property excluido As Boolean?
    Public Property IDesocialEvento As String
#End Region
End Class
