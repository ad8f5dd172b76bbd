''' <summary>
''' Termination event (evtDeslig) for one worker, with its submission and processing status.
''' Nullable members stay Nothing until set, and no list is initialised.
''' </summary>
Public Class S2299Mapping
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
    Public Property tpRegTrab As Integer?
    Public Property tpRegPrev As Integer?
    Public Property mtvDeslig As String
    Public Property dtDeslig As Date?
    Public Property dtAvPrv As Date?
    Public Property indPagtoAPI As String
    Public Property dtProjFimAPI As Date?
    Public Property pensAlim As Integer?
    ''' <summary>
    ''' The generator writes it through IntegerToString, so it is held as a whole number.
    ''' </summary>
    Public Property percAliment As Integer?
    Public Property vrAlim As Decimal?
    Public Property nrProcTrab As String
    Public Property listaInfoInterm As List(Of S2299InfoInterm)
    Public Property listaObservacoes As List(Of S2299Observacoes)
    Public Property tpInsc_vinc As Integer?
    Public Property nrInsc_vinc As String
    Public Property cpfSubstituto As String
    Public Property dtNascto As Date?
    Public Property novoCPF As String
    Public Property listaDmDev As List(Of S2299DmDev)
    ''' <summary>
    ''' Text, because the generator tests it with String.IsNullOrEmpty. It is set from RetornaIndMv
    ''' only for workers with pay from other employers, and stays Nothing otherwise.
    ''' </summary>
    Public Property indMV As String
    Public Property listaRemunOutrEmpr As List(Of S2299RemunOutrEmpr)
    Public Property nrProcJud As String
    Public Property dtFimQuar As Date?
    Public Property listaConsigFGTS As List(Of S2299ConsigFGTS)

    Public Property IdESocial As String
    Public Property Protocolo As String
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property idTipoRetorno As Integer?
    Public Property numeroRecibo As String
    Public Property IDOperacao As Integer?
    Public Property dataHora As Date?
    Public Property Usuario As String
    Public Property Maquina As String
    Public Property excluido As Boolean?
    Public Property versaoEsocial As String
End Class

''' <summary>
''' One pay statement of the termination. Its establishments are in listaInfoPerApur_IdeEstabLot.
''' </summary>
Public Class S2299DmDev
    Public Property IDTrabalhador As Integer?
    Public Property cpf As String
    Public Property ideDmDev As String
    Public Property categoriaEsocial As Integer?
    Public Property dtPgto As Date?
    Public Property listaInfoPerApur_IdeEstabLot As List(Of S2299InfoPerApur_IdeEstabLot)
End Class

Public Class S2299InfoPerApur_IdeEstabLot
    Public Property IDTrabalhador As Integer?
    Public Property cpf As String
    Public Property ideDmDev As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property codLotacao As String
    Public Property listaDetVerbas As List(Of S2299InfoPerApur_DetVerbas)
    Public Property grauExp As Integer?
    Public Property indSimples As Integer?
End Class

Public Class S2299InfoInterm
    Public Property idEsocial As String
    Public Property dia As Integer?
End Class

Public Class S2299Observacoes
    Public Property observacao As String
End Class
