''' <summary>
''' Pay item table event (evtTabRubrica) fields with their submission and processing status. The
''' three process lists are Nothing until assigned.
''' </summary>
Public Class S1010Mapping
    ''' <summary>
    ''' Text, so a code such as "0010" keeps its leading zeros; the process rows' codRubr is matched
    ''' against this value.
    ''' </summary>
    Public Property CodRubr As String
    Public Property IdeTabRubr As String
    Public Property IniValid As String
    Public Property FimValid As String
    Public Property dscRubr As String
    Public Property natRubr As Nullable(Of Integer)
    Public Property tpRubr As Nullable(Of Integer)
    ''' <summary>
    ''' The incidence codes are strings rather than numbers, so a two-digit code keeps its leading
    ''' zero and an unset one is Nothing, not 0.
    ''' </summary>
    Public Property codIncCP As String
    Public Property codIncIRRF As String
    Public Property codIncFGTS As String
    Public Property codIncCPRP As String
    Public Property codIncPisPasep As String
    ''' <summary>
    ''' tetoRemun is also text, so no numeric type or range check applies to it.
    ''' </summary>
    Public Property tetoRemun As String
    Public Property observacao As String

    ''' <summary>
    ''' Each list has its own row shape: CP rows add tpProc and extDecisao, IRRF rows hold nrProc
    ''' and codSusp, and FGTS rows hold only nrProc.
    ''' </summary>
    Public Property listaideProcessoCP As List(Of S1010ideProcessoCP)
    Public Property listaideProcessoIRRF As List(Of S1010ideProcessoIRRF)
    Public Property listaideProcessoFGTS As List(Of S1010ideProcessoFGTS)

    Public Property tpAmb As Nullable(Of Integer)
    Public Property procEmi As Nullable(Of Integer)
    Public Property verProc As String
    Public Property tpInsc As Nullable(Of Integer)
    Public Property nrInsc As String

    Public Property IdESocial As String
    Public Property Protocolo As String
    ''' <summary>
    ''' Being a non-nullable Boolean, this starts False, unlike the Nullable status fields around it
    ''' that start as Nothing.
    ''' </summary>
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property SituacaoEnvio As String
    Public Property idTipoRetorno As Nullable(Of Integer)
    Public Property numeroRecibo As String
    Public Property IDOperacao As Nullable(Of Integer)
    Public Property dataHora As Nullable(Of Date)
    Public Property Usuario As String
    Public Property Maquina As String
End Class

''' <summary>
''' Rows of S1010ideProcessoCP. codRubr is filled only from the payroll query, to attach the
''' process to its item.
''' </summary>
Public Class S1010ideProcessoCP
    Public Property IDEsocial As String
    Public Property codRubr As String
    ''' <summary>
    ''' tpProc and extDecisao are Nullable, so an absent value stays Nothing rather than reading as
    ''' 0.
    ''' </summary>
    Public Property tpProc As Nullable(Of Integer)
    Public Property nrProc As String
    Public Property extDecisao As Nullable(Of Integer)
    Public Property codSusp As String
End Class

''' <summary>
''' IRRF process rows carry no process type or decision extent, only the process number and
''' suspension code.
''' </summary>
Public Class S1010ideProcessoIRRF
    Public Property IDEsocial As String
    Public Property codRubr As String
    Public Property nrProc As String
    Public Property codSusp As String
End Class

''' <summary>
''' FGTS process rows keep only the process number beside the two ids.
''' </summary>
Public Class S1010ideProcessoFGTS
    Public Property IDEsocial As String
    Public Property CodRubr As String
    Public Property nrProc As String
End Class
