''' <summary>
''' Plain data row keyed by IDEsocial, cpf and ideDmDev. It holds a non-nullable referencia, plus
''' IDTipo and valor, which can be Nothing.
''' </summary>
Public Class S5002ComparaAuxiliar

    Public Property IDEsocial As String
    Public Property referencia As Integer
    Public Property cpf As String
    Public Property ideDmDev As String
    Public Property IDTipo As Integer?
    Public Property valor As Decimal?

End Class
