''' <summary>
''' Termination event for a worker without employment bond (evtTSVTermino), with its submission
''' and processing status. Nullable members stay Nothing until set, and no list is initialised.
''' </summary>
Public Class S2399Mapping
    Public Property IDTrabalhador As Integer?
    Public Property indRetif As Integer?
    Public Property nrRecibo As String
    Public Property indGuia As Integer?
    Public Property tpAmb As Integer?
    Public Property procEmi As Integer?
    Public Property verProc As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property cpf As String
    Public Property nmTrab As String
    Public Property matricula As String
    Public Property codCateg As Integer?
    Public Property dtTerm As Date?
    Public Property mtvDesligTSV As String
    Public Property pensAlim As Integer?
    Public Property percAliment As Decimal?
    Public Property vrAlim As Decimal?
    Public Property nrProcTrab As String
    Public Property novoCPF As String
    ''' <summary>
    ''' Each S2399DmDev in this list carries its own list of S2399IdeEsatbLot, and each of those
    ''' carries S2399DetVerbas, so content nests three levels deep below this event.
    ''' </summary>
    Public Property listaDmDev As List(Of S2399DmDev)
    Public Property listaProcJudTrab As List(Of S2399ProcJudTrab)
    Public Property indMV As Integer?
    Public Property listaRemunOutrEmpr As List(Of S2399RemunoutEmpr)
    Public Property dtFimQuar As Date?

    Public Property IdESocial As String
    Public Property Protocolo As String
    ''' <summary>
    ''' Unlike its neighbours, retornoProcessamento is a plain Boolean, so it reads False until set
    ''' rather than Nothing.
    ''' </summary>
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property IDTipoRetorno As Integer?
    Public Property numeroRecibo As String
    Public Property IDOperacao As Integer?
    Public Property dataHora As Date?
    Public Property usuario As String
    Public Property maquina As String
    ''' <summary>
    ''' Being Boolean?, excluido has three states: Nothing, True and False.
    ''' </summary>
    Public Property excluido As Boolean?
    Public Property versaoEsocial As String
End Class

''' <summary>
''' One pay statement. IDTrabalhador and dtPgto are stored with it in S2399DmDev.
''' </summary>
Public Class S2399DmDev
    ''' <summary>
    ''' This IDTrabalhador is a separate value from S2399Mapping.IDTrabalhador, and nothing in these
    ''' classes keeps the two equal.
    ''' </summary>
    Public Property IDTrabalhador As Integer?
    Public Property ideDmDev As String
    Public Property dtPgto As Date?
    Public Property listaIdeEstabLot As List(Of S2399IdeEsatbLot)
End Class

''' <summary>
''' Groups S2399DetVerbas items under one tpInsc, nrInsc and codLotacao.
''' </summary>
Public Class S2399IdeEsatbLot
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property codLotacao As String
    Public Property listaDetVerbas As List(Of S2399DetVerbas)
    Public Property indSimples As Integer?
End Class

''' <summary>
''' The numeric members are Decimal?, so a missing quantity, factor or value stays Nothing instead
''' of 0, which keeps a value that was never given apart from a zero.
''' </summary>
Public Class S2399DetVerbas
    Public Property codRubr As String
    Public Property ideTabRubr As String
    Public Property qtdRubr As Decimal?
    Public Property fatorRubr As Decimal?
    Public Property vrRubr As Decimal?
    Public Property indApurIR As Integer?
End Class
