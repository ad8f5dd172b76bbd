''' <summary>
''' A row of DeparaMatriculas: a previous registration and the payroll registration it maps to.
''' </summary>
Public Class DeparaMatricula
    Public Property id As Integer
    Public Property idMatriculaAnterior As String
    Public Property idMatriculaBW As Integer?
End Class
