''' <summary>
''' Position, function and category of a worker, read from payroll to fill S2206Mapping.
''' </summary>
Public Class S2206InfoContatoAux
    Public Property IDTrabalhador As Nullable(Of Integer)
    Public Property nmCargo As String
    Public Property CBOCargo As String
    Public Property nmFuncao As String
    Public Property CBOFuncao As String
    Public Property codCateg As Nullable(Of Integer)
End Class
