Imports Dapper
Partial Public Class S2206Business

    ''' <summary>
    ''' Builds the S2206 events to send. With no receipt list, each payroll row from ListFolha is
    ''' compared with a baseline: the worker's last S2206, or the S2200 record when there is no
    ''' S2206. An original event (indRetif 1) is emitted only where some compared field differs.
    ''' With a receipt list, one rectification (indRetif 2) is rebuilt per receipt from current
    ''' payroll data, with no comparison. Any exception is passed on to the caller, S2206.Gera,
    ''' which shows it and returns Nothing, so a failure is not taken for "nothing changed".
    ''' </summary>
    Public Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2206Mapping)

        ' The Catch below rethrows with a bare Throw, which keeps the original stack trace. When
        ' any step fails, the caller gets the exception and never a partly filled listaRetorno.
        Try
            ' The object returned by bancoESocial is disposed when this block is left, whether by
            ' one of the two Return statements or by an exception. Nothing inside the block refers
            ' to it by name; the list reads and lookups below are separate method calls.
            Using New Connection().bancoESocial

                ' Collects the events in the order they are built. In comparison mode, first-pass
                ' events come first and second-pass events after them; in correction mode there is
                ' one event per matched receipt. It starts empty and is the only value returned,
                ' so an untouched list means no event.
                Dim listaRetorno As New List(Of S2206Mapping)

                ' All three lists are read once, before any comparison. Every worker is compared
                ' against this snapshot, and events built during the call are never added to
                ' listaEsocial.
                Dim listaEsocial As List(Of S2206Mapping) = New S2206Business().ListESocial()
                ' Every value copied into an event comes from these payroll rows. Comparison mode
                ' walks the list twice with For Each, so a worker with two rows is handled once
                ' per row. Correction mode looks workers up with SingleOrDefault, which throws
                ' when two rows share an IDTrabalhador.
                Dim listaFolha As List(Of S2206Mapping) = New S2206Business().ListFolha()
                ' These S2200 rows are the baseline whenever a worker has no usable S2206. Each
                ' lookup filters this list, or listaEsocial, by IDTrabalhador inside the payroll
                ' loop, so every payroll row costs one linear scan of each list it consults.
                Dim listaCargoESocial As List(Of S2200Mapping) = New S2200Business().ListESocial()

                ' Every event built in one call shares this date.
                Dim dataDoEvento As String = ""

                ' The chosen date is formatted as yyyy-MM-dd. Otherwise the event is dated day 01
                ' of Ano and Mes.
                If possuiAlteracaoData Then
                    ' The chosen date becomes text here and is parsed back by Convert.ToDateTime
                    ' for each event. Only the date part survives, so every dtAlteracao built in
                    ' the call falls at midnight, in both modes.
                    dataDoEvento = DataAlteracao.Value.ToString("yyyy-MM-dd")

                Else
                    ' Ano and Mes are joined as they stand. The resulting string is parsed later
                    ' by Convert.ToDateTime under the current culture, and a parse failure is
                    ' passed on to the caller.
                    dataDoEvento = Ano & "-" & Mes & "-" & "01"

                End If

                ' Nothing selects comparison mode. An empty but non-Nothing list selects
                ' correction mode and simply returns an empty list.
                If IsNothing(listaNumeroRecibo) Then

                    If listaCargoESocial.Count = 0 AndAlso listaCargoESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO).Count >= 1 Then

                        Return listaRetorno
                    End If

                    ' First pass: at most one event per payroll worker. Three cases are chosen per
                    ' worker: no S2206 loaded at all, no S2206 for this worker, or an S2206 for
                    ' this worker.
                    For Each funcionarioFolha As S2206Mapping In listaFolha

                        ' With listaEsocial empty, every worker is compared against the S2200
                        ' record. Workers with no S2200 row get no event, and neither do those
                        ' whose row is not idTipoRetorno 1 or is excluido.
                        If listaEsocial.Count = 0 Then
                            ' When a worker has more than one row in these lists, the last one
                            ' is used.
                            Dim itemCargoEsocial = listaCargoESocial.Where(Function(x) x.IDTrabalhador = funcionarioFolha.IDTrabalhador).LastOrDefault()
                            ' LastOrDefault yields Nothing when the worker has no S2200 row, and
                            ' that ends the worker's turn with no event. listaEsocial is empty in
                            ' this branch, so the second pass, which looks only in listaEsocial,
                            ' finds nobody either. Such a worker gets no event from this call at
                            ' all.
                            If Not IsNothing(itemCargoEsocial) Then

                                ' An S2200 row that is not idTipoRetorno SUCESSO, or that is
                                ' excluido, serves as no baseline, and no other source is tried
                                ' here. Worked case: the stored row is accepted with qtdHrsSem 40
                                ' and payroll holds 44. The working-hours group below then sets
                                ' the flag, and one event carrying the worker's full payroll state
                                ' is added.
                                If itemCargoEsocial.idTipoRetorno = TipoRetorno.SUCESSO And Not itemCargoEsocial.excluido Then
                                    ' The flag only ever moves from 0 to 1. One differing group is
                                    ' enough, and the checks below can be reordered without
                                    ' changing the result.
                                    Dim haAlteracao As Integer = 0

                                    ' Where a compared property is a Nullable value, <> with
                                    ' Nothing on either side yields Nothing. Inside an Or, that
                                    ' counts as False unless another operand is True, so a value
                                    ' appearing or disappearing is not seen as a change by that
                                    ' operand. For String properties, <> treats Nothing and an
                                    ' empty string as equal.
                                    If funcionarioFolha.tpRegPrev <> itemCargoEsocial.tpRegPrev Or funcionarioFolha.Cpf <> itemCargoEsocial.Cpf Or funcionarioFolha.matricula <> itemCargoEsocial.matricula Then
                                        ' Identity group. matricula is compared with the payroll
                                        ' value. The event built below may still carry the earlier
                                        ' registration from RetornaMatriculaAnteriorGeradaEsocial
                                        ' instead of that payroll value.
                                        haAlteracao = 1
                                    End If

                                    ' In this group only nrInsc_aprend depends on the regime, and
                                    ' the stored record's tpRegTrab decides, not the payroll one.
                                    ' With a stored tpRegTrab of 2, a nrInsc_aprend difference
                                    ' does not count here, whatever payroll tpRegTrab holds. The
                                    ' payroll justProrr is compared with the stored justContr.
                                    If funcionarioFolha.tpRegJor <> itemCargoEsocial.tpRegJor Or funcionarioFolha.natAtividade <> itemCargoEsocial.natAtividade Or
                                        funcionarioFolha.dtBase <> itemCargoEsocial.dtBase Or funcionarioFolha.cnpjSindCategProf <> itemCargoEsocial.cnpjSindCategProf Or
                                        funcionarioFolha.justProrr <> itemCargoEsocial.justContr Or funcionarioFolha.tpInsc_aprend <> itemCargoEsocial.tpInsc_aprend Or
                                        (itemCargoEsocial.tpRegTrab = 1 And funcionarioFolha.nrInsc_aprend <> itemCargoEsocial.nrInsc_aprend) Then
                                        haAlteracao = 1
                                    End If

                                    ' These three fields count only when the stored record has
                                    ' tpRegTrab 2 and tpRegPrev 2. That matches the case below in
                                    ' which the event carries them: payroll tpRegTrab other than 1
                                    ' and tpRegPrev 2.
                                    If (funcionarioFolha.tpPlanRp <> itemCargoEsocial.tpPlanRP Or funcionarioFolha.indTetoRGPS <> itemCargoEsocial.indTetoRGPS Or funcionarioFolha.indAbonoPerm <> itemCargoEsocial.indAbonoPerm) And
                                        itemCargoEsocial.tpRegTrab = 2 And itemCargoEsocial.tpRegPrev = 2 Then
                                        ' Worked case: stored tpRegTrab 2 and tpRegPrev 2, with
                                        ' payroll indTetoRGPS different from the stored one, sets
                                        ' the flag. The same difference with a stored tpRegPrev of
                                        ' 1 sets nothing here.
                                        haAlteracao = 1
                                    End If

                                    ' A difference in acumCargo or codCateg alone always counts,
                                    ' whatever the regime.
                                    If (itemCargoEsocial.tpRegPrev <> 2 And funcionarioFolha.nmCargo <> itemCargoEsocial.nmCargo And funcionarioFolha.CBOCargo <> itemCargoEsocial.CBOCargo And itemCargoEsocial.tpProv <> 2) Or
                                        (itemCargoEsocial.tpRegTrab <> 2 And funcionarioFolha.nmFuncao <> itemCargoEsocial.nmFuncao And itemCargoEsocial.tpProv <> 2) Or
                                        funcionarioFolha.acumCargo <> itemCargoEsocial.acumCargo Or funcionarioFolha.codCateg <> itemCargoEsocial.codCateg Then
                                        ' In the condition above, the cargo operand needs all four
                                        ' parts: stored tpRegPrev not 2, stored tpProv not 2, and
                                        ' both nmCargo and CBOCargo differing. With stored
                                        ' tpRegPrev 1 and tpProv 1, a new nmCargo with an
                                        ' unchanged CBOCargo does not count through it. nmFuncao
                                        ' counts only when the stored tpRegTrab and tpProv are
                                        ' both other than 2.
                                        haAlteracao = 1
                                    End If

                                    ' vrSalFx and undSalFixo are compared for every regime.
                                    ' dscSalVar is compared only when payroll tpRegTrab is 1, the
                                    ' only case in which salary fields are copied into the event.
                                    If funcionarioFolha.vrSalFx <> itemCargoEsocial.vrSalFx Or funcionarioFolha.undSalFixo <> itemCargoEsocial.undSalFixo Or
                                        (funcionarioFolha.tpRegTrab = 1 And funcionarioFolha.dscSalVar <> itemCargoEsocial.dscSalVar) Then
                                        ' Worked case: with payroll tpRegTrab 2, a different
                                        ' vrSalFx still sets the flag here, while dscSalVar is not
                                        ' compared at all for that worker.
                                        haAlteracao = 1
                                    End If

                                    ' objDet is compared only for payroll tpRegTrab 1, the only
                                    ' case in which it is copied below.
                                    If funcionarioFolha.tpContr <> itemCargoEsocial.tpContr Or funcionarioFolha.dtTerm <> itemCargoEsocial.dtTerm Or
                                        (funcionarioFolha.tpRegTrab = 1 And funcionarioFolha.objDet <> itemCargoEsocial.objDet) Then
                                        ' tpContr and dtTerm are compared for every regime. The
                                        ' copy below is limited to payroll tpRegTrab 1.
                                        haAlteracao = 1
                                    End If

                                    ' Either establishment identifier differing on its own is
                                    ' enough to set the flag.
                                    If funcionarioFolha.tpInsc_localTrabGeral <> itemCargoEsocial.tpInsc_localTrabGeral Or funcionarioFolha.nrInsc_localTrabGeral <> itemCargoEsocial.nrInsc_localTrabGeral Then
                                        haAlteracao = 1
                                    End If

                                    ' The eight address fields compared here are the same eight
                                    ' that are copied into the event further down, always from the
                                    ' payroll row.
                                    If funcionarioFolha.codMunic_LocalTempDom <> itemCargoEsocial.codMunic_LocalTempDom Or funcionarioFolha.tpLograd_LocalTempDom <> itemCargoEsocial.tpLograd_LocalTempDom Or
                                        funcionarioFolha.dscLograd_LocalTempDom <> itemCargoEsocial.dscLograd_LocalTempDom Or funcionarioFolha.nrLograd_LocalTempDom <> itemCargoEsocial.nrLograd_LocalTempDom Or
                                        funcionarioFolha.complemento_LocalTempDom <> itemCargoEsocial.complemento_LocalTempDom Or funcionarioFolha.bairro_LocalTempDom <> itemCargoEsocial.bairro_LocalTempDom Or
                                        funcionarioFolha.cep_LocalTempDom <> itemCargoEsocial.cep_LocalTempDom Or funcionarioFolha.uf_LocalTempDom <> itemCargoEsocial.uf_LocalTempDom Then
                                        haAlteracao = 1
                                    End If

                                    ' The five working-hours fields compared here match the five
                                    ' copied at the end of the event, for every regime.
                                    If funcionarioFolha.qtdHrsSem <> itemCargoEsocial.qtdHrsSem Or funcionarioFolha.tpJornada <> itemCargoEsocial.tpJornada Or
                                        funcionarioFolha.tmpParc <> itemCargoEsocial.tmpParc Or funcionarioFolha.horNoturno <> itemCargoEsocial.horNoturno Or
                                        funcionarioFolha.dscJorn <> itemCargoEsocial.dscJorn Then
                                        haAlteracao = 1
                                    End If


                                    ' When flagged, the event carries the worker's whole current
                                    ' payroll state, not only the fields that differed.
                                    If haAlteracao = 1 Then
                                        ' A fresh S2206Mapping is built per flagged worker. Any
                                        ' property this block leaves unassigned keeps the value a
                                        ' new object starts with, such as the salary and contract
                                        ' fields when payroll tpRegTrab is not 1.
                                        Dim novo As New S2206Mapping

                                        ' Every lookup in this method keys on IDTrabalhador, and
                                        ' the event takes it from the payroll row.
                                        novo.IDTrabalhador = funcionarioFolha.IDTrabalhador
                                        ' Every event built by this method carries
                                        ' OperacaoEvento.INCLUSAO, whether it is an original or a
                                        ' rectification.
                                        novo.IDOperacao = OperacaoEvento.INCLUSAO
                                        ' usuario and maquina record who generated the event and
                                        ' on which machine: UsuarioBanco and the local machine
                                        ' name, not data from the payroll row.
                                        novo.usuario = UsuarioBanco
                                        novo.maquina = System.Environment.MachineName
                                        novo.versaoEsocial = VersaoEsocial
                                        ' indRetif 1 with no nrRecibo marks an original event.
                                        ' Only correction mode sets 2 together with the receipt
                                        ' being corrected.
                                        novo.indRetif = 1
                                        novo.nrRecibo = Nothing
                                        ' tpAmb, verProc and versaoEsocial come from the class's
                                        ' settings, not from the payroll row. procEmi is the
                                        ' constant 1 in every event built here.
                                        novo.tpAmb = TipoAmbiente
                                        novo.procEmi = 1
                                        novo.verProc = VersaoAplicativoEsocial
                                        ' tpInsc 1 identifies the employer by CNPJ, and nrInsc
                                        ' takes only its first eight characters. For a
                                        ' 14-character CNPJ that is the base, without the 4 branch
                                        ' and 2 check digits. Mid returns a shorter string whole.
                                        novo.tpInsc = 1
                                        novo.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                        novo.IDTrabalhador = funcionarioFolha.IDTrabalhador
                                        novo.nmTrab = funcionarioFolha.nmTrab
                                        novo.Cpf = funcionarioFolha.Cpf

                                        ' A separate S2206Business instance is created for each
                                        ' event only to call ContarMatriculaAnterior.
                                        ' RetornaMatriculaAnteriorGeradaEsocial is called on the
                                        ' current instance.
                                        Dim s2200Business As New S2206Business()

                                        ' A worker with an earlier registration keeps the one
                                        ' already generated for eSocial, from
                                        ' RetornaMatriculaAnteriorGeradaEsocial, instead of the
                                        ' payroll matricula. IDTrabalhador.Value throws when the
                                        ' payroll row has no IDTrabalhador.
                                        Dim countMatriculaAnterior = s2200Business.ContarMatriculaAnterior(funcionarioFolha.IDTrabalhador.Value)

                                        ' Only a count of exactly 0 keeps the payroll matricula; a
                                        ' count of 1 or more makes the event use the earlier
                                        ' registration. Both calls run only for flagged workers,
                                        ' so an unchanged worker costs no extra call.
                                        If countMatriculaAnterior = 0 Then
                                            novo.matricula = funcionarioFolha.matricula
                                        Else
                                            ' novo.IDTrabalhador was copied from the payroll row
                                            ' above, so this is the same worker id that was
                                            ' counted.
                                            novo.matricula = RetornaMatriculaAnteriorGeradaEsocial(novo.IDTrabalhador.Value)
                                        End If


                                        ' The conversion runs once per event, so an unparseable
                                        ' dataDoEvento fails on the first event built.
                                        novo.dtAlteracao = Convert.ToDateTime(dataDoEvento)


                                        ' codCateg, tpRegPrev and tpRegTrab are copied for every
                                        ' regime. From here on, the payroll tpRegTrab and
                                        ' tpRegPrev choose which groups the event carries. Several
                                        ' checks above branch on the stored record's tpRegTrab and
                                        ' tpRegPrev instead.
                                        novo.codCateg = funcionarioFolha.codCateg
                                        novo.tpRegPrev = funcionarioFolha.tpRegPrev
                                        novo.tpRegTrab = funcionarioFolha.tpRegTrab
                                        ' Fields for tpRegTrab 1 are set only in that case and
                                        ' otherwise keep whatever a new S2206Mapping holds.
                                        ' tpPlanRp, indTetoRGPS and indAbonoPerm are cleared
                                        ' explicitly unless tpRegPrev is 2.
                                        If funcionarioFolha.tpRegTrab = 1 Then
                                            ' For payroll tpRegTrab 1 the event gets these seven
                                            ' fields, and tpPlanRp, indTetoRGPS and indAbonoPerm
                                            ' are not assigned at all.
                                            novo.tpRegJor = funcionarioFolha.tpRegJor
                                            novo.natAtividade = funcionarioFolha.natAtividade
                                            novo.dtBase = funcionarioFolha.dtBase
                                            novo.cnpjSindCategProf = funcionarioFolha.cnpjSindCategProf
                                            novo.justProrr = funcionarioFolha.justProrr
                                            novo.tpInsc_aprend = funcionarioFolha.tpInsc_aprend
                                            novo.nrInsc_aprend = funcionarioFolha.nrInsc_aprend
                                        Else
                                            ' Reached for any payroll tpRegTrab other than 1.
                                            ' Worked cases: tpRegTrab 2 with tpRegPrev 2 carries
                                            ' the three fields from payroll, while tpRegTrab 2
                                            ' with tpRegPrev 1 sends all three as Nothing.
                                            If funcionarioFolha.tpRegPrev = 2 Then
                                                novo.tpPlanRp = funcionarioFolha.tpPlanRp
                                                novo.indTetoRGPS = funcionarioFolha.indTetoRGPS
                                                novo.indAbonoPerm = funcionarioFolha.indAbonoPerm
                                            Else
                                                novo.tpPlanRp = Nothing
                                                novo.indTetoRGPS = Nothing
                                                novo.indAbonoPerm = Nothing
                                            End If


                                        End If

                                        ' Cargo and função fields are copied for every regime.
                                        ' CBOFuncao goes into the event, but only the S2206-based
                                        ' check compares it, so against an S2200 baseline a change
                                        ' to CBOFuncao alone sets no flag.
                                        novo.nmCargo = funcionarioFolha.nmCargo
                                        novo.CBOCargo = funcionarioFolha.CBOCargo
                                        novo.nmFuncao = funcionarioFolha.nmFuncao
                                        novo.CBOFuncao = funcionarioFolha.CBOFuncao
                                        novo.acumCargo = funcionarioFolha.acumCargo

                                        ' Salary fields go into the event only for tpRegTrab 1.
                                        ' For other regimes they stay unset, even though a vrSalFx
                                        ' or undSalFixo difference above can still trigger the
                                        ' event.
                                        If (funcionarioFolha.tpRegTrab = 1) Then
                                            novo.vrSalFx = funcionarioFolha.vrSalFx
                                            novo.undSalFixo = funcionarioFolha.undSalFixo
                                            novo.dscSalVar = funcionarioFolha.dscSalVar
                                        End If

                                        ' This is a second tpRegTrab 1 block. For other regimes,
                                        ' tpContr, dtTerm and objDet stay as the new object holds
                                        ' them.
                                        If (funcionarioFolha.tpRegTrab = 1) Then
                                            novo.tpContr = funcionarioFolha.tpContr

                                            ' tpContr 1 never carries dtTerm, even when payroll
                                            ' holds one. Any other tpContr passes the payroll
                                            ' dtTerm through, including Nothing.
                                            If (funcionarioFolha.tpContr = 1) Then
                                                novo.dtTerm = Nothing

                                            Else
                                                ' Worked case: tpContr 2 with a payroll dtTerm
                                                ' passes that date into the event unchanged.
                                                novo.dtTerm = funcionarioFolha.dtTerm

                                            End If

                                            novo.objDet = funcionarioFolha.objDet
                                        End If


                                        ' The establishment and address fields are copied for
                                        ' every regime, always from payroll.
                                        novo.tpInsc_localTrabGeral = funcionarioFolha.tpInsc_localTrabGeral
                                        novo.nrInsc_localTrabGeral = funcionarioFolha.nrInsc_localTrabGeral
                                        ' descComp_localTabGeral is copied but never compared, so
                                        ' a change to it alone produces no event.
                                        novo.descComp_localTabGeral = funcionarioFolha.descComp_localTabGeral
                                        novo.tpLograd_LocalTempDom = funcionarioFolha.tpLograd_LocalTempDom
                                        novo.dscLograd_LocalTempDom = funcionarioFolha.dscLograd_LocalTempDom
                                        novo.nrLograd_LocalTempDom = funcionarioFolha.nrLograd_LocalTempDom
                                        novo.complemento_LocalTempDom = funcionarioFolha.complemento_LocalTempDom
                                        novo.bairro_LocalTempDom = funcionarioFolha.bairro_LocalTempDom
                                        novo.cep_LocalTempDom = funcionarioFolha.cep_LocalTempDom
                                        novo.codMunic_LocalTempDom = funcionarioFolha.codMunic_LocalTempDom
                                        novo.uf_LocalTempDom = funcionarioFolha.uf_LocalTempDom

                                        novo.qtdHrsSem = funcionarioFolha.qtdHrsSem
                                        novo.tpJornada = funcionarioFolha.tpJornada
                                        novo.tmpParc = funcionarioFolha.tmpParc
                                        novo.horNoturno = funcionarioFolha.horNoturno
                                        novo.dscJorn = funcionarioFolha.dscJorn

                                        ' Events are appended in listaFolha order.
                                        listaRetorno.Add(novo)
                                    End If
                                End If
                            End If
                        Else
                            ' Second case: S2206 history exists, but not for this worker, so the
                            ' S2200 record is the baseline. When listaCargoESocial is empty the
                            ' worker is skipped.
                            If (listaEsocial.Where(Function(x) x.IDTrabalhador = funcionarioFolha.IDTrabalhador).Count = 0) And (listaCargoESocial.Count > 0) Then
                                ' Reached only when the worker has no S2206 row and
                                ' listaCargoESocial is not empty. As in the first case, the
                                ' worker's last S2200 row is the baseline.
                                Dim itemCargoEsocial = listaCargoESocial.Where(Function(x) x.IDTrabalhador = funcionarioFolha.IDTrabalhador).LastOrDefault()
                                ' Nothing here means the worker has neither S2206 history nor an
                                ' S2200 row. No event results, and the second pass skips the
                                ' worker too, since it looks only in listaEsocial.
                                If Not IsNothing(itemCargoEsocial) Then

                                    ' This case uses the same baseline filter as the first case.
                                    ' The field groups below repeat the first case check for
                                    ' check, so a rule change in one S2200-based block needs the
                                    ' same change here and in the excluido fallback further down.
                                    If itemCargoEsocial.idTipoRetorno = TipoRetorno.SUCESSO And Not itemCargoEsocial.excluido Then

                                        Dim haAlteracao As Integer = 0

                                        If funcionarioFolha.tpRegPrev <> itemCargoEsocial.tpRegPrev Or funcionarioFolha.Cpf <> itemCargoEsocial.Cpf Or funcionarioFolha.matricula <> itemCargoEsocial.matricula Then
                                            haAlteracao = 1
                                        End If

                                        If funcionarioFolha.tpRegJor <> itemCargoEsocial.tpRegJor Or funcionarioFolha.natAtividade <> itemCargoEsocial.natAtividade Or
                                            funcionarioFolha.dtBase <> itemCargoEsocial.dtBase Or funcionarioFolha.cnpjSindCategProf <> itemCargoEsocial.cnpjSindCategProf Or
                                            funcionarioFolha.justProrr <> itemCargoEsocial.justContr Or funcionarioFolha.tpInsc_aprend <> itemCargoEsocial.tpInsc_aprend Or
                                            (itemCargoEsocial.tpRegTrab = 1 And funcionarioFolha.nrInsc_aprend <> itemCargoEsocial.nrInsc_aprend) Then
                                            haAlteracao = 1
                                        End If

                                        If (funcionarioFolha.tpPlanRp <> itemCargoEsocial.tpPlanRP Or funcionarioFolha.indTetoRGPS <> itemCargoEsocial.indTetoRGPS Or funcionarioFolha.indAbonoPerm <> itemCargoEsocial.indAbonoPerm) And
                                            itemCargoEsocial.tpRegTrab = 2 And itemCargoEsocial.tpRegPrev = 2 Then
                                            haAlteracao = 1
                                        End If

                                        If (itemCargoEsocial.tpRegPrev <> 2 And funcionarioFolha.nmCargo <> itemCargoEsocial.nmCargo And funcionarioFolha.CBOCargo <> itemCargoEsocial.CBOCargo And itemCargoEsocial.tpProv <> 2) Or
                                            (itemCargoEsocial.tpRegTrab <> 2 And funcionarioFolha.nmFuncao <> itemCargoEsocial.nmFuncao And itemCargoEsocial.tpProv <> 2) Or
                                            funcionarioFolha.acumCargo <> itemCargoEsocial.acumCargo Or funcionarioFolha.codCateg <> itemCargoEsocial.codCateg Then
                                            haAlteracao = 1
                                        End If

                                        If funcionarioFolha.vrSalFx <> itemCargoEsocial.vrSalFx Or funcionarioFolha.undSalFixo <> itemCargoEsocial.undSalFixo Or
                                            (funcionarioFolha.tpRegTrab = 1 And funcionarioFolha.dscSalVar <> itemCargoEsocial.dscSalVar) Then
                                            haAlteracao = 1
                                        End If

                                        If funcionarioFolha.tpContr <> itemCargoEsocial.tpContr Or funcionarioFolha.dtTerm <> itemCargoEsocial.dtTerm Or
                                            (funcionarioFolha.tpRegTrab = 1 And funcionarioFolha.objDet <> itemCargoEsocial.objDet) Then
                                            haAlteracao = 1
                                        End If

                                        If funcionarioFolha.tpInsc_localTrabGeral <> itemCargoEsocial.tpInsc_localTrabGeral Or funcionarioFolha.nrInsc_localTrabGeral <> itemCargoEsocial.nrInsc_localTrabGeral Then
                                            haAlteracao = 1
                                        End If

                                        If funcionarioFolha.codMunic_LocalTempDom <> itemCargoEsocial.codMunic_LocalTempDom Or funcionarioFolha.tpLograd_LocalTempDom <> itemCargoEsocial.tpLograd_LocalTempDom Or
                                            funcionarioFolha.dscLograd_LocalTempDom <> itemCargoEsocial.dscLograd_LocalTempDom Or funcionarioFolha.nrLograd_LocalTempDom <> itemCargoEsocial.nrLograd_LocalTempDom Or
                                            funcionarioFolha.complemento_LocalTempDom <> itemCargoEsocial.complemento_LocalTempDom Or funcionarioFolha.bairro_LocalTempDom <> itemCargoEsocial.bairro_LocalTempDom Or
                                            funcionarioFolha.cep_LocalTempDom <> itemCargoEsocial.cep_LocalTempDom Or funcionarioFolha.uf_LocalTempDom <> itemCargoEsocial.uf_LocalTempDom Then
                                            haAlteracao = 1
                                        End If

                                        If funcionarioFolha.qtdHrsSem <> itemCargoEsocial.qtdHrsSem Or funcionarioFolha.tpJornada <> itemCargoEsocial.tpJornada Or
                                            funcionarioFolha.tmpParc <> itemCargoEsocial.tmpParc Or funcionarioFolha.horNoturno <> itemCargoEsocial.horNoturno Or
                                            funcionarioFolha.dscJorn <> itemCargoEsocial.dscJorn Then
                                            haAlteracao = 1
                                        End If

                                        ' From this flag on, the event is built exactly as in the
                                        ' first case, including the ContarMatriculaAnterior lookup
                                        ' for matricula.
                                        If haAlteracao = 1 Then
                                            Dim novo As New S2206Mapping

                                            novo.IDTrabalhador = funcionarioFolha.IDTrabalhador
                                            novo.IDOperacao = OperacaoEvento.INCLUSAO
                                            novo.usuario = UsuarioBanco
                                            novo.maquina = System.Environment.MachineName
                                            novo.versaoEsocial = VersaoEsocial
                                            novo.indRetif = 1
                                            novo.nrRecibo = Nothing
                                            novo.tpAmb = TipoAmbiente
                                            novo.procEmi = 1
                                            novo.verProc = VersaoAplicativoEsocial
                                            novo.tpInsc = 1
                                            novo.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                            novo.nmTrab = funcionarioFolha.nmTrab
                                            novo.Cpf = funcionarioFolha.Cpf
                                            Dim s2200Business As New S2206Business()

                                            Dim countMatriculaAnterior = s2200Business.ContarMatriculaAnterior(funcionarioFolha.IDTrabalhador.Value)

                                            If countMatriculaAnterior = 0 Then
                                                novo.matricula = funcionarioFolha.matricula
                                            Else
                                                novo.matricula = RetornaMatriculaAnteriorGeradaEsocial(novo.IDTrabalhador.Value)
                                            End If

                                            ' dataDoEvento is parsed again for this event; every
                                            ' event in the call gets the same date.
                                            novo.dtAlteracao = Convert.ToDateTime(dataDoEvento)
                                            novo.codCateg = funcionarioFolha.codCateg
                                            novo.tpRegPrev = funcionarioFolha.tpRegPrev
                                            novo.tpRegTrab = funcionarioFolha.tpRegTrab
                                            If funcionarioFolha.tpRegTrab = 1 Then
                                                novo.tpRegJor = funcionarioFolha.tpRegJor
                                                novo.natAtividade = funcionarioFolha.natAtividade
                                                novo.dtBase = funcionarioFolha.dtBase
                                                novo.cnpjSindCategProf = funcionarioFolha.cnpjSindCategProf
                                                novo.justProrr = funcionarioFolha.justProrr
                                                novo.tpInsc_aprend = funcionarioFolha.tpInsc_aprend
                                                novo.nrInsc_aprend = funcionarioFolha.nrInsc_aprend
                                            Else
                                                If funcionarioFolha.tpRegPrev = 2 Then
                                                    novo.tpPlanRp = funcionarioFolha.tpPlanRp
                                                    novo.indTetoRGPS = funcionarioFolha.indTetoRGPS
                                                    novo.indAbonoPerm = funcionarioFolha.indAbonoPerm
                                                Else
                                                    novo.tpPlanRp = Nothing
                                                    novo.indTetoRGPS = Nothing
                                                    novo.indAbonoPerm = Nothing
                                                End If


                                            End If

                                            novo.nmCargo = funcionarioFolha.nmCargo
                                            novo.CBOCargo = funcionarioFolha.CBOCargo
                                            novo.nmFuncao = funcionarioFolha.nmFuncao
                                            novo.CBOFuncao = funcionarioFolha.CBOFuncao
                                            novo.acumCargo = funcionarioFolha.acumCargo

                                            If (funcionarioFolha.tpRegTrab = 1) Then
                                                novo.vrSalFx = funcionarioFolha.vrSalFx
                                                novo.undSalFixo = funcionarioFolha.undSalFixo
                                                novo.dscSalVar = funcionarioFolha.dscSalVar
                                            End If

                                            If (funcionarioFolha.tpRegTrab = 1) Then
                                                novo.tpContr = funcionarioFolha.tpContr

                                                If (funcionarioFolha.tpContr = 1) Then
                                                    novo.dtTerm = Nothing

                                                Else
                                                    novo.dtTerm = funcionarioFolha.dtTerm

                                                End If

                                                novo.objDet = funcionarioFolha.objDet
                                            End If


                                            novo.tpInsc_localTrabGeral = funcionarioFolha.tpInsc_localTrabGeral
                                            novo.nrInsc_localTrabGeral = funcionarioFolha.nrInsc_localTrabGeral
                                            novo.descComp_localTabGeral = funcionarioFolha.descComp_localTabGeral
                                            novo.tpLograd_LocalTempDom = funcionarioFolha.tpLograd_LocalTempDom
                                            novo.dscLograd_LocalTempDom = funcionarioFolha.dscLograd_LocalTempDom
                                            novo.nrLograd_LocalTempDom = funcionarioFolha.nrLograd_LocalTempDom
                                            novo.complemento_LocalTempDom = funcionarioFolha.complemento_LocalTempDom
                                            novo.bairro_LocalTempDom = funcionarioFolha.bairro_LocalTempDom
                                            novo.cep_LocalTempDom = funcionarioFolha.cep_LocalTempDom
                                            novo.codMunic_LocalTempDom = funcionarioFolha.codMunic_LocalTempDom
                                            novo.uf_LocalTempDom = funcionarioFolha.uf_LocalTempDom

                                            novo.qtdHrsSem = funcionarioFolha.qtdHrsSem
                                            novo.tpJornada = funcionarioFolha.tpJornada
                                            novo.tmpParc = funcionarioFolha.tmpParc
                                            novo.horNoturno = funcionarioFolha.horNoturno
                                            novo.dscJorn = funcionarioFolha.dscJorn

                                            ' All three cases run inside one loop, so second-case
                                            ' events sit in listaFolha order among the first-case
                                            ' and third-case events.
                                            listaRetorno.Add(novo)
                                        End If
                                    End If

                                End If
                            Else
                                ' Third case: the worker's last S2206 is the baseline. Only an
                                ' IDTipoRetorno 1 record that is not excluido is compared here. An
                                ' excluido one falls back to the S2200 record below. Any other
                                ' IDTipoRetorno is left to the second pass.
                                Dim itemCargoEsocial = listaEsocial.Where(Function(x) x.IDTrabalhador = funcionarioFolha.IDTrabalhador).LastOrDefault()
                                ' The Else above is also entered when the worker has no S2206 row
                                ' but listaCargoESocial is empty. LastOrDefault then returns
                                ' Nothing, and this check ends the worker's turn with no event.
                                If Not IsNothing(itemCargoEsocial) Then

                                    ' Only the last S2206 row counts, whatever earlier rows for
                                    ' the same worker hold. A last row that is REJEITADOS is
                                    ' handled by the second pass, and one that is accepted but
                                    ' excluido goes to the fallback below.
                                    If itemCargoEsocial.IDTipoRetorno = TipoRetorno.SUCESSO And Not itemCargoEsocial.excluido Then

                                        Dim haAlteracao As Integer = 0

                                        If funcionarioFolha.tpRegPrev <> itemCargoEsocial.tpRegPrev Or funcionarioFolha.Cpf <> itemCargoEsocial.Cpf Or funcionarioFolha.matricula <> itemCargoEsocial.matricula Then
                                            haAlteracao = 1
                                        End If

                                        ' This group differs from the S2200 version in one
                                        ' operand: the payroll justProrr is compared with the
                                        ' stored justProrr, where the S2200 blocks use justContr.
                                        ' nrInsc_aprend again depends on the stored record's
                                        ' tpRegTrab.
                                        If funcionarioFolha.tpRegJor <> itemCargoEsocial.tpRegJor Or funcionarioFolha.natAtividade <> itemCargoEsocial.natAtividade Or
                                            funcionarioFolha.dtBase <> itemCargoEsocial.dtBase Or funcionarioFolha.cnpjSindCategProf <> itemCargoEsocial.cnpjSindCategProf Or
                                            funcionarioFolha.justProrr <> itemCargoEsocial.justProrr Or funcionarioFolha.tpInsc_aprend <> itemCargoEsocial.tpInsc_aprend Or
                                            (itemCargoEsocial.tpRegTrab = 1 And funcionarioFolha.nrInsc_aprend <> itemCargoEsocial.nrInsc_aprend) Then
                                            haAlteracao = 1
                                        End If

                                        If (funcionarioFolha.tpPlanRp <> itemCargoEsocial.tpPlanRp Or funcionarioFolha.indTetoRGPS <> itemCargoEsocial.indTetoRGPS Or funcionarioFolha.indAbonoPerm <> itemCargoEsocial.indAbonoPerm) And
                                            itemCargoEsocial.tpRegTrab = 2 And itemCargoEsocial.tpRegPrev = 2 Then
                                            haAlteracao = 1
                                        End If

                                        If (itemCargoEsocial.tpRegPrev <> 2 And funcionarioFolha.nmCargo <> itemCargoEsocial.nmCargo And funcionarioFolha.CBOCargo <> itemCargoEsocial.CBOCargo And itemCargoEsocial.tpProv <> 2) Or
                                            (itemCargoEsocial.tpRegTrab <> 2 And funcionarioFolha.nmFuncao <> itemCargoEsocial.nmFuncao And itemCargoEsocial.tpProv <> 2) Or
                                            funcionarioFolha.acumCargo <> itemCargoEsocial.acumCargo Or funcionarioFolha.codCateg <> itemCargoEsocial.codCateg Then
                                            ' The cargo condition above is the same compound one
                                            ' used against S2200. A new nmCargo with an unchanged
                                            ' CBOCargo does not count through it, and the separate
                                            ' CBO check below catches a CBOCargo change on its
                                            ' own.
                                            haAlteracao = 1
                                        End If

                                        If funcionarioFolha.vrSalFx <> itemCargoEsocial.vrSalFx Or funcionarioFolha.undSalFixo <> itemCargoEsocial.undSalFixo Or
                                            (funcionarioFolha.tpRegTrab = 1 And funcionarioFolha.dscSalVar <> itemCargoEsocial.dscSalVar) Then
                                            haAlteracao = 1
                                        End If

                                        If funcionarioFolha.tpContr <> itemCargoEsocial.tpContr Or funcionarioFolha.dtTerm <> itemCargoEsocial.dtTerm Or
                                            (funcionarioFolha.tpRegTrab = 1 And funcionarioFolha.objDet <> itemCargoEsocial.objDet) Then
                                            haAlteracao = 1
                                        End If

                                        If funcionarioFolha.tpInsc_localTrabGeral <> itemCargoEsocial.tpInsc_localTrabGeral Or funcionarioFolha.nrInsc_localTrabGeral <> itemCargoEsocial.nrInsc_localTrabGeral Then
                                            haAlteracao = 1
                                        End If

                                        If funcionarioFolha.codMunic_LocalTempDom <> itemCargoEsocial.codMunic_LocalTempDom Or funcionarioFolha.tpLograd_LocalTempDom <> itemCargoEsocial.tpLograd_LocalTempDom Or
                                            funcionarioFolha.dscLograd_LocalTempDom <> itemCargoEsocial.dscLograd_LocalTempDom Or funcionarioFolha.nrLograd_LocalTempDom <> itemCargoEsocial.nrLograd_LocalTempDom Or
                                            funcionarioFolha.complemento_LocalTempDom <> itemCargoEsocial.complemento_LocalTempDom Or funcionarioFolha.bairro_LocalTempDom <> itemCargoEsocial.bairro_LocalTempDom Or
                                            funcionarioFolha.cep_LocalTempDom <> itemCargoEsocial.cep_LocalTempDom Or funcionarioFolha.uf_LocalTempDom <> itemCargoEsocial.uf_LocalTempDom Then
                                            haAlteracao = 1
                                        End If

                                        If funcionarioFolha.qtdHrsSem <> itemCargoEsocial.qtdHrsSem Or funcionarioFolha.tpJornada <> itemCargoEsocial.tpJornada Or
                                            funcionarioFolha.tmpParc <> itemCargoEsocial.tmpParc Or funcionarioFolha.horNoturno <> itemCargoEsocial.horNoturno Or
                                            funcionarioFolha.dscJorn <> itemCargoEsocial.dscJorn Then
                                            haAlteracao = 1
                                        End If

                                        ' Only against the last S2206 do CBOCargo and CBOFuncao
                                        ' each count as a change on their own.
                                        If funcionarioFolha.CBOCargo <> itemCargoEsocial.CBOCargo Or funcionarioFolha.CBOFuncao <> itemCargoEsocial.CBOFuncao Then
                                            haAlteracao = 1
                                        End If


                                        ' The event is built as in the first case, including the
                                        ' ContarMatriculaAnterior lookup. Only the choice of
                                        ' baseline differs.
                                        If haAlteracao = 1 Then
                                            Dim novo As New S2206Mapping

                                            novo.IDTrabalhador = funcionarioFolha.IDTrabalhador
                                            novo.IDOperacao = OperacaoEvento.INCLUSAO
                                            novo.usuario = UsuarioBanco
                                            novo.maquina = System.Environment.MachineName
                                            novo.versaoEsocial = VersaoEsocial
                                            novo.indRetif = 1
                                            novo.nrRecibo = Nothing
                                            novo.tpAmb = TipoAmbiente
                                            novo.procEmi = 1
                                            novo.verProc = VersaoAplicativoEsocial
                                            novo.tpInsc = 1
                                            novo.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                            novo.nmTrab = funcionarioFolha.nmTrab
                                            novo.Cpf = funcionarioFolha.Cpf

                                            Dim s2200Business As New S2206Business()

                                            Dim countMatriculaAnterior = s2200Business.ContarMatriculaAnterior(funcionarioFolha.IDTrabalhador.Value)

                                            If countMatriculaAnterior = 0 Then
                                                novo.matricula = funcionarioFolha.matricula
                                            Else
                                                novo.matricula = RetornaMatriculaAnteriorGeradaEsocial(novo.IDTrabalhador.Value)
                                            End If

                                            novo.dtAlteracao = Convert.ToDateTime(dataDoEvento)

                                            novo.codCateg = funcionarioFolha.codCateg
                                            novo.tpRegPrev = funcionarioFolha.tpRegPrev
                                            novo.tpRegTrab = funcionarioFolha.tpRegTrab
                                            If funcionarioFolha.tpRegTrab = 1 Then
                                                novo.tpRegJor = funcionarioFolha.tpRegJor
                                                novo.natAtividade = funcionarioFolha.natAtividade
                                                novo.dtBase = funcionarioFolha.dtBase
                                                novo.cnpjSindCategProf = funcionarioFolha.cnpjSindCategProf
                                                novo.justProrr = funcionarioFolha.justProrr
                                                novo.tpInsc_aprend = funcionarioFolha.tpInsc_aprend
                                                novo.nrInsc_aprend = funcionarioFolha.nrInsc_aprend
                                            Else
                                                If funcionarioFolha.tpRegPrev = 2 Then
                                                    novo.tpPlanRp = funcionarioFolha.tpPlanRp
                                                    novo.indTetoRGPS = funcionarioFolha.indTetoRGPS
                                                    novo.indAbonoPerm = funcionarioFolha.indAbonoPerm
                                                Else
                                                    novo.tpPlanRp = Nothing
                                                    novo.indTetoRGPS = Nothing
                                                    novo.indAbonoPerm = Nothing
                                                End If


                                            End If

                                            novo.nmCargo = funcionarioFolha.nmCargo
                                            novo.CBOCargo = funcionarioFolha.CBOCargo
                                            novo.nmFuncao = funcionarioFolha.nmFuncao
                                            novo.CBOFuncao = funcionarioFolha.CBOFuncao
                                            novo.acumCargo = funcionarioFolha.acumCargo

                                            If (funcionarioFolha.tpRegTrab = 1) Then
                                                novo.vrSalFx = funcionarioFolha.vrSalFx
                                                novo.undSalFixo = funcionarioFolha.undSalFixo
                                                novo.dscSalVar = funcionarioFolha.dscSalVar
                                            End If

                                            If (funcionarioFolha.tpRegTrab = 1) Then
                                                novo.tpContr = funcionarioFolha.tpContr

                                                If (funcionarioFolha.tpContr = 1) Then
                                                    novo.dtTerm = Nothing

                                                Else
                                                    novo.dtTerm = funcionarioFolha.dtTerm

                                                End If

                                                novo.objDet = funcionarioFolha.objDet
                                            End If


                                            novo.tpInsc_localTrabGeral = funcionarioFolha.tpInsc_localTrabGeral
                                            novo.nrInsc_localTrabGeral = funcionarioFolha.nrInsc_localTrabGeral
                                            novo.descComp_localTabGeral = funcionarioFolha.descComp_localTabGeral
                                            novo.tpLograd_LocalTempDom = funcionarioFolha.tpLograd_LocalTempDom
                                            novo.dscLograd_LocalTempDom = funcionarioFolha.dscLograd_LocalTempDom
                                            novo.nrLograd_LocalTempDom = funcionarioFolha.nrLograd_LocalTempDom
                                            novo.complemento_LocalTempDom = funcionarioFolha.complemento_LocalTempDom
                                            novo.bairro_LocalTempDom = funcionarioFolha.bairro_LocalTempDom
                                            novo.cep_LocalTempDom = funcionarioFolha.cep_LocalTempDom
                                            novo.codMunic_LocalTempDom = funcionarioFolha.codMunic_LocalTempDom
                                            novo.uf_LocalTempDom = funcionarioFolha.uf_LocalTempDom

                                            novo.qtdHrsSem = funcionarioFolha.qtdHrsSem
                                            novo.tpJornada = funcionarioFolha.tpJornada
                                            novo.tmpParc = funcionarioFolha.tmpParc
                                            novo.horNoturno = funcionarioFolha.horNoturno
                                            novo.dscJorn = funcionarioFolha.dscJorn

                                            ' The baseline here was SUCESSO, so the second pass,
                                            ' which looks only for REJEITADOS, skips this worker
                                            ' and one call gives the worker at most this event.
                                            listaRetorno.Add(novo)
                                        End If

                                    Else
                                        ' The last S2206 was accepted but is excluido, so the
                                        ' worker is compared against the S2200 record instead, as
                                        ' if no S2206 existed.
                                        If itemCargoEsocial.IDTipoRetorno = TipoRetorno.SUCESSO And itemCargoEsocial.excluido Then
                                            ' The fallback takes the worker's last S2200 row, the
                                            ' same lookup the first two cases make.
                                            Dim itemEsocialRetorno = listaCargoESocial.Where(Function(x) x.IDTrabalhador = funcionarioFolha.IDTrabalhador).LastOrDefault()

                                            ' With no S2200 row, an excluido S2206 leads to no
                                            ' event. The first pass ends here, and the second pass
                                            ' looks only for REJEITADOS.
                                            If Not IsNothing(itemEsocialRetorno) Then

                                                ' The S2200 row must itself be accepted and not
                                                ' excluido; otherwise the worker gets no event in
                                                ' this call.
                                                If itemEsocialRetorno.idTipoRetorno = TipoRetorno.SUCESSO And Not itemEsocialRetorno.excluido Then

                                                    Dim haAlteracao As Integer = 0

                                                    ' The checks here are those of the S2200 blocks,
                                                    ' read from itemEsocialRetorno. CBOCargo and
                                                    ' CBOFuncao are not checked on their own, as they
                                                    ' are against the last S2206.
                                                    If funcionarioFolha.tpRegPrev <> itemEsocialRetorno.tpRegPrev Or funcionarioFolha.Cpf <> itemEsocialRetorno.Cpf Or funcionarioFolha.matricula <> itemEsocialRetorno.matricula Then
                                                        haAlteracao = 1
                                                    End If

                                                    If funcionarioFolha.tpRegJor <> itemEsocialRetorno.tpRegJor Or funcionarioFolha.natAtividade <> itemEsocialRetorno.natAtividade Or
                                                        funcionarioFolha.dtBase <> itemEsocialRetorno.dtBase Or funcionarioFolha.cnpjSindCategProf <> itemEsocialRetorno.cnpjSindCategProf Or
                                                        funcionarioFolha.justProrr <> itemEsocialRetorno.justContr Or funcionarioFolha.tpInsc_aprend <> itemEsocialRetorno.tpInsc_aprend Or
                                                        (itemEsocialRetorno.tpRegTrab = 1 And funcionarioFolha.nrInsc_aprend <> itemEsocialRetorno.nrInsc_aprend) Then
                                                        haAlteracao = 1
                                                    End If

                                                    If (funcionarioFolha.tpPlanRp <> itemEsocialRetorno.tpPlanRP Or funcionarioFolha.indTetoRGPS <> itemEsocialRetorno.indTetoRGPS Or funcionarioFolha.indAbonoPerm <> itemEsocialRetorno.indAbonoPerm) And
                                                        itemEsocialRetorno.tpRegTrab = 2 And itemEsocialRetorno.tpRegPrev = 2 Then
                                                        haAlteracao = 1
                                                    End If

                                                    If (itemEsocialRetorno.tpRegPrev <> 2 And funcionarioFolha.nmCargo <> itemEsocialRetorno.nmCargo And funcionarioFolha.CBOCargo <> itemEsocialRetorno.CBOCargo And itemEsocialRetorno.tpProv <> 2) Or
                                                        (itemEsocialRetorno.tpRegTrab <> 2 And funcionarioFolha.nmFuncao <> itemEsocialRetorno.nmFuncao And itemEsocialRetorno.tpProv <> 2) Or
                                                        funcionarioFolha.acumCargo <> itemEsocialRetorno.acumCargo Or funcionarioFolha.codCateg <> itemEsocialRetorno.codCateg Then
                                                        haAlteracao = 1
                                                    End If

                                                    If funcionarioFolha.vrSalFx <> itemEsocialRetorno.vrSalFx Or funcionarioFolha.undSalFixo <> itemEsocialRetorno.undSalFixo Or
                                                        (funcionarioFolha.tpRegTrab = 1 And funcionarioFolha.dscSalVar <> itemEsocialRetorno.dscSalVar) Then
                                                        haAlteracao = 1
                                                    End If

                                                    If funcionarioFolha.tpContr <> itemEsocialRetorno.tpContr Or funcionarioFolha.dtTerm <> itemEsocialRetorno.dtTerm Or
                                                        (funcionarioFolha.tpRegTrab = 1 And funcionarioFolha.objDet <> itemEsocialRetorno.objDet) Then
                                                        haAlteracao = 1
                                                    End If

                                                    If funcionarioFolha.tpInsc_localTrabGeral <> itemEsocialRetorno.tpInsc_localTrabGeral Or funcionarioFolha.nrInsc_localTrabGeral <> itemEsocialRetorno.nrInsc_localTrabGeral Then
                                                        haAlteracao = 1
                                                    End If

                                                    If funcionarioFolha.codMunic_LocalTempDom <> itemEsocialRetorno.codMunic_LocalTempDom Or funcionarioFolha.tpLograd_LocalTempDom <> itemEsocialRetorno.tpLograd_LocalTempDom Or
                                                        funcionarioFolha.dscLograd_LocalTempDom <> itemEsocialRetorno.dscLograd_LocalTempDom Or funcionarioFolha.nrLograd_LocalTempDom <> itemEsocialRetorno.nrLograd_LocalTempDom Or
                                                        funcionarioFolha.complemento_LocalTempDom <> itemEsocialRetorno.complemento_LocalTempDom Or funcionarioFolha.bairro_LocalTempDom <> itemEsocialRetorno.bairro_LocalTempDom Or
                                                        funcionarioFolha.cep_LocalTempDom <> itemEsocialRetorno.cep_LocalTempDom Or funcionarioFolha.uf_LocalTempDom <> itemEsocialRetorno.uf_LocalTempDom Then
                                                        haAlteracao = 1
                                                    End If

                                                    If funcionarioFolha.qtdHrsSem <> itemEsocialRetorno.qtdHrsSem Or funcionarioFolha.tpJornada <> itemEsocialRetorno.tpJornada Or
                                                        funcionarioFolha.tmpParc <> itemEsocialRetorno.tmpParc Or funcionarioFolha.horNoturno <> itemEsocialRetorno.horNoturno Or
                                                        funcionarioFolha.dscJorn <> itemEsocialRetorno.dscJorn Then
                                                        haAlteracao = 1
                                                    End If

                                                    If haAlteracao = 1 Then
                                                        ' The fallback event differs from the other
                                                        ' first-pass events only in how matricula is set.
                                                        ' The regime-dependent copy rules are the same.
                                                        Dim novo As New S2206Mapping

                                                        novo.IDTrabalhador = funcionarioFolha.IDTrabalhador
                                                        novo.IDOperacao = OperacaoEvento.INCLUSAO
                                                        novo.usuario = UsuarioBanco
                                                        novo.maquina = System.Environment.MachineName
                                                        novo.versaoEsocial = VersaoEsocial
                                                        novo.indRetif = 1
                                                        novo.nrRecibo = Nothing
                                                        novo.tpAmb = TipoAmbiente
                                                        novo.procEmi = 1
                                                        novo.verProc = VersaoAplicativoEsocial
                                                        novo.tpInsc = 1
                                                        novo.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                                        novo.IDTrabalhador = funcionarioFolha.IDTrabalhador
                                                        novo.nmTrab = funcionarioFolha.nmTrab
                                                        novo.Cpf = funcionarioFolha.Cpf
                                                        ' In this fallback the payroll matricula goes out
                                                        ' directly, without the ContarMatriculaAnterior
                                                        ' lookup the other cases make.
                                                        novo.matricula = funcionarioFolha.matricula

                                                        novo.dtAlteracao = Convert.ToDateTime(dataDoEvento)

                                                        novo.codCateg = funcionarioFolha.codCateg
                                                        novo.tpRegPrev = funcionarioFolha.tpRegPrev
                                                        novo.tpRegTrab = funcionarioFolha.tpRegTrab
                                                        If funcionarioFolha.tpRegTrab = 1 Then
                                                            novo.tpRegJor = funcionarioFolha.tpRegJor
                                                            novo.natAtividade = funcionarioFolha.natAtividade
                                                            novo.dtBase = funcionarioFolha.dtBase
                                                            novo.cnpjSindCategProf = funcionarioFolha.cnpjSindCategProf
                                                            novo.justProrr = funcionarioFolha.justProrr
                                                            novo.tpInsc_aprend = funcionarioFolha.tpInsc_aprend
                                                            novo.nrInsc_aprend = funcionarioFolha.nrInsc_aprend
                                                        Else
                                                            If funcionarioFolha.tpRegPrev = 2 Then
                                                                novo.tpPlanRp = funcionarioFolha.tpPlanRp
                                                                novo.indTetoRGPS = funcionarioFolha.indTetoRGPS
                                                                novo.indAbonoPerm = funcionarioFolha.indAbonoPerm
                                                            Else
                                                                novo.tpPlanRp = Nothing
                                                                novo.indTetoRGPS = Nothing
                                                                novo.indAbonoPerm = Nothing
                                                            End If


                                                        End If

                                                        novo.nmCargo = funcionarioFolha.nmCargo
                                                        novo.CBOCargo = funcionarioFolha.CBOCargo
                                                        novo.nmFuncao = funcionarioFolha.nmFuncao
                                                        novo.CBOFuncao = funcionarioFolha.CBOFuncao
                                                        novo.acumCargo = funcionarioFolha.acumCargo

                                                        If (funcionarioFolha.tpRegTrab = 1) Then
                                                            novo.vrSalFx = funcionarioFolha.vrSalFx
                                                            novo.undSalFixo = funcionarioFolha.undSalFixo
                                                            novo.dscSalVar = funcionarioFolha.dscSalVar
                                                        End If

                                                        If (funcionarioFolha.tpRegTrab = 1) Then
                                                            novo.tpContr = funcionarioFolha.tpContr

                                                            If (funcionarioFolha.tpContr = 1) Then
                                                                novo.dtTerm = Nothing

                                                            Else
                                                                novo.dtTerm = funcionarioFolha.dtTerm

                                                            End If

                                                            novo.objDet = funcionarioFolha.objDet
                                                        End If


                                                        novo.tpInsc_localTrabGeral = funcionarioFolha.tpInsc_localTrabGeral
                                                        novo.nrInsc_localTrabGeral = funcionarioFolha.nrInsc_localTrabGeral
                                                        novo.descComp_localTabGeral = funcionarioFolha.descComp_localTabGeral
                                                        novo.tpLograd_LocalTempDom = funcionarioFolha.tpLograd_LocalTempDom
                                                        novo.dscLograd_LocalTempDom = funcionarioFolha.dscLograd_LocalTempDom
                                                        novo.nrLograd_LocalTempDom = funcionarioFolha.nrLograd_LocalTempDom
                                                        novo.complemento_LocalTempDom = funcionarioFolha.complemento_LocalTempDom
                                                        novo.bairro_LocalTempDom = funcionarioFolha.bairro_LocalTempDom
                                                        novo.cep_LocalTempDom = funcionarioFolha.cep_LocalTempDom
                                                        novo.codMunic_LocalTempDom = funcionarioFolha.codMunic_LocalTempDom
                                                        novo.uf_LocalTempDom = funcionarioFolha.uf_LocalTempDom

                                                        novo.qtdHrsSem = funcionarioFolha.qtdHrsSem
                                                        novo.tpJornada = funcionarioFolha.tpJornada
                                                        novo.tmpParc = funcionarioFolha.tmpParc
                                                        novo.horNoturno = funcionarioFolha.horNoturno
                                                        novo.dscJorn = funcionarioFolha.dscJorn

                                                        listaRetorno.Add(novo)
                                                    End If

                                                End If

                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    Next

                    ' Second pass. Every worker whose last S2206 has IDTipoRetorno 2 gets an event
                    ' built from payroll with no field comparison. The first pass never emits for
                    ' these workers, because it needs IDTipoRetorno 1 (or a worker absent from
                    ' listaEsocial), so one call never gives a worker two events. Workers in
                    ' listaEsocial but not in listaFolha get nothing. Events from this pass come
                    ' after all first-pass events in the result.
                    For Each funcionarioFolha As S2206Mapping In listaFolha

                        ' As in the first pass, of several S2206 rows for a worker the last one
                        ' is used.
                        Dim itemCargoEsocial = listaEsocial.Where(Function(x) x.IDTrabalhador = funcionarioFolha.IDTrabalhador).LastOrDefault()

                        ' Only workers present in both listaFolha and listaEsocial get past this
                        ' check. Each payroll row is looked up again by IDTrabalhador, with the
                        ' last S2206 row chosen as in the first pass.
                        If Not IsNothing(itemCargoEsocial) Then

                            ' Only REJEITADOS selects this pass. A last S2206 that is SUCESSO was
                            ' handled in the first pass, and one with any other IDTipoRetorno gets
                            ' no event from either pass.
                            If itemCargoEsocial.IDTipoRetorno = TipoRetorno.REJEITADOS Then

                                ' No comparison is made here. The rejected event is rebuilt whole
                                ' from the current payroll row, with the same copy rules as the
                                ' first pass.
                                Dim novo As New S2206Mapping

                                ' The rebuilt event is an original, indRetif 1. nrRecibo is never
                                ' assigned in this pass, so it keeps the value a new S2206Mapping
                                ' starts with.
                                novo.indRetif = 1
                                novo.tpAmb = TipoAmbiente
                                novo.procEmi = 1
                                novo.verProc = VersaoAplicativoEsocial
                                novo.versaoEsocial = VersaoEsocial
                                novo.IDTrabalhador = funcionarioFolha.IDTrabalhador
                                novo.IDOperacao = OperacaoEvento.INCLUSAO
                                novo.usuario = UsuarioBanco
                                novo.maquina = System.Environment.MachineName
                                novo.tpInsc = 1
                                novo.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                novo.IDTrabalhador = funcionarioFolha.IDTrabalhador
                                novo.nmTrab = funcionarioFolha.nmTrab
                                novo.Cpf = funcionarioFolha.Cpf
                                Dim s2200Business As New S2206Business()

                                ' The matricula rule is the one the first and second cases use: a
                                ' count of 0 keeps the payroll matricula, and any other count
                                ' takes the earlier one.
                                Dim countMatriculaAnterior = s2200Business.ContarMatriculaAnterior(funcionarioFolha.IDTrabalhador.Value)

                                If countMatriculaAnterior = 0 Then
                                    novo.matricula = funcionarioFolha.matricula
                                Else
                                    novo.matricula = RetornaMatriculaAnteriorGeradaEsocial(novo.IDTrabalhador.Value)
                                End If

                                novo.dtAlteracao = Convert.ToDateTime(dataDoEvento)
                                novo.codCateg = funcionarioFolha.codCateg
                                novo.tpRegPrev = funcionarioFolha.tpRegPrev
                                novo.tpRegTrab = funcionarioFolha.tpRegTrab
                                If funcionarioFolha.tpRegTrab = 1 Then
                                    novo.tpRegJor = funcionarioFolha.tpRegJor
                                    novo.natAtividade = funcionarioFolha.natAtividade
                                    novo.dtBase = funcionarioFolha.dtBase
                                    novo.cnpjSindCategProf = funcionarioFolha.cnpjSindCategProf
                                    novo.justProrr = funcionarioFolha.justProrr
                                    novo.tpInsc_aprend = funcionarioFolha.tpInsc_aprend
                                    novo.nrInsc_aprend = funcionarioFolha.nrInsc_aprend
                                Else
                                    If funcionarioFolha.tpRegPrev = 2 Then
                                        novo.tpPlanRp = funcionarioFolha.tpPlanRp
                                        novo.indTetoRGPS = funcionarioFolha.indTetoRGPS
                                        novo.indAbonoPerm = funcionarioFolha.indAbonoPerm
                                    Else
                                        novo.tpPlanRp = Nothing
                                        novo.indTetoRGPS = Nothing
                                        novo.indAbonoPerm = Nothing
                                    End If


                                End If

                                novo.nmCargo = funcionarioFolha.nmCargo
                                novo.CBOCargo = funcionarioFolha.CBOCargo
                                novo.nmFuncao = funcionarioFolha.nmFuncao
                                novo.CBOFuncao = funcionarioFolha.CBOFuncao
                                novo.acumCargo = funcionarioFolha.acumCargo

                                If (funcionarioFolha.tpRegTrab = 1) Then
                                    novo.vrSalFx = funcionarioFolha.vrSalFx
                                    novo.undSalFixo = funcionarioFolha.undSalFixo
                                    novo.dscSalVar = funcionarioFolha.dscSalVar
                                End If

                                If (funcionarioFolha.tpRegTrab = 1) Then
                                    novo.tpContr = funcionarioFolha.tpContr

                                    If (funcionarioFolha.tpContr = 1) Then
                                        novo.dtTerm = Nothing

                                    Else
                                        novo.dtTerm = funcionarioFolha.dtTerm

                                    End If

                                    novo.objDet = funcionarioFolha.objDet
                                End If


                                novo.tpInsc_localTrabGeral = funcionarioFolha.tpInsc_localTrabGeral
                                novo.nrInsc_localTrabGeral = funcionarioFolha.nrInsc_localTrabGeral
                                novo.descComp_localTabGeral = funcionarioFolha.descComp_localTabGeral
                                novo.tpLograd_LocalTempDom = funcionarioFolha.tpLograd_LocalTempDom
                                novo.dscLograd_LocalTempDom = funcionarioFolha.dscLograd_LocalTempDom
                                novo.nrLograd_LocalTempDom = funcionarioFolha.nrLograd_LocalTempDom
                                novo.complemento_LocalTempDom = funcionarioFolha.complemento_LocalTempDom
                                novo.bairro_LocalTempDom = funcionarioFolha.bairro_LocalTempDom
                                novo.cep_LocalTempDom = funcionarioFolha.cep_LocalTempDom
                                novo.codMunic_LocalTempDom = funcionarioFolha.codMunic_LocalTempDom
                                novo.uf_LocalTempDom = funcionarioFolha.uf_LocalTempDom

                                novo.qtdHrsSem = funcionarioFolha.qtdHrsSem
                                novo.tpJornada = funcionarioFolha.tpJornada
                                novo.tmpParc = funcionarioFolha.tmpParc
                                novo.horNoturno = funcionarioFolha.horNoturno
                                novo.dscJorn = funcionarioFolha.dscJorn

                                ' A worker with several payroll rows gets one event per row here,
                                ' since nothing marks a worker as handled.
                                listaRetorno.Add(novo)


                            End If

                        End If
                    Next

                    ' Comparison mode ends here. An empty list means no worker differed from its
                    ' baseline, or that an error was already reported.
                    Return listaRetorno
                Else

                    ' Correction mode. Each receipt yields one indRetif 2 event that refers to
                    ' retornoIdEsocial.numeroRecibo. Its contents come from the worker's current
                    ' payroll row, not from the event being corrected. Receipts whose worker is
                    ' not in listaFolha are skipped silently. Two receipts for the same worker
                    ' produce two events.
                    For Each numeroRecibo In listaNumeroRecibo

                        ' If GetIdesocial returns Nothing, reading IDTrabalhador throws and the
                        ' error is passed on to the caller.
                        Dim retornoIdEsocial = New S2206Business().GetIdesocial(numeroRecibo.IdESocial)
                        ' The grid row contributes only IdESocial; the worker and the receipt come
                        ' from the record GetIdesocial returns. SingleOrDefault yields Nothing
                        ' when payroll has no row for that worker. It throws
                        ' InvalidOperationException when payroll has more than one, which ends the
                        ' whole call.
                        Dim registroEsocial = listaFolha.Where(Function(x) x.IDTrabalhador = retornoIdEsocial.IDTrabalhador).SingleOrDefault()

                        If Not IsNothing(registroEsocial) Then

                            Dim novo As New S2206Mapping

                            novo.indRetif = 2
                            novo.nrRecibo = retornoIdEsocial.numeroRecibo
                            novo.tpAmb = TipoAmbiente
                            novo.procEmi = 1
                            novo.verProc = VersaoAplicativoEsocial
                            novo.versaoEsocial = VersaoEsocial
                            novo.IDTrabalhador = registroEsocial.IDTrabalhador
                            novo.IDOperacao = OperacaoEvento.INCLUSAO
                            novo.usuario = UsuarioBanco
                            novo.maquina = System.Environment.MachineName
                            novo.tpInsc = 1
                            novo.nrInsc = Mid(CNPJEmpregador, 1, 8)
                            novo.IDTrabalhador = registroEsocial.IDTrabalhador
                            novo.nmTrab = registroEsocial.nmTrab
                            novo.Cpf = registroEsocial.Cpf
                            ' The payroll matricula is used as it stands here, with no
                            ' ContarMatriculaAnterior lookup. dtAlteracao is the shared
                            ' dataDoEvento, not the date of the corrected event.
                            novo.matricula = registroEsocial.matricula
                            novo.dtAlteracao = Convert.ToDateTime(dataDoEvento)
                            ' From here on, the copy rules match comparison mode field for field:
                            ' one group for tpRegTrab 1, the tpRegPrev 2 group for other regimes,
                            ' and the address and working-hours fields always.
                            novo.codCateg = registroEsocial.codCateg
                            novo.tpRegPrev = registroEsocial.tpRegPrev
                            novo.tpRegTrab = registroEsocial.tpRegTrab

                            If registroEsocial.tpRegTrab = 1 Then
                                novo.tpRegJor = registroEsocial.tpRegJor
                                novo.natAtividade = registroEsocial.natAtividade
                                novo.dtBase = registroEsocial.dtBase
                                novo.cnpjSindCategProf = registroEsocial.cnpjSindCategProf
                                novo.justProrr = registroEsocial.justProrr
                                novo.tpInsc_aprend = registroEsocial.tpInsc_aprend
                                novo.nrInsc_aprend = registroEsocial.nrInsc_aprend
                            Else
                                If registroEsocial.tpRegPrev = 2 Then
                                    novo.tpPlanRp = registroEsocial.tpPlanRp
                                    novo.indTetoRGPS = registroEsocial.indTetoRGPS
                                    novo.indAbonoPerm = registroEsocial.indAbonoPerm
                                Else
                                    novo.tpPlanRp = Nothing
                                    novo.indTetoRGPS = Nothing
                                    novo.indAbonoPerm = Nothing
                                End If


                            End If

                            novo.nmCargo = registroEsocial.nmCargo
                            novo.CBOCargo = registroEsocial.CBOCargo
                            novo.nmFuncao = registroEsocial.nmFuncao
                            novo.CBOFuncao = registroEsocial.CBOFuncao
                            novo.acumCargo = registroEsocial.acumCargo

                            If (registroEsocial.tpRegTrab = 1) Then
                                novo.vrSalFx = registroEsocial.vrSalFx
                                novo.undSalFixo = registroEsocial.undSalFixo
                                novo.dscSalVar = registroEsocial.dscSalVar
                            End If

                            If (registroEsocial.tpRegTrab = 1) Then
                                novo.tpContr = registroEsocial.tpContr

                                If (registroEsocial.tpContr = 1) Then
                                    novo.dtTerm = Nothing

                                Else
                                    novo.dtTerm = registroEsocial.dtTerm

                                End If

                                novo.objDet = registroEsocial.objDet
                            End If


                            novo.tpInsc_localTrabGeral = registroEsocial.tpInsc_localTrabGeral
                            novo.nrInsc_localTrabGeral = registroEsocial.nrInsc_localTrabGeral
                            novo.descComp_localTabGeral = registroEsocial.descComp_localTabGeral
                            novo.tpLograd_LocalTempDom = registroEsocial.tpLograd_LocalTempDom
                            novo.dscLograd_LocalTempDom = registroEsocial.dscLograd_LocalTempDom
                            novo.nrLograd_LocalTempDom = registroEsocial.nrLograd_LocalTempDom
                            novo.complemento_LocalTempDom = registroEsocial.complemento_LocalTempDom
                            novo.bairro_LocalTempDom = registroEsocial.bairro_LocalTempDom
                            novo.cep_LocalTempDom = registroEsocial.cep_LocalTempDom
                            novo.codMunic_LocalTempDom = registroEsocial.codMunic_LocalTempDom
                            novo.uf_LocalTempDom = registroEsocial.uf_LocalTempDom

                            novo.qtdHrsSem = registroEsocial.qtdHrsSem
                            novo.tpJornada = registroEsocial.tpJornada
                            novo.tmpParc = registroEsocial.tmpParc
                            novo.horNoturno = registroEsocial.horNoturno
                            novo.dscJorn = registroEsocial.dscJorn

                            ' Events follow the order of listaNumeroRecibo, and a skipped receipt
                            ' leaves no gap or placeholder.
                            listaRetorno.Add(novo)
                        End If

                    Next

                    ' The list is empty when listaNumeroRecibo was empty or when no receipt
                    ' matched a payroll worker.
                    Return listaRetorno
                End If

            End Using

        Catch ex As Exception
            ' The caller, S2206.Gera, shows the error and returns Nothing.
            Throw
        End Try
    End Function
End Class
