''' <summary>
''' An income tax withholding code. dedDepen is Nothing until assigned.
''' </summary>
Public Class S1210InfoIRCR
    Public Property tpCR As String
    Public Property dedDepen As List(Of S1210DedDepen)
End Class
