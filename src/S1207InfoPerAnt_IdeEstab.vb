''' <summary>
''' Groups S1207InfoPerAnt_ItensRemun items under one record that has a nullable tpInsc and string
''' identifiers.
''' </summary>
Public Class S1207InfoPerAnt_IdeEstab
    Public Property ID As String

    Public Property tpInsc As Nullable(Of Integer)

    Public Property nrInsc As String

    Public Property listaInfoPerAnt_ItensRemun As List(Of S1207InfoPerAnt_ItensRemun)

End Class
