''' <summary>
''' Pairs a non-nullable integer IDTipoCalculo with its descrição text.
''' </summary>
Public Class S5001TipoCalculoFolha
    Public Property IDTipoCalculo As Integer
    Public Property descricao As String

End Class
