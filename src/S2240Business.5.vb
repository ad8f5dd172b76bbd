Partial Public Class S2240Business

    ''' <summary>
    ''' Payroll side of S2240, in the form of the S2245/S2250/S2260 ListFolha: no payroll query for
    ''' workplace risks exists in this program, so the list is empty and RETORNA_DADOS and
    ''' mostraGridS2240 add no payroll rows. Nothing only comes from an exception.
    ''' </summary>
    Public Function ListFolha() As List(Of S2240Mapping)
        Try
            Using db As SqlClient.SqlConnection = New Connection().banco
                Return New List(Of S2240Mapping)
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
