''' <summary>
''' A job of the payroll (AFPAI06), as CargoBusiness.List reads it.
''' </summary>
Public Class Cargo
    Public Property codfun As Integer?
    Public Property descricao As String
    Public Property CBO As String
    Public Property acumCargo As String
    Public Property contagemEsp As Integer?
    Public Property dedicExcl As String
End Class
