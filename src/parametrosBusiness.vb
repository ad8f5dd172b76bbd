' Reads lookup lists and previously accepted event records from a SQL Server database through
' Dapper, so a screen can first offer event types and then the records of the chosen type. The two
' Listar methods fill dropdowns and put a placeholder row at ID 0. GetNomeTabela and GetNomeCodigo
' turn a selected ID back into its event code or codigo column. PesquisaReciboEsocial takes an
' event code and calls the matching Lista…Exclusao query. Those queries read
' [Shared].TipoAmbiente, and the period-based ones also read [Shared].Ano and [Shared].Mes at call
' time, so these must be set before any call. Errors are shown in a message box and become
' Nothing, False or an empty list rather than being rethrown.
Imports Dapper
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions


''' <summary>
''' Has no fields. Each method opens and disposes its own connection, so no state is shared between
''' calls apart from the values read from [Shared].
''' </summary>
Public Class parametrosBusiness

    ''' <summary>
    ''' Builds the list of events whose tipo is 2, with a placeholder row added. Returns Nothing,
    ''' not an empty list, when the query fails, so callers that bind the result must check for
    ''' Nothing.
    ''' </summary>
    Public Function ListarTiposExclusao() As List(Of ParametrosS3000)


        Try

            ' The Using block disposes the connection when Return leaves it, on both the normal
            ' path and the exception path. Dapper opens a closed connection for the query and
            ' closes it afterwards.
            Using db As SqlConnection = (New Connection().bancoESocial)

                Dim resultado As New List(Of ParametrosS3000)

                ' Both columns are cast to nvarchar so that + joins text whatever their stored
                ' types are. A row with codigo 5 and descricao "Abc" gives the text "5 - Abc".
                Dim sqlQuery As String = "SELECT ID, cast( Codigo as nvarchar(255)) +  ' - ' + cast(descricao as  nvarchar(255)) AS descricao FROM nomeEventosEsocial WHERE tipo = 2"

                ' Dapper maps the ID and descricao columns by name onto ParametrosS3000. Columns
                ' with no matching property are ignored.
                resultado = db.Query(Of ParametrosS3000)(sqlQuery).ToList()

                ' The placeholder is added after the query and is not stored in the table.
                ' Selecting it gives ID 0, which callers can treat as "nothing chosen".
                Dim zeroRegistro As New ParametrosS3000
                zeroRegistro.ID = 0
                zeroRegistro.descricao = "Selecione um Evento"
                resultado.Add(zeroRegistro)


                ' Sorting by ID places the ID 0 placeholder ahead of any positive ID, so it
                ' becomes the first dropdown entry. OrderBy is stable, so rows with equal IDs keep
                ' the order the query returned them in.
                resultado = resultado.OrderBy(Function(x) x.ID).ToList()

                Return resultado

            End Using

        Catch ex As Exception
            ' MsgBox blocks until the user dismisses it. The exception is not rethrown, so the
            ' caller only sees the Nothing returned next.
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same shape as ListarTiposExclusao. The only difference is that rows are chosen by a fixed
    ''' list of twenty Evento codes rather than by tipo.
    ''' </summary>
    Public Function ListarTiposImportacao() As List(Of ParametrosS3000)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)

                Dim resultado As New List(Of ParametrosS3000)

                ' Adding or removing an event for import means editing this IN list. The Evento
                ' values listed here are the same codes that PesquisaReciboEsocial switches on.
                Dim sqlQuery As String = "SELECT ID, CAST(Codigo AS nvarchar(255)) + ' - ' + CAST (descricao AS nvarchar(255)) AS descricao FROM nomeEventosEsocial WHERE Evento IN ( 'S1000', 'S1005', 'S1010', 'S1020', 'S1070', 'S1200', 'S1202', 'S1207', 'S1210', 'S1298', 'S1299', 'S2200', 'S2230', 'S2299', 'S2300','S2399','S2400','S2410','S2420','S3000')"

                resultado = db.Query(Of ParametrosS3000)(sqlQuery).ToList()

                ' Same ID 0 placeholder as in ListarTiposExclusao, so both dropdowns start with
                ' the same prompt after sorting.
                Dim zeroRegistro As New ParametrosS3000
                zeroRegistro.ID = 0
                zeroRegistro.descricao = "Selecione um Evento"
                resultado.Add(zeroRegistro)


                resultado = resultado.OrderBy(Function(x) x.ID).ToList()

                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reports whether the given table already holds a row with this receipt number. tabela must be
    ''' a real table name that has a numeroRecibo column. A failing query shows a message and
    ''' returns False, which cannot be told apart from "not found".
    ''' </summary>
    Public Function verificaReciboEsocial(tabela As String, reciboEvento As String) As Boolean

        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                ' SQL parameters cannot stand for a table name, so tabela is joined into the text.
                ' Only the receipt value is bound as @reciboEvento.
                Dim sqlQuery As String = "select Count(*) from " & tabela & " where numeroRecibo = @reciboEvento"
                ' Dapper reads the Count(*) result as Boolean. Any nonzero count gives True and a
                ' count of zero gives False. For example, two matching receipts give True.
                Dim resultado As Boolean = db.Query(Of Boolean)(sqlQuery, New With {.reciboEvento = reciboEvento}).SingleOrDefault()
                If resultado = True Then
                    Return True
                Else
                    Return False
                End If

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Routes an event code such as "S2200" to its Lista…Exclusao method. Each of those methods
    ''' catches its own errors and returns an empty list, so the outer Catch here mostly covers
    ''' failures outside them.
    ''' </summary>
    Public Function PesquisaReciboEsocial(tabela As String) As List(Of PesquisaRecibo)

        Try


            ' This empty list is what the caller receives when tabela matches no Case. An unknown
            ' or Nothing code therefore gives an empty result, not an error.
            Dim resultado As New List(Of PesquisaRecibo)

            ' The codes must match exactly as written, with a leading S and four digits. A value
            ' from GetNomeTabela has this form, because the evento column holds these codes.
            Select Case tabela

                Case "S2190"

                    resultado = ListaS2190Exclusao()

                Case "S2200"

                    resultado = ListaS2200Exclusao()

                Case "S2205"

                    resultado = ListaS2205Exclusao()

                Case "S2206"

                    resultado = ListaS2206Exclusao()

                Case "S2230"

                    resultado = ListaS2230Exclusao()

                Case "S2231"

                    resultado = ListaS2231Exclusao()

                Case "S2298"

                    resultado = ListaS2298Exclusao()

                Case "S2299"

                    resultado = ListaS2299Exclusao()

                Case "S2300"

                    resultado = ListaS2300Exclusao()

                Case "S2306"

                    resultado = ListaS2306Exclusao()

                Case "S2399"

                    resultado = ListaS2399Exclusao()

                Case "S2400"

                    resultado = ListaS2400Exclusao()

                Case "S2405"

                    resultado = ListaS2405Exclusao()

                Case "S2410"

                    resultado = ListaS2410Exclusao()

                Case "S2416"

                    resultado = ListaS2416Exclusao()

                Case "S2418"

                    resultado = ListaS2418Exclusao()

                Case "S2420"

                    resultado = ListaS2420Exclusao()

                ' S1200, S1202, S1207 and S1210 depend on [Shared].Ano and [Shared].Mes as well as
                ' on the environment, unlike the other cases.
                Case "S1200"

                    resultado = ListaS1200Exclusao()

                Case "S1202"

                    resultado = ListaS1202Exclusao()

                Case "S1207"

                    resultado = ListaS1207Exclusao()

                Case "S1210"

                    resultado = ListaS1210Exclusao()

                Case "S2210"

                    resultado = ListaS2210Exclusao()

                Case "S2220"

                    resultado = ListaS2220Exclusao

                Case "S2240"

                    resultado = ListaS2240Exclusao()


            End Select

            Return resultado

        Catch ex As Exception
            ' Unlike the Listar methods, this failure path returns an empty list, so callers of
            ' the receipt search never receive Nothing.
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Looks up the evento code for a dropdown ID. The result is the kind of value
    ''' PesquisaReciboEsocial expects.
    ''' </summary>
    Public Function GetNomeTabela(ID As Integer) As String

        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                Dim sqlQuery As String = "select evento from nomeEventosEsocial where ID = @ID"
                ' SingleOrDefault gives Nothing when no row has this ID. It throws when more than
                ' one row has it, and the Catch below then turns that into a message and Nothing.
                Dim resultado As String = db.Query(Of String)(sqlQuery, New With {.ID = ID}).SingleOrDefault()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Same lookup as GetNomeTabela but returns the codigo column. The same rules apply: Nothing
    ''' when no row matches, a message and Nothing when more than one row matches.
    ''' </summary>
    Public Function GetNomeCodigo(ID As Integer) As String

        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                Dim sqlQuery As String = "select codigo from nomeEventosEsocial where ID = @ID"
                Dim resultado As String = db.Query(Of String)(sqlQuery, New With {.ID = ID}).SingleOrDefault()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Lists one S2190 record per worker: the latest row within the current environment that has
    ''' idTipoRetorno 1 and excluido other than 1.
    ''' </summary>
    Public Function ListaS2190Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                ' The subquery finds each worker's highest datahora among filtered rows, and the
                ' join takes the full row with that timestamp. Because the filter sits inside the
                ' subquery, a worker whose newest row is rejected still appears with the newest
                ' accepted row. Two rows with the same worker and timestamp both come back. tpAmb
                ' is tested only in the subquery.
                Dim sqlQuery As String = "SELECT S2190.IdESocial AS IdESocial, 	cast(S2190.IDTrabalhador as nvarchar(255)) + ' - ' + S2190.nmTrab + ' - ' + S2190.Cpf  AS descricao, S2190.numeroRecibo, S2190.dataHora, S2190.Protocolo, S2190.nmTrab as nome  " &
                " FROM S2190" &
                " INNER JOIN( SELECT S2190.IDTrabalhador, MAX( datahora ) AS datahora FROM S2190" &
                " WHERE tpAmb = " & [Shared].TipoAmbiente &
                " and idTipoRetorno = 1 AND excluido <> 1" &
                " GROUP BY IDTrabalhador ) AS tb1 ON S2190.IDTrabalhador = tb1.IDTrabalhador AND S2190.dataHora = tb1.datahora  ORDER BY S2190.dataHora"

                ' PesquisaRecibo is filled by column name. This is why every query aliases its
                ' columns to IdESocial, descricao, numeroRecibo, dataHora, Protocolo and nome.
                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                Return resultado

            End Using

        Catch ex As Exception
            ' Returns an empty list so callers can bind the result without a null check. The error
            ' is shown only through the message box.
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Same per-worker latest-row query as ListaS2190Exclusao, but on S2200. The filter is applied
    ''' inside the subquery here as well.
    ''' </summary>
    Public Function ListaS2200Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                ' descricao is the worker ID, the nmTrab column and the Cpf column joined with " -
                ' ". If any part is NULL, SQL Server's + makes the whole descricao NULL.
                Dim sqlQuery As String = "SELECT S2200.IdESocial as IdESocial, cast(S2200.IDTrabalhador as nvarchar(255)) + ' - ' + S2200.nmTrab + ' - ' + S2200.Cpf  AS descricao, S2200.numeroRecibo, S2200.dataHora, S2200.Protocolo, S2200.nmTrab as nome " &
                " FROM S2200" &
                " INNER JOIN( SELECT s2200.IDTrabalhador, MAX ( datahora) AS datahora FROM S2200" &
                " WHERE tpAmb = " & [Shared].TipoAmbiente &
                " and idTipoRetorno = 1 AND excluido <> 1" &
                " GROUP BY IDTrabalhador ) AS tb1 ON S2200.IDTrabalhador = tb1.IDTrabalhador AND S2200.dataHora = tb1.datahora " &
                " ORDER BY S2200.dataHora"

                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Same pattern on S2205, with idTipoRetorno and excluido tested inside the subquery before the
    ''' latest timestamp is chosen.
    ''' </summary>
    Public Function ListaS2205Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                Dim sqlQuery As String = "SELECT S2205.IdESocial as IdESocial, CAST (S2205.IDTrabalhador AS nvarchar (255)) + ' - ' + S2205.nmTrab + ' - ' + S2205.Cpf AS descricao, " &
                "S2205.numeroRecibo, S2205.dataHora, S2205.Protocolo,  S2205.nmTrab as nome" &
                " FROM S2205" &
                " INNER JOIN( SELECT S2205.IDTrabalhador, MAX ( datahora) AS datahora FROM S2205" &
                " WHERE tpAmb = " & [Shared].TipoAmbiente &
                " and idTipoRetorno = 1 AND excluido <> 1" &
                " GROUP BY IDTrabalhador ) AS tb1 ON S2205.IDTrabalhador = tb1.IDTrabalhador AND S2205.dataHora = tb1.datahora ORDER BY S2205.dataHora"

                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Here the latest row per worker is chosen before filtering, and the filter is applied
    ''' afterwards. This changes the result. Suppose a worker has an accepted row at 10:00 and a row
    ''' with idTipoRetorno 2 at 11:00. The 11:00 row wins the MAX and then fails the filter, so that
    ''' worker is left out entirely rather than shown at 10:00.
    ''' </summary>
    Public Function ListaS2206Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                ' The worker ID is cast to nvarchar so that + builds text instead of attempting
                ' numeric addition with the name and Cpf.
                Dim sqlQuery As String = "SELECT S2206.IdESocial as IdESocial, cast(S2206.IDTrabalhador as nvarchar(255)) + ' - ' + S2206.nmTrab +' - ' + S2206.Cpf as descricao, " &
                "S2206.numeroRecibo, S2206.dataHora, S2206.Protocolo,  S2206.nmTrab as nome " &
                " FROM S2206" &
                " INNER JOIN( SELECT S2206.IDTrabalhador, MAX ( datahora) AS datahora FROM S2206" &
                " WHERE tpAmb = " & [Shared].TipoAmbiente &
                " GROUP BY IDTrabalhador ) AS tb1 ON S2206.IDTrabalhador = tb1.IDTrabalhador AND S2206.dataHora = tb1.datahora" &
                " where idTipoRetorno = 1 AND excluido <> 1" &
                " ORDER BY S2206.dataHora"

                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Latest S2298 row per worker in the environment, kept only if that row itself is accepted and
    ''' not excluded. The filter is applied after the join, as in ListaS2206Exclusao.
    ''' </summary>
    Public Function ListaS2298Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                Dim sqlQuery As String = "SELECT S2298.IdESocial as IdESocial, cast(S2298.IDTrabalhador as nvarchar(255)) + ' - ' + S2298.nmTrab + ' - ' + S2298.Cpf as descricao, " &
                "S2298.numeroRecibo, S2298.dataHora, S2298.Protocolo,  S2298.nmTrab as nome" &
                " FROM S2298" &
                " INNER JOIN( SELECT S2298.IDTrabalhador, MAX ( datahora) AS datahora FROM S2298" &
                " WHERE tpAmb = " & [Shared].TipoAmbiente &
                " GROUP BY IDTrabalhador ) AS tb1 ON S2298.IDTrabalhador = tb1.IDTrabalhador AND S2298.dataHora = tb1.datahora" &
                " WHERE S2298.idTipoRetorno = 1 and S2298.excluido <> 1" &
                " ORDER BY S2298.dataHora"

                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Same after-join filtering as ListaS2298Exclusao, applied to S2299 rows.
    ''' </summary>
    Public Function ListaS2299Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                Dim sqlQuery As String = "SELECT S2299.IdESocial as IdESocial, cast(S2299.IDTrabalhador as nvarchar(255)) + ' - ' + S2299.nmTrab +' - ' + S2299.Cpf as descricao, " &
                "S2299.numeroRecibo, S2299.dataHora, S2299.Protocolo,  S2299.nmTrab as nome" &
                " FROM S2299" &
                " INNER JOIN( SELECT S2299.IDTrabalhador, MAX ( datahora) AS datahora FROM S2299" &
                " WHERE tpAmb = " & [Shared].TipoAmbiente &
                " GROUP BY IDTrabalhador ) AS tb1 ON S2299.IDTrabalhador = tb1.IDTrabalhador AND S2299.dataHora = tb1.datahora" &
                " WHERE S2299.idTipoRetorno = 1 and S2299.excluido <> 1" &
                " ORDER BY S2299.dataHora"

                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Same after-join filtering, applied to S2300. The latest row per worker is picked first, then
    ''' kept only if it passes the filter.
    ''' </summary>
    Public Function ListaS2300Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                Dim sqlQuery As String = "SELECT S2300.IdESocial as IdESocial, cast(S2300.IDTrabalhador as nvarchar(255)) + ' - ' + S2300.nmTrab + ' - ' + S2300.Cpf as descricao, " &
                "S2300.numeroRecibo, S2300.dataHora, S2300.Protocolo, S2300.nmTrab as nome" &
                " FROM S2300" &
                " INNER JOIN( SELECT S2300.IDTrabalhador, MAX ( datahora) AS datahora FROM S2300" &
                " WHERE tpAmb = " & [Shared].TipoAmbiente &
                " GROUP BY IDTrabalhador ) AS tb1 ON S2300.IDTrabalhador = tb1.IDTrabalhador AND S2300.dataHora = tb1.datahora" &
                " WHERE S2300.idTipoRetorno = 1 and S2300.excluido <> 1" &
                " ORDER BY S2300.dataHora"

                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Same pattern on S2306. A worker whose newest row in the environment is rejected or excluded
    ''' does not appear.
    ''' </summary>
    Public Function ListaS2306Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                Dim sqlQuery As String = "SELECT S2306.IdESocial AS IdESocial, cast(S2306.IDTrabalhador as nvarchar(255)) + ' - ' + S2306.nmTrab + ' - ' + S2306.Cpf AS descricao, S2306.numeroRecibo, S2306.dataHora, S2306.Protocolo, S2306.nmTrab as nome" &
                     " FROM S2306" &
                     " INNER JOIN ( SELECT S2306.IDTrabalhador, MAX ( datahora ) AS datahora FROM S2306" &
                     " WHERE tpAmb = " & [Shared].TipoAmbiente &
                     " GROUP BY IDTrabalhador ) AS tb1 ON S2306.IDTrabalhador = tb1.IDTrabalhador AND S2306.dataHora = tb1.datahora" &
                     " WHERE S2306.idTipoRetorno = 1 AND S2306.excluido <> 1" &
                     " ORDER BY S2306.dataHora"

                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Same pattern on S2399, with rows grouped by IDTrabalhador.
    ''' </summary>
    Public Function ListaS2399Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                Dim sqlQuery As String = "SELECT S2399.IdESocial AS IdESocial, cast(S2399.IDTrabalhador as nvarchar(255)) + ' - ' + S2399.nmTrab + ' - ' + S2399.Cpf AS descricao, S2399.numeroRecibo, S2399.dataHora, S2399.Protocolo,  S2399.nmTrab as nome" &
                    " FROM S2399" &
                    " INNER JOIN ( SELECT S2399.IDTrabalhador, MAX ( datahora ) AS datahora FROM S2399" &
                    " WHERE tpAmb = " & [Shared].TipoAmbiente &
                    " GROUP BY IDTrabalhador ) AS tb1 ON S2399.IDTrabalhador = tb1.IDTrabalhador AND S2399.dataHora = tb1.datahora" &
                    " WHERE S2399.idTipoRetorno = 1 AND S2399.excluido <> 1" &
                    " ORDER BY S2399.dataHora"

                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' S2400 rows are grouped by cpf instead of a worker ID, so each cpf gives at most one latest
    ''' row. The name comes from nmBenefic.
    ''' </summary>
    Public Function ListaS2400Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                ' Here descricao is built from the cpf, nmBenefic and Cpf columns, and nome comes
                ' from nmBenefic.
                Dim sqlQuery As String = "SELECT S2400.IdESocial AS IdESocial, cast(S2400.cpf as nvarchar(255)) + ' - ' + S2400.nmBenefic + ' - ' + S2400.Cpf AS descricao, S2400.numeroRecibo, S2400.dataHora, S2400.Protocolo, S2400.nmBenefic as nome" &
                    " FROM S2400" &
                    " INNER JOIN ( SELECT S2400.cpf, MAX ( datahora ) AS datahora FROM S2400" &
                    " WHERE tpAmb = " & [Shared].TipoAmbiente &
                    " GROUP BY cpf ) AS tb1 ON S2400.cpf = tb1.cpf AND S2400.dataHora = tb1.datahora" &
                    " WHERE S2400.idTipoRetorno = 1 AND S2400.excluido <> 1" &
                    " ORDER BY S2400.dataHora"

                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Also grouped by cpf. descricao here has only the name and the Cpf, with no leading number.
    ''' </summary>
    Public Function ListaS2405Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                Dim sqlQuery As String = "SELECT S2405.IdESocial AS IdESocial, S2405.nmBenefic + ' - ' + S2405.Cpf AS descricao, S2405.numeroRecibo, S2405.dataHora, S2405.Protocolo, S2405.nmBenefic as nome" &
                    " FROM S2405" &
                    " INNER JOIN ( SELECT S2405.cpf, MAX ( datahora ) AS datahora FROM S2405" &
                    " WHERE tpAmb = " & [Shared].TipoAmbiente &
                    " GROUP BY cpf ) AS tb1 ON S2405.cpf = tb1.cpf AND S2405.dataHora = tb1.datahora" &
                    " WHERE S2405.idTipoRetorno = 1 AND S2405.excluido <> 1" &
                    " ORDER BY S2405.dataHora"

                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Grouped by IDTrabalhador like the worker events, but the name comes from nmBeneficiario.
    ''' </summary>
    Public Function ListaS2410Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                Dim sqlQuery As String = "SELECT S2410.IdESocial AS IdESocial, cast( S2410.IDTrabalhador as nvarchar(255)) + ' - ' + S2410.nmBeneficiario + ' - ' + S2410.Cpf AS descricao, S2410.numeroRecibo, S2410.dataHora, S2410.Protocolo, S2410.nmBeneficiario as nome" &
                    " FROM S2410" &
                    " INNER JOIN ( SELECT S2410.IDTrabalhador, MAX ( datahora ) AS datahora FROM S2410" &
                    " WHERE tpAmb = " & [Shared].TipoAmbiente &
                    " GROUP BY IDTrabalhador ) AS tb1 ON S2410.IDTrabalhador = tb1.IDTrabalhador AND S2410.dataHora = tb1.datahora" &
                    " WHERE S2410.idTipoRetorno = 1 AND S2410.excluido <> 1" &
                    " ORDER BY S2410.dataHora"

                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Same shape as ListaS2410Exclusao, applied to S2416: grouped by IDTrabalhador, with the name
    ''' taken from nmBeneficiario.
    ''' </summary>
    Public Function ListaS2416Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                Dim sqlQuery As String = "SELECT S2416.IdESocial AS IdESocial, cast(S2416.IDTrabalhador as nvarchar(255)) + ' - ' + S2416.nmBeneficiario + ' - ' + S2416.Cpf AS descricao, S2416.numeroRecibo, S2416.dataHora, S2416.Protocolo, S2416.nmBeneficiario as nome" &
                    " FROM S2416" &
                    " INNER JOIN ( SELECT S2416.IDTrabalhador, MAX ( datahora ) AS datahora FROM S2416" &
                    " WHERE tpAmb = " & [Shared].TipoAmbiente &
                    " GROUP BY IDTrabalhador ) AS tb1 ON S2416.IDTrabalhador = tb1.IDTrabalhador AND S2416.dataHora = tb1.datahora" &
                    " WHERE S2416.idTipoRetorno = 1 AND S2416.excluido <> 1" &
                    " ORDER BY S2416.dataHora"

                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Same shape as ListaS2410Exclusao, applied to S2418.
    ''' </summary>
    Public Function ListaS2418Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                Dim sqlQuery As String = "SELECT S2418.IdESocial AS IdESocial, cast(S2418.IDTrabalhador as nvarchar(255)) + ' - ' + S2418.nmBeneficiario + ' - ' + S2418.Cpf AS descricao, S2418.numeroRecibo, S2418.dataHora, S2418.Protocolo,  S2418.nmBeneficiario as nome" &
                    " FROM S2418" &
                    " INNER JOIN ( SELECT S2418.IDTrabalhador, MAX ( datahora ) AS datahora FROM S2418" &
                    " WHERE tpAmb = " & [Shared].TipoAmbiente &
                    " GROUP BY IDTrabalhador ) AS tb1 ON S2418.IDTrabalhador = tb1.IDTrabalhador AND S2418.dataHora = tb1.datahora" &
                    " WHERE S2418.idTipoRetorno = 1 AND S2418.excluido <> 1" &
                    " ORDER BY S2418.dataHora"

                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Same shape as ListaS2410Exclusao, applied to S2420.
    ''' </summary>
    Public Function ListaS2420Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                Dim sqlQuery As String = "SELECT S2420.IdESocial AS IdESocial, cast( S2420.IDTrabalhador as nvarchar(255)) + ' - ' + S2420.nmBeneficiario + ' - ' + S2420.Cpf AS descricao, S2420.numeroRecibo, S2420.dataHora, S2420.Protocolo, S2420.nmBeneficiario as nome" &
                    " FROM S2420" &
                    " INNER JOIN ( SELECT S2420.IDTrabalhador, MAX ( datahora ) AS datahora FROM S2420" &
                    " WHERE tpAmb = " & [Shared].TipoAmbiente &
                    " GROUP BY IDTrabalhador ) AS tb1 ON S2420.IDTrabalhador = tb1.IDTrabalhador AND S2420.dataHora = tb1.datahora" &
                    " WHERE S2420.idTipoRetorno = 1 AND S2420.excluido <> 1" &
                    " ORDER BY S2420.dataHora"

                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Runs two queries on S2230 and appends their results. The first keeps the latest row per
    ''' worker and IDAfastamento, and the second keeps the latest row per worker and IDFerias.
    ''' </summary>
    Public Function ListaS2230Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)

                Dim resultado As New List(Of PesquisaRecibo)

                ' Rows whose IDAfastamento is NULL still form a group in the subquery. They cannot
                ' satisfy the join's equality test, however, so they drop out here and can only
                ' come back through the IDFerias query.
                Dim sqlQuery As String = "SELECT S2230.IdESocial as IdESocial, cast(S2230.IDTrabalhador as nvarchar(255)) + ' - ' + S2230.nmTrab + ' - ' + S2230.Cpf as descricao, S2230.numeroRecibo, S2230.dataHora, S2230.Protocolo, S2230.nmTrab as nome " &
                " FROM S2230" &
                " INNER JOIN( SELECT S2230.IDTrabalhador, S2230.IDAfastamento, MAX ( datahora) AS datahora FROM S2230" &
                " WHERE tpAmb = " & [Shared].TipoAmbiente &
                " GROUP BY IDTrabalhador, IDAfastamento) AS tb1 ON S2230.IDTrabalhador = tb1.IDTrabalhador AND S2230.IDAfastamento = tb1.IDAfastamento and S2230.dataHora = tb1.datahora" &
                " WHERE S2230.idTipoRetorno = 1 AND S2230.excluido <> 1" &
                " ORDER BY S2230.dataHora"

                Dim resultados2230Afastamento As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                ' Results from the IDAfastamento query come first. Each of the two parts is
                ' ordered by dataHora on its own, so the combined list is not sorted by dataHora
                ' as a whole.
                resultado.AddRange(resultados2230Afastamento)

                ' A row whose IDAfastamento and IDFerias are both set can match both queries, and
                ' then it appears twice in the result.
                Dim sqlQuery2230Ferias As String = "SELECT S2230.IdESocial as IdESocial, cast(S2230.IDTrabalhador as nvarchar(255)) + ' - ' + S2230.nmTrab + ' - ' + S2230.Cpf as descricao, S2230.numeroRecibo, S2230.dataHora, S2230.Protocolo, S2230.nmTrab as nome " &
                " FROM S2230" &
                " INNER JOIN( SELECT S2230.IDTrabalhador, S2230.IDFerias, MAX ( datahora) AS datahora FROM S2230" &
                " WHERE tpAmb = " & [Shared].TipoAmbiente &
                " GROUP BY IDTrabalhador, IDFerias) AS tb1 ON S2230.IDTrabalhador = tb1.IDTrabalhador AND S2230.IDFerias = tb1.IDFerias and S2230.dataHora = tb1.datahora" &
                " WHERE S2230.idTipoRetorno = 1 AND S2230.excluido <> 1" &
                " ORDER BY S2230.dataHora"

                Dim resultados2230Ferias As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery2230Ferias).ToList()
                resultado.AddRange(resultados2230Ferias)

                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' S2231 rows are grouped per worker and IDLotacao, so a worker with two lotações can
    ''' contribute two rows. As before, rows with a NULL IDLotacao fail the join.
    ''' </summary>
    Public Function ListaS2231Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                Dim sqlQuery As String = "SELECT S2231.IdESocial as IdESocial, cast(S2231.IDTrabalhador as nvarchar(255)) + ' - ' + S2231.nmTrab + ' - ' + S2231.Cpf as descricao, " &
                "S2231.numeroRecibo, S2231.dataHora, S2231.Protocolo, S2231.nmTrab as nome" &
                " FROM S2231" &
                " INNER JOIN( SELECT S2231.IDTrabalhador, S2231.IDLotacao, MAX ( datahora) AS datahora FROM S2231" &
                " WHERE tpAmb = " & [Shared].TipoAmbiente &
                " GROUP BY IDTrabalhador, IDLotacao ) AS tb1 ON S2231.IDTrabalhador = tb1.IDTrabalhador AND S2231.IDLotacao = tb1.IDLotacao AND S2231.dataHora = tb1.datahora" &
                " WHERE S2231.idTipoRetorno = 1 AND S2231.excluido <> 1" &
                " ORDER BY S2231.dataHora"

                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Lists the latest accepted S1200 row per cpf for the selected period. In December it also
    ''' appends the rows whose period is the year alone.
    ''' </summary>
    Public Function ListaS1200Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)

                ' Mes is treated as text and padded to two digits. Month "3" becomes "03", so the
                ' period is the year followed by "-03", the format that perApur is compared
                ' against.
                Dim mes As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0"c)

                Dim sqlQuery As String = "SELECT S1200.IdESocial AS IdESocial, S1200.nome " &
" +  ' - ' + S1200.Cpf AS descricao, S1200.numeroRecibo, " &
"S1200.dataHora, S1200.Protocolo, S1200.cpf, S1200.nome AS nome" &
" FROM S1200" &
" INNER JOIN ( SELECT S1200.cpf, S1200.perApur, MAX ( datahora ) AS datahora FROM S1200" &
" WHERE tpAmb = " & [Shared].TipoAmbiente &
" GROUP BY cpf, perApur ) AS tb1 ON S1200.cpf = tb1.cpf AND S1200.perApur = tb1.perApur AND S1200.dataHora = tb1.datahora" &
" WHERE S1200.idTipoRetorno = 1 AND S1200.excluido <> 1 AND S1200.perApur = @perApur ORDER BY S1200.dataHora"

                ' The period is bound as @perApur, while tpAmb is concatenated into the text.
                ' Grouping by cpf and perApur before this filter means the latest row is chosen
                ' per period.
                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery, New With {.perApur = mes}).ToList()

                ' Only when the selected month is 12 does a second query run, with perApur equal
                ' to [Shared].Ano alone. Its rows are appended after the monthly rows.
                If [Shared].Mes = 12 Then

                    Dim sqlQuery13 As String = "SELECT S1200.IdESocial AS IdESocial, S1200.nome + ' - ' + S1200.Cpf AS descricao, S1200.numeroRecibo, S1200.dataHora, S1200.Protocolo, S1200.nome AS nome" &
    " FROM S1200" &
    " INNER JOIN ( SELECT S1200.cpf, S1200.perApur, MAX ( datahora ) AS datahora FROM S1200" &
    " WHERE tpAmb = " & [Shared].TipoAmbiente &
    " GROUP BY cpf, perApur ) AS tb1 ON S1200.cpf = tb1.cpf AND S1200.perApur = tb1.perApur AND S1200.dataHora = tb1.datahora" &
    " WHERE S1200.idTipoRetorno = 1 AND S1200.excluido <> 1 AND S1200.perApur = @perApur ORDER BY S1200.dataHora"

                    ' The year-only rows are ordered by dataHora only among themselves, because
                    ' they come from a separate query.
                    Dim resultados13 As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery13, New With {.perApur = [Shared].Ano}).ToList()
                    resultado.AddRange(resultados13)


                End If

                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Same monthly query as ListaS1200Exclusao, applied to S1202 rows, with the December
    ''' extension.
    ''' </summary>
    Public Function ListaS1202Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)

                ' Same period format as ListaS1200Exclusao. For example, month "11" stays "11" and
                ' the period is the year followed by "-11".
                Dim mes As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0"c)

                Dim sqlQuery As String = "SELECT S1202.IdESocial AS IdESocial, S1202.nome + ' - ' + S1202.Cpf AS descricao, S1202.numeroRecibo, S1202.dataHora, S1202.Protocolo, S1202.nome AS nome" &
                        " FROM S1202" &
                        " INNER JOIN( SELECT S1202.cpf, s1202.perApur, MAX( datahora ) AS datahora FROM S1202" &
                        " WHERE tpAmb = " & [Shared].TipoAmbiente &
                        " GROUP BY cpf,perApur) AS tb1 ON S1202.cpf = tb1.cpf and s1202.perApur = tb1.perApur AND S1202.dataHora = tb1.datahora" &
                        " WHERE S1202.idTipoRetorno = 1 AND S1202.excluido <> 1 and S1202.perApur = @perApur ORDER BY S1202.dataHora"

                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery, New With {.perApur = mes}).ToList()

                ' In December the year-only period is added here too. For any other month the list
                ' holds only that month's rows.
                If [Shared].Mes = 12 Then

                    Dim sqlQuery13 As String = "SELECT S1202.IdESocial AS IdESocial, S1202.nome + ' - ' + S1202.Cpf AS descricao, S1202.numeroRecibo, S1202.dataHora, S1202.Protocolo, S1202.nome AS nome" &
                        " FROM S1202" &
                        " INNER JOIN( SELECT S1202.cpf, s1202.perApur, MAX( datahora ) AS datahora FROM S1202" &
                        " WHERE tpAmb = " & [Shared].TipoAmbiente &
                        " GROUP BY cpf,perApur) AS tb1 ON S1202.cpf = tb1.cpf and s1202.perApur = tb1.perApur AND S1202.dataHora = tb1.datahora" &
                        " WHERE S1202.idTipoRetorno = 1 AND S1202.excluido <> 1 and S1202.perApur = @perApur ORDER BY S1202.dataHora"

                    Dim resultados13 As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery13, New With {.perApur = [Shared].Ano}).ToList()
                    resultado.AddRange(resultados13)


                End If

                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function
    ''' <summary>
    ''' Same monthly query as ListaS1200Exclusao, applied to S1207 rows, with the December
    ''' extension.
    ''' </summary>
    Public Function ListaS1207Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)

                Dim mes As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0"c)

                Dim sqlQuery As String = "SELECT S1207.IdESocial AS IdESocial,  S1207.nome + ' - ' + S1207.Cpf AS descricao, S1207.numeroRecibo, S1207.dataHora, S1207.Protocolo, S1207.nome AS nome" &
                        " FROM S1207" &
                        " INNER JOIN( SELECT S1207.cpf, S1207.perApur, MAX( datahora ) AS datahora FROM S1207" &
                        " WHERE tpAmb = " & [Shared].TipoAmbiente &
                        " GROUP BY cpf,perApur) AS tb1 ON S1207.cpf = tb1.cpf and S1207.perApur = tb1.perApur AND S1207.dataHora = tb1.datahora" &
                        " WHERE S1207.idTipoRetorno = 1 AND S1207.excluido <> 1 and S1207.perApur = @perApur ORDER BY S1207.dataHora"

                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery, New With {.perApur = mes}).ToList()
                ' As in ListaS1202Exclusao, the year-only rows are appended only when the month is
                ' 12.
                If [Shared].Mes = 12 Then

                    Dim sqlQuery13 As String = "SELECT S1207.IdESocial AS IdESocial, S1207.nome + ' - ' + S1207.Cpf AS descricao, S1207.numeroRecibo, S1207.dataHora, S1207.Protocolo, S1207.nome AS nome" &
                        " FROM S1207" &
                        " INNER JOIN( SELECT S1207.cpf, S1207.perApur, MAX( datahora ) AS datahora FROM S1207" &
                        " WHERE tpAmb = " & [Shared].TipoAmbiente &
                        " GROUP BY cpf,perApur) AS tb1 ON S1207.cpf = tb1.cpf and S1207.perApur = tb1.perApur AND S1207.dataHora = tb1.datahora" &
                        " WHERE S1207.idTipoRetorno = 1 AND S1207.excluido <> 1 and S1207.perApur = @perApur ORDER BY S1207.dataHora"

                    Dim resultados13 As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery13, New With {.perApur = [Shared].Ano}).ToList()
                    resultado.AddRange(resultados13)


                End If

                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Monthly S1210 rows only. Unlike the other period-based methods, there is no December query,
    ''' so the list never includes year-only periods.
    ''' </summary>
    Public Function ListaS1210Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)

                Dim mes As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0"c)

                Dim sqlQuery As String = "SELECT S1210.IdESocial AS IdESocial, S1210.nome + ' - ' + S1210.Cpf AS descricao, " &
"S1210.numeroRecibo, S1210.dataHora, S1210.Protocolo, S1210.nome AS nome" &
" FROM S1210" &
" INNER JOIN ( SELECT S1210.cpf, S1210.perApur, MAX ( datahora ) AS datahora FROM S1210" &
" WHERE tpAmb = " & [Shared].TipoAmbiente & " GROUP BY cpf, perApur ) AS tb1" &
" ON S1210.cpf = tb1.cpf AND S1210.perApur = tb1.perApur AND S1210.dataHora = tb1.datahora" &
" WHERE S1210.idTipoRetorno = 1 AND S1210.excluido <> 1 AND S1210.perApur = @perApur ORDER BY S1210.dataHora"

                ' The latest row is picked per cpf and perApur before the @perApur filter, so rows
                ' from other periods do not hide this period's rows.
                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery, New With {.perApur = mes}).ToList()
                Return resultado


            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Latest accepted S2210 row per worker and IDAcidente, so each accident of a worker is listed
    ''' separately. The name comes from the nome column.
    ''' </summary>
    Public Function ListaS2210Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                Dim sqlQuery As String = "SELECT S2210.IdESocial AS IdESocial, CAST( S2210.IDTrabalhador AS nvarchar ( 255)) + ' - ' + S2210.nome + ' - ' + S2210.Cpf AS descricao, " &
"S2210.numeroRecibo, S2210.dataHora, S2210.Protocolo, S2210.nome AS nome" &
" FROM S2210" &
" INNER JOIN ( SELECT IDTrabalhador, IDAcidente, MAX ( datahora ) AS datahora FROM S2210" &
" WHERE tpAmb = " & [Shared].TipoAmbiente &
" GROUP BY IDTrabalhador, IDAcidente ) AS tb1 ON S2210.IDTrabalhador = tb1.IDTrabalhador AND" &
" S2210.IDAcidente = tb1.IDAcidente AND S2210.dataHora = tb1.datahora" &
" WHERE S2210.idTipoRetorno = 1 AND S2210.excluido <> 1" &
" ORDER BY S2210.dataHora"

                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function
    ''' <summary>
    ''' Latest accepted S2220 row per worker and IDExame, so each exam is listed separately. The
    ''' filter is applied after the join.
    ''' </summary>
    Public Function ListaS2220Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                Dim sqlQuery As String = "SELECT S2220.IdESocial AS IdESocial, CAST( S2220.IDTrabalhador AS nvarchar( 255) ) + ' - ' + S2220.nome + ' - ' + S2220.Cpf AS descricao, " &
"S2220.numeroRecibo, S2220.dataHora, S2220.Protocolo, S2220.nome AS nome" &
" FROM S2220" &
" INNER JOIN ( SELECT IDTrabalhador, IDExame, MAX( datahora ) AS datahora FROM S2220" &
" WHERE tpAmb = " & [Shared].TipoAmbiente &
" GROUP BY IDTrabalhador, IDExame ) AS tb1 ON S2220.IDTrabalhador = tb1.IDTrabalhador AND S2220.IDExame = tb1.IDExame AND S2220.dataHora = tb1.datahora" &
" WHERE S2220.idTipoRetorno = 1 AND S2220.excluido <> 1 ORDER BY S2220.dataHora"

                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

    ''' <summary>
    ''' Latest accepted S2240 row per worker and IDRisco. As in the other grouped queries, rows with
    ''' a NULL IDRisco cannot match the join.
    ''' </summary>
    Public Function ListaS2240Exclusao() As List(Of PesquisaRecibo)


        Try

            Using db As SqlConnection = (New Connection().bancoESocial)


                Dim sqlQuery As String = "SELECT S2240.IdESocial AS IdESocial, CAST( S2240.IDTrabalhador AS nvarchar( 255) ) + ' - ' + S2240.nmTrab + ' - ' + S2240.Cpf AS descricao, " &
"S2240.numeroRecibo, S2240.dataHora, S2240.Protocolo, S2240.nmTrab AS nome" &
" FROM S2240" &
" INNER JOIN ( SELECT IDTrabalhador, IDRisco, MAX ( datahora ) AS datahora FROM S2240" &
" WHERE tpAmb = " & [Shared].TipoAmbiente &
" GROUP BY IDTrabalhador ,IDRisco ) AS tb1 ON S2240.IDTrabalhador = tb1.IDTrabalhador and S2240.IDRisco = tb1.IDRisco AND S2240.dataHora = tb1.datahora" &
" WHERE S2240.idTipoRetorno = 1 AND S2240.excluido <> 1 ORDER BY S2240.dataHora"

                ' Dapper maps by alias onto PesquisaRecibo, as in the other Lista methods. An
                ' empty table or environment gives an empty list, not Nothing.
                Dim resultado As List(Of PesquisaRecibo) = db.Query(Of PesquisaRecibo)(sqlQuery).ToList()
                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim resultado As New List(Of PesquisaRecibo)
            Return resultado
        End Try

    End Function

End Class
