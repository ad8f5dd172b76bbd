''' <summary>
''' An alimony amount paid by the worker cpf to the dependant cpfDependente in one calculation type.
''' </summary>
Public Class S1210PensaoAlimenticiaValores
    Public Property cpf As String
    Public Property cpfDependente As String
    Public Property idTipoCalculo As Nullable(Of Integer)
    Public Property valor As Nullable(Of Decimal)
End Class
