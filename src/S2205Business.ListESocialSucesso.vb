' Loads the newest successful, non-deleted S2205 row for each worker in the current environment,
' oldest first.
Imports System.ServiceModel
Imports System.Xml.Serialization
Imports Dapper
Imports System.Xml.XPath

Partial Public Class S2205Business

    Public Function ListESocialSucesso() As List(Of S2205Mapping)
        Try
            Using EsocialConexao As SqlClient.SqlConnection = New Connection().bancoESocial
                ' The subquery finds each worker's latest datahora, and the join on worker and
                ' timestamp keeps those rows, so two rows sharing that timestamp both return.
                Dim sSQL As String = "SELECT S2205.* FROM S2205 INNER JOIN( SELECT S2205.IDTrabalhador, MAX ( datahora) AS datahora FROM S2205 " &
                                     "WHERE tpAmb = " & [Shared].TipoAmbiente & " and S2205.idTipoRetorno = 1 " &
                                     "AND S2205.excluido <> 1 GROUP BY IDTrabalhador ) AS tb1 ON S2205.IDTrabalhador = tb1.IDTrabalhador " &
                                     "AND S2205.dataHora = tb1.datahora WHERE S2205.idTipoRetorno = 1 AND S2205.excluido <> 1 ORDER BY S2205.dataHora"

                Return EsocialConexao.Query(Of S2205Mapping)(sSQL).ToList()
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' On any error, the message box shows it and callers receive Nothing rather than an
            ' empty list.
            Return Nothing
        End Try
    End Function

End Class
