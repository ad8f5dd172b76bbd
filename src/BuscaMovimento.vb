''' <summary>
''' A payroll Movimento: its id, payment date and calculation type. Matched with the first part of
''' an ideDmDev.
''' </summary>
Public Class BuscaMovimento
    Public Property Id As String
    Public Property dataPagamento As Date?
    Public Property idTipoCalculo As Integer?
    Public Property ideDmDev As String
    Public Property Mes As String
End Class
