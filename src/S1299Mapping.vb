''' <summary>
''' Two plain data holders built only from auto-properties. S1299Mapping has every field of
''' S1298Mapping except IDEsocialEvento, plus six String fields starting at evtRemun. S1299Consultar
''' is a separate small shape with nullable numeric ID, Ano and Mes and a String Encerrado. Neither
''' class refers to the other in code.
''' </summary>
Public Class S1299Mapping
    Public Property IDEstado As Integer?
#Region "Dados do evento "
    Public Property indApuracao As Integer?
    Public Property perApur As String
    Public Property indGuia As Integer?
    Public Property tpAmb As Integer?
    Public Property procEmi As Integer?
    Public Property verProc As String

#End Region
#Region "Empregador"
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
#End Region
    ''' <summary>
    ''' These six are typed String, not Boolean, so any assigned text is stored unchanged and an
    ''' unset one reads Nothing.
    ''' </summary>
    Public Property evtRemun As String
    Public Property evtPgtos As String
    Public Property evtComProd As String
    Public Property evtContratAvNP As String
    Public Property evtInfoComplPer As String
    Public Property transDCTFWeb As String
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
Public Class S1299Consultar
    Public Property ID As Integer?
    Public Property Ano As Integer?
    Public Property Mes As Integer?
    ''' <summary>
    ''' Stored as String, not Boolean, so the class does not restrict what text Encerrado holds.
    ''' </summary>
    Public Property Encerrado As String

End Class
