''' <summary>
''' Sits inside S1200InfoPerAntIdeEstabLot and holds item rows for one matricula; indSimples and
''' grauExp can be Nothing.
''' </summary>
Public Class S1200RemunPerAnt
    Public Property ID As String
    Public Property matricula As String
    Public Property indSimples As Nullable(Of Integer)


    Public Property listaitensRemun As List(Of S1200InfoperAntItensRemun)
    Public Property grauExp As Nullable(Of Integer)

End Class
