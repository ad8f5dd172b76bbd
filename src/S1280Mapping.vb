''' <summary>
''' Flat record with no logic; besides scalar fields like the other mappings, it holds a list of
''' child entries, each carrying only an ID and a codLotacao.
''' </summary>
Public Class S1280Mapping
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
    Public Property indSubstPatr As Integer?
    Public Property percRedContrib As Decimal?
    ''' <summary>
    ''' The class never creates this list, so it stays Nothing until a caller assigns one, and code
    ''' adding entries must create it first.
    ''' </summary>
    Public Property listaInfoSubstPatrOpPort As List(Of S1280InfoSubstPatrOpPort)
    Public Property fatorMes As Decimal?
    Public Property fator13 As Decimal?
    Public Property IdESocial As String
    Public Property Protocolo As String
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property SituacaoEnvio As String
End Class
Public Class S1280InfoSubstPatrOpPort
    Public Property ID As String
    Public Property codLotacao As String
End Class
