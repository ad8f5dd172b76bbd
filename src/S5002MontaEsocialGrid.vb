''' <summary>
''' Flat row of text fields plus IDTipo and valor, both nullable. The tipoDescricao text is stored
''' separately beside IDTipo.
''' </summary>
Public Class S5002MontaEsocialGrid
    Public Property idEsocial As String
    Public Property cpf As String
    Public Property categoria As String
    Public Property IDTipo As Integer?
    Public Property ideDmDev As String
    Public Property tipoDescricao As String
    Public Property valor As Decimal?
End Class
