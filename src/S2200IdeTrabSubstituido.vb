''' <summary>
''' Holds one cpfTrabSubst string per worker, keyed by a nullable IDTrabalhador.
''' </summary>
Public Class S2200IdeTrabSubstituido
    Public Property IDTrabalhador As Integer?
    Public Property cpfTrabSubst As String
End Class
