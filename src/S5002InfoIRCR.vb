''' <summary>
''' Groups a tpCR code with its own list of S5002DedDepen records; the list is Nothing until
''' assigned.
''' </summary>
Public Class S5002InfoIRCR
    Public Property idEsocial As String
    Public Property tpCR As String
    Public Property dedDepen As List(Of S5002DedDepen)
End Class
