' Builds the S2206 event rows for a grid by comparing each payroll record in listFolha with the
' worker's last accepted eSocial baseline. A first pass picks that baseline: the worker's accepted
' S2206 record when one exists, otherwise the accepted, non-excluded S2200 record. It queues one
' new event when any compared field group differs. A second pass matches stored S2206 records by
' matricula, Cpf and dtBase and adds status rows for submissions that were rejected or are
' awaiting processing. Nothing is sent here; [Shared] supplies the eSocial version used in the
' schema URL.
Partial Public Class S2206Business

    ''' <summary>
    ''' listESocial holds stored S2206 records with their return status, listFolha holds the current
    ''' payroll data in the same shape, and listESocialPrimario holds stored S2200 records. The
    ''' returned list holds first-pass events in payroll order, followed by second-pass status rows.
    ''' On any exception it returns an empty list.
    ''' </summary>
    Function mostraGridS2206(listESocial As List(Of S2206Mapping), listFolha As List(Of S2206Mapping), listESocialPrimario As List(Of S2200Mapping)) As List(Of Evento)

        Try


            ' Shared by both passes. Every event from either pass is appended here, and nothing is
            ' ever removed.
            Dim lista As New List(Of Evento)
            Dim dataEsocial = [Shared].Ano & "-" & [Shared].Mes & "-" & "01"

            If listESocialPrimario.Count = 0 AndAlso listESocialPrimario.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO).Count >= 1 Then
                Return lista

            End If

            ' First pass. Each branch below adds at most one event, so each payroll record yields
            ' zero or one new event from this loop.
            For Each folha In listFolha

                ' This test is on the whole list, not on the worker. When no S2206 record exists
                ' at all, every worker takes this branch, whatever listESocialPrimario holds.
                If listESocial.Count = 0 Then

                    ' With no S2206 records at all, the baseline is the accepted, non-excluded
                    ' S2200 of this worker. Of two such records for one worker the last in the
                    ' list is used.
                    Dim tbESocial = listESocialPrimario.LastOrDefault(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO _
                                                                            AndAlso Not x.excluido _
                                                                            AndAlso x.IDTrabalhador = folha.IDTrabalhador)

                    ' A worker with no accepted, non-excluded S2200 gets no event from this pass.
                    ' An example is a worker whose only S2200 was rejected.
                    If Not IsNothing(tbESocial) Then

                        If tbESocial.idTipoRetorno = TipoRetorno.SUCESSO _
                        AndAlso Not tbESocial.excluido Then

                            ' operacao works as a flag: 0 means no difference and 1 means at least
                            ' one group differs. Groups only ever set it to 1 and never reset it,
                            ' so their order does not matter and one differing field is enough.
                            Dim operacao As Integer = 0

                            ' Identity group: a different pension regime, CPF or matricula from
                            ' the baseline flags a change.
                            If Not folha.tpRegPrev = tbESocial.tpRegPrev _
                                    OrElse folha.Cpf <> tbESocial.Cpf _
                                    OrElse folha.matricula <> tbESocial.matricula Then
                                operacao = 1
                            End If

                            ' nrInsc_aprend is compared only when the baseline's tpRegTrab is 1.
                            ' With tpRegTrab 2, a different nrInsc_aprend alone does not flag this
                            ' group.
                            If Not folha.tpRegJor = tbESocial.tpRegJor _
                            OrElse Not folha.natAtividade = tbESocial.natAtividade _
                            OrElse Not folha.dtBase = tbESocial.dtBase _
                            OrElse folha.cnpjSindCategProf <> tbESocial.cnpjSindCategProf _
                            OrElse folha.justProrr <> tbESocial.justContr _
                            OrElse Not folha.tpInsc_aprend = tbESocial.tpInsc_aprend _
                            OrElse (tbESocial.tpRegTrab = 1 AndAlso folha.nrInsc_aprend <> tbESocial.nrInsc_aprend) Then
                                operacao = 1
                            End If

                            ' Pension-plan fields count only when the baseline has tpRegTrab = 2
                            ' and tpRegPrev = 2. For a baseline with tpRegTrab 1, a different
                            ' indTetoRGPS is ignored.
                            If (Not folha.tpPlanRp = tbESocial.tpPlanRP _
                                OrElse folha.indTetoRGPS <> tbESocial.indTetoRGPS _
                                OrElse folha.indAbonoPerm <> tbESocial.indAbonoPerm) _
                                AndAlso tbESocial.tpRegTrab = 2 AndAlso tbESocial.tpRegPrev = 2 Then
                                operacao = 1
                            End If
                            ' The cargo clause needs nmCargo and CBOCargo to both differ, with the
                            ' baseline's tpRegPrev not 2 and tpProv not 2. For example, a renamed
                            ' cargo with an unchanged CBO does not flag through that clause.
                            ' acumCargo and codCateg are compared in every case.
                            If (tbESocial.tpRegPrev <> 2 AndAlso folha.nmCargo <> tbESocial.nmCargo AndAlso folha.CBOCargo <> tbESocial.CBOCargo AndAlso tbESocial.tpProv <> 2) _
                                OrElse (tbESocial.tpRegTrab <> 2 AndAlso folha.nmFuncao <> tbESocial.nmFuncao AndAlso tbESocial.tpProv <> 2) _
                                OrElse folha.acumCargo <> tbESocial.acumCargo OrElse folha.codCateg <> tbESocial.codCateg Then
                                operacao = 1
                            End If

                            ' dscSalVar is gated on the payroll record's tpRegTrab, not on the
                            ' baseline's. A payroll row with tpRegTrab 1 compares the
                            ' variable-salary description even if the baseline holds another
                            ' value.
                            If folha.vrSalFx <> tbESocial.vrSalFx OrElse folha.undSalFixo <> tbESocial.undSalFixo OrElse (folha.tpRegTrab = 1 AndAlso folha.dscSalVar <> tbESocial.dscSalVar) Then
                                operacao = 1
                            End If

                            ' The whole contract-term group counts only when the payroll tpRegTrab
                            ' is 1. With tpRegTrab 2, a changed dtTerm does not flag here.
                            If (folha.tpContr <> tbESocial.tpContr OrElse folha.dtTerm <> tbESocial.dtTerm OrElse folha.objDet <> tbESocial.objDet) AndAlso folha.tpRegTrab = 1 Then
                                operacao = 1
                            End If

                            If folha.tpInsc_localTrabGeral <> tbESocial.tpInsc_localTrabGeral OrElse (folha.nrInsc_localTrabGeral <> tbESocial.nrInsc_localTrabGeral) Then
                                operacao = 1
                            End If

                            ' Each field of the temporary workplace address is compared on its
                            ' own, so a change only to the CEP or the UF is enough to flag.
                            If folha.codMunic_LocalTempDom <> tbESocial.codMunic_LocalTempDom OrElse folha.tpLograd_LocalTempDom <> tbESocial.tpLograd_LocalTempDom _
                                OrElse folha.dscLograd_LocalTempDom <> tbESocial.dscLograd_LocalTempDom OrElse folha.nrLograd_LocalTempDom <> tbESocial.nrLograd_LocalTempDom _
                                OrElse folha.complemento_LocalTempDom <> tbESocial.complemento_LocalTempDom OrElse folha.bairro_LocalTempDom <> tbESocial.bairro_LocalTempDom _
                                OrElse folha.cep_LocalTempDom <> tbESocial.cep_LocalTempDom _
                                OrElse folha.uf_LocalTempDom <> tbESocial.uf_LocalTempDom Then
                                operacao = 1
                            End If

                            ' Any change in weekly hours, journey type, part-time flag, night work
                            ' or journey description flags a change.
                            If folha.qtdHrsSem <> tbESocial.qtdHrsSem OrElse folha.tpJornada <> tbESocial.tpJornada OrElse folha.tmpParc <> tbESocial.tmpParc OrElse folha.horNoturno <> tbESocial.horNoturno OrElse folha.dscJorn <> tbESocial.dscJorn Then
                                operacao = 1
                            End If

                            ' The event is a new, unsent row. Protocol, receipt, Id and IniValid
                            ' are blank, and the status is NAO_GERADO. It uses INCLUSAO because
                            ' this worker has no S2206 record yet.
                            If operacao = 1 Then

                                Dim e As New Evento
                                e.Nome = "S2206"
                                e.Descricao = "Alteração de Contrato de Trabalho/Relação Estatutária"
                                e.IniValid = ""
                                ' The group comes from Utils.GetGrupo for the event name. The
                                ' schema is the evtAltContratual namespace plus the version that
                                ' Utils.RetornaVersaoXSD returns for this event's XSD and
                                ' [Shared].VersaoEsocial.
                                e.Grupo = New Utils().GetGrupo(e.Nome)
                                e.Schema = "http://www.esocial.gov.br/schema/evt/evtAltContratual/" & Utils.RetornaVersaoXSD(Utils.eventoXml(e.Nome), [Shared].VersaoEsocial)
                                e.XSD = Utils.eventoXml(e.Nome)
                                e.Protocolo = ""
                                e.XmlRetorno = ""
                                e.IDOperacao = Utils.OperacaoEvento.INCLUSAO
                                e.SituacaoEnvio = "Aguardando Envio"
                                e.idTipoRetorno = Utils.TipoRetorno.NAO_GERADO
                                e.NumeroRecibo = ""
                                ' Observacao joins IDTrabalhador, Cpf, matricula and nmTrab with "
                                ' - ". The matricula comes from the baseline record, while the
                                ' other three come from the payroll record.
                                e.Observacao = folha.IDTrabalhador & " - " & folha.Cpf & " - " & tbESocial.matricula & " - " & folha.nmTrab

                                e.Id = ""
                                lista.Add(e)

                            End If
                        End If
                    End If

                ElseIf listESocial.Where(Function(x) x.IDTrabalhador = folha.IDTrabalhador).Count = 0 And listESocialPrimario.Count > 0 Then

                    ' Reached when listESocial holds records but none for this worker, and S2200
                    ' records exist. The lookup takes only the accepted, non-excluded S2200 of
                    ' this worker, so rejected or excluded submissions are skipped.
                    ' The status and exclusion checks after the lookup repeat that filter.
                    Dim tbESocialS2200 = listESocialPrimario.LastOrDefault(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO _
                                                                                AndAlso Not x.excluido _
                                                                                AndAlso x.IDTrabalhador = folha.IDTrabalhador)

                    ' Without an accepted, non-excluded S2200, this worker gets no event here. The
                    ' worker can still get a row from the second pass if a matching S2206 record
                    ' exists.
                    If Not IsNothing(tbESocialS2200) Then

                        If tbESocialS2200.idTipoRetorno = TipoRetorno.SUCESSO _
                        AndAlso Not tbESocialS2200.excluido Then

                            ' The groups below mirror the first branch and are compared against
                            ' the S2200 baseline with the same gating on tpRegTrab, tpRegPrev and
                            ' tpProv.
                            Dim operacao As Integer = 0

                            If Not folha.tpRegPrev = tbESocialS2200.tpRegPrev _
                            OrElse folha.Cpf <> tbESocialS2200.Cpf _
                            OrElse folha.matricula <> tbESocialS2200.matricula Then
                                operacao = 1
                            End If

                            ' This union and apprentice group has the same nrInsc_aprend gating as
                            ' in the first branch. It does not include justProrr.
                            If Not folha.tpRegJor = tbESocialS2200.tpRegJor _
                            OrElse Not folha.natAtividade = tbESocialS2200.natAtividade _
                            OrElse Not folha.dtBase = tbESocialS2200.dtBase _
                            OrElse folha.cnpjSindCategProf <> tbESocialS2200.cnpjSindCategProf _
                            OrElse Not folha.tpInsc_aprend = tbESocialS2200.tpInsc_aprend _
                            OrElse (tbESocialS2200.tpRegTrab = 1 AndAlso folha.nrInsc_aprend <> tbESocialS2200.nrInsc_aprend) Then
                                operacao = 1
                            End If

                            ' Counts only for a baseline with tpRegTrab = 2 and tpRegPrev = 2, as
                            ' in the first branch.
                            If (Not folha.tpPlanRp = tbESocialS2200.tpPlanRP _
                            OrElse folha.indTetoRGPS <> tbESocialS2200.indTetoRGPS _
                            OrElse folha.indAbonoPerm <> tbESocialS2200.indAbonoPerm) _
                            AndAlso tbESocialS2200.tpRegTrab = 2 AndAlso tbESocialS2200.tpRegPrev = 2 Then
                                operacao = 1
                            End If
                            ' Both nmCargo and CBOCargo must differ for the cargo clause to flag,
                            ' as in the first branch.
                            If (tbESocialS2200.tpRegPrev <> 2 AndAlso folha.nmCargo <> tbESocialS2200.nmCargo AndAlso folha.CBOCargo <> tbESocialS2200.CBOCargo AndAlso tbESocialS2200.tpProv <> 2) _
                            OrElse (tbESocialS2200.tpRegTrab <> 2 AndAlso folha.nmFuncao <> tbESocialS2200.nmFuncao AndAlso tbESocialS2200.tpProv <> 2) _
                            OrElse folha.acumCargo <> tbESocialS2200.acumCargo OrElse folha.codCateg <> tbESocialS2200.codCateg Then
                                operacao = 1
                            End If

                            ' dscSalVar is compared only when the payroll tpRegTrab is 1.
                            If folha.vrSalFx <> tbESocialS2200.vrSalFx OrElse folha.undSalFixo <> tbESocialS2200.undSalFixo OrElse (folha.tpRegTrab = 1 AndAlso folha.dscSalVar <> tbESocialS2200.dscSalVar) Then
                                operacao = 1
                            End If

                            ' The contract-term fields count only when the payroll tpRegTrab is 1.
                            If (folha.tpContr <> tbESocialS2200.tpContr OrElse folha.dtTerm <> tbESocialS2200.dtTerm OrElse folha.objDet <> tbESocialS2200.objDet) AndAlso folha.tpRegTrab = 1 Then
                                operacao = 1
                            End If

                            If folha.tpInsc_localTrabGeral <> tbESocialS2200.tpInsc_localTrabGeral OrElse folha.nrInsc_localTrabGeral <> tbESocialS2200.nrInsc_localTrabGeral Then
                                operacao = 1
                            End If

                            ' Any single address field that differs flags a change.
                            If folha.codMunic_LocalTempDom <> tbESocialS2200.codMunic_LocalTempDom OrElse folha.tpLograd_LocalTempDom <> tbESocialS2200.tpLograd_LocalTempDom _
                                OrElse folha.dscLograd_LocalTempDom <> tbESocialS2200.dscLograd_LocalTempDom OrElse folha.nrLograd_LocalTempDom <> tbESocialS2200.nrLograd_LocalTempDom _
                                OrElse folha.complemento_LocalTempDom <> tbESocialS2200.complemento_LocalTempDom OrElse folha.bairro_LocalTempDom <> tbESocialS2200.bairro_LocalTempDom _
                                OrElse folha.cep_LocalTempDom <> tbESocialS2200.cep_LocalTempDom _
                                OrElse folha.uf_LocalTempDom <> tbESocialS2200.uf_LocalTempDom Then
                                operacao = 1
                            End If

                            If folha.qtdHrsSem <> tbESocialS2200.qtdHrsSem OrElse folha.tpJornada <> tbESocialS2200.tpJornada OrElse folha.tmpParc <> tbESocialS2200.tmpParc OrElse folha.horNoturno <> tbESocialS2200.horNoturno OrElse folha.dscJorn <> tbESocialS2200.dscJorn Then
                                operacao = 1
                            End If

                            ' Uses INCLUSAO because the worker still has no S2206 record in
                            ' listESocial.
                            If operacao = 1 Then

                                Dim e As New Evento
                                e.Nome = "S2206"
                                e.Descricao = "Alteração de Contrato de Trabalho/Relação Estatutária"
                                e.IniValid = ""
                                e.Grupo = New Utils().GetGrupo(e.Nome)
                                e.Schema = "http://www.esocial.gov.br/schema/evt/evtAltContratual/" & Utils.RetornaVersaoXSD(Utils.eventoXml(e.Nome), [Shared].VersaoEsocial)
                                e.XSD = Utils.eventoXml(e.Nome)
                                e.Protocolo = ""
                                e.XmlRetorno = ""
                                e.IDOperacao = Utils.OperacaoEvento.INCLUSAO
                                e.SituacaoEnvio = "Aguardando Envio"
                                e.idTipoRetorno = Utils.TipoRetorno.NAO_GERADO
                                e.NumeroRecibo = ""
                                ' The matricula in Observacao comes from the S2200 baseline.
                                e.Observacao = folha.IDTrabalhador & " - " & folha.Cpf & " - " & tbESocialS2200.matricula & " - " & folha.nmTrab

                                e.Id = ""
                                lista.Add(e)

                            End If
                        End If
                    End If

                Else

                    ' Once the worker has any S2206 record, the latest accepted one is the
                    ' baseline. When the worker has several accepted S2206 records in
                    ' listESocial, the last one in the list is used.
                    Dim tbESocial = listESocial.LastOrDefault(Function(x) x.IDTrabalhador = folha.IDTrabalhador AndAlso x.IDTipoRetorno = TipoRetorno.SUCESSO)

                    ' Only accepted S2206 records are candidates. A worker whose only S2206 is
                    ' awaiting processing or rejected gets no event from this pass. That worker
                    ' appears only through the second pass.
                    If Not (IsNothing(tbESocial)) Then

                        ' An accepted, non-excluded S2206 is the baseline. If that last accepted
                        ' record is excluded, the ElseIf below falls back to the S2200.
                        If tbESocial.IDTipoRetorno = TipoRetorno.SUCESSO AndAlso Not tbESocial.excluido Then

                            Dim operacao As Integer = 0
                            If Not folha.tpRegPrev = tbESocial.tpRegPrev _
                                     OrElse folha.Cpf <> tbESocial.Cpf _
                                     OrElse folha.matricula <> tbESocial.matricula Then
                                operacao = 1
                            End If
                            ' Here justProrr is compared with the baseline's own justProrr field.
                            ' nrInsc_aprend still counts only for a baseline with tpRegTrab 1.
                            If Not folha.tpRegJor = tbESocial.tpRegJor _
                            OrElse Not folha.natAtividade = tbESocial.natAtividade _
                            OrElse Not folha.dtBase = tbESocial.dtBase _
                            OrElse folha.cnpjSindCategProf <> tbESocial.cnpjSindCategProf _
                            OrElse folha.justProrr <> tbESocial.justProrr _
                            OrElse Not folha.tpInsc_aprend = tbESocial.tpInsc_aprend _
                            OrElse (tbESocial.tpRegTrab = 1 AndAlso folha.nrInsc_aprend <> tbESocial.nrInsc_aprend) Then

                                operacao = 1
                            End If
                            ' Pension-plan fields count only when the S2206 baseline has tpRegTrab
                            ' = 2 and tpRegPrev = 2.
                            If (Not folha.tpPlanRp = tbESocial.tpPlanRp _
                            OrElse folha.indTetoRGPS <> tbESocial.indTetoRGPS _
                            OrElse folha.indAbonoPerm <> tbESocial.indAbonoPerm) _
                            AndAlso tbESocial.tpRegTrab = 2 AndAlso tbESocial.tpRegPrev = 2 Then
                                operacao = 1
                            End If
                            ' As in the other branches, the cargo clause needs nmCargo and
                            ' CBOCargo to both differ. acumCargo and codCateg are always compared.
                            If (tbESocial.tpRegPrev <> 2 AndAlso folha.nmCargo <> tbESocial.nmCargo AndAlso folha.CBOCargo <> tbESocial.CBOCargo AndAlso tbESocial.tpProv <> 2) _
                            OrElse (tbESocial.tpRegTrab <> 2 AndAlso folha.nmFuncao <> tbESocial.nmFuncao AndAlso tbESocial.tpProv <> 2) _
                            OrElse folha.acumCargo <> tbESocial.acumCargo OrElse folha.codCateg <> tbESocial.codCateg Then

                                operacao = 1
                            End If
                            ' This group exists only in this branch. A change in CBOCargo or
                            ' CBOFuncao alone flags, so a new CBO triggers an event even when the
                            ' cargo name is unchanged.
                            If folha.CBOCargo <> tbESocial.CBOCargo _
                            OrElse folha.CBOFuncao <> tbESocial.CBOFuncao Then
                                operacao = 1
                            End If

                            ' dscSalVar is compared only for payroll records with tpRegTrab 1.
                            If folha.vrSalFx <> tbESocial.vrSalFx OrElse folha.undSalFixo <> tbESocial.undSalFixo OrElse (folha.tpRegTrab = 1 AndAlso folha.dscSalVar <> tbESocial.dscSalVar) Then
                                operacao = 1
                            End If


                            ' Unlike the S2200 branches, tpContr and dtTerm are compared for every
                            ' tpRegTrab, and only objDet is gated on tpRegTrab 1. A payroll row
                            ' with tpRegTrab 2 and a new dtTerm flags here.
                            If folha.tpContr <> tbESocial.tpContr OrElse folha.dtTerm <> tbESocial.dtTerm OrElse (folha.tpRegTrab = 1 AndAlso folha.objDet <> tbESocial.objDet) Then
                                operacao = 1
                            End If

                            ' Workplace inscription type or number differing from the last
                            ' accepted S2206 flags a change.
                            If folha.tpInsc_localTrabGeral <> tbESocial.tpInsc_localTrabGeral OrElse folha.nrInsc_localTrabGeral <> tbESocial.nrInsc_localTrabGeral Then
                                operacao = 1
                            End If

                            ' Any single field of the temporary workplace address that differs
                            ' flags a change.
                            If folha.codMunic_LocalTempDom <> tbESocial.codMunic_LocalTempDom OrElse folha.tpLograd_LocalTempDom <> tbESocial.tpLograd_LocalTempDom _
                                OrElse folha.dscLograd_LocalTempDom <> tbESocial.dscLograd_LocalTempDom OrElse folha.nrLograd_LocalTempDom <> tbESocial.nrLograd_LocalTempDom _
                                OrElse folha.complemento_LocalTempDom <> tbESocial.complemento_LocalTempDom OrElse folha.bairro_LocalTempDom <> tbESocial.bairro_LocalTempDom _
                                OrElse folha.cep_LocalTempDom <> tbESocial.cep_LocalTempDom _
                                OrElse folha.uf_LocalTempDom <> tbESocial.uf_LocalTempDom Then
                                operacao = 1
                            End If

                            ' Journey group, compared against the S2206 baseline.
                            If folha.qtdHrsSem <> tbESocial.qtdHrsSem OrElse folha.tpJornada <> tbESocial.tpJornada OrElse folha.tmpParc <> tbESocial.tmpParc OrElse folha.horNoturno <> tbESocial.horNoturno OrElse folha.dscJorn <> tbESocial.dscJorn Then
                                operacao = 1
                            End If

                            ' Uses ALTERACAO because the worker already has an accepted S2206. The
                            ' payroll data is compared against that latest accepted alteration.
                            If operacao = 1 Then

                                Dim e As New Evento
                                e.Nome = "S2206"
                                e.Descricao = "Alteração de Contrato de Trabalho/Relação Estatutária"
                                e.IniValid = ""
                                e.Grupo = New Utils().GetGrupo(e.Nome)
                                e.Schema = "http://www.esocial.gov.br/schema/evt/evtAltContratual/" & Utils.RetornaVersaoXSD(Utils.eventoXml(e.Nome), [Shared].VersaoEsocial)
                                e.XSD = Utils.eventoXml(e.Nome)
                                e.Protocolo = ""
                                e.XmlRetorno = ""
                                e.IDOperacao = Utils.OperacaoEvento.ALTERACAO
                                e.SituacaoEnvio = "Alterarção"
                                e.idTipoRetorno = Utils.TipoRetorno.NAO_GERADO
                                e.NumeroRecibo = ""
                                ' The matricula in Observacao comes from the S2206 baseline.
                                e.Observacao = folha.IDTrabalhador & " - " & folha.Cpf & " - " & tbESocial.matricula & " - " & folha.nmTrab

                                e.Id = ""
                                lista.Add(e)

                            End If

                        ElseIf tbESocial.IDTipoRetorno = TipoRetorno.SUCESSO AndAlso tbESocial.excluido = True Then

                            ' Reached when the last accepted S2206 is marked excluded. The
                            ' baseline falls back to the worker's last accepted, non-excluded
                            ' S2200.
                            Dim tbESocialS2200 = listESocialPrimario.LastOrDefault(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO AndAlso Not x.excluido AndAlso x.IDTrabalhador = folha.IDTrabalhador)

                            ' With neither a usable S2206 nor a usable S2200, the worker gets no
                            ' event from this pass.
                            If Not (IsNothing(tbESocialS2200)) Then

                                If tbESocialS2200.idTipoRetorno = TipoRetorno.SUCESSO AndAlso Not tbESocialS2200.excluido Then
                                    ' The groups below match the first branch's comparisons, with
                                    ' the same gating, against the S2200.
                                    Dim operacao As Integer = 0

                                    If Not folha.tpRegPrev = tbESocialS2200.tpRegPrev _
                            OrElse folha.Cpf <> tbESocialS2200.Cpf _
                            OrElse folha.matricula <> tbESocialS2200.matricula Then
                                        operacao = 1
                                    End If

                                    If Not folha.tpRegJor = tbESocialS2200.tpRegJor _
                            OrElse Not folha.natAtividade = tbESocialS2200.natAtividade _
                            OrElse Not folha.dtBase = tbESocialS2200.dtBase _
                            OrElse folha.cnpjSindCategProf <> tbESocialS2200.cnpjSindCategProf _
                            OrElse folha.justProrr <> tbESocialS2200.justContr _
                            OrElse Not folha.tpInsc_aprend = tbESocialS2200.tpInsc_aprend _
                            OrElse (tbESocialS2200.tpRegTrab = 1 AndAlso folha.nrInsc_aprend <> tbESocialS2200.nrInsc_aprend) Then
                                        operacao = 1
                                    End If
                                    If (Not folha.tpPlanRp = tbESocialS2200.tpPlanRP _
                            OrElse folha.indTetoRGPS <> tbESocialS2200.indTetoRGPS _
                            OrElse folha.indAbonoPerm <> tbESocialS2200.indAbonoPerm) _
                            AndAlso tbESocialS2200.tpRegTrab = 2 AndAlso tbESocialS2200.tpRegPrev = 2 Then
                                        operacao = 1
                                    End If
                                    If (tbESocialS2200.tpRegPrev <> 2 AndAlso folha.nmCargo <> tbESocialS2200.nmCargo AndAlso folha.CBOCargo <> tbESocialS2200.CBOCargo AndAlso tbESocialS2200.tpProv <> 2) _
                            OrElse (tbESocialS2200.tpRegTrab <> 2 AndAlso folha.nmFuncao <> tbESocialS2200.nmFuncao AndAlso tbESocialS2200.tpProv <> 2) _
                            OrElse folha.acumCargo <> tbESocialS2200.acumCargo OrElse folha.codCateg <> tbESocialS2200.codCateg Then
                                        operacao = 1
                                    End If

                                    If folha.vrSalFx <> tbESocialS2200.vrSalFx OrElse folha.undSalFixo <> tbESocialS2200.undSalFixo OrElse (folha.tpRegTrab = 1 AndAlso folha.dscSalVar <> tbESocialS2200.dscSalVar) Then
                                        operacao = 1
                                    End If

                                    If (folha.tpContr <> tbESocialS2200.tpContr OrElse folha.dtTerm <> tbESocialS2200.dtTerm OrElse folha.objDet <> tbESocialS2200.objDet) AndAlso folha.tpRegTrab = 1 Then
                                        operacao = 1
                                    End If

                                    If folha.tpInsc_localTrabGeral <> tbESocialS2200.tpInsc_localTrabGeral OrElse (folha.nrInsc_localTrabGeral <> tbESocialS2200.nrInsc_localTrabGeral) Then
                                        operacao = 1
                                    End If

                                    If folha.codMunic_LocalTempDom <> tbESocialS2200.codMunic_LocalTempDom OrElse folha.tpLograd_LocalTempDom <> tbESocialS2200.tpLograd_LocalTempDom _
                                OrElse folha.dscLograd_LocalTempDom <> tbESocialS2200.dscLograd_LocalTempDom OrElse folha.nrLograd_LocalTempDom <> tbESocialS2200.nrLograd_LocalTempDom _
                                OrElse folha.complemento_LocalTempDom <> tbESocialS2200.complemento_LocalTempDom OrElse folha.bairro_LocalTempDom <> tbESocialS2200.bairro_LocalTempDom _
                                OrElse folha.cep_LocalTempDom <> tbESocialS2200.cep_LocalTempDom _
                                OrElse folha.uf_LocalTempDom <> tbESocialS2200.uf_LocalTempDom Then
                                        operacao = 1
                                    End If

                                    If folha.qtdHrsSem <> tbESocialS2200.qtdHrsSem OrElse folha.tpJornada <> tbESocialS2200.tpJornada OrElse folha.tmpParc <> tbESocialS2200.tmpParc OrElse folha.horNoturno <> tbESocialS2200.horNoturno OrElse folha.dscJorn <> tbESocialS2200.dscJorn Then
                                        operacao = 1
                                    End If

                                    ' Still marked ALTERACAO even though the comparison used the
                                    ' S2200, because the worker has an S2206 record.
                                    If operacao = 1 Then

                                        Dim e As New Evento
                                        e.Nome = "S2206"
                                        e.Descricao = "Alteração de Contrato de Trabalho/Relação Estatutária"
                                        e.IniValid = ""
                                        e.Grupo = New Utils().GetGrupo(e.Nome)
                                        e.Schema = "http://www.esocial.gov.br/schema/evt/evtAltContratual/" & Utils.RetornaVersaoXSD(Utils.eventoXml(e.Nome), [Shared].VersaoEsocial)
                                        e.XSD = Utils.eventoXml(e.Nome)
                                        e.Protocolo = ""
                                        e.XmlRetorno = ""
                                        e.IDOperacao = Utils.OperacaoEvento.ALTERACAO
                                        e.SituacaoEnvio = "Alterarção"
                                        e.idTipoRetorno = Utils.TipoRetorno.NAO_GERADO
                                        e.NumeroRecibo = ""
                                        ' The matricula in Observacao comes from the excluded
                                        ' S2206 record, not from the S2200 used for the
                                        ' comparison.
                                        e.Observacao = folha.IDTrabalhador & " - " & folha.Cpf & " - " & tbESocial.matricula & " - " & folha.nmTrab

                                        e.Id = ""
                                        lista.Add(e)
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If

            Next

            ' Second pass. It reports the status of stored S2206 submissions regardless of what
            ' the first pass produced for the same worker.
            For Each folha In listFolha

                ' This second pass matches S2206 records by matricula, Cpf and dtBase, not by
                ' IDTrabalhador. When several records share the same three values, the last
                ' one in the list is used. A worker can
                ' appear here and also in the first pass, so the grid may list them twice.
                Dim tbESocialStatus As S2206Mapping = listESocial.LastOrDefault(Function(x) x.matricula = folha.matricula AndAlso
                                                                                x.Cpf = folha.Cpf AndAlso
                                                                                x.dtBase = folha.dtBase)
                ' A payroll record with no S2206 matching its matricula, Cpf and dtBase adds
                ' nothing here.
                If Not IsNothing(tbESocialStatus) Then

                    ' Only rejected and awaiting-processing records produce a row. SUCESSO and any
                    ' other status add nothing in this pass.
                    Select Case tbESocialStatus.IDTipoRetorno

                        Case TipoRetorno.REJEITADOS
                            'REJEITADO

                            Dim e As New Evento
                            e.Nome = "S2206"
                            e.Descricao = "Alteração de Contrato de Trabalho/Relação Estatutária"
                            e.Grupo = New Utils().GetGrupo(e.Nome)
                            e.Schema = "http://www.esocial.gov.br/schema/evt/evtAltContratual/" & Utils.RetornaVersaoXSD(Utils.eventoXml(e.Nome), [Shared].VersaoEsocial)
                            e.XSD = Utils.eventoXml(e.Nome)
                            ' Unlike first-pass rows, this row carries the stored protocol, the
                            ' processing message as XmlRetorno, the original operation and the
                            ' receipt number. IniValid is left unset.
                            e.Protocolo = tbESocialStatus.Protocolo
                            e.XmlRetorno = tbESocialStatus.mensagemProcessamento
                            e.IDOperacao = tbESocialStatus.IDOperacao
                            e.SituacaoEnvio = "Rejeitado"
                            e.idTipoRetorno = TipoRetorno.REJEITADOS
                            e.NumeroRecibo = tbESocialStatus.numeroRecibo
                            ' The matricula in Observacao comes from the payroll record here, not
                            ' from the stored S2206.
                            e.Observacao = folha.IDTrabalhador & " - " & folha.Cpf & " - " & folha.matricula & " - " & folha.nmTrab

                            ' The stored eSocial Id links this row to the existing submission.
                            ' First-pass rows leave Id blank.
                            e.Id = tbESocialStatus.IdESocial

                            lista.Add(e)

                        ' Built like the rejected row: the stored protocol, message, operation,
                        ' receipt and Id are copied, and only the status text and return type
                        ' differ.
                        Case TipoRetorno.AGUARDANDO_PROCESSAMENTO

                            'AGUARDANDO PROCESSAMENTO
                            Dim e As New Evento
                            e.Nome = "S2206"
                            e.Descricao = "Alteração de Contrato de Trabalho/Relação Estatutária"
                            e.Grupo = New Utils().GetGrupo(e.Nome)
                            e.Schema = "http://www.esocial.gov.br/schema/evt/evtAltContratual/" & Utils.RetornaVersaoXSD(Utils.eventoXml(e.Nome), [Shared].VersaoEsocial)
                            e.XSD = Utils.eventoXml(e.Nome)
                            e.Protocolo = tbESocialStatus.Protocolo
                            e.XmlRetorno = tbESocialStatus.mensagemProcessamento
                            e.IDOperacao = tbESocialStatus.IDOperacao
                            e.SituacaoEnvio = "Aguardando Processamento"
                            e.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            e.NumeroRecibo = tbESocialStatus.numeroRecibo
                            e.Observacao = folha.IDTrabalhador & " - " & folha.Cpf & " - " & folha.matricula & " - " & folha.nmTrab

                            e.Id = tbESocialStatus.IdESocial

                            lista.Add(e)

                    End Select
                End If
            Next

            ' First-pass events come first in payroll order, followed by the status rows in
            ' payroll order.
            Return lista

        Catch ex As Exception
            ' Any exception in either pass shows a message box with the full exception text and
            ' discards the rows built so far. The caller gets an empty list, the same result as
            ' when no event is due.
            MsgBox(ex.ToString)
            Dim l As New List(Of Evento)
            Return l
        End Try

    End Function

End Class
