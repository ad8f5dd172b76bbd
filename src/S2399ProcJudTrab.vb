''' <summary>
''' Property bag; tpTrib and codSusp are nullable, while ID and nrProcJud are strings.
''' </summary>
Public Class S2399ProcJudTrab

    Public Property ID As String
    Public Property tpTrib As Integer?
    Public Property nrProcJud As String
    Public Property codSusp As Long?

End Class
