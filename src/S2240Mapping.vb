''' <summary>
''' Holds one record's values as plain auto-implemented properties with no logic. It also has two
''' child lists: listaRespReg holds S2240RespReg entries and listaAgNoc holds S2240AgNoc entries.
''' Neither list is created here, so both are Nothing on a new instance and must be assigned before
''' items are added. The nullable value properties stay Nothing until set, which separates unset
''' from zero, while retornoProcessamento defaults to False.
''' </summary>
Public Class S2240Mapping
    Public Property IDTrabalhador As Integer?
    Public Property IDRisco As Integer?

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
    Public Property codCateg As Integer?
    Public Property dtIniCondicao As Date?
    Public Property localAmb As Integer?
    Public Property dscSetor As String
    Public Property infoAmb_tpInsc As Integer?
    Public Property infoAmb_nrInsc As String
    Public Property dscAtivDes As String

    Public Property listaAgNoc As List(Of S2240AgNoc)
    Public Property listaRespReg As List(Of S2240RespReg)

    Public Property obsCompl As String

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
