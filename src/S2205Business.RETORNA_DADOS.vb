Imports System.Security.Cryptography.X509Certificates
Imports System.Web.Services.Description
Imports BraleLio.lServico
Imports DevExpress.Utils.CommonDialogs.Internal
Imports DevExpress.XtraEditors
Imports System.Web
Imports Ionic.Zip
Imports MySql.Data.MySqlClient
Imports XmlRender

Partial Public Class S2205Business
    ''' <summary>
    ''' Builds the S2205 change events for payroll workers whose data differ from their last
    ''' accepted submission, plus resends of some rejected S2205 events. The result is Nothing when
    ''' anything throws, so callers must handle Nothing as well as an empty list.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional ByVal listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2205Mapping)
        ' Everything runs inside this Try, including the three loads. A failure while reading the
        ' earlier S2205 events, the payroll data or the S2200 returns therefore reaches the same
        ' Catch as a failure while building an event. The caller receives Nothing in every one of
        ' these cases and cannot tell them apart.
        Try
            ' listaS2205 is the one accumulator that both passes append to. Nothing is removed or
            ' reordered afterwards, so the returned list holds exactly the events in the order
            ' they were added: events from the first pass, then events from the second.
            Dim listaS2205 As New List(Of S2205Mapping)
            ' allS2205 holds the earlier S2205 submissions with their return, allS2200ProcFolha
            ' the current payroll data and allS2200Retornos the S2200 submissions with their
            ' return. All three are loaded once and matched by Cpf below.
            Dim allS2205 = New S2205Business().ListESocial()
            ' The code reads each payroll record's Cpf, the compared fields and listaDependente.
            ' listaDependente is used with Count and For Each and is never checked for Nothing.
            ' Every record that reaches a comparison or an event build must therefore carry a
            ' list, which may be empty.
            Dim allS2200ProcFolha = New S2200Business().ListFolha()
            ' These S2200 records come from a second S2200Business instance. Besides the compared
            ' fields, the code reads idTipoRetorno, excluido, dataHora, IDTrabalhador and
            ' listaDependente from them. Whenever an S2200 return serves as the baseline, its
            ' listaDependente has the same requirement as the payroll one: it must be a list,
            ' possibly empty.
            Dim allS2200Retornos = New S2200Business().ListESocial()
            ' Both branches below always replace this empty start value, so it never reaches the
            ' date parse.
            Dim dataAlteracaoFormatada As String = ""
            ' Every event in this run gets the same dtAlteracao. Without a chosen date it is the
            ' first day of the reference month, e.g. Ano "2024" and Mes "03" give "2024-03-01".
            If possuiAlteracaoData = True Then
                ' The format keeps only year, month and day, so any time of day in the chosen
                ' value is dropped. Both paths therefore hand Convert.ToDateTime text of the same
                ' year-month-day shape.
                dataAlteracaoFormatada = DataAlteracao.Value.ToString("yyyy-MM-dd")
            Else
                ' Ano and Mes are joined as they are, with no padding and no check. For example,
                ' Ano "2024" and Mes "3" give "2024-3-01". The text is first parsed when an event
                ' is built, so a run that queues nobody returns an empty list even when the text
                ' cannot be parsed.
                dataAlteracaoFormatada = Ano & "-" & Mes & "-" & "01"
            End If
            ' Events are built only when listaNumeroRecibo is Nothing. A supplied list, even an
            ' empty one, skips both passes and returns an empty list.
            If IsNothing(listaNumeroRecibo) Then
                ' The payroll record is the source of every value that goes into its event. The
                ' stored submissions only serve as the baseline it is compared with. For every
                ' payroll record, the two lookups below filter and sort the full submission lists,
                ' so the work grows with the number of payroll records times the size of those
                ' lists.
                For Each item In allS2200ProcFolha
                    ' When two records share a Cpf, the most recent one by dataHora is used.
                    Dim matchAllS2200Retorno = allS2200Retornos.Where(Function(x) x.Cpf = item.Cpf).OrderByDescending(Function(x) x.dataHora).FirstOrDefault
                    ' The S2205 lookup follows the same rule: latest dataHora, with ties going to
                    ' the earlier list position. Example: a worker whose S2200 return was accepted
                    ' and who has no S2205 takes the first case. Once an accepted S2205 newer than
                    ' that return exists, the worker takes the second case.
                    Dim match = allS2205.Where(Function(x) x.Cpf = item.Cpf).OrderByDescending(Function(x) x.dataHora).FirstOrDefault
                    ' The explicit "= 0" resets the flag for every worker. In VB a Dim inside a
                    ' loop without an initializer keeps the value from the previous pass, which
                    ' would carry a send decision over to the next worker.
                    Dim precisaEnviar As Integer = 0
                    ' First case: no S2205 exists for this Cpf, so the S2200 return is the
                    ' baseline. A worker with no S2200 return is never queued by this loop,
                    ' whatever its S2205 state.
                    If IsNothing(match) = True And IsNothing(matchAllS2200Retorno) = False Then
                        ' Only an accepted (idTipoRetorno 1), not excluded S2200 return serves as
                        ' a baseline. Any other state queues nothing for this worker in this case.
                        If (matchAllS2200Retorno.idTipoRetorno = TipoRetorno.SUCESSO And matchAllS2200Retorno.excluido <> True) = True Then
                            ' Text fields pass through StringOrNothing on both sides, so both are
                            ' compared in the same form; estCiv and codMunic_brasil are compared
                            ' as they are. sexo, racaCor, tpRegTrab, infoCota and observacao are
                            ' copied into the event but never compared, so a change limited to
                            ' them queues nothing. VB Or does not short-circuit, so every
                            ' comparison is evaluated.
                            If item.estCiv <> matchAllS2200Retorno.estCiv Or
                               StringOrNothing(item.Cpf) <> StringOrNothing(matchAllS2200Retorno.Cpf) Or
                               StringOrNothing(item.nmTrab) <> StringOrNothing(matchAllS2200Retorno.nmTrab) Or
                               StringOrNothing(item.grauInstr) <> StringOrNothing(matchAllS2200Retorno.grauInstr) Or
                               StringOrNothing(item.nmSoc) <> StringOrNothing(matchAllS2200Retorno.nmSoc) Or
                               StringOrNothing(item.paisNac_Trab) <> StringOrNothing(matchAllS2200Retorno.paisNac_Trab) Or
                               StringOrNothing(item.tpLograd_brasil) <> StringOrNothing(matchAllS2200Retorno.tpLograd_brasil) Or
                               StringOrNothing(item.dscLograd_brasil) <> StringOrNothing(matchAllS2200Retorno.dscLograd_brasil) Or
                               StringOrNothing(item.nrLograd_brasil) <> StringOrNothing(matchAllS2200Retorno.nrLograd_brasil) Or
                               StringOrNothing(item.complemento_brasil) <> StringOrNothing(matchAllS2200Retorno.complemento_brasil) Or
                               StringOrNothing(item.bairro_brasil) <> StringOrNothing(matchAllS2200Retorno.bairro_brasil) Or
                               StringOrNothing(item.cep_brasil) <> StringOrNothing(matchAllS2200Retorno.cep_brasil) Or
                               item.codMunic_brasil <> matchAllS2200Retorno.codMunic_brasil Or
                               StringOrNothing(item.uf_brasil) <> StringOrNothing(matchAllS2200Retorno.uf_brasil) Or
                               StringOrNothing(item.defFisica) <> StringOrNothing(matchAllS2200Retorno.defFisica) Or
                               StringOrNothing(item.defVisual) <> StringOrNothing(matchAllS2200Retorno.defVisual) Or
                               StringOrNothing(item.defAuditiva) <> StringOrNothing(matchAllS2200Retorno.defAuditiva) Or
                               StringOrNothing(item.defMental) <> StringOrNothing(matchAllS2200Retorno.defMental) Or
                               StringOrNothing(item.defIntelectual) <> StringOrNothing(matchAllS2200Retorno.defIntelectual) Or
                               StringOrNothing(item.reabReadap) <> StringOrNothing(matchAllS2200Retorno.reabReadap) Or
                               StringOrNothing(item.fonePrinc) <> StringOrNothing(matchAllS2200Retorno.fonePrinc) Or
                               StringOrNothing(item.emailPrinc) <> StringOrNothing(matchAllS2200Retorno.emailPrinc) = True Then

                                ' No later step sets precisaEnviar back to 0, so one differing
                                ' field is enough to queue the worker. The dependant checks below
                                ' may set it to 1 again, which changes nothing.
                                precisaEnviar = 1

                            End If


                            ' This count check is the only place that sees a dependant present on
                            ' one side only. The pairing loop below compares dependants whose ids
                            ' match and ignores the rest.
                            If item.listaDependente.Count <> matchAllS2200Retorno.listaDependente.Count Or item.listaDependente.Any(Function(d) Not matchAllS2200Retorno.listaDependente.Any(Function(r) r.IDTrabalhador = d.IDTrabalhador And r.IDDependente = d.IDDependente)) Then
                                ' Example: payroll dependants with ids (7,1) and (7,2) against
                                ' recorded (7,1) and (7,3) have equal counts, but (7,2) has no
                                ' match, so Any flags the worker. Checking one direction is enough
                                ' only while ids are distinct. Payroll ids (7,1) and (7,1) against
                                ' recorded (7,1) and (7,2) fire neither test.
                                precisaEnviar = 1
                            End If

                            ' Each current dependant is paired with the recorded one of equal
                            ' IDTrabalhador and IDDependente. incTrab and sexoDep are copied into
                            ' the event but not compared. If either side is empty, the count check
                            ' above has already decided.
                            If item.listaDependente.Count > 0 And matchAllS2200Retorno.listaDependente.Count > 0 Then
                                ' An empty side produces no pairs, so the pairing would find
                                ' nothing there anyway; this guard only skips the loops.
                                For Each item2 In item.listaDependente
                                    ' Every payroll dependant is tried against every recorded one,
                                    ' so the cost is the product of the two counts. An id pair
                                    ' that repeats on either side is compared once for each
                                    ' combination.
                                    For Each item3 In matchAllS2200Retorno.listaDependente
                                        ' Both ids must be equal. The same IDDependente under a
                                        ' different IDTrabalhador is not paired and is left to the
                                        ' count check.
                                        If item2.IDTrabalhador = item3.IDTrabalhador And item2.IDDependente = item3.IDDependente Then
                                            ' dtNascto is compared with its own <> and does not
                                            ' pass through StringOrNothing, unlike the five text
                                            ' fields after it. Example: a payroll dependant born
                                            ' on a different day from the one recorded under the
                                            ' same ids flags the worker, even if every text field
                                            ' agrees.
                                            If item2.dtNascto <> item3.dtNascto Or
                                               StringOrNothing(item2.tpDep) <> StringOrNothing(item3.tpDep) Or
                                               StringOrNothing(item2.nmDep) <> StringOrNothing(item3.nmDep) Or
                                               StringOrNothing(item2.cpfDep) <> StringOrNothing(item3.cpfDep) Or
                                               StringOrNothing(item2.depIRRF) <> StringOrNothing(item3.depIRRF) Or
                                               StringOrNothing(item2.depSF) <> StringOrNothing(item3.depSF) Then

                                                ' A difference in any single paired dependant flags
                                                ' the whole worker. Later pairs are still compared,
                                                ' but they cannot change the outcome.
                                                precisaEnviar = 1

                                            End If
                                        End If
                                    Next
                                Next
                            End If

                            ' The event carries the whole current record and every current
                            ' dependant, not only the fields that differ.
                            If precisaEnviar = 1 Then
                                ' Each queued worker gets a new S2205Mapping, so no two events
                                ' share an object.
                                Dim s2205Family As New S2205Mapping
                                ' IDTrabalhador is set here and set again further down to the same
                                ' value, so the result is the same as assigning it once.
                                s2205Family.IDTrabalhador = item.IDTrabalhador
                                ' indRetif 1 with nrRecibo Nothing sends the event as an original,
                                ' not as a rectification tied to an earlier receipt.
                                s2205Family.IDOperacao = OperacaoEvento.INCLUSAO
                                ' UsuarioBanco, TipoAmbiente, VersaoAplicativoEsocial,
                                ' VersaoEsocial and CNPJEmpregador are class members read at build
                                ' time. Every event in one run carries the same values for them.
                                s2205Family.Usuario = UsuarioBanco
                                ' Environment.MachineName gives the name of the computer running
                                ' this build. It does not come from the worker record.
                                s2205Family.Maquina = Environment.MachineName
                                s2205Family.indRetif = 1
                                s2205Family.nrRecibo = Nothing
                                ' tpAmb comes from the same member for every event. This method
                                ' does not choose the environment per worker.
                                s2205Family.tpAmb = TipoAmbiente
                                ' procEmi is the literal 1 in every event built by this method, in
                                ' both passes.
                                s2205Family.procEmi = 1
                                ' verProc and versaoEsocial are copied unchanged from class
                                ' members, so changing those members changes every event of the
                                ' run.
                                s2205Family.verProc = VersaoAplicativoEsocial
                                s2205Family.versaoEsocial = VersaoEsocial
                                s2205Family.tpInsc = 1
                                ' tpInsc 1 goes with the CNPJ root, the first 8 characters of
                                ' CNPJEmpregador, e.g. "12345678000195" gives "12345678".
                                s2205Family.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                ' The Cpf enters the event exactly as read from payroll. It is not
                                ' passed through StringOrNothing here, although the comparison
                                ' above passed it through StringOrNothing.
                                s2205Family.Cpf = item.Cpf
                                ' This parses the yyyy-MM-dd text built before the loop; a text
                                ' that does not parse throws and ends the whole build.
                                s2205Family.dtAlteracao = Convert.ToDateTime(dataAlteracaoFormatada)
                                s2205Family.IDTrabalhador = item.IDTrabalhador
                                s2205Family.nmTrab = item.nmTrab
                                ' sexo and racaCor are copied into the event, but a change in them
                                ' alone does not flag the worker. They reach an event only when
                                ' some other difference has queued it.
                                s2205Family.sexo = item.sexo
                                s2205Family.racaCor = item.racaCor
                                s2205Family.estCiv = item.estCiv
                                s2205Family.grauInstr = item.grauInstr
                                s2205Family.nmSoc = item.nmSoc
                                ' The payroll field paisNac_Trab fills the event's paisNac. This
                                ' is the same pairing that the later comparisons use when an S2205
                                ' is the baseline.
                                s2205Family.paisNac = item.paisNac_Trab
                                s2205Family.tpLograd_brasil = item.tpLograd_brasil
                                s2205Family.dscLograd_brasil = item.dscLograd_brasil
                                s2205Family.nrLograd_brasil = item.nrLograd_brasil
                                s2205Family.complemento_brasil = item.complemento_brasil
                                s2205Family.bairro_brasil = item.bairro_brasil
                                s2205Family.cep_brasil = item.cep_brasil
                                ' codMunic_brasil is copied in its own type, just as it was
                                ' compared without StringOrNothing.
                                s2205Family.codMunic_brasil = item.codMunic_brasil
                                s2205Family.uf_brasil = item.uf_brasil
                                s2205Family.defFisica = item.defFisica
                                s2205Family.defVisual = item.defVisual
                                s2205Family.defAuditiva = item.defAuditiva
                                s2205Family.defMental = item.defMental
                                s2205Family.defIntelectual = item.defIntelectual
                                ' VB ignores letter case in identifiers, so tpRegtrab reaches the
                                ' member however its declaration spells it. The mismatch with
                                ' tpRegTrab only affects how the code reads.
                                s2205Family.tpRegtrab = item.tpRegTrab
                                s2205Family.reabReadap = item.reabReadap
                                ' infoCota and observacao are only copied. Neither plays any part
                                ' in deciding whether the worker is queued.
                                s2205Family.infoCota = item.infoCota
                                s2205Family.observacao = item.observacao

                                ' Dependants are copied field by field into S2205Dependente. An
                                ' empty payroll list yields an event with no dependants.
                                Dim listaDependente2205 As New List(Of S2205Dependente)
                                ' Dependants are copied in payroll order, so the event lists them
                                ' in the same order as the payroll listaDependente.
                                For Each j In item.listaDependente
                                    Dim s As New S2205Dependente
                                    ' The two ids that the pairing loops match on are carried into
                                    ' the event unchanged.
                                    s.IDDependente = j.IDDependente
                                    s.IDTrabalhador = j.IDTrabalhador
                                    s.cpfDep = j.cpfDep
                                    s.depIRRF = j.depIRRF
                                    ' depSf on the event side and depSF on the payroll side differ
                                    ' only in letter case, which VB ignores in member names.
                                    s.depSf = j.depSF
                                    ' dtNascto, incTrab and sexoDep are copied as they are. Of
                                    ' these, only dtNascto took part in the comparison.
                                    s.dtNascto = j.dtNascto
                                    s.incTrab = j.incTrab
                                    s.nmDep = j.nmDep
                                    s.sexoDep = j.sexoDep
                                    s.tpDep = j.tpDep
                                    listaDependente2205.Add(s)
                                Next
                                ' The event gets the list built just above, filled with new
                                ' S2205Dependente objects. It therefore shares neither the payroll
                                ' list nor its items.
                                s2205Family.listaDependente = listaDependente2205
                                ' fonePrinc and emailPrinc are set after the dependants. The order
                                ' of these assignments does not affect the result.
                                s2205Family.fonePrinc = item.fonePrinc
                                s2205Family.emailPrinc = item.emailPrinc
                                ' The first case adds at most one event per payroll record. The
                                ' cases of the first pass exclude one another, so the first pass
                                ' also adds at most one event per worker.
                                listaS2205.Add(s2205Family)
                            End If

                        End If
                    ElseIf IsNothing(match) = False And IsNothing(matchAllS2200Retorno) = False Then
                        'alteraçõa sem ENVIO de alteraçõas manuais
                        If match.dataHora > matchAllS2200Retorno.dataHora And match.IDTrabalhador = matchAllS2200Retorno.IDTrabalhador Then

                            ' Second case: an S2205 exists and is newer than the S2200 return for
                            ' the same IDTrabalhador, so the S2205 is the baseline. When it is not
                            ' newer, or the ids differ, this worker gets nothing in this loop.
                            If match.idTipoRetorno = TipoRetorno.SUCESSO And match.excluido <> True Then

                                ' This is the same comparison as in the first case, made against
                                ' the accepted S2205. The S2205 side names the nationality field
                                ' paisNac where the S2200 side uses paisNac_Trab.
                                If item.estCiv <> match.estCiv Or
                                  StringOrNothing(item.Cpf) <> StringOrNothing(match.Cpf) Or
                                  StringOrNothing(item.nmTrab) <> StringOrNothing(match.nmTrab) Or
                                  StringOrNothing(item.grauInstr) <> StringOrNothing(match.grauInstr) Or
                                  StringOrNothing(item.nmSoc) <> StringOrNothing(match.nmSoc) Or
                                  StringOrNothing(item.paisNac_Trab) <> StringOrNothing(match.paisNac) Or
                                  StringOrNothing(item.tpLograd_brasil) <> StringOrNothing(match.tpLograd_brasil) Or
                                  StringOrNothing(item.dscLograd_brasil) <> StringOrNothing(match.dscLograd_brasil) Or
                                  StringOrNothing(item.nrLograd_brasil) <> StringOrNothing(match.nrLograd_brasil) Or
                                  StringOrNothing(item.complemento_brasil) <> StringOrNothing(match.complemento_brasil) Or
                                  StringOrNothing(item.bairro_brasil) <> StringOrNothing(match.bairro_brasil) Or
                                  StringOrNothing(item.cep_brasil) <> StringOrNothing(match.cep_brasil) Or
                                  item.codMunic_brasil <> match.codMunic_brasil Or
                                  StringOrNothing(item.uf_brasil) <> StringOrNothing(match.uf_brasil) Or
                                  StringOrNothing(item.defFisica) <> StringOrNothing(match.defFisica) Or
                                  StringOrNothing(item.defVisual) <> StringOrNothing(match.defVisual) Or
                                  StringOrNothing(item.defAuditiva) <> StringOrNothing(match.defAuditiva) Or
                                  StringOrNothing(item.defMental) <> StringOrNothing(match.defMental) Or
                                  StringOrNothing(item.defIntelectual) <> StringOrNothing(match.defIntelectual) Or
                                  StringOrNothing(item.reabReadap) <> StringOrNothing(match.reabReadap) Or
                                  StringOrNothing(item.fonePrinc) <> StringOrNothing(match.fonePrinc) Or
                                  StringOrNothing(item.emailPrinc) <> StringOrNothing(match.emailPrinc) = True Then

                                    ' In this case a difference means the payroll record has moved
                                    ' away from what the accepted S2205 holds. The worker is then
                                    ' queued even when payroll still agrees with the older S2200
                                    ' return.
                                    precisaEnviar = 1

                                End If

                                ' Same dependant count rule as in the first case, against the
                                ' S2205 dependants.
                                If item.listaDependente.Count <> match.listaDependente.Count Or item.listaDependente.Any(Function(d) Not match.listaDependente.Any(Function(r) r.IDTrabalhador = d.IDTrabalhador And r.IDDependente = d.IDDependente)) Then
                                    ' As in the first case, equal counts with distinct ids on each
                                    ' side mean both sides hold the same id pairs. Any payroll
                                    ' pair without a match flags the worker.
                                    precisaEnviar = 1
                                End If

                                ' Same pairing by IDTrabalhador and IDDependente, against the
                                ' S2205 dependants.
                                If item.listaDependente.Count > 0 And match.listaDependente.Count > 0 Then
                                    ' Pairs are formed against the dependants stored with the
                                    ' accepted S2205, not against those of the S2200 return.
                                    For Each item2 In item.listaDependente
                                        For Each item3 In match.listaDependente
                                            If item2.IDTrabalhador = item3.IDTrabalhador And item2.IDDependente = item3.IDDependente Then
                                                ' item3.depsf and depSF differ only in letter case,
                                                ' which VB ignores. This is the same dependant
                                                ' comparison as in the first case.
                                                If item2.dtNascto <> item3.dtNascto Or
                                               StringOrNothing(item2.tpDep) <> StringOrNothing(item3.tpDep) Or
                                               StringOrNothing(item2.nmDep) <> StringOrNothing(item3.nmDep) Or
                                               StringOrNothing(item2.cpfDep) <> StringOrNothing(item3.cpfDep) Or
                                               StringOrNothing(item2.depIRRF) <> StringOrNothing(item3.depIRRF) Or
                                               StringOrNothing(item2.depSF) <> StringOrNothing(item3.depsf) Then

                                                    ' As in the first case, one changed dependant is
                                                    ' enough to queue the worker.
                                                    precisaEnviar = 1

                                                End If
                                            End If
                                        Next
                                    Next
                                End If

                                ' The event is built exactly as in the first case, from current
                                ' payroll data.
                                If precisaEnviar = 1 Then
                                    ' The code gets here only when the accepted, not excluded
                                    ' S2205 is newer than the S2200 return, both share the
                                    ' worker's IDTrabalhador, and some field or dependant differs.
                                    Dim s2205Family As New S2205Mapping
                                    s2205Family.IDTrabalhador = item.IDTrabalhador
                                    s2205Family.IDOperacao = OperacaoEvento.INCLUSAO
                                    s2205Family.Usuario = UsuarioBanco
                                    s2205Family.Maquina = Environment.MachineName
                                    ' indRetif stays 1 and nrRecibo stays Nothing even though an
                                    ' accepted S2205 already exists for this worker. The new event
                                    ' does not refer to that event's receipt.
                                    s2205Family.indRetif = 1
                                    s2205Family.nrRecibo = Nothing
                                    s2205Family.tpAmb = TipoAmbiente
                                    s2205Family.procEmi = 1
                                    s2205Family.verProc = VersaoAplicativoEsocial
                                    s2205Family.versaoEsocial = VersaoEsocial
                                    s2205Family.tpInsc = 1
                                    s2205Family.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                    s2205Family.Cpf = item.Cpf
                                    ' dtAlteracao is this run's date, not the date stored in the
                                    ' accepted S2205 used as the baseline.
                                    s2205Family.dtAlteracao = Convert.ToDateTime(dataAlteracaoFormatada)
                                    s2205Family.IDTrabalhador = item.IDTrabalhador
                                    s2205Family.nmTrab = item.nmTrab
                                    s2205Family.sexo = item.sexo
                                    s2205Family.racaCor = item.racaCor
                                    s2205Family.estCiv = item.estCiv
                                    s2205Family.grauInstr = item.grauInstr
                                    s2205Family.nmSoc = item.nmSoc
                                    ' paisNac is filled from paisNac_Trab, the same field that was
                                    ' just compared with the S2205's paisNac.
                                    s2205Family.paisNac = item.paisNac_Trab
                                    s2205Family.tpLograd_brasil = item.tpLograd_brasil
                                    s2205Family.dscLograd_brasil = item.dscLograd_brasil
                                    s2205Family.nrLograd_brasil = item.nrLograd_brasil
                                    s2205Family.complemento_brasil = item.complemento_brasil
                                    s2205Family.bairro_brasil = item.bairro_brasil
                                    s2205Family.cep_brasil = item.cep_brasil
                                    s2205Family.codMunic_brasil = item.codMunic_brasil
                                    s2205Family.uf_brasil = item.uf_brasil
                                    s2205Family.defFisica = item.defFisica
                                    s2205Family.defVisual = item.defVisual
                                    s2205Family.defAuditiva = item.defAuditiva
                                    s2205Family.defMental = item.defMental
                                    s2205Family.defIntelectual = item.defIntelectual
                                    s2205Family.tpRegtrab = item.tpRegTrab
                                    s2205Family.reabReadap = item.reabReadap
                                    s2205Family.infoCota = item.infoCota
                                    s2205Family.observacao = item.observacao

                                    ' The dependant copy repeats the first case word for word. If
                                    ' one of these blocks is edited without the others, the cases
                                    ' start building different events for the same data.
                                    Dim listaDependente2205 As New List(Of S2205Dependente)
                                    For Each j In item.listaDependente
                                        Dim s As New S2205Dependente
                                        s.IDDependente = j.IDDependente
                                        s.IDTrabalhador = j.IDTrabalhador
                                        s.cpfDep = j.cpfDep
                                        s.depIRRF = j.depIRRF
                                        s.depSf = j.depSF
                                        s.dtNascto = j.dtNascto
                                        s.incTrab = j.incTrab
                                        s.nmDep = j.nmDep
                                        s.sexoDep = j.sexoDep
                                        s.tpDep = j.tpDep
                                        listaDependente2205.Add(s)
                                    Next
                                    s2205Family.listaDependente = listaDependente2205
                                    s2205Family.fonePrinc = item.fonePrinc
                                    s2205Family.emailPrinc = item.emailPrinc
                                    ' This is the only add in the accepted-S2205 branch, so the
                                    ' branch queues a worker at most once.
                                    listaS2205.Add(s2205Family)
                                End If

                            ElseIf match.idTipoRetorno = TipoRetorno.REJEITADOS Then
                                ' A rejected S2205 is compared with the data that were rejected. A
                                ' record that has not changed since the rejection is therefore not
                                ' queued by this branch.
                                If (item.estCiv <> match.estCiv Or
                                  StringOrNothing(item.Cpf) <> StringOrNothing(match.Cpf) Or
                                  StringOrNothing(item.nmTrab) <> StringOrNothing(match.nmTrab) Or
                                  StringOrNothing(item.grauInstr) <> StringOrNothing(match.grauInstr) Or
                                  StringOrNothing(item.nmSoc) <> StringOrNothing(match.nmSoc) Or
                                  StringOrNothing(item.paisNac_Trab) <> StringOrNothing(match.paisNac) Or
                                  StringOrNothing(item.tpLograd_brasil) <> StringOrNothing(match.tpLograd_brasil) Or
                                  StringOrNothing(item.dscLograd_brasil) <> StringOrNothing(match.dscLograd_brasil) Or
                                  StringOrNothing(item.nrLograd_brasil) <> StringOrNothing(match.nrLograd_brasil) Or
                                  StringOrNothing(item.complemento_brasil) <> StringOrNothing(match.complemento_brasil) Or
                                  StringOrNothing(item.bairro_brasil) <> StringOrNothing(match.bairro_brasil) Or
                                  StringOrNothing(item.cep_brasil) <> StringOrNothing(match.cep_brasil) Or
                                  item.codMunic_brasil <> match.codMunic_brasil Or
                                  StringOrNothing(item.uf_brasil) <> StringOrNothing(match.uf_brasil) Or
                                  StringOrNothing(item.defFisica) <> StringOrNothing(match.defFisica) Or
                                  StringOrNothing(item.defVisual) <> StringOrNothing(match.defVisual) Or
                                  StringOrNothing(item.defAuditiva) <> StringOrNothing(match.defAuditiva) Or
                                  StringOrNothing(item.defMental) <> StringOrNothing(match.defMental) Or
                                  StringOrNothing(item.defIntelectual) <> StringOrNothing(match.defIntelectual) Or
                                  StringOrNothing(item.reabReadap) <> StringOrNothing(match.reabReadap) Or
                                  StringOrNothing(item.fonePrinc) <> StringOrNothing(match.fonePrinc) Or
                                  StringOrNothing(item.emailPrinc) <> StringOrNothing(match.emailPrinc) = True) Then

                                    ' Only an idTipoRetorno of REJEITADOS is needed here, and
                                    ' excluido is not read. The enclosing test has already
                                    ' required the rejected S2205 to be newer than the S2200
                                    ' return and to carry the same IDTrabalhador.
                                    precisaEnviar = 1

                                End If


                                ' Dependant count against the rejected S2205, as in the other
                                ' cases.
                                If item.listaDependente.Count <> match.listaDependente.Count Or item.listaDependente.Any(Function(d) Not match.listaDependente.Any(Function(r) r.IDTrabalhador = d.IDTrabalhador And r.IDDependente = d.IDDependente)) Then
                                    ' Against a rejected event, a count mismatch means payroll
                                    ' gained or lost a dependant since the data that were
                                    ' rejected.
                                    precisaEnviar = 1
                                End If

                                ' Pairing here runs against the dependants of the rejected S2205,
                                ' under the same rule of matching both ids.
                                If item.listaDependente.Count > 0 And match.listaDependente.Count > 0 Then
                                    For Each item2 In item.listaDependente
                                        For Each item3 In match.listaDependente
                                            If item2.IDTrabalhador = item3.IDTrabalhador And item2.IDDependente = item3.IDDependente Then
                                                ' depSf and depSF differ only in letter case, which
                                                ' VB ignores, so these are the same five text
                                                ' comparisons as in the other cases.
                                                If item2.dtNascto <> item3.dtNascto Or
                                                   StringOrNothing(item2.tpDep) <> StringOrNothing(item3.tpDep) Or
                                                   StringOrNothing(item2.nmDep) <> StringOrNothing(item3.nmDep) Or
                                                   StringOrNothing(item2.cpfDep) <> StringOrNothing(item3.cpfDep) Or
                                                   StringOrNothing(item2.depIRRF) <> StringOrNothing(item3.depIRRF) Or
                                                   StringOrNothing(item2.depSF) <> StringOrNothing(item3.depSf) Then

                                                    ' Any changed paired dependant marks the worker as
                                                    ' changed since the rejection. It still needs the
                                                    ' message check below before anything is queued.
                                                    precisaEnviar = 1

                                                End If
                                            End If
                                        Next
                                    Next
                                End If

                                ' Even when data differ, the rejected event is queued here only if
                                ' its message is the duplicate notice: an event with the same
                                ' inscription type and number, CPF and change date already exists.
                                ' The text must match exactly, accents included, so other wording
                                ' from the service stops this branch. All other rejections are
                                ' handled by the second pass, which does no comparison.
                                If precisaEnviar = 1 Then
                                    'Vai reenviar o que foi apagado indevidamente
                                    If String.IsNullOrEmpty(match.mensagemProcessamento) = False AndAlso match.mensagemProcessamento.Contains("Foi localizado no sistema um evento em duplicidade com o evento a ser enviado, " &
                                                                                "mesmo Tipo de Inscrição, Número de Inscrição, CPF, Data de Alteração") = True Then
                                        ' The event is built as in the first case, so it carries
                                        ' this run's dtAlteracao rather than the date of the
                                        ' rejected event.
                                        Dim s2205Family As New S2205Mapping
                                        ' This build happens only when data differ and the
                                        ' duplicate notice is present. With no difference, nothing
                                        ' is queued even when the notice is there. With a
                                        ' difference and any other message, this branch adds
                                        ' nothing and the second pass handles the worker.
                                        s2205Family.IDTrabalhador = item.IDTrabalhador
                                        s2205Family.IDOperacao = OperacaoEvento.INCLUSAO
                                        s2205Family.Usuario = UsuarioBanco
                                        s2205Family.Maquina = Environment.MachineName
                                        ' No receipt from the rejected event is carried over.
                                        ' indRetif is 1 and nrRecibo is Nothing, the same as in
                                        ' every other event.
                                        s2205Family.indRetif = 1
                                        s2205Family.nrRecibo = Nothing
                                        s2205Family.tpAmb = TipoAmbiente
                                        s2205Family.procEmi = 1
                                        s2205Family.verProc = VersaoAplicativoEsocial
                                        s2205Family.versaoEsocial = VersaoEsocial
                                        s2205Family.tpInsc = 1
                                        s2205Family.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                        s2205Family.Cpf = item.Cpf
                                        ' Like every event in the run, the resend uses the shared
                                        ' date text parsed from dataAlteracaoFormatada.
                                        s2205Family.dtAlteracao = Convert.ToDateTime(dataAlteracaoFormatada)
                                        s2205Family.IDTrabalhador = item.IDTrabalhador
                                        s2205Family.nmTrab = item.nmTrab
                                        s2205Family.sexo = item.sexo
                                        s2205Family.racaCor = item.racaCor
                                        s2205Family.estCiv = item.estCiv
                                        s2205Family.grauInstr = item.grauInstr
                                        s2205Family.nmSoc = item.nmSoc
                                        s2205Family.paisNac = item.paisNac_Trab
                                        s2205Family.tpLograd_brasil = item.tpLograd_brasil
                                        s2205Family.dscLograd_brasil = item.dscLograd_brasil
                                        s2205Family.nrLograd_brasil = item.nrLograd_brasil
                                        s2205Family.complemento_brasil = item.complemento_brasil
                                        s2205Family.bairro_brasil = item.bairro_brasil
                                        s2205Family.cep_brasil = item.cep_brasil
                                        s2205Family.codMunic_brasil = item.codMunic_brasil
                                        s2205Family.uf_brasil = item.uf_brasil
                                        s2205Family.defFisica = item.defFisica
                                        s2205Family.defVisual = item.defVisual
                                        s2205Family.defAuditiva = item.defAuditiva
                                        s2205Family.defMental = item.defMental
                                        s2205Family.defIntelectual = item.defIntelectual
                                        s2205Family.tpRegtrab = item.tpRegTrab
                                        s2205Family.reabReadap = item.reabReadap
                                        s2205Family.infoCota = item.infoCota
                                        s2205Family.observacao = item.observacao

                                        ' The dependants come from current payroll, not from the
                                        ' rejected event, so dependant edits made since the
                                        ' rejection are included.
                                        Dim listaDependente2205 As New List(Of S2205Dependente)
                                        For Each j In item.listaDependente
                                            Dim s As New S2205Dependente
                                            s.IDDependente = j.IDDependente
                                            s.IDTrabalhador = j.IDTrabalhador
                                            s.cpfDep = j.cpfDep
                                            s.depIRRF = j.depIRRF
                                            s.depSf = j.depSF
                                            s.dtNascto = j.dtNascto
                                            s.incTrab = j.incTrab
                                            s.nmDep = j.nmDep
                                            s.sexoDep = j.sexoDep
                                            s.tpDep = j.tpDep
                                            listaDependente2205.Add(s)
                                        Next
                                        s2205Family.listaDependente = listaDependente2205
                                        s2205Family.fonePrinc = item.fonePrinc
                                        s2205Family.emailPrinc = item.emailPrinc
                                        ' This is the only add in the rejected branch. The second
                                        ' pass skips rejections that carry the duplicate notice,
                                        ' so a rejected worker gets at most one event per run.
                                        listaS2205.Add(s2205Family)
                                    End If

                                End If

                            ElseIf match.idTipoRetorno = TipoRetorno.SUCESSO And match.excluido = True Then
                                ' Third case: the S2205 was accepted but is marked excluido, so
                                ' the latest record that BuscaUltimoRegistro returns for the
                                ' worker's IDTrabalhador becomes the candidate baseline.
                                Dim aux As S2205Mapping = New S2205Business().BuscaUltimoRegistro(matchAllS2200Retorno.IDTrabalhador.Value)

                                'verifica se a ultima alteração do trabalhador é a dtAlteracao
                                If aux.IDTrabalhador = item.IDTrabalhador And Not IsNothing(aux) And Not IsNothing(matchAllS2200Retorno.dataHora) Then

                                    ' aux is used only when it is newer than the S2200 return. If
                                    ' it is not newer, nothing is queued for this worker.
                                    If aux.dataHora > matchAllS2200Retorno.dataHora = True Then

                                        ' Same field comparison, against the latest record from
                                        ' BuscaUltimoRegistro.
                                        If item.estCiv <> aux.estCiv Or
                                          StringOrNothing(item.Cpf) <> StringOrNothing(aux.Cpf) Or
                                          StringOrNothing(item.nmTrab) <> StringOrNothing(aux.nmTrab) Or
                                          StringOrNothing(item.grauInstr) <> StringOrNothing(aux.grauInstr) Or
                                          StringOrNothing(item.nmSoc) <> StringOrNothing(aux.nmSoc) Or
                                          StringOrNothing(item.paisNac_Trab) <> StringOrNothing(aux.paisNac) Or
                                          StringOrNothing(item.tpLograd_brasil) <> StringOrNothing(aux.tpLograd_brasil) Or
                                          StringOrNothing(item.dscLograd_brasil) <> StringOrNothing(aux.dscLograd_brasil) Or
                                          StringOrNothing(item.nrLograd_brasil) <> StringOrNothing(aux.nrLograd_brasil) Or
                                          StringOrNothing(item.complemento_brasil) <> StringOrNothing(aux.complemento_brasil) Or
                                          StringOrNothing(item.bairro_brasil) <> StringOrNothing(aux.bairro_brasil) Or
                                          StringOrNothing(item.cep_brasil) <> StringOrNothing(aux.cep_brasil) Or
                                          item.codMunic_brasil <> aux.codMunic_brasil Or
                                          StringOrNothing(item.uf_brasil) <> StringOrNothing(aux.uf_brasil) Or
                                          StringOrNothing(item.defFisica) <> StringOrNothing(aux.defFisica) Or
                                          StringOrNothing(item.defVisual) <> StringOrNothing(aux.defVisual) Or
                                          StringOrNothing(item.defAuditiva) <> StringOrNothing(aux.defAuditiva) Or
                                          StringOrNothing(item.defMental) <> StringOrNothing(aux.defMental) Or
                                          StringOrNothing(item.defIntelectual) <> StringOrNothing(aux.defIntelectual) Or
                                          StringOrNothing(item.reabReadap) <> StringOrNothing(aux.reabReadap) Or
                                          StringOrNothing(item.fonePrinc) <> StringOrNothing(aux.fonePrinc) Or
                                          StringOrNothing(item.emailPrinc) <> StringOrNothing(aux.emailPrinc) = True Then

                                            ' The baseline here is aux, the record returned by
                                            ' BuscaUltimoRegistro, not the excluded S2205 that
                                            ' match holds.
                                            precisaEnviar = 1

                                        End If


                                        ' Dependant count against that latest record.
                                        If item.listaDependente.Count <> aux.listaDependente.Count Or item.listaDependente.Any(Function(d) Not aux.listaDependente.Any(Function(r) r.IDTrabalhador = d.IDTrabalhador And r.IDDependente = d.IDDependente)) Then
                                            ' The count check reads aux.listaDependente, so the
                                            ' record from BuscaUltimoRegistro must carry a
                                            ' dependant list, possibly empty, whenever this point
                                            ' is reached.
                                            precisaEnviar = 1
                                        End If

                                        ' Pairs are formed against aux's dependants with the same
                                        ' two-id rule.
                                        If item.listaDependente.Count > 0 And aux.listaDependente.Count > 0 Then
                                            For Each item2 In item.listaDependente
                                                For Each item3 In aux.listaDependente
                                                    If item2.IDTrabalhador = item3.IDTrabalhador And item2.IDDependente = item3.IDDependente Then
                                                        ' This repeats the dependant comparison of the other
                                                        ' cases, here against aux. depsf and depSF differ
                                                        ' only in letter case.
                                                        If item2.dtNascto <> item3.dtNascto Or
                                                   StringOrNothing(item2.tpDep) <> StringOrNothing(item3.tpDep) Or
                                                   StringOrNothing(item2.nmDep) <> StringOrNothing(item3.nmDep) Or
                                                   StringOrNothing(item2.cpfDep) <> StringOrNothing(item3.cpfDep) Or
                                                   StringOrNothing(item2.depIRRF) <> StringOrNothing(item3.depIRRF) Or
                                                   StringOrNothing(item2.depSF) <> StringOrNothing(item3.depsf) Then

                                                            ' One changed dependant of aux is enough to queue
                                                            ' the worker.
                                                            precisaEnviar = 1

                                                        End If
                                                    End If
                                                Next
                                            Next
                                        End If

                                        ' The event is built as in the first case, from current
                                        ' payroll data.
                                        If precisaEnviar = 1 Then
                                            ' An event is built only when aux belongs to the
                                            ' worker, is newer than the S2200 return, and some
                                            ' field or dependant differs from it.
                                            Dim s2205Family As New S2205Mapping
                                            s2205Family.IDTrabalhador = item.IDTrabalhador
                                            s2205Family.IDOperacao = OperacaoEvento.INCLUSAO
                                            s2205Family.Usuario = UsuarioBanco
                                            s2205Family.Maquina = Environment.MachineName
                                            ' As elsewhere, the event is an original with no
                                            ' receipt. Neither the excluded S2205 nor aux supplies
                                            ' an nrRecibo.
                                            s2205Family.indRetif = 1
                                            s2205Family.nrRecibo = Nothing
                                            s2205Family.tpAmb = TipoAmbiente
                                            s2205Family.procEmi = 1
                                            s2205Family.verProc = VersaoAplicativoEsocial
                                            s2205Family.versaoEsocial = VersaoEsocial
                                            s2205Family.tpInsc = 1
                                            s2205Family.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                            s2205Family.Cpf = item.Cpf
                                            ' The run's date applies here too, regardless of the
                                            ' change date held by aux or by the excluded S2205.
                                            s2205Family.dtAlteracao = Convert.ToDateTime(dataAlteracaoFormatada)
                                            s2205Family.IDTrabalhador = item.IDTrabalhador
                                            s2205Family.nmTrab = item.nmTrab
                                            s2205Family.sexo = item.sexo
                                            s2205Family.racaCor = item.racaCor
                                            s2205Family.estCiv = item.estCiv
                                            s2205Family.grauInstr = item.grauInstr
                                            s2205Family.nmSoc = item.nmSoc
                                            s2205Family.paisNac = item.paisNac_Trab
                                            s2205Family.tpLograd_brasil = item.tpLograd_brasil
                                            s2205Family.dscLograd_brasil = item.dscLograd_brasil
                                            s2205Family.nrLograd_brasil = item.nrLograd_brasil
                                            s2205Family.complemento_brasil = item.complemento_brasil
                                            s2205Family.bairro_brasil = item.bairro_brasil
                                            s2205Family.cep_brasil = item.cep_brasil
                                            s2205Family.codMunic_brasil = item.codMunic_brasil
                                            s2205Family.uf_brasil = item.uf_brasil
                                            s2205Family.defFisica = item.defFisica
                                            s2205Family.defVisual = item.defVisual
                                            s2205Family.defAuditiva = item.defAuditiva
                                            s2205Family.defMental = item.defMental
                                            s2205Family.defIntelectual = item.defIntelectual
                                            s2205Family.tpRegtrab = item.tpRegTrab
                                            s2205Family.reabReadap = item.reabReadap
                                            s2205Family.infoCota = item.infoCota
                                            s2205Family.observacao = item.observacao

                                            ' As in every case, the dependants come from payroll
                                            ' and not from aux.
                                            Dim listaDependente2205 As New List(Of S2205Dependente)
                                            For Each j In item.listaDependente
                                                Dim s As New S2205Dependente
                                                s.IDDependente = j.IDDependente
                                                s.IDTrabalhador = j.IDTrabalhador
                                                s.cpfDep = j.cpfDep
                                                s.depIRRF = j.depIRRF
                                                s.depSf = j.depSF
                                                s.dtNascto = j.dtNascto
                                                s.incTrab = j.incTrab
                                                s.nmDep = j.nmDep
                                                s.sexoDep = j.sexoDep
                                                s.tpDep = j.tpDep
                                                listaDependente2205.Add(s)
                                            Next
                                            s2205Family.listaDependente = listaDependente2205
                                            s2205Family.fonePrinc = item.fonePrinc
                                            s2205Family.emailPrinc = item.emailPrinc
                                            ' This is the only add in this sub-branch, so the
                                            ' worker is queued at most once here.
                                            listaS2205.Add(s2205Family)
                                        End If

                                    End If
                                ElseIf IsNothing(matchAllS2200Retorno) = False And IsNothing(aux.IDTrabalhador) Then
                                    'Verifica se existe algum retorno sucesso para esse trabalhador----------------------------
                                    If matchAllS2200Retorno.idTipoRetorno = TipoRetorno.SUCESSO And matchAllS2200Retorno.excluido <> True Then

                                        ' When BuscaUltimoRegistro returns no IDTrabalhador, the
                                        ' baseline falls back to the S2200 return, under the same
                                        ' accepted and not excluded rule as the first case.
                                        If item.estCiv <> matchAllS2200Retorno.estCiv Or
                                           StringOrNothing(item.Cpf) <> StringOrNothing(matchAllS2200Retorno.Cpf) Or
                                           StringOrNothing(item.nmTrab) <> StringOrNothing(matchAllS2200Retorno.nmTrab) Or
                                           StringOrNothing(item.grauInstr) <> StringOrNothing(matchAllS2200Retorno.grauInstr) Or
                                           StringOrNothing(item.nmSoc) <> StringOrNothing(matchAllS2200Retorno.nmSoc) Or
                                           StringOrNothing(item.paisNac_Trab) <> StringOrNothing(matchAllS2200Retorno.paisNac_Trab) Or
                                           StringOrNothing(item.tpLograd_brasil) <> StringOrNothing(matchAllS2200Retorno.tpLograd_brasil) Or
                                           StringOrNothing(item.dscLograd_brasil) <> StringOrNothing(matchAllS2200Retorno.dscLograd_brasil) Or
                                           StringOrNothing(item.nrLograd_brasil) <> StringOrNothing(matchAllS2200Retorno.nrLograd_brasil) Or
                                           StringOrNothing(item.complemento_brasil) <> StringOrNothing(matchAllS2200Retorno.complemento_brasil) Or
                                           StringOrNothing(item.bairro_brasil) <> StringOrNothing(matchAllS2200Retorno.bairro_brasil) Or
                                           StringOrNothing(item.cep_brasil) <> StringOrNothing(matchAllS2200Retorno.cep_brasil) Or
                                           item.codMunic_brasil <> matchAllS2200Retorno.codMunic_brasil Or
                                           StringOrNothing(item.uf_brasil) <> StringOrNothing(matchAllS2200Retorno.uf_brasil) Or
                                           StringOrNothing(item.defFisica) <> StringOrNothing(matchAllS2200Retorno.defFisica) Or
                                           StringOrNothing(item.defVisual) <> StringOrNothing(matchAllS2200Retorno.defVisual) Or
                                           StringOrNothing(item.defAuditiva) <> StringOrNothing(matchAllS2200Retorno.defAuditiva) Or
                                           StringOrNothing(item.defMental) <> StringOrNothing(matchAllS2200Retorno.defMental) Or
                                           StringOrNothing(item.defIntelectual) <> StringOrNothing(matchAllS2200Retorno.defIntelectual) Or
                                           StringOrNothing(item.reabReadap) <> StringOrNothing(matchAllS2200Retorno.reabReadap) Or
                                           StringOrNothing(item.fonePrinc) <> StringOrNothing(matchAllS2200Retorno.fonePrinc) Or
                                           StringOrNothing(item.emailPrinc) <> StringOrNothing(matchAllS2200Retorno.emailPrinc) = True Then

                                            ' This fallback runs when aux has no IDTrabalhador.
                                            ' The S2200 return must be accepted and not excluded,
                                            ' so any other state of that return leaves the worker
                                            ' unqueued in the first pass.
                                            precisaEnviar = 1

                                        End If


                                        ' Dependant count against the S2200 return, as in the
                                        ' first case.
                                        If item.listaDependente.Count <> matchAllS2200Retorno.listaDependente.Count Or item.listaDependente.Any(Function(d) Not matchAllS2200Retorno.listaDependente.Any(Function(r) r.IDTrabalhador = d.IDTrabalhador And r.IDDependente = d.IDDependente)) Then
                                            ' This count check runs against the S2200 return's
                                            ' dependants, exactly as in the first case.
                                            precisaEnviar = 1
                                        End If

                                        ' Dependants are paired against the S2200 return, the same
                                        ' as in the first case.
                                        If item.listaDependente.Count > 0 And matchAllS2200Retorno.listaDependente.Count > 0 Then
                                            For Each item2 In item.listaDependente
                                                For Each item3 In matchAllS2200Retorno.listaDependente
                                                    If item2.IDTrabalhador = item3.IDTrabalhador And item2.IDDependente = item3.IDDependente Then
                                                        ' The fields compared are the same six as in every
                                                        ' other pairing. depSF is written the same way on
                                                        ' both sides here.
                                                        If item2.dtNascto <> item3.dtNascto Or
                                                   StringOrNothing(item2.tpDep) <> StringOrNothing(item3.tpDep) Or
                                                   StringOrNothing(item2.nmDep) <> StringOrNothing(item3.nmDep) Or
                                                   StringOrNothing(item2.cpfDep) <> StringOrNothing(item3.cpfDep) Or
                                                   StringOrNothing(item2.depIRRF) <> StringOrNothing(item3.depIRRF) Or
                                                   StringOrNothing(item2.depSF) <> StringOrNothing(item3.depSF) Then

                                                            precisaEnviar = 1

                                                        End If
                                                    End If
                                                Next
                                            Next
                                        End If

                                        ' The event is built as in the first case.
                                        If precisaEnviar = 1 Then
                                            ' The event is built from current payroll data with
                                            ' the same fixed header values.
                                            Dim s2205Family As New S2205Mapping
                                            s2205Family.IDTrabalhador = item.IDTrabalhador
                                            s2205Family.IDOperacao = OperacaoEvento.INCLUSAO
                                            s2205Family.Usuario = UsuarioBanco
                                            s2205Family.Maquina = Environment.MachineName
                                            s2205Family.indRetif = 1
                                            s2205Family.nrRecibo = Nothing
                                            s2205Family.tpAmb = TipoAmbiente
                                            s2205Family.procEmi = 1
                                            s2205Family.verProc = VersaoAplicativoEsocial
                                            s2205Family.versaoEsocial = VersaoEsocial
                                            s2205Family.tpInsc = 1
                                            s2205Family.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                            s2205Family.Cpf = item.Cpf
                                            ' The same run date text is parsed again, so an
                                            ' unparseable text fails here as it would in any other
                                            ' case.
                                            s2205Family.dtAlteracao = Convert.ToDateTime(dataAlteracaoFormatada)
                                            s2205Family.IDTrabalhador = item.IDTrabalhador
                                            s2205Family.nmTrab = item.nmTrab
                                            s2205Family.sexo = item.sexo
                                            s2205Family.racaCor = item.racaCor
                                            s2205Family.estCiv = item.estCiv
                                            s2205Family.grauInstr = item.grauInstr
                                            s2205Family.nmSoc = item.nmSoc
                                            s2205Family.paisNac = item.paisNac_Trab
                                            s2205Family.tpLograd_brasil = item.tpLograd_brasil
                                            s2205Family.dscLograd_brasil = item.dscLograd_brasil
                                            s2205Family.nrLograd_brasil = item.nrLograd_brasil
                                            s2205Family.complemento_brasil = item.complemento_brasil
                                            s2205Family.bairro_brasil = item.bairro_brasil
                                            s2205Family.cep_brasil = item.cep_brasil
                                            s2205Family.codMunic_brasil = item.codMunic_brasil
                                            s2205Family.uf_brasil = item.uf_brasil
                                            s2205Family.defFisica = item.defFisica
                                            s2205Family.defVisual = item.defVisual
                                            s2205Family.defAuditiva = item.defAuditiva
                                            s2205Family.defMental = item.defMental
                                            s2205Family.defIntelectual = item.defIntelectual
                                            s2205Family.tpRegtrab = item.tpRegTrab
                                            s2205Family.reabReadap = item.reabReadap
                                            s2205Family.infoCota = item.infoCota
                                            s2205Family.observacao = item.observacao

                                            ' The dependant copy is the same as in the other
                                            ' cases.
                                            Dim listaDependente2205 As New List(Of S2205Dependente)
                                            For Each j In item.listaDependente
                                                Dim s As New S2205Dependente
                                                s.IDDependente = j.IDDependente
                                                s.IDTrabalhador = j.IDTrabalhador
                                                s.cpfDep = j.cpfDep
                                                s.depIRRF = j.depIRRF
                                                s.depSf = j.depSF
                                                s.dtNascto = j.dtNascto
                                                s.incTrab = j.incTrab
                                                s.nmDep = j.nmDep
                                                s.sexoDep = j.sexoDep
                                                s.tpDep = j.tpDep
                                                listaDependente2205.Add(s)
                                            Next
                                            s2205Family.listaDependente = listaDependente2205
                                            s2205Family.fonePrinc = item.fonePrinc
                                            s2205Family.emailPrinc = item.emailPrinc
                                            ' This is the only add in the fallback, so it too
                                            ' queues the worker at most once.
                                            listaS2205.Add(s2205Family)

                                        End If

                                    End If

                                End If

                            End If

                        End If


                    End If
                Next

                'Envia cadastros apagados
                For Each item In allS2200ProcFolha
                    ' Second pass: every payroll worker whose S2205 was rejected for any reason
                    ' other than the duplicate notice is queued again. This pass compares nothing
                    ' and ignores the S2200 return and the dates. Each worker is queued at most
                    ' once overall, because the first loop needs no S2205, an accepted one, or a
                    ' rejection carrying the duplicate notice, which this pass excludes. Events
                    ' from this pass come after those of the first loop.
                    Dim match = allS2205.Where(Function(x) x.Cpf = item.Cpf).OrderByDescending(Function(x) x.dataHora).FirstOrDefault
                    ' Only the latest S2205 by dataHora counts, so an older rejection behind a
                    ' newer accepted event does not bring the worker here. A worker with no S2205
                    ' at all is passed over. No S2200 return is needed, so a rejected S2205 with
                    ' no matching return can be queued only in this pass.
                    If IsNothing(match) = False Then
                        ' The worker stays in this pass on every run for as long as its record in
                        ' allS2205 is rejected.
                        If match.idTipoRetorno = TipoRetorno.REJEITADOS Then
                            ' OrElse stops before Contains when the message is Nothing or empty; a
                            ' rejection with no message counts as one to resend.
                            If String.IsNullOrEmpty(match.mensagemProcessamento) = True OrElse match.mensagemProcessamento.Contains("Foi localizado no sistema um evento em duplicidade com o evento a ser enviado, " &
                            "mesmo Tipo de Inscrição, Número de Inscrição, CPF, Data de Alteração") = False Then
                                ' The event is built from current payroll data, with the same
                                ' fixed header values as in the first loop.
                                Dim s2205Family As New S2205Mapping
                                s2205Family.IDTrabalhador = item.IDTrabalhador
                                s2205Family.IDOperacao = OperacaoEvento.INCLUSAO
                                s2205Family.Usuario = UsuarioBanco
                                s2205Family.Maquina = Environment.MachineName
                                ' The resend goes out as an original with no receipt, like the
                                ' first-pass events. Nothing from the rejected record's header is
                                ' reused.
                                s2205Family.indRetif = 1
                                s2205Family.nrRecibo = Nothing
                                s2205Family.tpAmb = TipoAmbiente
                                s2205Family.procEmi = 1
                                s2205Family.verProc = VersaoAplicativoEsocial
                                s2205Family.versaoEsocial = VersaoEsocial
                                s2205Family.tpInsc = 1
                                s2205Family.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                s2205Family.Cpf = item.Cpf
                                ' The resend carries this run's date, not the change date of the
                                ' rejected event.
                                s2205Family.dtAlteracao = Convert.ToDateTime(dataAlteracaoFormatada)
                                s2205Family.IDTrabalhador = item.IDTrabalhador
                                s2205Family.nmTrab = item.nmTrab
                                s2205Family.sexo = item.sexo
                                s2205Family.racaCor = item.racaCor
                                s2205Family.estCiv = item.estCiv
                                s2205Family.grauInstr = item.grauInstr
                                s2205Family.nmSoc = item.nmSoc
                                ' All content comes from current payroll, so a resend includes any
                                ' edits made after the rejection. With no edits, it repeats the
                                ' data that were rejected.
                                s2205Family.paisNac = item.paisNac_Trab
                                s2205Family.tpLograd_brasil = item.tpLograd_brasil
                                s2205Family.dscLograd_brasil = item.dscLograd_brasil
                                s2205Family.nrLograd_brasil = item.nrLograd_brasil
                                s2205Family.complemento_brasil = item.complemento_brasil
                                s2205Family.bairro_brasil = item.bairro_brasil
                                s2205Family.cep_brasil = item.cep_brasil
                                s2205Family.codMunic_brasil = item.codMunic_brasil
                                s2205Family.uf_brasil = item.uf_brasil
                                s2205Family.defFisica = item.defFisica
                                s2205Family.defVisual = item.defVisual
                                s2205Family.defAuditiva = item.defAuditiva
                                s2205Family.defMental = item.defMental
                                s2205Family.defIntelectual = item.defIntelectual
                                s2205Family.tpRegtrab = item.tpRegTrab
                                s2205Family.reabReadap = item.reabReadap
                                s2205Family.infoCota = item.infoCota
                                s2205Family.observacao = item.observacao

                                ' Dependants come from the current payroll list, in payroll order.
                                Dim listaDependente2205 As New List(Of S2205Dependente)
                                For Each j In item.listaDependente
                                    Dim s As New S2205Dependente
                                    s.IDDependente = j.IDDependente
                                    s.IDTrabalhador = j.IDTrabalhador
                                    s.cpfDep = j.cpfDep
                                    s.depIRRF = j.depIRRF
                                    s.depSf = j.depSF
                                    s.dtNascto = j.dtNascto
                                    s.incTrab = j.incTrab
                                    s.nmDep = j.nmDep
                                    s.sexoDep = j.sexoDep
                                    s.tpDep = j.tpDep
                                    listaDependente2205.Add(s)
                                Next
                                s2205Family.listaDependente = listaDependente2205
                                s2205Family.fonePrinc = item.fonePrinc
                                s2205Family.emailPrinc = item.emailPrinc
                                ' Every add in this pass happens after the first loop has
                                ' finished, so these resends always follow the events built from
                                ' detected changes.
                                listaS2205.Add(s2205Family)

                            End If

                        End If
                    End If
                Next

            End If

            ' Within each pass, events follow the order of allS2200ProcFolha.
            Return listaS2205
        Catch ex As Exception
            ' Any failure ends here, including a duplicate Cpf or a date that does not parse. The
            ' user sees the full exception text and the caller gets Nothing, never a partial list.
            MsgBox(ex.ToString)
            ' MsgBox waits until the user closes the dialog, so this Return runs only after the
            ' user closes it, and the caller stays blocked until then.
            Return Nothing
        End Try
    End Function

End Class
