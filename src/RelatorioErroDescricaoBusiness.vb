' Loads the active, non-deleted rows of relatoriosErrosDescricoes as RelatorioErroDescricao
' objects, the type RelacaoErroBusiness matches against XSD errors.
Imports System.Data.SqlClient
Imports Dapper

Public Class RelatorioErroDescricaoBusiness

    Public Function ListarErrosEventos() As List(Of RelatorioErroDescricao)
        Try
            Using dbEsocial As SqlConnection = New Connection().bancoESocial
                Dim sql = "Select * from relatoriosErrosDescricoes where deletado = 0 and ativo = 1"
                Dim listEventos = dbEsocial.Query(Of RelatorioErroDescricao)(sql).ToList
                Return listEventos
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' On failure an empty list is returned, not Nothing, so callers can enumerate the
            ' result without a null check.
            Dim listEventos = New List(Of RelatorioErroDescricao)
            Return listEventos
        End Try
    End Function

End Class
