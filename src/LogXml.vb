''' <summary>
''' A row of the logXML table: the sent and returned XML of one event, keyed by its IdESocial (id).
''' Utils.GravaLOG inserts these rows with the object itself as the Dapper parameter, so
''' IDTipoAmbiente must be here even though nothing reads it.
''' </summary>
Public Class LogXml
    Public Property id As String
    Public Property evento As String
    Public Property xml_envio As String
    Public Property xml_retorno As String
    Public Property dataHora As Date?
    Public Property usuario As String
    Public Property maquina As String
    Public Property IDTipoAmbiente As Integer?
    Public Property IDTipoRetorno As Integer?
    Public Property protocolo As String
End Class
