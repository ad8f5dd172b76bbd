' Reads S2240 rows from the eSocial database with Dapper, and each method opens its own
' connection, which the Using block closes. Any failure shows the exception text in a message box
' and returns Nothing or an empty list, so callers never see the exception.
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors.Controls
Imports Dapper

Partial Public Class S2240Business

    Function RetornaIDOperacao(ByVal IDTrabalhador As Integer, ByVal IDRisco As Integer, ByVal dataHora As DateTime) As Integer?

        Try
            Using con As SqlConnection = New Connection().bancoESocial
                Dim q As String = "SELECT IDOperacao FROM S2240 WHERE IDTrabalhador = @IDTrabalhador AND IDRisco = @IDRisco and dataHora = @dataHora"
                ' SingleOrDefault returns Nothing when no row matches and throws when several do,
                ' so duplicates end in the message box and Nothing.
                Dim t = con.Query(Of Integer?)(q, New With {.IDTrabalhador = IDTrabalhador, .IDRisco = IDRisco, .dataHora = dataHora}).SingleOrDefault()
                Return t
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    Public Function GetIdesocial(ByVal idEsocial As String) As S2240Mapping

        Try
            Using con As SqlConnection = New Connection().bancoESocial
                Dim sql As String = "select * from s2240 where idEsocial = @idEsocial;"
                Dim t = con.Query(Of S2240Mapping)(sql, New With {.idEsocial = idEsocial}).SingleOrDefault()
                Return t
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    Function ListESocialSucesso() As List(Of S2240Mapping)

        Try

            Using con As SqlConnection = New Connection().bancoESocial

                ' For each worker and risk in the environment, the subquery finds the latest
                ' dataHora, and only that row is kept if it has idTipoRetorno 1 and is not
                ' excluded. Rows at 10:00 with return 1 and 11:00 with return 2 give nothing.
                Dim sql As String = "SELECT S2240.* FROM S2240 INNER JOIN( SELECT IDTrabalhador, IDRisco, MAX ( datahora) AS datahora FROM S2240 WHERE tpAmb = @tpAmb GROUP BY IDTrabalhador ,IDRisco ) AS tb1 ON S2240.IDTrabalhador = tb1.IDTrabalhador and S2240.IDRisco = tb1.IDRisco AND S2240.dataHora = tb1.datahora WHERE S2240.idTipoRetorno = 1 AND S2240.excluido <> 1 ORDER BY S2240.dataHora"
                Dim t = con.Query(Of S2240Mapping)(sql, New With {.tpAmb = TipoAmbiente}).ToList
                Return t

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return New List(Of S2240Mapping)
        End Try

    End Function

End Class
