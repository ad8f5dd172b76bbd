' Looks up a CPF's name in AFPAI09 via Dapper.
Imports Dapper
Imports System.Data.SqlClient

Partial Public Class S1202Business

    Function BuscaNomeFolhaCpf(cpf As String) As String
        Try
            Using cn As SqlConnection = New Connection().banco
                Dim sql As String
                sql = "SELECT DISTINCT nome FROM AFPAI09" +
                        " WHERE cpf = @cpf"
                ' Nothing when no row matches; without ORDER BY, which of several distinct names
                ' comes first is unspecified.
                Dim result As String = cn.Query(Of String)(sql, New With {.cpf = cpf}).FirstOrDefault
                Return result
            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Errors give an empty string, not Nothing.
            Return ""
        End Try
    End Function


End Class
