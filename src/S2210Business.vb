' Reads and writes S2210 rows through Dapper. Get returns one in-memory S2210Mapping filled with
' fixed values. Insert stores a mapping as a new row. UpdateEventoProcessado records the
' processing outcome on rows matched by IdESocial. ListESocial reads back the newest row for each
' IDTrabalhador and IDAcidente pair. Each method opens its own connection in a Using block and
' catches every exception, returning Nothing or False instead of throwing, so callers must check
' for those values to detect failure.
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S2210Business

    ''' <summary>
    ''' Builds a one-element list whose single mapping is set from literals. The exception is
    ''' VerProc, which comes from VersaoAplicativoEsocial. No query runs here, so every call yields
    ''' the same values. Nothing is returned only if opening the connection or setting a field
    ''' throws.
    ''' </summary>
    Public Function [Get]() As List(Of S2210Mapping)

        Try

            Using [connection] = (New Connection).banco

                Dim listMapping As New List(Of S2210Mapping)
                Dim mapping As New S2210Mapping
                mapping.indRetif = 1
                mapping.nrRecibo = ""
                mapping.tpAmb = 2
                mapping.procEmi = 1
                mapping.tpInsc = 1
                ' This is the only field taken from shared state rather than a literal, so it
                ' follows whatever VersaoAplicativoEsocial currently holds.
                mapping.verProc = VersaoAplicativoEsocial
                mapping.nrInsc = "12345678"
                mapping.cpf = "12345678909"
                mapping.matricula = ""
                mapping.codCateg = Nothing
                mapping.dtAcid = "2012-08-09"
                mapping.tpAcid = 1
                mapping.hrAcid = "1"
                mapping.hrsTrabAntesAcid = "0200"
                mapping.tpCat = 1

                mapping.indCatObito = "N"
                mapping.dtObito = Nothing
                mapping.indComunPolicia = "S"
                mapping.codSitGeradora = 200004600

                mapping.iniciatCAT = 1
                mapping.obsCAT = ""

                'local de acidente
                mapping.tpLocal = 1
                mapping.tpLograd = "R"
                mapping.dscLograd = "Rua Exemplo "
                mapping.nrLograd = "100"
                mapping.cep = "00000000"
                mapping.codMunic = 3528106
                mapping.uf = "SP"

                'parte atingida
                mapping.codParteAting = 753030000

                'lateralidade
                mapping.lateralidade = 1

                'agente causador
                mapping.codAgntCausador = 302010200

                'ocorrencia policial
                mapping.nmEmit = "Teste"
                mapping.ideOC = 1
                mapping.nrOC = "3711"

                listMapping.Add(mapping)

                Return listMapping

            End Using

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function Insert(s2210 As S2210Mapping, IDTipoRetorno As Integer) As Boolean

        Try

            Using [connection] = (New Connection).bancoESocial

                Dim query As String = "INSERT INTO S2210( IdESocial, Protocolo, retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, IDOperacao, dataHora, Usuario, Maquina, IDAcidente, IDTrabalhador, indRetif, procEmi, tpInsc, nrInsc, tpAmb, verProc, versaoEsocial, excluido, nrRecibo, Cpf, nome, matricula, codCateg, dtAcid, tpAcid, hrAcid, hrsTrabAntesAcid, tpCat, indCatObito, dtObito, indComunPolicia, codSitGeradora, iniciatCAT, obsCAT, tpLocal, dscLocal, tpLograd, dscLograd, nrLograd, complemento, bairro, cep, codMunic, uf, pais, codPostal, tpInsc_ideLocalAcid, nrInsc_ideLocalAcid, codParteAting, lateralidade, codAgntCausador, dtAtendimento, hrAtendimento, indInternacao, durTrat, indAfast, dscLesao, dscCompLesao, diagProvavel, codCID, observacao, nmEmit, ideOC, nrOC, ufOC, nrRecCatOrig) VALUES ( @IdESocial, @Protocolo, @retornoProcessamento, @mensagemProcessamento, @idTipoRetornoInformado, @numeroRecibo, @IDOperacao, @dataHora, @Usuario, @Maquina, @IDAcidente, @IDTrabalhador, @indRetif, @procEmi, @tpInsc, @nrInsc, @tpAmb, @verProc, @versaoEsocial, 0, @nrRecibo, @Cpf, @nome, @matricula, @codCateg, @dtAcid, @tpAcid, @hrAcid, @hrsTrabAntesAcid, @tpCat, @indCatObito, @dtObito, @indComunPolicia, @codSitGeradora, @iniciatCAT, @obsCAT, @tpLocal, @dscLocal, @tpLograd, @dscLograd, @nrLograd, @complemento, @bairro, @cep, @codMunic, @uf, @pais, @codPostal, @tpInsc_ideLocalAcid, @nrInsc_ideLocalAcid, @codParteAting, @lateralidade, @codAgntCausador, @dtAtendimento, @hrAtendimento, @indInternacao, @durTrat, @indAfast, @dscLesao, @dscCompLesao, @diagProvavel, @codCID, @observacao, @nmEmit, @ideOC, @nrOC, @ufOC, @nrRecCatOrig );"

                Dim parameters As New DynamicParameters(s2210)
                ' The idTipoRetorno column is bound to @idTipoRetornoInformado, so the caller's
                ' IDTipoRetorno is stored instead of any value carried on the mapping.
                parameters.Add("idTipoRetornoInformado", IDTipoRetorno)

                Return [connection].Execute(query, parameters) <> 0

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Updates every row whose IdESocial matches. Only when retornoProcessamento is True is
    ''' numeroRecibo also overwritten; a False result keeps the stored receipt number. True is
    ''' returned whenever Execute does not throw, even if no row matched.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean

        Try

            Using [connection] = (New Connection).bancoESocial

                If retornoProcessamento Then
                    [connection].Execute("UPDATE S2210 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial", New With {.retornoProcessamento =
                                         retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .numeroRecibo = numeroRecibo, .IdESocial = IdESocial})
                    Return True
                Else
                    [connection].Execute("UPDATE S2210 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial", New With {.retornoProcessamento =
                                        retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .IdESocial = IdESocial})
                    Return True
                End If

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' The inner query finds the latest dataHora for each IDTrabalhador and IDAcidente pair among
    ''' rows with the current TipoAmbiente. Joining back on all three columns returns the rows
    ''' holding that timestamp. For example, rows for pair (5, 9) stamped 10:00 and 11:00 yield only
    ''' the 11:00 row, and two rows sharing the maximum stamp are both returned.
    ''' </summary>
    Public Function ListESocial() As List(Of S2210Mapping)

        Try

            Using [connection] = (New Connection).bancoESocial

                Return [connection].Query(Of S2210Mapping)("SELECT * FROM S2210 s INNER JOIN( SELECT IDTrabalhador, IDAcidente, MAX( dataHora) AS dataHora FROM S2210 WHERE tpAmb = @tpAmb GROUP BY IDTrabalhador, IDAcidente ) AS tb on s.IDTrabalhador = tb.IDTrabalhador and s.IDAcidente = tb.IDAcidente and s.dataHora = tb.dataHora", New With {.tpAmb = TipoAmbiente}).ToList

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            ' On failure the exception text is shown and Nothing, not an empty list, is returned.
            Return Nothing
        End Try

    End Function

End Class
