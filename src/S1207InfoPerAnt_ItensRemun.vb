''' <summary>
''' Holds one item as plain values. Because the numeric fields are nullable, an unset qtdRubr,
''' fatorRubr, vrRubr or indApurIR stays Nothing instead of 0.
''' </summary>
Public Class S1207InfoPerAnt_ItensRemun
    Public Property ID As String

    Public Property codRubr As String

    Public Property ideTabRubr As String

    Public Property qtdRubr As Nullable(Of Decimal)

    Public Property fatorRubr As Nullable(Of Decimal)

    Public Property vrRubr As Nullable(Of Decimal)

    Public Property indApurIR As Nullable(Of Integer)
End Class
