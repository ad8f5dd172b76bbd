''' <summary>
''' Plain property bag; its nullable date and amount can stay unset.
''' </summary>
Public Class S2399DetPlano

    Public Property ID As String
    Public Property tpDep As String
    Public Property cpfDep As String
    Public Property nmDep As String
    Public Property dtNascto As Date?
    Public Property vlrPgDep As Decimal?

End Class
