''' <summary>
''' Plain data holder made only of auto-properties, with no behaviour; it has the event and employer
''' fields of S1295Mapping plus indGuia and several processing fields, but not its
''' responsible-contact fields.
''' </summary>
Public Class S1298Mapping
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
    Public Property IdESocial As String
    Public Property Protocolo As String
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property idTipoRetorno As Integer?
    Public Property numeroRecibo As String
    Public Property IDOperacao As Integer?
    ''' <summary>
    ''' Date? lets a record with no timestamp hold Nothing instead of the Date default.
    ''' </summary>
    Public Property dataHora As Date?
    Public Property Usuario As String
    Public Property Maquina As String
    ''' <summary>
    ''' Boolean? has three states, so Nothing is kept apart from an explicit False.
    ''' </summary>
    Public Property excluido As Boolean?
    Public Property versaoEsocial As String
    Public Property IDEsocialEvento As String
End Class
