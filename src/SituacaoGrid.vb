''' <summary>
''' A row of the pending-events grid, built by PrincipalForm.MONTA_SITUACAO_GRID. The grid makes its
''' columns from these properties in this order and captions them by position (Sel, Evento, Operacao,
''' Descricao, Status, IDSocial, Protocolo), and looks up Evento and IDSocial by name.
''' </summary>
Public Class SituacaoGrid
    Public Property Selecione As Boolean
    Public Property Evento As String
    Public Property Operacao As String
    Public Property Descricao As String
    Public Property Status As String
    Public Property IDSocial As String
    Public Property Protocolo As String
End Class
