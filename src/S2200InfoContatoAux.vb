''' <summary>
''' Position and function of a worker, read from payroll to fill S2200Mapping.
''' </summary>
Public Class S2200InfoContatoAux
    Public Property IDTrabalhador As Integer?
    Public Property nmCargo As String
    Public Property CBOCargo As String
    Public Property dtIngrCargo As Date?
    Public Property nmFuncao As String
    Public Property CBOFuncao As String
End Class
