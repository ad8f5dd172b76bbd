''' <summary>
''' Carries a flat record of auto-implemented properties with no behaviour; every value is set and
''' read directly by callers, and nothing here validates, links or orders the fields.
''' </summary>
Public Class S2260Mapping
    Public Property Id As String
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
    Public Property codConv As String
    ''' <summary>
    ''' Each of these three dates is nullable, so any of them may be left as Nothing independently;
    ''' no rule here keeps dtFim after dtInicio.
    ''' </summary>
    Public Property dtInicio As Date?
    Public Property dtFim As Date?
    Public Property dtPrevPgto As Date?
    Public Property codHorContrat As String
    Public Property dscJornada As String
    Public Property indLocal As Integer?
    Public Property tpLograd As String
    Public Property dscLograd As String
    Public Property nrLograd As String
    Public Property complem As String
    Public Property bairro As String
    Public Property cep As String
    ''' <summary>
    ''' Typed as Integer? while the neighbouring address fields are strings, so an unset value stays
    ''' Nothing rather than 0.
    ''' </summary>
    Public Property codMunic As Integer?
    Public Property uf As String
    Public Property IdESocial As String
    Public Property Protocolo As String
    ''' <summary>
    ''' Non-nullable, so it defaults to False until assigned.
    ''' </summary>
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property SituacaoEnvio As String
End Class
