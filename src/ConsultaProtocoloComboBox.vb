''' <summary>
''' An entry of the ConsultaProtocoloForm event combo: evento is the value, nome ("evento -
''' Descricao") the text shown.
''' </summary>
Public Class ConsultaProtocoloComboBox
    Public Property evento As String
    Public Property nome As String
End Class
