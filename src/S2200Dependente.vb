''' <summary>
''' A dependant of the admitted worker, stored in S2200Dependentes.
''' </summary>
Public Class S2200Dependente
    Public Property IDTrabalhador As Integer?
    Public Property IDDependente As Integer?
    Public Property tpDep As String
    Public Property nmDep As String
    Public Property dtNascto As Date?
    Public Property cpfDep As String
    Public Property sexoDep As String
    Public Property depIRRF As String
    Public Property depSF As String
    Public Property incTrab As String
End Class
