''' <summary>
''' A row of the S-5003 conference report: the payroll FGTS base and deposit beside the eSocial sums
''' for the same worker.
''' </summary>
Public Class S5003RelatorioConferencia
    Public Property matricula As String
    Public Property nome As String
    Public Property cpf As String
    Public Property tipo As Integer?
    Public Property nomeTipo As String
    Public Property baseCalculoEsocial As Decimal?
    Public Property baseCalculoFolha As Decimal?
    Public Property funcionalEsocial As Decimal?
    Public Property funcionalFolha As Decimal?
End Class
