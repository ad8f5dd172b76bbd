Imports BraleLio.ModeloXML
Imports Dapper
Partial Public Class S2299Business

    ''' <summary>
    ''' Builds the S-2299 events to send. With no receipt list it compares payroll terminations with
    ''' the S-2299 events already sent and the S-2200 hires, and yields original events (indRetif =
    ''' 1). With a receipt list it yields corrections (indRetif = 2) of those receipts. Any
    ''' exception shows a message box and returns Nothing instead of a list, so callers must check
    ''' for Nothing as well as for an empty list.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2299Mapping)
        ' Everything, from the three list loads to the last lookup, runs inside this Try. A single
        ' failing record therefore stops the whole build, and the Catch below turns it into
        ' Nothing instead of skipping that record.
        Try

            ' One result list is filled by both passes of the comparison mode, or by the receipt
            ' branch alone. Events are appended in the order the payroll records are visited, with
            ' all first-pass events ahead of the second-pass ones.
            Dim esocialList As New List(Of S2299Mapping)
            ' The three lists are loaded once here. Every lookup below works on these snapshots,
            ' so rows written to the database during this call are not seen.
            Dim listaS2299Esocial = New S2299Business().ListESocial()
            ' ListFolha supplies the payroll side. Each record carries the termination fields plus
            ' the nested demonstrative and other-employer lists copied below. It is read through a
            ' fresh S2299Business instance rather than through Me.
            Dim listaS2299Folha = New S2299Business().ListFolha()
            ' The S-2200 list comes from S2200Business and is consulted only by the first pass.
            ' The second pass and the receipt branch never look at the hire event.
            Dim listaS2200Esocial = New S2200Business().ListESocial()
            Dim competencia = [Shared].Ano + "-" + [Shared].Mes + "-01"


            ' Nothing selects the comparison mode. Any list, even an empty one, selects
            ' corrections, and an empty list gives an empty result.
            If IsNothing(listaNumeroRecibo) Then

                If listaS2200Esocial.Count = 0 AndAlso listaS2200Esocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO).Count >= 1 Then
                    Return esocialList
                End If

                ' First pass makes one decision per payroll record. It branches on whether any
                ' S-2299 has been sent at all, then on whether this contract has one.
                For Each Folha In listaS2299Folha
                    ' When no S-2299 has been sent for anyone, each payroll termination is judged
                    ' only against its S-2200.
                    If listaS2299Esocial.Count = 0 Then
                        ' The S-2200 is matched on CPF and IDTrabalhador, so a worker with two
                        ' contracts finds the one of this contract.
                        Dim s2200 = listaS2200Esocial.SingleOrDefault(Function(x) x.Cpf = Folha.cpf And x.IDTrabalhador = Folha.IDTrabalhador)

                        ' A payroll record with no S-2200 for the same CPF and IDTrabalhador is
                        ' dropped here without notice. If two S-2200 rows match, SingleOrDefault
                        ' has already thrown, and the call ends in the Catch with Nothing.
                        If IsNothing(s2200) = False Then

                            ' retorno and lex are plain Booleans, combined with AndAlso below. So
                            ' a rejected S-2200, an excluded one, or one with any other
                            ' idTipoRetorno all stop the record at the same point.
                            Dim retorno = s2200.idTipoRetorno = TipoRetorno.SUCESSO
                            Dim lex = s2200.excluido = False
                            ' A termination is generated only from an S-2200 with idTipoRetorno =
                            ' 1 that is not marked excluido. Any other S-2200 is skipped without
                            ' notice.
                            If retorno = True AndAlso lex = True Then
                                ' ativo is used as a 0/1 flag. The two tests that follow can only
                                ' raise it to 1 and never reset it, so the record qualifies when
                                ' either the matricula match or the IDTrabalhador fallback holds.
                                Dim ativo = 0

                                ' The record qualifies when CPF and matricula both match the
                                ' S-2200 and payroll carries a dtDeslig. A worker with no
                                ' termination date never produces an event.
                                If s2200.Cpf = Folha.cpf And s2200.matricula = Folha.matricula Then

                                    If IsNothing(Folha.dtDeslig) = False Then
                                        ativo = 1
                                    End If
                                End If

                                ' When ContarMatriculaAnterior returns 1, the matricula may differ
                                ' from the S-2200, so the match falls back to IDTrabalhador. Any
                                ' other count leaves only the matricula test above.
                                Dim idTrabalhador = ContarMatriculaAnterior(Folha.IDTrabalhador)

                                ' Worked case: payroll holds matricula 500, the S-2200 holds 480,
                                ' CPF and IDTrabalhador are equal, and dtDeslig is set. The
                                ' matricula test fails, so ativo is still 0. A count of 1 lets
                                ' this fallback set it to 1, while a count of 0 or 2 leaves it at
                                ' 0.
                                If idTrabalhador = 1 Then
                                    ' s2200 was found by this same IDTrabalhador and CPF, so this
                                    ' comparison and the CPF test below are true for any s2200
                                    ' that reached here. The fallback therefore depends only on
                                    ' the count being exactly 1 and on dtDeslig.
                                    Dim idTrabalhadorAntigo = s2200.IDTrabalhador = Folha.IDTrabalhador
                                    If s2200.Cpf = Folha.cpf And idTrabalhadorAntigo = True Then

                                        If IsNothing(Folha.dtDeslig) = False Then
                                            ativo = 1
                                        End If
                                    End If
                                End If

                                ' Only from here on is an event built; everything above only
                                ' decides. A record that fails both tests adds nothing, and the
                                ' loop moves on to the next payroll record.
                                If ativo = 1 Then
                                    ' Each qualifying record gets its own new S2299Mapping, and
                                    ' the nested lists below are new objects as well. No instance
                                    ' is shared between two events in the result.
                                    Dim s2299 As New S2299Mapping
                                    ' 1 sends the event as an original. Corrections are built in
                                    ' the receipt branch, with 2 and nrRecibo.
                                    s2299.indRetif = 1
                                    ' tpAmb, verProc and versaoEsocial are read from [Shared] at
                                    ' build time. Every event in one result therefore carries the
                                    ' same values, whichever branch built it.
                                    s2299.tpAmb = [Shared].TipoAmbiente
                                    ' procEmi 1 marks the event as issued by the employer's own
                                    ' application.
                                    s2299.procEmi = 1
                                    s2299.verProc = [Shared].VersaoAplicativoEsocial
                                    s2299.versaoEsocial = [Shared].VersaoEsocial
                                    ' IDTrabalhador comes from payroll. It is also the key passed
                                    ' below to ContarMatriculaAnterior and
                                    ' RetornaMatriculaAnteriorGeradaEsocial.
                                    s2299.IDTrabalhador = Folha.IDTrabalhador
                                    ' Every event this method builds, original or correction, is
                                    ' marked OperacaoEvento.INCLUSAO.
                                    s2299.IDOperacao = OperacaoEvento.INCLUSAO
                                    ' Usuario and Maquina record the database user from [Shared]
                                    ' and the name of the machine running this code.
                                    s2299.Usuario = [Shared].UsuarioBanco
                                    s2299.Maquina = Environment.MachineName
                                    s2299.tpInsc = 1 '1 – CNPJ; 2 – CPF
                                    ' nrInsc takes only the first 8 characters of the CNPJ, the
                                    ' company root. For the 14-digit CNPJ 12345678000190 this
                                    ' gives 12345678.
                                    s2299.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                                    ' nmTrab and cpf are taken from payroll, not from the matched
                                    ' S-2200. A name changed in payroll after hire goes out in its
                                    ' payroll form.
                                    s2299.nmTrab = Folha.nmTrab
                                    s2299.cpf = Folha.cpf

                                    ' A nonzero count replaces the payroll matricula with the one
                                    ' from RetornaMatriculaAnteriorGeradaEsocial.
                                    Dim idAntigo = ContarMatriculaAnterior(s2299.IDTrabalhador)
                                    ' ContarMatriculaAnterior is called again with the same
                                    ' IDTrabalhador as the matching test above. Example: a count
                                    ' of 0 keeps payroll matricula 500. A count of 1 or 2 sends
                                    ' whatever RetornaMatriculaAnteriorGeradaEsocial returns, even
                                    ' though the fallback match above accepted only a count of
                                    ' exactly 1.
                                    If idAntigo = 0 Then
                                        s2299.matricula = Folha.matricula
                                    Else
                                        s2299.matricula = RetornaMatriculaAnteriorGeradaEsocial(s2299.IDTrabalhador)
                                    End If

                                    s2299.nmTrab = Folha.nmTrab
                                    ' tpRegTrab drives two later decisions, the alimony fields and
                                    ' the severance tree. Any value other than 1 clears the first
                                    ' and leaves the second empty.
                                    s2299.tpRegTrab = Folha.tpRegTrab
                                    s2299.tpRegPrev = Folha.tpRegPrev
                                    ' mtvDeslig, dtDeslig and dtAvPrv are copied as payroll holds
                                    ' them. dtDeslig is the same value the qualifying test
                                    ' required to be present.
                                    s2299.mtvDeslig = Folha.mtvDeslig
                                    s2299.dtDeslig = Folha.dtDeslig
                                    s2299.dtAvPrv = Folha.dtAvPrv

                                    ' The "S" test below reads indPagtoAPI from the event after
                                    ' this copy, so it sees exactly the payroll value.
                                    s2299.indPagtoAPI = Folha.indPagtoAPI
                                    ' The projected end date is copied only when indPagtoAPI is
                                    ' "S". For any other value dtProjFimAPI keeps its default.
                                    If s2299.indPagtoAPI = "S" Then
                                        s2299.dtProjFimAPI = Folha.dtProjFimAPI
                                    End If

                                    ' The alimony fields apply only when tpRegTrab = 1. For any
                                    ' other regime all three are set to Nothing.
                                    If Folha.tpRegTrab = 1 Then
                                        ' Worked example: pensAlim 3 with percAliment 30 and
                                        ' vrAlim 500 keeps both amounts. pensAlim 2 keeps 500 and
                                        ' clears the percentage. pensAlim 0 keeps neither amount,
                                        ' but pensAlim itself is still copied as 0.
                                        s2299.pensAlim = Folha.pensAlim
                                        ' pensAlim 1 and 3 carry a percentage, and 2 and 3 carry a
                                        ' value, so 3 carries both. Any other code leaves both
                                        ' Nothing.
                                        If Folha.pensAlim = 1 Or Folha.pensAlim = 3 Then
                                            s2299.percAliment = Folha.percAliment
                                        Else
                                            s2299.percAliment = Nothing
                                        End If
                                        If Folha.pensAlim = 2 Or Folha.pensAlim = 3 Then
                                            s2299.vrAlim = Folha.vrAlim
                                        Else
                                            s2299.vrAlim = Nothing
                                        End If

                                    Else
                                        s2299.pensAlim = Nothing
                                        s2299.percAliment = Nothing
                                        s2299.vrAlim = Nothing
                                    End If

                                    ' The list is created even when it will stay empty, so
                                    ' listaDmDev on every event built here is a list and never
                                    ' Nothing.
                                    Dim listaDmDev = New List(Of S2299DmDev)

                                    ' Without tpRegTrab = 1 the severance tree goes out as an
                                    ' empty list, not Nothing.
                                    If Folha.tpRegTrab = 1 Then
                                        ' Unlike listaRemunOutrEmpr below, listaDmDev and the two
                                        ' nested lists are looped over with no Nothing check. A
                                        ' Nothing list at any of those levels throws, and the call
                                        ' ends in the Catch with Nothing.
                                        For Each item In Folha.listaDmDev
                                            Dim obj As New S2299DmDev
                                            ' Each demonstrative is rebuilt field by field into a
                                            ' new S2299DmDev. The event graph is assembled from
                                            ' new objects rather than by reusing the payroll
                                            ' objects.
                                            obj.IDTrabalhador = item.IDTrabalhador
                                            ' The eSocial category is appended to ideDmDev so one
                                            ' payroll demonstrative under two categories stays
                                            ' distinct. For example, "15" with category 101
                                            ' becomes "15-101".
                                            obj.ideDmDev = item.ideDmDev & "-" & item.categoriaEsocial

                                            ' Each demonstrative gets its own establishment list,
                                            ' filled from that demonstrative's
                                            ' listaInfoPerApur_IdeEstabLot in payroll order.
                                            Dim listaInfoPerApur_IdeEstabLot = New List(Of S2299InfoPerApur_IdeEstabLot)

                                            For Each InfoPerApur_IdeEstabLot In item.listaInfoPerApur_IdeEstabLot
                                                Dim objInfoPerApur_IdeEstabLot As New S2299InfoPerApur_IdeEstabLot
                                                objInfoPerApur_IdeEstabLot.IDTrabalhador = InfoPerApur_IdeEstabLot.IDTrabalhador
                                                ' At establishment level ideDmDev is copied as it
                                                ' stands, without the category suffix.
                                                objInfoPerApur_IdeEstabLot.ideDmDev = InfoPerApur_IdeEstabLot.ideDmDev
                                                ' tpInsc, nrInsc and codLotacao are the
                                                ' establishment's own values. They are not derived
                                                ' from the event header, which always carries tpInsc
                                                ' 1 and the first eight characters of the employer
                                                ' CNPJ.
                                                objInfoPerApur_IdeEstabLot.tpInsc = InfoPerApur_IdeEstabLot.tpInsc
                                                objInfoPerApur_IdeEstabLot.nrInsc = InfoPerApur_IdeEstabLot.nrInsc
                                                objInfoPerApur_IdeEstabLot.codLotacao = InfoPerApur_IdeEstabLot.codLotacao

                                                Dim listaDetVerbas = New List(Of S2299InfoPerApur_DetVerbas)
                                                ' Every payroll item under this establishment
                                                ' becomes one S2299InfoPerApur_DetVerbas. None is
                                                ' filtered out, even when all three amounts turn out
                                                ' non-positive.
                                                For Each DetVerbas In InfoPerApur_IdeEstabLot.listaDetVerbas
                                                    Dim objlistaDetVerbas As New S2299InfoPerApur_DetVerbas
                                                    objlistaDetVerbas.IDTrabalhador = DetVerbas.IDTrabalhador
                                                    ' Each item gets the same suffix as its parent
                                                    ' demonstrative, so both carry the same key.
                                                    objlistaDetVerbas.ideDmDev = DetVerbas.ideDmDev & "-" & item.categoriaEsocial
                                                    ' codRubr and ideTabRubr are copied without any
                                                    ' check.
                                                    objlistaDetVerbas.codRubr = DetVerbas.codRubr
                                                    objlistaDetVerbas.ideTabRubr = DetVerbas.ideTabRubr
                                                    ' Quantity, factor and value are copied onto the
                                                    ' event only when strictly positive. Zero or
                                                    ' negative amounts are not copied across.
                                                    If DetVerbas.qtdRubr > 0 Then
                                                        objlistaDetVerbas.qtdRubr = DetVerbas.qtdRubr
                                                    Else
                                                        DetVerbas.qtdRubr = Nothing
                                                    End If
                                                    ' Worked example: fatorRubr 1.5 is copied, and 0 or
                                                    ' -2 both become Nothing. Each amount is tested on
                                                    ' its own, so an item can carry a value while its
                                                    ' factor is Nothing.
                                                    If DetVerbas.fatorRubr > 0 Then
                                                        objlistaDetVerbas.fatorRubr = DetVerbas.fatorRubr
                                                    Else
                                                        objlistaDetVerbas.fatorRubr = Nothing
                                                    End If
                                                    If DetVerbas.vrRubr > 0 Then
                                                        objlistaDetVerbas.vrRubr = DetVerbas.vrRubr
                                                    Else
                                                        objlistaDetVerbas.vrRubr = Nothing
                                                    End If
                                                    ' indApurIR and descFolha are copied whatever they
                                                    ' hold.
                                                    objlistaDetVerbas.indApurIR = DetVerbas.indApurIR
                                                    objlistaDetVerbas.descFolha = DetVerbas.descFolha
                                                    listaDetVerbas.Add(objlistaDetVerbas)
                                                Next
                                                ' grauExp is set after the item loop. The loop never
                                                ' reads it, so the order makes no difference.
                                                objInfoPerApur_IdeEstabLot.grauExp = InfoPerApur_IdeEstabLot.grauExp
                                                objInfoPerApur_IdeEstabLot.listaDetVerbas = listaDetVerbas
                                                listaInfoPerApur_IdeEstabLot.Add(objInfoPerApur_IdeEstabLot)
                                            Next
                                            obj.listaInfoPerApur_IdeEstabLot = listaInfoPerApur_IdeEstabLot
                                            ' Demonstratives are appended in payroll order, each
                                            ' with its completed establishment list.
                                            listaDmDev.Add(obj)
                                        Next
                                    End If
                                    s2299.listaDmDev = listaDmDev
                                    ' indMV is copied as stored, and no other field here depends
                                    ' on it.
                                    s2299.indMV = Folha.indMV
                                    Dim listaRemunOutrEmpr As New List(Of S2299RemunOutrEmpr)
                                    ' A Nothing list of other-employer pay still gives the event
                                    ' an empty list.
                                    If IsNothing(Folha.listaRemunOutrEmpr) = False Then

                                        ' Each other-employer entry is rebuilt into a new
                                        ' S2299RemunOutrEmpr, keeping payroll order.
                                        For Each item In Folha.listaRemunOutrEmpr
                                            Dim obj As New S2299RemunOutrEmpr
                                            obj.IDTrabalhador = item.IDTrabalhador
                                            obj.tpInsc = item.tpInsc
                                            obj.nrInsc = item.nrInsc
                                            obj.codCateg = item.codCateg
                                            ' Other-employer pay of zero or below is set to
                                            ' Nothing rather than 0.
                                            If item.vlrRemunOE > 0 Then
                                                ' Worked example: vlrRemunOE 2500 is copied, while 0
                                                ' or -10 becomes Nothing. The entry is still added
                                                ' either way, so the event has as many entries as
                                                ' payroll.
                                                obj.vlrRemunOE = item.vlrRemunOE
                                            Else
                                                obj.vlrRemunOE = Nothing
                                            End If

                                            listaRemunOutrEmpr.Add(obj)
                                        Next
                                    End If
                                    s2299.listaRemunOutrEmpr = listaRemunOutrEmpr

                                    ' Within this first pass, at most one event is added per
                                    ' payroll record.
                                    esocialList.Add(s2299)

                                End If

                            End If

                        End If


                    Else
                        '---tem s2299-----'
                        Dim existS2299 = listaS2299Esocial.Where(Function(x) x.cpf = Folha.cpf And x.IDTrabalhador = Folha.IDTrabalhador).Count
                        ' Some S-2299 has been sent, but none for this contract (CPF and
                        ' IDTrabalhador), so the same rules as the first case apply.
                        If existS2299 = 0 Then
                            ' existS2299 counts every sent S-2299 for this CPF and IDTrabalhador,
                            ' whatever its status or exclusion flag. A contract whose only sent
                            ' event was rejected or excluded therefore skips this block and goes
                            ' to the Else below.
                            Dim s2200 = listaS2200Esocial.SingleOrDefault(Function(x) x.Cpf = Folha.cpf And x.IDTrabalhador = Folha.IDTrabalhador)

                            ' As in the first case, a missing S-2200 drops the record and a
                            ' duplicate one throws.
                            If IsNothing(s2200) = False Then

                                ' Only the S-2200 status and exclusion flag are tested here.
                                ' Nothing about the other contracts that do have an S-2299 affects
                                ' this record.
                                Dim retorno = s2200.idTipoRetorno = TipoRetorno.SUCESSO
                                Dim lex = s2200.excluido = False
                                ' As above, only an accepted (idTipoRetorno = 1), non-excluded
                                ' S-2200 can lead to an event.
                                If retorno = True AndAlso lex = True Then
                                    ' ativo is again raised by either the matricula test or the
                                    ' fallback below, and it is never reset.
                                    Dim ativo = 0

                                    ' This branch also needs a payroll dtDeslig, plus either a
                                    ' matching matricula or the IDTrabalhador fallback below.
                                    If s2200.Cpf = Folha.cpf And s2200.matricula = Folha.matricula Then

                                        If IsNothing(Folha.dtDeslig) = False Then
                                            ativo = 1
                                        End If
                                    End If

                                    ' The count here uses payroll IDTrabalhador, the same key the
                                    ' S-2200 was found by.
                                    Dim idTrabalhador = ContarMatriculaAnterior(Folha.IDTrabalhador)

                                    If idTrabalhador = 1 Then
                                        ' This equality holds for any s2200 found above, so the
                                        ' fallback again reduces to a count of exactly 1 plus a
                                        ' dtDeslig.
                                        Dim idTrabalhadorAntigo = s2200.IDTrabalhador = Folha.IDTrabalhador
                                        If s2200.Cpf = Folha.cpf And idTrabalhadorAntigo = True Then

                                            If IsNothing(Folha.dtDeslig) = False Then
                                                ativo = 1
                                            End If
                                        End If
                                    End If

                                    ' A record that passed neither test adds no event in this
                                    ' branch.
                                    If ativo = 1 Then
                                        Dim s2299 As New S2299Mapping
                                        ' This is still an original event, because no S-2299
                                        ' exists yet for this contract.
                                        s2299.indRetif = 1
                                        ' The header fields are identical to the first case, so
                                        ' events from both branches differ only in the worker data
                                        ' that follows.
                                        s2299.tpAmb = [Shared].TipoAmbiente
                                        s2299.procEmi = 1
                                        s2299.verProc = [Shared].VersaoAplicativoEsocial
                                        s2299.versaoEsocial = [Shared].VersaoEsocial
                                        s2299.IDTrabalhador = Folha.IDTrabalhador
                                        s2299.IDOperacao = OperacaoEvento.INCLUSAO
                                        s2299.Usuario = [Shared].UsuarioBanco
                                        s2299.Maquina = Environment.MachineName
                                        s2299.tpInsc = 1 '1 – CNPJ; 2 – CPF
                                        ' nrInsc is derived again for each event. If
                                        ' [Shared].CNPJEmpregador has fewer than eight characters,
                                        ' Mid returns the whole string.
                                        s2299.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                                        s2299.nmTrab = Folha.nmTrab
                                        ' cpf and nmTrab come from payroll here too.
                                        s2299.cpf = Folha.cpf

                                        ' The matricula source follows the same count as in the
                                        ' first case.
                                        Dim idAntigo = ContarMatriculaAnterior(s2299.IDTrabalhador)
                                        ' Worked example: a count of 0 keeps payroll matricula
                                        ' 500, and any nonzero count uses
                                        ' RetornaMatriculaAnteriorGeradaEsocial for this
                                        ' IDTrabalhador.
                                        If idAntigo = 0 Then
                                            s2299.matricula = Folha.matricula
                                        Else
                                            s2299.matricula = RetornaMatriculaAnteriorGeradaEsocial(s2299.IDTrabalhador)
                                        End If

                                        s2299.nmTrab = Folha.nmTrab
                                        ' The regime value copied here is tested again below for
                                        ' the alimony fields and the severance tree.
                                        s2299.tpRegTrab = Folha.tpRegTrab
                                        s2299.tpRegPrev = Folha.tpRegPrev
                                        s2299.mtvDeslig = Folha.mtvDeslig
                                        s2299.dtDeslig = Folha.dtDeslig
                                        s2299.dtAvPrv = Folha.dtAvPrv

                                        ' indPagtoAPI is copied before the test below, so the
                                        ' event keeps its value even when dtProjFimAPI is left
                                        ' unset.
                                        s2299.indPagtoAPI = Folha.indPagtoAPI
                                        ' The projected end date again depends only on indPagtoAPI
                                        ' being "S".
                                        If s2299.indPagtoAPI = "S" Then
                                            s2299.dtProjFimAPI = Folha.dtProjFimAPI
                                        End If

                                        ' The same pensAlim rules apply: 1 or 3 gives a
                                        ' percentage, 2 or 3 gives a value.
                                        If Folha.tpRegTrab = 1 Then
                                            ' pensAlim is copied only under tpRegTrab 1. Example:
                                            ' pensAlim 1 keeps percAliment and clears vrAlim.
                                            s2299.pensAlim = Folha.pensAlim
                                            If Folha.pensAlim = 1 Or Folha.pensAlim = 3 Then
                                                s2299.percAliment = Folha.percAliment
                                            Else
                                                s2299.percAliment = Nothing
                                            End If
                                            If Folha.pensAlim = 2 Or Folha.pensAlim = 3 Then
                                                s2299.vrAlim = Folha.vrAlim
                                            Else
                                                s2299.vrAlim = Nothing
                                            End If

                                        Else
                                            s2299.pensAlim = Nothing
                                            s2299.percAliment = Nothing
                                            s2299.vrAlim = Nothing
                                        End If

                                        ' This list ends up empty unless tpRegTrab is 1, and it is
                                        ' assigned to the event either way.
                                        Dim listaDmDev = New List(Of S2299DmDev)

                                        ' In this branch the severance tree is copied when
                                        ' tpRegTrab = 1.
                                        If Folha.tpRegTrab = 1 Then
                                            ' The nested payroll lists are looped over without a
                                            ' Nothing check here as well.
                                            For Each item In Folha.listaDmDev
                                                Dim obj As New S2299DmDev
                                                obj.IDTrabalhador = item.IDTrabalhador
                                                ' Worked example: ideDmDev "7" with categoriaEsocial
                                                ' 103 becomes "7-103". The same suffix is later
                                                ' added to every item under this demonstrative.
                                                obj.ideDmDev = item.ideDmDev & "-" & item.categoriaEsocial

                                                Dim listaInfoPerApur_IdeEstabLot = New List(Of S2299InfoPerApur_IdeEstabLot)

                                                For Each InfoPerApur_IdeEstabLot In item.listaInfoPerApur_IdeEstabLot
                                                    Dim objInfoPerApur_IdeEstabLot As New S2299InfoPerApur_IdeEstabLot
                                                    objInfoPerApur_IdeEstabLot.IDTrabalhador = InfoPerApur_IdeEstabLot.IDTrabalhador
                                                    ' The establishment keeps the bare payroll key.
                                                    ' Under demonstrative "7-103", for example, the
                                                    ' establishment still reads "7".
                                                    objInfoPerApur_IdeEstabLot.ideDmDev = InfoPerApur_IdeEstabLot.ideDmDev
                                                    objInfoPerApur_IdeEstabLot.tpInsc = InfoPerApur_IdeEstabLot.tpInsc
                                                    objInfoPerApur_IdeEstabLot.nrInsc = InfoPerApur_IdeEstabLot.nrInsc
                                                    objInfoPerApur_IdeEstabLot.codLotacao = InfoPerApur_IdeEstabLot.codLotacao

                                                    Dim listaDetVerbas = New List(Of S2299InfoPerApur_DetVerbas)
                                                    For Each DetVerbas In InfoPerApur_IdeEstabLot.listaDetVerbas
                                                        Dim objlistaDetVerbas As New S2299InfoPerApur_DetVerbas
                                                        objlistaDetVerbas.IDTrabalhador = DetVerbas.IDTrabalhador
                                                        ' The suffix matches the one given to the parent
                                                        ' demonstrative two levels up.
                                                        objlistaDetVerbas.ideDmDev = DetVerbas.ideDmDev & "-" & item.categoriaEsocial
                                                        ' Rubric identifiers are copied unchanged.
                                                        objlistaDetVerbas.codRubr = DetVerbas.codRubr
                                                        objlistaDetVerbas.ideTabRubr = DetVerbas.ideTabRubr
                                                        ' Only strictly positive quantity, factor and value
                                                        ' are copied onto the event.
                                                        If DetVerbas.qtdRubr > 0 Then
                                                            objlistaDetVerbas.qtdRubr = DetVerbas.qtdRubr
                                                        Else
                                                            DetVerbas.qtdRubr = Nothing
                                                        End If
                                                        ' A factor of exactly 0 counts as non-positive and
                                                        ' goes out as Nothing.
                                                        If DetVerbas.fatorRubr > 0 Then
                                                            objlistaDetVerbas.fatorRubr = DetVerbas.fatorRubr
                                                        Else
                                                            objlistaDetVerbas.fatorRubr = Nothing
                                                        End If
                                                        ' vrRubr follows the same rule. Example: 0.01 is
                                                        ' copied and 0 becomes Nothing.
                                                        If DetVerbas.vrRubr > 0 Then
                                                            objlistaDetVerbas.vrRubr = DetVerbas.vrRubr
                                                        Else
                                                            objlistaDetVerbas.vrRubr = Nothing
                                                        End If
                                                        ' indApurIR and descFolha are copied whatever their
                                                        ' value.
                                                        objlistaDetVerbas.indApurIR = DetVerbas.indApurIR
                                                        objlistaDetVerbas.descFolha = DetVerbas.descFolha
                                                        listaDetVerbas.Add(objlistaDetVerbas)
                                                    Next
                                                    ' grauExp and the finished item list are set on the
                                                    ' establishment before it is appended.
                                                    objInfoPerApur_IdeEstabLot.grauExp = InfoPerApur_IdeEstabLot.grauExp
                                                    objInfoPerApur_IdeEstabLot.listaDetVerbas = listaDetVerbas
                                                    listaInfoPerApur_IdeEstabLot.Add(objInfoPerApur_IdeEstabLot)
                                                Next
                                                obj.listaInfoPerApur_IdeEstabLot = listaInfoPerApur_IdeEstabLot
                                                ' The demonstrative goes into the event list in
                                                ' payroll order.
                                                listaDmDev.Add(obj)
                                            Next
                                        End If
                                        s2299.listaDmDev = listaDmDev
                                        ' indMV is copied as stored.
                                        s2299.indMV = Folha.indMV
                                        Dim listaRemunOutrEmpr As New List(Of S2299RemunOutrEmpr)
                                        ' A Nothing other-employer list leaves the event with the
                                        ' empty list created just above.
                                        If IsNothing(Folha.listaRemunOutrEmpr) = False Then

                                            For Each item In Folha.listaRemunOutrEmpr
                                                Dim obj As New S2299RemunOutrEmpr
                                                ' Registration and category are copied; only the
                                                ' amount below is filtered.
                                                obj.IDTrabalhador = item.IDTrabalhador
                                                obj.tpInsc = item.tpInsc
                                                obj.nrInsc = item.nrInsc
                                                obj.codCateg = item.codCateg
                                                ' Non-positive other-employer pay becomes Nothing.
                                                If item.vlrRemunOE > 0 Then
                                                    obj.vlrRemunOE = item.vlrRemunOE
                                                Else
                                                    obj.vlrRemunOE = Nothing
                                                End If

                                                ' Every entry is appended, including one whose
                                                ' amount became Nothing.
                                                listaRemunOutrEmpr.Add(obj)
                                            Next
                                        End If
                                        s2299.listaRemunOutrEmpr = listaRemunOutrEmpr

                                        ' This branch adds at most one event per payroll record.
                                        esocialList.Add(s2299)

                                    End If

                                End If
                            End If

                        Else
                            ' This contract already has a sent S-2299.
                            Dim s2299Existe = listaS2299Esocial.SingleOrDefault(Function(x) x.cpf = Folha.cpf And x.IDTrabalhador = Folha.IDTrabalhador)
                            ' existS2299 counted at least one row with this same predicate, so
                            ' this lookup returns a row. With two or more matching rows
                            ' SingleOrDefault throws instead, and the call returns Nothing.
                            If IsNothing(s2299Existe) = False Then

                                ' The status tested here is that of the earlier S-2299, not of the
                                ' S-2200. A rejected or excluded earlier event leaves this branch
                                ' and is picked up by the second pass.
                                Dim retorno = s2299Existe.idTipoRetorno = TipoRetorno.SUCESSO
                                Dim lex = s2299Existe.excluido = False
                                ' Only a sent event that came back with idTipoRetorno = 1 and is
                                ' not excluded is compared here.
                                If retorno = True AndAlso lex = True Then
                                    ' ativo is raised by a changed date under either match rule
                                    ' below.
                                    Dim ativo = 0

                                    ' CPF already matches through the lookup, so this reduces to
                                    ' comparing matricula with the sent event. Unlike the earlier
                                    ' branches, it does not test that payroll has a dtDeslig.
                                    If s2299Existe.cpf = Folha.cpf And s2299Existe.matricula = Folha.matricula Then

                                        ' A new original is built only when the payroll
                                        ' termination date differs from the one already sent. An
                                        ' unchanged date produces nothing.
                                        If s2299Existe.dtDeslig <> Folha.dtDeslig Then
                                            ' Worked example: the sent event holds one dtDeslig
                                            ' and payroll now holds a later one, so ativo becomes
                                            ' 1. Equal values leave it 0, and the contract
                                            ' produces no event on this run.
                                            ativo = 1
                                        End If
                                    End If

                                    ' The count again decides whether the IDTrabalhador fallback
                                    ' applies.
                                    Dim idTrabalhador = ContarMatriculaAnterior(Folha.IDTrabalhador)

                                    ' With a previous registration counted, the match is on
                                    ' IDTrabalhador, and the date test is the same.
                                    If idTrabalhador = 1 Then
                                        ' This holds for the s2299Existe found by this
                                        ' IDTrabalhador, so with a count of 1 only the date
                                        ' comparison remains.
                                        Dim idTrabalhadorAntigo = s2299Existe.IDTrabalhador = Folha.IDTrabalhador
                                        If s2299Existe.cpf = Folha.cpf And idTrabalhadorAntigo = True Then

                                            If s2299Existe.dtDeslig <> Folha.dtDeslig Then
                                                ativo = 1
                                            End If
                                        End If
                                    End If

                                    ' Only a changed termination date leads past this point in
                                    ' this branch.
                                    If ativo = 1 Then
                                        Dim s2299 As New S2299Mapping
                                        ' The changed termination still goes out with indRetif =
                                        ' 1, as a new original and not as a correction of the
                                        ' earlier receipt.
                                        s2299.indRetif = 1
                                        ' The header matches the other branches, including procEmi
                                        ' 1 and OperacaoEvento.INCLUSAO.
                                        s2299.tpAmb = [Shared].TipoAmbiente
                                        s2299.procEmi = 1
                                        s2299.verProc = [Shared].VersaoAplicativoEsocial
                                        s2299.versaoEsocial = [Shared].VersaoEsocial
                                        s2299.IDTrabalhador = Folha.IDTrabalhador
                                        s2299.IDOperacao = OperacaoEvento.INCLUSAO
                                        s2299.Usuario = [Shared].UsuarioBanco
                                        s2299.Maquina = Environment.MachineName
                                        s2299.tpInsc = 1 '1 – CNPJ; 2 – CPF
                                        ' nrInsc is again the first eight characters of
                                        ' [Shared].CNPJEmpregador.
                                        s2299.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                                        s2299.nmTrab = Folha.nmTrab
                                        ' The worker's CPF and name come from payroll, not from
                                        ' the earlier event.
                                        s2299.cpf = Folha.cpf

                                        ' The matricula source follows the same count as the other
                                        ' branches.
                                        Dim idAntigo = ContarMatriculaAnterior(s2299.IDTrabalhador)
                                        ' The matricula on the new event is not taken from
                                        ' s2299Existe. It follows the count, as in the other
                                        ' branches.
                                        If idAntigo = 0 Then
                                            s2299.matricula = Folha.matricula
                                        Else
                                            s2299.matricula = RetornaMatriculaAnteriorGeradaEsocial(s2299.IDTrabalhador)
                                        End If

                                        s2299.nmTrab = Folha.nmTrab
                                        ' All termination fields come from payroll. None is
                                        ' carried over from the earlier event being compared.
                                        s2299.tpRegTrab = Folha.tpRegTrab
                                        s2299.tpRegPrev = Folha.tpRegPrev
                                        s2299.mtvDeslig = Folha.mtvDeslig
                                        s2299.dtDeslig = Folha.dtDeslig
                                        s2299.dtAvPrv = Folha.dtAvPrv

                                        ' The projected end date is again tied to indPagtoAPI "S".
                                        s2299.indPagtoAPI = Folha.indPagtoAPI
                                        ' The projected end date is copied only when indPagtoAPI
                                        ' is "S".
                                        If s2299.indPagtoAPI = "S" Then
                                            s2299.dtProjFimAPI = Folha.dtProjFimAPI
                                        End If

                                        ' pensAlim 1 or 3 gives a percentage, 2 or 3 gives a
                                        ' value, and other regimes clear all three.
                                        If Folha.tpRegTrab = 1 Then
                                            ' Worked example: pensAlim 3 keeps both percAliment
                                            ' and vrAlim, while pensAlim 1 keeps only the
                                            ' percentage.
                                            s2299.pensAlim = Folha.pensAlim
                                            If Folha.pensAlim = 1 Or Folha.pensAlim = 3 Then
                                                s2299.percAliment = Folha.percAliment
                                            Else
                                                s2299.percAliment = Nothing
                                            End If
                                            If Folha.pensAlim = 2 Or Folha.pensAlim = 3 Then
                                                s2299.vrAlim = Folha.vrAlim
                                            Else
                                                s2299.vrAlim = Nothing
                                            End If

                                        Else
                                            s2299.pensAlim = Nothing
                                            s2299.percAliment = Nothing
                                            s2299.vrAlim = Nothing
                                        End If

                                        ' The severance tree is rebuilt from payroll in full.
                                        ' Nothing is reused from the earlier event.
                                        Dim listaDmDev = New List(Of S2299DmDev)

                                        ' As in the branch above, the severance tree here depends
                                        ' on tpRegTrab = 1.
                                        If Folha.tpRegTrab = 1 Then
                                            ' A Nothing listaDmDev under tpRegTrab 1 throws here.
                                            For Each item In Folha.listaDmDev
                                                Dim obj As New S2299DmDev
                                                obj.IDTrabalhador = item.IDTrabalhador
                                                ' The same category suffix keeps keys consistent
                                                ' with the events built by the other branches.
                                                obj.ideDmDev = item.ideDmDev & "-" & item.categoriaEsocial

                                                Dim listaInfoPerApur_IdeEstabLot = New List(Of S2299InfoPerApur_IdeEstabLot)

                                                For Each InfoPerApur_IdeEstabLot In item.listaInfoPerApur_IdeEstabLot
                                                    Dim objInfoPerApur_IdeEstabLot As New S2299InfoPerApur_IdeEstabLot
                                                    objInfoPerApur_IdeEstabLot.IDTrabalhador = InfoPerApur_IdeEstabLot.IDTrabalhador
                                                    ' The establishment keeps the payroll key without
                                                    ' the suffix.
                                                    objInfoPerApur_IdeEstabLot.ideDmDev = InfoPerApur_IdeEstabLot.ideDmDev
                                                    objInfoPerApur_IdeEstabLot.tpInsc = InfoPerApur_IdeEstabLot.tpInsc
                                                    objInfoPerApur_IdeEstabLot.nrInsc = InfoPerApur_IdeEstabLot.nrInsc
                                                    objInfoPerApur_IdeEstabLot.codLotacao = InfoPerApur_IdeEstabLot.codLotacao

                                                    Dim listaDetVerbas = New List(Of S2299InfoPerApur_DetVerbas)
                                                    For Each DetVerbas In InfoPerApur_IdeEstabLot.listaDetVerbas
                                                        Dim objlistaDetVerbas As New S2299InfoPerApur_DetVerbas
                                                        objlistaDetVerbas.IDTrabalhador = DetVerbas.IDTrabalhador
                                                        ' The item key matches its parent demonstrative's
                                                        ' key, e.g. "7-103" under "7-103".
                                                        objlistaDetVerbas.ideDmDev = DetVerbas.ideDmDev & "-" & item.categoriaEsocial
                                                        objlistaDetVerbas.codRubr = DetVerbas.codRubr
                                                        objlistaDetVerbas.ideTabRubr = DetVerbas.ideTabRubr
                                                        ' Strictly positive amounts only; others are not
                                                        ' copied as numbers.
                                                        If DetVerbas.qtdRubr > 0 Then
                                                            objlistaDetVerbas.qtdRubr = DetVerbas.qtdRubr
                                                        Else
                                                            DetVerbas.qtdRubr = Nothing
                                                        End If
                                                        ' Non-positive factors become Nothing; the same rule
                                                        ' holds for vrRubr below.
                                                        If DetVerbas.fatorRubr > 0 Then
                                                            objlistaDetVerbas.fatorRubr = DetVerbas.fatorRubr
                                                        Else
                                                            objlistaDetVerbas.fatorRubr = Nothing
                                                        End If
                                                        If DetVerbas.vrRubr > 0 Then
                                                            objlistaDetVerbas.vrRubr = DetVerbas.vrRubr
                                                        Else
                                                            objlistaDetVerbas.vrRubr = Nothing
                                                        End If
                                                        ' Descriptive fields are copied unchanged.
                                                        objlistaDetVerbas.indApurIR = DetVerbas.indApurIR
                                                        objlistaDetVerbas.descFolha = DetVerbas.descFolha
                                                        listaDetVerbas.Add(objlistaDetVerbas)
                                                    Next
                                                    ' grauExp is copied from the payroll establishment.
                                                    objInfoPerApur_IdeEstabLot.grauExp = InfoPerApur_IdeEstabLot.grauExp
                                                    objInfoPerApur_IdeEstabLot.listaDetVerbas = listaDetVerbas
                                                    listaInfoPerApur_IdeEstabLot.Add(objInfoPerApur_IdeEstabLot)
                                                Next
                                                obj.listaInfoPerApur_IdeEstabLot = listaInfoPerApur_IdeEstabLot
                                                listaDmDev.Add(obj)
                                            Next
                                        End If
                                        s2299.listaDmDev = listaDmDev
                                        ' indMV is copied as stored.
                                        s2299.indMV = Folha.indMV
                                        Dim listaRemunOutrEmpr As New List(Of S2299RemunOutrEmpr)
                                        ' A Nothing list yields the empty list created above.
                                        If IsNothing(Folha.listaRemunOutrEmpr) = False Then

                                            For Each item In Folha.listaRemunOutrEmpr
                                                Dim obj As New S2299RemunOutrEmpr
                                                obj.IDTrabalhador = item.IDTrabalhador
                                                obj.tpInsc = item.tpInsc
                                                obj.nrInsc = item.nrInsc
                                                obj.codCateg = item.codCateg
                                                ' Other-employer pay of zero or below is set to
                                                ' Nothing.
                                                If item.vlrRemunOE > 0 Then
                                                    ' A positive amount is copied as is; otherwise the
                                                    ' field is set to Nothing.
                                                    obj.vlrRemunOE = item.vlrRemunOE
                                                Else
                                                    obj.vlrRemunOE = Nothing
                                                End If

                                                listaRemunOutrEmpr.Add(obj)
                                            Next
                                        End If
                                        s2299.listaRemunOutrEmpr = listaRemunOutrEmpr

                                        ' This branch also adds at most one event per payroll
                                        ' record.
                                        esocialList.Add(s2299)

                                    End If

                                End If
                            Else
                                Dim retorno = s2299Existe.idTipoRetorno = TipoRetorno.SUCESSO
                                Dim lex = s2299Existe.excluido = True
                                If retorno = True AndAlso lex = True Then
                                    Dim s2200 = listaS2200Esocial.SingleOrDefault(Function(x) x.Cpf = Folha.cpf And x.IDTrabalhador = Folha.IDTrabalhador)

                                    If IsNothing(s2200) = False Then

                                        Dim retorno2 = s2200.idTipoRetorno = TipoRetorno.SUCESSO
                                        Dim lex2 = s2200.excluido = False
                                        If retorno2 = True AndAlso lex2 = True Then
                                            Dim ativo = 0

                                            ' An earlier event that is marked excluded also
                                            ' qualifies here, even when its date is unchanged.
                                            If s2299Existe.cpf = Folha.cpf And s2299Existe.matricula = Folha.matricula Then

                                                If s2299Existe.dtDeslig <> Folha.dtDeslig Or s2299Existe.excluido = True Then
                                                    ativo = 1
                                                End If
                                            End If

                                            Dim idTrabalhador = ContarMatriculaAnterior(Folha.IDTrabalhador)

                                            If idTrabalhador = 1 Then
                                                Dim idTrabalhadorAntigo = s2299Existe.IDTrabalhador = Folha.IDTrabalhador
                                                If s2299Existe.cpf = Folha.cpf And idTrabalhadorAntigo = True Then

                                                    If s2299Existe.dtDeslig <> Folha.dtDeslig Or s2299Existe.excluido = True Then
                                                        ativo = 1
                                                    End If
                                                End If
                                            End If

                                            If ativo = 1 Then
                                                Dim s2299 As New S2299Mapping
                                                ' The replacement for the excluded event goes out as
                                                ' an original.
                                                s2299.indRetif = 1
                                                s2299.tpAmb = [Shared].TipoAmbiente
                                                s2299.procEmi = 1
                                                s2299.verProc = [Shared].VersaoAplicativoEsocial
                                                s2299.versaoEsocial = [Shared].VersaoEsocial
                                                s2299.IDTrabalhador = Folha.IDTrabalhador
                                                s2299.IDOperacao = OperacaoEvento.INCLUSAO
                                                s2299.Usuario = [Shared].UsuarioBanco
                                                s2299.Maquina = Environment.MachineName
                                                s2299.tpInsc = 1 '1 – CNPJ; 2 – CPF
                                                s2299.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                                                s2299.nmTrab = Folha.nmTrab
                                                s2299.cpf = Folha.cpf

                                                Dim idAntigo = ContarMatriculaAnterior(s2299.IDTrabalhador)
                                                If idAntigo = 0 Then
                                                    s2299.matricula = Folha.matricula
                                                Else
                                                    s2299.matricula = RetornaMatriculaAnteriorGeradaEsocial(s2299.IDTrabalhador)
                                                End If

                                                s2299.nmTrab = Folha.nmTrab
                                                s2299.tpRegTrab = Folha.tpRegTrab
                                                s2299.tpRegPrev = Folha.tpRegPrev
                                                s2299.mtvDeslig = Folha.mtvDeslig
                                                s2299.dtDeslig = Folha.dtDeslig
                                                s2299.dtAvPrv = Folha.dtAvPrv

                                                s2299.indPagtoAPI = Folha.indPagtoAPI
                                                ' The projected end date is set only when
                                                ' indPagtoAPI is "S".
                                                If s2299.indPagtoAPI = "S" Then
                                                    s2299.dtProjFimAPI = Folha.dtProjFimAPI
                                                End If

                                                ' The same pensAlim split applies: percentage for 1
                                                ' or 3, value for 2 or 3.
                                                If Folha.tpRegTrab = 1 Then
                                                    s2299.pensAlim = Folha.pensAlim
                                                    If Folha.pensAlim = 1 Or Folha.pensAlim = 3 Then
                                                        s2299.percAliment = Folha.percAliment
                                                    Else
                                                        s2299.percAliment = Nothing
                                                    End If
                                                    If Folha.pensAlim = 2 Or Folha.pensAlim = 3 Then
                                                        s2299.vrAlim = Folha.vrAlim
                                                    Else
                                                        s2299.vrAlim = Nothing
                                                    End If

                                                Else
                                                    s2299.pensAlim = Nothing
                                                    s2299.percAliment = Nothing
                                                    s2299.vrAlim = Nothing
                                                End If

                                                Dim listaDmDev = New List(Of S2299DmDev)

                                                ' The severance tree is copied only when tpRegTrab =
                                                ' 1.
                                                If Folha.tpRegTrab = 1 Then
                                                    For Each item In Folha.listaDmDev
                                                        Dim obj As New S2299DmDev
                                                        obj.IDTrabalhador = item.IDTrabalhador
                                                        obj.ideDmDev = item.ideDmDev & "-" & item.categoriaEsocial

                                                        Dim listaInfoPerApur_IdeEstabLot = New List(Of S2299InfoPerApur_IdeEstabLot)

                                                        For Each InfoPerApur_IdeEstabLot In item.listaInfoPerApur_IdeEstabLot
                                                            Dim objInfoPerApur_IdeEstabLot As New S2299InfoPerApur_IdeEstabLot
                                                            objInfoPerApur_IdeEstabLot.IDTrabalhador = InfoPerApur_IdeEstabLot.IDTrabalhador
                                                            objInfoPerApur_IdeEstabLot.ideDmDev = InfoPerApur_IdeEstabLot.ideDmDev
                                                            objInfoPerApur_IdeEstabLot.tpInsc = InfoPerApur_IdeEstabLot.tpInsc
                                                            objInfoPerApur_IdeEstabLot.nrInsc = InfoPerApur_IdeEstabLot.nrInsc
                                                            objInfoPerApur_IdeEstabLot.codLotacao = InfoPerApur_IdeEstabLot.codLotacao

                                                            Dim listaDetVerbas = New List(Of S2299InfoPerApur_DetVerbas)
                                                            For Each DetVerbas In InfoPerApur_IdeEstabLot.listaDetVerbas
                                                                Dim objlistaDetVerbas As New S2299InfoPerApur_DetVerbas
                                                                objlistaDetVerbas.IDTrabalhador = DetVerbas.ideDmDev & "-" & item.categoriaEsocial
                                                                objlistaDetVerbas.ideDmDev = DetVerbas.ideDmDev
                                                                objlistaDetVerbas.codRubr = DetVerbas.codRubr
                                                                objlistaDetVerbas.ideTabRubr = DetVerbas.ideTabRubr
                                                                ' Only strictly positive amounts are copied onto the
                                                                ' event.
                                                                If DetVerbas.qtdRubr > 0 Then
                                                                    objlistaDetVerbas.qtdRubr = DetVerbas.qtdRubr
                                                                Else
                                                                    DetVerbas.qtdRubr = Nothing
                                                                End If
                                                                If DetVerbas.fatorRubr > 0 Then
                                                                    objlistaDetVerbas.fatorRubr = DetVerbas.fatorRubr
                                                                Else
                                                                    objlistaDetVerbas.fatorRubr = Nothing
                                                                End If
                                                                If DetVerbas.vrRubr > 0 Then
                                                                    objlistaDetVerbas.vrRubr = DetVerbas.vrRubr
                                                                Else
                                                                    objlistaDetVerbas.vrRubr = Nothing
                                                                End If
                                                                objlistaDetVerbas.indApurIR = DetVerbas.indApurIR
                                                                objlistaDetVerbas.descFolha = DetVerbas.descFolha
                                                                listaDetVerbas.Add(objlistaDetVerbas)
                                                            Next
                                                            objInfoPerApur_IdeEstabLot.grauExp = InfoPerApur_IdeEstabLot.grauExp
                                                            objInfoPerApur_IdeEstabLot.listaDetVerbas = listaDetVerbas
                                                            listaInfoPerApur_IdeEstabLot.Add(objInfoPerApur_IdeEstabLot)
                                                        Next
                                                        obj.listaInfoPerApur_IdeEstabLot = listaInfoPerApur_IdeEstabLot
                                                        listaDmDev.Add(obj)
                                                    Next
                                                End If
                                                s2299.listaDmDev = listaDmDev
                                                s2299.indMV = Folha.indMV
                                                Dim listaRemunOutrEmpr As New List(Of S2299RemunOutrEmpr)
                                                If IsNothing(Folha.listaRemunOutrEmpr) = False Then

                                                    For Each item In Folha.listaRemunOutrEmpr
                                                        Dim obj As New S2299RemunOutrEmpr
                                                        obj.IDTrabalhador = item.IDTrabalhador
                                                        obj.tpInsc = item.tpInsc
                                                        obj.nrInsc = item.nrInsc
                                                        obj.codCateg = item.codCateg
                                                        ' Non-positive other-employer pay is set to Nothing.
                                                        If item.vlrRemunOE > 0 Then
                                                            obj.vlrRemunOE = item.vlrRemunOE
                                                        Else
                                                            obj.vlrRemunOE = Nothing
                                                        End If

                                                        listaRemunOutrEmpr.Add(obj)
                                                    Next
                                                End If
                                                s2299.listaRemunOutrEmpr = listaRemunOutrEmpr

                                                esocialList.Add(s2299)

                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        End If


                    End If

                Next

                ' Second pass covers payroll records whose sent S-2299 came back with
                ' idTipoRetorno = 2 or is marked excluded. These are built again as originals
                ' while payroll still has a termination date.
                For Each Esocial In listaS2299Folha

                    ' A record with a sent S-2299 is handled in at most one pass. SUCESSO and not
                    ' excluded is handled only in the first pass, REJEITADOS or excluded only
                    ' here, and any other status in neither. Two sent rows for the same CPF and
                    ' IDTrabalhador make this SingleOrDefault throw.
                    Dim s2299 = listaS2299Esocial.SingleOrDefault(Function(x) x.cpf = Esocial.cpf And x.IDTrabalhador = Esocial.IDTrabalhador)

                    ' A payroll record with no sent S-2299 is skipped here; the first pass already
                    ' decided about it.
                    If IsNothing(s2299) = False Then
                        ' Worked example: a sent event with REJEITADOS and excluido False
                        ' qualifies, as does one with SUCESSO and excluido True. One with SUCESSO
                        ' and excluido False fails both tests.
                        Dim retorno = s2299.idTipoRetorno = TipoRetorno.REJEITADOS
                        Dim lex = s2299.excluido = True
                        ' OrElse means either condition alone is enough, unlike the AndAlso tests
                        ' of the first pass.
                        If retorno = True OrElse lex = True Then
                            ' ativo starts at 0 and is raised by either test below.
                            Dim ativo = 0

                            ' CPF, matricula and a termination date must all hold together here.
                            If s2299.cpf = Esocial.cpf And s2299.matricula = Esocial.matricula And IsNothing(Esocial.dtDeslig) = False Then
                                ' In this pass all three conditions sit in one If, so a missing
                                ' dtDeslig fails the matricula route at once.
                                ativo = 1
                            End If

                            ' Worked example: a rejected sent event holds matricula 480 and
                            ' payroll holds 500, with the same CPF and IDTrabalhador and dtDeslig
                            ' set. The combined test fails, and only a count of exactly 1 lets
                            ' this fallback set ativo.
                            Dim idTrabalhador = ContarMatriculaAnterior(Esocial.IDTrabalhador)

                            ' With a previous registration counted, a matching IDTrabalhador and a
                            ' termination date are enough.
                            If idTrabalhador = 1 Then
                                ' s2299 was found by this IDTrabalhador and CPF, so this equality
                                ' and the CPF test always hold here.
                                Dim idTrabalhadorAntigo = s2299.IDTrabalhador = Esocial.IDTrabalhador
                                If s2299.cpf = Esocial.cpf And idTrabalhadorAntigo = True Then

                                    If IsNothing(Esocial.dtDeslig) = False Then
                                        ativo = 1
                                    End If
                                End If
                            End If

                            ' Unlike the first pass, no S-2200 is consulted. The status of the
                            ' sent S-2299 and the payroll dtDeslig alone decide.
                            If ativo = 1 Then
                                ' The event is held in fol here but filled with the same fields
                                ' and rules as the first-pass events.
                                Dim fol As New S2299Mapping
                                ' The resend goes out with indRetif = 1, not as a correction.
                                fol.indRetif = 1
                                ' The header fields match those of the first pass.
                                fol.tpAmb = [Shared].TipoAmbiente
                                fol.procEmi = 1
                                fol.verProc = [Shared].VersaoAplicativoEsocial
                                fol.versaoEsocial = [Shared].VersaoEsocial
                                ' IDTrabalhador is taken from the payroll record held in Esocial,
                                ' which here is a payroll record despite its name.
                                fol.IDTrabalhador = Esocial.IDTrabalhador
                                fol.IDOperacao = OperacaoEvento.INCLUSAO
                                fol.Usuario = [Shared].UsuarioBanco
                                fol.Maquina = Environment.MachineName
                                fol.tpInsc = 1 '1 – CNPJ; 2 – CPF
                                ' nrInsc is again the first eight characters of the employer CNPJ.
                                fol.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                                fol.nmTrab = Esocial.nmTrab
                                ' cpf and nmTrab are read from payroll, not from the rejected or
                                ' excluded event.
                                fol.cpf = Esocial.cpf


                                ' The matricula again comes from
                                ' RetornaMatriculaAnteriorGeradaEsocial when the count is nonzero.
                                Dim idAntigo = ContarMatriculaAnterior(fol.IDTrabalhador)
                                ' Example: a count of 0 keeps payroll matricula 500; a count of 1
                                ' or more uses RetornaMatriculaAnteriorGeradaEsocial.
                                If idAntigo = 0 Then
                                    fol.matricula = Esocial.matricula
                                Else
                                    fol.matricula = RetornaMatriculaAnteriorGeradaEsocial(fol.IDTrabalhador)
                                End If

                                fol.nmTrab = Esocial.nmTrab
                                ' tpRegTrab is copied here and tested again for the alimony and
                                ' severance blocks.
                                fol.tpRegTrab = Esocial.tpRegTrab
                                fol.tpRegPrev = Esocial.tpRegPrev
                                fol.mtvDeslig = Esocial.mtvDeslig
                                fol.dtDeslig = Esocial.dtDeslig
                                fol.dtAvPrv = Esocial.dtAvPrv

                                ' indPagtoAPI is copied before the "S" test, so it is kept even
                                ' when the end date is not.
                                fol.indPagtoAPI = Esocial.indPagtoAPI
                                ' The projected end date is copied only when indPagtoAPI is "S".
                                If fol.indPagtoAPI = "S" Then
                                    fol.dtProjFimAPI = Esocial.dtProjFimAPI
                                End If

                                ' The alimony fields follow the same pensAlim rules and are
                                ' cleared for other regimes.
                                If Esocial.tpRegTrab = 1 Then
                                    ' Worked example: pensAlim 2 keeps vrAlim and clears
                                    ' percAliment.
                                    fol.pensAlim = Esocial.pensAlim
                                    If Esocial.pensAlim = 1 Or Esocial.pensAlim = 3 Then
                                        fol.percAliment = Esocial.percAliment
                                    Else
                                        fol.percAliment = Nothing
                                    End If
                                    If Esocial.pensAlim = 2 Or Esocial.pensAlim = 3 Then
                                        fol.vrAlim = Esocial.vrAlim
                                    Else
                                        fol.vrAlim = Nothing
                                    End If

                                Else
                                    fol.pensAlim = Nothing
                                    fol.percAliment = Nothing
                                    fol.vrAlim = Nothing
                                End If

                                ' The list is assigned to the event even when it stays empty.
                                Dim listaDmDev = New List(Of S2299DmDev)

                                ' For any regime other than tpRegTrab = 1 the list stays empty.
                                If Esocial.tpRegTrab = 1 Then

                                    ' A Nothing listaDmDev under tpRegTrab 1 throws here and ends
                                    ' the call with Nothing.
                                    For Each item In Esocial.listaDmDev

                                        Dim obj As New S2299DmDev
                                        obj.IDTrabalhador = item.IDTrabalhador
                                        ' Example: "15" with categoriaEsocial 101 becomes
                                        ' "15-101".
                                        obj.ideDmDev = item.ideDmDev & "-" & item.categoriaEsocial

                                        Dim listaInfoPerApur_IdeEstabLot = New List(Of S2299InfoPerApur_IdeEstabLot)

                                        For Each InfoPerApur_IdeEstabLot In item.listaInfoPerApur_IdeEstabLot
                                            Dim objInfoPerApur_IdeEstabLot As New S2299InfoPerApur_IdeEstabLot
                                            objInfoPerApur_IdeEstabLot.IDTrabalhador = InfoPerApur_IdeEstabLot.IDTrabalhador
                                            ' The establishment level keeps the bare key, as in
                                            ' the first pass.
                                            objInfoPerApur_IdeEstabLot.ideDmDev = InfoPerApur_IdeEstabLot.ideDmDev
                                            objInfoPerApur_IdeEstabLot.tpInsc = InfoPerApur_IdeEstabLot.tpInsc
                                            objInfoPerApur_IdeEstabLot.nrInsc = InfoPerApur_IdeEstabLot.nrInsc
                                            objInfoPerApur_IdeEstabLot.codLotacao = InfoPerApur_IdeEstabLot.codLotacao

                                            Dim listaDetVerbas = New List(Of S2299InfoPerApur_DetVerbas)
                                            For Each DetVerbas In InfoPerApur_IdeEstabLot.listaDetVerbas
                                                Dim objlistaDetVerbas As New S2299InfoPerApur_DetVerbas
                                                ' IDTrabalhador on each item comes from the payroll
                                                ' item itself.
                                                objlistaDetVerbas.IDTrabalhador = DetVerbas.IDTrabalhador
                                                ' The suffix keeps each item's key equal to its
                                                ' parent demonstrative's key.
                                                objlistaDetVerbas.ideDmDev = DetVerbas.ideDmDev & "-" & item.categoriaEsocial
                                                objlistaDetVerbas.codRubr = DetVerbas.codRubr
                                                objlistaDetVerbas.ideTabRubr = DetVerbas.ideTabRubr
                                                ' Amounts of zero or below are not copied onto the
                                                ' event.
                                                If DetVerbas.qtdRubr > 0 Then
                                                    objlistaDetVerbas.qtdRubr = DetVerbas.qtdRubr
                                                Else
                                                    DetVerbas.qtdRubr = Nothing
                                                End If
                                                ' Non-positive factors go out as Nothing; so do
                                                ' non-positive values below.
                                                If DetVerbas.fatorRubr > 0 Then
                                                    objlistaDetVerbas.fatorRubr = DetVerbas.fatorRubr
                                                Else
                                                    objlistaDetVerbas.fatorRubr = Nothing
                                                End If
                                                If DetVerbas.vrRubr > 0 Then
                                                    objlistaDetVerbas.vrRubr = DetVerbas.vrRubr
                                                Else
                                                    objlistaDetVerbas.vrRubr = Nothing
                                                End If
                                                ' indApurIR and descFolha are copied unchanged.
                                                objlistaDetVerbas.indApurIR = DetVerbas.indApurIR
                                                objlistaDetVerbas.descFolha = DetVerbas.descFolha
                                                listaDetVerbas.Add(objlistaDetVerbas)
                                            Next
                                            ' grauExp and the item list are set before the
                                            ' establishment is appended.
                                            objInfoPerApur_IdeEstabLot.grauExp = InfoPerApur_IdeEstabLot.grauExp
                                            objInfoPerApur_IdeEstabLot.listaDetVerbas = listaDetVerbas
                                            listaInfoPerApur_IdeEstabLot.Add(objInfoPerApur_IdeEstabLot)
                                        Next
                                        obj.listaInfoPerApur_IdeEstabLot = listaInfoPerApur_IdeEstabLot
                                        listaDmDev.Add(obj)
                                    Next


                                End If
                                ' The severance tree is attached, possibly empty.
                                fol.listaDmDev = listaDmDev
                                ' indMV is copied as stored.
                                fol.indMV = Esocial.indMV

                                Dim listaRemunOutrEmpr As New List(Of S2299RemunOutrEmpr)
                                ' A Nothing other-employer list leaves the event with an empty
                                ' one.
                                If IsNothing(Esocial.listaRemunOutrEmpr) = False Then

                                    For Each item In Esocial.listaRemunOutrEmpr
                                        Dim obj As New S2299RemunOutrEmpr
                                        obj.IDTrabalhador = item.IDTrabalhador
                                        obj.tpInsc = item.tpInsc
                                        obj.nrInsc = item.nrInsc
                                        obj.codCateg = item.codCateg
                                        ' Other-employer pay of zero or below is set to Nothing.
                                        If item.vlrRemunOE > 0 Then
                                            ' A positive amount is copied unchanged.
                                            obj.vlrRemunOE = item.vlrRemunOE
                                        Else
                                            obj.vlrRemunOE = Nothing
                                        End If

                                        listaRemunOutrEmpr.Add(obj)
                                    Next
                                End If
                                fol.listaRemunOutrEmpr = listaRemunOutrEmpr

                                ' This pass adds at most one event per payroll record.
                                esocialList.Add(fol)

                            End If

                        End If
                    End If

                Next
            Else
                ' Receipt branch: each selected grid row becomes a correction of the receipt
                ' already held on the sent S-2299.
                For Each item In listaNumeroRecibo

                    ' The sent event is found by IDTrabalhador, and SingleOrDefault throws if two
                    ' sent S-2299 rows share it.
                    Dim esocial = listaS2299Esocial.SingleOrDefault(Function(x) x.IDTrabalhador = item.idTrabalhador)
                    ' The payroll record is found by IDTrabalhador alone, without the CPF test
                    ' used in the comparison mode. A duplicate IDTrabalhador in payroll makes
                    ' SingleOrDefault throw.
                    Dim folha = listaS2299Folha.SingleOrDefault(Function(x) x.IDTrabalhador = esocial.IDTrabalhador)

                    ' A grid row whose worker is no longer in payroll produces no event.
                    If IsNothing(folha) = False Then
                        ' No status, exclusion or dtDeslig test is made here. Every grid row whose
                        ' worker has a payroll record gets a correction.
                        Dim s2299 As New S2299Mapping
                        ' 2 marks a correction, so nrRecibo must carry the receipt of the event
                        ' being corrected.
                        s2299.indRetif = 2
                        ' nrRecibo is read from numeroRecibo on the sent S-2299 found above. The
                        ' grid row contributes only its idTrabalhador.
                        s2299.nrRecibo = esocial.numeroRecibo
                        s2299.tpAmb = [Shared].TipoAmbiente
                        s2299.procEmi = 1
                        s2299.verProc = [Shared].VersaoAplicativoEsocial
                        s2299.versaoEsocial = [Shared].VersaoEsocial
                        ' IDTrabalhador is taken from payroll. By the lookups above it equals the
                        ' grid row's value.
                        s2299.IDTrabalhador = folha.IDTrabalhador
                        ' A correction is also marked OperacaoEvento.INCLUSAO. Only indRetif 2 and
                        ' nrRecibo set it apart from an original.
                        s2299.IDOperacao = OperacaoEvento.INCLUSAO
                        s2299.Usuario = [Shared].UsuarioBanco
                        s2299.Maquina = Environment.MachineName
                        s2299.tpInsc = 1 '1 – CNPJ; 2 – CPF
                        ' The header is built exactly as for originals, apart from indRetif and
                        ' nrRecibo.
                        s2299.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                        s2299.nmTrab = folha.nmTrab
                        s2299.cpf = folha.cpf
                        ' The matricula follows the same count rule as the original events, so the
                        ' correction carries the same matricula.
                        Dim idAntigo = ContarMatriculaAnterior(s2299.IDTrabalhador)
                        ' Example: a count of 0 keeps payroll matricula 500; any nonzero count
                        ' uses RetornaMatriculaAnteriorGeradaEsocial.
                        If idAntigo = 0 Then
                            s2299.matricula = folha.matricula
                        Else
                            s2299.matricula = RetornaMatriculaAnteriorGeradaEsocial(s2299.IDTrabalhador)
                        End If
                        s2299.nmTrab = folha.nmTrab
                        ' All termination fields come from current payroll, so a correction
                        ' carries the current payroll values.
                        s2299.tpRegTrab = folha.tpRegTrab
                        s2299.tpRegPrev = folha.tpRegPrev
                        s2299.mtvDeslig = folha.mtvDeslig
                        s2299.dtDeslig = folha.dtDeslig
                        s2299.dtAvPrv = folha.dtAvPrv

                        ' indPagtoAPI is copied, and the end date follows only for "S".
                        s2299.indPagtoAPI = folha.indPagtoAPI
                        ' The projected end date is copied only when indPagtoAPI is "S".
                        If s2299.indPagtoAPI = "S" Then
                            s2299.dtProjFimAPI = folha.dtProjFimAPI
                        End If

                        ' The same pensAlim split applies: percentage for 1 or 3, value for 2 or
                        ' 3, and all cleared for other regimes.
                        If folha.tpRegTrab = 1 Then
                            ' Example: pensAlim 1 keeps percAliment and clears vrAlim.
                            s2299.pensAlim = folha.pensAlim
                            If folha.pensAlim = 1 Or folha.pensAlim = 3 Then
                                s2299.percAliment = folha.percAliment
                            Else
                                s2299.percAliment = Nothing
                            End If
                            If folha.pensAlim = 2 Or folha.pensAlim = 3 Then
                                s2299.vrAlim = folha.vrAlim
                            Else
                                s2299.vrAlim = Nothing
                            End If

                        Else
                            s2299.pensAlim = Nothing
                            s2299.percAliment = Nothing
                            s2299.vrAlim = Nothing
                        End If


                        ' The list is assigned even when empty, which happens for any tpRegTrab
                        ' other than 1.
                        Dim listaDmDev = New List(Of S2299DmDev)

                        ' The correction repeats the whole severance tree from payroll, not just
                        ' the changed items.
                        If folha.tpRegTrab = 1 Then

                            ' The loop variable is dmDev because item already names the grid row.
                            ' The suffixes below use dmDev.categoriaEsocial for that reason.
                            For Each dmDev In folha.listaDmDev

                                Dim obj As New S2299DmDev
                                obj.IDTrabalhador = dmDev.IDTrabalhador
                                ' The same category suffix is used as in the original events, e.g.
                                ' "15" with category 101 gives "15-101".
                                obj.ideDmDev = dmDev.ideDmDev & "-" & dmDev.categoriaEsocial

                                Dim listaInfoPerApur_IdeEstabLot = New List(Of S2299InfoPerApur_IdeEstabLot)

                                For Each InfoPerApur_IdeEstabLot In dmDev.listaInfoPerApur_IdeEstabLot
                                    ' Each establishment is rebuilt into a new object, keeping
                                    ' payroll order.
                                    Dim objInfoPerApur_IdeEstabLot As New S2299InfoPerApur_IdeEstabLot
                                    objInfoPerApur_IdeEstabLot.IDTrabalhador = InfoPerApur_IdeEstabLot.IDTrabalhador
                                    ' The establishment key has no category suffix, as in the
                                    ' original events.
                                    objInfoPerApur_IdeEstabLot.ideDmDev = InfoPerApur_IdeEstabLot.ideDmDev
                                    objInfoPerApur_IdeEstabLot.tpInsc = InfoPerApur_IdeEstabLot.tpInsc
                                    objInfoPerApur_IdeEstabLot.nrInsc = InfoPerApur_IdeEstabLot.nrInsc
                                    objInfoPerApur_IdeEstabLot.codLotacao = InfoPerApur_IdeEstabLot.codLotacao

                                    Dim listaDetVerbas = New List(Of S2299InfoPerApur_DetVerbas)
                                    For Each DetVerbas In InfoPerApur_IdeEstabLot.listaDetVerbas
                                        Dim objlistaDetVerbas As New S2299InfoPerApur_DetVerbas
                                        objlistaDetVerbas.IDTrabalhador = DetVerbas.IDTrabalhador
                                        ' Each item's key matches its demonstrative's suffixed
                                        ' key.
                                        objlistaDetVerbas.ideDmDev = DetVerbas.ideDmDev & "-" & dmDev.categoriaEsocial
                                        objlistaDetVerbas.codRubr = DetVerbas.codRubr
                                        objlistaDetVerbas.ideTabRubr = DetVerbas.ideTabRubr
                                        ' Only strictly positive quantity, factor and value are
                                        ' copied onto the event.
                                        If DetVerbas.qtdRubr > 0 Then
                                            objlistaDetVerbas.qtdRubr = DetVerbas.qtdRubr
                                        Else
                                            DetVerbas.qtdRubr = Nothing
                                        End If
                                        ' Non-positive factors go out as Nothing; values below
                                        ' follow the same rule.
                                        If DetVerbas.fatorRubr > 0 Then
                                            objlistaDetVerbas.fatorRubr = DetVerbas.fatorRubr
                                        Else
                                            objlistaDetVerbas.fatorRubr = Nothing
                                        End If
                                        If DetVerbas.vrRubr > 0 Then
                                            objlistaDetVerbas.vrRubr = DetVerbas.vrRubr
                                        Else
                                            objlistaDetVerbas.vrRubr = Nothing
                                        End If
                                        ' Descriptive fields are copied unchanged.
                                        objlistaDetVerbas.indApurIR = DetVerbas.indApurIR
                                        objlistaDetVerbas.descFolha = DetVerbas.descFolha
                                        listaDetVerbas.Add(objlistaDetVerbas)
                                    Next
                                    ' grauExp is copied from the payroll establishment.
                                    objInfoPerApur_IdeEstabLot.grauExp = InfoPerApur_IdeEstabLot.grauExp
                                    objInfoPerApur_IdeEstabLot.listaDetVerbas = listaDetVerbas
                                    listaInfoPerApur_IdeEstabLot.Add(objInfoPerApur_IdeEstabLot)
                                Next
                                obj.listaInfoPerApur_IdeEstabLot = listaInfoPerApur_IdeEstabLot
                                listaDmDev.Add(obj)
                            Next


                        End If
                        s2299.listaDmDev = listaDmDev
                        ' indMV is copied as stored.
                        s2299.indMV = folha.indMV
                        Dim listaRemunOutrEmpr As New List(Of S2299RemunOutrEmpr)
                        ' A Nothing list leaves the correction with the empty list created above.
                        If IsNothing(folha.listaRemunOutrEmpr) = False Then

                            ' The loop variable is o because item is already the grid row.
                            For Each o In folha.listaRemunOutrEmpr
                                Dim obj As New S2299RemunOutrEmpr
                                obj.IDTrabalhador = o.IDTrabalhador
                                obj.tpInsc = o.tpInsc
                                obj.nrInsc = o.nrInsc
                                obj.codCateg = o.codCateg
                                ' Non-positive other-employer pay is set to Nothing.
                                If o.vlrRemunOE > 0 Then
                                    ' A positive amount is copied; otherwise the field is set to
                                    ' Nothing.
                                    obj.vlrRemunOE = o.vlrRemunOE
                                Else
                                    obj.vlrRemunOE = Nothing
                                End If

                                listaRemunOutrEmpr.Add(obj)
                            Next
                        End If
                        s2299.listaRemunOutrEmpr = listaRemunOutrEmpr

                        ' At most one correction is added per grid row. Two grid rows with the
                        ' same idTrabalhador produce two identical corrections.
                        esocialList.Add(s2299)

                    End If

                Next
            End If
            ' On success the list may be empty when nothing qualifies.
            Return esocialList
        Catch ex As Exception
            ' The full exception text is shown to the user and Nothing is returned, so a partly
            ' built list is never handed back.
            MsgBox(ex.ToString)
            ' MsgBox is modal, so this Return runs only after the user closes the box. A caller on
            ' the UI thread waits until then.
            Return Nothing
        End Try


    End Function


End Class
