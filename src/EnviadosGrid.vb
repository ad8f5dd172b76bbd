''' <summary>
''' A row of the sent-events grid, built by PrincipalForm.MONTA_ENVIADO_GRID. The grid makes its
''' columns from these properties in this order and captions them by position (Sel, Evento, Inicio Da
''' Validade, Operacao, Descricao, Status, IdESocial, Protocolo, Número do Recibo), and looks up
''' Evento and IdESocial by name. The ticked rows go to retificação and exclusão.
''' </summary>
Public Class EnviadosGrid
    Public Property Selecione As Boolean
    Public Property Evento As String
    Public Property IniValid As String
    Public Property Operacao As String
    Public Property Descricao As String
    Public Property Status As String
    Public Property IdESocial As String
    Public Property Protocolo As String
    Public Property numeroRecibo As String
    ''' <summary>
    ''' Not shown in the grid, so the captions above keep their positions.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property idTrabalhador As Integer?
End Class
