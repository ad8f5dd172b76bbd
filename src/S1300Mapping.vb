''' <summary>
''' Property bag for one S1300 record and its send result, with no behaviour: listaContribSind and
''' the nullable fields start as Nothing, and retornoProcessamento starts False until a caller sets
''' them.
''' </summary>
Public Class S1300Mapping
    Public Property Id As String
    Public Property indRetif As Integer?
    Public Property nrRecibo As String
    Public Property indApuracao As Integer?
    Public Property perApur As String
    Public Property tpAmb As Integer?
    Public Property procEmi As Integer?
    Public Property verProc As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property listaContribSind As List(Of S1300ContribSind)
    Public Property IdESocial As String
    Public Property Protocolo As String
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property SituacaoEnvio As String
End Class
