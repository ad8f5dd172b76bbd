''' <summary>
''' One ideDmDev entry with its payment data and three child lists, which are Nothing until a caller
''' assigns them.
''' </summary>
Public Class S5002DmDev

    Public Property IDEsocial As String
    Public Property perRef As String
    Public Property ideDmDev As String
    Public Property tpPgto As Integer?
    Public Property dtPgto As Date?
    Public Property codCateg As Integer?
    Public Property listaInforIR As List(Of S5002InfoIR)
    Public Property listaTotApurMen As List(Of S5002TotApurMen)
    Public Property listaTotApurDia As List(Of S5002TotApurDia)
End Class
