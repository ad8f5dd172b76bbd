''' <summary>
''' Plain data holder that pairs a cpfDep under an idEsocial with a nullable tpRend and a nullable
''' vlrDedDep.
''' </summary>
Public Class S5002DedDepen
    Public Property idEsocial As String
    Public Property tpRend As Integer?
    Public Property cpfDep As String
    Public Property vlrDedDep As Decimal?
End Class
