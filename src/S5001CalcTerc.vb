''' <summary>
''' Holds one identifier string, a nullable integer tpCR code and two nullable decimal amounts.
''' </summary>
Public Class S5001CalcTerc

    Public Property IDEsocial As String
    Public Property tpCR As Nullable(Of Integer)
    Public Property vrCsSegTerc As Nullable(Of Decimal)
    Public Property vrDescTerc As Nullable(Of Decimal)


End Class
