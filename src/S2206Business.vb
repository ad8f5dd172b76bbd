' Reads, stores and updates S-2206 event records in the S2206 table through Dapper. Get builds one
' fixed S2206Mapping in memory. Insert writes one record together with its processing-return type.
' UpdateEventoProcessado records the outcome of processing on the row matching an IdESocial.
' ListESocial returns the newest row per IDTrabalhador for the current environment. Each method
' opens its own connection inside a Using block and reports failure as a False or Nothing result,
' and all but Get also show the exception text in a message box.
Imports Dapper

Partial Public Class S2206Business

#Region "Consulta banco"
    ''' <summary>
    ''' Returns a list holding one hard-coded record, not data read from the database; callers get
    ''' the same values on every call.
    ''' </summary>
    Public Function [Get]() As List(Of S2206Mapping)

        Try

            Using conn = (New Connection).banco

                Dim s2206 As List(Of S2206Mapping) = New List(Of S2206Mapping)

                ' Fixed sample values fill the record, for example codCateg 101, qtdHrsSem 44 and
                ' vrSalFx "5000.0000" as text. verProc comes from VersaoAplicativoEsocial, and
                ' fields set to Nothing stay empty.
                Dim item = New S2206Mapping With {
                    .indRetif = 1,
                    .tpAmb = 2,
                    .procEmi = 1,
                    .verProc = VersaoAplicativoEsocial,
                    .tpInsc = 1,
                    .nrInsc = "12345678",
                    .Cpf = "12345678909",
                    .matricula = "123",
                    .dtAlteracao = "2017-08-28",
                    .dtEf = Nothing,
                    .dscAlt = Nothing,
                    .tpRegPrev = 1,
                    .tpRegJor = 1,
                    .natAtividade = 1,
                    .dtBase = Nothing,
                    .cnpjSindCategProf = "55537666000175",
                    .justProrr = Nothing,
                    .tpInsc_aprend = Nothing,
                    .nrInsc_aprend = Nothing,
                    .tpPlanRp = Nothing,
                    .indTetoRGPS = Nothing,
                    .indAbonoPerm = Nothing,
                    .nmCargo = Nothing,
                    .CBOCargo = Nothing,
                    .nmFuncao = Nothing,
                    .CBOFuncao = Nothing,
                    .acumCargo = Nothing,
                    .codCateg = 101,
                    .vrSalFx = "5000.0000",
                    .undSalFixo = 5,
                    .dscSalVar = Nothing,
                    .tpContr = 1,
                    .dtTerm = Nothing,
                    .objDet = Nothing,
                    .tpInsc_localTrabGeral = 1,
                    .nrInsc_localTrabGeral = "12345678000195",
                    .descComp_localTabGeral = Nothing,
                    .tpLograd_LocalTempDom = Nothing,
                    .dscLograd_LocalTempDom = Nothing,
                    .nrLograd_LocalTempDom = Nothing,
                    .complemento_LocalTempDom = Nothing,
                    .bairro_LocalTempDom = Nothing,
                    .cep_LocalTempDom = Nothing,
                    .codMunic_LocalTempDom = Nothing,
                    .uf_LocalTempDom = Nothing,
                    .qtdHrsSem = 44,
                    .tpJornada = 1,
                    .tmpParc = 0,
                    .horNoturno = Nothing,
                    .dscJorn = Nothing,
                    .nrProcJud = Nothing
                }

                Dim observacao As New List(Of S2206Observacoes)

                ' A list created on the line above is never Nothing and has no elements, so the
                ' loop body does not run and listaObservacoes ends up as an empty list.
                If Not IsNothing(observacao) Then
                    For Each item1 In observacao
                        observacao.Add(New S2206Observacoes With {
                                       .Observacao = Nothing})
                    Next
                End If
                item.listaObservacoes = observacao

                Dim equipamento As List(Of S2206TreiCap) = New List(Of S2206TreiCap)
                ' As with observacao, the new list is empty, so listaTreiCap is assigned an empty
                ' list.
                If Not IsNothing(equipamento) Then
                    For Each item1 In equipamento
                        equipamento.Add(New S2206TreiCap With {
                                        .codTreiCap = Nothing})
                    Next
                End If
                item.listaTreiCap = equipamento

                ' After this Add the result holds exactly one S2206Mapping.
                s2206.Add(item)

                Dim sQuery As String = ""

                Return s2206

            End Using

        Catch ex As Exception

            ' Any exception yields Nothing instead of a list, so callers must check for Nothing
            ' before iterating.
            Return Nothing

        End Try

    End Function

