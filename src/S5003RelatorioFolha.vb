''' <summary>
''' One worker's FGTS base and deposit in the payroll. tipo is 1 mensal, 2 13º salário, 3 rescisão.
''' </summary>
Public Class S5003RelatorioFolha
    Public Property matricula As String
    Public Property nome As String
    Public Property cpf As String
    Public Property tipo As Integer?
    Public Property nomeTipo As String
    Public Property baseFgts As Decimal?
    Public Property fgts As Decimal?
End Class
