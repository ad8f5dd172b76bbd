''' <summary>
''' Plain property bag without logic; its two integers are nullable, and its strings stay Nothing
''' until assigned.
''' </summary>
Public Class S2399DetVerbasDescFolha

    Public Property IDEsocial As String
    Public Property IDTrabalhador As Integer?
    Public Property ideTabRubr As String
    Public Property natRubr As String
    Public Property tpDesc As Integer?
    Public Property instFinanc As String
    Public Property nrDoc As String
    Public Property observacao As String

End Class
