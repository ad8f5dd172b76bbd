''' <summary>
''' Acts as the root of the S5001 object graph, with identification fields first, then lists of
''' child records, then processing-status, user, machine and timestamp fields. Through
''' listaIdeEstabLot it reaches S5001InfoCategIncid items, which hold their own lists, so
''' S5001InfoBaseCS and S5001CalcTerc values sit three levels below this class. No list is created
''' here, so each stays Nothing until it is assigned and needs a check before iteration. Nullable
''' properties keep an absent value distinct from zero or False, whereas retornoProcessamento is a
''' plain Boolean that defaults to False.
''' </summary>
Public Class S5001Mapping
    Public Property IDEvento As String
    Public Property IDTrabalhador As Nullable(Of Integer)

    Public Property nome As String
    Public Property nrRecArqBase As String
    Public Property indApuracao As Nullable(Of Integer)
    Public Property perApur As String
    Public Property verProc As String


    Public Property tpInsc As Nullable(Of Integer)
    Public Property nrInsc As String
    Public Property Cpf As String

    Public Property tpInsc_sucessaoVinc As Nullable(Of Integer)
    Public Property nrInsc_sucessaoVinc As String

    Public Property matricAnt As String
    Public Property dtAdm As Nullable(Of Date)

    Public Property listainfoInterm As List(Of S5001InfoInterm)
    Public Property listaInfoComplCont As List(Of S5001InfoComplCont)

    Public Property listaProcJudTrab As List(Of S5001ProcJudTrab)
    Public Property listaInfoCpCalc As List(Of S5001InfoCpCalc)

    Public Property listaIdeEstabLot As List(Of S5001IdeEstabLot)


    Public Property IdESocial As String
    Public Property Protocolo As String
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    ''' <summary>       
    ''' 4 – Erro
    ''' 5 – Advertencia
    ''' </summary>
    Public Property idTipoRetorno As Nullable(Of Integer)
    Public Property numeroRecibo As String

    Public Property IDOperacao As Nullable(Of Integer)


    Public Property dataHora As Nullable(Of DateTime)
    Public Property Usuario As String
    Public Property Maquina As String
    Public Property excluido As Nullable(Of Boolean)

    Public Property versaoEsocial As String
    Public Property IDEsocialEvento As String
    Public Property tpAmb As Nullable(Of Integer)


End Class
