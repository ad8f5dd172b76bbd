''' <summary>
''' One FGTS base of an S-5003, summed by tpValor into the conference report.
''' </summary>
Public Class S5003RelatorioEsocial
    Public Property cpf As String
    Public Property matricula As String
    Public Property tpValor As Integer?
    Public Property remFGTS As Decimal?
    Public Property dpsFGTS As Decimal?
End Class
