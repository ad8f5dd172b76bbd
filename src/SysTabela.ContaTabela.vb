' Counts the tables in the connected database whose INFORMATION_SCHEMA name matches the argument,
' so a result above zero means such a table exists.
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class SysTabela


    Public Function ContaTabela(TABELA As String) As Integer
        Try
            Using cn = New Connection().bancoESocial
                Dim QUERY As String = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_name = @TABELA"

                ' COUNT(*) always returns exactly one row, so SingleOrDefault yields that count.
                Dim CONTAGEM As Integer = cn.Query(Of Integer)(QUERY, New With {.TABELA = TABELA}).SingleOrDefault
                Return CONTAGEM
            End Using
        Catch ex As Exception
            ' Any error is passed on to the caller.
            Throw
        End Try

    End Function


End Class
