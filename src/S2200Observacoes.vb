''' <summary>
''' Wraps a single observacao string, so a list gives one entry per observation.
''' </summary>
Public Class S2200Observacoes
    Public Property observacao As String
End Class
