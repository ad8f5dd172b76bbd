''' <summary>
''' Holds one flat record of values with no behavior of its own; every member is an auto-implemented
''' read-write property that callers may fill and read in any order. Names that occur more than once
''' carry a suffix, _nfs or _infoProcJ, so the object holds a single value for each of these names.
''' </summary>
Public Class S1250Mapping
    Property Id As String
    ''' <summary>
    ''' Integer and Date properties are value types, so an unset member reads as 0 or Date.MinValue
    ''' and cannot be told apart from one set to that value.
    ''' </summary>
    Property indRetif As Integer
    Property nrRecibo As String
    Property indApuracao As Integer
    Property perApur As String
    Property tpAmb As Integer
    Property procEmi As Integer
    Property verProc As String
    Property tpInsc As Integer
    Property nrInsc As String
    Property tpInscAdq As Integer
    Property nrInscAdq As String
    Property indAquis As Integer
    Property vlrTotAquis As Integer
    Property tpInscProd As Integer
    Property nrInscProd As String
    Property vlrBruto As Integer
    Property vrCPDescPR As Integer
    Property vrRatDescPR As Integer
    Property vrSenarDesc As Integer
    Property indOpcCP As Integer
    Property serie As String
    Property nrDocto As String
    Property dtEmisNF As Date
    Property vlrBruto_nfs As Integer
    Property vrCPDescPR_nfs As Integer
    Property vrRatDescPR_nfs As Integer
    Property vrSenarDesc_nfs As Integer
    Property nrProcJud As String
    Property codSusp As Integer
    Property vrCPNRet As Integer
    Property vrRatNRet As Integer
    Property vrSenarNRet As Integer
    Property nrProcJud_infoProcJ As String
    Property codSusp_infoProcJ As Integer
    Property vrCPNRet_infoProcJ As Integer
    Property vrRatNRet_infoProcJ As Integer
    Property vrSenarNRet_infoProcJ As Integer

    Property IdESocial As String
    Property Protocolo As String
    Property retornoProcessamento As Boolean
    Property mensagemProcessamento As String
    Property SituacaoEnvio As String

End Class
