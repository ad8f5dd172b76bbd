''' <summary>
''' Reduced row of idESocial, cpf, ideDmDev and CrMen. It carries two Decimal? amounts, vlrCrMen and
''' vlrCRMenSusp.
''' </summary>
Public Class S5002RelatorioConferenciaResumo
    Public Property idESocial As String
    Public Property cpf As String
    Public Property ideDmDev As String
    Public Property CrMen As String
    Public Property vlrCrMen As Decimal?
    Public Property vlrCRMenSusp As Decimal?

End Class
