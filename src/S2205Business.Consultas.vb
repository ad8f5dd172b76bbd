' Two Dapper queries against the S2205 tables, each opening its own connection from
' Connection().bancoESocial and catching its own errors: one clears rows whose tpAmb is 2, the
' other loads a worker's latest S2205 record together with its dependents.
Imports Dapper
Imports System.Data.SqlClient

Partial Public Class S2205Business

    Public Function LimpaBase() As Boolean
        Try
            Using cn As SqlClient.SqlConnection = New Connection().bancoESocial
                Dim sql As String = "delete from S2205 where tpAmb = 2"
                ' Execute returns the affected row count, so the result is True only when at least
                ' one row was deleted.
                Return cn.Execute(sql) <> 0
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Nothing converted to Boolean is False, so a failure reads the same as deleting
            ' nothing.
            Return Nothing
        End Try
    End Function

    Public Function BuscaUltimoRegistro(IDTrabalhador As Integer) As S2205Mapping
        Try
            Using cn As SqlClient.SqlConnection = New Connection().bancoESocial
                ' The subquery finds each worker's latest datahora among rows of the current
                ' TipoAmbiente with idTipoRetorno 1 and excluido not 1; the join then keeps only
                ' the given worker's row at that timestamp.
                Dim sql As String = "SELECT S2205.* " & _
                                      "FROM " & _
                                      "S2205 " & _
                                      "INNER JOIN( " & _
                                        "SELECT S2205.IDTrabalhador, " & _
                                        "MAX (datahora) AS datahora " & _
                                        "FROM S2205 WHERE tpAmb = " & [Shared].TipoAmbiente & _
                                        " AND idTipoRetorno = 1 AND excluido <> 1" & _
                                        " GROUP BY IDTrabalhador) AS tb1 ON " & _
                                        "S2205.IDTrabalhador = tb1.IDTrabalhador AND " & _
                                        "S2205.dataHora = tb1.datahora and tb1.IDTrabalhador = " & IDTrabalhador & _
                                        " ORDER BY S2205.dataHora"

                ' SingleOrDefault raises if two rows share that timestamp.
                Dim s2205 As S2205Mapping = cn.Query(Of S2205Mapping)(sql, buffered:=True).SingleOrDefault

                Dim sql2 As String = "select * from S2205Dependentes where idEsocial = @idEsocial"

                ' Dependents are linked through the idESocial of the record just loaded.
                s2205.listaDependente = cn.Query(Of S2205Dependente)(sql2, New With {.idEsocial = s2205.idESocial}, buffered:=True).ToList

                Return s2205
            End Using
        Catch ex As Exception
            ' Any failure returns a new empty S2205Mapping instead of Nothing.
            Dim k As New S2205Mapping
            Return k
        End Try
    End Function

End Class
