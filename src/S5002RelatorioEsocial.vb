''' <summary>
''' Holds one record as properties with no methods; lacking an access modifier, they are Public. The
''' Decimal values, tpPgto, tpInfoIR and dtPgto are Nullable, so unset ones stay Nothing rather than
''' zero.
''' </summary>
Public Class S5002RelatorioEsocial
    Property idEsocial As String

    Property cpf As String

    Property perRef As String

    Property ideDmDev As String

    Property tpPgto As Nullable(Of Integer)

    Property dtPgto As Nullable(Of Date)

    Property categoria As String

    Property tpInfoIR As Nullable(Of Integer)

    Property tpInfoIRDescricao As String

    Property valor As Nullable(Of Decimal)

    Property CRMen As String

    Property CRMenDescricao As String

    Property vlrCRMen As Nullable(Of Decimal)

    Property vlrCRMenSusp As Nullable(Of Decimal)

End Class