#End Region

#Region "Insere no banco"
    ''' <summary>
    ''' Writes one S2206 row whose values come from the properties of s2206 plus the IDTipoRetorno
    ''' argument. It returns True only when the command reports a nonzero affected-row count.
    ''' </summary>
    Function Insert(s2206 As S2206Mapping, IDTipoRetorno As Integer) As Boolean

        Try

            Using conn = (New Connection).bancoESocial

                ' The column list and the VALUES list pair up by position, so a new column needs
                ' an entry at the same place in both lists. excluido is always written as the
                ' literal 0, and every other @name must be supplied as a parameter.
                Dim sQuery = "INSERT INTO S2206(" &
"idESocial, " &
"protocolo, " &
"retornoProcessamento, " &
"mensagemProcessamento, " &
"dataHora, " &
"usuario, " &
"maquina, " &
"IDTipoRetorno, " &
"IDOperacao, " &
"numeroRecibo, " &
"indRetif, " &
"procEmi, " &
"tpInsc, " &
"nrInsc, " &
"Cpf, " &
"matricula, " &
"dtAlteracao, " &
"dtEf, " &
"dscAlt, " &
"tpRegPrev, " &
"tpRegTrab, " &
"nmTrab, " &
"tpRegJor, " &
"natAtividade, " &
"dtBase, " &
"cnpjSindCategProf, " &
"justProrr, " &
"tpInsc_aprend, " &
"nrInsc_aprend, " &
"tpPlanRp, " &
"indTetoRGPS, " &
"indAbonoPerm, " &
"nmCargo, " &
"CBOCargo, " &
"nmFuncao, " &
"CBOFuncao, " &
"acumCargo, " &
"codCateg, " &
"vrSalFx, " &
"undSalFixo, " &
"dscSalVar, " &
"tpContr, " &
"dtTerm, " &
"objDet, " &
"hipLeg, " &
"tpInsc_localTrabGeral, " &
"nrInsc_localTrabGeral, " &
"descComp_localTabGeral, " &
"tpLograd_LocalTempDom, " &
"dscLograd_LocalTempDom, " &
"nrLograd_LocalTempDom, " &
"complemento_LocalTempDom, " &
"bairro_LocalTempDom, " &
"cep_LocalTempDom, " &
"codMunic_LocalTempDom, " &
"uf_LocalTempDom, " &
"qtdHrsSem, " &
"tpJornada, " &
"tmpParc, " &
"dscTpJorn, " &
"horNoturno, " &
"dscJorn, " &
"nrProcJud, " &
"cnpjSindTrab, " &
"tpAmb, " &
"verProc, " &
"versaoEsocial, " &
"excluido, " &
"IDTrabalhador, " &
"nrRecibo" &
") VALUES (" &
" @idESocial, " &
"@protocolo, " &
"@retornoProcessamento, " &
"@mensagemProcessamento, " &
"@dataHora, " &
"@usuario, " &
"@maquina, " &
"@IDTipoRetorno, " &
"@IDOperacao, " &
"@numeroRecibo, " &
"@indRetif, " &
"@procEmi, " &
"@tpInsc, " &
"@nrInsc, " &
"@Cpf, " &
"@matricula, " &
"@dtAlteracao, " &
"@dtEf, " &
"@dscAlt, " &
"@tpRegPrev, " &
"@tpRegTrab, " &
"@nmTrab, " &
"@tpRegJor, " &
"@natAtividade, " &
"@dtBase, " &
"@cnpjSindCategProf, " &
"@justProrr, " &
"@tpInsc_aprend, " &
"@nrInsc_aprend, " &
"@tpPlanRp, " &
"@indTetoRGPS, " &
"@indAbonoPerm, " &
"@nmCargo, " &
"@CBOCargo, " &
"@nmFuncao, " &
"@CBOFuncao, " &
"@acumCargo, " &
"@codCateg, " &
"@vrSalFx, " &
"@undSalFixo, " &
"@dscSalVar, " &
"@tpContr, " &
"@dtTerm, " &
"@objDet, " &
"@hipLeg, " &
"@tpInsc_localTrabGeral, " &
"@nrInsc_localTrabGeral, " &
"@descComp_localTabGeral, " &
"@tpLograd_LocalTempDom, " &
"@dscLograd_LocalTempDom, " &
"@nrLograd_LocalTempDom, " &
"@complemento_LocalTempDom, " &
"@bairro_LocalTempDom, " &
"@cep_LocalTempDom, " &
"@codMunic_LocalTempDom, " &
"@uf_LocalTempDom, " &
"@qtdHrsSem, " &
"@tpJornada, " &
"@tmpParc, " &
"@dscTpJorn, " &
"@horNoturno, " &
"@dscJorn, " &
"@nrProcJud, " &
"@cnpjSindTrab, " &
"@tpAmb, " &
"@verProc, " &
"@versaoEsocial, " &
"0, " &
"@IDTrabalhador, " &
"@nrRecibo" &
")"

                ' Passing s2206 as a template lets Dapper bind each @name to the s2206 property of
                ' the same name.
                Dim parametros As New DynamicParameters(s2206)
                ' IDTipoRetorno is added by name, so @IDTipoRetorno takes the method argument.
                parametros.Add("IDTipoRetorno", IDTipoRetorno)

                Return conn.Execute(sQuery, parametros) <> 0
            End Using

        Catch ex As Exception
            ' The full exception text is shown to the user before the method reports failure with
            ' False.
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

