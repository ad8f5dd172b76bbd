''' <summary>
''' A health plan amount of the worker cpf read from payroll.
''' </summary>
Public Class S1210PlanoSaude
    Public Property cpf As String
    Public Property dependente As String
    Public Property cnpjOper As String
    Public Property regANS As String
    Public Property vlrSaudeTit As Nullable(Of Decimal)
End Class
