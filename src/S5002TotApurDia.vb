''' <summary>
''' Holds one idEsocial with a nullable perApurDia, a CRDia code and two nullable Decimal amounts.
''' </summary>
Public Class S5002TotApurDia

    Public Property idEsocial As String
    Public Property perApurDia As Integer?
    Public Property CRDia As String
    Public Property vlrCRDia As Decimal?
    Public Property vlrCRDiaSusp As Decimal?

End Class
