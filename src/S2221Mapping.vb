''' <summary>
''' Toxicological exam event (evtToxic) fields with their identification.
''' </summary>
Public Class S2221Mapping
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
    Public Property dtExame As Date?
    Public Property cnpjLab As String
    Public Property codSeqExame As String
    Public Property nmMed As String
    Public Property nrCRM As String
    Public Property ufCRM As String
    ''' <summary>
    ''' "S" or "N"; the laboratory and doctor are written only for "N".
    ''' </summary>
    Public Property indRecusa As String

    Public Property IdESocial As String
    Public Property dataHora As Date?
End Class
