''' <summary>
''' A row of eSocialPrazoEvento. AuxliaresEsocialForm makes its grid columns from these properties
''' in this order and captions them by position (ID, Evento, Descricao, Prazo).
''' </summary>
Public Class Prazos
    Public Property ID As Integer
    Public Property Evento As String
    Public Property Descricao As String
    Public Property Prazo As String
End Class
