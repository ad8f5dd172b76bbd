' Nullable value holder for a report row: each coded field, tpValor and indIncid, sits beside its
' readable name, and missing values stay Nothing.
Imports BWMDF

Public Class S5013Relatorio

    Public Property idEsocial As String
    Public Property perApur As String
    Public Property tpAmb As Integer?
    Public Property nrInsc As String
    Public Property tpValor As Integer?
    Public Property nomeTpValor As String
    Public Property indIncid As String
    Public Property nomeIndIncid As String
    Public Property baseFGTS As Decimal?
    Public Property vrFGTS As Decimal?

End Class
