''' <summary>
''' An accepted event that can be excluded (parametrosBusiness.Lista…Exclusao). pesquisaReciboForm
''' makes its grid columns from these properties in this order and captions them by position
''' (Selecione, Numero do Recibo, IDEsocial, Data e Hora, Protocolo), then reads numeroRecibo and
''' IDesocial of the double-clicked row by name.
''' </summary>
Public Class PesquisaRecibo
    Public Property descricao As String
    Public Property numeroRecibo As String
    Public Property IDesocial As String
    Public Property dataHora As Date?
    Public Property Protocolo As String
    Public Property Nome As String
End Class
