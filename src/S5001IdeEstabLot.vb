''' <summary>
''' Groups S5001InfoCategIncid children under inscription and codLotacao fields, and the list stays
''' Nothing until it is assigned.
''' </summary>
Public Class S5001IdeEstabLot

    Public Property IDEsocial As String
    Public Property tpInsc As Nullable(Of Integer)
    Public Property nrInsc As String
    Public Property codLotacao As String

    Public Property listaInfoCategIncid As List(Of S5001InfoCategIncid)


End Class
