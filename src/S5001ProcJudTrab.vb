''' <summary>
''' Records one nrProcJud and codSusp pair for a worker and an identifier.
''' </summary>
Public Class S5001ProcJudTrab
    Public Property IDTrabalhador As Nullable(Of Integer)
    Public Property IDEsocial As String
    Public Property nrProcJud As String
    Public Property codSusp As String
End Class
