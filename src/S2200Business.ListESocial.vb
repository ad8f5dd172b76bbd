' Loads each worker's latest S2200 record for the current environment, then fills every record's
' dependent and substituted-worker lists over the same open connection.
Imports Dapper
Imports System.Data.SqlClient

Partial Public Class S2200Business

    Public Function ListESocial() As List(Of S2200Mapping)
        Try
            Using Banco = New Connection().bancoESocial
                ' The subquery finds each IDTrabalhador's maximum datahora within
                ' [Shared].TipoAmbiente, and the join keeps rows at that time, so rows tied at
                ' that time all come back.
                Dim cmd As String = "SELECT S2200.* FROM S2200 " &
                                    "INNER JOIN(SELECT s2200.IDTrabalhador, Max( datahora) AS datahora FROM S2200 " &
                                    "where tpAmb = " & [Shared].TipoAmbiente & " " &
                                    "GROUP BY IDTrabalhador) as tb1 " &
                                    "ON S2200.IDTrabalhador = tb1.IDTrabalhador and S2200.dataHora = tb1.datahora"

                Dim tabelas = Banco.Query(Of S2200Mapping)(cmd).ToList

                ' Runs one query per record for each child list, matched by IdESocial.
                For Each row In tabelas
                    row.listaDependente = Banco.Query(Of S2200Dependente)("Select * from S2200Dependentes where IDesocial = @IdESocial", New With {.IdESocial = row.IdESocial}).ToList
                Next
                For Each row In tabelas
                    row.listaIdeTrabSubstituido = Banco.Query(Of S2200IdeTrabSubstituido)("Select * from S2200IdeTrabSubstituido where IDEsocial = @IdESocial", New With {.IdESocial = row.IdESocial}).ToList
                Next

                Return tabelas
            End Using
        Catch ex As Exception
            ' Any failure shows a message and returns Nothing instead of an empty list, so callers
            ' must check for Nothing.
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
