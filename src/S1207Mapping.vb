''' <summary>
''' Plain data holders with no logic. S1207Mapping holds header fields, processing-result fields and
''' audit fields, plus a list of S1207DmDev. Each S1207DmDev holds one list of establishment entries
''' and one list of period entries. IDTrabalhador, cpf and ideDmDev are repeated on parent and child
''' objects, and nothing here keeps those copies equal.
''' </summary>
Public Class S1207Mapping


    Public Property IDTrabalhador As Integer?
    Public Property nome As String
    Public Property indRetif As Integer?
    Public Property nrRecibo As String
    Public Property indApuracao As Integer?
    Public Property perApur As String
    Public Property tpAmb As Integer?
    Public Property procEmi As Integer?
    Public Property verProc As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property Cpf As String
    ''' <summary>
    ''' Not initialized by the class; the list is Nothing until a caller assigns one.
    ''' </summary>
    Public Property listaDmDev As List(Of S1207DmDev)
    Public Property IdESocial As String
    Public Property Protocolo As String
    ''' <summary>
    ''' This is a plain Boolean, so it defaults to False when never set, whereas excluido is
    ''' Boolean? and can be Nothing.
    ''' </summary>
    Public Property retornoProcessamento As Boolean
    Public Property mensagemProcessamento As String
    Public Property idTipoRetorno As Integer?
    Public Property numeroRecibo As String
    Public Property IDOperacao As Integer?
    ''' <summary>
    ''' Date? stays Nothing until a time is assigned, rather than holding the default Date value.
    ''' </summary>
    Public Property dataHora As Date?
    Public Property Usuario As String
    Public Property Maquina As String
    Public Property excluido As Boolean?

End Class
Public Class S1207DmDev
    Public Property idEsocial As String
    Public Property IDTrabalhador As Integer?
    Public Property cpf As String
    Public Property ideDmDev As String
    Public Property nrBeneficio As String
    Public Property listaInfoPerApur_IdeEstab As List(Of S1207InfoPerApur_IdeEstab)
    Public Property listaInfoPerAnt_IdePeriodo As List(Of S1207InfoPerAnt_IdePeriodo)
    ''' <summary>
    ''' A missing payment date stays Nothing rather than becoming the default Date value.
    ''' </summary>
    Public Property dtPgto As Date?

End Class
Public Class S1207InfoPerApur_IdeEstab
    Public Property idEsocial As String
    Public Property IDTrabalhador As Integer?
    Public Property cpf As String
    Public Property ideDmDev As String
    Public Property tpInsc As Integer?
    Public Property nrInsc As String
    Public Property nrBeneficio As String
    ''' <summary>
    ''' Left as Nothing until assigned, like the other lists in these classes.
    ''' </summary>
    Public Property listaInfoPerApur_ItensRemun As List(Of S1207InfoPerApur_ItensRemun)
End Class
