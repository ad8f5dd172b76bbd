''' <summary>
''' Leaf item row held in S1200RemunPerAnt.listaitensRemun; its numeric fields are Nullable, so an
''' unset qtdRubr, fatorRubr, vrRubr or indApurIR stays Nothing.
''' </summary>
Public Class S1200InfoperAntItensRemun
    Public Property ID As String
    Public Property codRubr As String
    Public Property ideTabRubr As String
    Public Property qtdRubr As Nullable(Of Decimal)
    Public Property fatorRubr As Nullable(Of Decimal)
    Public Property vrRubr As Nullable(Of Decimal)
    Public Property indApurIR As Nullable(Of Integer)

End Class
