''' <summary>
''' Holds one free-text observation string, its only property, with no logic.
''' </summary>
Public Class S2206Observacoes
    Public Property Observacao As String
End Class
