' Reads and writes worker registration records in the S2300 table, and their dependents in
' S2300Dependentes, through Dapper calls on connections from the Connection class. Get builds a
' fixed in-memory sample record with two identical dependents. Insert stores a record and its
' dependents in one transaction. The two Update methods later write the protocol and the
' processing outcome. The two List methods return the latest row per IDTrabalhador for the
' environment in [Shared].TipoAmbiente. Every method catches its own exceptions and returns False
' or Nothing; all but Get also show the exception text in a message box.
Imports Dapper
Imports System.Data.SqlClient

Partial Public Class S2300Business

    ''' <summary>
    ''' Runs no query: it returns a one-element list holding a record filled with fixed values in
    ''' code, with two dependents attached.
    ''' </summary>
    Public Function [Get]() As List(Of S2300Mapping)
        Try



            ' The Using block disposes the connection when Return leaves it, and also when an
            ' exception is thrown inside it.
            Using banco = New Connection().banco



                Dim sqlComando As String = ""



                Dim [lista] As New List(Of S2300Mapping)


                Dim mapping As New S2300Mapping

                mapping.indRetif = 1
                mapping.nrRecibo = ""
                mapping.tpAmb = 2 ' Produção restrita



                mapping.procEmi = 1
                mapping.verProc = [Shared].VersaoAplicativoEsocial

                mapping.tpInsc = 1
                mapping.nrInsc = "12345678"

                mapping.Cpf = "12345678909"
                mapping.nmTrab = "Nome de testes"
                mapping.sexo = "M"
                mapping.racaCor = 1

                mapping.estCiv = 1
                mapping.grauInstr = "09"
                mapping.paisNascto = "105"
                mapping.paisNac = "105"
                mapping.dtNascto = "2018-01-01"


                mapping.tpLograd_brasil = "R"
                mapping.dscLograd_brasil = "Logradouro de teste"
                mapping.nrLograd_brasil = "S/N"
                mapping.cep_brasil = "15265000"
                mapping.codMunic_brasil = "3557154"
                mapping.uf_brasil = "SP"


                Dim listaDependente As New List(Of S2300Dependente)


                ' The range 0 To 1 is inclusive, so the loop runs twice and adds two dependents
                ' with identical values.
                For i = 0 To 1
                    Dim dependente As New S2300Dependente



                    dependente.tpDep = "10"
                    dependente.nmDep = "nome dependente de teste"
                    dependente.dtNascto = "2018-01-01"
                    dependente.depIRRF = "S"
                    dependente.depSf = "S"
                    dependente.incTrab = "S"

                    listaDependente.Add(dependente)
                Next

                ' Insert writes one S2300Dependentes row for each item in this list.
                mapping.listaDependente = listaDependente


                mapping.cadIni = "S"
                mapping.codCateg = "101"
                mapping.dtInicio = "2018-01-01"

                lista.Add(mapping)


                Return lista

            End Using

        Catch ex As Exception

            ' On error the caller gets Nothing, not an empty list, and no message is shown.
            Return Nothing
        End Try
    End Function

    Public Function UpdateEventoAceito(ByVal s2300 As S2300Mapping) As Boolean
        Try
            Using banco = New Connection().bancoESocial


                Dim sqlComand As String = "UPDATE logXml SET protocolo = @protocolo WHERE  id = @idESocial"

                Dim result = banco.Execute(sqlComand, s2300)

                Return True

            End Using
        Catch ex As Exception
            ' The full exception text, stack trace included, goes to a modal message box before
            ' the method returns False.
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one S2300 row plus one S2300Dependentes row per dependent, in one transaction, so
    ''' if a dependent insert throws, the S2300 row is rolled back and the method returns False.
    ''' </summary>
    Public Function Insert(ByVal s2300 As S2300Mapping, ByVal idTipoRetono As Integer) As Boolean


        Try
            Using banco = New Connection().bancoESocial
                ' BeginTransaction needs an open connection. Dapper would open a closed connection
                ' only for the length of one command, so the connection is opened here explicitly.
                If banco.State = ConnectionState.Closed Then banco.Open()
                Using tran = banco.BeginTransaction()

                Dim sql As String
                ' idTipoRetono is concatenated into the SQL as an integer literal; for example, 3
                ' becomes ", 3, " in the VALUES list. excluido is written as a literal 0. Every
                ' other value is a parameter read from the s2300 property of the same name, so
                ' renaming a column or a property here breaks the insert with an
                ' undeclared-variable error from SQL Server.
                sql = "INSERT INTO S2300( idESocial, protocolo, retornoProcessamento, mensagemProcessamento, dataHora, usuario, maquina, IDTipoRetorno, IDOperacao, numeroRecibo, Cpf, nmTrab, sexo, racaCor, estCiv, grauInstr, nmSoc, dtNascto, paisNascto, paisNac, tpLograd_brasil, dscLograd_brasil, nrLograd_brasil, complemento_brasil, bairro_brasil, cep_brasil, codMunic_brasil, uf_brasil, tmpResid, condIng, defFisica, defVisual, defAuditiva, defMental, defIntelectual, reabReadap, observacao, fonePrinc, emailPrinc, cadIni, matricula, codCateg, dtInicio, nrProcTrab, natAtividade, nmCargo, CBOCargo, nmFuncao, CBOFuncao, vrSalFx, undSalFixo, dscSalVar, dtOpcFGTS, categOrig_infoDirigenteSindical, tpInsc_infoDirigenteSindical, nrInsc_infoDirigenteSindical, dtAdmOrig_infoDirigenteSindical, matricOrig_infoDirigenteSindical, tpRegTrab_infoDirigenteSindical, tpRegPrev_infoDirigenteSindical, categOrig_infoTrabCedido, cnpjCednt_infoTrabCedido, matricCed_infoTrabCedido, dtAdmCed_infoTrabCedido, tpRegTrab_infoTrabCedido, tpRegPrev_infoTrabCedido, indRemunCargo_infoMandElet, tpRegTrab_infoMandElet, tpRegPrev_infoMandElet, natEstagio, nivEstagio, areaAtuacao, nrApol, dtPrevTerm, cnpjInstEnsino_instEnsino, nmRazao_instEnsino, dscLograd_instEnsino, nrLograd_instEnsino, bairro_instEnsino, cep_instEnsino, codMunic_instEnsino, uf_instEnsino, cnpjAgntInteg_ageIntegracao, cpfSupervisor, cpfAnt, matricAnt, dtAltCPF, observacao_mudancaCPF, dtIniAfast, codMotAfast, dtTerm, tpAmb, verProc, versaoEsocial, excluido, IDTrabalhador, nrRecibo, tpInsc, nrInsc, indRetif, procEmi, IDAutonomo, localTrabGeral_tpInsc, localTrabGeral_nrInsc) " &
                    "VALUES " &
                    "( @idESocial, @protocolo, @retornoProcessamento, @mensagemProcessamento, @dataHora, @usuario, @maquina, " & idTipoRetono & ", @IDOperacao, @numeroRecibo, @Cpf, @nmTrab, @sexo, @racaCor, @estCiv, @grauInstr, @nmSoc, @dtNascto, @paisNascto, @paisNac, @tpLograd_brasil, @dscLograd_brasil, @nrLograd_brasil, @complemento_brasil, @bairro_brasil, @cep_brasil, @codMunic_brasil, @uf_brasil, @tmpResid, @condIng, @defFisica, @defVisual, @defAuditiva, @defMental, @defIntelectual, @reabReadap, @observacao, @fonePrinc, @emailPrinc, @cadIni, @matricula, @codCateg, @dtInicio, @nrProcTrab, @natAtividade, @nmCargo, @CBOCargo, @nmFuncao, @CBOFuncao, @vrSalFx, @undSalFixo, @dscSalVar, @dtOpcFGTS, @categOrig_infoDirigenteSindical, @tpInsc_infoDirigenteSindical, @nrInsc_infoDirigenteSindical, @dtAdmOrig_infoDirigenteSindical, @matricOrig_infoDirigenteSindical, @tpRegTrab_infoDirigenteSindical, @tpRegPrev_infoDirigenteSindical, @categOrig_infoTrabCedido, @cnpjCednt_infoTrabCedido, @matricCed_infoTrabCedido, @dtAdmCed_infoTrabCedido, @tpRegTrab_infoTrabCedido, @tpRegPrev_infoTrabCedido, @indRemunCargo_infoMandElet, @tpRegTrab_infoMandElet, @tpRegPrev_infoMandElet, @natEstagio, @nivEstagio, @areaAtuacao, @nrApol, @dtPrevTerm, @cnpjInstEnsino_instEnsino, @nmRazao_instEnsino, @dscLograd_instEnsino, @nrLograd_instEnsino, @bairro_instEnsino, @cep_instEnsino, @codMunic_instEnsino, @uf_instEnsino, @cnpjAgntInteg_ageIntegracao, @cpfSupervisor, @cpfAnt, @matricAnt, @dtAltCPF, @observacao_mudancaCPF, @dtIniAfast, @codMotAfast, @dtTerm, @tpAmb, @verProc, @versaoEsocial, 0, @IDTrabalhador, @nrRecibo, @tpInsc, @nrInsc, @indRetif, @procEmi, @IDAutonomo, @localTrabGeral_tpInsc, @localTrabGeral_nrInsc)"

                ' result is True when the S2300 insert affected at least one row, and it becomes
                ' the return value on success. Each command must be given tran, because SqlClient
                ' rejects a command on a connection with a pending transaction unless the command
                ' is enlisted in it.
                Dim result = banco.Execute(sql, s2300, tran) <> 0


                ' When listaDependente is Nothing, no dependent rows are written. An empty list
                ' has the same effect.
                If Not IsNothing(s2300.listaDependente) Then
                    For Each dependente In s2300.listaDependente

                        sql = "INSERT INTO S2300Dependentes ( idesocial, IDTrabalhador, IDDependente, tpDep, nmDep, dtNascto, cpfDep, sexoDep, depIRRF, depSF, incTrab) VALUES (" _
                        & "@idESocialTrabalhador, " _
                        & "@IDTrabalhador, " _
                        & "@IDDependente, " _
                        & "@tpDep, " _
                        & "@nmDep, " _
                        & "@dtNascto, " _
                        & "@cpfDep, " _
                        & "@sexoDep, " _
                        & "@depIRRF, " _
                        & "@depSF, " _
                        & "@incTrab );"
                        ' The dependent's own properties supply the parameters.
                        ' idESocialTrabalhador is added from the parent's IdESocial, or from an
                        ' empty string when that is Nothing, so each dependent row carries the
                        ' parent record's idesocial.
                        Dim parametros As New DynamicParameters(dependente)
                        parametros.Add("idESocialTrabalhador", If(s2300.IdESocial, ""))
                        banco.Execute(sql, parametros, tran)


                    Next
                End If
                ' The commit happens only after every insert has succeeded. Returning inside both
                ' Using blocks still disposes the transaction and the connection afterwards.
                tran.Commit()
                Return result

                End Using
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Both branches write retornoProcessamento, mensagemProcessamento and idTipoRetorno to the
    ''' rows matching IdESocial. Only a True retornoProcessamento also writes numeroRecibo;
    ''' otherwise any stored receipt number is left untouched. The method returns True even if no
    ''' row matched.
    ''' </summary>
    Public Function UpdateEventoProcessado(ByVal idTipoRetorno As Integer, ByVal retornoProcessamento As Boolean, ByVal IdESocial As String, ByVal mensagemProcessamento As String, ByVal numeroRecibo As String) As Boolean
        Try
            Using banco = New Connection().bancoESocial

                If retornoProcessamento = True Then

                    Dim sqlComand As String = "UPDATE S2300 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial"

                    ' The anonymous type takes its property names from the arguments, which gives
                    ' Dapper the names that match the @ parameters.
                    Dim result = banco.Execute(sqlComand, New With {Key retornoProcessamento, Key mensagemProcessamento, Key idTipoRetorno, Key numeroRecibo, Key IdESocial})

                    Return True
                Else

                    Dim sqlComand As String = "UPDATE S2300 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial"

                    Dim result = banco.Execute(sqlComand, New With {Key retornoProcessamento, Key mensagemProcessamento, Key idTipoRetorno, Key IdESocial})

                    Return True
                End If

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString, vbCritical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' The subquery finds each IDTrabalhador's latest dataHora in the current environment, and the
    ''' join brings back that row, or several rows if they tie on dataHora. The retorno and excluido
    ''' filters apply only after the latest row is chosen. For example, a worker with an older row
    ''' where idTipoRetorno is 1 and a newer row where it is 2 is left out entirely. Rows with a
    ''' NULL excluido also fail the &lt;&gt; 1 test.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S2300Mapping)
        Try
            Using banco = New Connection().bancoESocial


                Dim lista As New List(Of S2300Mapping)
                Dim listaS2300 As List(Of S2300Mapping)

                Dim sql As String
                ' [Shared].TipoAmbiente is concatenated into the SQL text rather than passed as a
                ' parameter.
                sql = "SELECT S2300.* FROM S2300 INNER JOIN( SELECT S2300.IDTrabalhador, MAX ( datahora) AS datahora " _
                        & "FROM S2300 " _
                        & "WHERE tpAmb = " & [Shared].TipoAmbiente & " GROUP BY IDTrabalhador ) AS tb1 ON " _
                        & "S2300.IDTrabalhador = tb1.IDTrabalhador AND S2300.dataHora = tb1.datahora " _
                        & "WHERE S2300.idTipoRetorno = 1 AND S2300.excluido <> 1 " _
                        & "ORDER BY S2300.dataHora"

                ' buffered:=True reads every row into memory before the connection is disposed.
                ' Dependents are not loaded here, unlike in ListESocial.
                listaS2300 = banco.Query(Of S2300Mapping)(sql, buffered:=True).ToList

                lista.AddRange(listaS2300)


                Return lista

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same latest-row-per-worker selection as ListESocialSucesso but without the retorno
    ''' and excluido filters, then runs one dependents query for each record it returns.
    ''' </summary>
    Public Function ListESocial() As List(Of S2300Mapping)
        Try
            Using banco = New Connection().bancoESocial


                Dim lista As New List(Of S2300Mapping)
                Dim listaS2300 As List(Of S2300Mapping)

                Dim sql As String
                sql = "SELECT S2300.* FROM S2300 INNER JOIN(SELECT S2300.IDTrabalhador, Max(datahora) AS datahora " _
                        & "FROM S2300 " _
                        & "where tpAmb = " & [Shared].TipoAmbiente & " GROUP BY IDTrabalhador) as tb1 ON " _
                        & "S2300.IDTrabalhador = tb1.IDTrabalhador and S2300.dataHora = tb1.datahora"

                listaS2300 = banco.Query(Of S2300Mapping)(sql, buffered:=True).ToList

                For Each s2300 In listaS2300
                    Dim sqlDependente As String = "Select * from S2300Dependentes where IDesocial = @IdESocial"

                    ' A record whose IdESocial is Nothing queries with an empty string instead,
                    ' matching how Insert stores such dependents.
                    Dim listaDependente = banco.Query(Of S2300Dependente)(sqlDependente, New With {Key .IdESocial = If(s2300.IdESocial, "")}, buffered:=True).ToList
                    s2300.listaDependente = listaDependente
                    ' Each loaded dependent's IDTrabalhador is overwritten with the parent
                    ' record's value, whatever the S2300Dependentes column held.
                    For Each dependente In listaDependente
                        dependente.IDTrabalhador = s2300.IDTrabalhador
                    Next

                Next

                lista.AddRange(listaS2300)


                Return lista

            End Using
        Catch ex As Exception
            ' On error, the message box is shown and the caller gets Nothing rather than a partial
            ' list.
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function


End Class
