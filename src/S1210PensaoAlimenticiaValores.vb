''' <summary>
''' An alimony amount paid by the worker cpf to the dependant cpfDependente in one calculation type.
''' </summary>
Public Class S1210PensaoAlimenticiaValores
    ''' <summary>The worker's CPF, as the alimony queries name it.</summary>
    Public Property cpfFuncionario As String
    Public Property cpfDependente As String
    Public Property idTipoCalculo As Nullable(Of Integer)
    Public Property valor As Nullable(Of Decimal)

    ''' <summary>The worker's CPF, as ListFiltro reads it.</summary>
    Public ReadOnly Property cpf As String
        Get
            Return cpfFuncionario
        End Get
    End Property
End Class
