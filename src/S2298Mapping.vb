' Holds one record's values as settable public properties with no logic of its own; most
' value-type fields are Nullable, so an absent value stays Nothing rather than becoming zero or a
' default date.
Imports Dapper

Public Class S2298Mapping
Public Property IDTrabalhador As Nullable(Of Integer)
Public Property indRetif As Nullable(Of Integer)
Public Property nrRecibo As String
Public Property tpAmb As Nullable(Of Integer)
Public Property procEmi As Nullable(Of Integer)
Public Property verProc As String
Public Property tpInsc As Nullable(Of Integer)
Public Property nrInsc As String
Public Property Cpf As String
Public Property matricula As String
Public Property nmTrab As String
Public Property tpReint As Nullable(Of Integer)
Public Property nrProcJud As String
Public Property nrLeiAnistia As String
Public Property dtEfetRetorno As Nullable(Of Date)
Public Property dtEfeito As Nullable(Of Date)
Public Property IdESocial As String
Public Property Protocolo As String
''' <summary>
''' Unlike the other flags, this is a plain Boolean, so it cannot be Nothing and reads False until
''' set.
''' </summary>
Public Property retornoProcessamento As Boolean
Public Property mensagemProcessamento As String
Public Property idTipoRetorno As Nullable(Of Integer)
Public Property numeroRecibo As String
Public Property IDOperacao As Nullable(Of Integer)
Public Property dataHora As Nullable(Of DateTime)
Public Property Usuario As String
Public Property Maquina As String
''' <summary>
''' Nullable, so Nothing stays distinct from an explicit False.
''' </summary>
Public Property excluido As Nullable(Of Boolean)
Public Property versaoEsocial As String
End Class
