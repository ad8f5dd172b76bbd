''' <summary>
''' Plain data holder for one S2240Mapping.listaRespReg entry, repeating the IDTrabalhador and
''' IDRisco keys that S2240Mapping also carries.
''' </summary>
Public Class S2240RespReg
    Public Property IDTrabalhador As Nullable(Of Integer)
    Public Property IDRisco As Nullable(Of Integer)

    Public Property IdEsocial As String
    Public Property cpfResp As String
    Public Property ideOC As Integer?
    Public Property dscOC As String
    Public Property nrOC As String
    Public Property ufOC As String
End Class
