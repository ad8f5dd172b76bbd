''' <summary>
''' Groups S1200InfoPerAntIdeEstabLot entries under one perRef; the list starts as Nothing until
''' assigned.
''' </summary>
Public Class S1200IdePeriodo
    Public Property ID As String
    Public Property perRef As String

    Public Property listaInfoPerAntIdeEstabLot As List(Of S1200InfoPerAntIdeEstabLot)

End Class
