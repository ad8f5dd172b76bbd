''' <summary>
''' Holds a flat set of auto-implemented properties with no logic of its own; callers set and read
''' each value directly, and no member depends on another or on any call order.
''' </summary>
Public Class S2250Mapping
    Public Property Id As String
    ''' <summary>
    ''' Integer? and Date? properties start as Nothing, so an unset value stays distinct from zero
    ''' or the minimum date.
    ''' </summary>
    Public Property indRetif As Integer?
    Public Property nrRecibo As String
    Public Property tpAmb As Integer?
    Public Property procEmi As Integer?
    Public Property verProc As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property cpfTrab As String
    Public Property nisTrab As String
    Public Property matricula As String
    Public Property TipoDeAviso As Integer?
    Public Property dtAvPrv As Date?
    Public Property dtPrevDeslig As Date?
    Public Property tpAvPrevio As Integer?
    Public Property observacao_detAvPrevio As String
    Public Property dtCancAvPrv As Date?
    Public Property observacao_cancAvPrevio As String
    Public Property mtvCancAvPrevio As Integer?
    Public Property IdESocial As String
    Public Property Protocolo As String
    ''' <summary>
    ''' Unlike the nullable members, this Boolean cannot hold Nothing and reads False until
    ''' assigned.
    ''' </summary>
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property SituacaoEnvio As String
End Class