#End Region

#Region "Atualiza no banco(retorno)"

    ''' <summary>
    ''' Stores the processing result for the row whose IdESocial matches.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try

            Using conn = (New Connection).bancoESocial

                ' Only a successful result also writes numeroRecibo. A failed result leaves any
                ' stored receipt number unchanged.
                If retornoProcessamento = True Then
                    Dim sQuery As String = "UPDATE S2206 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial"

                    ' The anonymous object's member names become the parameter names, so each must
                    ' match an @name in the query.
                    conn.Execute(sQuery, New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, IdESocial})
                    Return True

                Else

                    conn.Execute("UPDATE S2206 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial", New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, IdESocial})
                    ' True is returned whatever the affected-row count, so an IdESocial that
                    ' matches no row still reports success.
                    Return True

                End If

            End Using

        Catch ex As Exception
            ' Unlike Insert, the message box here is shown with the critical icon.
            MsgBox(ex.ToString, vbCritical)
            Return False
        End Try
    End Function

#End Region

#Region "Lista S-2206 para criação do arquivo XML"
    ''' <summary>
    ''' Returns the newest S2206 row per IDTrabalhador for the environment in TipoAmbiente, as input
    ''' for building the XML file.
    ''' </summary>
    Public Function ListESocial() As List(Of S2206Mapping)

        Try
            Using conn = (New Connection).bancoESocial

                ' The subquery finds each worker's latest dataHora among rows with the given
                ' tpAmb, and the join keeps the rows carrying that time. For example, with rows
                ' for worker 7 at 10:00 and 11:00, only the 11:00 row is returned. Two rows
                ' sharing the latest time would both be returned.
                Dim mensagens As List(Of S2206Mapping) = conn.Query(Of S2206Mapping)("SELECT S2206.* FROM S2206 " &
        "INNER JOIN( SELECT IDTrabalhador, MAX(dataHora) AS datahora " &
        "FROM S2206 WHERE tpAmb = @tpAmb " &
        "GROUP BY IDTrabalhador) AS tb1 ON tb1.IDTrabalhador = S2206.IDTrabalhador AND tb1.dataHora = S2206.datahora",
        New With {.tpAmb = TipoAmbiente},
        buffered:=True).ToList

                Return mensagens

            End Using
        Catch ex As Exception
            ' After the message box the function reaches its end without a Return, so the caller
            ' receives Nothing.
            MsgBox(ex.ToString)
        End Try


    End Function

#End Region

End Class
