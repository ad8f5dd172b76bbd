''' <summary>
''' One worker's row in a comparison report: base, funcional and dedução each come as an Esocial
''' value, a Folha value and a diferença, all Decimal? so a missing figure stays distinct from zero.
''' </summary>
Public Class S5001RelatorioConferencia
    Public Property matricula As String
    Public Property nome As String
    Public Property cpf As String
    Public Property tipo As Integer?
    Public Property nomeTipo As String
    Public Property baseCalculoEsocial As Decimal?
    Public Property baseCalculoFolha As Decimal?
    Public Property diferencaBase As Decimal?
    Public Property funcionalEsocial As Decimal?
    Public Property funcionalFolha As Decimal?
    Public Property diferencaFuncional As Decimal?
    Public Property deducaoEsocial As Decimal?
    Public Property deducaoFolha As Decimal?
    Public Property diferencaDeducao As Decimal?

End Class
