''' <summary>
''' Flat record made only of auto-properties, with no logic of its own. Its numeric fields are
''' nullable, so a value that was never set stays Nothing rather than reading as zero, while cpf,
''' ideDmDev and INCIRRF are kept as strings.
''' </summary>
Public Class S5002IRRFFolha2

    Public Property cpf As String

    Public Property IDTrabalhador As Integer?

    Public Property categoriaEsocial As Integer?

    Public Property chapa As Integer?

    Public Property codVendes As Integer?

    Public Property ideDmDev As String

    Public Property IDTipoCalculo As Integer?

    Public Property qtdRubr As Integer?

    Public Property fatorRubr As Integer?

    Public Property vrRubr As Decimal?

    Public Property indApurIR As Integer?

    Public Property INCIRRF As String


End Class
