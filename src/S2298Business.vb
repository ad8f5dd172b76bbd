' Builds, stores and tracks eSocial S2298 reintegration events by comparing two databases.
' ListFolha reads this period's reintegrated workers from the payroll connection, and ListESocial
' reads each worker's newest stored S2298 row from the eSocial connection. mostraGridS2298 turns
' that comparison into grid Evento rows, and RETORNA_DADOS applies the same rules to build
' S2298Mapping records, either originals or retifications. Insert stamps each stored record with
' the current time as dataHora, and the newest dataHora per worker is the row later comparisons
' see; UpdateEventoProcessado then records the processing outcome by IdESocial. Every method
' catches exceptions and returns Nothing, False, 0 or an empty list, most after showing the error
' in a message box.
Imports System.Data.SqlClient
Imports Dapper

Public Class S2298Business

    ''' <summary>
    ''' Returns a one-element list holding a fixed S2298Mapping: literal identifiers, an original
    ''' submission (indRetif 1, empty nrRecibo) and fixed dates, with only verProc taken from
    ''' [Shared]. The connection created below is disposed without running any query.
    ''' </summary>
    Public Function [Get]() As List(Of S2298Mapping)
        Try
            Using banco = New Connection().banco
                Dim retorno = New List(Of S2298Mapping)()
                Dim reg = New S2298Mapping()
                reg.indRetif = 1
                reg.nrRecibo = ""
                reg.tpAmb = 2
                reg.procEmi = 1
                reg.verProc = [Shared].VersaoAplicativoEsocial
                reg.tpInsc = 1
                reg.nrInsc = "12345678"
                reg.Cpf = "12345678909"
                reg.matricula = "1234567"
                reg.tpReint = 1
                reg.nrProcJud = "00001254019814036100"
                reg.nrLeiAnistia = "3102560000011"
                reg.dtEfetRetorno = CDate("2018-01-02")
                reg.dtEfeito = CDate("2018-01-03")
                retorno.Add(reg)

                Return retorno
            End Using
        Catch ex As Exception
            ' Unlike most methods here, failure shows no message; the caller only receives
            ' Nothing.
            Return Nothing
        End Try
    End Function

    Public Function Insert(s2298 As S2298Mapping, IDTipoRetono As Integer) As Boolean
        Try
            Using bancoESocial = New Connection().bancoESocial
                ' The dataHora written here is what ListESocial, ListESocialSucesso and
                ' BuscaUltimoEstadoEsocial take MAX over, so this insert becomes the worker's
                ' latest row. Two inserts for one worker within the same second get equal dataHora
                ' values, and both rows then match the MAX join.
                Dim sql = "INSERT INTO S2298( idESocial, protocolo, retornoProcessamento, mensagemProcessamento, dataHora, usuario, maquina, IDTipoRetorno, IDOperacao, numeroRecibo, Cpf, matricula, " &
                          "tpReint, nrProcJud, nrLeiAnistia, dtEfetRetorno, dtEfeito, IDTrabalhador, tpAmb, excluido, nmTrab, versaoEsocial, verProc, nrRecibo, tpInsc, nrInsc, indRetif, " &
                          "procEmi) " &
                          "VALUES ( @idESocial, @protocolo, @retornoProcessamento, @mensagemProcessamento,'" & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "', @usuario, @maquina, " & IDTipoRetono & ", @IDOperacao, @numeroRecibo, @Cpf, @matricula, " &
                          "@tpReint, @nrProcJud, @nrLeiAnistia, @dtEfetRetorno, @dtEfeito, @IDTrabalhador, @tpAmb, 0, @nmTrab, @versaoEsocial, @verProc, @nrRecibo , @tpInsc, " &
                          "@nrInsc, @indRetif, @procEmi )"
                Dim ret = bancoESocial.Execute(sql, s2298) <> 0

                Return ret
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records the outcome returned for an already inserted event, matching rows by IdESocial. When
    ''' retornoProcessamento is True the receipt numeroRecibo is written as well; when False only
    ''' the flag, message and return type change and any stored receipt stays as it was. The result
    ''' is True once the UPDATE runs, whether or not a row matched; False means an exception, shown
    ''' as a critical message.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using bancoESocial = New Connection().bancoESocial
                If retornoProcessamento Then

                    Dim ret = bancoESocial.Execute("UPDATE S2298 SET retornoProcessamento = @retornoProcessamento, " & "mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo " & "WHERE IdESocial = @IdESocial",
                    New With {
                          .retornoProcessamento = retornoProcessamento,
                          .mensagemProcessamento = mensagemProcessamento,
                          .idTipoRetorno = idTipoRetorno,
                          .numeroRecibo = numeroRecibo,
                          .IdESocial = IdESocial
                        })
                    Return True
                Else

                    Dim ret = bancoESocial.Execute("UPDATE S2298 SET retornoProcessamento = @retornoProcessamento, " & "mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno " & "WHERE IdESocial = @IdESocial",
                    New With {
                          .retornoProcessamento = retornoProcessamento,
                          .mensagemProcessamento = mensagemProcessamento,
                          .idTipoRetorno = idTipoRetorno,
                          .IdESocial = IdESocial
                        })
                    Return True
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString(), vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the newest S2298 row per worker for the current [Shared].TipoAmbiente, whatever its
    ''' idTipoRetorno or excluido. The inner query picks MAX(datahora) per IDTrabalhador, and the
    ''' join brings back the full rows carrying that timestamp. mostraGridS2298 and RETORNA_DADOS
    ''' look workers up here with SingleOrDefault, so they expect at most one row per worker.
    ''' </summary>
    Public Function ListESocial() As List(Of S2298Mapping)
        Try
            Using bancoESocial = New Connection().bancoESocial
                ' TipoAmbiente is concatenated into the SQL text, not passed as a parameter; a
                ' value of 2 gives WHERE tpAmb = 2.
                Dim ret = bancoESocial.Query(Of S2298Mapping)("SELECT S2298.* FROM S2298 INNER JOIN ( SELECT S2298.IDTrabalhador, MAX( datahora) AS datahora FROM S2298 WHERE tpAmb = " & [Shared].TipoAmbiente & " GROUP BY IDTrabalhador ) AS tb1 ON S2298.IDTrabalhador = tb1.IDTrabalhador AND S2298.dataHora = tb1.datahora").ToList()
                Return ret
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the payroll side: workers of period [Shared].Ano / [Shared].Mes who have a
    ''' TrabalhadorReintegracao row with DELETADO NULL or 0 and who pass the filters below, ordered
    ''' by AFPAI09.chapa. Ano and Mes go in as Dapper parameters; CodigoEstabelecimento is
    ''' concatenated into the text.
    ''' </summary>
    Public Function ListFolha() As List(Of S2298Mapping)
        Try
            Using banco = New Connection().banco
                Dim ret = New List(Of S2298Mapping)()
                ' matricula is CHAPA cast to text plus a hyphen and the establishment code; for
                ' example, CHAPA 123 with code 01 gives 123-01. dataReintegracao fills both
                ' dtEfetRetorno and dtEfeito, so the two dates are equal on every row from this
                ' query. AFPAI09 is LEFT JOINed, so IDTrabalhador, nmTrab, CPF and matricula come
                ' back NULL when no AFPAI09 row matches on CODEMP, CODFIRMA and CHAPA.
                Dim regs = banco.Query(Of S2298Mapping)("SELECT AFPAI09.ID AS IDTrabalhador, " &
                                                        "AFPAI09.Nome as nmTrab, " &
                                                        "AFPAI09.CPF, " &
                                                        "cast(AFPAI09.CHAPA as nvarchar(255)) + '-" & [Shared].CodigoEstabelecimento & "' AS matricula, " &
                                                        "TrabalhadorReintegracao.tpReint, " &
                                                        "TrabalhadorReintegracao.nrProcJud, " &
                                                        "TrabalhadorReintegracao.NrLeiAnistia, " &
                                                        "TrabalhadorReintegracao.dataReintegracao as dtEfetRetorno, " &
                                                        "TrabalhadorReintegracao.dataReintegracao as dtEfeito " &
"FROM " &
"AFPAI07 LEFT JOIN AFPAI09 " &
"ON " &
"AFPAI07.CODEMP = AFPAI09.CODEMP " &
"AND " &
"AFPAI07.CODFIRMA = AFPAI09.CODFIRMA " &
"AND " &
"AFPAI07.CHAPA = AFPAI09.CHAPA " &
"INNER JOIN TrabalhadorReintegracao ON " &
"AFPAI07.CODEMP = TrabalhadorReintegracao.CODEMP " &
"AND AFPAI07.CODFIRMA = TrabalhadorReintegracao.CODFIRMA " &
"AND AFPAI07.CHAPA = TrabalhadorReintegracao.Trabalhador " &
"WHERE ( " &
"AFPAI07.ANO = @Ano" &
" AND " &
"AFPAI07.MES = @Mes" &
    " AND " &
    "afpai07.ATIVID = 0 ) " &
"AND ( " &
"afpai07.CategoriaEsocial NOT IN ( 201, 202, 304, 305, 308, 401, 410, 721, 722, 723, 731, 734, 738, 761, 771, 901, 902 )) " &
"AND AFPAI07.NaoGerarEsocial = 0 " &
    "AND ( " &
    "TrabalhadorReintegracao.DELETADO IS NULL " &
    "OR " &
    "TrabalhadorReintegracao.DELETADO = 0 ) " &
"and AFPAI07.TIPMOVTO IN(1,2,8,13,20,22) " &
"ORDER BY AFPAI09.chapa", New With {.Ano = [Shared].Ano, .Mes = [Shared].Mes}).ToList()

                ' Copies each row into a new S2298Mapping holding only the worker and
                ' reintegration fields. Every other property keeps its default, and RETORNA_DADOS
                ' fills in the submission fields.
                For Each reg In regs
                    Dim xreg = New S2298Mapping()
                    xreg.IDTrabalhador = reg.IDTrabalhador
                    xreg.Cpf = reg.Cpf
                    xreg.nmTrab = reg.nmTrab
                    xreg.matricula = reg.matricula
                    xreg.tpReint = reg.tpReint
                    xreg.nrProcJud = reg.nrProcJud
                    xreg.nrLeiAnistia = reg.nrLeiAnistia
                    xreg.dtEfetRetorno = reg.dtEfetRetorno
                    xreg.dtEfeito = reg.dtEfeito
                    ret.Add(xreg)
                Next

                Return ret
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the grid from payroll workers (listFolha) and their latest stored rows (listESocial).
    ''' A first pass adds pending INCLUSAO events ("Aguardando Envio", NAO_GERADO, with no protocol
    ''' or receipt) for workers to be sent. A second pass adds status events for workers whose
    ''' latest row is rejected or awaiting processing, carrying that row's protocol, message,
    ''' receipt and IdESocial. Workers matching neither rule produce no event, and any exception
    ''' yields an empty list.
    ''' </summary>
    Public Function mostraGridS2298(listESocial As List(Of S2298Mapping), listFolha As List(Of S2298Mapping), listPrimario As List(Of S2299Mapping)) As List(Of Evento)
        Try
            Dim eventos = New List(Of Evento)()

            ' With no stored rows at all, every payroll worker is new and gets a pending event
            ' without any per-worker lookup.
            If listESocial.Count = 0 Then
                For Each reg In listFolha
                    Dim evento = New Evento()
                    evento.Nome = "S2298"
                    evento.Descricao = "Reintegração/Outros Provimentos"
                    evento.IniValid = ""
                    ' Grupo, Schema and XSD all derive from the event name. Schema appends to the
                    ' evtReintegr base URI the XSD version that RetornaVersaoXSD gives for this
                    ' event and [Shared].VersaoEsocial.
                    evento.Grupo = (New Utils()).GetGrupo(evento.Nome)
                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtReintegr/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                    evento.XSD = Utils.eventoXml(evento.Nome)
                    evento.Protocolo = ""
                    evento.XmlRetorno = ""
                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                    evento.SituacaoEnvio = "Aguardando Envio"
                    evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                    evento.NumeroRecibo = ""
                    ' Observacao identifies the worker in the grid as IDTrabalhador - Cpf -
                    ' nmTrab, for example 15 - 12345678909 - followed by the name.
                    evento.Observacao = reg.IDTrabalhador & " - " & reg.Cpf & " - " & reg.nmTrab
                    evento.Id = ""
                    eventos.Add(evento)
                Next
            Else
                For Each reg In listFolha
                    Dim count = (From _regEsocial In listESocial
                                 Where _regEsocial.IDTrabalhador = reg.IDTrabalhador).Count()

                    If count = 0 Then
                        Dim evento = New Evento()
                        evento.Nome = "S2298"
                        evento.Descricao = "Reintegração/Outros Provimentos"
                        evento.IniValid = ""
                        evento.Grupo = (New Utils()).GetGrupo(evento.Nome)
                        evento.Schema = "http://www.esocial.gov.br/schema/evt/evtReintegr/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                        evento.XSD = Utils.eventoXml(evento.Nome)
                        evento.Protocolo = ""
                        evento.XmlRetorno = ""
                        evento.IDOperacao = OperacaoEvento.INCLUSAO
                        evento.SituacaoEnvio = "Aguardando Envio"
                        evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                        evento.NumeroRecibo = ""
                        evento.Observacao = reg.IDTrabalhador & " - " & reg.Cpf & " - " & reg.nmTrab
                        evento.Id = ""
                        eventos.Add(evento)
                    Else
                        ' BuscaUltimoEstadoEsocial runs two queries on its own connection for each
                        ' worker that already has a row, so this branch costs two database round
                        ' trips per such worker.
                        Dim ultimoEstadoEsocial = (New S2298Business()).BuscaUltimoEstadoEsocial(reg)
                        ' If listESocial holds two rows for this worker, because both share the
                        ' latest dataHora, SingleOrDefault throws; the catch then shows the error
                        ' and the whole grid comes back empty.
                        Dim regEsocial = (From _regEsocial In listESocial
                                          Where _regEsocial.IDTrabalhador = reg.IDTrabalhador).SingleOrDefault()
                        ' Existing workers get a new pending row only when the S2299/S2298 check
                        ' returns 1, the latest row has idTipoRetorno 1, and it is marked
                        ' excluido. RETORNA_DADOS applies the same excluido test, so the grid and
                        ' the data list agree for the same worker.
                        Dim bGeraAlteracao = (ultimoEstadoEsocial = 1 AndAlso (regEsocial.idTipoRetorno = TipoRetorno.SUCESSO) AndAlso regEsocial.excluido)

                        If bGeraAlteracao Then
                            Dim evento = New Evento()
                            evento.Nome = "S2298"
                            evento.Descricao = "Reintegração/Outros Provimentos"
                            evento.IniValid = ""
                            evento.Grupo = (New Utils()).GetGrupo(evento.Nome)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtReintegr/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = ""
                            evento.XmlRetorno = ""
                            evento.IDOperacao = OperacaoEvento.INCLUSAO
                            evento.SituacaoEnvio = "Aguardando Envio"
                            evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                            evento.NumeroRecibo = ""
                            evento.Observacao = reg.IDTrabalhador & " - " & reg.Cpf & " - " & reg.nmTrab
                            evento.Id = ""
                            eventos.Add(evento)
                        End If
                    End If
                Next
            End If

            ' This pass runs over listFolha again, independently of the first pass. Only workers
            ' still returned by this period's payroll query show a rejected or pending state, and
            ' a stored row for a worker missing from listFolha is never shown.
            For Each reg In listFolha
                Dim registroRet = (From _regEsocial In listESocial
                                   Where _regEsocial.IDTrabalhador = reg.IDTrabalhador).SingleOrDefault()

                If Not IsNothing(registroRet) Then

                    ' RETORNA_DADOS adds these same rejected workers back as new original
                    ' submissions. IniValid is left unset here, unlike on the pending events.
                    If registroRet.idTipoRetorno = TipoRetorno.REJEITADOS Then
                        Dim evento = New Evento()
                        evento.Nome = "S2298"
                        evento.Descricao = "Reintegração/Outros Provimentos"
                        evento.Grupo = (New Utils()).GetGrupo(evento.Nome)
                        evento.Schema = "http://www.esocial.gov.br/schema/evt/evtReintegr/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                        evento.XSD = Utils.eventoXml(evento.Nome)
                        evento.Protocolo = registroRet.Protocolo
                        evento.XmlRetorno = registroRet.mensagemProcessamento
                        evento.IDOperacao = registroRet.IDOperacao
                        evento.SituacaoEnvio = "Rejeitado"
                        evento.idTipoRetorno = TipoRetorno.REJEITADOS
                        evento.NumeroRecibo = registroRet.numeroRecibo
                        evento.Observacao = reg.IDTrabalhador & " - " & reg.Cpf & " - " & reg.nmTrab
                        evento.Id = registroRet.IdESocial
                        eventos.Add(evento)
                    ElseIf registroRet.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                        Dim evento = New Evento()
                        evento.Nome = "S2298"
                        evento.Descricao = "Reintegração/Outros Provimentos"
                        evento.Grupo = (New Utils()).GetGrupo(evento.Nome)
                        evento.Schema = "http://www.esocial.gov.br/schema/evt/evtReintegr/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                        evento.XSD = Utils.eventoXml(evento.Nome)
                        evento.Protocolo = registroRet.Protocolo
                        evento.XmlRetorno = registroRet.mensagemProcessamento
                        evento.IDOperacao = registroRet.IDOperacao
                        evento.SituacaoEnvio = "Aguardando Processamento"
                        evento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                        evento.NumeroRecibo = registroRet.numeroRecibo
                        evento.Observacao = reg.IDTrabalhador & " - " & reg.Cpf & " - " & reg.nmTrab
                        ' Id carries the stored IdESocial, the key that UpdateEventoProcessado and
                        ' the receipt branch of RETORNA_DADOS match rows by.
                        evento.Id = registroRet.IdESocial
                        eventos.Add(evento)
                    End If
                End If
            Next

            Return eventos
        Catch ex As Exception
            MsgBox(ex.ToString())
            ' On failure an empty list is returned rather than Nothing, unlike the loaders above.
            Dim eventos = New List(Of Evento)()
            Return eventos
        End Try
    End Function

    ''' <summary>
    ''' Produces the S2298Mapping records to send. Without listaNumeroRecibo it returns originals
    ''' for the workers that mostraGridS2298 lists as pending or rejected. With that list it returns
    ''' retifications for the selected stored events, each carrying the receipt it corrects. Both
    ''' branches reload ListESocial and ListFolha on every call and take the reintegration data from
    ''' the payroll rows. A Nothing from either loader throws here, and the method shows the error
    ''' and returns Nothing.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2298Mapping)
        Try
            Dim listFinal = New List(Of S2298Mapping)()

            Dim listESocial = (New S2298Business()).ListESocial() 'buscando os dados do e-Social

            Dim listFolha = (New S2298Business()).ListFolha() 'buscando os dados da folha
            ' Without receipts this builds original submissions (indRetif 1) for three kinds of
            ' worker: those never sent, those passing the resend check, and those whose latest row
            ' has idTipoRetorno 2. The rules mirror mostraGridS2298.
            If IsNothing(listaNumeroRecibo) Then
                If listESocial.Count = 0 Then
                    For Each reg In listFolha
                        Dim item = New S2298Mapping()
                        item.indRetif = 1
                        item.tpAmb = [Shared].TipoAmbiente
                        item.procEmi = 1
                        item.verProc = [Shared].VersaoAplicativoEsocial
                        item.versaoEsocial = [Shared].VersaoEsocial
                        item.IDTrabalhador = reg.IDTrabalhador
                        item.IDOperacao = OperacaoEvento.INCLUSAO
                        item.Usuario = [Shared].UsuarioBanco
                        item.Maquina = Environment.MachineName
                        item.tpInsc = 1
                        ' nrInsc keeps the first eight characters of the employer CNPJ; for
                        ' example, 12345678000190 gives 12345678.
                        item.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                        item.Cpf = reg.Cpf
                        item.nmTrab = reg.nmTrab
                        item.matricula = reg.matricula
                        item.tpReint = reg.tpReint
                        item.nrProcJud = reg.nrProcJud
                        item.nrLeiAnistia = reg.nrLeiAnistia
                        item.dtEfetRetorno = reg.dtEfetRetorno
                        item.dtEfeito = reg.dtEfeito
                        listFinal.Add(item)
                    Next
                Else
                    For Each reg In listFolha
                        Dim count = (From _regEsocial In listESocial
                            Where _regEsocial.IDTrabalhador = reg.IDTrabalhador).Count()

                        If count = 0 Then
                            Dim item = New S2298Mapping()
                            item.indRetif = 1
                            item.tpAmb = [Shared].TipoAmbiente
                            item.procEmi = 1
                            item.verProc = [Shared].VersaoAplicativoEsocial
                            item.versaoEsocial = [Shared].VersaoEsocial
                            item.IDTrabalhador = reg.IDTrabalhador
                            item.IDOperacao = OperacaoEvento.INCLUSAO
                            item.Usuario = [Shared].UsuarioBanco
                            item.Maquina = Environment.MachineName
                            item.tpInsc = 1
                            item.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                            item.Cpf = reg.Cpf
                            item.nmTrab = reg.nmTrab
                            item.matricula = reg.matricula
                            item.tpReint = reg.tpReint
                            item.nrProcJud = reg.nrProcJud
                            item.nrLeiAnistia = reg.nrLeiAnistia
                            item.dtEfetRetorno = reg.dtEfetRetorno
                            item.dtEfeito = reg.dtEfeito
                            listFinal.Add(item)
                        Else
                            Dim ultimoEstadoEsocial = (New S2298Business()).BuscaUltimoEstadoEsocial(reg)
                            Dim regEsocial = (From _regEsocial In listESocial
                                              Where _regEsocial.IDTrabalhador = reg.IDTrabalhador).SingleOrDefault()
                            ' These conditions are mutually exclusive with the idTipoRetorno 2
                            ' branch below, so no worker is added twice.
                            Dim bGeraAlteracao = (ultimoEstadoEsocial = 1 AndAlso (regEsocial.idTipoRetorno = TipoRetorno.SUCESSO) AndAlso regEsocial.excluido)

                            If bGeraAlteracao Then
                                Dim item = New S2298Mapping()
                                item.indRetif = 1
                                item.tpAmb = [Shared].TipoAmbiente
                                item.procEmi = 1
                                item.verProc = [Shared].VersaoAplicativoEsocial
                                item.versaoEsocial = [Shared].VersaoEsocial
                                item.IDTrabalhador = reg.IDTrabalhador
                                item.IDOperacao = OperacaoEvento.INCLUSAO
                                item.Usuario = [Shared].UsuarioBanco
                                item.Maquina = Environment.MachineName
                                item.tpInsc = 1
                                item.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                                item.Cpf = reg.Cpf
                                item.nmTrab = reg.nmTrab
                                item.matricula = reg.matricula
                                item.tpReint = reg.tpReint
                                item.nrProcJud = reg.nrProcJud
                                item.nrLeiAnistia = reg.nrLeiAnistia
                                item.dtEfetRetorno = reg.dtEfetRetorno
                                item.dtEfeito = reg.dtEfeito
                                listFinal.Add(item)
                            End If
                        End If
                    Next
                End If

                ' Rejected workers are appended after the first pass, so in listFinal they follow
                ' all new and resend items instead of sitting in payroll order.
                For Each reg In listFolha
                    Dim regEsocial = (From _regEsocial In listESocial
                                      Where _regEsocial.IDTrabalhador = reg.IDTrabalhador).SingleOrDefault()

                    If Not IsNothing(regEsocial) Then

                        If regEsocial.idTipoRetorno = TipoRetorno.REJEITADOS Then
                            Dim item = New S2298Mapping()
                            item.indRetif = 1
                            item.tpAmb = [Shared].TipoAmbiente
                            item.procEmi = 1
                            item.verProc = [Shared].VersaoAplicativoEsocial
                            item.versaoEsocial = [Shared].VersaoEsocial
                            item.IDTrabalhador = reg.IDTrabalhador
                            item.IDOperacao = OperacaoEvento.INCLUSAO
                            item.Usuario = [Shared].UsuarioBanco
                            item.Maquina = Environment.MachineName
                            item.tpInsc = 1
                            item.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                            item.Cpf = reg.Cpf
                            item.nmTrab = reg.nmTrab
                            item.matricula = reg.matricula
                            item.tpReint = reg.tpReint
                            item.nrProcJud = reg.nrProcJud
                            item.nrLeiAnistia = reg.nrLeiAnistia
                            item.dtEfetRetorno = reg.dtEfetRetorno
                            item.dtEfeito = reg.dtEfeito
                            listFinal.Add(item)
                        End If
                    End If
                Next
            Else
                ' Each entry names a stored event by IdESocial, which must be present in
                ' listESocial, that is, be the worker's latest row. If it is not, and listFolha
                ' has rows, reading IDTrabalhador on Nothing throws and the method returns
                ' Nothing.
                For Each regNumeroRecibo In listaNumeroRecibo
                    Dim regESocial = (From _regEsocial In listESocial
                                      Where _regEsocial.IdESocial = regNumeroRecibo.IdESocial).SingleOrDefault()
                    Dim regFolha = (From _regFolha In listFolha
                                    Where _regFolha.IDTrabalhador = regESocial.IDTrabalhador).SingleOrDefault()

                    ' Entries whose worker is no longer in this period's payroll query are skipped
                    ' without a message.
                    If Not IsNothing(regFolha) Then
                        Dim item = New S2298Mapping()
                        ' indRetif 2 with nrRecibo taken from the stored row's numeroRecibo marks
                        ' a correction of the submission with that receipt. The reintegration
                        ' fields are reloaded from the payroll row, not copied from the stored
                        ' one.
                        item.indRetif = 2
                        item.nrRecibo = regESocial.numeroRecibo
                        item.tpAmb = [Shared].TipoAmbiente
                        item.procEmi = 1
                        item.verProc = [Shared].VersaoAplicativoEsocial
                        item.versaoEsocial = [Shared].VersaoEsocial
                        item.IDTrabalhador = regFolha.IDTrabalhador
                        item.IDOperacao = OperacaoEvento.INCLUSAO
                        item.Usuario = [Shared].UsuarioBanco
                        item.Maquina = Environment.MachineName
                        item.tpInsc = 1
                        item.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                        item.Cpf = regFolha.Cpf
                        item.nmTrab = regFolha.nmTrab
                        item.matricula = regFolha.matricula
                        item.tpReint = regFolha.tpReint
                        item.nrProcJud = regFolha.nrProcJud
                        item.nrLeiAnistia = regFolha.nrLeiAnistia
                        item.dtEfetRetorno = regFolha.dtEfetRetorno
                        item.dtEfeito = regFolha.dtEfeito
                        listFinal.Add(item)
                    End If
                Next
            End If

            Return listFinal
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the protocol onto the logXml row whose id equals the idESocial of s2298, not onto
    ''' S2298 itself. Returns True when a row changed; False means none matched or an exception was
    ''' shown.
    ''' </summary>
    Public Function UpdateEventoAceito(s2298 As S2298Mapping) As Boolean
        Try
            Using bancoESocial = New Connection().bancoESocial
                Dim ret = bancoESocial.Execute("UPDATE logXml SET protocolo = @protocolo WHERE  id = @idESocial", s2298) <> 0
                Return ret
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Like ListESocial, but it filters to idTipoRetorno 1 and excluido not 1 before taking the
    ''' newest row per worker. A worker whose newest row has another status can therefore appear
    ''' with an older qualifying row. Rows with NULL excluido are also left out, since NULL &lt;&gt;
    ''' 1 is not true in SQL, and results are ordered by dataHora.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S2298Mapping)
        Try
            Using bancoESocial = New Connection().bancoESocial
                Dim ret = bancoESocial.Query(Of S2298Mapping)("SELECT S2298.* FROM S2298 INNER JOIN( SELECT S2298.IDTrabalhador, MAX ( datahora) AS datahora FROM S2298 WHERE tpAmb = " & [Shared].TipoAmbiente & " and idTipoRetorno = 1 AND excluido <> 1 GROUP BY IDTrabalhador ) AS tb1 ON S2298.IDTrabalhador = tb1.IDTrabalhador AND S2298.dataHora = tb1.datahora  " & "ORDER BY S2298.dataHora").ToList()

                Return ret
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns 1 or 0 for one payroll worker. It compares the worker's dates with that worker's
    ''' newest S2299 and S2298 rows having IDTipoRetorno 1 in the current environment. The result is
    ''' 1 only when both date tests below hold; every other path gives 0, including any exception,
    ''' which is not shown. mostraGridS2298 and RETORNA_DADOS require 1 before queuing a new
    ''' submission for a worker who already has rows.
    ''' </summary>
    Public Function BuscaUltimoEstadoEsocial(regSocial As S2298Mapping) As Integer
        Try
            Using bancoESocial = New Connection().bancoESocial
                ' IDTrabalhador and TipoAmbiente are concatenated into both queries. If either
                ' table has no qualifying row, the query returns Nothing, the member access in the
                ' test throws, and the result is 0. If two rows share the newest dataHora,
                ' SingleOrDefault throws, with the same result.
                Dim sql = "SELECT S2299.* " & "FROM S2299 " & "INNER JOIN( SELECT S2299.IDTrabalhador, MAX( datahora) AS datahora " & "FROM S2299 " & "WHERE tpAmb = " & [Shared].TipoAmbiente & " and IDTrabalhador = " & regSocial.IDTrabalhador & " and IDTipoRetorno = 1 " & "GROUP BY IDTrabalhador " & ") AS tb1 ON S2299.IDTrabalhador = tb1.IDTrabalhador AND S2299.dataHora = tb1.datahora"
                Dim ret1 = bancoESocial.Query(Of S2299Mapping)(sql).SingleOrDefault()
                Dim sql2 = "SELECT S2298.* FROM S2298 " & "INNER JOIN( SELECT S2298.IDTrabalhador, MAX( datahora) AS datahora FROM S2298 WHERE tpAmb = " & [Shared].TipoAmbiente & " and IDTrabalhador = " & regSocial.IDTrabalhador & " and IDTipoRetorno = 1 GROUP BY IDTrabalhador ) AS tb1 ON S2298.IDTrabalhador = tb1.IDTrabalhador AND S2298.dataHora = tb1.datahora"
                Dim ret2 = bancoESocial.Query(Of S2298Mapping)(sql2).SingleOrDefault()

                ' Each side holds when exactly one of its two DateToString results is null or
                ' empty. The first side pairs payroll dtEfetRetorno with S2299 dtDeslig; the
                ' second pairs payroll dtEfeito with S2298 dtEfeito. For example, a payroll date
                ' that is set with an empty stored date gives False = False, which holds, while
                ' both dates set gives False = True, which fails.
                If (String.IsNullOrEmpty(DateToString(regSocial.dtEfetRetorno)) = (Not String.IsNullOrEmpty(DateToString(ret1.dtDeslig)))) AndAlso (String.IsNullOrEmpty(DateToString(regSocial.dtEfeito)) = (Not String.IsNullOrEmpty(DateToString(ret2.dtEfeito)))) Then
                    Return 1
                Else
                    Dim bGeraAlteracao = (ret2.excluido = True)
                    bGeraAlteracao = If(DateToString(regSocial.dtEfetRetorno) <> DateToString(ret1.dtDeslig), bGeraAlteracao, False)

                    If bGeraAlteracao Then
                        Return 0
                    Else
                        Return 0
                    End If
                End If
            End Using
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Deletes every S2298 row with tpAmb 2, using the literal 2 rather than [Shared].TipoAmbiente.
    ''' Returns True only when at least one row was deleted, so an already empty set gives False,
    ''' the same value a shown exception gives.
    ''' </summary>
    Public Function LimpaBase() As Boolean
        Try
            Using bancoESocial = New Connection().bancoESocial
                Dim sql = "delete from S2298 where tpAmb = 2"
                Dim ret = bancoESocial.Execute(sql) <> 0

                Return ret
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return False
        End Try
    End Function
End Class
