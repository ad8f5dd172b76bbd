''' <summary>
''' One XML exported by XmlViewerForm. Caminho holds the XML text; Tipo 1 is the sent message and 2
''' the received one.
''' </summary>
Public Class ExportacaoXml
    Public Property Tipo As Integer
    Public Property Caminho As String
End Class
