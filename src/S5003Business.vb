Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports BraleLio.Classes
Imports BraleLio.Classes.CalculoFolha
Imports BraleLio.Classes.Folha
Imports DevExpress.Utils.Win
Imports Dapper
Imports BraleLio.Classes.Empresa
Imports BraleLio.Classes.ValeTransporte

''' <summary>
''' Reads, stores and compares eSocial FGTS-per-worker (S5003) returns. eSocial records live in
''' bancoESocial and payroll data (afpai09, Valores, Valores_13, Movimento) in banco. No query joins
''' the two databases; matching happens in memory. Most methods show the exception in a message box
''' and return Nothing, False or an empty list instead of throwing.
''' </summary>
Public Class S5003Business

    ''' <summary>
    ''' Returns one S5003Mapping filled with fixed sample values, with no database read. It nests 4
    ''' establishments, 4 lotações each and 4 workers each, giving 64 workers. Each worker has 4
    ''' bases of 4 suspended items with 4 processes each, so 64 processes per worker and 4096 in
    ''' all. Each worker also has 3 earlier periods of 2 bases with 3 items and 3 processes each.
    ''' Any error returns Nothing.
    ''' </summary>
    Public Function [Get]() As List(Of S5003Mapping)
        ' The Catch returns Nothing without showing any message box, so a failure here is silent.
        ' Insert and the query methods below show the exception first. A caller that indexes the
        ' result without testing it for Nothing will throw a NullReferenceException of its own.
        Try
            Using banco = New Connection().banco

                ' The returned list always holds exactly one header, dev. S5003.Add is called only
                ' once, after every nested loop has finished, so a caller that takes element 0
                ' gets the whole sample tree and a caller that counts headers always sees 1.
                Dim S5003 = New List(Of S5003Mapping)

                Dim dev As New S5003Mapping()
                dev.nrRecArqBase = "1.2.0000000000027270789"
                dev.perApur = "2018-01"
                dev.tpInsc = 1
                dev.indApuracao = 1
                dev.nrInsc = "65268755000117"
                dev.Cpf = "08873306063"
                dev.dtVenc = "2020-01-01"
                dev.tpInsc = 1
                dev.nrInsc = "03855336083"
                Dim listaIdeEstabLot = New List(Of S5003IdeEstab)

                ' None of the loop counters in this method (i, j, k, l, n, o, m, p, q and r) is
                ' read inside its loop body, so every sibling is built from the same literals.
                ' Only the bounds matter: 0 To 3 yields four siblings, 0 To 2 yields three and 0
                ' To 1 yields two, which gives the totals stated in the summary.
                For i As Integer = 0 To 3
                    Dim ideEstabLot = New S5003IdeEstab
                    ideEstabLot.tpInsc = 1
                    ideEstabLot.nrInsc = "39724728030"


                    ' Each child list is created inside its parent's loop body, so every parent
                    ' owns a separate List object. Adding to one lotação's list later never shows
                    ' up under another establishment, even though the contents start out equal.
                    Dim listaIdeLotacao = New List(Of S5003IdeLotacao)


                    For j As Integer = 0 To 3
                        Dim ideLotacao = New S5003IdeLotacao
                        ideLotacao.codLotacao = "Teste cod"
                        ideLotacao.tpLotacao = "01"
                        ideLotacao.tpInsc = 2
                        ideLotacao.nrInsc = "89351030040"

                        Dim listaInfoTrabFGTS = New List(Of S5003InfoTrabFGTS)

                        ' Four workers per lotação, times four lotações per establishment, times
                        ' four establishments gives the 64 workers. Each worker is a fresh object,
                        ' so its base list and earlier-period list are not shared with the other
                        ' 63.
                        For k As Integer = 0 To 3
                            Dim infoTrabFgts = New S5003InfoTrabFGTS
                            infoTrabFgts.matricula = "matricula"
                            infoTrabFgts.codCateg = 101
                            infoTrabFgts.categOrig = 202
                            infoTrabFgts.tpRegTrab = 1
                            infoTrabFgts.remunSuc = "S"
                            infoTrabFgts.dtDeslig = "2021-01-08"
                            infoTrabFgts.mtvDeslig = "03"
                            infoTrabFgts.dtTerm = "2012-05-03"
                            infoTrabFgts.mtvDesligTSV = "06"
                            infoTrabFgts.tpInsc = 1
                            infoTrabFgts.nrInsc = "47745846000114"

                            infoTrabFgts.matricAnt = "987"

                            infoTrabFgts.dtAdm = "2020-05-05"
                            Dim listaBasePerApur = New List(Of S5003BasePerApur)
                            ' Each of the four current-period bases gets its own four suspended
                            ' items. The item list is assigned to basePerApur only after its inner
                            ' loop ends, so the base is complete by the time it joins
                            ' listaBasePerApur.
                            For l As Integer = 0 To 3
                                Dim basePerApur = New S5003BasePerApur
                                basePerApur.tpValor = 11
                                basePerApur.indIncid = 1
                                basePerApur.remFGTS = "56,25"
                                basePerApur.dpsFGTS = 1
                                Dim listaDetRubrSusp = New List(Of S5003DetRubrSusp)
                                For n As Integer = 0 To 3
                                    Dim detRubrSuspF = New S5003DetRubrSusp
                                    detRubrSuspF.codRubr = "457895"
                                    detRubrSuspF.ideTabRubr = "87654321"
                                    detRubrSuspF.vrRubr = "156,36"
                                    Dim listaIdeProcessoFGTS = New List(Of S5003IdeProcessoFGTS)

                                    ' Four processes per suspended item, times four items per base
                                    ' and four bases per worker, gives the 64 processes per
                                    ' worker. Every process carries the same nrProc text, so
                                    ' repeated process numbers are normal in this sample and must
                                    ' not be treated as a uniqueness key.
                                    For o As Integer = 0 To 3
                                        Dim ideProcessoFGTS = New S5003IdeProcessoFGTS()
                                        ideProcessoFGTS.nrProc = "46546465456468381396"
                                        listaIdeProcessoFGTS.Add(ideProcessoFGTS)
                                    Next
                                    detRubrSuspF.listaIdeProcessoFGTS = listaIdeProcessoFGTS
                                    listaDetRubrSusp.Add(detRubrSuspF)
                                Next

                                basePerApur.listaDetRubrSusp = listaDetRubrSusp
                                listaBasePerApur.Add(basePerApur)

                            Next
                            ' The earlier-period block is built after the current-period bases,
                            ' but the two lists are assigned in the opposite order further down.
                            ' Both are set on infoTrabFgts before the worker joins its list, so
                            ' the order of those two assignments has no effect.
                            Dim listaInfoBasePerAntE = New List(Of S5003InfoBasePerAntE)
                            For m As Integer = 0 To 2
                                Dim infoBasePerAntE = New S5003InfoBasePerAntE
                                infoBasePerAntE.perRef = "2020-05"


                                Dim listaBasePerAntE = New List(Of S5003BasePerAntE)
                                ' Each earlier period has two bases, each with three suspended
                                ' items of three processes. That gives 18 processes per period and
                                ' 54 per worker, added to the 64 current-period processes.
                                For p As Integer = 0 To 1
                                    Dim basePerAntE = New S5003BasePerAntE()
                                    basePerAntE.tpValorE = 13
                                    basePerAntE.indIncidE = 1
                                    basePerAntE.remFGTSE = "56,36"
                                    basePerAntE.dpsFGTSE = "69,69"

                                    Dim listaDetRubrSuspAnt = New List(Of S5003DetRubrSuspAnt)
                                    For q As Integer = 0 To 2
                                        Dim detRubrSuspAnt = New S5003DetRubrSuspAnt()
                                        detRubrSuspAnt.codRubr = "asdfa11"
                                        detRubrSuspAnt.ideTabRubr = "1f1fd2f1"
                                        detRubrSuspAnt.vrRubr = "58,36"
                                        Dim listaIdeProcessoFGTSAnt = New List(Of S5003IdeProcessoFGTSAnt)

                                        For r = 0 To 2
                                            Dim ideProcessoFGTSAnt = New S5003IdeProcessoFGTSAnt()
                                            ideProcessoFGTSAnt.nrProc = "12313121331221334699"
                                            listaIdeProcessoFGTSAnt.Add(ideProcessoFGTSAnt)
                                        Next
                                        detRubrSuspAnt.listaIdeProcessoFGTS = listaIdeProcessoFGTSAnt
                                        listaDetRubrSuspAnt.Add(detRubrSuspAnt)

                                    Next

                                    basePerAntE.listaDetRubrSusp = listaDetRubrSuspAnt
                                    listaBasePerAntE.Add(basePerAntE)
                                Next

                                infoBasePerAntE.listaBasePerAntE = listaBasePerAntE

                                listaInfoBasePerAntE.Add(infoBasePerAntE)
                            Next

                            infoTrabFgts.listaInfoBasePerAntE = listaInfoBasePerAntE
                            infoTrabFgts.listaBasePerApur = listaBasePerApur
                            listaInfoTrabFGTS.Add(infoTrabFgts)
                        Next
                        ideLotacao.listaInfoTrabFGTS = listaInfoTrabFGTS
                        listaIdeLotacao.Add(ideLotacao)
                    Next
                    ideEstabLot.listaIdeLotacao = listaIdeLotacao
                    listaIdeEstabLot.Add(ideEstabLot)
                Next


                ' The establishment tree is attached to the header only after every level has been
                ' filled. Insert walks listaIdeEstabLot down to the suspended items, so this
                ' sample reaches each of Insert's INSERT statements.
                dev.listaIdeEstabLot = listaIdeEstabLot
                S5003.Add(dev)

                Return S5003

            End Using

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Insert writes the header first and then walks listaIdeEstabLot depth first: each
    ''' establishment, then its lotações, each lotação's workers, each worker's bases and each
    ''' base's suspended items. Every statement shares one transaction, so the caller gets one of
    ''' two outcomes. Either every row is written and the result is True, or, after the message box,
    ''' the result is False and nothing is kept.
    ''' </summary>
    Public Function Insert(s5003 As S5003Mapping) As Boolean
        Dim sSQL = ""
        Try

            Using banco = New Connection().bancoESocial
                ' BeginTransaction needs an open connection. Dapper would open a closed connection
                ' for a single Execute and close it afterwards, and that cannot carry a
                ' transaction across calls. The connection is therefore opened here once, and the
                ' State test avoids calling Open on a connection that is already open.
                If banco.State = ConnectionState.Closed Then banco.Open()
                ' If any statement throws, control leaves this Using without reaching Commit.
                ' Disposing the SqlTransaction then rolls it back, so no header is left without
                ' its children and no child row is left without its header.
                Using tran = banco.BeginTransaction()
                ' excluido is written as a literal 0, so new rows pass the excluido <> 1 filter of
                ' ListESocial and the excluido = 0 filter of the report.
                sSQL = "INSERT INTO S5003( idESocial, protocolo, retornoProcessamento, mensagemProcessamento, dataHora, usuario, maquina, IDTipoRetorno, IDOperacao, numeroRecibo, nrRecArqBase, indApuracao, perApur, cpf, dtVenc, nome, IDEvento, IDEsocialEvento, tpAmb, versaoEsocial, excluido, verProc)" &
                           " VALUES ( @idESocial, @protocolo, @retornoProcessamento, @mensagemProcessamento, @dataHora, @usuario, @maquina, @IDTipoRetorno, @IDOperacao, @numeroRecibo, @nrRecArqBase, @indApuracao, @perApur, @cpf, @dtVenc, @nome,  @IDEvento, @IDEsocialEvento, @tpAmb, @versaoEsocial, 0, @verProc)"
                ' Affected-row counts are captured but never change the result. True means only
                ' that no statement raised an exception.
                Dim i As Boolean = banco.Execute(sSQL, s5003, tran) <> 0

                ' A list that is Nothing skips that whole branch, and an empty list writes nothing
                ' beneath it. Children are written only after their parent.
                If Not IsNothing(s5003.listaIdeEstabLot) Then
                    For Each ideEstabLot In s5003.listaIdeEstabLot
                        ' ideEstab_id and infoFgts_id hold the ReadXml counters copied in
                        ' FiltraDados. Those counters restart for each parsed document, so they
                        ' identify a parent only within one idESocial. Every join on them must
                        ' also match idESocial.
                        Dim sSQL1 = "INSERT INTO S5003IdeEstab( idESocial, tpInsc, nrInsc, ideEstab_id, infoFgts_id)" &
                                " VALUES ( @idESocial, @tpInsc, @nrInsc, @ideEstab_id, @infoFgts_id);"
                        ' Every Execute passes tran. SqlClient rejects a command issued on a
                        ' connection with a pending local transaction unless the command is
                        ' enlisted in that transaction. Leaving out the argument on any one
                        ' statement would throw and roll back everything written before it.
                        banco.Execute(sSQL1, ideEstabLot, tran)

                        If Not IsNothing(ideEstabLot.listaIdeLotacao) Then

                            For Each ideLotacao In ideEstabLot.listaIdeLotacao
                                Dim sql2 = "INSERT INTO S5003IdeLotacao( idESocial, codLotacao, tpLotacao, ideEstab_id, ideLotacao_id, tpInsc, nrInsc)" &
                                " VALUES ( @idESocial, @codLotacao, @tpLotacao, @ideEstab_id, @ideLotacao_id, @tpInsc, @nrInsc);"
                                ' Each lotação row stores its own ideLotacao_id counter and the
                                ' ideEstab_id of its establishment. ValoresEsocial and
                                ' ListaRelatorioConferencia pair the two tables on ideEstab_id
                                ' together with idESocial, so both columns must be written for a
                                ' lotação to appear under its establishment.
                                banco.Execute(sql2, ideLotacao, tran)

                                If Not IsNothing(ideLotacao.listaInfoTrabFGTS) Then

                                    For Each infoTrabFGTS In ideLotacao.listaInfoTrabFGTS
                                        Dim sSqlInfo = "INSERT INTO S5003InfoTrabFGTS( idesocial, matricula, codCateg, categOrig, tpRegTrab, remunSuc, dtDeslig, mtvDeslig, dtTerm, mtvDesligTSV, tpInsc, nrInsc, matricAnt, dtAdm, nrProcJud, infoTrabFGTS_id, ideLotacao_id)" &
                                " VALUES ( @idesocial, @matricula, @codCateg, @categOrig, @tpRegTrab, @remunSuc, @dtDeslig, @mtvDeslig, @dtTerm, @mtvDesligTSV, @tpInsc, @nrInsc, @matricAnt, @dtAdm, @nrProcJud, @infoTrabFGTS_id, @ideLotacao_id ) ; "
                                        ' Each worker row stores ideLotacao_id, the link to its
                                        ' lotação. It also stores infoTrabFGTS_id, which the
                                        ' report joins compare with
                                        ' S5003BasePerApur.infoBaseFgts_id. If either counter is
                                        ' empty, the worker drops out of the INNER JOIN report and
                                        ' of that level of the LEFT JOIN grid.
                                        banco.Execute(sSqlInfo, infoTrabFGTS, tran)

                                        If Not IsNothing(infoTrabFGTS.listaBasePerApur) Then

                                            For Each basePerApur In infoTrabFGTS.listaBasePerApur

                                                ' The link column is infoBaseFgts_id. FiltraDados puts
                                                ' the infoTrabFGTS_id of the worker that held this
                                                ' basePerApur in it, which the report joins compare.
                                                Dim sSqlPer = "INSERT INTO S5003BasePerApur( idesocial, tpValor, indIncid, remFGTS, dpsFGTS, infoBaseFgts_id)" &
                                " VALUES ( @idesocial, @tpValor, @indIncid, @remFGTS, @dpsFGTS, @infoBaseFgts_id );"
                                                ' All bases of one worker share the same
                                                ' infoBaseFgts_id value, so the link column cannot
                                                ' tell them apart; they differ only in tpValor,
                                                ' indIncid and the amounts. Example: a worker with a
                                                ' tpValor 11 base and a tpValor 12 base yields two
                                                ' rows with equal infoBaseFgts_id, and both join to
                                                ' that worker.
                                                banco.Execute(sSqlPer, basePerApur, tran)

                                                If Not IsNothing(basePerApur.listaDetRubrSusp) Then

                                                    For Each detRubrSusp In basePerApur.listaDetRubrSusp
                                                        Dim sSqlDetalhe = "INSERT INTO S5003DetRubrSusp( idEsocial, codRubr, ideTabRubr, vrRubr, detRubrSusp_id, basePerApur_Id )" &
                                " VALUES ( @idEsocial, @codRubr, @ideTabRubr, @vrRubr, @detRubrSusp_id, @basePerApur_Id);"
                                                        ' Each suspended item keeps detRubrSusp_id and
                                                        ' basePerApur_Id, and both are ReadXml counters. The
                                                        ' S5003BasePerApur row it belongs to stores neither
                                                        ' of them, only the worker counter in
                                                        ' infoBaseFgts_id.
                                                        banco.Execute(sSqlDetalhe, detRubrSusp, tran)
                                                    Next
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next

                End If
                ' Commit runs only after every level has been written, so the rows of this return
                ' become permanent together. The Return True that follows is reached only when
                ' Commit itself did not throw.
                tran.Commit()
                Return True
                End Using
            End Using
        Catch ex As Exception
            ' ex.ToString includes the exception type, the message and the stack trace, so the box
            ' shows the SQL error as SqlClient raised it. By the time the Catch runs, the
            ' transaction and the connection have already been disposed by the Using blocks, so
            ' the rollback has already happened.
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Records the processing outcome for one IdESocial. Only a successful outcome writes
    ''' numeroRecibo; otherwise the stored receipt is left as it was. The method returns True even
    ''' when no row matched, since the count is not examined, and False only when the update throws.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean

        Try
            ' Dapper opens the closed connection for the single UPDATE and closes it again
            ' afterwards. That is why there is no explicit Open and no transaction here, unlike
            ' Insert.
            Using banco = New Connection().bancoESocial

                Dim i As Integer
                If retornoProcessamento = True Then
                    ' The WHERE clause matches on IdESocial alone, so every S5003 row carrying
                    ' that id receives the same outcome. If a return was inserted twice, both
                    ' copies are updated together and stay indistinguishable by status.
                    i = banco.Execute("UPDATE S5003 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial",
                    New With {
                        .retornoProcessamento = retornoProcessamento,
                        .mensagemProcessamento = mensagemProcessamento,
                        .idTipoRetorno = idTipoRetorno,
                        .numeroRecibo = numeroRecibo,
                        .IdESocial = IdESocial
                        })
                    Return True
                Else
                    i = banco.Execute("UPDATE S5003 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial",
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
            ' This is the only method in the class that shows the exception with
            ' MsgBoxStyle.Critical; every other method uses the default style.
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' ListESocial loads header rows only, from S5003, for the configured environment. No child
    ''' table is read, so this query does not fill listaIdeEstabLot. The list has the shape that
    ''' mostraGridS5003 accepts as input.
    ''' </summary>
    Public Function ListESocial() As List(Of S5003Mapping)
        Try
            Using banco = New Connection().bancoESocial
                Dim query As String

                ' TipoAmbiente is spliced into the SQL text. & "" turns Nothing into an empty
                ' string, which leaves "tpAmb = " with no value; the query then fails and the
                ' method returns Nothing after the message. Rows whose excluido is NULL are
                ' dropped along with those set to 1, because NULL <> 1 is not true in SQL.
                query = "Select * from S5003 where excluido <> 1 and tpAmb = " & If([Shared].TipoAmbiente & "", "")

                ' Dapper maps each result column to the S5003Mapping property with the same name,
                ' ignoring case, and columns with no matching property are dropped. ToList buffers
                ' every row, so the connection is released before the caller uses the list.
                Return banco.Query(Of S5003Mapping)(query).ToList()

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The result is always an empty list unless creating the connection throws. In that case the
    ''' message box appears and Nothing is returned. No query runs in either case.
    ''' </summary>
    Public Function ListFolha() As List(Of S5003Mapping)
        Try
            Using banco = New Connection().banco

                Return New List(Of S5003Mapping)

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Produces one grid row per record whose idTipoRetorno is 1, 2 or 3; any other value is left
    ''' out. Example: five records with returns 1, 1, 2, 4 and 3 give four rows. The three branches
    ''' differ only in SituacaoEnvio and idTipoRetorno.
    ''' </summary>
    Public Function mostraGridS5003(listESocial As List(Of S5003Mapping)) As List(Of Evento)

        Try
            Dim listaRetorno = New List(Of Evento)

            ' If listESocial is Nothing, this For Each throws a NullReferenceException. The Catch
            ' turns it into the message box and an empty list, so the grid shows no rows rather
            ' than failing.
            For Each s5003 In listESocial

                ' The three If blocks are separate statements rather than ElseIf. Because
                ' idTipoRetorno holds a single value, at most one block adds an Evento per record,
                ' and a record matching none adds nothing.
                If s5003.idTipoRetorno = TipoRetorno.SUCESSO Then

                    Dim evento = New Evento()
                    evento.Nome = "S5003"
                    evento.Descricao = "Informações do FGTS por Trabalhador"
                    evento.IniValid = ""
                    ' A new Utils instance is created for each row that passes a filter, because
                    ' GetGrupo is called on an instance. RetornaVersaoXSD and eventoXml below are
                    ' called on the type itself.
                    evento.Grupo = New Utils().GetGrupo(evento.Nome)
                    ' The schema combines the fixed namespace base with the value
                    ' Utils.RetornaVersaoXSD returns for this event's XSD and the configured
                    ' VersaoEsocial. Changing VersaoEsocial changes it for every row.
                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtBasesFGTS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                    evento.XSD = Utils.eventoXml(evento.Nome)
                    evento.Protocolo = s5003.Protocolo
                    evento.XmlRetorno = ""
                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                    evento.SituacaoEnvio = "Enviado com Sucesso"
                    evento.idTipoRetorno = TipoRetorno.SUCESSO
                    ' The grid leaves the receipt number empty even for records that have one
                    ' stored.
                    evento.NumeroRecibo = ""
                    ' & treats Nothing as an empty string, so a worker without a name shows "Nome:
                    ' - CPF: " followed by the CPF.
                    evento.Observacao = "Nome: " & s5003.nome & " - CPF: " & s5003.Cpf
                    ' Id carries the IdESocial of the stored return. UpdateEventoProcessado,
                    ' ContarEvento and ComparaFolhaEsocial all take this same key as their id
                    ' argument, so a selected grid row can be passed to them directly.
                    evento.Id = s5003.IdESocial
                    listaRetorno.Add(evento)

                End If
                ''Rejeição
                If s5003.idTipoRetorno = TipoRetorno.REJEITADOS Then

                    Dim evento = New Evento()
                    evento.Nome = "S5003"
                    evento.Descricao = "Informações do FGTS por Trabalhador"
                    evento.IniValid = ""
                    evento.Grupo = New Utils().GetGrupo(evento.Nome)
                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtBasesFGTS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                    evento.XSD = Utils.eventoXml(evento.Nome)
                    evento.Protocolo = s5003.Protocolo
                    evento.XmlRetorno = ""
                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                    evento.SituacaoEnvio = "Rejeitado"
                    evento.idTipoRetorno = TipoRetorno.REJEITADOS
                    evento.NumeroRecibo = ""
                    evento.Observacao = "Nome: " & s5003.nome & " - CPF: " & s5003.Cpf
                    evento.Id = s5003.IdESocial
                    listaRetorno.Add(evento)

                End If

                ''Erro aguardando envio
                If s5003.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then

                    Dim evento = New Evento()
                    evento.Nome = "S5003"
                    evento.Descricao = "Informações do FGTS por Trabalhador"
                    evento.IniValid = ""
                    evento.Grupo = New Utils().GetGrupo(evento.Nome)
                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtBasesFGTS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                    evento.XSD = Utils.eventoXml(evento.Nome)
                    evento.Protocolo = s5003.Protocolo
                    evento.XmlRetorno = ""
                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                    evento.SituacaoEnvio = "Aguardando Envio"
                    evento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                    evento.NumeroRecibo = ""
                    evento.Observacao = "Nome: " & s5003.nome & " - CPF: " & s5003.Cpf
                    evento.Id = s5003.IdESocial
                    listaRetorno.Add(evento)

                End If

            Next

            ' Rows come out in the order of listESocial. For a list from ListESocial that is
            ' whatever order the server returned, because that query has no ORDER BY.
            Return listaRetorno
        Catch ex As Exception
            ' On error the method returns an empty list, not Nothing, after the message.
            MsgBox(ex.ToString)
            Dim listaRetorno = New List(Of Evento)

            Return listaRetorno
        End Try

    End Function
    ''' <summary>
    ''' Turns the XML of an eSocial return (log.xml_retorno) into the nested S5003Mapping. Audit
    ''' fields are filled from the log and the session. Any failure, including malformed XML, shows
    ''' the exception and returns Nothing.
    ''' </summary>
    Public Function FiltraDados(log As LogXml, evento As Evento) As S5003Mapping

        Dim S5003 = New S5003Mapping()
        Try

            ' ReadXml infers one DataTable per element that has children or repeats, and ties each
            ' child row to its parent through a generated integer column named after the parent
            ' plus "_Id". For example, ideEstab rows carry infoFGTS_Id. Every match below compares
            ' those generated values, so the nesting rebuilt here depends on ReadXml inference and
            ' not on any value in the message.
            Dim doc = XDocument.Parse(log.xml_retorno)
            Dim xdoc = New XmlDocument
            Dim Ds = New DataSet
            Ds.ReadXml(doc.CreateReader)

            ' These audit values are set first. IdESocial is replaced from the XML below, and Cpf
            ' may be replaced as well.
            S5003.IdESocial = log.id
            ' versaoEsocial, tpAmb and verProc come from the session values at parse time, not
            ' from the log. ListESocial, ListESocialSucesso and the report all filter on tpAmb, so
            ' a return parsed under a different environment setting stays invisible to them.
            S5003.versaoEsocial = [Shared].VersaoEsocial
            S5003.tpAmb = [Shared].TipoAmbiente
            S5003.Usuario = log.usuario
            S5003.Maquina = log.maquina
            S5003.dataHora = log.dataHora
            S5003.Protocolo = log.protocolo
            ' IDEsocialEvento and IDEvento come from the Evento passed in.
            ' BuscaIDEsocialReferenciaEvento later reads IDEvento back, and GerarGridDeConsulta
            ' compares it with "S3000" and "S2299" to decide whether payroll amounts are fetched
            ' and with which rescisao value.
            S5003.IDEsocialEvento = evento.Id
            S5003.excluido = False
            ' idTipoRetorno copies the return type from the log. mostraGridS5003 shows a stored
            ' record only when this value is one of its three known types, so any other value
            ' keeps the record out of the grid.
            S5003.idTipoRetorno = log.IDTipoRetorno
            S5003.IDEvento = evento.Nome
            S5003.IDOperacao = OperacaoEvento.INCLUSAO
            ' The CPF is first fetched from the event table named by evento.Nome, and the worker
            ' name is resolved from that CPF right away. The cpfTrab read further down replaces
            ' Cpf, and nome is looked up again with it.
            S5003.Cpf = BuscaCpf(S5003.IDEvento, S5003.IDEsocialEvento)
            S5003.nome = BuscaNomeTrabalhador(S5003.Cpf)
            S5003.verProc = [Shared].VersaoAplicativoEsocial

            ' Ds.Tables returns Nothing for an element absent from the document. These four header
            ' tables are iterated without a check, so a return lacking evtBasesFGTS, ideEvento,
            ' ideEmpregador or ideTrabalhador throws, shows the message box and yields Nothing.
            ' The deeper tables are checked and only produce empty lists.
            Dim dtEvtBasesFGTS As DataTable = Ds.Tables("evtBasesFGTS")
            For Each row As DataRow In dtEvtBasesFGTS.Rows

                ' With several rows the last one wins. The event's Id replaces log.id here, before
                ' any child object is built. Every child below copies this value as IdESocial, and
                ' Insert links child rows to the header through it.
                S5003.IdESocial = row("id").ToString()
            Next

            Dim dtIdeEvento As DataTable = Ds.Tables("ideEvento")
            For Each row As DataRow In dtIdeEvento.Rows
                S5003.nrRecArqBase = row("nrRecArqBase").ToString()
                ' numeroRecibo receives the same nrRecArqBase text, so the receipt column of S5003
                ' holds nrRecArqBase for these records.
                S5003.numeroRecibo = row("nrRecArqBase").ToString()
                S5003.indApuracao = row("indApuracao").ToString()
                ' perApur keeps the text exactly as it appears in the XML. ListESocialSucesso and
                ' ListaRelatorioConferencia compare it with the session period, such as "2020-03",
                ' or with the bare year, so a value in any other shape is never selected by them.
                S5003.perApur = row("perApur").ToString()
            Next
            Dim dtIdeEmpregador As DataTable = Ds.Tables("ideEmpregador")
            For Each row As DataRow In dtIdeEmpregador.Rows

                S5003.tpInsc = row("tpInsc").ToString()
                S5003.nrInsc = row("nrInsc").ToString()

            Next
            Dim dtIdeTrabalhador As DataTable = Ds.Tables("ideTrabalhador")
            For Each row As DataRow In dtIdeTrabalhador.Rows
                ' When ideTrabalhador has no row, this loop body never runs and Cpf keeps the
                ' value found through BuscaCpf. The nome lookup that follows then uses that
                ' earlier CPF.
                S5003.Cpf = row("cpfTrab").ToString()
            Next
            S5003.nome = BuscaNomeTrabalhador(S5003.Cpf)

            ' infoFGTS is optional here. When the return has no such element, the whole tree below
            ' is skipped and this method does not assign listaIdeEstabLot. Insert then writes only
            ' the header row for this return.
            Dim dtInfoFGTS As DataTable = Ds.Tables("infoFGTS")

            If Not IsNothing(dtInfoFGTS) Then
                ' For each infoFGTS row, a fresh establishment list is built and assigned to
                ' listaIdeEstabLot at the end of the iteration. With more than one infoFGTS row,
                ' only the last row's establishments, infoFGTS_id and dtVenc remain on the header.
                For Each dtInfoFGTSRow As DataRow In dtInfoFGTS.Rows

                    ' DataRow and Columns lookups ignore case when only one column has that name.
                    ' That is why "infoFGTS_id" here and "infoFgts_id" further down both reach the
                    ' generated infoFGTS_Id column.
                    If (dtInfoFGTSRow.Table.Columns.Contains("infoFGTS_id")) Then
                        If Not String.IsNullOrEmpty(dtInfoFGTSRow("infoFGTS_id")) Then
                            S5003.infoFGTS_id = dtInfoFGTSRow("infoFGTS_id").ToString()
                        Else
                            S5003.infoFGTS_id = Nothing
                        End If
                    End If
                    If (dtInfoFGTSRow.Table.Columns.Contains("dtVenc")) Then
                        If Not String.IsNullOrEmpty(dtInfoFGTSRow("dtVenc")) Then
                            ' CDate parses text by the machine culture, but the yyyy-MM-dd form of
                            ' an xs:date is read the same way in every culture.
                            S5003.dtVenc = CDate(dtInfoFGTSRow("dtVenc").ToString())
                        Else
                            S5003.dtVenc = Nothing
                        End If
                    End If

                    Dim listaIdeEstab = New List(Of S5003IdeEstab)
                    Dim dtIdeEstab As DataTable = Ds.Tables("ideEstab")
                    If Not IsNothing(dtIdeEstab) Then
                        For Each dtIdeEstabRow As DataRow In dtIdeEstab.Rows

                            ' ideEstab rows are kept only when their generated infoFGTS_Id equals
                            ' this infoFGTS row's value, which restores the XML parent and child
                            ' pairing.
                            If dtIdeEstabRow("infoFGTS_id").ToString() = dtInfoFGTSRow("infoFGTS_id").ToString() Then

                                Dim ideEstab = New S5003IdeEstab

                                ' Children copy the event Id set above; Insert relies on it to
                                ' keep every child row under the same idESocial as its header.
                                ideEstab.IdESocial = S5003.IdESocial
                                ' ideEstab_id is this establishment's own counter. The lotação
                                ' loop below compares against it, and Insert stores it so that the
                                ' database joins can rebuild the same pairing.
                                ideEstab.ideEstab_id = dtIdeEstabRow("ideEstab_id").ToString()
                                If (dtIdeEstabRow.Table.Columns.Contains("infoFgts_id")) Then
                                    ideEstab.infoFgts_id = dtIdeEstabRow("infoFgts_id").ToString()
                                End If
                                If (dtIdeEstabRow.Table.Columns.Contains("tpInsc")) Then
                                    If Not String.IsNullOrEmpty(dtIdeEstabRow("tpInsc").ToString()) Then
                                        ' CInt throws on non-numeric text, so one malformed code
                                        ' discards the whole record.
                                        ideEstab.tpInsc = CInt(dtIdeEstabRow("tpInsc").ToString())
                                    Else
                                        ideEstab.tpInsc = Nothing
                                    End If
                                End If
                                If (dtIdeEstabRow.Table.Columns.Contains("nrInsc")) Then
                                    If Not String.IsNullOrEmpty(dtIdeEstabRow("nrInsc").ToString()) Then
                                        ideEstab.nrInsc = dtIdeEstabRow("nrInsc").ToString()
                                    Else
                                        ideEstab.nrInsc = Nothing
                                    End If
                                End If

                                Dim listaIdeLotacao = New List(Of S5003IdeLotacao)


                                ' The whole ideLotacao table is scanned once per establishment and
                                ' filtered by ideEstab_id, so the work grows with the product of
                                ' the two counts. For example, four establishments and sixteen
                                ' lotações give 64 comparisons. The same scan-and-filter pattern
                                ' repeats at every deeper level.
                                Dim dtIdeLotacao As DataTable = Ds.Tables("ideLotacao")
                                If Not IsNothing(dtIdeLotacao) Then
                                    For Each dtIdeLotacaoRow As DataRow In dtIdeLotacao.Rows
                                        ' Lotações are paired to the current establishment through
                                        ' the generated ideEstab_Id.
                                        If dtIdeLotacaoRow("ideEstab_id").ToString() = dtIdeEstabRow("ideEstab_id").ToString() Then
                                            Dim ideLotacao = New S5003IdeLotacao

                                            ideLotacao.IdESocial = S5003.IdESocial
                                            ideLotacao.ideEstab_id = dtIdeLotacaoRow("ideEstab_id").ToString()
                                            ideLotacao.ideLotacao_id = dtIdeLotacaoRow("ideLotacao_id").ToString()
                                            If (dtIdeLotacaoRow.Table.Columns.Contains("codLotacao")) Then
                                                If Not String.IsNullOrEmpty(dtIdeLotacaoRow("codLotacao").ToString()) Then
                                                    ideLotacao.codLotacao = dtIdeLotacaoRow("codLotacao").ToString()
                                                Else
                                                    ideLotacao.codLotacao = Nothing
                                                End If
                                            End If
                                            If (dtIdeLotacaoRow.Table.Columns.Contains("tpLotacao")) Then
                                                If Not String.IsNullOrEmpty(dtIdeLotacaoRow("tpLotacao").ToString()) Then
                                                    ideLotacao.tpLotacao = dtIdeLotacaoRow("tpLotacao").ToString()
                                                Else
                                                    ideLotacao.tpLotacao = Nothing
                                                End If
                                            End If
                                            If (dtIdeLotacaoRow.Table.Columns.Contains("tpInsc")) Then
                                                If Not String.IsNullOrEmpty(dtIdeLotacaoRow("tpInsc").ToString()) Then
                                                    ideLotacao.tpInsc = CInt(dtIdeLotacaoRow("tpInsc"))
                                                Else
                                                    ideLotacao.tpInsc = Nothing
                                                End If
                                            End If
                                            If (dtIdeLotacaoRow.Table.Columns.Contains("nrInsc")) Then
                                                If Not String.IsNullOrEmpty(dtIdeLotacaoRow("nrInsc").ToString()) Then
                                                    ideLotacao.nrInsc = CStr(dtIdeLotacaoRow("nrInsc"))
                                                Else
                                                    ideLotacao.nrInsc = Nothing
                                                End If
                                            End If
                                            ' The worker list is created per lotação, so each
                                            ' lotação receives only the workers whose generated
                                            ' ideLotacao_Id matches its own counter.
                                            Dim listaInfoTrabFGTS = New List(Of S5003InfoTrabFGTS)

                                            Dim dtInfoTrabFGTS As DataTable = Ds.Tables("infoTrabFGTS")
                                            If Not IsNothing(dtInfoTrabFGTS) Then
                                                For Each dtInfoTrabFGTSRow As DataRow In dtInfoTrabFGTS.Rows
                                                    ' Workers are paired to the current lotação through
                                                    ' the generated ideLotacao_Id.
                                                    If dtInfoTrabFGTSRow("ideLotacao_id").ToString() = dtIdeLotacaoRow("ideLotacao_id").ToString() Then
                                                        Dim infoTrabFGTS = New S5003InfoTrabFGTS

                                                        infoTrabFGTS.IdESocial = S5003.IdESocial
                                                        ' infoTrabFGTS_id is the key that the sucessaoVinc
                                                        ' and infoBaseFGTS rows point to. FiltraDados also
                                                        ' copies it into each base's infoBaseFgts_id, so an
                                                        ' empty value here would leave the worker's bases
                                                        ' without a usable link once stored.
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("infoTrabFGTS_id")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("infoTrabFGTS_id").ToString()) Then
                                                                infoTrabFGTS.infoTrabFGTS_id = dtInfoTrabFGTSRow("infoTrabFGTS_id").ToString()
                                                            Else
                                                                infoTrabFGTS.infoTrabFGTS_id = Nothing
                                                            End If
                                                        End If
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("ideLotacao_id")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("ideLotacao_id").ToString()) Then
                                                                ' ideLotacao_id is kept so that Insert can store the
                                                                ' worker under its lotação. Because of the filter
                                                                ' above, it always equals the current lotação's
                                                                ' counter.
                                                                infoTrabFGTS.ideLotacao_id = dtInfoTrabFGTSRow("ideLotacao_id").ToString()
                                                            Else
                                                                infoTrabFGTS.ideLotacao_id = Nothing
                                                            End If
                                                        End If

                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("matricula")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("matricula").ToString()) Then
                                                                infoTrabFGTS.matricula = dtInfoTrabFGTSRow("matricula").ToString()
                                                            Else
                                                                infoTrabFGTS.matricula = Nothing
                                                            End If
                                                        End If
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("codCateg")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("codCateg").ToString()) Then
                                                                ' ReadXml without a schema infers every column as
                                                                ' String. That is why each numeric field here passes
                                                                ' through CInt and each date through CDate, and why
                                                                ' the empty-text test comes before each conversion.
                                                                infoTrabFGTS.codCateg = CInt(dtInfoTrabFGTSRow("codCateg"))
                                                            Else
                                                                infoTrabFGTS.codCateg = Nothing
                                                            End If
                                                        End If
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("categOrig")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("categOrig").ToString()) Then
                                                                infoTrabFGTS.categOrig = CInt(dtInfoTrabFGTSRow("categOrig"))
                                                            Else
                                                                infoTrabFGTS.categOrig = Nothing
                                                            End If
                                                        End If
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("tpRegTrab")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("tpRegTrab").ToString()) Then
                                                                infoTrabFGTS.tpRegTrab = CInt(dtInfoTrabFGTSRow("tpRegTrab"))
                                                            Else
                                                                infoTrabFGTS.tpRegTrab = Nothing
                                                            End If
                                                        End If
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("remunSuc")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("remunSuc").ToString()) Then
                                                                infoTrabFGTS.remunSuc = dtInfoTrabFGTSRow("remunSuc").ToString()
                                                            Else
                                                                infoTrabFGTS.remunSuc = Nothing
                                                            End If
                                                        End If
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("dtDeslig")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("dtDeslig").ToString()) Then
                                                                ' dtDeslig and dtTerm go through CDate on the raw
                                                                ' cell. An xs:date such as "2021-01-08" becomes that
                                                                ' day at midnight, with no time part carried over.
                                                                infoTrabFGTS.dtDeslig = CDate(dtInfoTrabFGTSRow("dtDeslig"))
                                                            Else
                                                                infoTrabFGTS.dtDeslig = Nothing
                                                            End If
                                                        End If
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("mtvDeslig")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("mtvDeslig").ToString()) Then
                                                                infoTrabFGTS.mtvDeslig = dtInfoTrabFGTSRow("mtvDeslig").ToString()
                                                            Else
                                                                infoTrabFGTS.mtvDeslig = Nothing
                                                            End If
                                                        End If
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("dtTerm")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("dtTerm").ToString()) Then
                                                                infoTrabFGTS.dtTerm = CDate(dtInfoTrabFGTSRow("dtTerm"))
                                                            Else
                                                                infoTrabFGTS.dtTerm = Nothing
                                                            End If
                                                        End If
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("mtvDesligTSV")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("mtvDesligTSV").ToString()) Then
                                                                infoTrabFGTS.mtvDesligTSV = dtInfoTrabFGTSRow("mtvDesligTSV").ToString()
                                                            Else
                                                                infoTrabFGTS.mtvDesligTSV = Nothing
                                                            End If
                                                        End If

                                                        ' The worker's tpInsc, nrInsc, matricAnt and dtAdm
                                                        ' come from sucessaoVinc, and Insert stores them in
                                                        ' S5003InfoTrabFGTS under those same names. tpInsc,
                                                        ' nrInsc and dtAdm are read without a column check,
                                                        ' so a sucessaoVinc element lacking one of them
                                                        ' throws and the parse returns Nothing.
                                                        Dim dtsucessaoVinc As DataTable = Ds.Tables("sucessaoVinc")
                                                        If Not IsNothing(dtsucessaoVinc) Then
                                                            For Each dtsucessaoVincRow As DataRow In dtsucessaoVinc.Rows
                                                                ' A succession row belonging to another worker is
                                                                ' skipped. If one worker had several sucessaoVinc
                                                                ' rows, each would overwrite the fields set by the
                                                                ' previous one, and the last row's values would
                                                                ' remain.
                                                                If dtsucessaoVincRow("infoTrabFGTS_id").ToString() <> dtInfoTrabFGTSRow("infoTrabFGTS_id").ToString() Then Continue For
                                                                If Not String.IsNullOrEmpty(dtsucessaoVincRow("tpInsc").ToString()) Then
                                                                    infoTrabFGTS.tpInsc = CInt(dtsucessaoVincRow("tpInsc").ToString())

                                                                Else
                                                                    infoTrabFGTS.tpInsc = Nothing
                                                                End If
                                                                If Not String.IsNullOrEmpty(dtsucessaoVincRow("nrInsc").ToString()) Then
                                                                    infoTrabFGTS.nrInsc = dtsucessaoVincRow("nrInsc").ToString()

                                                                Else
                                                                    infoTrabFGTS.nrInsc = Nothing
                                                                End If
                                                                If (dtsucessaoVincRow.Table.Columns.Contains("matricAnt")) Then
                                                                    If Not String.IsNullOrEmpty(dtsucessaoVincRow("matricAnt").ToString()) Then
                                                                        infoTrabFGTS.matricAnt = dtsucessaoVincRow("matricAnt").ToString()
                                                                    Else
                                                                        infoTrabFGTS.matricAnt = Nothing
                                                                    End If
                                                                End If
                                                                If Not String.IsNullOrEmpty(dtsucessaoVincRow("dtAdm").ToString()) Then
                                                                    infoTrabFGTS.dtAdm = CDate(dtsucessaoVincRow("dtAdm"))

                                                                Else
                                                                    infoTrabFGTS.dtAdm = Nothing
                                                                End If
                                                            Next
                                                        End If
                                                        Dim dtInfoBaseFGTS As DataTable = Ds.Tables("infoBaseFGTS")
                                                        If Not IsNothing(dtInfoBaseFGTS) Then
                                                            ' The infoBaseFGTS table is scanned for rows of the
                                                            ' current worker. The base list and the
                                                            ' earlier-period list are rebuilt for each match and
                                                            ' assigned afterwards, so with two matching rows
                                                            ' only the second row's lists remain on the worker.
                                                            For Each dtInfoBaseFGTSRow As DataRow In dtInfoBaseFGTS.Rows

                                                                ' infoBaseFGTS rows are paired to the current worker
                                                                ' through the generated infoTrabFGTS_Id.
                                                                If dtInfoBaseFGTSRow("infoTrabFGTS_id").ToString() = dtInfoTrabFGTSRow("infoTrabFGTS_id").ToString() Then

                                                                    Dim listaBasePerApur = New List(Of S5003BasePerApur)

                                                                    Dim dtBasePerApur As DataTable = Ds.Tables("basePerApur")
                                                                    If Not IsNothing(dtBasePerApur) Then
                                                                        For Each dtBasePerApurRow As DataRow In dtBasePerApur.Rows
                                                                            ' basePerApur rows are paired to the current
                                                                            ' infoBaseFGTS through its generated
                                                                            ' infoBaseFGTS_Id.
                                                                            If dtInfoBaseFGTSRow("infoBaseFGTS_id").ToString() = dtBasePerApurRow("infoBaseFGTS_id").ToString() Then
                                                                                Dim basePerApur = New S5003BasePerApur
                                                                                basePerApur.IdESocial = S5003.IdESocial
                                                                                ' The worker's counter is the link Insert writes to
                                                                                ' S5003BasePerApur.infoBaseFgts_id. The infoBaseFGTS
                                                                                ' counter would skip a worker with no infoBaseFGTS.
                                                                                basePerApur.infoBaseFgts_id = dtInfoTrabFGTSRow("infoTrabFGTS_id").ToString()

                                                                                ' tpValor becomes the integer that
                                                                                ' BuscaTpValorDescricao describes.
                                                                                ' ListaRelatorioConferencia uses the same integer to
                                                                                ' group bases into the monthly, 13th salary and
                                                                                ' termination sums, so it must survive as a number.
                                                                                If Not String.IsNullOrEmpty(dtBasePerApurRow("tpValor").ToString()) Then
                                                                                    basePerApur.tpValor = CInt(dtBasePerApurRow("tpValor"))
                                                                                Else
                                                                                    basePerApur.tpValor = Nothing
                                                                                End If
                                                                                If Not String.IsNullOrEmpty(dtBasePerApurRow("indIncid").ToString()) Then
                                                                                    basePerApur.indIncid = CInt(dtBasePerApurRow("indIncid"))
                                                                                Else
                                                                                    basePerApur.indIncid = Nothing
                                                                                End If
                                                                                If Not String.IsNullOrEmpty(dtBasePerApurRow("remFGTS").ToString()) Then

                                                                                    ' Amounts arrive as text and go through
                                                                                    ' ExtendedMethods; empty text becomes Nothing
                                                                                    ' without that call.
                                                                                    basePerApur.remFGTS = ExtendedMethods.ConvertStringToDecimalDataObject(CStr(dtBasePerApurRow("remFGTS")))
                                                                                Else
                                                                                    basePerApur.remFGTS = Nothing
                                                                                End If
                                                                                ' ReadXml creates a column only when at least one
                                                                                ' element in the whole document carries it, so this
                                                                                ' check covers documents where no basePerApur has
                                                                                ' dpsFGTS. When the column exists but this row
                                                                                ' lacked the element, the value is DBNull, whose
                                                                                ' ToString is empty, so the field becomes Nothing.
                                                                                ' Fields read without such a check must appear
                                                                                ' somewhere in the document; otherwise the indexer
                                                                                ' throws and the whole method returns Nothing.
                                                                                If (dtBasePerApurRow.Table.Columns.Contains("dpsFGTS")) Then
                                                                                    If Not String.IsNullOrEmpty(dtBasePerApurRow("dpsFGTS").ToString()) Then

                                                                                        basePerApur.dpsFGTS = ExtendedMethods.ConvertStringToDecimalDataObject(CStr(dtBasePerApurRow("dpsFGTS")))
                                                                                    Else
                                                                                        basePerApur.dpsFGTS = Nothing
                                                                                    End If
                                                                                End If
                                                                                Dim listaDetRubrSusp = New List(Of S5003DetRubrSusp)

                                                                                Dim dtdetRubrSusp As DataTable = Ds.Tables("detRubrSusp")
                                                                                If Not IsNothing(dtdetRubrSusp) Then
                                                                                    ' Every detRubrSusp row of the document is built
                                                                                    ' into an object and filled, including its
                                                                                    ' processes. Only afterwards does the test at the
                                                                                    ' end of the loop keep it, and only if its
                                                                                    ' basePerApur_Id matches the current base. Rows of
                                                                                    ' other bases are built and discarded on every pass.
                                                                                    For Each dtdetRubrSuspRow As DataRow In dtdetRubrSusp.Rows
                                                                                        Dim detRubrSusp = New S5003DetRubrSusp
                                                                                        detRubrSusp.IdESocial = S5003.IdESocial
                                                                                        ' detRubrSusp_id is this item's counter. The process
                                                                                        ' rows below are kept only when their detRubrSusp_Id
                                                                                        ' equals it, and Insert stores the counter on the
                                                                                        ' item row.
                                                                                        detRubrSusp.detRubrSusp_id = dtdetRubrSuspRow("detRubrSusp_id").ToString()
                                                                                        detRubrSusp.basePerApur_Id = dtdetRubrSuspRow("basePerApur_Id").ToString()


                                                                                        If Not String.IsNullOrEmpty(dtdetRubrSuspRow("codRubr").ToString()) Then
                                                                                            detRubrSusp.codRubr = CStr(dtdetRubrSuspRow("codRubr"))
                                                                                        Else
                                                                                            detRubrSusp.codRubr = Nothing
                                                                                        End If
                                                                                        If Not String.IsNullOrEmpty(dtdetRubrSuspRow("ideTabRubr").ToString()) Then
                                                                                            detRubrSusp.ideTabRubr = CStr(dtdetRubrSuspRow("ideTabRubr"))
                                                                                        Else
                                                                                            detRubrSusp.ideTabRubr = Nothing
                                                                                        End If
                                                                                        If Not String.IsNullOrEmpty(dtdetRubrSuspRow("vrRubr").ToString()) Then

                                                                                            ' vrRubr, like remFGTS and dpsFGTS, goes through
                                                                                            ' ConvertStringToDecimalDataObject only when the
                                                                                            ' cell text is not empty. A missing value stays
                                                                                            ' Nothing rather than becoming 0.
                                                                                            detRubrSusp.vrRubr = ExtendedMethods.ConvertStringToDecimalDataObject(CStr(dtdetRubrSuspRow("vrRubr")))
                                                                                        Else
                                                                                            detRubrSusp.vrRubr = Nothing
                                                                                        End If

                                                                                        Dim listaIdeProcessoFGTS = New List(Of S5003IdeProcessoFGTS)

                                                                                        ' For each suspended item, the whole ideProcessoFGTS
                                                                                        ' table is scanned. Each row becomes an object, and
                                                                                        ' it is added only when its detRubrSusp_Id equals
                                                                                        ' this item's counter. Example: items with counters
                                                                                        ' 0 and 1, and processes pointing to 0, 0 and 1,
                                                                                        ' give two processes to the first item and one to
                                                                                        ' the second.
                                                                                        Dim dtIdeProcessoFGTS As DataTable = Ds.Tables("ideProcessoFGTS")
                                                                                        If Not IsNothing(dtIdeProcessoFGTS) Then
                                                                                            For Each dtIdeProcessoFGTSRow As DataRow In dtIdeProcessoFGTS.Rows
                                                                                                Dim ideProcessoFGTS = New S5003IdeProcessoFGTS

                                                                                                ideProcessoFGTS.IdESocial = S5003.IdESocial
                                                                                                If Not String.IsNullOrEmpty(dtIdeProcessoFGTSRow("detRubrSusp_Id")) Then
                                                                                                    ideProcessoFGTS.IDdetRubrSusp = dtIdeProcessoFGTSRow("detRubrSusp_Id").ToString()
                                                                                                Else
                                                                                                    ideProcessoFGTS.IDdetRubrSusp = Nothing
                                                                                                End If

                                                                                                If Not String.IsNullOrEmpty(dtIdeProcessoFGTSRow("nrProc").ToString()) Then
                                                                                                    ideProcessoFGTS.nrProc = dtIdeProcessoFGTSRow("nrProc").ToString()
                                                                                                Else
                                                                                                    ideProcessoFGTS.nrProc = Nothing
                                                                                                End If

                                                                                                If dtIdeProcessoFGTSRow("detRubrSusp_Id").ToString() = dtdetRubrSuspRow("detRubrSusp_id").ToString() Then listaIdeProcessoFGTS.Add(ideProcessoFGTS)
                                                                                            Next
                                                                                        End If
                                                                                        detRubrSusp.listaIdeProcessoFGTS = listaIdeProcessoFGTS
                                                                                        ' This filter keeps the item only under the base it
                                                                                        ' came from. It runs after the process list has been
                                                                                        ' attached, so a discarded item takes its processes
                                                                                        ' with it.
                                                                                        If dtdetRubrSuspRow("basePerApur_Id").ToString() = dtBasePerApurRow("basePerApur_Id").ToString() Then listaDetRubrSusp.Add(detRubrSusp)
                                                                                    Next
                                                                                End If
                                                                                ' listaDetRubrSusp is set even when it is empty. A
                                                                                ' base without suspended items therefore still
                                                                                ' carries a list, and Insert's loop over it simply
                                                                                ' writes nothing.
                                                                                basePerApur.listaDetRubrSusp = listaDetRubrSusp
                                                                                listaBasePerApur.Add(basePerApur)
                                                                            End If
                                                                        Next
                                                                    End If
                                                                    ' The base list is assigned before the earlier
                                                                    ' periods are read. Both end up on the same worker,
                                                                    ' and neither list depends on the other.
                                                                    infoTrabFGTS.listaBasePerApur = listaBasePerApur

                                                                    Dim listaInfoBasePerAntE = New List(Of S5003InfoBasePerAntE)
                                                                    Dim dtInfoBasePerAntE As DataTable = Ds.Tables("infoBasePerAntE")

                                                                    If Not IsNothing(dtInfoBasePerAntE) Then
                                                                        For Each dtInfoBasePerAntERow As DataRow In dtInfoBasePerAntE.Rows
                                                                            ' Earlier-period blocks are paired with the current
                                                                            ' infoBaseFGTS through its generated
                                                                            ' infoBaseFGTS_Id, the same counter the basePerApur
                                                                            ' filter above uses. A block under another worker's
                                                                            ' infoBaseFGTS is skipped by the Continue.
                                                                            If dtInfoBasePerAntERow("infoBaseFGTS_id").ToString() <> dtInfoBaseFGTSRow("infoBaseFGTS_id").ToString() Then Continue For
                                                                            Dim infoBasePerAntE = New S5003InfoBasePerAntE
                                                                            infoBasePerAntE.IdESocial = S5003.IdESocial
                                                                            ' perRef is kept as the text of the XML, the same
                                                                            ' way perApur is kept on the header, so it stays in
                                                                            ' whatever period shape the return used.
                                                                            If Not String.IsNullOrEmpty(dtInfoBasePerAntERow("perRef").ToString()) Then
                                                                                infoBasePerAntE.perRef = dtInfoBasePerAntERow("perRef").ToString()
                                                                            Else
                                                                                infoBasePerAntE.perRef = Nothing
                                                                            End If

                                                                            Dim listaBasePerAntE = New List(Of S5003BasePerAntE)

                                                                            Dim dtBasePerAntE As DataTable = Ds.Tables("basePerAntE")
                                                                            If Not IsNothing(dtBasePerAntE) Then
                                                                                For Each dtBasePerAntERow As DataRow In dtBasePerAntE.Rows
                                                                                    ' Bases of an earlier period are paired with it
                                                                                    ' through the generated infoBasePerAntE_Id. A base
                                                                                    ' belonging to another period is skipped.
                                                                                    If dtBasePerAntERow("infoBasePerAntE_id").ToString() <> dtInfoBasePerAntERow("infoBasePerAntE_id").ToString() Then Continue For
                                                                                    Dim basePerAntE = New S5003BasePerAntE
                                                                                    basePerAntE.IdESocial = S5003.IdESocial
                                                                                    If Not String.IsNullOrEmpty(dtBasePerAntERow("tpValorE").ToString()) Then
                                                                                        basePerAntE.tpValorE = CInt(dtBasePerAntERow("tpValorE").ToString())
                                                                                    Else
                                                                                        basePerAntE.tpValorE = Nothing
                                                                                    End If
                                                                                    If Not String.IsNullOrEmpty(dtBasePerAntERow("indIncidE").ToString()) Then
                                                                                        basePerAntE.indIncidE = CInt(dtBasePerAntERow("indIncidE").ToString())
                                                                                    Else
                                                                                        basePerAntE.indIncidE = Nothing
                                                                                    End If

                                                                                    ' remFGTSE is read without a column check, so it
                                                                                    ' must occur in at least one basePerAntE of the
                                                                                    ' document for the indexer to succeed. dpsFGTSE
                                                                                    ' below is checked, so it may be absent from every
                                                                                    ' one of them.
                                                                                    If Not String.IsNullOrEmpty(dtBasePerAntERow("remFGTSE").ToString()) Then
                                                                                        basePerAntE.remFGTSE = ExtendedMethods.ConvertStringToDecimalDataObject(dtBasePerAntERow("remFGTSE").ToString())
                                                                                    Else
                                                                                        basePerAntE.remFGTSE = Nothing
                                                                                    End If

                                                                                    If (dtBasePerAntERow.Table.Columns.Contains("dpsFGTSE")) Then
                                                                                        If Not String.IsNullOrEmpty(dtBasePerAntERow("dpsFGTSE").ToString()) Then
                                                                                            basePerAntE.dpsFGTSE = ExtendedMethods.ConvertStringToDecimalDataObject(dtBasePerAntERow("dpsFGTSE").ToString())
                                                                                        Else
                                                                                            basePerAntE.dpsFGTSE = Nothing
                                                                                        End If
                                                                                    End If

                                                                                    Dim listaDetRubrSuspAnt = New List(Of S5003DetRubrSuspAnt)
                                                                                    Dim dtDetRubrSusp As DataTable = Ds.Tables("detRubrSusp")
                                                                                    If Not IsNothing(dtDetRubrSusp) Then
                                                                                        For Each dtDetRubrSuspRow As DataRow In dtDetRubrSusp.Rows
                                                                                            Dim DetRubrSusp = New S5003DetRubrSuspAnt
                                                                                            DetRubrSusp.IdESocial = S5003.IdESocial
                                                                                            listaDetRubrSuspAnt.Add(DetRubrSusp)
                                                                                        Next
                                                                                    End If
                                                                                    basePerAntE.listaDetRubrSusp = listaDetRubrSuspAnt

                                                                                    listaBasePerAntE.Add(basePerAntE)
                                                                                Next
                                                                            End If
                                                                            infoBasePerAntE.listaBasePerAntE = listaBasePerAntE
                                                                            listaInfoBasePerAntE.Add(infoBasePerAntE)
                                                                        Next
                                                                    End If
                                                                    ' The earlier periods are assigned to the worker
                                                                    ' inside the infoBaseFGTS match. A worker with no
                                                                    ' matching infoBaseFGTS row gets neither its base
                                                                    ' list nor its earlier-period list from this method.
                                                                    infoTrabFGTS.listaInfoBasePerAntE = listaInfoBasePerAntE
                                                                End If
                                                            Next
                                                        End If

                                                        ' The worker is added whether or not any
                                                        ' infoBaseFGTS row matched. Insert therefore still
                                                        ' writes the worker row even when it has no bases.
                                                        listaInfoTrabFGTS.Add(infoTrabFGTS)
                                                    End If
                                                Next

                                            End If
                                            ideLotacao.listaInfoTrabFGTS = listaInfoTrabFGTS
                                            ' Each lotação is added after its worker list is
                                            ' complete, and each establishment is added after its
                                            ' lotações below. The tree is finished from the bottom
                                            ' up before the header receives it.
                                            listaIdeLotacao.Add(ideLotacao)
                                        End If

                                    Next
                                End If

                                ideEstab.listaIdeLotacao = listaIdeLotacao

                                listaIdeEstab.Add(ideEstab)
                            End If

                        Next
                    End If
                    S5003.listaIdeEstabLot = listaIdeEstab

                Next
            End If

            ' The header is returned even when no infoFGTS was present. Nothing is returned only
            ' on exceptions, such as a missing header table or a failed CInt or CDate conversion.
            Return S5003
        Catch ex As Exception
            ' The message shows the full exception. The partly filled S5003 built before the
            ' failure is discarded rather than returned, so a caller never receives half a tree.
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads cpf from the table named by Evento. The name is bracket-quoted with every ] doubled,
    ''' so "S2299" becomes [S2299] and a]b becomes [a]]b], keeping it a single identifier. No row
    ''' gives Nothing; more than one row makes SingleOrDefault throw, which is shown and also gives
    ''' Nothing.
    ''' </summary>
    Public Function BuscaCpf(Evento As String, IDEsocial As String) As String
        Try
            Using banco = New Connection().bancoESocial


                ' buffered:=True reads every row into memory before SingleOrDefault runs, so the
                ' connection is finished before the single-row check throws on duplicates. Dapper
                ' maps the first column to String. An empty Evento produces [] as the table name,
                ' which the server rejects, and the result is the message box and Nothing.
                Return banco.Query(Of String)("Select cpf from [" & Evento.Replace("]", "]]") & "] where idesocial = @idEsocial",
                                                 New With {
                                                        .idEsocial = IDEsocial}, buffered:=True).SingleOrDefault


            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' FirstOrDefault accepts several afpai09 rows with the same CPF and keeps whichever the server
    ''' returns first, since the query has no ORDER BY. No row gives Nothing.
    ''' </summary>
    Public Function BuscaNomeTrabalhador(cpf As String) As String
        Try
            Using banco = New Connection().banco


                ' A cpf of Nothing is sent as NULL, and cpf = NULL is never true in SQL. No row
                ' comes back and the result is Nothing, as happens when BuscaCpf has returned
                ' Nothing.
                Return banco.Query(Of String)("select nome from afpai09 where cpf = @cpf",
                                                 New With {
                                                        .cpf = cpf}, buffered:=True).FirstOrDefault


            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    Public Function ContarEvento(idEsocial As String) As Integer
        Try
            Using banco = New Connection().bancoESocial


                ' count(*) without GROUP BY always returns exactly one row, so SingleOrDefault
                ' neither throws nor falls back to its default. A 0 from a successful query means
                ' there is no header row with that idEsocial.
                Return banco.Query(Of Integer)("Select count(*) from S5003 where idEsocial = @idEsocial",
                                                 New With {
                                                        .idEsocial = idEsocial}, buffered:=True).SingleOrDefault

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Return Nothing in a function typed Integer returns 0, so a failed query and an
            ' absent event both read as 0.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns, for the open period, only the newest row per indApuracao, perApur and cpf, chosen
    ''' by the greatest dataHora. Two rows sharing that exact dataHora are both returned. The
    ''' environment is spliced in as text, as in ListESocial.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S5003Mapping)
        Try
            Using banco = New Connection().bancoESocial
                ' Mes is padded to two digits: Mes 3 gives "03", so perApur reads as the year, a
                ' dash and 03.
                Dim perApur As String = [Shared].Ano.ToString() + "-" + [Shared].Mes.ToString().PadLeft(2, "0")

                ' Example: rows for one CPF, period and indApuracao stored at 10:00 and at 11:00
                ' give only the 11:00 row. The derived table applies the environment filter before
                ' taking the maximum, and the outer query sorts the surviving rows by dataHora
                ' ascending.
                Dim list = banco.Query(Of S5003Mapping)("SELECT S.* FROM S5003 S INNER JOIN( " &
                                                     "SELECT f.indApuracao, f.perApur, f.cpf, max( f.dataHora) AS dataHora FROM S5003 f " &
                                                     "WHERE f.tpAmb = " & If([Shared].TipoAmbiente & "", "") &
                                                     " GROUP BY f.indApuracao, f.perApur, f.cpf " &
                                                     ") AS tb ON S.indApuracao = tb.indApuracao AND s.perApur = tb.perApur AND s.cpf = tb.cpf AND s.dataHora = tb.dataHora " &
                                                     "where s.perApur = @perApur order by s.datahora",
                                                     New With {.perApur = perApur}).ToList

                ' In December the rows whose perApur is the bare year are appended after the
                ' monthly rows. The same latest-per-worker rule applies to them.
                If [Shared].Mes = 12 Then

                    Dim list1 = banco.Query(Of S5003Mapping)("SELECT S.* FROM S5003 S INNER JOIN( " &
                                                           "SELECT f.indApuracao, f.perApur, f.cpf, max( f.dataHora) AS dataHora FROM S5003 f " &
                                                           "WHERE f.tpAmb = " & If([Shared].TipoAmbiente & "", "") &
                                                           " GROUP BY f.indApuracao, f.perApur, f.cpf " &
                                                           ") AS tb ON S.indApuracao = tb.indApuracao AND s.perApur = tb.perApur AND s.cpf = tb.cpf AND s.dataHora = tb.dataHora " &
                                                           "where s.perApur = @perApur order by s.datahora",
                                                           New With {.perApur = [Shared].Ano}).ToList

                    ' The December rows are appended after the monthly rows. The combined list is
                    ' ordered by dataHora within each part but not across the two parts.
                    list.AddRange(list1)
                End If

                Return list

            End Using

        Catch ex As Exception
            ' After the message box, this method returns Nothing rather than an empty list, so a
            ' caller binding the result must test for Nothing.
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the comparison grid for one event. Each eSocial line from ValoresEsocial gets its
    ''' code descriptions and, unless the event refers to S3000, the payroll amounts for the same
    ''' matricula. For S3000 the payroll fields stay Nothing, which ComparaFolhaEsocial never counts
    ''' as a difference on its own.
    ''' </summary>
    Public Function GerarGridDeConsulta(idEsocial As String) As List(Of S5003MontaGrid)
        Try

            Dim list = New List(Of S5003MontaGrid)
            ' ValoresEsocial returns one line per stored base, or a single line with zero amounts
            ' for a header without bases. If it failed and returned Nothing, this loop throws, and
            ' this method shows a second message and returns Nothing.
            Dim vals As List(Of S5003MontaGrid) = ValoresEsocial(idEsocial)
            For Each item As S5003MontaGrid In vals

                ' A new grid line is built rather than reusing item, so the payroll fields filled
                ' below are set only on the copy, and the list from ValoresEsocial is left as it
                ' was.
                Dim s = New S5003MontaGrid
                s.idEsocial = item.idEsocial
                s.perApur = item.perApur
                s.indApuracao = item.indApuracao
                s.cpf = item.cpf
                s.nrInsc = item.nrInsc
                s.codLotacao = item.codLotacao
                s.tpLotacao = item.tpLotacao
                s.matricula = item.matricula
                s.codCateg = item.codCateg
                s.tpRegTrab = item.tpRegTrab
                ' Each code gets its description from the lookup methods below. A code those
                ' methods do not list shows an empty description, while the numeric code is still
                ' copied.
                s.tpRegTrabDescricao = BuscaTpRegTrabDescricao(s.tpRegTrab)
                s.tpValor = item.tpValor
                s.tpValorDescricao = BuscaTpValorDescricao(s.tpValor)
                s.indIncid = item.indIncid
                s.indIncidDescricao = BuscaIndIncidDescricao(s.indIncid)
                s.remFGTS = item.remFGTS
                s.dpsFGTS = item.dpsFGTS

                ' The referenced event is looked up once per line with the same idEsocial, so all
                ' lines of one event take the same branch. A Nothing result lands in the
                ' non-termination branch.
                Dim evento = BuscaIDEsocialReferenciaEvento(item.idEsocial)
                If evento = "S3000" Then
                    list.Add(s)

                Else
                    Dim rescisao As String = ""
                    ' "sim" selects the payroll termination row for S2299 events. Every other
                    ' event reads the row with rescisao "não".
                    If (evento = "S2299") Then
                        rescisao = "sim"
                    Else
                        rescisao = "não"
                    End If

                    ' Each non-S3000 line costs three round trips: the event lookup above and
                    ' these two payroll queries. Example: an event with 12 lines issues 12 event
                    ' lookups and 24 payroll queries, each on a new connection.
                    s.remFGTSFolha = BuscaRemFGTSFolha(s.matricula, rescisao, s.perApur, s.indApuracao)
                    s.dpsFGTSFolha = BuscaDpsFGTSFolha(s.matricula, rescisao, s.perApur, s.indApuracao)

                    list.Add(s)

                End If

            Next

            Return list

        Catch ex As Exception

            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' The LEFT JOINs keep a header with no children as one row with NULL child columns, and
    ''' COALESCE turns absent amounts into 0. The result has one row per basePerApur: a header with
    ''' 2 lotações of 3 workers each and 2 bases per worker gives 12 rows. Every join also matches
    ''' idESocial because the *_id counters restart for each parsed document.
    ''' </summary>
    Public Function ValoresEsocial(idEsocial As String) As List(Of S5003MontaGrid)
        Try
            Using banco = New Connection().bancoESocial

                ' A worker with no base still yields one line, with tpValor and indIncid NULL and
                ' both amounts 0 from COALESCE. In ComparaFolhaEsocial such a line can still
                ' differ from the payroll amounts. CAST to DECIMAL(18,2) gives the amounts two
                ' decimal places before they reach the grid.
                Return banco.Query(Of S5003MontaGrid)("SELECT S5003.idesocial, S5003.perApur, S5003.indApuracao, s5003.cpf, S5003IdeEstab.nrInsc, S5003IdeLotacao.codLotacao, S5003IdeLotacao.tpLotacao, S5003InfoTrabFGTS.matricula, S5003InfoTrabFGTS.codCateg, S5003InfoTrabFGTS.tpRegTrab, S5003BasePerApur.tpValor, S5003BasePerApur.indIncid, COALESCE(CAST(S5003BasePerApur.remFGTS as DECIMAL(18,2)),0) as remFGTS, COALESCE(CAST(S5003BasePerApur.dpsFGTS as DECIMAL(18,2)),0) as dpsFGTS " &
                                               " FROM s5003 LEFT JOIN S5003IdeEstab on s5003.idESocial = S5003IdeEstab.idESocial LEFT JOIN S5003ideLotacao on s5003.idESocial = S5003ideLotacao.idESocial and S5003IdeEstab.ideEstab_id = S5003ideLotacao.ideEstab_id LEFT JOIN S5003InfoTrabFGTS on s5003.idESocial = S5003InfoTrabFGTS.idesocial and S5003ideLotacao.ideLotacao_id = S5003InfoTrabFGTS.ideLotacao_id LEFT JOIN S5003BasePerApur on s5003.idESocial = S5003BasePerApur.idesocial and S5003InfoTrabFGTS.infoTrabFgts_id = S5003BasePerApur.infoBaseFgts_id where s5003.idesocial = @idEsocial",
                                                 New With {.idEsocial = idEsocial}, buffered:=True).ToList

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Gives the grid description for a tpRegTrab code. Codes not listed, and Nothing, give an
    ''' empty string.
    ''' </summary>
    Public Function BuscaTpRegTrabDescricao(tpRegTrab As Integer?) As String
        Select Case tpRegTrab
            ' Each description starts with the code itself, as in the tpValor and indIncid lookups
            ' below, so the grid column shows the code and its meaning together.
            Case 1 : Return "1 - CLT - Consolidação das Leis de Trabalho e legislações trabalhistas específicas"
            Case 2 : Return "2 - Estatutário/legislações específicas (servidor temporário, militar, agente político, etc.)"
            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Gives the grid description for a tpValor code. Any code not listed, and Nothing, gives an
    ''' empty string, so a new code needs its own Case.
    ''' </summary>
    Public Function BuscaTpValorDescricao(tpValor As Integer?) As String
        Select Case tpValor
            ' Codes 19, 20 and 33 to 40 have no Case here. For example, tpValor 19 shows an empty
            ' description in the grid while its numeric code is still shown beside it.
            Case 11 : Return "11 - FGTS mensal"
            Case 12 : Return "12 - FGTS 13° salário"
            Case 13 : Return "13 - FGTS dissídio mensal"
            Case 14 : Return "14 - FGTS dissídio 13º salário"
            Case 15 : Return "15 - FGTS mensal - Aprendiz/Contrato Verde e Amarelo"
            Case 16 : Return "16 - FGTS 13° salário - Aprendiz/Contrato Verde e Amarelo"
            Case 17 : Return "17 - FGTS dissídio mensal - Aprendiz/Contrato Verde e Amarelo"
            Case 18 : Return "18 - FGTS dissídio 13º salário - Aprendiz/Contrato Verde e Amarelo"
            Case 21 : Return "21 - FGTS mês da rescisão"
            Case 22 : Return "22 - FGTS 13° salário rescisório"
            Case 23 : Return "23 - FGTS aviso prévio indenizado"
            Case 24 : Return "24 - FGTS dissídio mês da rescisão"
            Case 25 : Return "25 - FGTS dissídio 13º salário rescisório"
            Case 26 : Return "26 - FGTS dissídio aviso prévio indenizado"
            Case 27 : Return "27 - FGTS mês da rescisão - Aprendiz/Contrato Verde e Amarelo"
            Case 28 : Return "28 - FGTS 13° salário rescisório - Aprendiz/Contrato Verde e Amarelo"
            Case 29 : Return "29 - FGTS aviso prévio indenizado - Aprendiz/Contrato Verde e Amarelo"
            Case 30 : Return "30 - FGTS dissídio mês da rescisão - Aprendiz/Contrato Verde e Amarelo"
            Case 31 : Return "31 - FGTS dissídio 13° salário rescisório - Aprendiz/Contrato Verde e Amarelo"
            Case 32 : Return "32 - FGTS dissídio aviso prévio indenizado - Aprendiz/Contrato Verde e Amarelo"
            Case 41 : Return "41 - FGTS mensal - Indenização compensatória do empregado doméstico"
            Case 42 : Return "42 - FGTS 13° salário - Indenização compensatória do empregado doméstico"
            Case 43 : Return "43 - FGTS dissídio mensal - Indenização compensatória do empregado doméstico"
            Case 44 : Return "44 - FGTS dissídio 13º salário - Indenização compensatória do empregado doméstico"
            Case 45 : Return "45 - FGTS mês da rescisão - Indenização compensatória do empregado doméstico"
            Case 46 : Return "46 - FGTS 13° salário rescisório - Indenização compensatória do empregado doméstico"
            Case 47 : Return "47 - FGTS aviso prévio indenizado - Indenização compensatória do empregado doméstico"
            Case 48 : Return "48 - FGTS dissídio mês da rescisão - Indenização compensatória do empregado doméstico"
            Case 49 : Return "49 - FGTS dissídio 13º salário rescisório - Indenização compensatória do empregado doméstico"
            Case 50 : Return "50 - FGTS dissídio aviso prévio indenizado - Indenização compensatória do empregado doméstico"
            Case Else
                Return ""
        End Select

    End Function
    ''' <summary>
    ''' Gives the grid description for an indIncid code. Only 1 and 9 are described; anything else
    ''' gives an empty string.
    ''' </summary>
    Public Function BuscaIndIncidDescricao(indIncid As Integer?) As String
        Select Case indIncid

            Case 1 : Return "1 - Normal (incidência de FGTS)"


            Case 9 : Return "9 - Incidência de FGTS suspensa em decorrência de decisão judicial"


            Case Else
                Return ""
        End Select
    End Function
    ''' <summary>
    ''' Returns the payroll FGTS base for one eSocial line. Only the text before the first "-" of
    ''' matricula is used as chapa, so "123-4" queries chapa 123. Year and month come from
    ''' [Shared].Ano and Mes, not from perApur, so the comparison is always against the open payroll
    ''' period.
    ''' </summary>
    Public Function BuscaRemFGTSFolha(matricula As String, rescisao As String, perApur As String, indApuracao As Integer) As Decimal?
        Try
            Using banco = New Connection().banco
                ' String.IsNullOrEmpty rejects both Nothing and empty text, but BuscaDpsFGTSFolha
                ' tests only for Nothing. For an empty matricula, this lookup therefore returns
                ' Nothing while the other one queries with chapa "", and the two amounts on the
                ' same grid line come from different paths.
                If Not String.IsNullOrEmpty(matricula) Then

                    Dim chapa() As String
                    ' Split always returns at least one element, so chapa(0) exists even when
                    ' there is no dash. "123" gives "123", and "123-4-5" also gives "123"; the
                    ' parts after the first dash are ignored.
                    chapa = matricula.Split("-")

                    Dim matric = chapa(0)

                    ' indApuracao 1 reads Valores filtered by rescisao, and 2 reads Valores_13
                    ' without it. Any other value, or an empty matricula, falls through and
                    ' returns Nothing.
                    If indApuracao = 1 Then
                        ' No matching payroll row makes SingleOrDefault return 0, not Nothing.
                        ' More than one row makes it throw, which shows the message and returns
                        ' Nothing.
                        Return banco.Query(Of Decimal)("SELECT COALESCE(cast(Valores.BaseFGTS as decimal(18,2)),0) as valorFolha FROM Valores where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes and chapa = @chapa and rescisao = @rescisao",
                                                        New With {
                                            .empresa = [Shared].Empresa,
                                            .firma = [Shared].Firma,
                                            .ano = [Shared].Ano,
                                            .mes = [Shared].Mes,
                                            .chapa = matric,
                                            .rescisao = rescisao}, buffered:=True).SingleOrDefault()

                    ElseIf indApuracao = 2 Then
                        ' Valores_13 is queried without the rescisao filter. For indApuracao 2 the
                        ' rescisao argument has no effect, so the S2299 and non-S2299 paths of
                        ' GerarGridDeConsulta read the same row.
                        Return banco.Query(Of Decimal)("SELECT COALESCE(cast(Valores_13.BaseFGTS as decimal(18,2)),0) as valorFolha FROM Valores_13 where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes and chapa = @chapa",
                                                        New With {
                                            .empresa = [Shared].Empresa,
                                            .firma = [Shared].Firma,
                                            .ano = [Shared].Ano,
                                            .mes = [Shared].Mes,
                                            .chapa = matric}, buffered:=True).SingleOrDefault()
                    End If
                End If
            End Using
        Catch ex As Exception

            MsgBox(ex.ToString)
            ' Nothing here becomes a Decimal? without a value. ComparaFolhaEsocial's comparisons
            ' treat it as unknown rather than as 0.
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' The same lookup as BuscaRemFGTSFolha but reads the fgts column, so the two must change
    ''' together. Its guard rejects only Nothing, so an empty matricula is queried with an empty
    ''' chapa.
    ''' </summary>
    Public Function BuscaDpsFGTSFolha(matricula As String, rescisao As String, perApur As String, indApuracao As Integer) As Decimal?
        Try
            Using banco = New Connection().banco

                If Not IsNothing(matricula) Then

                    Dim chapa() As String
                    ' The chapa is derived exactly as in BuscaRemFGTSFolha, so both payroll
                    ' amounts of one grid line refer to the same payroll row whenever matricula is
                    ' not empty.
                    chapa = matricula.Split("-")

                    Dim matric = chapa(0)
                    ' The branches mirror BuscaRemFGTSFolha. indApuracao 1 reads Valores.fgts
                    ' filtered by rescisao, and 2 reads Valores_13.fgts. Any other value leaves
                    ' the method without reaching a Return, which yields Nothing.
                    If indApuracao = 1 Then
                        Return banco.Query(Of Decimal)("SELECT COALESCE(cast(Valores.fgts as decimal(18,2)),0) as valorFolha FROM Valores where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes and chapa = @chapa and rescisao = @rescisao",
                                                        New With {
                                            .empresa = [Shared].Empresa,
                                            .firma = [Shared].Firma,
                                            .ano = [Shared].Ano,
                                            .mes = [Shared].Mes,
                                            .chapa = matric,
                                            .rescisao = rescisao}, buffered:=True).SingleOrDefault()

                    ElseIf indApuracao = 2 Then
                        ' A missing Valores_13 row gives 0 through SingleOrDefault, so a worker
                        ' absent from the 13th salary payroll compares as 0, not as unknown.
                        Return banco.Query(Of Decimal)("SELECT COALESCE(cast(Valores_13.fgts as decimal(18,2)),0) as valorFolha FROM Valores_13 where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes and chapa = @chapa",
                                                        New With {
                                            .empresa = [Shared].Empresa,
                                            .firma = [Shared].Firma,
                                            .ano = [Shared].Ano,
                                            .mes = [Shared].Mes,
                                            .chapa = matric}, buffered:=True).SingleOrDefault()
                    End If
                End If
            End Using
        Catch ex As Exception

            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns the IDEvento stored at insert, which FiltraDados takes from evento.Nome. Duplicate
    ''' idEsocial rows make SingleOrDefault throw, giving Nothing after the message.
    ''' </summary>
    Public Function BuscaIDEsocialReferenciaEvento(idEsocial As String) As String
        Try
            Using banco = New Connection().bancoESocial

                ' When no header matches, the result is Nothing. GerarGridDeConsulta then takes
                ' its non-S3000 path and reads the payroll amounts with rescisao "não".
                Return banco.Query(Of String)("Select S5003.IDEvento from S5003 where idEsocial = @idEsocial",
                                         New With {
                                                        .idEsocial = idEsocial}, buffered:=True).SingleOrDefault

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Compares the eSocial and payroll amounts of each line of one event and returns idEsocial or
    ''' an empty string. If GerarGridDeConsulta returns Nothing, the loop throws and this method
    ''' also returns Nothing after a second message.
    ''' </summary>
    Public Function ComparaFolhaEsocial(IDesocial As String) As String
        Try
            ' An empty grid leaves retorno as "", so an event without lines reads as matching the
            ' payroll.
            Dim retorno = ""
            Dim list = New List(Of S5003MontaGrid)

            list = GerarGridDeConsulta(IDesocial)
            ' The loop stops at the first differing line, so the result says only whether some
            ' line differs, not which one. Example: with three lines where the second differs, the
            ' third is never examined.
            For Each l As S5003MontaGrid In list

                ' Because retorno is reset on each pass, its value after the loop is "" unless
                ' Exit For fired, and it can never hold a stale id from an earlier line.
                retorno = ""

                ' VB comparisons on nullable values give Nothing when either side is Nothing, and
                ' If treats Nothing as False. A line whose payroll amount is Nothing, as on S3000
                ' references or after a failed lookup, counts as different only through the other
                ' pair. Example: remFGTS 100 against Nothing with dpsFGTS 8 against 8 gives no
                ' mismatch, while dpsFGTS 8 against 9 does.
                If (l.remFGTS <> l.remFGTSFolha) Or (l.dpsFGTS <> l.dpsFGTSFolha) Then
                    retorno = l.idEsocial
                    Exit For
                End If

            Next
            Return retorno

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Deletes S5003 header rows with tpAmb 2; the statement names no other table. It returns True
    ''' when at least one row was removed, and False both when none matched and on error.
    ''' </summary>
    Public Function LimpaBase() As Boolean
        Try
            Using banco = New Connection().bancoESocial

                ' The literal 2 is compared directly, whatever [Shared].TipoAmbiente holds. This
                ' clears environment-2 headers even when the session is set to another
                ' environment.
                Return banco.Execute("delete from S5003 where tpAmb = 2") <> 0

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the reconciliation report for the open payroll period. Each report row puts the
    ''' payroll FGTS base and deposit next to the sum of the matching eSocial lines for the same
    ''' worker. eSocial lines come from bancoESocial and payroll rows from banco; the two are
    ''' matched in memory.
    ''' </summary>
    Public Function ListaRelatorioConferencia() As List(Of S5003RelatorioConferencia)
        Try
            ' Two connections are open at once: banco for the payroll tables and bancos for the
            ' eSocial tables. Both stay open until the report list has been built.
            Using banco = New Connection().banco
                Using bancos = New Connection().bancoESocial

                    Dim listaRetorno = New List(Of S5003RelatorioConferencia)

                    ' The four flags start as "" and become "S" when Movimento lists a calculation
                    ' type from their group. Mensal, Decimo and Resci then decide which of the
                    ' three payroll queries run.
                    Dim Mensal As String = ""
                    Dim Decimo As String = ""
                    Dim Resci As String = ""
                    Dim Outras As String = ""

                    Dim listaCalculo As List(Of S5001TipoCalculoFolha)
                    Dim listaGeralEsocial As List(Of S5003RelatorioEsocial) = New List(Of S5003RelatorioEsocial)

                    ' perApur is built from the session year and month in the same shape as in
                    ' ListESocialSucesso. Only eSocial lines whose perApur equals this text, or in
                    ' December the bare year, enter the pool.
                    Dim perApur As String = [Shared].Ano.ToString() + "-" + [Shared].Mes.ToString().PadLeft(2, "0")

                    ' The INNER JOINs keep only lines with the full establishment, lotação, worker
                    ' and base chain, unlike ValoresEsocial. Only non-deleted rows of the current
                    ' environment are kept, and rows whose excluido is NULL also drop out.
                    Dim list = bancos.Query(Of S5003RelatorioEsocial)("SELECT S5003.idesocial, S5003.perApur, S5003.indApuracao, s5003.cpf, S5003.IdEvento, S5003IdeEstab.nrInsc, S5003IdeLotacao.codLotacao, S5003IdeLotacao.tpLotacao, S5003InfoTrabFGTS.matricula, S5003InfoTrabFGTS.codCateg, S5003InfoTrabFGTS.tpRegTrab, S5003BasePerApur.tpValor, S5003BasePerApur.indIncid, COALESCE(" &
"            CAST ( S5003BasePerApur.remFGTS AS DECIMAL ( 18, 2)), " &
"            0 " &
"         ) AS remFGTS, " &
"        COALESCE ( " &
"            CAST ( S5003BasePerApur.dpsFGTS AS DECIMAL ( 18, 2 )), " &
"            0 " &
"        ) AS dpsFGTS " &
"    FROM " &
"        s5003 " &
"    INNER JOIN S5003IdeEstab ON s5003.idESocial = S5003IdeEstab.idESocial " &
"    INNER JOIN S5003ideLotacao ON s5003.idESocial = S5003ideLotacao.idESocial " &
"    AND S5003IdeEstab.ideEstab_id = S5003ideLotacao.ideEstab_id " &
"    INNER JOIN S5003InfoTrabFGTS ON s5003.idESocial = S5003InfoTrabFGTS.idesocial " &
"    AND S5003ideLotacao.ideLotacao_id = S5003InfoTrabFGTS.ideLotacao_id " &
"    INNER JOIN S5003BasePerApur ON s5003.idESocial = S5003BasePerApur.idesocial " &
"    AND S5003InfoTrabFGTS.infoTrabFgts_id = S5003BasePerApur.infoBaseFgts_id " &
"    WHERE S5003.perApur = @perApur and tpAmb = " & If([Shared].TipoAmbiente & "", "") & " and excluido = 0",
                                                        New With {.perApur = perApur}).ToList
                    ' Unlike ListESocialSucesso, this query keeps every stored return of the
                    ' period, not only the latest one per worker. A worker whose return was stored
                    ' twice contributes its bases twice to the eSocial sums.
                    listaGeralEsocial.AddRange(list)

                    ' In December the rows whose perApur is the bare year are added to the pool.
                    ' They are then summed with the same worker's monthly lines whenever their
                    ' tpValor falls in a group.
                    If [Shared].Mes = 12 Then
                        Dim list1 = bancos.Query(Of S5003RelatorioEsocial)("SELECT S5003.idesocial, S5003.perApur, S5003.indApuracao, s5003.cpf, S5003.IdEvento, S5003IdeEstab.nrInsc, S5003IdeLotacao.codLotacao, S5003IdeLotacao.tpLotacao, S5003InfoTrabFGTS.matricula, S5003InfoTrabFGTS.codCateg, S5003InfoTrabFGTS.tpRegTrab, S5003BasePerApur.tpValor, S5003BasePerApur.indIncid, COALESCE( " &
                                                        "            CAST ( S5003BasePerApur.remFGTS AS DECIMAL ( 18, 2)), " &
                                                        "            0 " &
                                                        "         ) AS remFGTS, " &
                                                        "        COALESCE ( " &
                                                        "            CAST ( S5003BasePerApur.dpsFGTS AS DECIMAL ( 18, 2 )), " &
                                                        "            0 " &
                                                        "        ) AS dpsFGTS " &
                                                        "    FROM " &
                                                        "        s5003 " &
                                                        "    INNER JOIN S5003IdeEstab ON s5003.idESocial = S5003IdeEstab.idESocial " &
                                                        "    INNER JOIN S5003ideLotacao ON s5003.idESocial = S5003ideLotacao.idESocial " &
                                                        "    AND S5003IdeEstab.ideEstab_id = S5003ideLotacao.ideEstab_id " &
                                                        "    INNER JOIN S5003InfoTrabFGTS ON s5003.idESocial = S5003InfoTrabFGTS.idesocial " &
                                                        "    AND S5003ideLotacao.ideLotacao_id = S5003InfoTrabFGTS.ideLotacao_id " &
                                                        "    INNER JOIN S5003BasePerApur ON s5003.idESocial = S5003BasePerApur.idesocial " &
                                                        "    AND S5003InfoTrabFGTS.infoTrabFgts_id = S5003BasePerApur.infoBaseFgts_id " &
                                                        "    WHERE S5003.perApur = @perApur and tpAmb = " & If([Shared].TipoAmbiente & "", "") & " and excluido = 0",
                                                        New With {.perApur = [Shared].Ano}).ToList
                        listaGeralEsocial.AddRange(list1)
                    End If

                    ' These parameters are shared by the Movimento query and every payroll query.
                    ' All of them filter by the session's empresa, firma, ano and mes.
                    Dim parametrosFolha = New With {
                        .empresa = [Shared].Empresa,
                        .firma = [Shared].Firma,
                        .ano = [Shared].Ano,
                        .mes = [Shared].Mes}

                    ' Movimento lists the calculation types run for the session's company, firm,
                    ' year and month. The type codes only decide which payroll queries below run,
                    ' so a type listed several times changes nothing.
                    listaCalculo = banco.Query(Of S5001TipoCalculoFolha)("SELECT M.IDTipoCalculo, T.Descricao FROM Movimento M INNER JOIN TipoCalculo T ON T.ID = M.IDTipoCalculo WHERE CodEmp = @empresa AND CodFirma = @firma AND Ano = @ano AND Mes = @mes ORDER BY M.IDTipoCalculo", parametrosFolha).ToList

                    ' Example: Movimento types 11 and 30 set Mensal and Resci and leave Decimo as
                    ' "", so the monthly and termination queries run and the 13th salary query
                    ' does not. A month with no Movimento row runs no payroll query at all, and
                    ' the report comes back empty.
                    For Each item As S5001TipoCalculoFolha In listaCalculo
                        ' Types 10, 11, 12, 13 and 40 enable the monthly query, 20, 21 and 22 the
                        ' 13th salary query, and 30 and 31 the termination query.
                        If (item.IDTipoCalculo = 10 Or item.IDTipoCalculo = 11 Or item.IDTipoCalculo = 12 Or item.IDTipoCalculo = 13 Or item.IDTipoCalculo = 40) Then
                            Mensal = "S"
                        End If
                        If (item.IDTipoCalculo = 20 Or item.IDTipoCalculo = 21 Or item.IDTipoCalculo = 22) Then
                            Decimo = "S"
                        End If
                        If (item.IDTipoCalculo = 30 Or item.IDTipoCalculo = 31) Then
                            Resci = "S"
                        End If
                        If (item.IDTipoCalculo = 99) Then
                            Outras = "S"
                        End If
                    Next
                    Dim lista As List(Of S5003RelatorioFolha)
                    lista = New List(Of S5003RelatorioFolha)
                    ' The payroll queries run in the order 13th salary, monthly, termination,
                    ' which is also the order of the report rows. Each keeps only rows with
                    ' baseFgts or FGTS above 0, so a worker with zero FGTS in payroll gets no row
                    ' even if eSocial shows an amount.
                    If Decimo = "S" Then

                        ' Each payroll query also needs a matching AFPAI07 row for the same
                        ' company, firm, year, month and chapa, besides the AFPAI09 row. A worker
                        ' present in VALORES_13 but absent from AFPAI07 for that month gets no
                        ' report row.
                        Dim listaFolha = banco.Query(Of S5003RelatorioFolha)("SELECT AFPAI09.CHAPA as matricula, AFPAI09.NOME, AFPAI09.CPF, 2 as tipo, '13 Salario' as nomeTipo, VALORES_13.baseFgts, VALORES_13.FGTS FROM AFPAI09 INNER JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA and AFPAI09.CHAPA = AFPAI07.CHAPA " &
                        "INNER JOIN VALORES_13 ON AFPAI07.CODEMP = VALORES_13.CODEMP and AFPAI07.CODFIRMA = VALORES_13.CODFIRMA and AFPAI07.ANO = VALORES_13.ANO AND AFPAI07.MES = VALORES_13.MES AND AFPAI07.CHAPA = VALORES_13.CHAPA WHERE VALORES_13.CODEMP = @empresa and VALORES_13.CODFIRMA = @firma and VALORES_13.ano = @ano AND VALORES_13.mes = @mes AND(VALORES_13.baseFgts > 0 or VALORES_13.FGTS > 0)", parametrosFolha).ToList
                        lista.AddRange(listaFolha)

                    End If

                    ' The monthly query compares Rescisao with the literal 'Não' and the
                    ' termination query with 'Sim'. The grid lookups pass lower-case "não" and
                    ' "sim" to the same column, so whether both pick the same rows depends on the
                    ' column's collation.
                    If Mensal = "S" Then

                        ' Monthly and termination both read VALORES, split by Rescisao 'Não' and
                        ' 'Sim'. A worker with both kinds of row gets two report rows.
                        Dim listaFolha = banco.Query(Of S5003RelatorioFolha)("SELECT AFPAI09.CHAPA as matricula, AFPAI09.NOME, AFPAI09.CPF, VALORES.baseFgts, VALORES.FGTS, 1 as tipo, 'Mensal' as nomeTipo " &
                                                                             "FROM AFPAI09 INNER JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA and AFPAI09.CHAPA = AFPAI07.CHAPA " &
                                                                             "INNER JOIN VALORES ON AFPAI07.CODEMP = VALORES.CODEMP and AFPAI07.CODFIRMA = VALORES.CODFIRMA and AFPAI07.ANO = VALORES.ANO " &
                                                                             "AND AFPAI07.MES = VALORES.MES AND AFPAI07.CHAPA = VALORES.CHAPA WHERE VALORES.CODEMP = @empresa AND VALORES.CODFIRMA = @firma AND VALORES.ano = @ano AND VALORES.mes = @mes and (VALORES.baseFgts > 0 or VALORES.FGTS > 0) and VALORES.Rescisao = 'Não'", parametrosFolha).ToList
                        lista.AddRange(listaFolha)

                    End If

                    If Resci = "S" Then
                        ' The termination query sets tipo to 3, which selects the termination
                        ' group of tpValor codes in the loop below.
                        Dim listaFolha = banco.Query(Of S5003RelatorioFolha)("SELECT AFPAI09.CHAPA as matricula, AFPAI09.NOME, AFPAI09.CPF, VALORES.baseFgts, VALORES.FGTS,3 as tipo, 'Recisao' as nomeTipo " &
                                                                             "FROM AFPAI09 INNER JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA and AFPAI09.CHAPA = AFPAI07.CHAPA " &
                                                                             "INNER JOIN VALORES ON AFPAI07.CODEMP = VALORES.CODEMP and AFPAI07.CODFIRMA = VALORES.CODFIRMA and AFPAI07.ANO = VALORES.ANO " &
                                                                             "AND AFPAI07.MES = VALORES.MES AND AFPAI07.CHAPA = VALORES.CHAPA WHERE VALORES.CODEMP = @empresa AND VALORES.CODFIRMA = @firma AND VALORES.ano = @ano AND VALORES.mes = @mes and (VALORES.baseFgts > 0 or VALORES.FGTS > 0) and VALORES.Rescisao = 'Sim'", parametrosFolha).ToList
                        lista.AddRange(listaFolha)
                    End If


                    ' Every payroll row yields one report row even when no eSocial line matches,
                    ' in which case the eSocial sums are 0. eSocial lines with no payroll row
                    ' never appear in the report.
                    For Each dct As S5003RelatorioFolha In lista
                        ' The eSocial sums for each payroll row are computed over the whole pool
                        ' of eSocial lines. The cost grows with the number of payroll rows times
                        ' the number of eSocial lines.
                        Dim relatorio = New S5003RelatorioConferencia()

                        ' The eSocial matricula is the payroll chapa, a dash and the establishment
                        ' code: chapa 123 with CodigoEstabelecimento 1 matches "123-1". The CPF
                        ' must match as well, so a worker whose CPF differs between the two
                        ' databases gets 0 on the eSocial side.
                        Dim matricula = dct.matricula & "-" & [Shared].CodigoEstabelecimento

                        ' Both conditions must hold. A line with the right CPF but with a
                        ' matricula from another establishment code, such as "123-2" when
                        ' CodigoEstabelecimento is 1, is not counted.
                        Dim LinhadataEsocial = listaGeralEsocial.Where(Function(x) x.cpf = dct.cpf And x.matricula = matricula).ToList()

                        relatorio.matricula = dct.matricula
                        relatorio.nome = dct.nome
                        relatorio.cpf = dct.cpf
                        relatorio.tipo = dct.tipo
                        relatorio.nomeTipo = dct.nomeTipo
                        ' tipo is the literal set by the payroll query: 1 for monthly, 2 for 13th
                        ' salary, 3 for termination. Any value other than 1 or 3 is summed with
                        ' the 13th salary group.
                        If dct.tipo = 3 Then

                            ' Payroll amounts are copied straight from the single payroll row,
                            ' while the eSocial amounts are sums over several lines. A gap between
                            ' the two columns is what the report shows the user.
                            relatorio.baseCalculoFolha = dct.baseFgts

                            ' The termination group sums tpValor 11, 12, 21, 22 and 23. Codes 11,
                            ' 21 and 23 also count in the monthly group, and 12 and 22 in the 13th
                            ' salary group. A worker with several report rows therefore has the
                            ' same eSocial line summed into more than one. Example: lines with
                            ' tpValor 11 of 1000 and 21 of 500 give 1500 on both the monthly and
                            ' the termination row.
                            relatorio.baseCalculoEsocial = LinhadataEsocial.Where(Function(x) ((x.tpValor = 11 Or x.tpValor = 12 Or x.tpValor = 21 Or x.tpValor = 22 Or x.tpValor = 23))).Sum(Function(z) z.remFGTS)

                            relatorio.funcionalFolha = dct.fgts

                            relatorio.funcionalEsocial = LinhadataEsocial.Where(Function(x) ((x.tpValor = 11 Or x.tpValor = 12 Or x.tpValor = 21 Or x.tpValor = 22 Or x.tpValor = 23))).Sum(Function(z) z.dpsFGTS)

                        ElseIf dct.tipo = 1 Then
                            ' Example: a worker's lines with tpValor 11 of 1000 and 13 of 200 give
                            ' 1200 on the monthly row. A line with tpValor 12 of 300 is left out
                            ' of this row and counts on the 13th salary row instead.
                            relatorio.baseCalculoFolha = dct.baseFgts

                            ' The monthly group sums tpValor 11, 13, 15, 17, 21, 23, 26 and 27. A
                            ' sum over no matching line is 0.
                            relatorio.baseCalculoEsocial = LinhadataEsocial.Where(Function(x) ((x.tpValor = 11 Or x.tpValor = 13 Or x.tpValor = 15 Or x.tpValor = 17 Or x.tpValor = 21 Or x.tpValor = 23 Or x.tpValor = 26 Or x.tpValor = 27))).Sum(Function(z) z.remFGTS)

                            relatorio.funcionalFolha = dct.fgts

                            relatorio.funcionalEsocial = LinhadataEsocial.Where(Function(x) ((x.tpValor = 11 Or x.tpValor = 13 Or x.tpValor = 15 Or x.tpValor = 17 Or x.tpValor = 21 Or x.tpValor = 23 Or x.tpValor = 26 Or x.tpValor = 27))).Sum(Function(z) z.dpsFGTS)
                        Else
                            ' Codes that BuscaTpValorDescricao describes but that fall in none of
                            ' the three groups are never summed into any report row. These include
                            ' 24, 29, 30, 32, 41, 43, 45, 47, 48 and 50.
                            relatorio.baseCalculoFolha = dct.baseFgts

                            ' The 13th salary group sums tpValor 12, 14, 16, 18, 22, 25, 28, 31,
                            ' 42, 44, 46 and 49.
                            relatorio.baseCalculoEsocial = LinhadataEsocial.Where(Function(x) ((x.tpValor = 12 Or x.tpValor = 14 Or x.tpValor = 16 Or x.tpValor = 18 Or x.tpValor = 22 Or x.tpValor = 25 Or x.tpValor = 28 Or x.tpValor = 31 Or x.tpValor = 42 Or x.tpValor = 44 Or x.tpValor = 46 Or x.tpValor = 49))).Sum(Function(z) z.remFGTS)

                            relatorio.funcionalFolha = dct.fgts

                            relatorio.funcionalEsocial = LinhadataEsocial.Where(Function(x) ((x.tpValor = 12 Or x.tpValor = 14 Or x.tpValor = 16 Or x.tpValor = 18 Or x.tpValor = 22 Or x.tpValor = 25 Or x.tpValor = 28 Or x.tpValor = 31 Or x.tpValor = 42 Or x.tpValor = 44 Or x.tpValor = 46 Or x.tpValor = 49))).Sum(Function(z) z.dpsFGTS)
                        End If

                        listaRetorno.Add(relatorio)
                    Next

                    Return listaRetorno

                End Using
            End Using

        Catch ex As Exception
            ' On error this returns an empty list, not Nothing, so callers can bind the result
            ' directly.
            MsgBox(ex.ToString)
            Dim listaRetorno As List(Of S5003RelatorioConferencia) = New List(Of S5003RelatorioConferencia)
            Return listaRetorno
        End Try


    End Function
    ''' <summary>
    ''' Runs the same parse as FiltraDados, but reads the XML from a fixed file on disk. log is a
    ''' fresh LogXml, so its id, usuario, maquina, dataHora and protocolo are defaults, and
    ''' IdESocial comes only from the XML. IDEvento and IDEsocialEvento are empty, so BuscaCpf gets
    ''' an empty table name. A change to the mapping must be made in both parses.
    ''' </summary>
    Public Function FiltraDados2() As S5003Mapping

        Dim S5003 = New S5003Mapping()
        Try

            ' The fresh LogXml serves only to hold the file text. Its other fields keep their
            ' defaults and flow into the header below as usuario, maquina, dataHora, protocolo and
            ' idTipoRetorno.
            Dim log = New LogXml()
            ' ReadAllText loads the whole file at once. A missing file or folder throws, and the
            ' Catch turns that into the message box and Nothing.
            log.xml_retorno = IO.File.ReadAllText("C:\123\Ler.xml")
            Dim doc = XDocument.Parse(log.xml_retorno)
            Dim xdoc = New XmlDocument
            Dim Ds = New DataSet
            ' The DataSet is inferred from this file in the same way as in FiltraDados, so the
            ' generated *_Id counters and the column checks behave the same.
            Ds.ReadXml(doc.CreateReader)

            S5003.IdESocial = log.id
            S5003.versaoEsocial = [Shared].VersaoEsocial
            S5003.tpAmb = [Shared].TipoAmbiente
            S5003.Usuario = log.usuario
            S5003.Maquina = log.maquina
            S5003.dataHora = log.dataHora
            S5003.Protocolo = log.protocolo
            S5003.IDEsocialEvento = ""
            S5003.excluido = False
            S5003.idTipoRetorno = log.IDTipoRetorno
            S5003.IDEvento = ""
            S5003.IDOperacao = OperacaoEvento.INCLUSAO
            ' Cpf starts from BuscaCpf with an empty table name. That query fails and shows its
            ' own message box before this parse continues, and cpfTrab below then sets Cpf.
            S5003.Cpf = BuscaCpf(S5003.IDEvento, S5003.IDEsocialEvento)
            ' nome is looked up only once, here, with the Cpf that BuscaCpf returned. Unlike
            ' FiltraDados, it is not looked up again after cpfTrab, so it keeps the result of this
            ' first lookup.
            S5003.nome = BuscaNomeTrabalhador(S5003.Cpf)
            S5003.verProc = [Shared].VersaoAplicativoEsocial

            Dim dtEvtBasesFGTS As DataTable = Ds.Tables("evtBasesFGTS")
            For Each row As DataRow In dtEvtBasesFGTS.Rows

                ' As in FiltraDados, the event Id from the XML becomes IdESocial before any child
                ' object is built. Because log.id is only a default here, this is the sole source
                ' of the id.
                S5003.IdESocial = row("id").ToString()
            Next

            Dim dtIdeEvento As DataTable = Ds.Tables("ideEvento")
            For Each row As DataRow In dtIdeEvento.Rows
                S5003.nrRecArqBase = row("nrRecArqBase").ToString()
                S5003.numeroRecibo = row("nrRecArqBase").ToString()
                S5003.indApuracao = row("indApuracao")
                S5003.perApur = row("perApur").ToString()
            Next
            Dim dtIdeEmpregador As DataTable = Ds.Tables("ideEmpregador")
            For Each row As DataRow In dtIdeEmpregador.Rows

                S5003.tpInsc = row("tpInsc").ToString()
                S5003.nrInsc = row("nrInsc").ToString()

            Next
            Dim dtIdeTrabalhador As DataTable = Ds.Tables("ideTrabalhador")
            For Each row As DataRow In dtIdeTrabalhador.Rows
                S5003.Cpf = row("cpfTrab").ToString()
            Next

            Dim dtInfoFGTS As DataTable = Ds.Tables("infoFGTS")

            If Not IsNothing(dtInfoFGTS) Then
                ' Each infoFGTS row rebuilds the establishment list, so here too the last row's
                ' establishments are the ones left on the header.
                For Each dtInfoFGTSRow As DataRow In dtInfoFGTS.Rows

                    If (dtInfoFGTSRow.Table.Columns.Contains("infoFGTS_id")) Then
                        If Not String.IsNullOrEmpty(dtInfoFGTSRow("infoFGTS_id")) Then
                            S5003.infoFGTS_id = dtInfoFGTSRow("infoFGTS_id").ToString()
                        Else
                            S5003.infoFGTS_id = Nothing
                        End If
                    End If
                    If (dtInfoFGTSRow.Table.Columns.Contains("dtVenc")) Then
                        If Not String.IsNullOrEmpty(dtInfoFGTSRow("dtVenc")) Then
                            S5003.dtVenc = CDate(dtInfoFGTSRow("dtVenc").ToString())
                        Else
                            S5003.dtVenc = Nothing
                        End If
                    End If

                    Dim listaIdeEstab = New List(Of S5003IdeEstab)
                    Dim dtIdeEstab As DataTable = Ds.Tables("ideEstab")
                    If Not IsNothing(dtIdeEstab) Then
                        For Each dtIdeEstabRow As DataRow In dtIdeEstab.Rows

                            ' Establishments, lotações, workers, infoBaseFGTS rows and bases are
                            ' paired through the same generated counters as in FiltraDados, so the
                            ' upper levels of the tree come out the same for the same document.
                            If dtIdeEstabRow("infoFGTS_id").ToString() = dtInfoFGTSRow("infoFGTS_id").ToString() Then

                                Dim ideEstab = New S5003IdeEstab

                                ideEstab.IdESocial = S5003.IdESocial
                                ideEstab.ideEstab_id = dtIdeEstabRow("ideEstab_id").ToString()
                                If (dtIdeEstabRow.Table.Columns.Contains("infoFgts_id")) Then
                                    ideEstab.infoFgts_id = dtIdeEstabRow("infoFgts_id").ToString()
                                End If
                                If (dtIdeEstabRow.Table.Columns.Contains("tpInsc")) Then
                                    If Not String.IsNullOrEmpty(dtIdeEstabRow("tpInsc")) Then
                                        ideEstab.tpInsc = CInt(dtIdeEstabRow("tpInsc").ToString())
                                    Else
                                        ideEstab.tpInsc = Nothing
                                    End If
                                End If
                                If (dtIdeEstabRow.Table.Columns.Contains("nrInsc")) Then
                                    If Not String.IsNullOrEmpty(dtIdeEstabRow("nrInsc").ToString()) Then
                                        ideEstab.nrInsc = dtIdeEstabRow("nrInsc").ToString()
                                    Else
                                        ideEstab.nrInsc = Nothing
                                    End If
                                End If

                                Dim listaIdeLotacao = New List(Of S5003IdeLotacao)


                                Dim dtIdeLotacao As DataTable = Ds.Tables("ideLotacao")
                                If Not IsNothing(dtIdeLotacao) Then
                                    For Each dtIdeLotacaoRow As DataRow In dtIdeLotacao.Rows
                                        If dtIdeLotacaoRow("ideEstab_id").ToString() = dtIdeEstabRow("ideEstab_id").ToString() Then
                                            Dim ideLotacao = New S5003IdeLotacao

                                            ideLotacao.IdESocial = S5003.IdESocial
                                            ideLotacao.ideEstab_id = dtIdeLotacaoRow("ideEstab_id").ToString()
                                            ideLotacao.ideLotacao_id = dtIdeLotacaoRow("ideLotacao_id").ToString()
                                            If (dtIdeLotacaoRow.Table.Columns.Contains("codLotacao")) Then
                                                If Not String.IsNullOrEmpty(dtIdeLotacaoRow("codLotacao").ToString()) Then
                                                    ideLotacao.codLotacao = dtIdeLotacaoRow("codLotacao").ToString()
                                                Else
                                                    ideLotacao.codLotacao = Nothing
                                                End If
                                            End If
                                            If (dtIdeLotacaoRow.Table.Columns.Contains("tpLotacao")) Then
                                                If Not String.IsNullOrEmpty(dtIdeLotacaoRow("tpLotacao").ToString()) Then
                                                    ideLotacao.tpLotacao = dtIdeLotacaoRow("tpLotacao").ToString()
                                                Else
                                                    ideLotacao.tpLotacao = Nothing
                                                End If
                                            End If
                                            If (dtIdeLotacaoRow.Table.Columns.Contains("tpInsc")) Then
                                                If Not String.IsNullOrEmpty(dtIdeLotacaoRow("tpInsc").ToString()) Then
                                                    ideLotacao.tpInsc = CInt(dtIdeLotacaoRow("tpInsc"))
                                                Else
                                                    ideLotacao.tpInsc = Nothing
                                                End If
                                            End If
                                            If (dtIdeLotacaoRow.Table.Columns.Contains("nrInsc")) Then
                                                If Not String.IsNullOrEmpty(dtIdeLotacaoRow("nrInsc").ToString()) Then
                                                    ideLotacao.nrInsc = CStr(dtIdeLotacaoRow("nrInsc"))
                                                Else
                                                    ideLotacao.nrInsc = Nothing
                                                End If
                                            End If
                                            Dim listaInfoTrabFGTS = New List(Of S5003InfoTrabFGTS)

                                            Dim dtInfoTrabFGTS As DataTable = Ds.Tables("infoTrabFGTS")
                                            If Not IsNothing(dtInfoTrabFGTS) Then
                                                For Each dtInfoTrabFGTSRow As DataRow In dtInfoTrabFGTS.Rows
                                                    If dtInfoTrabFGTSRow("ideLotacao_id").ToString() = dtIdeLotacaoRow("ideLotacao_id").ToString() Then
                                                        Dim infoTrabFGTS = New S5003InfoTrabFGTS

                                                        infoTrabFGTS.IdESocial = S5003.IdESocial
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("infoTrabFGTS_id")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("infoTrabFGTS_id").ToString()) Then
                                                                infoTrabFGTS.infoTrabFGTS_id = dtInfoTrabFGTSRow("infoTrabFGTS_id").ToString()
                                                            Else
                                                                infoTrabFGTS.infoTrabFGTS_id = Nothing
                                                            End If
                                                        End If
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("ideLotacao_id")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("ideLotacao_id").ToString()) Then
                                                                infoTrabFGTS.ideLotacao_id = dtInfoTrabFGTSRow("ideLotacao_id").ToString()
                                                            Else
                                                                infoTrabFGTS.ideLotacao_id = Nothing
                                                            End If
                                                        End If

                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("matricula")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("matricula").ToString()) Then
                                                                infoTrabFGTS.matricula = dtInfoTrabFGTSRow("matricula").ToString()
                                                            Else
                                                                infoTrabFGTS.matricula = Nothing
                                                            End If
                                                        End If
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("codCateg")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("codCateg").ToString()) Then
                                                                infoTrabFGTS.codCateg = CInt(dtInfoTrabFGTSRow("codCateg"))
                                                            Else
                                                                infoTrabFGTS.codCateg = Nothing
                                                            End If
                                                        End If
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("categOrig")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("categOrig").ToString()) Then
                                                                infoTrabFGTS.categOrig = CInt(dtInfoTrabFGTSRow("categOrig"))
                                                            Else
                                                                infoTrabFGTS.categOrig = Nothing
                                                            End If
                                                        End If
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("tpRegTrab")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("tpRegTrab").ToString()) Then
                                                                infoTrabFGTS.tpRegTrab = CInt(dtInfoTrabFGTSRow("tpRegTrab"))
                                                            Else
                                                                infoTrabFGTS.tpRegTrab = Nothing
                                                            End If
                                                        End If
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("remunSuc")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("remunSuc").ToString()) Then
                                                                infoTrabFGTS.remunSuc = dtInfoTrabFGTSRow("remunSuc").ToString()
                                                            Else
                                                                infoTrabFGTS.remunSuc = Nothing
                                                            End If
                                                        End If
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("dtDeslig")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("dtDeslig").ToString()) Then
                                                                ' Dates go through CDate on the raw inferred text,
                                                                ' as in FiltraDados, so the same yyyy-MM-dd values
                                                                ' yield the same dates.
                                                                infoTrabFGTS.dtDeslig = CDate(dtInfoTrabFGTSRow("dtDeslig"))
                                                            Else
                                                                infoTrabFGTS.dtDeslig = Nothing
                                                            End If
                                                        End If
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("mtvDeslig")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("mtvDeslig").ToString()) Then
                                                                infoTrabFGTS.mtvDeslig = dtInfoTrabFGTSRow("mtvDeslig").ToString()
                                                            Else
                                                                infoTrabFGTS.mtvDeslig = Nothing
                                                            End If
                                                        End If
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("dtTerm")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("dtTerm").ToString()) Then
                                                                infoTrabFGTS.dtTerm = CDate(dtInfoTrabFGTSRow("dtTerm"))
                                                            Else
                                                                infoTrabFGTS.dtTerm = Nothing
                                                            End If
                                                        End If
                                                        If (dtInfoTrabFGTSRow.Table.Columns.Contains("mtvDesligTSV")) Then
                                                            If Not String.IsNullOrEmpty(dtInfoTrabFGTSRow("mtvDesligTSV").ToString()) Then
                                                                infoTrabFGTS.mtvDesligTSV = dtInfoTrabFGTSRow("mtvDesligTSV").ToString()
                                                            Else
                                                                infoTrabFGTS.mtvDesligTSV = Nothing
                                                            End If
                                                        End If

                                                        Dim dtsucessaoVinc As DataTable = Ds.Tables("sucessaoVinc")
                                                        If Not IsNothing(dtsucessaoVinc) Then
                                                            For Each dtsucessaoVincRow As DataRow In dtsucessaoVinc.Rows
                                                                If Not String.IsNullOrEmpty(dtsucessaoVincRow("tpInsc").ToString()) Then
                                                                    infoTrabFGTS.tpInsc = CInt(dtsucessaoVincRow("tpInsc").ToString())

                                                                Else
                                                                    infoTrabFGTS.tpInsc = Nothing
                                                                End If
                                                                If Not String.IsNullOrEmpty(dtsucessaoVincRow("nrInsc").ToString()) Then
                                                                    infoTrabFGTS.nrInsc = dtsucessaoVincRow("nrInsc").ToString()

                                                                Else
                                                                    infoTrabFGTS.nrInsc = Nothing
                                                                End If
                                                                If (dtsucessaoVincRow.Table.Columns.Contains("matricAnt")) Then
                                                                    If Not String.IsNullOrEmpty(dtsucessaoVincRow("matricAnt").ToString()) Then
                                                                        infoTrabFGTS.matricAnt = dtsucessaoVincRow("matricAnt").ToString()
                                                                    Else
                                                                        infoTrabFGTS.matricAnt = Nothing
                                                                    End If
                                                                End If
                                                                If Not String.IsNullOrEmpty(dtsucessaoVincRow("dtAdm").ToString()) Then
                                                                    infoTrabFGTS.dtAdm = CDate(dtsucessaoVincRow("dtAdm"))

                                                                Else
                                                                    infoTrabFGTS.dtAdm = Nothing
                                                                End If
                                                            Next
                                                        End If
                                                        Dim dtInfoBaseFGTS As DataTable = Ds.Tables("infoBaseFGTS")
                                                        If Not IsNothing(dtInfoBaseFGTS) Then
                                                            For Each dtInfoBaseFGTSRow As DataRow In dtInfoBaseFGTS.Rows

                                                                ' A worker's bases are gathered only from
                                                                ' infoBaseFGTS rows whose infoTrabFGTS_Id equals the
                                                                ' worker's counter.
                                                                If dtInfoBaseFGTSRow("infoTrabFGTS_id").ToString() = dtInfoTrabFGTSRow("infoTrabFGTS_id").ToString() Then

                                                                    Dim listaBasePerApur = New List(Of S5003BasePerApur)

                                                                    Dim dtBasePerApur As DataTable = Ds.Tables("basePerApur")
                                                                    If Not IsNothing(dtBasePerApur) Then
                                                                        For Each dtBasePerApurRow As DataRow In dtBasePerApur.Rows
                                                                            If dtInfoBaseFGTSRow("infoBaseFGTS_id").ToString() = dtBasePerApurRow("infoBaseFGTS_id").ToString() Then
                                                                                Dim basePerApur = New S5003BasePerApur
                                                                                basePerApur.IdESocial = S5003.IdESocial
                                                                                ' As in FiltraDados, each base stores the worker
                                                                                ' counter as infoBaseFgts_id. ValoresEsocial and the
                                                                                ' report use it to join bases to workers if this
                                                                                ' result is ever stored.
                                                                                basePerApur.infoBaseFgts_id = dtInfoTrabFGTSRow("infoTrabFGTS_id").ToString()

                                                                                If Not String.IsNullOrEmpty(dtBasePerApurRow("tpValor").ToString()) Then
                                                                                    basePerApur.tpValor = dtBasePerApurRow("tpValor")
                                                                                Else
                                                                                    basePerApur.tpValor = Nothing
                                                                                End If
                                                                                If Not String.IsNullOrEmpty(dtBasePerApurRow("indIncid").ToString()) Then
                                                                                    basePerApur.indIncid = dtBasePerApurRow("indIncid")
                                                                                Else
                                                                                    basePerApur.indIncid = Nothing
                                                                                End If
                                                                                If Not String.IsNullOrEmpty(dtBasePerApurRow("remFGTS").ToString()) Then

                                                                                    ' remFGTS and dpsFGTS use the same decimal
                                                                                    ' conversion as in FiltraDados, and empty text
                                                                                    ' becomes Nothing instead of 0.
                                                                                    basePerApur.remFGTS = ExtendedMethods.ConvertStringToDecimalDataObject(CStr(dtBasePerApurRow("remFGTS")))
                                                                                Else
                                                                                    basePerApur.remFGTS = Nothing
                                                                                End If
                                                                                If (dtBasePerApurRow.Table.Columns.Contains("dpsFGTS")) Then
                                                                                    If Not String.IsNullOrEmpty(dtBasePerApurRow("dpsFGTS").ToString()) Then

                                                                                        basePerApur.dpsFGTS = ExtendedMethods.ConvertStringToDecimalDataObject(CStr(dtBasePerApurRow("dpsFGTS")))
                                                                                    Else
                                                                                        basePerApur.dpsFGTS = Nothing
                                                                                    End If
                                                                                End If
                                                                                Dim listaDetRubrSusp = New List(Of S5003DetRubrSusp)

                                                                                Dim dtdetRubrSusp As DataTable = Ds.Tables("detRubrSusp")
                                                                                If Not IsNothing(dtdetRubrSusp) Then
                                                                                    For Each dtdetRubrSuspRow As DataRow In dtdetRubrSusp.Rows
                                                                                        Dim detRubrSusp = New S5003DetRubrSusp
                                                                                        detRubrSusp.IdESocial = S5003.IdESocial
                                                                                        detRubrSusp.detRubrSusp_id = dtdetRubrSuspRow("detRubrSusp_id").ToString()
                                                                                        detRubrSusp.basePerApur_Id = dtdetRubrSuspRow("basePerApur_Id").ToString()


                                                                                        If Not String.IsNullOrEmpty(dtdetRubrSuspRow("codRubr").ToString()) Then
                                                                                            detRubrSusp.codRubr = CStr(dtdetRubrSuspRow("codRubr"))
                                                                                        Else
                                                                                            detRubrSusp.codRubr = Nothing
                                                                                        End If
                                                                                        If Not String.IsNullOrEmpty(dtdetRubrSuspRow("ideTabRubr").ToString()) Then
                                                                                            detRubrSusp.ideTabRubr = CStr(dtdetRubrSuspRow("ideTabRubr"))
                                                                                        Else
                                                                                            detRubrSusp.ideTabRubr = Nothing
                                                                                        End If
                                                                                        If Not String.IsNullOrEmpty(dtdetRubrSuspRow("vrRubr").ToString()) Then

                                                                                            detRubrSusp.vrRubr = ExtendedMethods.ConvertStringToDecimalDataObject(CStr(dtdetRubrSuspRow("vrRubr")))
                                                                                        Else
                                                                                            detRubrSusp.vrRubr = Nothing
                                                                                        End If

                                                                                        Dim listaIdeProcessoFGTS = New List(Of S5003IdeProcessoFGTS)

                                                                                        Dim dtIdeProcessoFGTS As DataTable = Ds.Tables("ideProcessoFGTS")
                                                                                        If Not IsNothing(dtIdeProcessoFGTS) Then
                                                                                            For Each dtIdeProcessoFGTSRow As DataRow In dtIdeProcessoFGTS.Rows
                                                                                                Dim ideProcessoFGTS = New S5003IdeProcessoFGTS

                                                                                                ideProcessoFGTS.IdESocial = S5003.IdESocial
                                                                                                If Not String.IsNullOrEmpty(dtIdeProcessoFGTSRow("detRubrSusp_Id").ToString()) Then
                                                                                                    ideProcessoFGTS.IDdetRubrSusp = dtIdeProcessoFGTSRow("detRubrSusp_Id").ToString()
                                                                                                Else
                                                                                                    ideProcessoFGTS.IDdetRubrSusp = Nothing
                                                                                                End If

                                                                                                If Not String.IsNullOrEmpty(dtIdeProcessoFGTSRow("nrProc").ToString()) Then
                                                                                                    ideProcessoFGTS.nrProc = dtIdeProcessoFGTSRow("nrProc").ToString()
                                                                                                Else
                                                                                                    ideProcessoFGTS.nrProc = Nothing
                                                                                                End If

                                                                                                listaIdeProcessoFGTS.Add(ideProcessoFGTS)
                                                                                            Next
                                                                                        End If
                                                                                        detRubrSusp.listaIdeProcessoFGTS = listaIdeProcessoFGTS
                                                                                        listaDetRubrSusp.Add(detRubrSusp)
                                                                                    Next
                                                                                End If
                                                                                basePerApur.listaDetRubrSusp = listaDetRubrSusp
                                                                                listaBasePerApur.Add(basePerApur)
                                                                            End If
                                                                        Next
                                                                    End If
                                                                    ' The base list is set on the worker inside the
                                                                    ' infoBaseFGTS match, as in FiltraDados. A worker
                                                                    ' without such a row gets no list from here.
                                                                    infoTrabFGTS.listaBasePerApur = listaBasePerApur

                                                                    Dim listaInfoBasePerAntE = New List(Of S5003InfoBasePerAntE)
                                                                    Dim dtInfoBasePerAntE As DataTable = Ds.Tables("infoBasePerAntE")

                                                                    If Not IsNothing(dtInfoBasePerAntE) Then
                                                                        For Each dtInfoBasePerAntERow As DataRow In dtInfoBasePerAntE.Rows
                                                                            Dim infoBasePerAntE = New S5003InfoBasePerAntE
                                                                            infoBasePerAntE.IdESocial = S5003.IdESocial
                                                                            If Not String.IsNullOrEmpty(dtInfoBasePerAntERow("perRef").ToString()) Then
                                                                                infoBasePerAntE.perRef = dtInfoBasePerAntERow("perRef").ToString()
                                                                            Else
                                                                                infoBasePerAntE.perRef = Nothing
                                                                            End If

                                                                            Dim listaBasePerAntE = New List(Of S5003BasePerAntE)

                                                                            Dim dtBasePerAntE As DataTable = Ds.Tables("basePerAntE")
                                                                            If Not IsNothing(dtBasePerAntE) Then
                                                                                For Each dtBasePerAntERow As DataRow In dtBasePerAntE.Rows
                                                                                    Dim basePerAntE = New S5003BasePerAntE
                                                                                    basePerAntE.IdESocial = S5003.IdESocial
                                                                                    If Not String.IsNullOrEmpty(dtBasePerAntERow("tpValorE").ToString()) Then
                                                                                        basePerAntE.tpValorE = CInt(dtBasePerAntERow("tpValorE").ToString())
                                                                                    Else
                                                                                        basePerAntE.tpValorE = Nothing
                                                                                    End If
                                                                                    If Not String.IsNullOrEmpty(dtBasePerAntERow("indIncidE").ToString()) Then
                                                                                        basePerAntE.indIncidE = CInt(dtBasePerAntERow("indIncidE").ToString())
                                                                                    Else
                                                                                        basePerAntE.indIncidE = Nothing
                                                                                    End If

                                                                                    If Not String.IsNullOrEmpty(dtBasePerAntERow("remFGTSE").ToString()) Then
                                                                                        basePerAntE.remFGTSE = ExtendedMethods.ConvertStringToDecimalDataObject(dtBasePerAntERow("remFGTSE").ToString())
                                                                                    Else
                                                                                        basePerAntE.remFGTSE = Nothing
                                                                                    End If

                                                                                    If (dtBasePerAntERow.Table.Columns.Contains("dpsFGTSE")) Then
                                                                                        If Not String.IsNullOrEmpty(dtBasePerAntERow("dpsFGTSE").ToString()) Then
                                                                                            basePerAntE.dpsFGTSE = ExtendedMethods.ConvertStringToDecimalDataObject(dtBasePerAntERow("dpsFGTSE").ToString())
                                                                                        Else
                                                                                            basePerAntE.dpsFGTSE = Nothing
                                                                                        End If
                                                                                    End If

                                                                                    Dim listaDetRubrSuspAnt = New List(Of S5003DetRubrSuspAnt)
                                                                                    Dim dtDetRubrSusp As DataTable = Ds.Tables("detRubrSusp")
                                                                                    If Not IsNothing(dtDetRubrSusp) Then
                                                                                        For Each dtDetRubrSuspRow As DataRow In dtDetRubrSusp.Rows
                                                                                            Dim DetRubrSusp = New S5003DetRubrSuspAnt
                                                                                            DetRubrSusp.IdESocial = S5003.IdESocial
                                                                                            listaDetRubrSuspAnt.Add(DetRubrSusp)
                                                                                        Next
                                                                                    End If
                                                                                    basePerAntE.listaDetRubrSusp = listaDetRubrSuspAnt

                                                                                    listaBasePerAntE.Add(basePerAntE)
                                                                                Next
                                                                            End If
                                                                            infoBasePerAntE.listaBasePerAntE = listaBasePerAntE
                                                                            listaInfoBasePerAntE.Add(infoBasePerAntE)
                                                                        Next
                                                                    End If
                                                                End If
                                                            Next
                                                        End If


                                                        ' Workers are added even when they have no bases,
                                                        ' the same as in FiltraDados.
                                                        listaInfoTrabFGTS.Add(infoTrabFGTS)
                                                    End If
                                                Next

                                            End If
                                            ideLotacao.listaInfoTrabFGTS = listaInfoTrabFGTS
                                            listaIdeLotacao.Add(ideLotacao)
                                        End If

                                    Next
                                End If

                                ideEstab.listaIdeLotacao = listaIdeLotacao

                                listaIdeEstab.Add(ideEstab)
                            End If

                        Next
                    End If
                    ' Only the establishments of the last infoFGTS row end up on the header.
                    S5003.listaIdeEstabLot = listaIdeEstab

                Next
            End If

            ' This method does not call Insert. The mapping is only returned, so nothing from the
            ' file reaches the database unless the caller stores it.
            Return S5003
        Catch ex As Exception
            ' As in FiltraDados, any exception discards the partly built header, so the caller
            ' receives either a complete tree or Nothing.
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
End Class
