' Reads and purges S2306 rows in the eSocial database through Dapper; each call opens its own
' connection and shows any exception in a message box instead of throwing it.
Imports System.Xml.Serialization
Imports Dapper
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Partial Public Class S2306Business

    Public Function ListESocialSucesso() As List(Of S2306Mapping)
        Try
            Using conn = New Connection().bancoESocial
                ' For each IDTrabalhador, picks the row with the latest dataHora in the current
                ' tpAmb, then keeps it only if idTipoRetorno is 1 and excluido is not 1, so a
                ' newer failure hides an older success.
                Return conn.Query(
                    Of S2306Mapping)("SELECT S2306.* FROM S2306 INNER JOIN( SELECT S2306.IDTrabalhador, MAX ( datahora) AS datahora FROM S2306 WHERE tpAmb = @tpAmb GROUP BY IDTrabalhador ) AS tb1 ON S2306.IDTrabalhador = tb1.IDTrabalhador AND S2306.dataHora = tb1.datahora WHERE S2306.idTipoRetorno = 1 AND S2306.excluido <> 1 ORDER BY S2306.dataHora", New With {.tpAmb = [Shared].TipoAmbiente}).ToList()
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Returns Nothing on failure, unlike an empty list when nothing matches.
            Return Nothing
        End Try
    End Function

    Public Function LimpaBase() As Boolean
        Try
            Using conn = New Connection().bancoESocial
                ' Removes every tpAmb 2 row whatever the configured environment is, and returns
                ' True only when at least one row was deleted.
                Return conn.Execute("delete from S2306 where tpAmb = 2") <> 0
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

End Class
