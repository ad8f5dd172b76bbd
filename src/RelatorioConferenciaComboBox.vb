''' <summary>
''' An entry of the conference-report combo (S5001 … S5013): evento is the value, nome ("evento -
''' Descricao") the text shown.
''' </summary>
Public Class RelatorioConferenciaComboBox
    Public Property evento As String
    Public Property nome As String
End Class
