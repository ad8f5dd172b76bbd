''' <summary>
''' One monthly total entry carrying ideDmDev, the same key field S5002DmDev has.
''' </summary>
Public Class S5002TotApurMen

    Public Property idEsocial As String
    Public Property CRMen As String
    Public Property vlrCRMen As Decimal?
    Public Property vlrCRMenSusp As Decimal?
    Public Property ideDmDev As String
End Class
