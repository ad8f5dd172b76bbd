''' <summary>
''' Flat record with no behavior: identifying and period fields, several nullable decimal amounts,
''' and status fields for a submission and its response.
''' </summary>
Public Class S1270Mapping
    Public Property Id As String
    Public Property indRetif As Integer?
    Public Property nrRecibo As String
    Public Property indApuracao As Integer?
    Public Property perApur As String
    Public Property tpAmb As Integer?
    Public Property procEmi As String
    Public Property verProc As String
    ''' <summary>
    ''' Unlike most numeric fields here, tpInsc_ is a non-nullable Integer, so it reads 0 rather
    ''' than Nothing when never set.
    ''' </summary>
    Public Property tpInsc_ As Integer
    Public Property nrInsc As String
    Public Property tpInsc_remunAvNP As String
    Public Property nrInsc_remunAvNP As String
    Public Property codLotacao As String
    Public Property vrBcCp00 As Decimal?
    Public Property vrBcCp15 As Decimal?
    Public Property vrBcCp20 As Decimal?
    Public Property vrBcCp25 As Decimal?
    Public Property vrBcCp13 As Decimal?
    Public Property vrBcFgts As Decimal?
    Public Property vrDescCP As Decimal?
    Public Property IdESocial As String
    Public Property Protocolo As String
    ''' <summary>
    ''' A plain Boolean, so it reads False until a value is stored.
    ''' </summary>
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property SituacaoEnvio As String
End Class
