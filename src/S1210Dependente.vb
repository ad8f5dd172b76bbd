''' <summary>
''' A payroll dependant of the worker cpf, with the income tax deduction for it.
''' </summary>
Public Class S1210Dependente
    Public Property cpf As String
    Public Property cpfDep As String
    Public Property VlrDeducao As Nullable(Of Decimal)
End Class
