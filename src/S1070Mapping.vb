''' <summary>
''' Process table event (evtTabProcesso) fields with their submission and processing status. ID
''' is the payroll process key that links the suspension rows; listaInfoSusp is Nothing until
''' assigned.
''' </summary>
Public Class S1070Mapping
    Public Property ID As Nullable(Of Integer)
    Public Property TpProc As Nullable(Of Integer)
    Public Property NrProc As String
    Public Property IniValid As String
    ''' <summary>
    ''' Text, because the generator tests it with String.IsNullOrEmpty before comparing it with 2.
    ''' </summary>
    Public Property IndAutoria As String
    Public Property IndMatProc As Nullable(Of Integer)
    Public Property Observacao As String
    Public Property ufVara As String
    Public Property CodMunic As Nullable(Of Integer)
    Public Property IdVara As Nullable(Of Integer)
    Public Property listaInfoSusp As List(Of S1070InfoSusp)

    Public Property IdESocial As String
    Public Property Protocolo As String
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property SituacaoEnvio As String
    Public Property idTipoRetorno As Nullable(Of Integer)
    Public Property numeroRecibo As String
    Public Property IDOperacao As Nullable(Of Integer)
    Public Property dataHora As Nullable(Of Date)
End Class

''' <summary>
''' A suspension of a process. The codes are text as in S1070InfoSusp, so "02" keeps its zero.
''' </summary>
Public Class S1070InfoSusp
    Public Property IdESocial As String
    Public Property IDProcesso As Nullable(Of Integer)
    Public Property CodSusp As String
    Public Property IndSusp As String
    Public Property DtDecisao As Nullable(Of Date)
    Public Property IndDeposito As String
End Class
