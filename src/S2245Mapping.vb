''' <summary>
''' Training and qualification event (evtTreiCap) fields with their identification.
''' listaIdeProfResp is Nothing until assigned.
''' </summary>
Public Class S2245Mapping
    Public Property indRetif As Integer?
    Public Property nrRecibo As String
    Public Property tpAmb As Integer?
    Public Property procEmi As Integer?
    Public Property verProc As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property cpfTrab As String
    Public Property nisTrab As String
    Public Property matricula As String
    Public Property codCateg As Integer?
    Public Property codTreiCap As String
    Public Property obsTreiCap As String
    Public Property dtTreiCap As Date?
    Public Property durTreiCap As Integer?
    Public Property modTreiCap As Integer?
    Public Property tpTreiCap As Integer?
    Public Property listaIdeProfResp As List(Of S2245ideProfResp)

    Public Property IdESocial As String
    Public Property dataHora As Date?
End Class

''' <summary>
''' A professional responsible for the training. cpfProf is written only when nacProf is 1.
''' </summary>
Public Class S2245ideProfResp
    Public Property cpfProf As String
    Public Property nmProf As String
    Public Property tpProf As Integer?
    Public Property formProf As String
    Public Property codCBO As String
    Public Property nacProf As Integer?
End Class
