''' <summary>
''' One worker's payroll row, keyed by matricula and cpf, with nullable amounts and type codes and
''' the same tipo/nomeTipo pair that S5001RelatorioConferencia carries.
''' </summary>
Public Class S5001RelatorioFolha
    Public Property matricula As String
    Public Property cpf As String
    Public Property nome As String

    Public Property BasePrevidencia As Decimal?
    Public Property ValorPatronal As Decimal?
    Public Property ValorFuncional As Decimal?
    Public Property Rescisao As String
    Public Property TipoPrevidencia As Integer?
    Public Property deducao As Decimal?
    Public Property diferencaBase As Decimal?

    Public Property tipo As Integer?
    Public Property nomeTipo As String

    Public Property categoriaEsocial As Integer?

End Class
