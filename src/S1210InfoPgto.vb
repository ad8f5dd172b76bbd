''' <summary>
''' Holds one entry keyed by cpf, perRef and ideDmDev, plus idEsocialEventoEnviado. The nullable
''' dtPgto, tpPgto and vrLiq stay Nothing when absent.
''' </summary>
Public Class S1210InfoPgto
    Public Property IDEsocial As String

    Public Property cpf As String

    Public Property dtPgto As Nullable(Of Date)

    Public Property tpPgto As Nullable(Of Integer)

    Public Property perRef As String

    Public Property ideDmDev As String

    Public Property vrLiq As Nullable(Of Decimal)

    Public Property idEsocialEventoEnviado As String

End Class
