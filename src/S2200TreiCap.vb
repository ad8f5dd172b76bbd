''' <summary>
''' Holds one nullable codTreiCap code, which stays Nothing until a value is assigned.
''' </summary>
Public Class S2200TreiCap
    Public Property codTreiCap As Integer?
End Class
