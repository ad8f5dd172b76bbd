''' <summary>
''' Pairs three string ids with three Boolean? flags, so each flag may be True, False or unset.
''' </summary>
Public Class S5002ControleExclusao
    Public Property idEsocial As String
    Public Property idEvento As String
    Public Property idEsocialEvento As String
    Public Property S5002Excluido As Boolean?
    Public Property S1210Excluido As Boolean?
    Public Property S3000Excluido As Boolean?
End Class
