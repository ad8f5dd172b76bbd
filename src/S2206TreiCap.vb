''' <summary>
''' The generator writes codTreiCap.Value, so a Nothing code fails there.
''' </summary>
Public Class S2206TreiCap
    Public Property codTreiCap As Nullable(Of Integer)
End Class
