''' <summary>
''' A row of RelatoriosErrosDescricoes: the description shown for a rejected tag of an event.
''' </summary>
Public Class RelatorioErroDescricao
    Public Property evento As String
    Public Property tagErro As String
    Public Property descricaoTagErro As String
End Class
