''' <summary>
''' Codigo, Ano, Mes, Item and the three Decimal amounts are non-nullable, so they default to zero
''' when unset. Only categoriaEsocial is Integer?, and MesDescricao holds month text apart from Mes.
''' </summary>
Public Class S5002RelatorioIRRFFolha
    Public Property Codigo As Integer
    Public Property categoriaEsocial As Integer?
    Public Property cpf As String
    Public Property NOME As String
    Public Property Ano As Integer
    Public Property Mes As Integer
    Public Property MesDescricao As String
    Public Property Item As Integer

    Public Property Rendimento As Decimal
    Public Property IRRF As Decimal
    Public Property Deducao As Decimal

End Class
