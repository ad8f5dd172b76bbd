''' <summary>
''' Pairs a dependant's cpfDep with tpRend and vlrDedDep; both of these are nullable and start as
''' Nothing.
''' </summary>
Public Class S1210DedDepen
    Public Property tpRend As Nullable(Of Integer)
    Public Property cpfDep As String
    Public Property vlrDedDep As Nullable(Of Decimal)
End Class
