''' <summary>
''' Defines three property bags with no behaviour: S2190Mapping holds one worker record with its
''' send result and audit fields, while S1299AtualizaS5011 and S1299AtualizaS5013 each pair an
''' idEsocial with two nullable excluded flags.
''' </summary>
Public Class S2190Mapping
    Public Property IDTrabalhador As Integer?
    Public Property nmTrab As String
    Public Property indRetif As Integer?
    Public Property nrRecibo As String
    Public Property tpAmb As Integer?
    Public Property procEmi As Integer?
    Public Property verProc As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property Cpf As String
    Public Property dtNascto As Date?
    Public Property dtAdm As Date?
    Public Property Matricula As String
    Public Property codCateg As Integer?
    Public Property natAtividade As Integer?
    Public Property CBOCargo As String
    Public Property vrSalFx As Decimal?
    Public Property undSalFixo As Integer?
    Public Property tpContr As Integer?
    Public Property dtTerm As Date?
    Public Property IdESocial As String
    Public Property Protocolo As String
    ''' <summary>
    ''' Plain Boolean, so it reads False when never assigned, unlike the nullable fields around it.
    ''' </summary>
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property idTipoRetorno As Integer?
    Public Property numeroRecibo As String
    Public Property IDOperacao As Integer?
    Public Property dataHora As Date?
    Public Property Usuario As String
    Public Property Maquina As String
    ''' <summary>
    ''' Nullable, so Nothing stays distinct from an explicit False.
    ''' </summary>
    Public Property excluido As Boolean?
    Public Property versaoEsocial As String
End Class

''' <summary>
''' Both flags are Boolean? and start as Nothing, so a caller can tell an unset flag from False.
''' </summary>
Public Class S1299AtualizaS5011
    Public Property idEsocial As String
    Public Property S1299Excluido As Boolean?
    Public Property S5011Excluido As Boolean?
End Class

''' <summary>
''' Same shape as S1299AtualizaS5011, with the second flag named for S5013.
''' </summary>
Public Class S1299AtualizaS5013
    Public Property idEsocial As String
    Public Property S1299Excluido As Boolean?
    Public Property S5013Excluido As Boolean?
End Class
