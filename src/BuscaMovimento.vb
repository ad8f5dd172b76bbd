''' <summary>
''' A payroll Movimento: its id, payment date and calculation type. Matched with the first part of
''' an ideDmDev.
''' </summary>
Public Class BuscaMovimento
    Public Property Id As String
    Public Property dataPagamento As Date?
    Public Property idTipoCalculo As Integer?
    ''' <summary>The Movimento id, under the name ListFiltro matches the first part of an ideDmDev with.</summary>
    Public ReadOnly Property ideDmDev As String
        Get
            Return Id
        End Get
    End Property
    Public Property Mes As String
End Class
