''' <summary>
''' Data-only record for one dependent; the nullable IDs and dtNascto stay Nothing until set, which
''' keeps an unset value apart from zero.
''' </summary>
Public Class S2400Dependente
    Public Property IDEsocial As String
    Public Property cpf As String
    Public Property IDTrabalhador As Integer?
    Public Property IDDependente As Integer?
    Public Property tpDep As String
    Public Property nmDep As String
    Public Property dtNascto As DateTime?
    Public Property cpfDep As String
    Public Property sexoDep As String
    Public Property depIRRF As String
    Public Property incFisMen As String
End Class
