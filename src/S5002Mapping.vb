''' <summary>
''' One S5002 event: header fields, a list of S5002DmDev entries and an S5002InfoIRComplem, followed
''' by processing and audit fields.
''' </summary>
Public Class S5002Mapping
    Public Property IDEvento As String
    Public Property nrRecArqBase As String
    Public Property perApur As String
    Public Property verProc As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property cpf As String
    ''' <summary>
    ''' Starts as Nothing, so a list must be assigned before entries are added.
    ''' </summary>
    Public Property listaDmDev As List(Of S5002DmDev)
    Public Property infoIRComplem As S5002InfoIRComplem


    ''' <summary>
    ''' retornoProcessamento below is a plain Boolean and reads False until set, while excluido is
    ''' Boolean? and can stay Nothing.
    ''' </summary>
    Public Property IdESocial As String
    Public Property Protocolo As String
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property idTipoRetorno As Integer?
    Public Property numeroRecibo As String
    Public Property nome As String
    Public Property IDOperacao As Integer?
    Public Property dataHora As Date?
    Public Property Usuario As String
    Public Property Maquina As String
    Public Property excluido As Boolean?
    Public Property versaoEsocial As String

    Public Property IDEsocialEvento As String
    Public Property tpAmb As Integer?
End Class
