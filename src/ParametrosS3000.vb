''' <summary>
''' An entry of the event combo boxes of ImportaXmlForm: ID of nomeEventosEsocial and "Codigo -
''' descricao". ID 0 is the "Selecione um Evento" placeholder.
''' </summary>
Public Class ParametrosS3000
    Public Property ID As Integer
    Public Property descricao As String
End Class
