''' <summary>
''' Nests S1207InfoPerAnt_IdeEstab records under one perRef string as the outer level.
''' </summary>
Public Class S1207InfoPerAnt_IdePeriodo

    Public Property ID As String

    Public Property perRef As String

    Public Property listaInfoPerAnt_IdeEstab As List(Of S1207InfoPerAnt_IdeEstab)

End Class
