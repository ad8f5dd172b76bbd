''' <summary>
''' Pairs two nullable integers, IDTipoCalculo and Movto, and either can be Nothing.
''' </summary>
Public Class S1200TipoMovimento
    Public Property IDTipoCalculo As Nullable(Of Integer)
    Public Property Movto As Nullable(Of Integer)
End Class
