''' <summary>
''' Nested in S5001IdeEstabLot, it holds lists of S5001InfoBaseCS, S5001CalcTerc and S5001InfoPerRef
''' records, and each list is Nothing until assigned.
''' </summary>
Public Class S5001InfoCategIncid

    Public Property IDEsocial As String
    Public Property matricula As String
    Public Property codCateg As Nullable(Of Integer)
    Public Property indSimples As Nullable(Of Integer)

    Public Property listaInfoBaseCS As List(Of S5001InfoBaseCS)
    Public Property listaCalcTerc As List(Of S5001CalcTerc)
    Public Property listaInfoPerRef As List(Of S5001InfoPerRef)
End Class
