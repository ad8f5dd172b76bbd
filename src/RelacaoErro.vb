''' <summary>
''' The XSD errors of one event, as RelacaoErroBusiness builds them: the worker's details, the
''' rejected tags and their descriptions, one per line. The list is the "list" source of the
''' inconsistency report.
''' </summary>
Public Class RelacaoErro
    Public Property IDEsocial As String
    Public Property nomeEvento As String
    Public Property descricao As String
    Public Property tagErros As String
    Public Property descricaoTagErro As String
    Public Property dataHora As Date?
End Class
