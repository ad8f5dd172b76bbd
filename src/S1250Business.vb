' Reads rows through Dapper on a connection created and disposed within the call, passing the
' company, firm, year and month held in Shared as query parameters; any exception is swallowed and
' Nothing is returned in place of a list.
Imports Dapper

Public Class S1250Business

    Public Function [Get]() As List(Of S1210Mapping)
        Try
            Using banco = New Connection().banco
                Dim sql = "
                    
                "
                Return banco.Query(Of BraleLio.S1210Mapping)(sql, New With {.Empresa = [Shared].Empresa, .Firma = [Shared].Firma, .Ano = [Shared].Ano, .Mes = [Shared].Mes}).ToList()
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function VerificaEvento(s1250 As S1250Mapping)

    End Function

    Public Function Update(s1250 As S1250Mapping)

    End Function

    Public Function Insert(s1250 As S1250Mapping)

    End Function

End Class
