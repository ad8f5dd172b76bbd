' Reads and updates eSocial S2206 data and its related logXml and deparaMatriculas tables through
' Dapper. Each method opens its own connection from Connection().bancoESocial inside Using, so
' calls share no state and need no particular order. Any exception is shown in a message box and
' replaced by a fallback value (False, Nothing or 0).
Imports BraleLio.[Shared]
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S2206Business

    Public Function UpdateEventoAceito(ByVal s2206 As S2206Mapping) As Boolean
        Try

            Using cn = New Connection().bancoESocial

                Dim sql = "UPDATE logXml SET protocolo = @protocolo WHERE  id = @idESocial"

                ' Dapper binds @protocolo and @idESocial to same-named properties of s2206; the
                ' result is True only when at least one logXml row changed.
                Return cn.Execute(sql, s2206) <> 0

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    Public Function ListESocialSucesso() As List(Of S2206Mapping)
        Try
            Using cn = New Connection().bancoESocial

                ' For each worker, the subquery finds the latest dataHora among rows with return
                ' type 1 in the current environment. Example: rows at 10:00 and 11:00 give only
                ' the 11:00 row; if that row has excluido = 1, the worker is dropped rather than
                ' falling back to 10:00.
                Dim sql = "SELECT S2206.* FROM S2206 INNER JOIN( SELECT S2206.IDTrabalhador, MAX ( datahora) AS datahora FROM S2206 WHERE tpAmb = @tpAmb and idTipoRetorno = 1 GROUP BY IDTrabalhador ) AS tb1 ON S2206.IDTrabalhador = tb1.IDTrabalhador AND S2206.dataHora = tb1.datahora where idTipoRetorno = 1 and excluido <> 1 ORDER BY S2206.dataHora"

                Return cn.Query(Of S2206Mapping)(sql, New With {.tpAmb = [Shared].TipoAmbiente}, buffered:=True).ToList

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function LimpaBase() As Boolean
        Try
            Using cn = New Connection().bancoESocial

                Dim sql = "delete from S2206 where tpAmb = 2"

                ' Returns False both when no rows matched and when the delete failed.
                Return cn.Execute(sql) <> 0

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    Public Function GetIdesocial(ByVal idEsocial As String) As S2206Mapping
        Try
            Using cn = New Connection().bancoESocial

                Dim sql = "select * from s2206 where idEsocial = @idEsocial;"

                ' SingleOrDefault gives Nothing when no row matches; two matching rows throw,
                ' which is reported and also yields Nothing.
                Return cn.Query(Of S2206Mapping)(sql, New With {.idEsocial = idEsocial}, buffered:=True).SingleOrDefault

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function ContarMatriculaAnterior(ByVal IDTrabalhador As Integer) As Integer
        Try
            Using cn = New Connection().bancoESocial

                Dim sql = "Select count(*) from deparaMatriculas where idMatriculaBW = @IDTrabalhador"

                ' COUNT always returns one row, so 0 means either no mapping or a failure.
                Return cn.Query(Of Integer)(sql, New With {.IDTrabalhador = IDTrabalhador}, buffered:=True).SingleOrDefault

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return 0
        End Try
    End Function

    Public Function RetornaMatriculaAnteriorGeradaEsocial(ByVal IDTrabalhador As Integer) As String
        Try
            Using cn = New Connection().bancoESocial

                Dim sql = "Select idMatriculaAnterior from deparaMatriculas where idMatriculaBW = @IDTrabalhador"

                ' If ContarMatriculaAnterior would return more than 1 for this ID, SingleOrDefault
                ' throws here and the method returns Nothing.
                Return cn.Query(Of String)(sql, New With {.IDTrabalhador = IDTrabalhador}, buffered:=True).SingleOrDefault

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
