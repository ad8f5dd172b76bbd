''' <summary>
''' A health plan operator with the holder's amount. infoDepSau is Nothing until assigned.
''' </summary>
Public Class S1210InfoIRComplemPlanSaude
    Public Property cnpjOper As String
    Public Property regANS As String
    Public Property vlrSaudeTit As Nullable(Of Decimal)
    Public Property infoDepSau As List(Of S1210InfoDepSau)
End Class

''' <summary>
''' A dependant's health plan amount, written under planSaude.
''' </summary>
Public Class S1210InfoDepSau
    Public Property cpfDep As String
    Public Property vlrSaudeDep As Nullable(Of Decimal)
End Class
