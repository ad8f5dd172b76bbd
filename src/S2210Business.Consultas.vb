' Reads S2210 records from the eSocial SQL Server database through Dapper. Each method opens its
' own connection and runs one parameterized query. On any exception it shows the error in a
' message box and returns 0 or Nothing.
Imports Dapper
Imports System.Data.SqlClient


Partial Public Class S2210Business

    Public Function RetornaIDOperacao(IDTrabalhador As Integer, IDAcidente As Integer, DataHora As DateTime) As Integer

        Try


            Using db As SqlConnection = New Connection().bancoESocial

                Dim sqlQuery As String = "SELECT IDOperacao FROM S2210 WHERE IDTrabalhador = @IDTrabalhador and IDAcidente = @IDAcidente AND dataHora = @dataHora"

                ' SingleOrDefault gives 0 when no row matches; more than one match throws, and the
                ' catch then leads to returning 0.
                Dim IDOperacao = db.Query(Of Integer)(sqlQuery, New With {.IDTrabalhador = IDTrabalhador, .IDAcidente = IDAcidente, .dataHora = DataHora}).SingleOrDefault()

                Return IDOperacao


            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try
        ' Reached only after a caught exception, so 0 means either an error or no match.
        Return 0
    End Function

    Public Function GetIdesocial(idEsocial As String) As S2210Mapping

        Try


            Using db As SqlConnection = New Connection().bancoESocial

                Dim sqlQuery As String = "select * from s2210 where idEsocial = @idEsocial;"

                ' Yields Nothing when no row matches; duplicate idEsocial rows throw and end in
                ' Nothing.
                Dim s2210 = db.Query(Of S2210Mapping)(sqlQuery, New With {.idEsocial = idEsocial}).
                    SingleOrDefault()

                Return s2210


            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try
        Return Nothing
    End Function

    Public Function ListESocialSucesso() As List(Of S2210Mapping)

        Dim s2210 As List(Of S2210Mapping)

        Try

            Using db As SqlConnection = New Connection().bancoESocial
                ' For each worker and accident pair, the subquery finds the latest dataHora among
                ' successful, non-deleted rows in the current environment. The join then returns
                ' every S2210 row at that pair and time, whatever that row's own status.
                Dim sqlQuery As String = "SELECT S2210.* FROM S2210" + " INNER JOIN(" +
                    " SELECT S2210.IDTrabalhador, S2210.IDAcidente, MAX ( datahora) AS datahora FROM S2210 WHERE tpAmb = @tpAmb" +
                    " AND idTipoRetorno = 1 AND excluido <> 1" +
                    " GROUP BY IDTrabalhador, S2210.IDAcidente" +
                    " ) AS tb1 ON S2210.IDTrabalhador = tb1.IDTrabalhador" +
                    " AND tb1.IDAcidente = S2210.IDAcidente AND S2210.dataHora = tb1.datahora" +
                    " ORDER BY S2210.dataHora"
                s2210 = db.Query(Of S2210Mapping)(sqlQuery, New With {.tpAmb = [Shared].TipoAmbiente}).
                    ToList()
                Return s2210

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try
        Return Nothing
    End Function

End Class
