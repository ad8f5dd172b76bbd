' Reads and records system version rows in VersaoSistema through Dapper on the eSocial connection,
' each method opening and disposing its own connection. Errors show a message box and return
' Nothing; the newest row is chosen by the dataHora that insertion stamps with local time.
Imports Dapper
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Data.SqlClient

Partial Public Class SysTabela

    Public Function UltimaVersao() As VersaoSistema
        Try
            Using banco = New Connection().bancoESocial

                Dim sql As String = "SELECT TOP 1 * FROM VersaoSistema ORDER BY dataHora DESC"

                ' Because of TOP 1, SingleOrDefault returns Nothing on an empty table instead of
                ' throwing.
                Dim query = banco.Query(Of VersaoSistema)(sql).SingleOrDefault()

                Return query

            End Using
        Catch ex As Exception
            MsgBox("Falha na conexão com o banco de dados com esocial")
            Return Nothing
        End Try
    End Function

    Public Function InserirUltimaVersao(versao As String) As Object
        Try
            Using banco = New Connection().bancoESocial

                Dim sql As String = "Insert into VersaoSistema (versao, datahora) values (@versao, @datahora)"
                Dim dataHora As DateTime = DateTime.Now
                ' Execute returns the affected-row count, so one inserted row converts to True and
                ' zero to False.
                Dim query As Boolean = banco.Execute(sql, New With {versao, dataHora})

                Return query

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
