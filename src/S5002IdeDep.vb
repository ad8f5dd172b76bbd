''' <summary>
''' Data holder for one cpfDep entry under an idEsocial; dtNascto is nullable, so a date that was
''' never set stays Nothing.
''' </summary>
Public Class S5002IdeDep
    Public Property idEsocial As String
    Public Property cpfDep As String
    Public Property depIRRF As String
    Public Property dtNascto As Date?
    Public Property nome As String
    Public Property tpDep As String
    Public Property descrDep As String
End Class
