''' <summary>
''' One eSocial event of a batch: its name and group, schema and XSD, the generated Xml, the
''' operation (IDOperacao: 1 inclusão, 2 alteração, 3 retificação, 4 exclusão, as the Operacao table)
''' and the return (idTipoRetorno: 1 sucesso, 2 rejeitado, 3 aguardando processamento, 4 aguardando
''' envio, as the tiposRetorno table). Id is the IdESocial.
''' </summary>
Public Class Evento
    Public Property Id As String
    Public Property Nome As String
    Public Property Descricao As String
    Public Property Observacao As String
    Public Property Grupo As Integer
    Public Property Schema As String
    Public Property XSD As String
    Public Property IniValid As String
    Public Property FimValid As String
    Public Property IDOperacao As Integer
    Public Property idTipoRetorno As Integer
    Public Property SituacaoEnvio As String
    Public Property Protocolo As String
    Public Property NumeroRecibo As String
    Public Property Xml As String
    Public Property XmlRetorno As String
End Class
