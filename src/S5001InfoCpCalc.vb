''' <summary>
''' Holds an identifier, a nullable tpCR code and two nullable decimal amounts.
''' </summary>
Public Class S5001InfoCpCalc

    Public Property IDEsocial As String
    Public Property tpCR As Nullable(Of Integer)
    Public Property vrCpSeg As Nullable(Of Decimal)
    Public Property vrDescSeg As Nullable(Of Decimal)


End Class
