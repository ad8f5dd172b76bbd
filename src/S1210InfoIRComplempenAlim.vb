''' <summary>
''' Pairs a dependant's cpfDep with tpRend and vlrDedPenAlim; both of these are nullable and start
''' as Nothing.
''' </summary>
Public Class S1210InfoIRComplempenAlim
    Public Property tpRend As Nullable(Of Integer)
    Public Property cpfDep As String
    Public Property vlrDedPenAlim As Nullable(Of Decimal)
End Class
