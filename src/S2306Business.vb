' Stores and updates S2306 event records through Dapper, with each method opening its own
' connection in a Using block so it is closed on every exit path, including the Return inside it.
' Insert writes a new S2306 row from an S2306Mapping. UpdateEventoAceito stores the protocol on
' the logXml row whose id matches the mapping's idESocial. UpdateEventoProcessado writes the
' processing outcome back onto the S2306 row keyed by IdESocial. ListESocial reads back the newest
' row per worker for the current environment, while Get returns a record filled with literal
' values built in memory. No method rethrows: Get swallows failures silently, and the others show
' a message box before returning False or Nothing, so callers must check the result.
Imports Dapper

Partial Public Class S2306Business


#Region "CRUD"

    ''' <summary>
    ''' Returns a one-element list whose single S2306Mapping is filled from literal values plus
    ''' VersaoAplicativoEsocial; nothing is read from the connection. Any exception yields Nothing
    ''' rather than an empty list.
    ''' </summary>
    Public Function [Get]() As List(Of S2306Mapping)

        Try

            ' The Using block disposes the connection even though the method returns from inside
            ' it.
            Using Banco As IDbConnection = New Connection().banco

                Dim sentenca As String = ""

                Dim lista As New List(Of S2306Mapping)

                Dim registro = New S2306Mapping

                registro.indRetif = 1
                registro.nrRecibo = ""
                registro.procEmi = 1
                ' The only field here not set from a literal; it takes whatever
                ' VersaoAplicativoEsocial holds when Get runs.
                registro.verProc = VersaoAplicativoEsocial
                registro.tpInsc = 1
                registro.nrInsc = "08187168"
                registro.Cpf = "11433598019"
                registro.codCateg = 101
                registro.dtAlteracao = "2018-01-01"
                registro.nivEstagio = 1
                registro.dtPrevTerm = "2018-02-01"
                registro.nmRazao_instEnsino = "teste"
                registro.nmCargo = "Teste nmCargo"
                registro.CBOCargo = "123456"
                registro.nmFuncao = "Teste nmFuncao"
                registro.CBOFuncao = "654321"
                registro.vrSalFx = 1500.19
                registro.undSalFixo = 1
                registro.dscSalVar = "teste dscSalVar"
                registro.tpRegPrev_infoDirigenteSindical = 1
                registro.tpRegPrev_infoTrabCedido = 1
                registro.indRemunCargo_infoMandElet = "S"
                registro.tpRegPrev_infoMandElet = 2
                registro.natEstagio = "N"
                registro.nivEstagio = 1
                registro.areaAtuacao = "teste areaAtuacao"
                registro.nrApol = "nrApol"
                registro.dtPrevTerm = "2020-01-01"
                registro.cnpjInstEnsino_instEnsino = "40808461000100"
                registro.nmRazao_instEnsino = "nmRazao"
                registro.dscLograd_instEnsino = "hahaha"
                registro.nrLograd_instEnsino = "S/N"
                registro.bairro_instEnsino = "Centro"
                registro.cep_instEnsino = "15265000"
                registro.codMunic_instEnsino = 3557154
                registro.uf_instEnsino = "SP"
                registro.cnpjAgntInteg_ageIntegracao = "81450970000190"
                registro.cpfSupervisor = "01441438017"

                lista.Add(registro)

                Return lista

            End Using 'using banco

        Catch ex As Exception
            ' Unlike the other methods, no message box is shown here, so a failure reaches the
            ' caller only as Nothing.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Inserts one S2306 row built from the mapping's properties. idTipoRetorno is passed
    ''' separately because the mapping's own value is not what fills the IDTipoRetorno column.
    ''' Returns True when at least one row was written, and False on any exception after showing it
    ''' in a message box.
    ''' </summary>
    Public Function Insert(s2306 As S2306Mapping, idTipoRetorno As Integer) As Boolean

        Try

            ' Uses bancoESocial, the same connection source as the update and list methods,
            ' whereas Get uses banco.
            Using Banco As IDbConnection = New Connection().bancoESocial

                ' The column and placeholder lists are matched by position, so a column added here
                ' needs its placeholder at the same position. excluido is always written as the
                ' literal 0, and IDTipoRetorno is fed from @idTipoRetornoEvento rather than from a
                ' mapping property.
                Dim sentenca As String = "INSERT INTO S2306(
                                                            idESocial,
                                                            protocolo,
                                                            retornoProcessamento,
                                                            mensagemProcessamento,
                                                            dataHora,
                                                            usuario,
                                                            maquina,
                                                            IDTipoRetorno,
                                                            IDOperacao,
                                                            numeroRecibo,
                                                            Cpf,
                                                            matricula,
                                                            codCateg,
                                                            dtAlteracao,
                                                            natAtividade,
                                                            nmCargo,
                                                            CBOCargo,
                                                            nmFuncao,
                                                            CBOFuncao,
                                                            vrSalFx,
                                                            undSalFixo,
                                                            dscSalVar,
                                                            tpRegPrev_infoDirigenteSindical,
                                                            tpRegPrev_infoTrabCedido,
                                                            indRemunCargo_infoMandElet,
                                                            tpRegPrev_infoMandElet,
                                                            natEstagio,
                                                            nivEstagio,
                                                            areaAtuacao,
                                                            nrApol,
                                                            dtPrevTerm,
                                                            cnpjInstEnsino_instEnsino,
                                                            nmRazao_instEnsino,
                                                            dscLograd_instEnsino,
                                                            nrLograd_instEnsino,
                                                            bairro_instEnsino,
                                                            cep_instEnsino,
                                                            codMunic_instEnsino,
                                                            uf_instEnsino,
                                                            cnpjAgntInteg_ageIntegracao,
                                                            cpfSupervisor,
                                                            tpAmb,
                                                            verProc,
                                                            versaoEsocial,
                                                            excluido,
                                                            IDTrabalhador,
                                                            nmTrab,
                                                            nrRecibo,
                                                            tpInsc,
                                                            nrInsc,
                                                            indRetif,
                                                            procEmi)
                                                            VALUES (
                                                            @idESocial,
                                                            @protocolo,
                                                            @retornoProcessamento,
                                                            @mensagemProcessamento,
                                                            @dataHora,
                                                            @usuario,
                                                            @maquina,
                                                            @idTipoRetornoEvento,
                                                            @IDOperacao,
                                                            @numeroRecibo,
                                                            @Cpf,
                                                            @matricula,
                                                            @codCateg,
                                                            @dtAlteracao,
                                                            @natAtividade,
                                                            @nmCargo,
                                                            @CBOCargo,
                                                            @nmFuncao,
                                                            @CBOFuncao,
                                                            @vrSalFx,
                                                            @undSalFixo,
                                                            @dscSalVar,
                                                            @tpRegPrev_infoDirigenteSindical,
                                                            @tpRegPrev_infoTrabCedido,
                                                            @indRemunCargo_infoMandElet,
                                                            @tpRegPrev_infoMandElet,
                                                            @natEstagio,
                                                            @nivEstagio,
                                                            @areaAtuacao,
                                                            @nrApol,
                                                            @dtPrevTerm,
                                                            @cnpjInstEnsino_instEnsino,
                                                            @nmRazao_instEnsino,
                                                            @dscLograd_instEnsino,
                                                            @nrLograd_instEnsino,
                                                            @bairro_instEnsino,
                                                            @cep_instEnsino,
                                                            @codMunic_instEnsino,
                                                            @uf_instEnsino,
                                                            @cnpjAgntInteg_ageIntegracao,
                                                            @cpfSupervisor,
                                                            @tpAmb,
                                                            @verProc,
                                                            @versaoEsocial,
                                                            0,
                                                            @IDTrabalhador,
                                                            @nmTrab,
                                                            @nrRecibo,
                                                            @tpInsc,
                                                            @nrInsc,
                                                            @indRetif,
                                                            @procEmi)"

                ' DynamicParameters built from the object exposes the mapping's public properties
                ' as parameters, so each @name must match a property name of S2306Mapping.
                Dim parametros As New DynamicParameters(s2306)
                ' Supplies the one placeholder that has no counterpart property: the caller's
                ' idTipoRetorno reaches the IDTipoRetorno column through this name.
                parametros.Add("idTipoRetornoEvento", idTipoRetorno)

                ' Execute returns the affected row count as an Integer, and assigning it to a
                ' Boolean turns any nonzero count into True. For example, one inserted row gives
                ' 1, which becomes True, while 0 would become False.
                Dim ret As Boolean = Banco.Execute(sentenca, parametros)

                Return ret

            End Using 'using banco

        Catch ex As Exception
            ' The full exception text, stack trace included, is shown to the user before False is
            ' returned.
            MsgBox(ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets protocolo on the logXml row whose id equals s2306.idESocial, taking both values from
    ''' the mapping's properties.
    ''' </summary>
    Public Function UpdateEventoAceito(s2306 As S2306Mapping) As Boolean

        Try

            Using Banco As IDbConnection = New Connection().bancoESocial

                Dim sentenca As String = "UPDATE logXml SET protocolo = @protocolo WHERE  id = @idESocial"

                ' The affected row count is stored but never checked, so True is returned even
                ' when no logXml row matched.
                Dim ret As Integer = Banco.Execute(sentenca, s2306)

                Return True
            End Using 'using banco

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Records the processing outcome for the S2306 row whose IdESocial matches. numeroRecibo is
    ''' written only when processing succeeded; on failure, any receipt number already on the row is
    ''' left as it is.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean

        Try

            Using Banco As IDbConnection = New Connection().bancoESocial
                ' Success branch: the anonymous object's property names come from the parameter
                ' names, which is how they line up with the @ placeholders, including
                ' numeroRecibo.
                If retornoProcessamento = True Then
                    Dim ret As Integer = Banco.Execute("UPDATE S2306 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial", New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, IdESocial})
                    Return True
                Else
                    ' Failure branch: numeroRecibo is left out of both the SET list and the
                    ' parameters. For example, a rejected event with retornoProcessamento False
                    ' keeps whatever numeroRecibo the row already had.
                    Dim ret As Integer = Banco.Execute("UPDATE S2306 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial", New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, IdESocial})
                    Return True
                End If

            End Using 'using banco

        Catch ex As Exception
            ' Shown with the Critical style, unlike the plain boxes in the other methods; the
            ' caller still only receives False.
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region

#Region "Login"


#End Region

    ''' <summary>
    ''' Returns one S2306 row per worker, namely the row with the latest dataHora among rows whose
    ''' tpAmb equals TipoAmbiente. Returns Nothing, after showing a message box, if the query fails.
    ''' </summary>
    Public Function ListESocial() As List(Of S2306Mapping)

        Try

            Using Banco As IDbConnection = New Connection().bancoESocial

                ' The inner query finds each IDTrabalhador's maximum datahora within the
                ' environment, and the join keeps the outer rows matching both worker and time.
                ' For example, a worker with rows at 10:00 and 11:00 yields only the 11:00 row. If
                ' two rows share the maximum time, both are returned.
                Dim sentenca As String = "SELECT S2306.*" & "
                                          FROM S2306" & "
                                          INNER JOIN(
                                              SELECT S2306.IDTrabalhador, MAX ( datahora) AS datahora
                                              FROM S2306 
                                              WHERE tpAmb = @tpAmb
                                              GROUP BY IDTrabalhador
                                              ) AS tb1
                                          ON S2306.IDTrabalhador = tb1.IDTrabalhador AND S2306.dataHora = tb1.datahora"

                ' buffered:=True makes Dapper read every row into memory before the Using block
                ' closes the connection, so the returned list stays usable afterwards. The
                ' anonymous object supplies @tpAmb from TipoAmbiente.
                Dim lista = Banco.Query(Of S2306Mapping)(sentenca, New With {.tpAmb = TipoAmbiente}, buffered:=True).ToList()

                Return lista

            End Using 'using banco

        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Callers must tell this Nothing, which signals a failure, apart from an empty list,
            ' which means no rows matched.
            Return Nothing
        End Try

    End Function

End Class
