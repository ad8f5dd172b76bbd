' Builds the grid rows (Evento objects) for the S2306 contract-change event by comparing each
' payroll record with the worker's record that has already been registered. Each row of listFolha
' is matched on the pair Cpf and CPFTrab. The match is looked for first in listESocial (earlier
' S2306 records) and otherwise in listESocialPrimario (S2300 records). When the reference record
' was accepted, is not deleted, and differs in any of a fixed set of contract fields, a pending
' event is added. A second pass over the same payroll rows adds rows for S2306 records that were
' rejected or are still awaiting processing. Any exception is shown in a message box, and the
' method then returns Nothing instead of a list.
Imports System.Collections.Generic
Imports System.Xml.Serialization
Imports BraleLio.WsEventos
Imports BraleLio.Log


Partial Public Class S2306Business


    ''' <summary>
    ''' Returns the change rows from the first pass, followed by the status rows from the second
    ''' pass, in listFolha order within each pass. Every lookup matches on both Cpf and CPFTrab.
    ''' Every lookup also uses SingleOrDefault, so two or more records sharing that pair raise an
    ''' InvalidOperationException. The Catch block turns that exception into a message box and a
    ''' Nothing result, and the whole grid is lost, not just the one row.
    ''' </summary>
    Public Function mostraGridS2306(listESocial As List(Of S2306Mapping), listFolha As List(Of S2306Mapping), listESocialPrimario As List(Of S2300Mapping)) As List(Of Evento)

        Try

            ' Works as a 0/1 flag. It is reset to 0 before each comparison block and set to 1 by
            ' any differing field. It is never counted up, so one difference or ten produce the
            ' same single event.
            Dim ocorrencias As Integer

            ' Collects every event produced by both passes. It is the value returned on success
            ' and is empty when nothing differs and no record is pending or rejected.
            Dim lista As New List(Of Evento)

            Dim periodo As String = [Shared].Ano & "-" & [Shared].Mes & "-" & "01"

            If listESocialPrimario.Count = 0 AndAlso listESocialPrimario.Where(Function(x) x.IDTipoRetorno = TipoRetorno.SUCESSO).Count >= 1 Then
                Return lista
            End If

            ' First pass: decides for each payroll row whether its contract data differs from what
            ' was last accepted, and which record serves as the reference.
            For Each item In listFolha

                ' With no S2306 history at all, the only reference available is the S2300 record
                ' for the same worker.
                If listESocial.Count = 0 Then

                    ' Nothing when the worker has no S2300 record. In that case the payroll row is
                    ' skipped silently and produces no event in this pass.
                    Dim x As S2300Mapping = listESocialPrimario.Where(Function(y) y.Cpf = item.Cpf AndAlso y.CPFTrab = item.CPFTrab).SingleOrDefault()

                    If Not IsNothing(x) Then

                        ' The Boolean? values combine with AndAlso. valido is True only when the
                        ' record was accepted (SUCESSO) and its excluido flag is False. Here
                        ' excluido holds the negated flag, meaning "not deleted".
                        Dim tipo As Boolean? = x.IDTipoRetorno = TipoRetorno.SUCESSO
                        Dim excluido As Boolean? = Not x.excluido
                        Dim valido As Boolean? = tipo AndAlso excluido

                        ' Comparing a Boolean? with True is needed because If cannot take a
                        ' nullable directly. A Nothing result counts as not valid.
                        If valido = True Then

                            ocorrencias = 0

                            ' The groups below compare the same field set: category, identity and
                            ' registration, activity nature, position and function with their CBO
                            ' codes, salary, union leader and elective mandate regimes,
                            ' internship, teaching institution, integration agent, and supervisor.
                            ' The same list is repeated in all four comparison branches. A field
                            ' added to one branch must be added to the others, or the branches
                            ' will flag different changes for the same data.
                            If x.codCateg <> item.codCateg Or x.Cpf <> item.Cpf Or x.matricula <> item.matricula Then
                                ocorrencias = 1
                            End If

                            If x.natAtividade <> item.natAtividade Then
                                ocorrencias = 1
                            End If

                            ' The line continuation keeps one If. Or evaluates every operand, but
                            ' the result is still true as soon as any single pair differs.
                            If x.nmCargo <> item.nmCargo Or x.CBOCargo <> item.CBOCargo Or x.nmFuncao <> item.nmFuncao _
                                Or x.CBOFuncao <> item.CBOFuncao Then
                                ocorrencias = 1
                            End If
                            If x.vrSalFx <> item.vrSalFx Or x.undSalFixo <> item.undSalFixo Or x.dscSalVar <> item.dscSalVar Then
                                ocorrencias = 1
                            End If

                            If x.tpRegPrev_infoDirigenteSindical <> item.tpRegPrev_infoDirigenteSindical Then
                                ocorrencias = 1
                            End If

                            If x.tpRegPrev_infoMandElet <> item.tpRegPrev_infoMandElet Or x.indRemunCargo_infoMandElet <> item.indRemunCargo_infoMandElet Then
                                ocorrencias = 1
                            End If

                            If x.nivEstagio <> item.nivEstagio Or x.natEstagio <> item.natEstagio Or x.areaAtuacao <> item.areaAtuacao _
                                Or x.nrApol <> item.nrApol Or x.dtPrevTerm <> item.dtPrevTerm Then
                                ocorrencias = 1
                            End If

                            ' Every part of the teaching institution's address and identification
                            ' is compared. A change in any one of them, for example only the CEP,
                            ' is enough to raise the flag.
                            If x.codMunic_instEnsino <> item.codMunic_instEnsino Or
                                x.cnpjInstEnsino_instEnsino <> item.cnpjInstEnsino_instEnsino Or
                                x.nmRazao_instEnsino <> item.nmRazao_instEnsino Or
                                x.dscLograd_instEnsino <> item.dscLograd_instEnsino Or
                                x.nrLograd_instEnsino <> item.nrLograd_instEnsino Or
                                x.bairro_instEnsino <> item.bairro_instEnsino Or
                                x.cep_instEnsino <> item.cep_instEnsino Or
                                x.uf_instEnsino <> item.uf_instEnsino Then
                                ocorrencias = 1
                            End If


                            If x.cnpjAgntInteg_ageIntegracao <> item.cnpjAgntInteg_ageIntegracao Then
                                ocorrencias = 1
                            End If


                            If x.cpfSupervisor <> item.cpfSupervisor Then
                                ocorrencias = 1
                            End If

                            ' One event is produced per payroll row no matter how many fields
                            ' differed.
                            If ocorrencias = 1 Then

                                ' .Nome is set first because the later initializers read it
                                ' through .Nome: Grupo from GetGrupo, XSD from eventoXml, and
                                ' Schema from the namespace prefix plus the version that
                                ' RetornaVersaoXSD derives from that XSD name and
                                ' [Shared].VersaoEsocial. The operation is INCLUSAO because the
                                ' reference was the S2300 record. Protocol, return XML and receipt
                                ' start empty, and the status is NAO_GERADO.
                                Dim Evt = New Evento With {.Nome = "S2306",
                                               .Descricao = "Trabalhador Sem Vínculo de Emprego/Estatutário - Alteração Contratual",
                                               .IniValid = "",
                                               .Grupo = New Utils().GetGrupo(.Nome),
                                               .Schema = "http://www.esocial.gov.br/schema/evt/evtTSVAltContr/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial),
                                               .XSD = Utils.eventoXml(.Nome),
                                               .Protocolo = "",
                                               .XmlRetorno = "",
                                               .IDOperacao = OperacaoEvento.INCLUSAO,
                                               .SituacaoEnvio = "Aguardando Envio",
                                               .idTipoRetorno = TipoRetorno.NAO_GERADO,
                                               .NumeroRecibo = ""}

                                ' The label joins worker ID, Cpf and name with " - ". For example,
                                ' IDTrabalhador 15 gives text starting "15 - " followed by the Cpf
                                ' and the name.
                                Evt.Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.nmTrab
                                ' The Id stays empty because this event has not been stored or
                                ' sent yet. Only the second pass fills Id from an existing record.
                                Evt.Id = ""
                                lista.Add(Evt)
                            End If
                        End If
                    End If
                Else

                    ' listESocial has records, but none for this worker, so the fallback again is
                    ' the S2300 record, exactly as when listESocial is empty.
                    If listESocial.Where(Function(y) y.Cpf = item.Cpf AndAlso y.CPFTrab = item.CPFTrab).Count = 0 Then

                        ' Same lookup and skip-on-Nothing rule as the branch above.
                        Dim x As S2300Mapping = listESocialPrimario.Where(Function(y) y.Cpf = item.Cpf AndAlso y.CPFTrab = item.CPFTrab).SingleOrDefault()

                        If Not IsNothing(x) Then

                            Dim tipo As Boolean? = x.IDTipoRetorno = TipoRetorno.SUCESSO
                            Dim excluido As Boolean? = Not x.excluido
                            Dim valido As Boolean? = tipo AndAlso excluido

                            ' Same validity rule as above: accepted and not deleted.
                            If valido = True Then

                                ocorrencias = 0

                                If x.codCateg <> item.codCateg Or x.Cpf <> item.Cpf Or x.matricula <> item.matricula Then
                                    ocorrencias = 1
                                End If

                                If x.natAtividade <> item.natAtividade Then
                                    ocorrencias = 1
                                End If

                                If x.nmCargo <> item.nmCargo Or x.CBOCargo <> item.CBOCargo Or x.nmFuncao <> item.nmFuncao _
                                    Or x.CBOFuncao <> item.CBOFuncao Then
                                    ocorrencias = 1
                                End If
                                If x.vrSalFx <> item.vrSalFx Or x.undSalFixo <> item.undSalFixo Or x.dscSalVar <> item.dscSalVar Then
                                    ocorrencias = 1
                                End If

                                If x.tpRegPrev_infoDirigenteSindical <> item.tpRegPrev_infoDirigenteSindical Then
                                    ocorrencias = 1
                                End If

                                If x.tpRegPrev_infoMandElet <> item.tpRegPrev_infoMandElet Or x.indRemunCargo_infoMandElet <> item.indRemunCargo_infoMandElet Then
                                    ocorrencias = 1
                                End If

                                If x.nivEstagio <> item.nivEstagio Or x.natEstagio <> item.natEstagio Or x.areaAtuacao <> item.areaAtuacao _
                                    Or x.nrApol <> item.nrApol Or x.dtPrevTerm <> item.dtPrevTerm Then
                                    ocorrencias = 1
                                End If

                                If x.codMunic_instEnsino <> item.codMunic_instEnsino Or
                                    x.cnpjInstEnsino_instEnsino <> item.cnpjInstEnsino_instEnsino Or
                                    x.nmRazao_instEnsino <> item.nmRazao_instEnsino Or
                                    x.dscLograd_instEnsino <> item.dscLograd_instEnsino Or
                                    x.nrLograd_instEnsino <> item.nrLograd_instEnsino Or
                                    x.bairro_instEnsino <> item.bairro_instEnsino Or
                                    x.cep_instEnsino <> item.cep_instEnsino Or
                                    x.uf_instEnsino <> item.uf_instEnsino Then
                                    ocorrencias = 1
                                End If


                                If x.cnpjAgntInteg_ageIntegracao <> item.cnpjAgntInteg_ageIntegracao Then
                                    ocorrencias = 1
                                End If

                                If x.cpfSupervisor <> item.cpfSupervisor Then
                                    ocorrencias = 1
                                End If

                                ' Like the empty-history branch, this builds an INCLUSAO event,
                                ' because no S2306 record exists for this worker.
                                If ocorrencias = 1 Then

                                    Dim Evt = New Evento With {.Nome = "S2306",
                                               .Descricao = "Trabalhador Sem Vínculo de Emprego/Estatutário - Alteração Contratual",
                                               .IniValid = "",
                                               .Grupo = New Utils().GetGrupo(.Nome),
                                               .Schema = "http://www.esocial.gov.br/schema/evt/evtTSVAltContr/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial),
                                               .XSD = Utils.eventoXml(.Nome),
                                               .Protocolo = "",
                                               .XmlRetorno = "",
                                               .IDOperacao = OperacaoEvento.INCLUSAO,
                                               .SituacaoEnvio = "Aguardando Envio",
                                               .idTipoRetorno = TipoRetorno.NAO_GERADO,
                                               .NumeroRecibo = ""}

                                    Evt.Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.nmTrab
                                    Evt.Id = ""
                                    lista.Add(Evt)

                                End If
                            End If
                        End If

                    Else

                        ' The worker already has an S2306 record, so the comparison uses that
                        ' record instead of the S2300 one.
                        Dim x As S2306Mapping = listESocial.Where(Function(y) y.Cpf = item.Cpf AndAlso y.CPFTrab = item.CPFTrab).SingleOrDefault()

                        If Not IsNothing(x) Then

                            Dim tipo As Boolean? = x.IDTipoRetorno = TipoRetorno.SUCESSO
                            Dim excluido As Boolean? = Not x.excluido
                            Dim valido As Boolean? = tipo AndAlso excluido

                            ' Valid only when the S2306 record was accepted and is not deleted.
                            ' Any other state goes to the Else branch below.
                            If valido = True Then

                                ocorrencias = 0

                                If x.codCateg <> item.codCateg Or x.Cpf <> item.Cpf Or x.matricula <> item.matricula Then
                                    ocorrencias = 1
                                End If

                                If x.natAtividade <> item.natAtividade Then
                                    ocorrencias = 1
                                End If

                                If x.nmCargo <> item.nmCargo Or x.CBOCargo <> item.CBOCargo Or x.nmFuncao <> item.nmFuncao _
                                    Or x.CBOFuncao <> item.CBOFuncao Then
                                    ocorrencias = 1
                                End If
                                If x.vrSalFx <> item.vrSalFx Or x.undSalFixo <> item.undSalFixo Or x.dscSalVar <> item.dscSalVar Then
                                    ocorrencias = 1
                                End If

                                If x.tpRegPrev_infoDirigenteSindical <> item.tpRegPrev_infoDirigenteSindical Then
                                    ocorrencias = 1
                                End If

                                If x.tpRegPrev_infoMandElet <> item.tpRegPrev_infoMandElet Or x.indRemunCargo_infoMandElet <> item.indRemunCargo_infoMandElet Then
                                    ocorrencias = 1
                                End If

                                If x.nivEstagio <> item.nivEstagio Or x.natEstagio <> item.natEstagio Or x.areaAtuacao <> item.areaAtuacao _
                                    Or x.nrApol <> item.nrApol Or x.dtPrevTerm <> item.dtPrevTerm Then
                                    ocorrencias = 1
                                End If

                                If x.codMunic_instEnsino <> item.codMunic_instEnsino Or
                                    x.cnpjInstEnsino_instEnsino <> item.cnpjInstEnsino_instEnsino Or
                                    x.nmRazao_instEnsino <> item.nmRazao_instEnsino Or
                                    x.dscLograd_instEnsino <> item.dscLograd_instEnsino Or
                                    x.nrLograd_instEnsino <> item.nrLograd_instEnsino Or
                                    x.bairro_instEnsino <> item.bairro_instEnsino Or
                                    x.cep_instEnsino <> item.cep_instEnsino Or
                                    x.uf_instEnsino <> item.uf_instEnsino Then
                                    ocorrencias = 1
                                End If


                                If x.cnpjAgntInteg_ageIntegracao <> item.cnpjAgntInteg_ageIntegracao Then
                                    ocorrencias = 1
                                End If

                                If x.cpfSupervisor <> item.cpfSupervisor Then
                                    ocorrencias = 1
                                End If

                                ' Because an accepted S2306 record already exists, the event is
                                ' built as ALTERACAO with its own SituacaoEnvio text, unlike the
                                ' INCLUSAO events of the other branches.
                                If ocorrencias = 1 Then

                                    Dim Evt = New Evento With {.Nome = "S2306",
                                                               .Descricao = "Trabalhador Sem Vínculo de Emprego/Estatutário - Alteração Contratual",
                                                               .IniValid = "",
                                                               .Grupo = New Utils().GetGrupo(.Nome),
                                                               .Schema = "http://www.esocial.gov.br/schema/evt/evtTSVAltContr/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial),
                                                               .XSD = Utils.eventoXml(.Nome),
                                                               .Protocolo = "",
                                                               .XmlRetorno = "",
                                                               .IDOperacao = OperacaoEvento.ALTERACAO,
                                                               .SituacaoEnvio = "Alterarção",
                                                               .idTipoRetorno = TipoRetorno.NAO_GERADO,
                                                               .NumeroRecibo = ""}

                                    ' Same label format as the other branches; Id again stays
                                    ' empty.
                                    Evt.Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.nmTrab
                                    Evt.Id = ""
                                    lista.Add(Evt)
                                End If
                            Else

                                ' Recomputed for the invalid case. Unlike above, excluido now
                                ' holds x.excluido itself, not its negation. The test below
                                ' therefore selects an S2306 record that was accepted and then
                                ' deleted. Rejected or pending S2306 records fall through with no
                                ' event in this pass and are handled by the second pass.
                                tipo = x.IDTipoRetorno = TipoRetorno.SUCESSO
                                excluido = x.excluido

                                ' GetValueOrDefault(False) treats a Nothing tipo as not accepted.
                                ' Comparing the nullable excluido with True does the same for
                                ' Nothing.
                                If tipo.GetValueOrDefault(False) = True AndAlso excluido = True Then

                                    ' With the S2306 record deleted, the reference falls back to
                                    ' the worker's S2300 record.
                                    Dim x5 As S2300Mapping = listESocialPrimario.Where(Function(y) y.Cpf = item.Cpf AndAlso y.CPFTrab = item.CPFTrab).SingleOrDefault()

                                    If Not IsNothing(x5) Then

                                        ' Here excluido returns to its "not deleted" meaning, so
                                        ' valido5 needs an accepted, undeleted S2300 record.
                                        tipo = x5.IDTipoRetorno = TipoRetorno.SUCESSO
                                        excluido = Not x5.excluido
                                        Dim valido5 As Boolean? = tipo AndAlso excluido

                                        If valido5 = True Then

                                            ocorrencias = 0

                                            ' Same field list as the other three comparison
                                            ' blocks, applied to the S2300 record x5.
                                            If x5.codCateg <> item.codCateg Or x5.Cpf <> item.Cpf Or x5.matricula <> item.matricula Then
                                                ocorrencias = 1
                                            End If

                                            If x5.natAtividade <> item.natAtividade Then
                                                ocorrencias = 1
                                            End If

                                            If x5.nmCargo <> item.nmCargo Or x5.CBOCargo <> item.CBOCargo Or x5.nmFuncao <> item.nmFuncao _
                                                Or x5.CBOFuncao <> item.CBOFuncao Then
                                                ocorrencias = 1
                                            End If
                                            If x5.vrSalFx <> item.vrSalFx Or x5.undSalFixo <> item.undSalFixo Or x5.dscSalVar <> item.dscSalVar Then
                                                ocorrencias = 1
                                            End If

                                            If x5.tpRegPrev_infoDirigenteSindical <> item.tpRegPrev_infoDirigenteSindical Then
                                                ocorrencias = 1
                                            End If

                                            If x5.tpRegPrev_infoMandElet <> item.tpRegPrev_infoMandElet Or x5.indRemunCargo_infoMandElet <> item.indRemunCargo_infoMandElet Then
                                                ocorrencias = 1
                                            End If

                                            If x5.nivEstagio <> item.nivEstagio Or x5.natEstagio <> item.natEstagio Or x5.areaAtuacao <> item.areaAtuacao _
                                                Or x5.nrApol <> item.nrApol Or x5.dtPrevTerm <> item.dtPrevTerm Then
                                                ocorrencias = 1
                                            End If

                                            If x5.codMunic_instEnsino <> item.codMunic_instEnsino Or
                                                x5.cnpjInstEnsino_instEnsino <> item.cnpjInstEnsino_instEnsino Or
                                                x5.nmRazao_instEnsino <> item.nmRazao_instEnsino Or
                                                x5.dscLograd_instEnsino <> item.dscLograd_instEnsino Or
                                                x5.nrLograd_instEnsino <> item.nrLograd_instEnsino Or
                                                x5.bairro_instEnsino <> item.bairro_instEnsino Or
                                                x5.cep_instEnsino <> item.cep_instEnsino Or
                                                x5.uf_instEnsino <> item.uf_instEnsino Then
                                                ocorrencias = 1
                                            End If


                                            If x5.cnpjAgntInteg_ageIntegracao <> item.cnpjAgntInteg_ageIntegracao Then
                                                ocorrencias = 1
                                            End If

                                            If x5.cpfSupervisor <> item.cpfSupervisor Then
                                                ocorrencias = 1
                                            End If


                                            If ocorrencias = 1 Then


                                                ' Built as INCLUSAO, the same as when no S2306
                                                ' record exists, because the earlier S2306 record is
                                                ' deleted.
                                                Dim Evt = New Evento With {.Nome = "S2306",
                                               .Descricao = "Trabalhador Sem Vínculo de Emprego/Estatutário - Alteração Contratual",
                                               .IniValid = "",
                                               .Grupo = New Utils().GetGrupo(.Nome),
                                               .Schema = "http://www.esocial.gov.br/schema/evt/evtTSVAltContr/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial),
                                               .XSD = Utils.eventoXml(.Nome),
                                               .Protocolo = "",
                                               .XmlRetorno = "",
                                               .IDOperacao = OperacaoEvento.INCLUSAO,
                                               .SituacaoEnvio = "Aguardando Envio",
                                               .idTipoRetorno = TipoRetorno.NAO_GERADO,
                                               .NumeroRecibo = ""}

                                                Evt.Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.nmTrab
                                                Evt.Id = ""
                                                lista.Add(Evt)

                                            End If

                                        End If

                                    End If


                                End If

                            End If
                        End If

                    End If

                End If

            Next

            ' Second pass, independent of the first: it adds status rows for S2306 records that
            ' are not final. Its rows always come after every change row.
            For Each item In listFolha

                ' When listESocial is empty, x is Nothing for every row and this pass adds
                ' nothing.
                Dim x As S2306Mapping = listESocial.Where(Function(y) y.Cpf = item.Cpf AndAlso y.CPFTrab = item.CPFTrab).SingleOrDefault()

                If Not IsNothing(x) Then

                    ' Rejected records are shown with their stored Protocolo,
                    ' mensagemProcessamento (as XmlRetorno), original IDOperacao and numeroRecibo,
                    ' so the grid reflects what was actually sent rather than a new event.
                    ' IniValid is not set here and keeps its default.
                    If x.IDTipoRetorno = TipoRetorno.REJEITADOS Then

                        Dim Evt = New Evento With {.Nome = "S2306",
                               .Descricao = "Trabalhador Sem Vínculo de Emprego/Estatutário - Alteração Contratual",
                               .Grupo = New Utils().GetGrupo(.Nome),
                               .Schema = "http://www.esocial.gov.br/schema/evt/evtTSVAltContr/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial),
                               .XSD = Utils.eventoXml(.Nome),
                               .Protocolo = x.Protocolo,
                               .XmlRetorno = x.mensagemProcessamento,
                               .IDOperacao = x.IDOperacao,
                               .SituacaoEnvio = "Rejeitado",
                               .idTipoRetorno = TipoRetorno.REJEITADOS,
                               .NumeroRecibo = x.numeroRecibo}

                        Evt.Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.nmTrab
                        ' Unlike the first pass, Id carries the stored record's IdESocial.
                        Evt.Id = x.IdESocial
                        lista.Add(Evt)

                    ElseIf x.IDTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then

                        Dim Evt = New Evento With {.Nome = "S2306",
                                               .Descricao = "Trabalhador Sem Vínculo de Emprego/Estatutário - Alteração Contratual",
                                               .Grupo = New Utils().GetGrupo(.Nome),
                                               .Schema = "http://www.esocial.gov.br/schema/evt/evtTSVAltContr/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial),
                                               .XSD = Utils.eventoXml(.Nome),
                                               .Protocolo = x.Protocolo,
                                               .XmlRetorno = x.mensagemProcessamento,
                                               .IDOperacao = x.IDOperacao,
                                               .SituacaoEnvio = "Aguardando Processamento",
                                               .idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO,
                                               .NumeroRecibo = x.numeroRecibo}

                        Evt.Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.nmTrab
                        Evt.Id = x.IdESocial
                        lista.Add(Evt)

                    End If

                End If
            Next
            ' Assigning to the function name sets the return value. Execution then leaves the Try
            ' and returns lista, the same as Return lista.
            mostraGridS2306 = lista

        Catch ex As Exception

            ' Shows the full exception text, including the stack trace, in a modal box, which
            ' blocks until the user closes it.
            MsgBox(ex.ToString)

            ' Callers get Nothing, not an empty list, on any failure, and must check for it before
            ' binding or iterating.
            Return Nothing
        End Try

    End Function

End Class
