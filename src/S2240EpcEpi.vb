''' <summary>
''' Plain property bag tying IDTrabalhador, IDRisco, IDAgNoc and IDEpi to two text fields; each ID
''' may be Nothing.
''' </summary>
Public Class S2240EpcEpi
    Public Property IDTrabalhador As Nullable(Of Integer)
    Public Property IDRisco As Nullable(Of Integer)
    Public Property IDAgNoc As Nullable(Of Integer)
    Public Property IDEpi As Nullable(Of Integer)
    Public Property docAval As String
    Public Property dscEPI As String
End Class
