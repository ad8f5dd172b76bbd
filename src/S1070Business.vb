' Keeps S1070 process records in the eSocial database and compares them with the processes and
' suspensions in the company database to build the grid of S1070 events to send. ListFolha and
' ListESocial load the two sides for the period made from the module-level Ano and Mes, and
' mostraGridS1070 compares them to choose, for each process, an inclusion, alteration, operation-4
' entry or a status row. Insert and Update write the unsent row, and UpdateEventoNaoProcessado and
' UpdateEventoProcessado later record the return for a sent row. The methods share module-level
' values such as TipoAmbiente, Empresa, Firma, UsuarioBanco and VersaoEsocial, and each opens and
' disposes its own connection. On error most methods show a message box and return Nothing, False,
' an empty string or an empty list instead of raising.
Imports Dapper

Public Class S1070Business

    ''' <summary>
    ''' True when a suspension of either list has no partner of the same IdESocial and code in the
    ''' other, so one was added, removed or replaced.
    ''' </summary>
    Public Shared Function TemSuspensaoSemPar(a As List(Of S1070InfoSusp), b As List(Of S1070InfoSusp)) As Boolean
        ' Matching only tests whether a partner exists, so duplicates collapse: a =
        ' {(X,10),(X,20)} with b = {(X,10)} gives True because (X,20) has no partner, while a =
        ' {(X,10),(X,10)} with b = {(X,10)} gives False. Two empty lists give False. Both lists
        ' must be non-Nothing. The non-short-circuit And and Or evaluate every operand.
        Return a.Any(Function(s) Not b.Any(Function(p) p.IdESocial = s.IdESocial And p.CodSusp = s.CodSusp)) Or
            b.Any(Function(p) Not a.Any(Function(s) s.IdESocial = p.IdESocial And s.CodSusp = p.CodSusp))
    End Function

    ''' <summary>
    ''' Returns the next ordinal for building an IdESocial, taken from the numeric part of the
    ''' highest existing id. On any exception it returns 1, the same value as for an empty table.
    ''' </summary>
    Public Function MaxId() As Integer
        Try
            Using bdESocial = New Connection().bancoESocial
                ' Reads the five characters starting at position 32 of each IdeSocial as an
                ' integer and takes the maximum; ISNULL makes an empty table give 0. If the
                ' highest such part is 41, the method returns 42.
                Dim ide As Integer = bdESocial.Query(Of Integer)("SELECT ISNULL(MAX(CONVERT(INTEGER, SUBSTRING(IdeSocial,32 ,5))), 0) AS IdESocial FROM S1070").SingleOrDefault()
                Return ide + 1
            End Using

        Catch ex As Exception
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Returns every row with no fimValid, with a computed SituacaoEnvio: no protocol gives
    ''' "Aguardando envio", a protocol with no return gives "Aguardando retorno", return 0 gives
    ''' "Rejeitado", return 1 gives "Processado", and anything else gives "Erro". After a failure it
    ''' returns Nothing, so callers must check.
    ''' </summary>
    Public Function GetEventoPendente() As List(Of S1070Mapping)
        Try
            Using bdESocial = New Connection().bancoESocial
                Dim buscaEventosPendentes = "SELECT *, IIF((protocolo IS NULL), 'Aguardando envio',IIF((protocolo IS NOT NULL AND retornoProcessamento IS NULL), 'Aguardando retorno',IIF((protocolo IS NOT NULL AND retornoProcessamento = 0), 'Rejeitado',IIF((protocolo IS NOT NULL AND retornoProcessamento = 1), 'Processado', 'Erro')))) AS SituacaoEnvio FROM S1070 WHERE fimValid IS NULL"
                Return bdESocial.Query(Of S1070Mapping)(buscaEventosPendentes).ToList
            End Using
        Catch ex As Exception
            MsgBox("Erro ao carregar eventos pendentes!", MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True when an open, unsent row exists for this type, number and validity start. The filter is
    ''' the same one Update and its suspension statements use, so a True result means Update has a
    ''' row to change.
    ''' </summary>
    Public Function VerificaEvento(tpProc As String, nrProc As String, iniValid As String) As Boolean
        Try
            Using bdESocial = New Connection().bancoESocial
                Dim selectS1070 = "SELECT COUNT(*) FROM S1070 WHERE tpProc = @tpProc AND nrProc = @nrProc AND iniValid = @iniValid AND fimValid IS NULL AND protocolo IS NULL"
                Dim qtdeEventoS1070 As Integer = bdESocial.Query(Of Integer)(selectS1070, New With {tpProc, nrProc, iniValid}).SingleOrDefault
                Return qtdeEventoS1070 > 0
            End Using
        Catch ex As Exception
            MsgBox("Erro ao verificar evento na base de dados!", MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the header and its suspensions together. dataHora, user, machine, return type,
    ''' application version, environment and eSocial version are put into the SQL text; the other
    ''' columns come from S1070's properties as parameters.
    ''' </summary>
    Public Function Insert(S1070 As S1070Mapping, idTipoRetorno As Integer) As Boolean
        Try
            Using bdESocial = New Connection().bancoESocial
                ' BeginTransaction needs an open connection, so it is opened here when the pooled
                ' connection arrives closed.
                If bdESocial.State = ConnectionState.Closed Then bdESocial.Open()
                Using tran = bdESocial.BeginTransaction()
                ' The header runs inside tran, so it is undone together with the suspensions if
                ' any later statement fails.
                Dim inserts As Integer = bdESocial.Execute("INSERT INTO S1070 (idEsocial, tpProc, nrProc, iniValid, indAutoria, indMatProc, observacao, ufVara, codMunic, idVara, dataHora, usuario, maquina, idTipoRetorno, IDOperacao, verProc, tpAmb, versaoEsocial, protocolo) VALUES (@IDesocial, @tpProc, @nrProc, @iniValid, @indAutoria, @indMatProc, @observacao, @ufVara, @codMunic, @idVara, '" & Now.ToString("MM/dd/yyyy HH:mm:ss") & "', '" & UsuarioBanco & "', '" & Environment.MachineName & "', " & idTipoRetorno & ", @IDOperacao, '" & VersaoAplicativoEsocial & "', " & TipoAmbiente & ", '" & VersaoEsocial & "', @protocolo)", S1070, tran)

                ' Each suspension is inserted with its own statement in one transaction. If one
                ' fails, the header and earlier suspensions roll back and the method returns False. A
                ' Nothing listaInfoSusp inserts the header only.
                If Not IsNothing(S1070.listaInfoSusp) Then
                    ' Each suspension is stored under the header's IdESocial, type and number, so
                    ' ListESocial can load it back by idEsocial.
                    For Each info In S1070.listaInfoSusp
                        bdESocial.Execute("INSERT INTO S1070InfoSusp (idEsocial, tpProc, nrProc, codSusp, indSusp, dtDecisao, indDeposito) VALUES (@idEsocial, @tpProc, @nrProc, @codSusp, @indSusp, @dtDecisao, @indDeposito)", New With {S1070.IdESocial, S1070.TpProc, S1070.NrProc, info.CodSusp, info.IndSusp, info.DtDecisao, info.IndDeposito}, tran)
                    Next
                End If
                ' Commit comes only after every suspension; an exception before it disposes the
                ' transaction uncommitted.
                tran.Commit()
                Return True
                End Using
            End Using
        Catch ex As Exception
            ' Any failure, including opening the connection, is shown to the user and reported as
            ' False.
            MsgBox("Erro ao inserir evento S1070 na base de dados do eSocial!", MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Rewrites the open, unsent row for the type, number and validity start. Those three values
    ''' are the key and are never changed here. Clearing retornoProcessamento and
    ''' mensagemProcessamento drops any earlier return from the row.
    ''' </summary>
    Public Function Update(S1070 As S1070Mapping, idTipoRetorno As Integer) As Boolean
        Try
            Using bdESocial = New Connection().bancoESocial
                ' The timestamp is formatted MM/dd/yyyy HH:mm:ss, the same text form Insert
                ' writes.
                bdESocial.Execute("UPDATE S1070 SET indAutoria=@indAutoria, indMatProc=@indMatProc, observacao=@observacao, ufVara=@ufVara, codMunic=@codMunic, idVara=@idVara, retornoProcessamento = null, mensagemProcessamento = null, dataHora = '" + DateAndTime.Now.ToString("MM/dd/yyyy HH:mm:ss") + "', usuario = '" + UsuarioBanco + "', maquina = '" + Environment.MachineName + "', idTipoRetorno = " & idTipoRetorno & " WHERE tpProc = @tpProc AND nrProc = @nrProc AND iniValid = @iniValid AND fimValid IS NULL AND protocolo IS NULL", S1070)

                ' Suspensions are replaced wholesale. Those of the open unsent row for this type,
                ' number and validity start are deleted, then the current list is inserted under
                ' that row's idEsocial.
                Dim delete = bdESocial.Execute("DELETE FROM S1070InfoSusp WHERE idEsocial IN (SELECT idEsocial FROM S1070 WHERE tpProc=@tpProc AND nrProc=@nrProc AND iniValid=@iniValid AND fimValid IS NULL AND protocolo IS NULL)", New With {S1070.TpProc, S1070.NrProc, S1070.IniValid})

                ' listaInfoSusp must not be Nothing here. A Nothing list throws, the catch shows
                ' the message and the method returns False after the header and delete have
                ' already run.
                For Each susp As S1070InfoSusp In S1070.listaInfoSusp
                    ' INSERT ... SELECT takes idEsocial from the matching open unsent S1070 row,
                    ' so no id has to be passed in. With no matching row nothing is inserted; with
                    ' several, each gets a copy.
                    bdESocial.Execute("INSERT INTO S1070InfoSusp (idEsocial, tpProc, nrProc, codSusp, indSusp, dtDecisao, indDeposito) SELECT idEsocial, @tpProc, @nrProc, @codSusp, @indSusp, @dtDecisao, @indDeposito FROM S1070 WHERE tpProc = @tpProc AND nrProc = @nrProc AND iniValid = @iniValid AND fimValid IS NULL AND protocolo IS NULL", New With {S1070.TpProc, S1070.NrProc, S1070.IniValid, susp.CodSusp, susp.IndSusp, susp.DtDecisao, susp.IndDeposito})
                Next
                ' Returns True even when no row matched the key.
                Return True
            End Using
        Catch ex As Exception
            MsgBox("Erro ao inserir evento S1070 na base de dados do eSocial!", MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the protocol into logXml on the row whose id equals the event's IdESocial. Returns
    ''' True even when no row matches.
    ''' </summary>
    Public Function UpdateEventoAceito(S1070 As S1070Mapping) As Boolean
        Try
            Using bdESocial = New Connection().bancoESocial
                Dim update = bdESocial.Execute("UPDATE logXml SET protocolo = @protocolo WHERE id = @Idesocial", S1070)
                Return True
            End Using
        Catch ex As Exception
            MsgBox("Erro ao atualizar evento S1070 na base de dados do eSocial!", MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records a processing return on the sent row for the key. The IS NOT NULL protocol test makes
    ''' it the counterpart of Update, which touches only unsent rows.
    ''' </summary>
    Public Function UpdateEventoNaoProcessado(S1070 As S1070Mapping, idTipoRetorno As Integer) As Boolean
        Try
            Using bdESocial = New Connection().bancoESocial
                ' retornoProcessamento and mensagemProcessamento come from S1070; only
                ' idTipoRetorno is put into the SQL text.
                Dim update = bdESocial.Execute("UPDATE S1070 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = " & idTipoRetorno & " WHERE tpProc = @tpProc AND nrProc = @nrProc AND iniValid = @iniValid AND fimValid is null AND protocolo IS NOT NULL", S1070)
                Return True
            End Using
        Catch ex As Exception
            MsgBox("Erro ao atualizar evento S1070 na base de dados do eSocial!", MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records the outcome of a sent event, located by its IdESocial.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using bdESocial = New Connection().bancoESocial

                ' Only an accepted return stores the receipt number. A rejected one leaves any
                ' existing numeroRecibo unchanged.
                If retornoProcessamento Then
                    Dim update = bdESocial.Execute("UPDATE S1070 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial", New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, IdESocial})
                    Return True
                Else
                    Dim update = bdESocial.Execute("UPDATE S1070 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial", New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, IdESocial})
                    Return True
                End If
            End Using
        Catch ex As Exception
            MsgBox("Erro ao atualizar evento S1070 na base de dados do eSocial!", MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the operation code of the row with this exact type, number, validity start and
    ''' dataHora. mostraGridS1070 calls it to refresh IDOperacao.
    ''' </summary>
    Public Function RetornaIDOperacao(tpPRoc As Integer, nrProc As String, iniValid As String, DataHora As DateTime) As String
        Try
            Using bdESocial = New Connection().bancoESocial
                Dim select1070 As String = "SELECT IDOperacao FROM S1070 WHERE tpProc = @tpProc and nrProc = @nrProc AND iniValid = @iniValid AND dataHora = @dataHora"
                ' SingleOrDefault gives Nothing when no row matches and throws when more than one
                ' does; the catch then turns that case into an empty string.
                Dim retorno = bdESocial.Query(Of String)(select1070, New With {tpPRoc, nrProc, iniValid, DataHora}).SingleOrDefault
                Return retorno
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Loads, for the current period and environment, the most recent row of each process number
    ''' and validity start, each with its suspensions.
    ''' </summary>
    Public Function ListESocial() As List(Of S1070Mapping)
        Try
            Using esocial = New Connection().bancoESocial

                ' Builds the period key from the year and month with the month padded to two
                ' digits, so Mes "3" becomes Ano & "-03", the form iniValid is compared with.
                Dim aaaa_mm = Ano & "-" & Mes.PadLeft(2, "0")
                ' The derived table finds the maximum dataHora per number and validity start, and
                ' the join keeps only rows carrying that timestamp. Two rows with the same latest
                ' timestamp both come back.
                Dim strSQL = "SELECT s.tpProc, s.nrProc, S.iniValid, s.indAutoria, s.indMatProc, s.observacao, s.ufVara, s.codMunic, s.idVara, S.protocolo, S.retornoProcessamento, " &
                "S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo, S.IDOperacao FROM S1070 S, " &
                "( SELECT nrProc, iniValid, MAX (dataHora) AS dataHora FROM S1070 where iniValid = @aaaa_mm and tpAmb = " & TipoAmbiente & " GROUP BY nrProc, iniValid ) AS TB " &
                "WHERE TB.nrProc = S.nrProc AND TB.iniValid = S.iniValid AND TB.dataHora = S.dataHora AND S.inivalid = @aaaa_mm ORDER BY S.dataHora DESC"

                Dim list As List(Of S1070Mapping) = esocial.Query(Of S1070Mapping)(strSQL, New With {aaaa_mm}, Nothing, True, Nothing, Nothing).ToList

                ' Runs one query per header to attach its suspensions. Each header gets a list,
                ' which may be empty.
                For Each S1070 In list
                    Dim select1070 = "Select IdEsocial, codSusp, indSusp, dtDecisao, indDeposito from S1070InfoSusp where idEsocial = @IdESocial"

                    Dim listInfoSusp As List(Of S1070InfoSusp) = esocial.Query(Of S1070InfoSusp)(select1070, New With {S1070.IdESocial}, Nothing, True, Nothing, Nothing).ToList
                    S1070.listaInfoSusp = listInfoSusp
                Next
                Return list
            End Using

        Catch ex As Exception
            ' Shows the full exception text and returns Nothing, so callers must check before
            ' using the list.
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Loads every non-deleted process of the current Empresa and Firma from the company database,
    ''' each joined to its latest eSocial row for the period.
    ''' </summary>
    Public Function ListFolha() As List(Of S1070Mapping)
        Try
            Using dbEmpresa = New Connection().banco

                Dim aaaa_mm = Ano & "-" & Mes.PadLeft(2, "0")

                ' The eSocial table is reached through the BancoDeDadoESocial database-name
                ' prefix. The LEFT JOIN keeps processes with no eSocial row in the period; their
                ' iniValid and idesocial come back as Nothing, which mostraGridS1070 then reads as
                ' a new inclusion.
                Dim strSelect = "SELECT P.ID, Result.iniValid, P.TipoProcesso AS TpProc, P.NumeroProcesso AS NrProc, P.IndAutoria, P.IndMateria AS" +
                " IndMatProc, P.Observacao, P.UF AS UfVara, P.CodigoMunicipio AS" +
                " CodMunic, P.IdVara, result.idesocial FROM PROCESSO P" +
                " LEFT JOIN ( SELECT s.tpProc, s.nrProc, S.iniValid, s.indAutoria," +
                " s.indMatProc, s.observacao, s.ufVara, s.codMunic, s.idVara, S.protocolo, S.retornoProcessamento," +
                " S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo," +
                " S.IDOperacao FROM " & BancoDeDadoESocial & ".dbo.S1070 S, ( SELECT" +
                " nrProc, iniValid, MAX (dataHora) AS dataHora FROM " & BancoDeDadoESocial & ".dbo.S1070" +
                " GROUP BY nrProc, iniValid ) AS TB WHERE TB.nrProc = S.nrProc AND" +
                " TB.iniValid = S.iniValid AND TB.dataHora = S.dataHora AND" +
                " S.inivalid = @aaaa_mm) AS Result ON p.TipoProcesso = Result.tpProc" +
                " AND p.NumeroProcesso = Result.nrProc" +
                     " WHERE P.codemp = @emp AND P.codfirma = @fir and (p.DELETADO = 0 OR p.DELETADO is NULL )"

                Dim list As List(Of S1070Mapping) = dbEmpresa.Query(Of S1070Mapping)(strSelect, New With {.emp = Empresa, .fir = Firma, aaaa_mm}).ToList

                Dim strSuspensao As String = "SELECT P.IDProcesso, P.CodigoSuspensao AS CodSusp, P.IndSuspensao AS" +
                                           " IndSusp, P.DataDecisao AS DtDecisao, P.IndDeposito FROM" +
                                           " PROCESSOSUSPENSAO P" +
                                           " WHERE P.codemp = @emp AND P.codfirma = @fir and (p.DELETADO = 0 OR p.DELETADO is NULL )"

                ' All suspensions of the company and firm are read in a single query and spread
                ' over the processes in memory by matching process ID to IDProcesso.
                Dim listsusp As List(Of S1070InfoSusp) = dbEmpresa.Query(Of S1070InfoSusp)(strSuspensao, New With {.emp = Empresa, .fir = Firma}).ToList

                For i As Integer = 0 To list.Count - 1
                    Dim lista1070Susp As New List(Of S1070InfoSusp)
                    For ii As Integer = 0 To listsusp.Count - 1

                        If list(i).ID = listsusp(ii).IDProcesso Then
                            Dim info1070Susp As S1070InfoSusp = New S1070InfoSusp()
                            ' Each suspension takes the process's IdESocial so that
                            ' mostraGridS1070 can pair it with the eSocial suspensions stored
                            ' under that id.
                            info1070Susp.IdESocial = list(i).IdESocial
                            info1070Susp.IDProcesso = listsusp(ii).IDProcesso
                            info1070Susp.CodSusp = listsusp(ii).CodSusp
                            info1070Susp.IndSusp = listsusp(ii).IndSusp
                            info1070Susp.DtDecisao = listsusp(ii).DtDecisao
                            info1070Susp.IndDeposito = listsusp(ii).IndDeposito
                            lista1070Susp.Add(info1070Susp)
                        End If
                    Next
                    ' Every process gets a list, empty when it has no suspensions, never Nothing.
                    list(i).listaInfoSusp = lista1070Susp
                Next
                Return list
            End Using

        Catch ex As Exception
            ' Shows the full exception text and returns Nothing.
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns every row of the current environment with idTipoRetorno 1, oldest first. Suspensions
    ''' are not loaded.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S1070Mapping)
        Try
            Using esocial = New Connection().bancoESocial
                Dim retorno As List(Of S1070Mapping) = esocial.Query(Of S1070Mapping)("SELECT s.tpProc, s.nrProc, S.iniValid, s.indAutoria, s.indMatProc, s.observacao, s.ufVara, s.codMunic, s.idVara, S.protocolo, S.retornoProcessamento, S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo, S.IDOperacao FROM S1070 S WHERE S.idTipoRetorno = 1 and s.tpAmb = " & TipoAmbiente & " ORDER BY S.dataHora", Nothing).ToList

                Return retorno
            End Using
        Catch ex As Exception
            MsgBox("Erro ao carregar eventos pendentes!", MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns the selected grid items into the keys (type, number, validity start) whose latest
    ''' successful row for the period is not operation 4. The result is a List(Of S1070Mapping), or
    ''' Nothing after an error.
    ''' </summary>
    Public Function GetExcluirESocial(listaIDesocial As List(Of EnviadosGrid))
        Try
            Using dbESocial = New Connection().bancoESocial
                Dim excluir As New List(Of S1070Mapping)
                Dim aaaa_mm = Ano & "-" & Mes.PadLeft(2, "0")
                For Each item As EnviadosGrid In listaIDesocial
                    ' Inner-joins each row to the latest dataHora of its type, number and validity
                    ' start in the current period and environment, and keeps only the successful
                    ' ones.
                    Dim select1070 = "SELECT result.tpProc, result.nrProc, result.iniValid, result.dataHora, s.IDOperacao, s.idTipoRetorno FROM S1070 s INNER JOIN ( SELECT tpProc, nrProc, iniValid, MAX (dataHora) AS dataHora FROM S1070 WHERE iniValid = @aaaa_mm and tpAmb = " & TipoAmbiente & " GROUP BY tpProc, nrProc, iniValid ) AS result " &
                    "ON s.tpProc = result.tpProc AND s.nrProc = result.nrProc AND s.iniValid = result.iniValid AND s.dataHora = result.dataHora WHERE s.idTipoRetorno = 1"

                    Dim listess = dbESocial.Query(Of S1070Mapping)(select1070, New With {aaaa_mm}, Nothing, True, Nothing, Nothing).ToList

                    Dim select1070Folha = "Select tpProc, nrProc, iniValid from S1070 where IDESocial = @IdESocial"

                    ' Reads the key of the selected item by its IdESocial. When the id is not
                    ' found this is Nothing, the next line throws, and the method returns Nothing.
                    Dim listaS1070 As S1070Mapping = dbESocial.Query(Of S1070Mapping)(select1070Folha, New With {item.IdESocial}, Nothing, True, Nothing, Nothing).SingleOrDefault

                    ' Narrows the latest successful rows to the selected item's key.
                    listess = listess.Where(Function(x) x.TpProc = listaS1070.TpProc And x.NrProc = listaS1070.NrProc And x.IniValid = listaS1070.IniValid).ToList

                    For i As Integer = 0 To listess.Count - 1
                        ' A latest row with operation code 4 adds nothing to the result.
                        If listess(i).TpProc = listaS1070.TpProc And listess(i).NrProc = listaS1070.NrProc And listess(i).IniValid = listaS1070.IniValid And listess(i).IDOperacao = 4 Then
                            'Não joga na lista nesse caso
                        Else
                            Dim count As Integer = excluir.Where(Function(x) x.TpProc = listaS1070.TpProc And x.NrProc = listaS1070.NrProc And listaS1070.IniValid = listaS1070.IniValid).Count

                            ' A key already in the result is not added again, so selecting two
                            ' rows of one process yields a single entry.
                            If count = 0 Then
                                Dim S1070 As New S1070Mapping
                                S1070.TpProc = listaS1070.TpProc
                                S1070.NrProc = listaS1070.NrProc
                                S1070.IniValid = listaS1070.IniValid
                                excluir.Add(S1070)
                            End If
                        End If
                    Next

                Next
                Return excluir
            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes every row with tpAmb = 2 together with its suspensions.
    ''' </summary>
    Public Function LimpaBase() As Boolean
        Try
            Using bdESocial = New Connection().bancoESocial

                ' The ids are read before the delete, because the suspensions are found by
                ' idEsocial and those headers are gone once the next statement runs.
                Dim select1070 As String = "select idEsocial from S1070 where tpAmb = 2"

                Dim retorno = bdESocial.Query(Of String)(select1070).ToList

                Dim delete = bdESocial.Execute("delete from S1070 where tpAmb = 2") <> 0

                For Each item In retorno
                    bdESocial.Execute("delete from S1070InfoSusp where idEsocial = @idEsocial", New With {.idEsocial = item.ToString})
                Next

                ' Returns True whatever number of rows was removed.
                Return True
            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the S1070 grid by comparing the company processes (listFolha) with the latest eSocial
    ''' rows (listESocial). Both lists must be non-Nothing. Any exception shows a message and yields
    ''' an empty list.
    ''' </summary>
    Public Function mostraGridS1070(listESocial As List(Of S1070Mapping), listFolha As List(Of S1070Mapping)) As List(Of Evento)
        Try
            Dim listaGridS1070 As New List(Of Evento)
            ' With nothing yet in eSocial, every company process becomes an INCLUSAO awaiting
            ' send, with no id, protocol or receipt.
            If listESocial.Count = 0 Then
                For Each item In listFolha
                    Dim S1070 As New Evento
                    S1070.Nome = "S1070"
                    S1070.Descricao = "Tabela de Processos Administrativos / Judiciais"
                    S1070.IniValid = ""
                    S1070.Grupo = New Utils().GetGrupo(S1070.Nome)
                    S1070.Schema = "http://www.esocial.gov.br/schema/evt/evtTabProcesso/" + Utils.RetornaVersaoXSD(Utils.eventoXml(S1070.Nome), VersaoEsocial)
                    S1070.XSD = Utils.eventoXml(S1070.Nome)
                    S1070.Protocolo = ""
                    S1070.XmlRetorno = ""
                    S1070.IDOperacao = OperacaoEvento.INCLUSAO
                    S1070.SituacaoEnvio = "Aguardando Envio"
                    S1070.idTipoRetorno = TipoRetorno.NAO_GERADO
                    S1070.NumeroRecibo = ""
                    S1070.Observacao = item.TpProc & " - " & item.NrProc
                    S1070.Id = ""
                    listaGridS1070.Add(S1070)
                Next
            Else
                For Each itemFolha In listFolha
                    ' Pairs by type, number and validity start. A process without an eSocial row
                    ' in the period has a Nothing iniValid from ListFolha, so it finds no partner
                    ' and becomes an inclusion.
                    Dim count = listESocial.Where(Function(x) x.TpProc = itemFolha.TpProc And x.NrProc = itemFolha.NrProc And x.IniValid = itemFolha.IniValid).Count

                    If count = 0 Then
                        Dim S1070 As New Evento
                        S1070.Nome = "S1070"
                        S1070.Descricao = "Tabela de Processos Administrativos / Judiciais"
                        S1070.IniValid = ""
                        S1070.Grupo = New Utils().GetGrupo(S1070.Nome)
                        S1070.Schema = "http://www.esocial.gov.br/schema/evt/evtTabProcesso/" + Utils.RetornaVersaoXSD(Utils.eventoXml(S1070.Nome), VersaoEsocial)
                        S1070.XSD = Utils.eventoXml(S1070.Nome)
                        S1070.Protocolo = ""
                        S1070.XmlRetorno = ""
                        S1070.IDOperacao = OperacaoEvento.INCLUSAO
                        S1070.SituacaoEnvio = "Aguardando Envio"
                        S1070.idTipoRetorno = TipoRetorno.NAO_GERADO
                        S1070.NumeroRecibo = ""
                        S1070.Observacao = itemFolha.TpProc & " - " & itemFolha.NrProc
                        S1070.Id = ""
                        listaGridS1070.Add(S1070)
                        Continue For
                    End If

                    ' At most one row is expected because ListESocial keeps the latest row per
                    ' number and validity start. Two rows with equal timestamps make
                    ' SingleOrDefault throw, and the method returns an empty list.
                    Dim S1070Esocial As S1070Mapping = listESocial.Where(Function(x) x.TpProc = itemFolha.TpProc And x.NrProc = itemFolha.NrProc And x.IniValid = itemFolha.IniValid).SingleOrDefault
                    ' Replaces the operation code with the one read from the database for the same
                    ' key and exact dataHora.
                    S1070Esocial.IDOperacao = New S1070Business().RetornaIDOperacao(S1070Esocial.TpProc, S1070Esocial.NrProc, S1070Esocial.IniValid, S1070Esocial.dataHora)

                    ' A latest row that succeeded with operation code 4 starts over as a fresh
                    ' INCLUSAO with empty id.
                    If S1070Esocial.idTipoRetorno = TipoRetorno.SUCESSO And S1070Esocial.IDOperacao = 4 Then
                        Dim S1070 As New Evento
                        S1070.Nome = "S1070"
                        S1070.Descricao = "Tabela de Processos Administrativos / Judiciais"
                        S1070.IniValid = ""
                        S1070.Grupo = New Utils().GetGrupo(S1070.Nome)
                        S1070.Schema = "http://www.esocial.gov.br/schema/evt/evtTabProcesso/" + Utils.RetornaVersaoXSD(Utils.eventoXml(S1070.Nome), VersaoEsocial)
                        S1070.XSD = Utils.eventoXml(S1070.Nome)
                        S1070.Protocolo = ""
                        S1070.XmlRetorno = ""
                        S1070.IDOperacao = OperacaoEvento.INCLUSAO
                        S1070.SituacaoEnvio = "Aguardando Envio"
                        S1070.idTipoRetorno = TipoRetorno.NAO_GERADO
                        S1070.NumeroRecibo = ""
                        S1070.Observacao = itemFolha.TpProc & " - " & itemFolha.NrProc
                        S1070.Id = ""
                        listaGridS1070.Add(S1070)
                        Continue For
                    End If

                    ' Set to 1 when any suspension differs; it feeds the alteration test below.
                    Dim countdiferente As Integer = 0

                    ' Suspensions are paired by IdESocial, which ListFolha copies from the
                    ' process's latest eSocial row, and by code. Any paired suspension that differs
                    ' in decision date, indicator or deposit flag marks the process as changed.
                    For i As Integer = 0 To itemFolha.listaInfoSusp.Count - 1
                        ' Exit For leaves only the inner loop once the first same-id, same-code
                        ' partner is found, whether or not it differs. The outer loop goes on, so
                        ' a later suspension can still set the flag.
                        For ii As Integer = 0 To S1070Esocial.listaInfoSusp.Count - 1
                            If itemFolha.listaInfoSusp(i).IdESocial = S1070Esocial.listaInfoSusp(ii).IdESocial And itemFolha.listaInfoSusp(i).CodSusp = S1070Esocial.listaInfoSusp(ii).CodSusp Then
                                If itemFolha.listaInfoSusp(i).DtDecisao <> S1070Esocial.listaInfoSusp(ii).DtDecisao Or itemFolha.listaInfoSusp(i).CodSusp <> S1070Esocial.listaInfoSusp(ii).CodSusp Or itemFolha.listaInfoSusp(i).IndSusp <> S1070Esocial.listaInfoSusp(ii).IndSusp Or itemFolha.listaInfoSusp(i).IndDeposito <> S1070Esocial.listaInfoSusp(ii).IndDeposito Then
                                    countdiferente = 1
                                    Exit For
                                Else
                                    Exit For
                                End If
                            End If
                        Next
                    Next
                    ' Catches suspensions added or removed, which the pairing loop cannot see:
                    ' company codes 10 and 20 against eSocial code 10 sets the flag.
                    If TemSuspensaoSemPar(itemFolha.listaInfoSusp, S1070Esocial.listaInfoSusp) Then
                        countdiferente = 1
                    End If

                    ' An ALTERACAO is offered only when some field or suspension differs, the
                    ' latest operation is "1" or "2", and it succeeded. For example, a changed
                    ' Observacao with latest operation "2" and SUCESSO gives an alteration; the
                    ' same change with REJEITADOS falls through to the Rejeitado branch.
                    If (itemFolha.TpProc <> S1070Esocial.TpProc Or itemFolha.NrProc <> S1070Esocial.NrProc Or itemFolha.IndAutoria <> S1070Esocial.IndAutoria Or itemFolha.IndMatProc <> S1070Esocial.IndMatProc Or itemFolha.Observacao <> S1070Esocial.Observacao Or itemFolha.ufVara <> S1070Esocial.ufVara Or itemFolha.CodMunic <> S1070Esocial.CodMunic Or itemFolha.IdVara <> S1070Esocial.IdVara Or countdiferente = 1) And (S1070Esocial.IDOperacao = "1" Or S1070Esocial.IDOperacao = "2") And S1070Esocial.idTipoRetorno = TipoRetorno.SUCESSO Then
                        Dim S1070 As New Evento
                        S1070.Nome = "S1070"
                        S1070.Descricao = "Tabela de Processos Administrativos / Judiciais"
                        ' The alteration keeps the validity start, protocol, receipt and id of the
                        ' accepted row so the new event refers to it.
                        S1070.IniValid = S1070Esocial.IniValid
                        S1070.Grupo = New Utils().GetGrupo(S1070.Nome)
                        S1070.Schema = "http://www.esocial.gov.br/schema/evt/evtTabProcesso/" + Utils.RetornaVersaoXSD(Utils.eventoXml(S1070.Nome), VersaoEsocial)
                        S1070.XSD = Utils.eventoXml(S1070.Nome)
                        S1070.Protocolo = S1070Esocial.Protocolo
                        S1070.XmlRetorno = S1070Esocial.mensagemProcessamento
                        S1070.IDOperacao = OperacaoEvento.ALTERACAO
                        S1070.SituacaoEnvio = "Aguardando Envio"
                        S1070.idTipoRetorno = TipoRetorno.NAO_GERADO
                        S1070.NumeroRecibo = S1070Esocial.numeroRecibo
                        S1070.Observacao = itemFolha.TpProc & " - " & itemFolha.NrProc
                        S1070.Id = S1070Esocial.IdESocial
                        listaGridS1070.Add(S1070)
                    ElseIf S1070Esocial.idTipoRetorno = TipoRetorno.SUCESSO Then
                        Dim S1070 As New Evento
                        S1070.Nome = "S1070"
                        S1070.Descricao = "Tabela de Processos Administrativos / Judiciais"
                        S1070.IniValid = S1070Esocial.IniValid
                        S1070.Grupo = New Utils().GetGrupo(S1070.Nome)
                        S1070.Schema = "http://www.esocial.gov.br/schema/evt/evtTabProcesso/" + Utils.RetornaVersaoXSD(Utils.eventoXml(S1070.Nome), VersaoEsocial)
                        S1070.XSD = Utils.eventoXml(S1070.Nome)
                        S1070.Protocolo = S1070Esocial.Protocolo
                        S1070.XmlRetorno = S1070Esocial.mensagemProcessamento
                        S1070.IDOperacao = S1070Esocial.IDOperacao
                        S1070.SituacaoEnvio = "Concluído"
                        S1070.idTipoRetorno = TipoRetorno.SUCESSO
                        S1070.NumeroRecibo = S1070Esocial.numeroRecibo
                        S1070.Observacao = itemFolha.TpProc & " - " & itemFolha.NrProc
                        S1070.Id = S1070Esocial.IdESocial
                        listaGridS1070.Add(S1070)
                    ElseIf S1070Esocial.idTipoRetorno = TipoRetorno.REJEITADOS Then
                        Dim S1070 As New Evento
                        S1070.Nome = "S1070"
                        S1070.Descricao = "Tabela de Processos Administrativos / Judiciais"
                        S1070.IniValid = S1070Esocial.IniValid
                        S1070.Grupo = New Utils().GetGrupo(S1070.Nome)
                        S1070.Schema = "http://www.esocial.gov.br/schema/evt/evtTabProcesso/" + Utils.RetornaVersaoXSD(Utils.eventoXml(S1070.Nome), VersaoEsocial)
                        S1070.XSD = Utils.eventoXml(S1070.Nome)
                        S1070.Protocolo = S1070Esocial.Protocolo
                        S1070.XmlRetorno = S1070Esocial.mensagemProcessamento
                        S1070.IDOperacao = S1070Esocial.IDOperacao
                        S1070.SituacaoEnvio = "Rejeitado"
                        S1070.idTipoRetorno = TipoRetorno.REJEITADOS
                        S1070.NumeroRecibo = S1070Esocial.numeroRecibo
                        S1070.Observacao = itemFolha.TpProc & " - " & itemFolha.NrProc
                        S1070.Id = S1070Esocial.IdESocial
                        listaGridS1070.Add(S1070)
                    ElseIf S1070Esocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                        Dim S1070 As New Evento
                        S1070.Nome = "S1070"
                        S1070.Descricao = "Tabela de Processos Administrativos / Judiciais"
                        S1070.IniValid = S1070Esocial.IniValid
                        S1070.Grupo = New Utils().GetGrupo(S1070.Nome)
                        S1070.Schema = "http://www.esocial.gov.br/schema/evt/evtTabProcesso/" + Utils.RetornaVersaoXSD(Utils.eventoXml(S1070.Nome), VersaoEsocial)
                        S1070.XSD = Utils.eventoXml(S1070.Nome)
                        S1070.Protocolo = S1070Esocial.Protocolo
                        S1070.XmlRetorno = S1070Esocial.mensagemProcessamento
                        S1070.IDOperacao = S1070Esocial.IDOperacao
                        S1070.SituacaoEnvio = "Aguardando Processamento"
                        S1070.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                        S1070.NumeroRecibo = S1070Esocial.numeroRecibo
                        S1070.Observacao = itemFolha.TpProc & " - " & itemFolha.NrProc
                        S1070.Id = S1070Esocial.IdESocial
                        listaGridS1070.Add(S1070)
                    End If

                Next

                ' Reassigning the parameter replaces only the local reference; the caller's list
                ' is left as it was. Only successful or pending rows are checked for processes
                ' missing from the company side.
                listESocial = listESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList
                For Each itemFolha In listESocial
                    ' This pairing uses number and validity start only, without type, unlike the
                    ' comparison above.
                    Dim count = listFolha.Where(Function(x) x.NrProc = itemFolha.NrProc And x.IniValid = itemFolha.IniValid).Count

                    If count = 0 Then
                        ' A successful latest row with no company process and an operation other
                        ' than 4 becomes an operation-4 entry awaiting send, carrying the
                        ' protocol, receipt and id of that row.
                        If itemFolha.idTipoRetorno = TipoRetorno.SUCESSO And itemFolha.IDOperacao <> 4 Then
                            Dim S1070 As New Evento
                            S1070.Nome = "S1070"
                            S1070.Descricao = "Tabela de Processos Administrativos / Judiciais"
                            S1070.IniValid = itemFolha.IniValid
                            S1070.Grupo = New Utils().GetGrupo(S1070.Nome)
                            S1070.Schema = "http://www.esocial.gov.br/schema/evt/evtTabProcesso/" + Utils.RetornaVersaoXSD(Utils.eventoXml(S1070.Nome), VersaoEsocial)
                            S1070.XSD = Utils.eventoXml(S1070.Nome)
                            S1070.Protocolo = itemFolha.Protocolo
                            S1070.XmlRetorno = itemFolha.mensagemProcessamento
                            S1070.IDOperacao = 4
                            S1070.SituacaoEnvio = "Aguardando Envio"
                            S1070.idTipoRetorno = TipoRetorno.NAO_GERADO
                            S1070.NumeroRecibo = itemFolha.numeroRecibo
                            S1070.Observacao = itemFolha.TpProc & " - " & itemFolha.NrProc
                            S1070.Id = itemFolha.IdESocial
                            listaGridS1070.Add(S1070)
                        ElseIf itemFolha.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            Dim S1070 As New Evento
                            S1070.Nome = "S1070"
                            S1070.Descricao = "Tabela de Processos Administrativos / Judiciais"
                            S1070.IniValid = itemFolha.IniValid
                            S1070.Grupo = New Utils().GetGrupo(S1070.Nome)
                            S1070.Schema = "http://www.esocial.gov.br/schema/evt/evtTabProcesso/" + Utils.RetornaVersaoXSD(Utils.eventoXml(S1070.Nome), VersaoEsocial)
                            S1070.XSD = Utils.eventoXml(S1070.Nome)
                            S1070.Protocolo = itemFolha.Protocolo
                            S1070.XmlRetorno = itemFolha.mensagemProcessamento
                            S1070.IDOperacao = itemFolha.IDOperacao
                            S1070.SituacaoEnvio = "Aguardando Processamento"
                            S1070.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            S1070.NumeroRecibo = itemFolha.numeroRecibo
                            S1070.Observacao = itemFolha.TpProc & " - " & itemFolha.NrProc
                            S1070.Id = itemFolha.IdESocial
                            listaGridS1070.Add(S1070)
                        End If
                    End If
                Next
            End If
            ' The first pass gives one entry per company process at most; the second adds entries
            ' only for eSocial rows with no company partner.
            Return listaGridS1070
        Catch ex As Exception
            ' Shows the full exception text, then returns an empty list so the grid can still
            ' bind.
            MsgBox(ex.ToString)
            Dim lista As New List(Of Evento)
            Return lista
        End Try
    End Function
End Class
