''' <summary>
''' Carries one nullable decimal valor tagged by matricula, ind13 and tpValor, and Nothing marks an
''' absent field.
''' </summary>
Public Class S5001InfoBaseCS

    Public Property IDEsocial As String
    Public Property matricula As String
    Public Property ind13 As Nullable(Of Integer)
    Public Property tpValor As Nullable(Of Integer)
    Public Property valor As Nullable(Of Decimal)


End Class
