''' <summary>
''' Occupational health monitoring event (evtMonit) for one worker and exam, with its submission
''' and processing status. IDTrabalhador and IDExame identify the payroll exam.
''' </summary>
Public Class S2220Mapping
    Public Property IDTrabalhador As Integer?
    Public Property IDExame As Integer?
    Public Property indRetif As Integer?
    Public Property nrRecibo As String
    Public Property tpAmb As Integer?
    Public Property procEmi As Integer?
    Public Property verProc As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property nome As String
    Public Property Cpf As String
    Public Property matricula As String
    Public Property codCateg As Integer?
    Public Property tpExameOcup As Integer?
    Public Property dtAso As Date?
    Public Property resAso As Integer?
    ''' <summary>
    ''' Nothing until assigned.
    ''' </summary>
    Public Property listaExame As List(Of S2220Exame)
    Public Property nmMed As String
    Public Property nrCRM_medico As String
    Public Property ufCRM_medico As String
    Public Property cpfResp As String
    Public Property nmResp As String
    Public Property nrCRM_respMonit As String
    Public Property ufCRM_respMonit As String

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
    Public Property excluido As Boolean?
    Public Property versaoEsocial As String
End Class

''' <summary>
''' One exam of the health certificate. procRealizado is text, as the generator writes it through
''' StringOrNothing.
''' </summary>
Public Class S2220Exame
    Public Property IDTrabalhador As Integer?
    Public Property IDExame As Integer?
    Public Property IDExameComplementar As Integer?
    Public Property dtExm As Date?
    Public Property procRealizado As String
    Public Property obsProc As String
    Public Property ordExame As Integer?
    Public Property indResult As Integer?
End Class
