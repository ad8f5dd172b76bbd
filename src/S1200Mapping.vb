''' <summary>
''' One worker's payroll event for a period (evtRemun), plus the reporting service's submission
''' and processing status. Nullable members stay Nothing until set, and no list is initialised.
''' </summary>
Public Class S1200Mapping
    Public Property indRetif As Nullable(Of Integer)
    Public Property nrRecibo As String
    Public Property indApuracao As Nullable(Of Integer)
    Public Property perApur As String
    Public Property indGuia As Nullable(Of Integer)

    Public Property tpAmb As Nullable(Of Integer)
    Public Property procEmi As Nullable(Of Integer)
    Public Property verProc As String

    Public Property tpInsc As Nullable(Of Integer)
    Public Property nrInsc As String

    Public Property cpf As String
    Public Property nome As String
    Public Property indMV As Nullable(Of Integer)
    Public Property listaRemunOutrEmpr As List(Of S1200RemunOutrEmpr)

    Public Property nmTrab As String
    Public Property dtNascto As Nullable(Of Date)
    Public Property tpInsc_sucessaoVinc As Nullable(Of Integer)
    Public Property nrInsc_sucessaoVinc As String
    Public Property matricAnt As String
    Public Property dtAdm As Nullable(Of Date)
    Public Property observacao As String

    Public Property listaProcJudTrab As List(Of S1200ProcJudTrab)
    Public Property listaInfoInterm As List(Of S1200InfoInterm)
    Public Property listaDmDev As List(Of S1200Dmdev)

    Public Property IdESocial As String
    Public Property Protocolo As String
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property idTipoRetorno As Nullable(Of Integer)
    Public Property numeroRecibo As String
    Public Property IDOperacao As Nullable(Of Integer)
    Public Property dataHora As Nullable(Of Date)
    Public Property Usuario As String
    Public Property Maquina As String
    Public Property excluido As Nullable(Of Boolean)
End Class

Public Class S1200RemunOutrEmpr
    Public Property IDEsocial As String
    Public Property cpf As String
    Public Property tpInsc As Nullable(Of Integer)
    Public Property nrInsc As String
    Public Property codCateg As Nullable(Of Integer)
    Public Property vlrRemunOE As Nullable(Of Decimal)
End Class

Public Class S1200ProcJudTrab
    Public Property tpTrib As Nullable(Of Integer)
    Public Property nrProcJud As String
    Public Property codSusp As Nullable(Of Integer)
End Class

Public Class S1200InfoInterm
    Public Property dia As Nullable(Of Integer)
End Class

''' <summary>
''' One pay statement of the worker. Its establishments are held in listaInfoPerApurIdeEstabLot
''' and earlier-period data in listaInfoPerAntIdeAdc.
''' </summary>
Public Class S1200Dmdev
    Public Property IdEsocial As String
    Public Property cpf As String
    Public Property ideDmDev As String
    Public Property codCateg As Nullable(Of Integer)
    Public Property dtPgto As Nullable(Of Date)
    Public Property listaInfoPerApurIdeEstabLot As List(Of S1200InfoPerApurIdeEstabLot)
    Public Property listaInfoPerAntIdeAdc As List(Of S1200InfoPerAntIdeAdc)
    Public Property codCBO As String
    Public Property natAtividade As Nullable(Of Integer)
    Public Property qtdDiasTrab As Nullable(Of Integer)
End Class

''' <summary>
''' Establishment and allocation level of a statement. cpf, ideDmDev and categoriaEsocial are the
''' keys that place flat query rows under their statement.
''' </summary>
Public Class S1200InfoPerApurIdeEstabLot
    Public Property IDEsocial As String
    Public Property IDTrabalhador As Nullable(Of Integer)
    Public Property cpf As String
    Public Property ideDmDev As String
    Public Property categoriaEsocial As Nullable(Of Integer)
    Public Property tpInsc As Nullable(Of Integer)
    Public Property nrInsc As String
    Public Property codLotacao As String
    Public Property qtdDiasAv As Nullable(Of Integer)
    Public Property listaRemunPerApur As List(Of S1200RemunPerApur)
End Class
