''' <summary>
''' Carries one record's header values (indRetif, nrRecibo, perApur, tpAmb and the like), the
''' tpInsc/nrInsc pair and Cpf. It also holds the listaInfoPgto entries, one optional infoIRComplem,
''' and status fields such as Protocolo, mensagemProcessamento and numeroRecibo, along with Usuario,
''' Maquina and dataHora. The list and infoIRComplem start as Nothing, so callers must assign them
''' before adding items. retornoProcessamento is a plain Boolean and defaults to False.
''' </summary>
Public Class S1210Mapping

#Region "Properties"
    Public Property nome As String

    Public Property indRetif As Nullable(Of Integer)

    Public Property nrRecibo As String

    Public Property perApur As String

    Public Property indGuia As Nullable(Of Integer)

    Public Property tpAmb As Nullable(Of Integer)

    Public Property procEmi As Nullable(Of Integer)

    Public Property verProc As String

    Public Property tpInsc As Nullable(Of Integer)

    Public Property nrInsc As String

    Public Property Cpf As String
    Public Property listaInfoPgto As List(Of S1210InfoPgto)
    Public Property infoIRComplem As S1210InfoIRComplem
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
#End Region

End Class
