''' <summary>
''' Holds an IDEsocial and ideDmDev pair with tpInfoIR and valor, both nullable.
''' </summary>
Public Class S5002InfoIR

    Public Property IDEsocial As String
    Public Property ideDmDev As String
    Public Property tpInfoIR As Integer?
    Public Property valor As Decimal?


End Class
