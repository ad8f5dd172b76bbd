''' <summary>
''' Root of a nested chain running through S1200IdePeriodo and S1200RemunPerAnt down to
''' S1200InfoperAntItensRemun rows; dtAcConv can be Nothing.
''' </summary>
Public Class S1200InfoPerAntIdeAdc
    Public Property ID As String

    Public Property dtAcConv As Nullable(Of DateTime)
    Public Property tpAcConv As String
    Public Property dsc As String
    Public Property remunSuc As String

    Public Property listaIdePeriodo As List(Of S1200IdePeriodo)


End Class
