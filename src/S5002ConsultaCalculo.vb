''' <summary>
''' Holds one record as auto-implemented properties with no methods, validation or shared state.
''' Every property is a String except the Integer Firma, so fields such as Valor, Horas and
''' SalarioBase are kept as text; unset strings stay Nothing and Firma defaults to 0.
''' </summary>
Public Class S5002ConsultaCalculo

    Public Property Codigo As String

    Public Property Firma As Integer

    Public Property Nome As String

    Public Property Horas As String

    Public Property Vencimento As String

    Public Property Desconto As String

    Public Property Liquido As String

    Public Property Item As String

    Public Property Descricao As String

    Public Property Valor As String

    Public Property FaixaINSS As String

    Public Property FaixaIRRF As String

    Public Property TIPO As String

    Public Property LETRA As String

    Public Property CODTAB As String

    Public Property CodTabela As String

    Public Property Ocultohollerith As String

    Public Property INCINSS As String

    Public Property INCIRRF As String

    Public Property INCFGTS As String

    Public Property SalarioBase As String

    Public Property IncRPPS As String

    Public Property Rescisao As String

End Class
