''' <summary>
''' Top of a three-level tree of plain records: it holds header fields such as perApur, indApuracao
''' and the tpInsc/nrInsc pair, and nests S5003IdeEstab items, each of which nests S5003IdeLotacao
''' records. Beside these it carries Protocolo, numeroRecibo, retornoProcessamento,
''' mensagemProcessamento, Usuario, Maquina, dataHora and excluido. retornoProcessamento is the only
''' non-nullable Boolean here, so it reads False when never set, whereas excluido stays Nothing.
''' </summary>
Public Class S5003Mapping

    Public Property IDEvento As String

    Public Property nome As String

    Public Property nrRecArqBase As String

    Public Property indApuracao As Integer?

    Public Property perApur As String

    Public Property verProc As String

    Public Property tpInsc As Integer?

    Public Property nrInsc As String

    Public Property Cpf As String

    Public Property dtVenc As Date?

    Public Property infoFGTS_id As String

    Public Property listaIdeEstabLot As List(Of S5003IdeEstab)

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

    Public Property IDEsocialEvento As String

    Public Property tpAmb As Integer?

End Class
