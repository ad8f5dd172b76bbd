' Loads all eSocialPrazoEvento rows, ordered by ID, as Prazos objects via Dapper; on failure it
' shows a message box and returns Nothing, so callers must check.
Imports System.Data.SqlClient
Imports Dapper

Public Class PrazosBusiness

    Public Function [Get]() As List(Of Prazos)
        Try
            Using DbBw As SqlConnection = New Connection().bancoBW
                Dim Prazos = DbBw.Query(Of Prazos)("SELECT * FROM eSocialPrazoEvento ORDER BY ID").ToList
                Return Prazos
            End Using
        Catch ex As Exception
            MsgBox("Erro ao carregar tabela: eSocialPrazoEvento!", vbCritical)
            Return Nothing
        End Try
    End Function

End Class
