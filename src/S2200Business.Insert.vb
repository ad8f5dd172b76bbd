' Stores S2200 events in SQL Server through Dapper, updates their processing result and reads back
' the latest accepted ones. Insert writes one header row, then rows in four child tables, inside a
' single transaction. UpdateEventoProcessado changes an already stored header found by IdESocial.
' ListESocialSucesso returns, for each worker, the newest accepted row of the current environment.
' Each method opens its own connection from Connection().bancoESocial and shows any exception in a
' message box instead of rethrowing, so callers see Nothing or False rather than an error.
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S2200Business

    ''' <summary>
    ''' No return type is declared, so this returns Object: True or False from the header insert
    ''' alone, or Nothing when any step throws. Child insert results never affect the value
    ''' returned.
    ''' </summary>
    Public Function Insert(ByVal s2200 As S2200Mapping, ByVal idTipoRetorno As Integer)
        Try

            Using con As SqlConnection = New Connection().bancoESocial

                ' BeginTransaction needs an open connection. The state check avoids calling Open
                ' on a connection the factory may already have opened.
                If con.State <> ConnectionState.Open Then con.Open()
                ' The header and every child insert share this transaction. If any Execute throws,
                ' Commit is skipped and disposing the connection discards the uncommitted work, so
                ' no half-written event remains.
                Dim tran As SqlTransaction = con.BeginTransaction()

                ' The excluido column is always written as literal 0. The idTipoRetorno column
                ' takes @idTipoRetornoEvento rather than a mapping property.
                Dim sql As String = "INSERT INTO S2200( IdESocial, Protocolo, retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, IDOperacao, dataHora, Usuario, Maquina, IDTrabalhador, indRetif, procEmi, tpInsc, nrInsc, Cpf, nmTrab, sexo, racaCor, estCiv, grauInstr, nmSoc, dtNascto_Trab, paisNascto_Trab, paisNac_Trab, tpLograd_brasil, dscLograd_brasil, nrLograd_brasil, complemento_brasil, bairro_brasil, cep_brasil, codMunic_brasil, uf_brasil, defFisica, defVisual, defAuditiva, defMental, defIntelectual, reabReadap, infoCota, observacao, fonePrinc, emailPrinc, matricula, tpRegTrab, tpRegPrev, cadIni, dtAdm, tpAdmissao, indAdmissao, nrProcTrab, tpRegJor, natAtividade, dtBase, cnpjSindCategProf, dtOpcFGTS, hipLeg, justContr, tpInsc_ideEstabVinc, nrInsc_ideEstabVinc, tpInsc_aprend, nrInsc_aprend, tpProv, dtExercicio, tpPlanRP, indTetoRGPS, indAbonoPerm, dtIniAbono, nmCargo, CBOCargo, dtIngrCargo, nmFuncao, CBOFuncao, acumCargo, codCateg, vrSalFx, undSalFixo, dscSalVar, tpContr, dtTerm, clauAssec, objDet, tpInsc_localTrabGeral, nrInsc_localTrabGeral, descComp, tpLograd_LocalTempDom, dscLograd_LocalTempDom, nrLograd_LocalTempDom, complemento_LocalTempDom, bairro_LocalTempDom, cep_LocalTempDom, codMunic_LocalTempDom, uf_LocalTempDom, qtdHrsSem, tpJornada, tmpParc, horNoturno, dscJorn, nrProcJud, tpInsc_sucessaoVinc, nrInsc_sucessaoVinc, matricAnt_sucessaoVinc, dtTransf_sucessaoVinc, observacao_sucessaoVinc, cpfSubstituido_TransfDom, matricAnt_TransfDom, dtTransf_TransfDom, cpfAnt_mudancaCPF, matricAnt_mudancaCPF, dtAltCPF_mudancaCPF, observacao_mudancaCPF, dtIniAfast_afastamento, codMotAfast_afastamento, dtDeslig, dtIniCessao, tpAmb, verProc, versaoEsocial, excluido, nrRecibo) VALUES ( @IdESocial, @Protocolo, @retornoProcessamento, @mensagemProcessamento, @idTipoRetornoEvento, @numeroRecibo, @IDOperacao, @dataHora, @Usuario, @Maquina, @IDTrabalhador, @indRetif, @procEmi, @tpInsc, @nrInsc, @Cpf, @nmTrab, @sexo, @racaCor, @estCiv, @grauInstr, @nmSoc, @dtNascto_Trab, @paisNascto_Trab, @paisNac_Trab, @tpLograd_brasil, @dscLograd_brasil, @nrLograd_brasil, @complemento_brasil, @bairro_brasil, @cep_brasil, @codMunic_brasil, @uf_brasil, @defFisica, @defVisual, @defAuditiva, @defMental, @defIntelectual, @reabReadap, @infoCota, @observacao, @fonePrinc, @emailPrinc, @matricula, @tpRegTrab, @tpRegPrev, @cadIni, @dtAdm, @tpAdmissao, @indAdmissao, @nrProcTrab, @tpRegJor, @natAtividade, @dtBase, @cnpjSindCategProf, @dtOpcFGTS, @hipLeg, @justContr, @tpInsc_ideEstabVinc, @nrInsc_ideEstabVinc, @tpInsc_aprend, @nrInsc_aprend, @tpProv, @dtExercicio, @tpPlanRP, @indTetoRGPS, @indAbonoPerm, @dtIniAbono, @nmCargo, @CBOCargo, @dtIngrCargo, @nmFuncao, @CBOFuncao, @acumCargo, @codCateg, @vrSalFx, @undSalFixo, @dscSalVar, @tpContr, @dtTerm, @clauAssec, @objDet, @tpInsc_localTrabGeral, @nrInsc_localTrabGeral, @descComp, @tpLograd_LocalTempDom, @dscLograd_LocalTempDom, @nrLograd_LocalTempDom, @complemento_LocalTempDom, @bairro_LocalTempDom, @cep_LocalTempDom, @codMunic_LocalTempDom, @uf_LocalTempDom, @qtdHrsSem, @tpJornada, @tmpParc, @horNoturno, @dscJorn, @nrProcJud, @tpInsc_sucessaoVinc, @nrInsc_sucessaoVinc, @matricAnt_sucessaoVinc, @dtTransf_sucessaoVinc, @observacao_sucessaoVinc, @cpfSubstituido_TransfDom, @matricAnt_TransfDom, @dtTransf_TransfDom, @cpfAnt_mudancaCPF, @matricAnt_mudancaCPF, @dtAltCPF_mudancaCPF, @observacao_mudancaCPF, @dtIniAfast_afastamento, @codMotAfast_afastamento, @dtDeslig, @dtIniCessao, @tpAmb, @verProc, @versaoEsocial, 0, @nrRecibo)"

                ' Public properties of the mapping become named parameters. Every @name in the SQL
                ' must match a property of S2200Mapping or be added by hand below.
                Dim parametros As New DynamicParameters(s2200)
                ' A distinct name is used so the method argument, not anything on the mapping,
                ' fills the idTipoRetorno column.
                parametros.Add("idTipoRetornoEvento", idTipoRetorno)

                ' Execute returns the affected row count. A one-row insert gives 1, so retorno is
                ' True.
                Dim retorno = con.Execute(sql, parametros, tran) <> 0

                ' A Nothing list is skipped, and an empty list runs no insert. In both cases only
                ' the header row is written for this group.
                If Not IsNothing(s2200.listaDependente) Then

                    For Each item In s2200.listaDependente

                        Dim ins = "Insert into S2200Dependentes (idEsocial, IDTrabalhador, IDDependente, tpDep, nmDep, dtNascto, cpfDep, sexoDep, depIRRF, depSF, incTrab) values (@idEsocialEvento,@IDTrabalhador, @IDDependente , @tpDep, @nmDep, @dtNascto, @cpfDep, @sexoDep, @depIRRF, @depSF, @incTrab)"

                        Dim parametrosItem As New DynamicParameters(item)
                        ' Each child row is linked to the header through the parent's IdESocial,
                        ' passed under its own name. IDTrabalhador and the other values still come
                        ' from the item itself.
                        parametrosItem.Add("idEsocialEvento", s2200.IdESocial)

                        ' The per-row result is discarded. A failed child insert shows up only as
                        ' an exception, which reaches the Catch block.
                        Dim ret = con.Execute(ins, parametrosItem, tran) <> 0

                    Next

                End If

                If Not IsNothing(s2200.listaIdeTrabSubstituido) Then

                    For Each item In s2200.listaIdeTrabSubstituido

                        ' The worker id here is read from each substituted-worker item, not from
                        ' the parent mapping.
                        Dim ins = "Insert into S2200IdeTrabSubstituido (idEsocial, IDTrabalhador, cpfTrabSubst) values (@idEsocialEvento, @IDTrabalhador, @cpfTrabSubst)"

                        Dim parametrosItem As New DynamicParameters(item)
                        parametrosItem.Add("idEsocialEvento", s2200.IdESocial)

                        Dim ret = con.Execute(ins, parametrosItem, tran) <> 0

                    Next

                End If

                If Not IsNothing(s2200.listaObservacoes) Then

                    For Each item In s2200.listaObservacoes

                        ' Only the observation text and the event id are stored. There is no
                        ' worker column in this table.
                        Dim ins = "Insert into S2200Observacoes (idEsocial, observacao) values (@idEsocialEvento,@observacao)"

                        Dim parametrosItem As New DynamicParameters(item)
                        parametrosItem.Add("idEsocialEvento", s2200.IdESocial)

                        Dim ret = con.Execute(ins, parametrosItem, tran) <> 0

                    Next

                End If

                If Not IsNothing(s2200.listaTreiCap) Then

                    For Each item In s2200.listaTreiCap

                        Dim ins = "Insert into S2200TreiCap (idEsocial, codTreiCap) values (@idEsocialEvento, @codTreiCap)"

                        Dim parametrosItem As New DynamicParameters(item)
                        parametrosItem.Add("idEsocialEvento", s2200.IdESocial)

                        Dim ret = con.Execute(ins, parametrosItem, tran) <> 0

                    Next

                End If

                ' Commit runs only after all four child loops finish, so the stored event is
                ' complete or absent.
                tran.Commit()

                Return retorno

            End Using

        Catch ex As Exception
            ' The exception is swallowed after being displayed, so callers must test for Nothing.
            MsgBox(ex.ToString)

            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' The two branches differ only in numeroRecibo, which is written only when processing
    ''' succeeded. On failure, any stored receipt is kept. True is returned even if no row matches
    ''' IdESocial, because the row count is not checked.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean

        Try
            ' A single UPDATE runs with no transaction.
            Using con As SqlConnection = New Connection().bancoESocial

                If retornoProcessamento = True Then

                    Dim sql As String = "UPDATE S2200 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial"

                    Dim retorno = con.Execute(sql, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .numeroRecibo = numeroRecibo, .IdESocial = IdESocial})

                    Return True
                Else
                    Dim sql As String = "UPDATE S2200 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial"

                    Dim retorno = con.Execute(sql, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .IdESocial = IdESocial})

                    Return True

                End If

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString, vbCritical)
            ' False is returned only when an exception occurred.
            Return False
        End Try

    End Function

    Public Function ListESocialSucesso() As List(Of S2200Mapping)
        Try
            Using con As SqlConnection = New Connection().bancoESocial

                ' The inner query takes, per worker, the latest dataHora among non-excluded rows
                ' with idTipoRetorno 1 in the current environment. Joining back on worker and time
                ' fetches the full rows. For example, a worker with accepted rows at 10:00 and
                ' 11:00 yields only the 11:00 row. Rows whose excluido is NULL fail the <> 1 test
                ' and are also left out.
                Dim sql = "SELECT S2200.* FROM S2200 INNER JOIN( SELECT s2200.IDTrabalhador, MAX ( datahora) AS datahora FROM S2200 WHERE tpAmb = @TipoAmbiente AND idTipoRetorno = 1 AND excluido <> 1  GROUP BY IDTrabalhador ) AS tb1 ON S2200.IDTrabalhador = tb1.IDTrabalhador AND S2200.dataHora = tb1.datahora ORDER BY S2200.dataHora"

                ' ToList materializes the rows before the Using block closes the connection.
                Dim sucesso = con.Query(Of S2200Mapping)(sql, New With {.TipoAmbiente = [Shared].TipoAmbiente}).ToList

                Return sucesso

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Nothing on error lets callers tell a failure apart from an empty list.
            Return Nothing
        End Try

    End Function

End Class
