''' <summary>
''' Flat row keyed by IDEsocial, ideDmDev and cpf. It holds nullable IDTipo and valor, with
''' descricao text.
''' </summary>
Public Class S5002MontaFolhaGrid
    Public Property IDEsocial As String
    Public Property IDTipo As Integer?
    Public Property ideDmDev As String
    Public Property cpf As String
    Public Property descricao As String
    Public Property valor As Decimal?
End Class
