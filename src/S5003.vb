''' <summary>
''' Root of a tree of plain property holders with no logic. Each level reaches the next only through
''' a List property, which stays Nothing until assigned because no auto-property here has an
''' initializer, so check for Nothing before iterating.
''' </summary>
Public Class S5003IdeLotacao
    Public Property IdESocial As String
    Public Property codLotacao As String
    Public Property tpLotacao As String
    ''' <summary>
    ''' Nullable, so an absent value stays Nothing instead of defaulting to 0.
    ''' </summary>
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property ideEstab_id As String
    Public Property ideLotacao_id As String
    ''' <summary>
    ''' Each S5003InfoTrabFGTS also has its own ideLotacao_id string, so this key is stored on both
    ''' sides of the list.
    ''' </summary>
    Public Property listaInfoTrabFGTS As List(Of S5003InfoTrabFGTS)
End Class
Public Class S5003InfoTrabFGTS
    Public Property IdESocial As String
    Public Property matricula As String
    Public Property codCateg As Integer?
    Public property categOrig as Integer?
    Public Property tpRegTrab As Integer?
    Public Property remunSuc As String
    Public Property dtDeslig As Date?
    Public Property mtvDeslig As String
    Public Property dtTerm As Date?
    Public Property mtvDesligTSV As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property matricAnt As String
    Public Property dtAdm As Date?
    ''' <summary>
    ''' Current-period bases live here and earlier-period bases live in listaInfoBasePerAntE, each
    ''' with its own class chain ending in process numbers.
    ''' </summary>
    Public Property listaBasePerApur As List(Of S5003BasePerApur)
    Public Property listaInfoBasePerAntE As List(Of S5003InfoBasePerAntE)
    Public Property nrProcJud As String
    Public Property infoTrabFGTS_id As String
    Public Property ideLotacao_id As String
End Class
Public Class S5003BasePerApur
    Public Property IdESocial As String
    Public Property tpValor As Integer?
    Public Property indIncid As Integer?
    ''' <summary>
    ''' Decimal? keeps amounts exact and lets a missing value stay Nothing rather than 0.
    ''' </summary>
    Public Property remFGTS As Decimal?
    Public Property dpsFGTS As Decimal?
    Public Property listaDetRubrSusp As List(Of S5003DetRubrSusp)
    
    Public Property infoBaseFgts_id As String
End Class
Public Class S5003DetRubrSusp
    Public Property IdESocial As String
    Public Property codRubr As String
    Public Property ideTabRubr As String
    Public Property vrRubr As Decimal?

    Public Property listaIdeProcessoFGTS As List(Of S5003IdeProcessoFGTS)

    Public Property detRubrSusp_id As String
    Public Property basePerApur_Id As String
End Class
Public Class S5003IdeProcessoFGTS
    Public Property IdESocial As String
    Public Property IDdetRubrSusp As String
    Public Property nrProc As String
End Class
''' <summary>
''' Starts the earlier-period chain. perRef is a String, so no date parsing or checking happens
''' here.
''' </summary>
Public Class S5003InfoBasePerAntE
    Public Property ID As String
    Public Property IdESocial As String
    Public Property IDInfoTrabFGTS As String
    Public Property perRef As String
    Public Property listaBasePerAntE As List(Of S5003BasePerAntE)
End Class
Public Class S5003BasePerAntE
    Public Property IdESocial As String
    Public Property IDInfoBasePerAntE As String
    Public Property tpValorE As Integer?
    Public Property indIncidE As Integer?
    Public Property remFGTSE As Decimal?
    Public Property dpsFGTSE As Decimal?
    ''' <summary>
    ''' Holds S5003DetRubrSuspAnt, not S5003DetRubrSusp, so the two branches cannot share instances.
    ''' </summary>
    Public Property listaDetRubrSusp As List(Of S5003DetRubrSuspAnt)
End Class
Public Class S5003DetRubrSuspAnt
    Public Property IdESocial As String
    Public Property IDBasePerApur As String
    Public Property codRubr As String
    Public Property ideTabRubr As String
    Public Property vrRubr As Decimal?

    Public Property listaIdeProcessoFGTS As List(Of S5003IdeProcessoFGTSAnt)
End Class
''' <summary>
''' Has the same three fields as S5003IdeProcessoFGTS but is a distinct type, so values must be
''' copied between them.
''' </summary>
Public Class S5003IdeProcessoFGTSAnt
    Public Property IdESocial As String
    Public Property IDdetRubrSusp As String
    Public Property nrProc As String
End Class
