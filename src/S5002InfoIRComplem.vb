''' <summary>
''' Parent record nesting S5002IdeDep and S5002InfoIRCR lists beside an optional dtLaudo; both lists
''' are Nothing until assigned.
''' </summary>
Public Class S5002InfoIRComplem
    Public Property idEsocial As String
    Public Property dtLaudo As Date?
    Public Property ideDep As List(Of S5002IdeDep)
    Public Property infoIRCR As List(Of S5002InfoIRCR)
End Class
