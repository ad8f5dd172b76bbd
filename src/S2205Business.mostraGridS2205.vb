Imports Dapper

Partial Public Class S2205Business
    ''' <summary>
    ''' Builds the S2205 events for the grid. The first pass lists workers whose payroll data
    ''' differs from the latest accepted record. The second pass lists S2205 records that were
    ''' rejected or are still awaiting processing. Each CPF ends up with at most one event across
    ''' both passes.
    ''' </summary>
    Public Function mostraGridS2205(listESocial As List(Of S2205Mapping), listFolha As List(Of S2200Mapping), listESocialPrimario As List(Of S2200Mapping)) As List(Of Evento)
        Try
            Dim listEvent As New List(Of Evento)
            ' Each payroll entry is handled on its own, with two linear searches per entry, so the
            ' work grows with the payroll size times the list sizes. If two payroll entries shared
            ' a CPF, both would be compared against the same baseline, and each could produce an
            ' event.
            For Each item As S2200Mapping In listFolha
                ' When a CPF appears more than once in a list, the most recent record by dataHora
                ' is used.
                Dim ESocialPrimario As S2200Mapping = listESocialPrimario.Where(Function(f) f.CPF = item.Cpf).OrderByDescending(Function(f) f.dataHora).FirstOrDefault
                ' This lookup matches on CPF only, and the IDTrabalhador match is checked later in
                ' the ElseIf. The newest record is taken whatever its status. Suppose one CPF has
                ' an accepted record at 10:00 and a rejected one at 11:00. The rejected 11:00
                ' record is chosen, and the accepted one is never consulted in either pass.
                Dim ESocial As S2205Mapping = listESocial.Where(Function(f) f.CPF = item.Cpf).OrderByDescending(Function(f) f.dataHora).FirstOrDefault
                ' Acts as a 0/1 flag that any single difference sets to 1. It is declared inside
                ' the loop, so it starts at 0 for every worker.
                Dim alterarDep As Integer = 0


                ' There is no S2205 yet for this CPF, so the S2200 record is the baseline. Workers
                ' with no S2200 record are skipped by this first pass entirely.
                If IsNothing(ESocial) And Not IsNothing(ESocialPrimario) Then
                    ' The S2200 is only used as a baseline when it was accepted (idTipoRetorno 1)
                    ' and is not marked as excluded.
                    Dim ativo = ESocialPrimario.idTipoRetorno = TipoRetorno.SUCESSO And ESocialPrimario.excluido = False
                    ' When ativo is False, the first pass lists nothing for this worker. The
                    ' second pass cannot list them either, because it only looks at S2205 records,
                    ' and this branch runs only when the CPF has none.
                    If ativo Then
                        ' A difference in any one field is enough to send an event. estCiv and
                        ' codMunic_brasil are compared directly, and every other field goes
                        ' through StringOrNothing.
                        If item.estCiv <> ESocialPrimario.estCiv Or StringOrNothing(item.Cpf) <> StringOrNothing(ESocialPrimario.Cpf) Or StringOrNothing(item.nmTrab) <> StringOrNothing(ESocialPrimario.nmTrab) Or StringOrNothing(item.grauInstr) <> StringOrNothing(ESocialPrimario.grauInstr) _
                            Or StringOrNothing(item.nmSoc) <> StringOrNothing(ESocialPrimario.nmSoc) Or StringOrNothing(item.paisNac_Trab) <> StringOrNothing(ESocialPrimario.paisNac_Trab) Or StringOrNothing(item.tpLograd_brasil) <> StringOrNothing(ESocialPrimario.tpLograd_brasil) _
                            Or StringOrNothing(item.dscLograd_brasil) <> StringOrNothing(ESocialPrimario.dscLograd_brasil) Or StringOrNothing(item.nrLograd_brasil) <> StringOrNothing(ESocialPrimario.nrLograd_brasil) Or StringOrNothing(item.complemento_brasil) <> StringOrNothing(ESocialPrimario.complemento_brasil) _
                            Or StringOrNothing(item.bairro_brasil) <> StringOrNothing(ESocialPrimario.bairro_brasil) Or StringOrNothing(item.cep_brasil) <> StringOrNothing(ESocialPrimario.cep_brasil) Or item.codMunic_brasil <> ESocialPrimario.codMunic_brasil _
                            Or StringOrNothing(item.uf_brasil) <> StringOrNothing(ESocialPrimario.uf_brasil) _
                            Or StringOrNothing(item.defFisica) <> StringOrNothing(ESocialPrimario.defFisica) Or StringOrNothing(item.defVisual) <> StringOrNothing(ESocialPrimario.defVisual) Or StringOrNothing(item.defAuditiva) <> StringOrNothing(ESocialPrimario.defAuditiva) _
                            Or StringOrNothing(item.defMental) <> StringOrNothing(ESocialPrimario.defMental) Or StringOrNothing(item.defIntelectual) <> StringOrNothing(ESocialPrimario.defIntelectual) Or StringOrNothing(item.reabReadap) <> StringOrNothing(ESocialPrimario.reabReadap) _
                            Or StringOrNothing(item.fonePrinc) <> StringOrNothing(ESocialPrimario.fonePrinc) Or StringOrNothing(item.emailPrinc) <> StringOrNothing(ESocialPrimario.emailPrinc) Then
                            ' The flag is set without leaving the checks, so the dependent
                            ' comparisons below still run. They can only set it to 1 again, so the
                            ' order of the three checks does not change the outcome.
                            alterarDep = 1
                        End If
                        ' A different count catches dependents that were added or removed. The
                        ' pairwise loop below cannot see those, because it only compares
                        ' dependents found on both sides.
                        If (item.listaDependente.Count) <> ESocialPrimario.listaDependente.Count Or item.listaDependente.Any(Function(d) Not ESocialPrimario.listaDependente.Any(Function(r) r.IDTrabalhador = d.IDTrabalhador And r.IDDependente = d.IDDependente)) Then
                            ' Example: payroll keys (7,1) and (7,2) against sent keys (7,1) and
                            ' (7,3). Both counts are 2, but (7,2) has no partner on the sent side,
                            ' so the Any test is True. When the counts are equal and no key
                            ' repeats inside a list, this one-way test also catches keys that
                            ' exist only on the sent side.
                            alterarDep = 1
                        End If
                        ' If either side has no dependents this loop is skipped. The count check
                        ' above has already flagged the case where only one side is empty, for
                        ' example 2 in payroll against 0 sent.
                        If item.listaDependente.Count > 0 And ESocialPrimario.listaDependente.Count > 0 Then
                            ' Each payroll dependent is compared with every sent dependent, so the
                            ' cost is the product of the two counts. Only pairs whose two keys
                            ' both match reach the field comparison.
                            For Each itemDep As S2200Dependente In item.listaDependente
                                ' The iteration order of neither list matters. If a key repeated
                                ' on the sent side, the payroll dependent would be compared with
                                ' each copy, and a mismatch with any copy sets the flag.
                                For Each repDep As S2200Dependente In ESocialPrimario.listaDependente
                                    ' Dependents are paired by IDTrabalhador and IDDependente, not
                                    ' by position, so the order of the two lists does not matter.
                                    If itemDep.IDTrabalhador = repDep.IDTrabalhador And itemDep.IDDependente = repDep.IDDependente Then
                                        ' Birth dates are compared as stored. Every text field
                                        ' first goes through StringOrNothing on both sides, so the
                                        ' test compares what StringOrNothing returns for each
                                        ' side, not the raw values.
                                        If itemDep.dtNascto <> repDep.dtNascto Or StringOrNothing(itemDep.tpDep) <> StringOrNothing(repDep.tpDep) Or StringOrNothing(itemDep.nmDep) <> StringOrNothing(repDep.nmDep) _
                                            Or StringOrNothing(itemDep.cpfDep) <> StringOrNothing(repDep.cpfDep) Or StringOrNothing(itemDep.depIRRF) <> StringOrNothing(repDep.depIRRF) Or StringOrNothing(itemDep.depSF) <> StringOrNothing(repDep.depSF) Then
                                            ' The loops keep running after a mismatch, and a later
                                            ' pair cannot clear the flag. One differing field in
                                            ' one dependent is therefore enough to queue the
                                            ' event.
                                            alterarDep = 1
                                        End If
                                    End If
                                Next
                            Next
                        End If
                        ' Only one event is created per worker, however many fields or dependents
                        ' differ.
                        If alterarDep = 1 Then
                            ' This is a new event still to be sent: idTipoRetorno 4, "Aguardando
                            ' Envio", and an empty protocol, receipt and Id. Observacao reads
                            ' "IDTrabalhador - Cpf - matricula - nmTrab", with matricula taken
                            ' from the S2200 record.
                            Dim ev = New Evento With {
                          .Nome = "S2205",
                          .Descricao = "Alteração de Dados Cadastrais do Trabalhador",
                          .IniValid = "",
                          .Grupo = New Utils().GetGrupo(.Nome),
                          .Schema = "http://www.esocial.gov.br/schema/evt/evtAltCadastral/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial),
                          .XSD = Utils.eventoXml(.Nome),
                          .Protocolo = "",
                          .XmlRetorno = "",
                          .IDOperacao = OperacaoEvento.INCLUSAO,
                          .SituacaoEnvio = "Aguardando Envio",
                          .idTipoRetorno = TipoRetorno.NAO_GERADO,
                          .NumeroRecibo = "",
                          .Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & ESocialPrimario.matricula & " - " & item.nmTrab,
                          .Id = ""
                      }
                            ' The If and ElseIf arms that choose the baseline exclude each other,
                            ' and each queues at most one event. So the first pass adds at most
                            ' one event per payroll entry.
                            listEvent.Add(ev)
                        End If
                    End If
                ElseIf Not IsNothing(ESocial) And Not IsNothing(ESocialPrimario) Then
                    ' The S2205 is used as the baseline only when it is newer than the S2200 and
                    ' belongs to the same worker. Otherwise the first pass lists nothing for this
                    ' worker.
                    If ESocial.dataHora > ESocialPrimario.dataHora And ESocial.IDTrabalhador = ESocialPrimario.IDTrabalhador Then
                        ' An accepted, non-excluded S2205 is the most recent data the government
                        ' side holds, so the payroll data is compared against it.
                        If ESocial.idTipoRetorno = TipoRetorno.SUCESSO And ESocial.excluido = False Then
                            ' On the S2205 record the country field is paisNac, while the payroll
                            ' side keeps using paisNac_Trab.
                            If item.estCiv <> ESocial.estCiv Or StringOrNothing(item.Cpf) <> StringOrNothing(ESocial.Cpf) Or StringOrNothing(item.nmTrab) <> StringOrNothing(ESocial.nmTrab) Or StringOrNothing(item.grauInstr) <> StringOrNothing(ESocial.grauInstr) _
                            Or StringOrNothing(item.nmSoc) <> StringOrNothing(ESocial.nmSoc) Or StringOrNothing(item.paisNac_Trab) <> StringOrNothing(ESocial.paisNac) Or StringOrNothing(item.tpLograd_brasil) <> StringOrNothing(ESocial.tpLograd_brasil) _
                            Or StringOrNothing(item.dscLograd_brasil) <> StringOrNothing(ESocial.dscLograd_brasil) Or StringOrNothing(item.nrLograd_brasil) <> StringOrNothing(ESocial.nrLograd_brasil) Or StringOrNothing(item.complemento_brasil) <> StringOrNothing(ESocial.complemento_brasil) _
                            Or StringOrNothing(item.bairro_brasil) <> StringOrNothing(ESocial.bairro_brasil) Or StringOrNothing(item.cep_brasil) <> StringOrNothing(ESocial.cep_brasil) Or item.codMunic_brasil <> ESocial.codMunic_brasil _
                            Or StringOrNothing(item.uf_brasil) <> StringOrNothing(ESocial.uf_brasil) _
                            Or StringOrNothing(item.defFisica) <> StringOrNothing(ESocial.defFisica) Or StringOrNothing(item.defVisual) <> StringOrNothing(ESocial.defVisual) Or StringOrNothing(item.defAuditiva) <> StringOrNothing(ESocial.defAuditiva) _
                            Or StringOrNothing(item.defMental) <> StringOrNothing(ESocial.defMental) Or StringOrNothing(item.defIntelectual) <> StringOrNothing(ESocial.defIntelectual) Or StringOrNothing(item.reabReadap) <> StringOrNothing(ESocial.reabReadap) _
                            Or StringOrNothing(item.fonePrinc) <> StringOrNothing(ESocial.fonePrinc) Or StringOrNothing(item.emailPrinc) <> StringOrNothing(ESocial.emailPrinc) Then
                                ' This is the same field set as the no-S2205 branch, but the
                                ' baseline is now the accepted S2205. A change that an earlier
                                ' S2205 already carried therefore does not raise a new event.
                                alterarDep = 1
                            End If
                            ' The key match works across two dependent types. Payroll dependents
                            ' are S2200Dependente and the sent ones come from the S2205 record,
                            ' and they are paired through properties of the same names,
                            ' IDTrabalhador and IDDependente.
                            If (item.listaDependente.Count) <> ESocial.listaDependente.Count Or item.listaDependente.Any(Function(d) Not ESocial.listaDependente.Any(Function(r) r.IDTrabalhador = d.IDTrabalhador And r.IDDependente = d.IDDependente)) Then
                                alterarDep = 1
                            End If
                            If item.listaDependente.Count > 0 And ESocial.listaDependente.Count > 0 Then
                                ' As in the S2200 branch, the outer loop runs over payroll
                                ' dependents. Every payroll dependent that has a partner on the
                                ' sent side is compared field by field.
                                For Each itemDep As S2200Dependente In item.listaDependente
                                    ' S2205 dependents are S2205Dependente, whose family-allowance
                                    ' field is named depSf rather than depSF.
                                    For Each repDep As S2205Dependente In ESocial.listaDependente
                                        ' Pairs with different keys are passed over without
                                        ' effect. A dependent with no partner has already been
                                        ' caught by the count and Any test above.
                                        If itemDep.IDTrabalhador = repDep.IDTrabalhador And itemDep.IDDependente = repDep.IDDependente Then
                                            If itemDep.dtNascto <> repDep.dtNascto Or StringOrNothing(itemDep.tpDep) <> StringOrNothing(repDep.tpDep) Or StringOrNothing(itemDep.nmDep) <> StringOrNothing(repDep.nmDep) _
                                            Or StringOrNothing(itemDep.cpfDep) <> StringOrNothing(repDep.cpfDep) Or StringOrNothing(itemDep.depIRRF) <> StringOrNothing(repDep.depIRRF) Or StringOrNothing(itemDep.depSF) <> StringOrNothing(repDep.depSf) Then
                                                alterarDep = 1
                                            End If
                                        End If
                                    Next
                                Next
                            End If


                            ' The flag is read only after the field checks and both dependent
                            ' checks have finished, so any one of them alone is enough to queue
                            ' the event.
                            If alterarDep = 1 Then
                                ' The event fields match the no-S2205 branch exactly, including
                                ' matricula from the S2200 record. The row itself does not show
                                ' which baseline produced it.
                                Dim ev = New Evento With {
                              .Nome = "S2205",
                              .Descricao = "Alteração de Dados Cadastrais do Trabalhador",
                              .IniValid = "",
                              .Grupo = New Utils().GetGrupo(.Nome),
                              .Schema = "http://www.esocial.gov.br/schema/evt/evtAltCadastral/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial),
                              .XSD = Utils.eventoXml(.Nome),
                              .Protocolo = "",
                              .XmlRetorno = "",
                              .IDOperacao = OperacaoEvento.INCLUSAO,
                              .SituacaoEnvio = "Aguardando Envio",
                              .idTipoRetorno = TipoRetorno.NAO_GERADO,
                              .NumeroRecibo = "",
                              .Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & ESocialPrimario.matricula & " - " & item.nmTrab,
                              .Id = ""
                              }
                                ' Events are appended while the payroll loop is still running, so
                                ' new sends stay in payroll order in the result.
                                listEvent.Add(ev)
                            End If
                        Else
                            ' A rejected S2205 (idTipoRetorno 2) is compared against the data that
                            ' was rejected, not against the S2200.
                            If ESocial.idTipoRetorno = TipoRetorno.REJEITADOS Then
                                ' This branch runs only when the S2205 is newer than the S2200,
                                ' belongs to the same worker, and is not both accepted and active.
                                ' If the payroll still holds exactly the rejected data, the flag
                                ' stays 0 and the first pass queues nothing.
                                If item.estCiv <> ESocial.estCiv Or StringOrNothing(item.Cpf) <> StringOrNothing(ESocial.Cpf) Or StringOrNothing(item.nmTrab) <> StringOrNothing(ESocial.nmTrab) Or StringOrNothing(item.grauInstr) <> StringOrNothing(ESocial.grauInstr) _
                                Or StringOrNothing(item.nmSoc) <> StringOrNothing(ESocial.nmSoc) Or StringOrNothing(item.paisNac_Trab) <> StringOrNothing(ESocial.paisNac) Or StringOrNothing(item.tpLograd_brasil) <> StringOrNothing(ESocial.tpLograd_brasil) _
                                Or StringOrNothing(item.dscLograd_brasil) <> StringOrNothing(ESocial.dscLograd_brasil) Or StringOrNothing(item.nrLograd_brasil) <> StringOrNothing(ESocial.nrLograd_brasil) Or StringOrNothing(item.complemento_brasil) <> StringOrNothing(ESocial.complemento_brasil) _
                                Or StringOrNothing(item.bairro_brasil) <> StringOrNothing(ESocial.bairro_brasil) Or StringOrNothing(item.cep_brasil) <> StringOrNothing(ESocial.cep_brasil) Or item.codMunic_brasil <> ESocial.codMunic_brasil _
                                Or StringOrNothing(item.uf_brasil) <> StringOrNothing(ESocial.uf_brasil) _
                                Or StringOrNothing(item.defFisica) <> StringOrNothing(ESocial.defFisica) Or StringOrNothing(item.defVisual) <> StringOrNothing(ESocial.defVisual) Or StringOrNothing(item.defAuditiva) <> StringOrNothing(ESocial.defAuditiva) _
                                Or StringOrNothing(item.defMental) <> StringOrNothing(ESocial.defMental) Or StringOrNothing(item.defIntelectual) <> StringOrNothing(ESocial.defIntelectual) Or StringOrNothing(item.reabReadap) <> StringOrNothing(ESocial.reabReadap) _
                                Or StringOrNothing(item.fonePrinc) <> StringOrNothing(ESocial.fonePrinc) Or StringOrNothing(item.emailPrinc) <> StringOrNothing(ESocial.emailPrinc) Then
                                    ' Any one differing field marks the rejected data as changed.
                                    ' In this branch the flag on its own queues nothing, because
                                    ' the message test below also has to pass.
                                    alterarDep = 1
                                End If
                                ' Dependent keys are checked against the rejected record's own
                                ' list. A dependent that exists in payroll but not in the rejected
                                ' record counts as a change.
                                If (item.listaDependente.Count) <> ESocial.listaDependente.Count Or item.listaDependente.Any(Function(d) Not ESocial.listaDependente.Any(Function(r) r.IDTrabalhador = d.IDTrabalhador And r.IDDependente = d.IDDependente)) Then
                                    alterarDep = 1
                                End If
                                If item.listaDependente.Count > 0 And ESocial.listaDependente.Count > 0 Then
                                    For Each itemDep As S2200Dependente In item.listaDependente
                                        ' The inner loop reads the rejected record's dependents,
                                        ' so a dependent corrected only on the payroll side shows
                                        ' up as a change against the rejected content.
                                        For Each repDep As S2205Dependente In ESocial.listaDependente
                                            If itemDep.IDTrabalhador = repDep.IDTrabalhador And itemDep.IDDependente = repDep.IDDependente Then
                                                ' The field pairs are the same as in the
                                                ' accepted-S2205 branch and the BuscaUltimoRegistro
                                                ' branch. The three S2205-based comparisons only
                                                ' stay consistent if they are edited together.
                                                If itemDep.dtNascto <> repDep.dtNascto Or StringOrNothing(itemDep.tpDep) <> StringOrNothing(repDep.tpDep) Or StringOrNothing(itemDep.nmDep) <> StringOrNothing(repDep.nmDep) _
                                                Or StringOrNothing(itemDep.cpfDep) <> StringOrNothing(repDep.cpfDep) Or StringOrNothing(itemDep.depIRRF) <> StringOrNothing(repDep.depIRRF) Or StringOrNothing(itemDep.depSF) <> StringOrNothing(repDep.depSf) Then
                                                    ' After the dependent loops, the flag decides only
                                                    ' whether the message test is tried at all.
                                                    alterarDep = 1
                                                End If
                                            End If
                                        Next
                                    Next
                                End If
                                ' The data check comes before the message check, so a rejection of
                                ' any kind whose data is unchanged never produces a new send.
                                ' String.Contains is ordinal and case-sensitive, so this text must
                                ' match the returned message character for character.
                                If alterarDep = 1 Then
                                    ' A new send is only queued when the rejection was the
                                    ' duplicate-event message, and its Observacao is marked "-
                                    ' Mudança". Other rejections are listed as "Rejeitado" by the
                                    ' second pass. A duplicate rejection with no data change is
                                    ' listed nowhere.
                                    If Not String.IsNullOrEmpty(ESocial.mensagemProcessamento) AndAlso ESocial.mensagemProcessamento.Contains("Foi localizado no sistema um evento em duplicidade com o evento a ser enviado, mesmo Tipo de Inscrição, Número de Inscrição, CPF, Data de Alteração") Then
                                        ' The suffix is joined straight onto nmTrab with no space
                                        ' before its dash, giving "<id> - <cpf> - <matricula> -
                                        ' <nome>- Mudança". The other new-send events end at
                                        ' nmTrab.
                                        Dim ev = New Evento With {
                              .Nome = "S2205",
                              .Descricao = "Alteração de Dados Cadastrais do Trabalhador",
                              .IniValid = "",
                              .Grupo = New Utils().GetGrupo(.Nome),
                              .Schema = "http://www.esocial.gov.br/schema/evt/evtAltCadastral/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial),
                              .XSD = Utils.eventoXml(.Nome),
                              .Protocolo = "",
                              .XmlRetorno = "",
                              .IDOperacao = OperacaoEvento.INCLUSAO,
                              .SituacaoEnvio = "Aguardando Envio",
                              .idTipoRetorno = TipoRetorno.NAO_GERADO,
                              .NumeroRecibo = "",
                              .Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & ESocialPrimario.matricula & " - " & item.nmTrab & "- Mudança",
                              .Id = ""
                                         }
                                        ' This branch and the second pass test the same message
                                        ' text. That text must stay identical in both places, or a
                                        ' worker could be listed twice or not at all.
                                        listEvent.Add(ev)
                                    End If
                                End If
                            Else
                                ' The S2205 was accepted but then excluded, so the record returned
                                ' by BuscaUltimoRegistro for the S2200's IDTrabalhador becomes the
                                ' candidate baseline.
                                If ESocial.idTipoRetorno = TipoRetorno.SUCESSO And ESocial.excluido = True Then
                                    ' BuscaUltimoRegistro is a member of this same class, called
                                    ' on a fresh instance. It is keyed by the S2200 record's
                                    ' IDTrabalhador, not by the CPF used for the listESocial
                                    ' lookup.
                                    Dim BuscaUltimoRegistro As New S2205Business
                                    ' ultimoRegistro is declared without a value and takes
                                    ' whatever BuscaUltimoRegistro returns for this worker.
                                    Dim ultimoRegistro As S2205Mapping
                                    ' This call is made once for each worker that reaches this
                                    ' branch, inside the payroll loop.
                                    ultimoRegistro = BuscaUltimoRegistro.BuscaUltimoRegistro(ESocialPrimario.IDTrabalhador)
                                    ' The record is used only when it belongs to the same payroll
                                    ' worker and the S2200 has a date to compare against. If the
                                    ' IDs differ and the record's IDTrabalhador is set, neither
                                    ' this arm nor the ElseIf below applies, so nothing is listed.
                                    If ultimoRegistro.IDTrabalhador = item.IDTrabalhador And Not IsNothing(ultimoRegistro) And Not IsNothing(ESocialPrimario.dataHora) Then
                                        ' That record is only used when it is newer than the
                                        ' S2200, just as in the accepted-S2205 branch above.
                                        If (ultimoRegistro.dataHora > ESocialPrimario.dataHora) Then
                                            ' Same field set as the other branches, compared
                                            ' against the record from BuscaUltimoRegistro.
                                            If item.estCiv <> ultimoRegistro.estCiv Or StringOrNothing(item.Cpf) <> StringOrNothing(ultimoRegistro.Cpf) Or StringOrNothing(item.nmTrab) <> StringOrNothing(ultimoRegistro.nmTrab) Or StringOrNothing(item.grauInstr) <> StringOrNothing(ultimoRegistro.grauInstr) _
                                            Or StringOrNothing(item.nmSoc) <> StringOrNothing(ultimoRegistro.nmSoc) Or StringOrNothing(item.paisNac_Trab) <> StringOrNothing(ultimoRegistro.paisNac) Or StringOrNothing(item.tpLograd_brasil) <> StringOrNothing(ultimoRegistro.tpLograd_brasil) _
                                            Or StringOrNothing(item.dscLograd_brasil) <> StringOrNothing(ultimoRegistro.dscLograd_brasil) Or StringOrNothing(item.nrLograd_brasil) <> StringOrNothing(ultimoRegistro.nrLograd_brasil) Or StringOrNothing(item.complemento_brasil) <> StringOrNothing(ultimoRegistro.complemento_brasil) _
                                            Or StringOrNothing(item.bairro_brasil) <> StringOrNothing(ultimoRegistro.bairro_brasil) Or StringOrNothing(item.cep_brasil) <> StringOrNothing(ultimoRegistro.cep_brasil) Or item.codMunic_brasil <> ultimoRegistro.codMunic_brasil _
                                            Or StringOrNothing(item.uf_brasil) <> StringOrNothing(ultimoRegistro.uf_brasil) _
                                            Or StringOrNothing(item.defFisica) <> StringOrNothing(ultimoRegistro.defFisica) Or StringOrNothing(item.defVisual) <> StringOrNothing(ultimoRegistro.defVisual) Or StringOrNothing(item.defAuditiva) <> StringOrNothing(ultimoRegistro.defAuditiva) _
                                            Or StringOrNothing(item.defMental) <> StringOrNothing(ultimoRegistro.defMental) Or StringOrNothing(item.defIntelectual) <> StringOrNothing(ultimoRegistro.defIntelectual) Or StringOrNothing(item.reabReadap) <> StringOrNothing(ultimoRegistro.reabReadap) _
                                            Or StringOrNothing(item.fonePrinc) <> StringOrNothing(ultimoRegistro.fonePrinc) Or StringOrNothing(item.emailPrinc) <> StringOrNothing(ultimoRegistro.emailPrinc) Then
                                                ' The baseline here is the record from
                                                ' BuscaUltimoRegistro. The excluded S2205 found by
                                                ' CPF plays no part in the comparison.
                                                alterarDep = 1
                                            End If
                                            ' Dependents are matched against that record's list.
                                            ' If that list is empty while payroll has dependents,
                                            ' the counts differ and the flag is set.
                                            If (item.listaDependente.Count) <> ultimoRegistro.listaDependente.Count Or item.listaDependente.Any(Function(d) Not ultimoRegistro.listaDependente.Any(Function(r) r.IDTrabalhador = d.IDTrabalhador And r.IDDependente = d.IDDependente)) Then
                                                alterarDep = 1
                                            End If
                                            If item.listaDependente.Count > 0 And ultimoRegistro.listaDependente.Count > 0 Then
                                                For Each itemDep As S2200Dependente In item.listaDependente
                                                    For Each repDep As S2205Dependente In ultimoRegistro.listaDependente
                                                        ' A pair forms only when the payroll dependent's
                                                        ' IDTrabalhador and IDDependente equal those stored
                                                        ' on a dependent of ultimoRegistro.
                                                        If itemDep.IDTrabalhador = repDep.IDTrabalhador And itemDep.IDDependente = repDep.IDDependente Then
                                                            ' ultimoRegistro is an S2205Mapping, so its
                                                            ' dependents are read as S2205Dependente, with depSf
                                                            ' on that side.
                                                            If itemDep.dtNascto <> repDep.dtNascto Or StringOrNothing(itemDep.tpDep) <> StringOrNothing(repDep.tpDep) Or StringOrNothing(itemDep.nmDep) <> StringOrNothing(repDep.nmDep) _
                                                            Or StringOrNothing(itemDep.cpfDep) <> StringOrNothing(repDep.cpfDep) Or StringOrNothing(itemDep.depIRRF) <> StringOrNothing(repDep.depIRRF) Or StringOrNothing(itemDep.depSF) <> StringOrNothing(repDep.depSf) Then
                                                                alterarDep = 1
                                                            End If
                                                        End If
                                                    Next
                                                Next
                                            End If


                                            ' The Observacao here still takes matricula from the
                                            ' S2200 record.
                                            If alterarDep = 1 Then
                                                ' Like the other new-send events, this one has
                                                ' IDOperacao INCLUSAO and SituacaoEnvio "Aguardando
                                                ' Envio", even though the baseline here is an S2205
                                                ' record.
                                                Dim ev = New Evento With {
                                              .Nome = "S2205",
                                              .Descricao = "Alteração de Dados Cadastrais do Trabalhador",
                                              .IniValid = "",
                                              .Grupo = New Utils().GetGrupo(.Nome),
                                              .Schema = "http://www.esocial.gov.br/schema/evt/evtAltCadastral/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial),
                                              .XSD = Utils.eventoXml(.Nome),
                                              .Protocolo = "",
                                              .XmlRetorno = "",
                                              .IDOperacao = OperacaoEvento.INCLUSAO,
                                              .SituacaoEnvio = "Aguardando Envio",
                                              .idTipoRetorno = TipoRetorno.NAO_GERADO,
                                              .NumeroRecibo = "",
                                              .Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & ESocialPrimario.matricula & " - " & item.nmTrab,
                                              .Id = ""
                                              }
                                                ' This point is reached only when the record is
                                                ' newer than the S2200. An older record leaves the
                                                ' worker unlisted in the first pass, with no
                                                ' fallback to the S2200.
                                                listEvent.Add(ev)
                                            End If
                                        End If
                                    ElseIf Not IsNothing(ESocialPrimario) And IsNothing(ultimoRegistro.IDTrabalhador) Then
                                        ' Reached when the record from BuscaUltimoRegistro has no
                                        ' IDTrabalhador. It falls back to the S2200 as the
                                        ' baseline, with the same accepted, non-excluded rule as
                                        ' the no-S2205 branch.
                                        If ESocialPrimario.idTipoRetorno = TipoRetorno.SUCESSO And ESocialPrimario.excluido = False Then
                                            ' If this check fails, the first pass does not list
                                            ' the worker. The S2205 found by CPF is accepted but
                                            ' excluded, and the second pass ignores that state, so
                                            ' the worker appears nowhere.
                                            If item.estCiv <> ESocialPrimario.estCiv Or StringOrNothing(item.Cpf) <> StringOrNothing(ESocialPrimario.Cpf) Or StringOrNothing(item.nmTrab) <> StringOrNothing(ESocialPrimario.nmTrab) Or StringOrNothing(item.grauInstr) <> StringOrNothing(ESocialPrimario.grauInstr) _
                                            Or StringOrNothing(item.nmSoc) <> StringOrNothing(ESocialPrimario.nmSoc) Or StringOrNothing(item.paisNac_Trab) <> StringOrNothing(ESocialPrimario.paisNac_Trab) Or StringOrNothing(item.tpLograd_brasil) <> StringOrNothing(ESocialPrimario.tpLograd_brasil) _
                                            Or StringOrNothing(item.dscLograd_brasil) <> StringOrNothing(ESocialPrimario.dscLograd_brasil) Or StringOrNothing(item.nrLograd_brasil) <> StringOrNothing(ESocialPrimario.nrLograd_brasil) Or StringOrNothing(item.complemento_brasil) <> StringOrNothing(ESocialPrimario.complemento_brasil) _
                                            Or StringOrNothing(item.bairro_brasil) <> StringOrNothing(ESocialPrimario.bairro_brasil) Or StringOrNothing(item.cep_brasil) <> StringOrNothing(ESocialPrimario.cep_brasil) Or item.codMunic_brasil <> ESocialPrimario.codMunic_brasil _
                                            Or StringOrNothing(item.uf_brasil) <> StringOrNothing(ESocialPrimario.uf_brasil) _
                                            Or StringOrNothing(item.defFisica) <> StringOrNothing(ESocialPrimario.defFisica) Or StringOrNothing(item.defVisual) <> StringOrNothing(ESocialPrimario.defVisual) Or StringOrNothing(item.defAuditiva) <> StringOrNothing(ESocialPrimario.defAuditiva) _
                                            Or StringOrNothing(item.defMental) <> StringOrNothing(ESocialPrimario.defMental) Or StringOrNothing(item.defIntelectual) <> StringOrNothing(ESocialPrimario.defIntelectual) Or StringOrNothing(item.reabReadap) <> StringOrNothing(ESocialPrimario.reabReadap) _
                                            Or StringOrNothing(item.fonePrinc) <> StringOrNothing(ESocialPrimario.fonePrinc) Or StringOrNothing(item.emailPrinc) <> StringOrNothing(ESocialPrimario.emailPrinc) Then
                                                ' This is the same field list as the first branch,
                                                ' with paisNac_Trab read on both sides because the
                                                ' baseline is an S2200 record.
                                                alterarDep = 1
                                            End If
                                            ' Dependents are compared with the S2200's list.
                                            ' Dependents carried only on the excluded S2205 are
                                            ' not considered.
                                            If (item.listaDependente.Count) <> ESocialPrimario.listaDependente.Count Or item.listaDependente.Any(Function(d) Not ESocialPrimario.listaDependente.Any(Function(r) r.IDTrabalhador = d.IDTrabalhador And r.IDDependente = d.IDDependente)) Then
                                                alterarDep = 1
                                            End If
                                            If item.listaDependente.Count > 0 And ESocialPrimario.listaDependente.Count > 0 Then
                                                For Each itemDep As S2200Dependente In item.listaDependente
                                                    For Each repDep As S2200Dependente In ESocialPrimario.listaDependente
                                                        If itemDep.IDTrabalhador = repDep.IDTrabalhador And itemDep.IDDependente = repDep.IDDependente Then
                                                            ' Both sides are S2200Dependente here, so depSF is
                                                            ' read under the same name from each.
                                                            If itemDep.dtNascto <> repDep.dtNascto Or StringOrNothing(itemDep.tpDep) <> StringOrNothing(repDep.tpDep) Or StringOrNothing(itemDep.nmDep) <> StringOrNothing(repDep.nmDep) _
                                                                Or StringOrNothing(itemDep.cpfDep) <> StringOrNothing(repDep.cpfDep) Or StringOrNothing(itemDep.depIRRF) <> StringOrNothing(repDep.depIRRF) Or StringOrNothing(itemDep.depSF) <> StringOrNothing(repDep.depSF) Then
                                                                alterarDep = 1
                                                            End If
                                                        End If
                                                    Next
                                                Next
                                            End If
                                            If alterarDep = 1 Then
                                                ' This event is identical to the one built in the
                                                ' no-S2205 branch, so the two S2200-baseline paths
                                                ' give the same grid row for the same data.
                                                Dim ev = New Evento With {
                                              .Nome = "S2205",
                                              .Descricao = "Alteração de Dados Cadastrais do Trabalhador",
                                              .IniValid = "",
                                              .Grupo = New Utils().GetGrupo(.Nome),
                                              .Schema = "http://www.esocial.gov.br/schema/evt/evtAltCadastral/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial),
                                              .XSD = Utils.eventoXml(.Nome),
                                              .Protocolo = "",
                                              .XmlRetorno = "",
                                              .IDOperacao = OperacaoEvento.INCLUSAO,
                                              .SituacaoEnvio = "Aguardando Envio",
                                              .idTipoRetorno = TipoRetorno.NAO_GERADO,
                                              .NumeroRecibo = "",
                                              .Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & ESocialPrimario.matricula & " - " & item.nmTrab,
                                              .Id = ""
                                              }
                                                ' This is the last of the five places where the
                                                ' first pass adds an event. All five sit in branches
                                                ' that exclude each other for one payroll entry.
                                                listEvent.Add(ev)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' The second pass does not look at the S2200 record or at dataHora. Every S2205 in
            ' state 2 or 3 for a payroll CPF is listed from its stored status alone.
            For Each item As S2200Mapping In listFolha
                ' This uses the same rule by CPF as the first pass: the most recent record wins.
                Dim ESocial As S2205Mapping = listESocial.Where(Function(f) f.CPF = item.Cpf).OrderByDescending(Function(f) f.dataHora).FirstOrDefault
                ' A payroll worker with no S2205 for its CPF gets no row here, whatever the first
                ' pass did.
                If Not IsNothing(ESocial) Then
                    ' Only REJEITADOS and AGUARDANDO_PROCESSAMENTO produce rows. An accepted
                    ' S2205, excluded or not, adds nothing in this pass.
                    If ESocial.idTipoRetorno = TipoRetorno.REJEITADOS Then
                        ' Duplicate-event rejections are deliberately left out here, because the
                        ' first pass decides whether they are resent. That keeps a rejected worker
                        ' from appearing twice.
                        If Not String.IsNullOrEmpty(ESocial.mensagemProcessamento) AndAlso ESocial.mensagemProcessamento.Contains("Foi localizado no sistema um evento em duplicidade com o evento a ser enviado, mesmo Tipo de Inscrição, Número de Inscrição, CPF, Data de Alteração") Then

                        Else
                            ' This carries the stored protocol, return message, IDOperacao,
                            ' receipt and idESocial, so the grid row refers back to the existing
                            ' record. Observacao takes matricula from the payroll record, not from
                            ' the S2200.
                            Dim ev = New Evento With {
                              .Nome = "S2205",
                              .Descricao = "Alteração de Dados Cadastrais do Trabalhador",
                              .Grupo = New Utils().GetGrupo(.Nome),
                              .Schema = "http://www.esocial.gov.br/schema/evt/evtAltCadastral/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial),
                              .XSD = Utils.eventoXml(.Nome),
                              .Protocolo = ESocial.Protocolo,
                              .XmlRetorno = ESocial.mensagemProcessamento,
                              .IDOperacao = ESocial.IDOperacao,
                              .SituacaoEnvio = "Rejeitado",
                              .idTipoRetorno = TipoRetorno.REJEITADOS,
                              .NumeroRecibo = ESocial.numeroRecibo,
                              .Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.matricula & " - " & item.nmTrab,
                              .Id = ESocial.idESocial
                          }
                            ' Unlike the first pass, this row is not compared with payroll data,
                            ' so a rejected record is listed even if the payroll now differs from
                            ' it. IniValid is left unset here, while the new-send events set it to
                            ' an empty string.
                            listEvent.Add(ev)
                        End If
                    ElseIf ESocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                        ' Still awaiting processing (idTipoRetorno 3). The first pass never
                        ' produces an event for this state, so this is the only place it is
                        ' listed.
                        Dim ev = New Evento With {
                            .Nome = "S2205",
                            .Descricao = "Alteração de Dados Cadastrais do Trabalhador",
                            .Grupo = New Utils().GetGrupo(.Nome),
                            .Schema = "http://www.esocial.gov.br/schema/evt/evtAltCadastral/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial),
                            .XSD = Utils.eventoXml(.Nome),
                            .Protocolo = ESocial.Protocolo,
                            .XmlRetorno = ESocial.mensagemProcessamento,
                            .IDOperacao = ESocial.IDOperacao,
                            .SituacaoEnvio = "Aguardando Processamento",
                            .idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO,
                            .NumeroRecibo = ESocial.numeroRecibo,
                            .Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.matricula & " - " & item.nmTrab,
                            .Id = ESocial.idESocial
                        }
                        ' The pending row keeps the stored Protocolo and NumeroRecibo instead of
                        ' empty values. It is listed whether or not the payroll has changed, and
                        ' neither pass queues a new send for this state.
                        listEvent.Add(ev)
                    End If
                End If

            Next


            ' New sends come first in the list, followed by the rejected and pending rows, each
            ' group in payroll order.
            Return listEvent
        Catch ex As Exception
            ' Any exception shows its full text in a message box and returns an empty list. The
            ' caller therefore sees the same result as "no changes".
            MsgBox(ex.ToString)
            ' The list built so far is discarded, not returned, and the modal MsgBox means the
            ' method returns only after the user closes the message.
            Return New List(Of Evento)
        End Try
    End Function

End Class
