''' <summary>
''' Keys a group of S1200RemunPerAnt entries by tpInsc, nrInsc and codLotacao; tpInsc can be
''' Nothing.
''' </summary>
Public Class S1200InfoPerAntIdeEstabLot
    Public Property ID As String
    Public Property tpInsc As Nullable(Of Integer)
    Public Property nrInsc As String
    Public Property codLotacao As String
    Public Property listaRemunPerAnt As List(Of S1200RemunPerAnt)

End Class
