' Loads non-excluded S1200 rows with idTipoRetorno 1 for the shared period and environment,
' ordered by dataHora.
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S1200Business

    Public Function ListESocialSucesso() As List(Of S1200Mapping)
        Try
            Using cn = New Connection().bancoESocial
                Dim sql = "SELECT s.* FROM S1200 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @perApur and s.tpAmb = @tpAmb" &
                                " ORDER BY S.dataHora"

                ' perApur is the year, a hyphen and the month padded to two digits, so month 3
                ' gives 03.
                Dim lista = cn.Query(Of S1200Mapping)(sql, New With {.perApur = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0"c), .tpAmb = [Shared].TipoAmbiente}, buffered:=True).ToList()

                If [Shared].Mes = 12 Then
                    Dim sqlDezembro = "SELECT s.* FROM S1200 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @perApur and s.tpAmb = @tpAmb" &
                                " ORDER BY S.dataHora"

                    ' Same SQL bound to the year alone; those rows are appended after the monthly
                    ' ones.
                    Dim listadezembro = cn.Query(Of S1200Mapping)(sqlDezembro, New With {.perApur = [Shared].Ano, .tpAmb = [Shared].TipoAmbiente}, buffered:=True).ToList()

                    lista.AddRange(listadezembro)
                End If

                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Failures show a message box and return Nothing rather than an empty list.
            Return Nothing
        End Try
    End Function

End Class
