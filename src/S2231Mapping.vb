''' <summary>
''' Holds one record's values as plain auto-implemented properties with no logic, so any checking or
''' conversion happens in the code that fills or reads it. The nullable Integer, Date and Boolean
''' properties stay Nothing until assigned, which lets callers tell an unset value from zero or
''' False. retornoProcessamento is a plain Boolean and starts as False.
''' </summary>
Public Class S2231Mapping
    Public Property IDTrabalhador As Integer?
    Public Property IDLotacao As Integer?
    Public Property IDSituacao As Integer?

    Public Property nmTrab As String
    Public Property indRetif As Integer?
    Public Property nrRecibo As String
    Public Property tpAmb As Integer?
    Public Property procEmi As Integer?
    Public Property verProc As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property cpf As String
    Public Property matricula As String
    Public Property dtIniCessao As Date?
    Public Property cnpjCess As String
    Public Property respRemun As String
    Public Property dtTermCessao As Date?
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
