Partial Public Class S2240Business

    ''' <summary>
    ''' Payroll side of S2240, empty as the S2245/S2250/S2260 ListFolha are: no payroll query for
    ''' workplace risks exists in this program, so the list is empty and RETORNA_DADOS and
    ''' mostraGridS2240 add no payroll rows.
    ''' </summary>
    Public Function ListFolha() As List(Of S2240Mapping)
        Return New List(Of S2240Mapping)
    End Function

End Class
