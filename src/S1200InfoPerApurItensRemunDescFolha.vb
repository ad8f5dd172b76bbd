''' <summary>
''' Reached through the descFolha property of an S1200InfoPerApurItensRemun row. It has its own
''' IDEsocial, IDTrabalhador, ideTabRubr and natRubr fields, and IDTrabalhador and tpDesc can be
''' Nothing.
''' </summary>
Public Class S1200InfoPerApurItensRemunDescFolha
    Public Property IDEsocial As String
    Public Property IDTrabalhador As Nullable(Of Integer)
    Public Property ideTabRubr As String
    Public Property natRubr As String
    Public Property tpDesc As Nullable(Of Integer)
    Public Property instFinanc As String

    Public Property nrDoc As String
    Public Property observacao As String

End Class
