Imports BraleLio.S2200Business

Partial Public Class S2200Business

    ''' <summary>
    ''' Builds the S-2200 records to send. Without listaNumeroRecibo it compares current payroll
    ''' with what is already in eSocial, matching by CPF. With listaNumeroRecibo it builds one
    ''' rectification per chosen receipt. If anything fails, the exception text is shown and Nothing
    ''' is returned, so callers must handle Nothing as well as an empty list.
    ''' </summary>
    Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2200Mapping)

        ' The Try also covers ListESocial, ListFolha and GetIdesocial, so a failure while loading
        ' data reaches the same Catch as a failure while copying fields. In every case the caller
        ' receives Nothing rather than a list.
        Try

            ' listaretorno gathers the records of whichever branch runs below. It leaves the
            ' method only through the Return at the end of the Try, so a caller never sees a
            ' half-filled list.
            Dim listaretorno As New List(Of S2200Mapping)

            ' Both lists are loaded before the mode is chosen, even though the correction mode
            ' only reads listadbFolha.
            Dim listadbESO As List(Of S2200Mapping) =
                New S2200Business().ListESocial ' Lista do banco de dados com as alterações

            ' listadbFolha drives every branch: a worker absent from it is never submitted,
            ' whatever eSocial holds for that worker.
            Dim listadbFolha As List(Of S2200Mapping) =
                    New S2200Business().ListFolha 'Folha com os estados atuais

            ' Nothing selects the comparison mode; any list, even an empty one, selects the
            ' correction mode. An empty list therefore returns an empty result without comparing
            ' payroll against eSocial at all.
            If IsNothing(listaNumeroRecibo) Then

                ' With no eSocial history, every payroll row becomes a first submission, so no
                ' per-CPF lookup is done.
                If listadbESO.Count = 0 Then

                    ' In this branch every payroll row adds exactly one record. On success the
                    ' result count therefore equals listadbFolha.Count: three payroll rows give
                    ' three first submissions, in the same order.
                    For Each objFolha In listadbFolha ' Se não houver nada no e-Social, é uma inclusão

                        ' This field mapping is repeated almost line for line in the two other
                        ' branches. A change to any field rule has to be made in all three to keep
                        ' first submissions, resubmissions and corrections consistent.
                        Dim trabalhador As New S2200Mapping

                        ' IDTrabalhador is the payroll key for the worker. The substitute filter
                        ' further down compares entries against objFolha.IDTrabalhador, not
                        ' against this copy.
                        trabalhador.IDTrabalhador = objFolha.IDTrabalhador
                        ' Every record this method builds, in all four builders, carries
                        ' OperacaoEvento.INCLUSAO. What sets a resubmission or a correction apart
                        ' is only indRetif and nrRecibo.
                        trabalhador.IDOperacao = OperacaoEvento.INCLUSAO 'Inclusão
                        ' VersaoEsocial, UsuarioBanco, TipoAmbiente, VersaoAplicativoEsocial and
                        ' CNPJEmpregador are class members read again for each row. They are not
                        ' captured once before the loop.
                        trabalhador.versaoEsocial = VersaoEsocial
                        trabalhador.Usuario = UsuarioBanco
                        ' Usuario and Maquina record the database user and the machine that
                        ' generated the record; MachineName is read once per worker.
                        trabalhador.Maquina = System.Environment.MachineName
                        ' indRetif 1 with nrRecibo Nothing marks an original submission. A
                        ' rectification instead carries indRetif 2 and the receipt of the record
                        ' being corrected.
                        trabalhador.indRetif = 1
                        trabalhador.nrRecibo = Nothing
                        ' tpAmb is copied from TipoAmbiente without any check here. The same
                        ' assignment appears in every builder, so all records of one call carry
                        ' the environment value current at that moment.
                        trabalhador.tpAmb = TipoAmbiente
                        ' procEmi is the literal 1 in all four builders of this method, whichever
                        ' branch runs.
                        trabalhador.procEmi = 1
                        trabalhador.verProc = VersaoAplicativoEsocial
                        trabalhador.tpInsc = 1
                        ' The employer is identified with tpInsc 1 and the first 8 characters of
                        ' CNPJEmpregador. A 14-character value yields characters 1 to 8, and a
                        ' value shorter than 8 is taken whole.
                        trabalhador.nrInsc = Mid(CNPJEmpregador, 1, 8)
                        ' Cpf is the value the comparison branch matches against listadbESO. The
                        ' payroll and eSocial values must be equal for a worker to count as
                        ' already submitted; any difference in the stored text sends that worker
                        ' as a new first submission.
                        trabalhador.Cpf = objFolha.Cpf
                        trabalhador.nmTrab = objFolha.nmTrab
                        trabalhador.sexo = objFolha.sexo
                        trabalhador.racaCor = objFolha.racaCor
                        trabalhador.estCiv = objFolha.estCiv
                        trabalhador.grauInstr = objFolha.grauInstr
                        trabalhador.nmSoc = objFolha.nmSoc
                        trabalhador.dtNascto_Trab = objFolha.dtNascto_Trab
                        trabalhador.paisNac_Trab = objFolha.paisNac_Trab
                        trabalhador.paisNascto_Trab = objFolha.paisNascto_Trab
                        ' The Brazilian address fields are copied as stored. Nothing here trims or
                        ' pads them, and nothing checks that cep_brasil, codMunic_brasil or
                        ' uf_brasil are filled.
                        trabalhador.tpLograd_brasil = objFolha.tpLograd_brasil
                        trabalhador.dscLograd_brasil = objFolha.dscLograd_brasil
                        trabalhador.nrLograd_brasil = objFolha.nrLograd_brasil
                        trabalhador.complemento_brasil = objFolha.complemento_brasil
                        trabalhador.bairro_brasil = objFolha.bairro_brasil
                        trabalhador.cep_brasil = objFolha.cep_brasil
                        trabalhador.codMunic_brasil = objFolha.codMunic_brasil
                        trabalhador.uf_brasil = objFolha.uf_brasil
                        ' The disability flags, reabReadap and infoCota are each copied on their
                        ' own. Nothing here checks that they agree with one another.
                        trabalhador.defFisica = objFolha.defFisica
                        trabalhador.defVisual = objFolha.defVisual
                        trabalhador.defAuditiva = objFolha.defAuditiva
                        trabalhador.defMental = objFolha.defMental
                        trabalhador.defIntelectual = objFolha.defIntelectual
                        trabalhador.reabReadap = objFolha.reabReadap
                        trabalhador.infoCota = objFolha.infoCota
                        trabalhador.observacao = objFolha.observacao

                        ' TABELA FILHA: Dependente

                        Dim listaDependente As New List(Of S2200Dependente)

                        ' Each dependent is copied into a new object, so clearing sexoDep below
                        ' never alters the payroll record in listadbFolha.
                        For Each Dependente In objFolha.listaDependente

                            Dim dep As New S2200Dependente

                            ' dep.IDTrabalhador comes from the dependent row itself. Unlike the
                            ' substitute list further down, dependents are not filtered by the
                            ' worker's ID, so every entry of objFolha.listaDependente is sent with
                            ' this worker.
                            dep.IDTrabalhador = Dependente.IDTrabalhador
                            dep.IDDependente = Dependente.IDDependente
                            dep.tpDep = Dependente.tpDep
                            dep.nmDep = Dependente.nmDep
                            dep.dtNascto = Dependente.dtNascto
                            dep.cpfDep = Dependente.cpfDep

                            ' The dependent's sex is sent only when the worker's tpRegPrev is 2.
                            ' For any other value it is cleared, even if payroll holds one.
                            If objFolha.tpRegPrev <> 2 Then
                                dep.sexoDep = Nothing
                            Else
                                ' Example: a dependent with sexoDep "F" keeps "F" when the
                                ' worker's tpRegPrev is 2, and goes out as Nothing when it is 1.
                                ' The test reads the worker's tpRegPrev, never a field of the
                                ' dependent.
                                dep.sexoDep = Dependente.sexoDep

                            End If

                            ' depIRRF, depSF and incTrab are copied for every dependent, whatever
                            ' tpRegPrev holds.
                            dep.depIRRF = Dependente.depIRRF
                            dep.depSF = Dependente.depSF
                            dep.incTrab = Dependente.incTrab

                            ' Dependents are added in the order payroll returned them; nothing
                            ' here sorts them or removes repeats.
                            listaDependente.Add(dep)

                        Next

                        ' For Each over a listaDependente that is Nothing throws, which ends in
                        ' the Catch. A payroll row with no dependents gives an empty list here,
                        ' never Nothing.
                        trabalhador.listaDependente = listaDependente

                        ' The phone and email fields are copied unchecked, even when empty.
                        trabalhador.fonePrinc = objFolha.fonePrinc
                        trabalhador.emailPrinc = objFolha.emailPrinc

                        ' matricula is copied for every row, CLT or statutory.
                        trabalhador.matricula = objFolha.matricula
                        ' tpRegTrab has to be assigned before the regime test below, because that
                        ' test reads trabalhador.tpRegTrab. If this copy came after the test, the
                        ' test would see whatever a new S2200Mapping holds instead of the payroll
                        ' value.
                        trabalhador.tpRegTrab = objFolha.tpRegTrab
                        ' tpRegPrev is stored in the record, but the later tests that depend on it
                        ' (dependent sex and the plan fields) read objFolha.tpRegPrev directly.
                        trabalhador.tpRegPrev = objFolha.tpRegPrev
                        ' cadIni is stored in the record, while the dtIngrCargo and succession
                        ' tests below read objFolha.cadIni.
                        trabalhador.cadIni = objFolha.cadIni

                        ' tpRegTrab 1 fills the CLT group and leaves the statutory fields (tpProv,
                        ' dtExercicio, tpPlanRP, indTetoRGPS, indAbonoPerm, dtIniAbono)
                        ' unassigned. Any other value fills the statutory group and leaves the CLT
                        ' fields unassigned.
                        If trabalhador.tpRegTrab = 1 Then

                            'TABELA GRUPO CLT
                            trabalhador.dtAdm = objFolha.dtAdm
                            ' The CLT admission fields are copied as one block. No combination of
                            ' tpAdmissao, indAdmissao and nrProcTrab is checked here.
                            trabalhador.tpAdmissao = objFolha.tpAdmissao
                            trabalhador.indAdmissao = objFolha.indAdmissao
                            trabalhador.nrProcTrab = objFolha.nrProcTrab
                            trabalhador.tpRegJor = objFolha.tpRegJor
                            trabalhador.natAtividade = objFolha.natAtividade
                            trabalhador.dtBase = objFolha.dtBase
                            trabalhador.cnpjSindCategProf = objFolha.cnpjSindCategProf
                            trabalhador.dtOpcFGTS = objFolha.dtOpcFGTS
                            trabalhador.hipLeg = objFolha.hipLeg
                            trabalhador.justContr = objFolha.justContr
                            ' The establishment fields of the link are set only on this CLT path.
                            ' Statutory rows leave tpInsc_ideEstabVinc and nrInsc_ideEstabVinc
                            ' unassigned.
                            trabalhador.tpInsc_ideEstabVinc = objFolha.tpInsc_ideEstabVinc
                            trabalhador.nrInsc_ideEstabVinc = objFolha.nrInsc_ideEstabVinc

                            ' When payroll gives no substitute list, the property is left
                            ' unassigned. When it gives one, only entries whose IDTrabalhador
                            ' equals this worker's are kept, so a list with no match becomes an
                            ' empty list rather than Nothing.
                            If Not IsNothing(objFolha.listaIdeTrabSubstituido) Then

                                ' A fresh list is made for each worker, so substitutes kept for
                                ' one worker never reach the next worker's record.
                                Dim listaideTrabSubstituido As New List(Of S2200IdeTrabSubstituido)

                                For Each trabSubstituido In objFolha.listaIdeTrabSubstituido
                                    ' Example: for worker 10, entries with IDTrabalhador 10, 11
                                    ' and 10 keep the two entries for 10, in their original order.
                                    ' The entry for 11 is dropped.
                                    If trabSubstituido.IDTrabalhador = objFolha.IDTrabalhador Then

                                        Dim ideTrabSubstituido As New S2200IdeTrabSubstituido

                                        ' The new object carries only IDTrabalhador and
                                        ' cpfTrabSubst from the payroll entry.
                                        ideTrabSubstituido.IDTrabalhador = trabSubstituido.IDTrabalhador
                                        ideTrabSubstituido.cpfTrabSubst = trabSubstituido.cpfTrabSubst

                                        listaideTrabSubstituido.Add(ideTrabSubstituido)
                                    End If

                                Next

                                ' This is assigned only inside the Not IsNothing test, so a
                                ' Nothing list in payroll leaves the record's property unassigned.
                                trabalhador.listaIdeTrabSubstituido = listaideTrabSubstituido
                            End If


                            ' The apprentice fields are copied for every CLT row, whatever tpContr
                            ' or codCateg hold.
                            trabalhador.tpInsc_aprend = objFolha.tpInsc_aprend
                            trabalhador.nrInsc_aprend = objFolha.nrInsc_aprend

                        Else
                            ' tpProv is copied into the record only on statutory rows. The cargo
                            ' and dtIngrCargo tests below read objFolha.tpProv, so they still see
                            ' a value on CLT rows.
                            trabalhador.tpProv = objFolha.tpProv
                            ' dtExercicio is copied on every statutory row, whatever tpRegPrev
                            ' holds.
                            trabalhador.dtExercicio = objFolha.dtExercicio

                            ' The plan fields go out only when tpRegPrev is 2; otherwise they are
                            ' cleared explicitly rather than copied.
                            If objFolha.tpRegPrev = 2 Then
                                'De servidor Efetivo
                                trabalhador.tpPlanRP = objFolha.tpPlanRP
                                ' Example: tpRegPrev 2 with indAbonoPerm "S" copies all three
                                ' fields, and the test below then also copies dtIniAbono.
                                trabalhador.indTetoRGPS = objFolha.indTetoRGPS
                                trabalhador.indAbonoPerm = objFolha.indAbonoPerm
                            Else
                                ' These are cleared on purpose rather than left unassigned, so a
                                ' statutory row under a tpRegPrev other than 2 never carries plan
                                ' data.
                                trabalhador.tpPlanRP = Nothing
                                trabalhador.indTetoRGPS = Nothing
                                trabalhador.indAbonoPerm = Nothing

                            End If
                            ' This reads the value just assigned above, not objFolha. For any
                            ' tpRegPrev other than 2, indAbonoPerm is Nothing, the test is false
                            ' and dtIniAbono is cleared. Moving this test above that assignment
                            ' would change the result.
                            If trabalhador.indAbonoPerm = "S" Then

                                ' Example: tpRegPrev 2 with indAbonoPerm "N" gives dtIniAbono
                                ' Nothing, even when payroll holds a start date.
                                trabalhador.dtIniAbono = objFolha.dtIniAbono
                            Else
                                trabalhador.dtIniAbono = Nothing
                            End If

                        End If

                        ' Only a row with tpRegTrab 2 and tpProv 2 sends no cargo name and no CBO.
                        ' Every other combination copies both from payroll, even when they are
                        ' empty.
                        If (objFolha.tpRegTrab = 2 And objFolha.tpProv = 2) Then
                            '@NmCargo Varchar(50)=Null,--N  
                            '@CodCBO Varchar(6)=Null,--N  
                            trabalhador.nmCargo = Nothing
                            ' VB's And evaluates both operands, so objFolha.tpProv is read even on
                            ' CLT rows. Example: tpRegTrab 2 with tpProv 2 clears both fields,
                            ' while tpRegTrab 2 with tpProv 1 copies both.
                            trabalhador.CBOCargo = Nothing
                        Else
                            ' This branch runs for every CLT row and for every statutory row whose
                            ' tpProv is not 2.
                            trabalhador.nmCargo = objFolha.nmCargo
                            trabalhador.CBOCargo = objFolha.CBOCargo
                        End If

                        ' For strings, VB's = Nothing is true for both Nothing and "", so an empty
                        ' CBO clears dtIngrCargo just like a missing one. Or does not
                        ' short-circuit, so every operand is evaluated, including objFolha.tpProv
                        ' on CLT rows, where tpProv is not copied.
                        If (trabalhador.CBOCargo = Nothing Or objFolha.tpRegTrab = 1) Or
                           (objFolha.tpProv = 5 Or objFolha.tpProv = 8 Or objFolha.tpProv = 10) Then
                            ' Example: every CLT row ends here. So does a statutory row with
                            ' tpProv 5, 8 or 10, and one whose CBOCargo was cleared just above
                            ' because tpRegTrab and tpProv were both 2.
                            trabalhador.dtIngrCargo = Nothing
                        Else
                            'dtIngrCargo 

                            If (ExtendedMethods.IntegerToString(objFolha.tpRegTrab) <> "1" Or
                             String.IsNullOrEmpty(objFolha.CBOCargo) And
                             (objFolha.cadIni = "N" And
                             ExtendedMethods.IntegerToString(objFolha.tpProv) = "5")) Then

                                ' The enclosing test groups as (text of tpRegTrab <> "1") Or
                                ' (CBOCargo empty And cadIni "N" And text of tpProv = "5"),
                                ' because And binds tighter than Or. Code reaches it only through
                                ' the outer Else, where tpRegTrab is not 1 and tpProv is not 5, 8
                                ' or 10 by numeric comparison.
                                If (ExtendedMethods.IntegerToString(objFolha.tpProv) <> "8" And
                             ExtendedMethods.IntegerToString(objFolha.tpProv) <> "10") Then

                                    ' If either nested test fails, dtIngrCargo is neither copied
                                    ' nor cleared and keeps whatever a new S2200Mapping holds.
                                    ' Both nested tests compare text from
                                    ' ExtendedMethods.IntegerToString, so their outcome depends on
                                    ' what that helper returns.
                                    trabalhador.dtIngrCargo = objFolha.dtIngrCargo

                                End If
                            End If
                        End If

                        ' nmFuncao and CBOFuncao are copied for every row. The tpRegTrab and
                        ' tpProv rule that can drop nmCargo and CBOCargo does not touch them.
                        trabalhador.nmFuncao = objFolha.nmFuncao
                        trabalhador.CBOFuncao = objFolha.CBOFuncao

                        ' acumCargo and codCateg are copied for every row, whatever the regime.
                        trabalhador.acumCargo = objFolha.acumCargo
                        trabalhador.codCateg = objFolha.codCateg

                        ' Salary fields are copied only for tpRegTrab 1; other rows keep whatever
                        ' a new S2200Mapping holds for them.
                        If objFolha.tpRegTrab = 1 Then
                            '@vrSalFx numeric(14,2)=Null,--N  
                            '@undSalFixo int=Null,--N  
                            '@dscSalVar varchar(999)=Null,--N  
                            trabalhador.vrSalFx = objFolha.vrSalFx
                            ' On statutory rows vrSalFx, undSalFixo and dscSalVar stay unassigned,
                            ' even if payroll holds values for them.
                            trabalhador.undSalFixo = objFolha.undSalFixo
                            trabalhador.dscSalVar = objFolha.dscSalVar
                        End If

                        ' This block tests the same tpRegTrab value as the salary block above.
                        ' Neither block writes a field the other reads, so their order does not
                        ' change the result.
                        If objFolha.tpRegTrab = 1 Then
                            '@tpContr int=Null,--N  
                            '@dtTerm datetime=Null,--N  
                            '@clauAssec int=Null,--N  
                            '@objDet varchar(999)=Null,--N  
                            trabalhador.tpContr = objFolha.tpContr
                            ' An indefinite-term contract (tpContr 1) carries no end date and no
                            ' clause. Any other tpContr copies both from payroll exactly as they
                            ' are, even when empty.
                            If objFolha.tpContr = 1 Then 'Contrato por prazo indeterminado 
                                ' Example: tpContr 1 sends dtTerm Nothing even when payroll holds
                                ' an end date.
                                trabalhador.dtTerm = Nothing
                                trabalhador.clauAssec = Nothing
                            Else
                                ' Example: tpContr 2 copies dtTerm and clauAssec exactly as
                                ' stored, including empty values.
                                trabalhador.dtTerm = objFolha.dtTerm
                                trabalhador.clauAssec = objFolha.clauAssec
                            End If

                            ' objDet is copied only for tpContr 3; for every other contract type
                            ' it stays unassigned.
                            If objFolha.tpContr = 3 Then ' Contrato de trabalho por prazo determinado – Obra Certa 

                                ' Example: tpContr 2 copies dtTerm but leaves objDet unassigned,
                                ' while tpContr 3 copies dtTerm, clauAssec and objDet.
                                trabalhador.objDet = objFolha.objDet
                            End If

                        End If

                        ' The workplace and temporary-domicile fields below are copied for every
                        ' row, with no test on tpRegTrab.
                        trabalhador.tpInsc_localTrabGeral = objFolha.tpInsc_localTrabGeral
                        trabalhador.nrInsc_localTrabGeral = objFolha.nrInsc_localTrabGeral
                        trabalhador.descComp = objFolha.descComp
                        trabalhador.tpLograd_LocalTempDom = objFolha.tpLograd_LocalTempDom
                        trabalhador.dscLograd_LocalTempDom = objFolha.dscLograd_LocalTempDom
                        trabalhador.nrLograd_LocalTempDom = objFolha.nrLograd_LocalTempDom
                        trabalhador.complemento_LocalTempDom = objFolha.complemento_LocalTempDom
                        trabalhador.bairro_LocalTempDom = objFolha.bairro_LocalTempDom
                        trabalhador.cep_LocalTempDom = objFolha.cep_LocalTempDom
                        trabalhador.codMunic_LocalTempDom = objFolha.codMunic_LocalTempDom
                        trabalhador.uf_LocalTempDom = objFolha.uf_LocalTempDom
                        ' The working-hours fields are copied as stored. Nothing here checks
                        ' qtdHrsSem against tpJornada or tmpParc.
                        trabalhador.qtdHrsSem = objFolha.qtdHrsSem
                        trabalhador.tpJornada = objFolha.tpJornada
                        trabalhador.tmpParc = objFolha.tmpParc
                        trabalhador.horNoturno = objFolha.horNoturno
                        trabalhador.dscJorn = objFolha.dscJorn

                        ' These two lists are taken from payroll as they are, without the
                        ' per-worker filter applied to the substitute list.
                        trabalhador.listaObservacoes = objFolha.listaObservacoes
                        trabalhador.listaTreiCap = objFolha.listaTreiCap

                        ' tpInsc and nrInsc of the succession are copied whatever cadIni holds.
                        trabalhador.tpInsc_sucessaoVinc = objFolha.tpInsc_sucessaoVinc
                        trabalhador.nrInsc_sucessaoVinc = objFolha.nrInsc_sucessaoVinc

                        'inclusão 
                        If (objFolha.cadIni = "N") Then
                            ' The previous registration of the succession is copied only when
                            ' cadIni is exactly "N". Any other value, including Nothing, leaves it
                            ' unassigned, while the rest of the succession group is always copied.
                            trabalhador.matricAnt_sucessaoVinc = objFolha.matricAnt_sucessaoVinc
                        End If

                        ' The succession date and note are copied even on rows where the previous
                        ' registration above was skipped.
                        trabalhador.dtTransf_sucessaoVinc = objFolha.dtTransf_sucessaoVinc
                        trabalhador.observacao_sucessaoVinc = objFolha.observacao_sucessaoVinc

                        ' The domestic transfer group is copied in full for every row, without the
                        ' cadIni test used for the succession.
                        trabalhador.cpfSubstituido_TransfDom = objFolha.cpfSubstituido_TransfDom
                        trabalhador.matricAnt_TransfDom = objFolha.matricAnt_TransfDom
                        trabalhador.dtTransf_TransfDom = objFolha.dtTransf_TransfDom

                        ' The CPF change group is copied in full. Nothing compares
                        ' cpfAnt_mudancaCPF with the current Cpf.
                        trabalhador.cpfAnt_mudancaCPF = objFolha.cpfAnt_mudancaCPF
                        trabalhador.matricAnt_mudancaCPF = objFolha.matricAnt_mudancaCPF
                        trabalhador.dtAltCPF_mudancaCPF = objFolha.dtAltCPF_mudancaCPF
                        trabalhador.observacao_mudancaCPF = objFolha.observacao_mudancaCPF

                        ' The leave start date and reason are copied as a pair, without checking
                        ' that both are filled.
                        trabalhador.dtIniAfast_afastamento = objFolha.dtIniAfast_afastamento
                        trabalhador.codMotAfast_afastamento = objFolha.codMotAfast_afastamento

                        ' The dismissal date is only copied; nothing in this method leaves
                        ' dismissed workers out of the result.
                        trabalhador.dtDeslig = objFolha.dtDeslig

                        ' dtIniCessao is the last field set before the record joins the list.
                        trabalhador.dtIniCessao = objFolha.dtIniCessao

                        ' The record is added only after every field is set. If an exception
                        ' occurs first, the Catch throws away the whole list, so a partly filled
                        ' record is never returned.
                        listaretorno.Add(trabalhador)

                    Next

                Else


                    ' Each payroll row is looked up by CPF in listadbESO. eSocial rows whose CPF
                    ' is absent from payroll are never visited, and this branch builds nothing for
                    ' them.
                    For Each objFolha In listadbFolha

                        ' Como tem registros, as alterações são de Alteração ou Exclusão 
                        ' Procura o trabalhador pelo CPF

                        Dim nrCpfExisteInclusao = listadbESO.
                                Where(Function(c) c.Cpf = objFolha.Cpf).
                                Count
                        ' The count is only tested against zero. Each payroll row scans the whole
                        ' eSocial list, so the cost grows with payroll size times eSocial size.
                        If nrCpfExisteInclusao = 0 Then ' se o CPF não está no e-Social

                            ' The record built here matches the empty-history branch field for
                            ' field. The eSocial rows of other workers have no effect on its
                            ' content.
                            Dim trabalhador As New S2200Mapping
                            trabalhador.IDTrabalhador = objFolha.IDTrabalhador
                            ' A CPF not yet in eSocial is treated exactly as in the empty-history
                            ' branch above, as a first submission with no receipt.
                            trabalhador.IDOperacao = OperacaoEvento.INCLUSAO 'Novo CPF considera a operação como Inclusão
                            ' The header values are read from the class again for this row,
                            ' exactly as for a first submission.
                            trabalhador.versaoEsocial = VersaoEsocial
                            trabalhador.Usuario = UsuarioBanco
                            trabalhador.Maquina = System.Environment.MachineName
                            ' A CPF with no eSocial row has no receipt to rectify, so it goes out
                            ' as an original.
                            trabalhador.indRetif = 1
                            trabalhador.nrRecibo = Nothing
                            trabalhador.tpAmb = TipoAmbiente
                            trabalhador.procEmi = 1
                            trabalhador.verProc = VersaoAplicativoEsocial
                            trabalhador.tpInsc = 1
                            ' The employer root is the same 8-character cut of CNPJEmpregador as
                            ' in the other builders.
                            trabalhador.nrInsc = Mid(CNPJEmpregador, 1, 8)
                            ' The CPF stored here is the one just found to have no match in
                            ' listadbESO.
                            trabalhador.Cpf = objFolha.Cpf
                            trabalhador.nmTrab = objFolha.nmTrab
                            trabalhador.sexo = objFolha.sexo
                            trabalhador.racaCor = objFolha.racaCor
                            trabalhador.estCiv = objFolha.estCiv
                            trabalhador.grauInstr = objFolha.grauInstr
                            trabalhador.nmSoc = objFolha.nmSoc
                            trabalhador.dtNascto_Trab = objFolha.dtNascto_Trab
                            trabalhador.paisNac_Trab = objFolha.paisNac_Trab
                            trabalhador.paisNascto_Trab = objFolha.paisNascto_Trab
                            trabalhador.tpLograd_brasil = objFolha.tpLograd_brasil
                            trabalhador.dscLograd_brasil = objFolha.dscLograd_brasil
                            trabalhador.nrLograd_brasil = objFolha.nrLograd_brasil
                            trabalhador.complemento_brasil = objFolha.complemento_brasil
                            trabalhador.bairro_brasil = objFolha.bairro_brasil
                            trabalhador.cep_brasil = objFolha.cep_brasil
                            trabalhador.codMunic_brasil = objFolha.codMunic_brasil
                            trabalhador.uf_brasil = objFolha.uf_brasil

                            ' The disability group is copied unchanged, as in the empty-history
                            ' branch.
                            trabalhador.defFisica = objFolha.defFisica
                            trabalhador.defVisual = objFolha.defVisual
                            trabalhador.defAuditiva = objFolha.defAuditiva
                            trabalhador.defMental = objFolha.defMental
                            trabalhador.defIntelectual = objFolha.defIntelectual
                            trabalhador.reabReadap = objFolha.reabReadap
                            trabalhador.infoCota = objFolha.infoCota

                            trabalhador.observacao = objFolha.observacao

                            ' TABELA FILHA: Dependente

                            Dim listaDependente As New List(Of S2200Dependente)

                            ' A payroll row whose listaDependente is Nothing throws here. The
                            ' whole call then returns Nothing, and the records already built for
                            ' earlier rows are lost with it.
                            For Each Dependente In objFolha.listaDependente

                                Dim dep As New S2200Dependente

                                dep.IDTrabalhador = Dependente.IDTrabalhador
                                dep.IDDependente = Dependente.IDDependente
                                dep.tpDep = Dependente.tpDep
                                dep.nmDep = Dependente.nmDep
                                dep.dtNascto = Dependente.dtNascto
                                dep.cpfDep = Dependente.cpfDep

                                ' As in the other builders, the dependent's sex survives only when
                                ' the worker's tpRegPrev is 2.
                                If objFolha.tpRegPrev <> 2 Then
                                    dep.sexoDep = Nothing
                                Else
                                    dep.sexoDep = Dependente.sexoDep

                                End If

                                dep.depIRRF = Dependente.depIRRF
                                dep.depSF = Dependente.depSF
                                dep.incTrab = Dependente.incTrab

                                listaDependente.Add(dep)

                            Next

                            ' A worker with no dependents gets an empty list, never Nothing.
                            trabalhador.listaDependente = listaDependente

                            trabalhador.fonePrinc = objFolha.fonePrinc
                            trabalhador.emailPrinc = objFolha.emailPrinc
                            trabalhador.matricula = objFolha.matricula
                            ' This copy must stay before the regime test below, which reads
                            ' trabalhador.tpRegTrab rather than objFolha.
                            trabalhador.tpRegTrab = objFolha.tpRegTrab
                            trabalhador.tpRegPrev = objFolha.tpRegPrev
                            trabalhador.cadIni = objFolha.cadIni

                            ' Only tpRegTrab 1 takes the CLT path. Every other value, not just 2,
                            ' takes the statutory path.
                            If trabalhador.tpRegTrab = 1 Then

                                'TABELA GRUPO CLT
                                trabalhador.dtAdm = objFolha.dtAdm
                                trabalhador.tpAdmissao = objFolha.tpAdmissao
                                trabalhador.indAdmissao = objFolha.indAdmissao
                                trabalhador.nrProcTrab = objFolha.nrProcTrab
                                trabalhador.tpRegJor = objFolha.tpRegJor
                                trabalhador.natAtividade = objFolha.natAtividade
                                trabalhador.dtBase = objFolha.dtBase

                                trabalhador.cnpjSindCategProf = objFolha.cnpjSindCategProf
                                trabalhador.dtOpcFGTS = objFolha.dtOpcFGTS
                                trabalhador.hipLeg = objFolha.hipLeg
                                trabalhador.justContr = objFolha.justContr
                                trabalhador.tpInsc_ideEstabVinc = objFolha.tpInsc_ideEstabVinc
                                trabalhador.nrInsc_ideEstabVinc = objFolha.nrInsc_ideEstabVinc

                                ' Substitutes are filtered to this worker's IDTrabalhador just as
                                ' for first submissions. A Nothing list leaves the property
                                ' unassigned.
                                If Not IsNothing(objFolha.listaIdeTrabSubstituido) Then

                                    Dim listaideTrabSubstituido As New List(Of S2200IdeTrabSubstituido)

                                    For Each trabSubstituido In objFolha.listaIdeTrabSubstituido
                                        If trabSubstituido.IDTrabalhador = objFolha.IDTrabalhador Then

                                            Dim ideTrabSubstituido As New S2200IdeTrabSubstituido

                                            ideTrabSubstituido.IDTrabalhador = trabSubstituido.IDTrabalhador
                                            ideTrabSubstituido.cpfTrabSubst = trabSubstituido.cpfTrabSubst

                                            listaideTrabSubstituido.Add(ideTrabSubstituido)
                                        End If

                                    Next

                                    ' The list is assigned even when the filter kept nothing,
                                    ' giving an empty list.
                                    trabalhador.listaIdeTrabSubstituido = listaideTrabSubstituido
                                End If

                                trabalhador.tpInsc_aprend = objFolha.tpInsc_aprend
                                trabalhador.nrInsc_aprend = objFolha.nrInsc_aprend

                            Else
                                ' tpProv is copied only on statutory rows. The tests below read
                                ' objFolha.tpProv in any case.
                                trabalhador.tpProv = objFolha.tpProv
                                trabalhador.dtExercicio = objFolha.dtExercicio

                                ' Plan fields are copied only under tpRegPrev 2 and are explicitly
                                ' cleared otherwise.
                                If objFolha.tpRegPrev = 2 Then
                                    'De servidor Efetivo

                                    trabalhador.tpPlanRP = objFolha.tpPlanRP
                                    trabalhador.indTetoRGPS = objFolha.indTetoRGPS
                                    trabalhador.indAbonoPerm = objFolha.indAbonoPerm
                                Else
                                    trabalhador.tpPlanRP = Nothing
                                    trabalhador.indTetoRGPS = Nothing
                                    trabalhador.indAbonoPerm = Nothing

                                End If
                                ' This test reads the value assigned just above. A tpRegPrev other
                                ' than 2 therefore always clears dtIniAbono.
                                If trabalhador.indAbonoPerm = "S" Then

                                    trabalhador.dtIniAbono = objFolha.dtIniAbono
                                Else
                                    trabalhador.dtIniAbono = Nothing
                                End If

                            End If

                            ' The cargo pair is dropped only when tpRegTrab is 2 and tpProv is 2
                            ' together.
                            If (objFolha.tpRegTrab = 2 And objFolha.tpProv = 2) Then
                                '@NmCargo Varchar(50)=Null,--N  
                                '@CodCBO Varchar(6)=Null,--N  
                                trabalhador.nmCargo = Nothing
                                trabalhador.CBOCargo = Nothing
                            Else
                                trabalhador.nmCargo = objFolha.nmCargo
                                trabalhador.CBOCargo = objFolha.CBOCargo
                            End If

                            ' Example: a statutory row with tpProv 8 gets dtIngrCargo Nothing even
                            ' when CBOCargo is filled.
                            If (trabalhador.CBOCargo = Nothing Or objFolha.tpRegTrab = 1) Or
                               (objFolha.tpProv = 5 Or objFolha.tpProv = 8 Or objFolha.tpProv = 10) Then
                                trabalhador.dtIngrCargo = Nothing
                            Else
                                'dtIngrCargo 

                                If (ExtendedMethods.IntegerToString(objFolha.tpRegTrab) <> "1" Or
                             String.IsNullOrEmpty(objFolha.CBOCargo) And
                              (objFolha.cadIni = "N" And
                              ExtendedMethods.IntegerToString(objFolha.tpProv) = "5")) Then

                                    ' As in the empty-history branch, a failed nested test leaves
                                    ' dtIngrCargo unassigned instead of clearing it.
                                    If (ExtendedMethods.IntegerToString(objFolha.tpProv) <> "8" And
                                ExtendedMethods.IntegerToString(objFolha.tpProv) <> "10") Then

                                        trabalhador.dtIngrCargo = objFolha.dtIngrCargo

                                    End If
                                End If
                            End If

                            ' nmFuncao and CBOFuncao are copied whatever the regime.
                            trabalhador.nmFuncao = objFolha.nmFuncao
                            trabalhador.CBOFuncao = objFolha.CBOFuncao

                            trabalhador.acumCargo = objFolha.acumCargo
                            trabalhador.codCateg = objFolha.codCateg

                            ' The salary fields are set only for CLT rows.
                            If objFolha.tpRegTrab = 1 Then
                                '@vrSalFx numeric(14,2)=Null,--N  
                                '@undSalFixo int=Null,--N  
                                '@dscSalVar varchar(999)=Null,--N  
                                trabalhador.vrSalFx = objFolha.vrSalFx
                                trabalhador.undSalFixo = objFolha.undSalFixo
                                trabalhador.dscSalVar = objFolha.dscSalVar
                            End If

                            ' The contract fields follow the same tpContr rules as for first
                            ' submissions.
                            If objFolha.tpRegTrab = 1 Then
                                '@tpContr int=Null,--N  
                                '@dtTerm datetime=Null,--N  
                                '@clauAssec int=Null,--N  
                                '@objDet varchar(999)=Null,--N  
                                trabalhador.tpContr = objFolha.tpContr
                                ' An indefinite contract sends no end date and no clause, even if
                                ' payroll holds them.
                                If objFolha.tpContr = 1 Then 'Contrato por prazo indeterminado 
                                    trabalhador.dtTerm = Nothing
                                    trabalhador.clauAssec = Nothing
                                Else
                                    trabalhador.dtTerm = objFolha.dtTerm
                                    trabalhador.clauAssec = objFolha.clauAssec
                                End If

                                ' objDet is copied only for tpContr 3.
                                If objFolha.tpContr = 3 Then ' Contrato de trabalho por prazo determinado – Obra Certa 

                                    trabalhador.objDet = objFolha.objDet
                                End If

                            End If

                            ' The workplace and domicile fields are copied for every regime.
                            trabalhador.tpInsc_localTrabGeral = objFolha.tpInsc_localTrabGeral
                            trabalhador.nrInsc_localTrabGeral = objFolha.nrInsc_localTrabGeral
                            trabalhador.descComp = objFolha.descComp
                            trabalhador.tpLograd_LocalTempDom = objFolha.tpLograd_LocalTempDom
                            trabalhador.dscLograd_LocalTempDom = objFolha.dscLograd_LocalTempDom
                            trabalhador.nrLograd_LocalTempDom = objFolha.nrLograd_LocalTempDom
                            trabalhador.complemento_LocalTempDom = objFolha.complemento_LocalTempDom
                            trabalhador.bairro_LocalTempDom = objFolha.bairro_LocalTempDom
                            trabalhador.cep_LocalTempDom = objFolha.cep_LocalTempDom
                            trabalhador.codMunic_LocalTempDom = objFolha.codMunic_LocalTempDom
                            trabalhador.uf_LocalTempDom = objFolha.uf_LocalTempDom
                            trabalhador.qtdHrsSem = objFolha.qtdHrsSem
                            trabalhador.tpJornada = objFolha.tpJornada
                            trabalhador.tmpParc = objFolha.tmpParc
                            trabalhador.horNoturno = objFolha.horNoturno
                            trabalhador.dscJorn = objFolha.dscJorn

                            ' The observation and training lists come straight from payroll,
                            ' without a per-worker filter.
                            trabalhador.listaObservacoes = objFolha.listaObservacoes
                            trabalhador.listaTreiCap = objFolha.listaTreiCap

                            trabalhador.tpInsc_sucessaoVinc = objFolha.tpInsc_sucessaoVinc
                            trabalhador.nrInsc_sucessaoVinc = objFolha.nrInsc_sucessaoVinc

                            'inclusão 
                            If (objFolha.cadIni = "N") Then
                                ' The previous registration is copied only when objFolha.cadIni is
                                ' exactly "N".
                                trabalhador.matricAnt_sucessaoVinc = objFolha.matricAnt_sucessaoVinc
                            End If

                            trabalhador.dtTransf_sucessaoVinc = objFolha.dtTransf_sucessaoVinc
                            trabalhador.observacao_sucessaoVinc = objFolha.observacao_sucessaoVinc

                            trabalhador.cpfSubstituido_TransfDom = objFolha.cpfSubstituido_TransfDom
                            trabalhador.matricAnt_TransfDom = objFolha.matricAnt_TransfDom
                            trabalhador.dtTransf_TransfDom = objFolha.dtTransf_TransfDom

                            trabalhador.cpfAnt_mudancaCPF = objFolha.cpfAnt_mudancaCPF
                            trabalhador.matricAnt_mudancaCPF = objFolha.matricAnt_mudancaCPF
                            trabalhador.dtAltCPF_mudancaCPF = objFolha.dtAltCPF_mudancaCPF
                            trabalhador.observacao_mudancaCPF = objFolha.observacao_mudancaCPF

                            trabalhador.dtIniAfast_afastamento = objFolha.dtIniAfast_afastamento
                            trabalhador.codMotAfast_afastamento = objFolha.codMotAfast_afastamento

                            ' A dismissed worker whose CPF is missing from eSocial still receives
                            ' a first submission, carrying its dtDeslig.
                            trabalhador.dtDeslig = objFolha.dtDeslig

                            trabalhador.dtIniCessao = objFolha.dtIniCessao

                            ' The record takes its place in payroll order among the records of
                            ' this loop.
                            listaretorno.Add(trabalhador)

                        Else

                            ' The count check above guarantees at least one match, so this is
                            ' never Nothing. Of several eSocial rows with the same CPF the most
                            ' recent one by dataHora is used, as in mostraGridS2200.
                            Dim trabalhador As S2200Mapping =
                                    listadbESO.
                                    Where(Function(c) c.Cpf = objFolha.Cpf).
                                    OrderByDescending(Function(c) c.dataHora).FirstOrDefault

                            ' Only a CPF whose eSocial record came back rejected (idTipoRetorno 2)
                            ' or is flagged as excluded is sent again. A CPF already in eSocial
                            ' with any other status produces no record here, so payroll changes to
                            ' those workers never reach the return list from this branch.
                            If (trabalhador.idTipoRetorno = TipoRetorno.REJEITADOS Or trabalhador.excluido = True) Then ' Foi excluído , marcado como masterBLOCK,  no banco 

                                ' excluir is a fresh record. The eSocial row chosen above decides
                                ' only indRetif and nrRecibo, and when several rows share the
                                ' newest dataHora, the stable ordering keeps the one listed first
                                ' in listadbESO.
                                Dim excluir As New S2200Mapping

                                ' A resubmission reuses the old receipt when there is one. With
                                ' numeroRecibo set, it goes out as a rectification (indRetif 2) of
                                ' that receipt. Without it, it goes out as a fresh original
                                ' (indRetif 1, no nrRecibo).
                                If IsNothing(trabalhador.numeroRecibo) Then
                                    ' Example: a rejected row with numeroRecibo Nothing is resent
                                    ' as an original, with indRetif 1 and no receipt.
                                    excluir.indRetif = 1
                                    excluir.nrRecibo = Nothing

                                Else
                                    ' Example: an excluded row that holds receipt R goes out with
                                    ' indRetif 2 and nrRecibo R.
                                    excluir.indRetif = 2
                                    excluir.nrRecibo = trabalhador.numeroRecibo

                                End If


                                ' The header is rebuilt from the class members rather than copied
                                ' from the eSocial row, so the current environment and versions
                                ' apply to the resubmission.
                                excluir.tpAmb = TipoAmbiente
                                excluir.procEmi = 1
                                excluir.versaoEsocial = VersaoEsocial
                                excluir.verProc = VersaoAplicativoEsocial
                                ' IDTrabalhador comes from payroll, not from the eSocial row found
                                ' by CPF. If the two rows hold different IDs, the payroll ID is
                                ' the one sent.
                                excluir.IDTrabalhador = objFolha.IDTrabalhador
                                ' IDOperacao stays 1, as in a first submission. Only indRetif and
                                ' nrRecibo tell this record apart as a rectification.
                                excluir.IDOperacao = OperacaoEvento.INCLUSAO
                                ' Usuario and Maquina are those of the current run, not of the
                                ' earlier submission.
                                excluir.Usuario = UsuarioBanco
                                excluir.Maquina = System.Environment.MachineName

                                excluir.tpInsc = 1
                                ' The employer root is cut the same way as in the other builders.
                                excluir.nrInsc = Mid(CNPJEmpregador, 1, 8)

                                ' From here on every worker field comes from objFolha. The eSocial
                                ' row is not used as a source of worker data.
                                excluir.Cpf = objFolha.Cpf
                                excluir.nmTrab = objFolha.nmTrab
                                excluir.sexo = objFolha.sexo
                                excluir.racaCor = objFolha.racaCor
                                excluir.estCiv = objFolha.estCiv
                                excluir.grauInstr = objFolha.grauInstr
                                excluir.nmSoc = objFolha.nmSoc
                                excluir.dtNascto_Trab = objFolha.dtNascto_Trab
                                excluir.paisNac_Trab = objFolha.paisNac_Trab
                                excluir.paisNascto_Trab = objFolha.paisNascto_Trab
                                excluir.tpLograd_brasil = objFolha.tpLograd_brasil
                                excluir.dscLograd_brasil = objFolha.dscLograd_brasil
                                excluir.nrLograd_brasil = objFolha.nrLograd_brasil
                                excluir.complemento_brasil = objFolha.complemento_brasil
                                excluir.bairro_brasil = objFolha.bairro_brasil
                                excluir.cep_brasil = objFolha.cep_brasil
                                excluir.codMunic_brasil = objFolha.codMunic_brasil
                                excluir.uf_brasil = objFolha.uf_brasil

                                ' The disability group is copied from payroll, not from the
                                ' rejected or excluded record.
                                excluir.defFisica = objFolha.defFisica
                                excluir.defVisual = objFolha.defVisual
                                excluir.defAuditiva = objFolha.defAuditiva
                                excluir.defMental = objFolha.defMental
                                excluir.defIntelectual = objFolha.defIntelectual
                                excluir.reabReadap = objFolha.reabReadap
                                excluir.infoCota = objFolha.infoCota

                                excluir.observacao = objFolha.observacao

                                ' TABELA FILHA: Dependente

                                Dim listaDependente As New List(Of S2200Dependente)

                                ' A Nothing dependent list in payroll throws here and aborts the
                                ' whole call, as in the other builders.
                                For Each Dependente In objFolha.listaDependente

                                    Dim dep As New S2200Dependente

                                    dep.IDTrabalhador = Dependente.IDTrabalhador
                                    dep.IDDependente = Dependente.IDDependente
                                    dep.tpDep = Dependente.tpDep
                                    dep.nmDep = Dependente.nmDep
                                    dep.dtNascto = Dependente.dtNascto
                                    dep.cpfDep = Dependente.cpfDep

                                    ' The dependent's sex is kept only under tpRegPrev 2, the same
                                    ' rule as for first submissions.
                                    If objFolha.tpRegPrev <> 2 Then
                                        dep.sexoDep = Nothing
                                    Else
                                        dep.sexoDep = Dependente.sexoDep

                                    End If

                                    dep.depIRRF = Dependente.depIRRF
                                    dep.depSF = Dependente.depSF
                                    dep.incTrab = Dependente.incTrab

                                    listaDependente.Add(dep)

                                Next

                                ' Dependents are rebuilt from payroll, so the resubmission
                                ' reflects payroll's current dependents rather than those of the
                                ' earlier record.
                                excluir.listaDependente = listaDependente

                                excluir.fonePrinc = objFolha.fonePrinc
                                excluir.emailPrinc = objFolha.emailPrinc

                                excluir.matricula = objFolha.matricula
                                ' This copy must come before the test on excluir.tpRegTrab that
                                ' follows.
                                excluir.tpRegTrab = objFolha.tpRegTrab
                                excluir.tpRegPrev = objFolha.tpRegPrev
                                excluir.cadIni = objFolha.cadIni

                                ' Only tpRegTrab 1 takes the CLT path; any other value takes the
                                ' statutory path.
                                If excluir.tpRegTrab = 1 Then

                                    'TABELA GRUPO CLT
                                    excluir.dtAdm = objFolha.dtAdm
                                    excluir.tpAdmissao = objFolha.tpAdmissao
                                    excluir.indAdmissao = objFolha.indAdmissao
                                    excluir.nrProcTrab = objFolha.nrProcTrab
                                    excluir.tpRegJor = objFolha.tpRegJor
                                    excluir.natAtividade = objFolha.natAtividade
                                    excluir.dtBase = objFolha.dtBase

                                    excluir.cnpjSindCategProf = objFolha.cnpjSindCategProf
                                    excluir.dtOpcFGTS = objFolha.dtOpcFGTS
                                    excluir.hipLeg = objFolha.hipLeg
                                    excluir.justContr = objFolha.justContr
                                    excluir.tpInsc_ideEstabVinc = objFolha.tpInsc_ideEstabVinc
                                    excluir.nrInsc_ideEstabVinc = objFolha.nrInsc_ideEstabVinc

                                    ' The substitute filter and the Nothing handling are the same
                                    ' as in the other builders.
                                    If Not IsNothing(objFolha.listaIdeTrabSubstituido) Then

                                        Dim listaideTrabSubstituido As New List(Of S2200IdeTrabSubstituido)

                                        For Each trabSubstituido In objFolha.listaIdeTrabSubstituido
                                            If trabSubstituido.IDTrabalhador = objFolha.IDTrabalhador Then

                                                Dim ideTrabSubstituido As New S2200IdeTrabSubstituido

                                                ideTrabSubstituido.IDTrabalhador = trabSubstituido.IDTrabalhador
                                                ideTrabSubstituido.cpfTrabSubst = trabSubstituido.cpfTrabSubst

                                                listaideTrabSubstituido.Add(ideTrabSubstituido)
                                            End If

                                        Next

                                        ' A list with no matching entries becomes an empty list
                                        ' here.
                                        excluir.listaIdeTrabSubstituido = listaideTrabSubstituido
                                    End If

                                    excluir.tpInsc_aprend = objFolha.tpInsc_aprend
                                    excluir.nrInsc_aprend = objFolha.nrInsc_aprend

                                Else
                                    ' tpProv is copied only on statutory rows, while later tests
                                    ' read objFolha.tpProv.
                                    excluir.tpProv = objFolha.tpProv
                                    excluir.dtExercicio = objFolha.dtExercicio

                                    ' Plan fields are sent only under tpRegPrev 2.
                                    If objFolha.tpRegPrev = 2 Then
                                        'De servidor Efetivo

                                        excluir.tpPlanRP = objFolha.tpPlanRP
                                        excluir.indTetoRGPS = objFolha.indTetoRGPS
                                        excluir.indAbonoPerm = objFolha.indAbonoPerm
                                    Else
                                        excluir.tpPlanRP = Nothing
                                        excluir.indTetoRGPS = Nothing
                                        excluir.indAbonoPerm = Nothing

                                    End If
                                    ' This reads excluir.indAbonoPerm as just assigned, so
                                    ' dtIniAbono is cleared for every tpRegPrev other than 2.
                                    If excluir.indAbonoPerm = "S" Then

                                        excluir.dtIniAbono = objFolha.dtIniAbono
                                    Else
                                        excluir.dtIniAbono = Nothing
                                    End If

                                End If

                                ' The cargo pair is cleared only for tpRegTrab 2 with tpProv 2.
                                If (objFolha.tpRegTrab = 2 And objFolha.tpProv = 2) Then
                                    '@NmCargo Varchar(50)=Null,--N  
                                    '@CodCBO Varchar(6)=Null,--N  
                                    excluir.nmCargo = Nothing
                                    excluir.CBOCargo = Nothing
                                Else
                                    excluir.nmCargo = objFolha.nmCargo
                                    excluir.CBOCargo = objFolha.CBOCargo
                                End If

                                ' CLT rows, tpProv 5, 8 or 10, and an empty or missing CBOCargo
                                ' all clear dtIngrCargo.
                                If (excluir.CBOCargo = Nothing Or objFolha.tpRegTrab = 1) Or
                                   (objFolha.tpProv = 5 Or objFolha.tpProv = 8 Or objFolha.tpProv = 10) Then
                                    excluir.dtIngrCargo = Nothing
                                Else
                                    'dtIngrCargo 

                                    If (ExtendedMethods.IntegerToString(objFolha.tpRegTrab) <> "1" Or
                             String.IsNullOrEmpty(objFolha.CBOCargo) And
                              (objFolha.cadIni = "N" And
                              ExtendedMethods.IntegerToString(objFolha.tpProv) = "5")) Then

                                        ' A failed nested test leaves dtIngrCargo unassigned.
                                        If (ExtendedMethods.IntegerToString(objFolha.tpProv) <> "8" And
                                ExtendedMethods.IntegerToString(objFolha.tpProv) <> "10") Then

                                            excluir.dtIngrCargo = objFolha.dtIngrCargo

                                        End If
                                    End If
                                End If

                                ' nmFuncao and CBOFuncao are copied for every regime.
                                excluir.nmFuncao = objFolha.nmFuncao
                                excluir.CBOFuncao = objFolha.CBOFuncao

                                excluir.acumCargo = objFolha.acumCargo
                                excluir.codCateg = objFolha.codCateg

                                ' The salary fields are set for CLT rows only.
                                If objFolha.tpRegTrab = 1 Then
                                    '@vrSalFx numeric(14,2)=Null,--N  
                                    '@undSalFixo int=Null,--N  
                                    '@dscSalVar varchar(999)=Null,--N  
                                    excluir.vrSalFx = objFolha.vrSalFx
                                    excluir.undSalFixo = objFolha.undSalFixo
                                    excluir.dscSalVar = objFolha.dscSalVar
                                End If

                                ' The contract fields are set for CLT rows only.
                                If objFolha.tpRegTrab = 1 Then
                                    '@tpContr int=Null,--N  
                                    '@dtTerm datetime=Null,--N  
                                    '@clauAssec int=Null,--N  
                                    '@objDet varchar(999)=Null,--N  
                                    excluir.tpContr = objFolha.tpContr
                                    ' tpContr 1 clears the end date and the clause.
                                    If objFolha.tpContr = 1 Then 'Contrato por prazo indeterminado 
                                        excluir.dtTerm = Nothing
                                        excluir.clauAssec = Nothing
                                    Else
                                        excluir.dtTerm = objFolha.dtTerm
                                        excluir.clauAssec = objFolha.clauAssec
                                    End If

                                    ' objDet goes out only for tpContr 3.
                                    If objFolha.tpContr = 3 Then ' Contrato de trabalho por prazo determinado – Obra Certa 

                                        excluir.objDet = objFolha.objDet
                                    End If

                                End If

                                ' The workplace and domicile groups are copied unconditionally.
                                excluir.tpInsc_localTrabGeral = objFolha.tpInsc_localTrabGeral
                                excluir.nrInsc_localTrabGeral = objFolha.nrInsc_localTrabGeral
                                excluir.descComp = objFolha.descComp
                                excluir.tpLograd_LocalTempDom = objFolha.tpLograd_LocalTempDom
                                excluir.dscLograd_LocalTempDom = objFolha.dscLograd_LocalTempDom
                                excluir.nrLograd_LocalTempDom = objFolha.nrLograd_LocalTempDom
                                excluir.complemento_LocalTempDom = objFolha.complemento_LocalTempDom
                                excluir.bairro_LocalTempDom = objFolha.bairro_LocalTempDom
                                excluir.cep_LocalTempDom = objFolha.cep_LocalTempDom
                                excluir.codMunic_LocalTempDom = objFolha.codMunic_LocalTempDom
                                excluir.uf_LocalTempDom = objFolha.uf_LocalTempDom

                                excluir.qtdHrsSem = objFolha.qtdHrsSem
                                excluir.tpJornada = objFolha.tpJornada
                                excluir.tmpParc = objFolha.tmpParc
                                excluir.horNoturno = objFolha.horNoturno
                                excluir.dscJorn = objFolha.dscJorn

                                ' The lists are assigned from payroll as they are.
                                excluir.listaObservacoes = objFolha.listaObservacoes
                                excluir.listaTreiCap = objFolha.listaTreiCap

                                ' The succession employer fields are copied whatever cadIni holds.
                                excluir.tpInsc_sucessaoVinc = objFolha.tpInsc_sucessaoVinc
                                excluir.nrInsc_sucessaoVinc = objFolha.nrInsc_sucessaoVinc

                                'inclusão 
                                If (objFolha.cadIni = "N") Then
                                    ' The previous registration is copied only when cadIni is "N".
                                    excluir.matricAnt_sucessaoVinc = objFolha.matricAnt_sucessaoVinc
                                End If

                                excluir.dtTransf_sucessaoVinc = objFolha.dtTransf_sucessaoVinc
                                excluir.observacao_sucessaoVinc = objFolha.observacao_sucessaoVinc

                                excluir.cpfSubstituido_TransfDom = objFolha.cpfSubstituido_TransfDom
                                excluir.matricAnt_TransfDom = objFolha.matricAnt_TransfDom
                                excluir.dtTransf_TransfDom = objFolha.dtTransf_TransfDom

                                excluir.cpfAnt_mudancaCPF = objFolha.cpfAnt_mudancaCPF
                                excluir.matricAnt_mudancaCPF = objFolha.matricAnt_mudancaCPF
                                excluir.dtAltCPF_mudancaCPF = objFolha.dtAltCPF_mudancaCPF
                                excluir.observacao_mudancaCPF = objFolha.observacao_mudancaCPF

                                excluir.dtIniAfast_afastamento = objFolha.dtIniAfast_afastamento
                                excluir.codMotAfast_afastamento = objFolha.codMotAfast_afastamento

                                ' The dismissal date is copied. A rejected or excluded dismissed
                                ' worker is still resent.
                                excluir.dtDeslig = objFolha.dtDeslig

                                excluir.dtIniCessao = objFolha.dtIniCessao

                                ' The record is added only when the status test passes. A CPF
                                ' already in eSocial with another status leaves nothing in the
                                ' result.
                                listaretorno.Add(excluir)

                            End If

                        End If

                    Next

                End If

            Else

                ' Each selected receipt is handled independently. Two entries for the same receipt
                ' produce two identical rectifications, since nothing here removes repeats.
                For Each enviado In listaNumeroRecibo

                    ' This is one lookup per selected receipt. The record returned supplies both
                    ' the worker ID to match against payroll and the receipt number to correct.
                    Dim trabalhadorESocial = New S2200Business().GetIdesocial(enviado.IdESocial)

                    ' Matching here is by IDTrabalhador, not by CPF as in the comparison mode. No
                    ' match gives Nothing and the message below. More than one match makes
                    ' SingleOrDefault throw, and the whole call returns Nothing.
                    Dim funcionario As S2200Mapping =
                        listadbFolha.
                        Where(Function(cc) cc.IDTrabalhador = trabalhadorESocial.IDTrabalhador).
                        SingleOrDefault

                    ' A worker missing from payroll is reported and skipped, and the remaining
                    ' receipts are still processed. The result can therefore hold fewer records
                    ' than listaNumeroRecibo.
                    If Not IsNothing(funcionario) Then

                        ' This record is built only after the payroll match succeeded, so every
                        ' field below has a payroll source.
                        Dim trabalhador2 As New S2200Mapping

                        ' Every record in this mode is a rectification of the selected receipt,
                        ' whatever its current status in eSocial.
                        trabalhador2.indRetif = 2
                        ' The version values come from the class members, not from the record that
                        ' is being rectified.
                        trabalhador2.versaoEsocial = VersaoEsocial
                        ' The receipt comes from the eSocial record found by IdESocial, not from
                        ' the selected grid row itself.
                        trabalhador2.nrRecibo = trabalhadorESocial.numeroRecibo
                        ' The environment is the current TipoAmbiente, whatever environment the
                        ' original receipt was issued under.
                        trabalhador2.tpAmb = TipoAmbiente
                        trabalhador2.procEmi = 1
                        trabalhador2.verProc = VersaoAplicativoEsocial
                        ' By the filter above this equals trabalhadorESocial.IDTrabalhador, but it
                        ' is read from the payroll row.
                        trabalhador2.IDTrabalhador = funcionario.IDTrabalhador
                        ' IDOperacao is the same value used for first submissions; indRetif 2 and
                        ' nrRecibo carry the correction.
                        trabalhador2.IDOperacao = OperacaoEvento.INCLUSAO
                        trabalhador2.Usuario = UsuarioBanco
                        ' MachineName is read for each receipt, as in the other builders.
                        trabalhador2.Maquina = System.Environment.MachineName

                        trabalhador2.tpInsc = 1
                        ' The employer root is taken the same way as everywhere else in this
                        ' method.
                        trabalhador2.nrInsc = Mid(CNPJEmpregador, 1, 8)

                        ' Cpf comes from payroll. If payroll's CPF differs from the one stored
                        ' with the receipt, the rectification carries payroll's value.
                        trabalhador2.Cpf = funcionario.Cpf
                        trabalhador2.nmTrab = funcionario.nmTrab
                        trabalhador2.sexo = funcionario.sexo
                        trabalhador2.racaCor = funcionario.racaCor
                        trabalhador2.estCiv = funcionario.estCiv
                        trabalhador2.grauInstr = funcionario.grauInstr
                        trabalhador2.nmSoc = funcionario.nmSoc
                        trabalhador2.dtNascto_Trab = funcionario.dtNascto_Trab
                        trabalhador2.paisNac_Trab = funcionario.paisNac_Trab
                        trabalhador2.paisNascto_Trab = funcionario.paisNascto_Trab
                        trabalhador2.tpLograd_brasil = funcionario.tpLograd_brasil
                        trabalhador2.dscLograd_brasil = funcionario.dscLograd_brasil
                        trabalhador2.nrLograd_brasil = funcionario.nrLograd_brasil
                        trabalhador2.complemento_brasil = funcionario.complemento_brasil
                        trabalhador2.bairro_brasil = funcionario.bairro_brasil
                        trabalhador2.cep_brasil = funcionario.cep_brasil
                        trabalhador2.codMunic_brasil = funcionario.codMunic_brasil
                        trabalhador2.uf_brasil = funcionario.uf_brasil

                        ' The disability group reflects payroll now, not the rectified record.
                        trabalhador2.defFisica = funcionario.defFisica
                        trabalhador2.defVisual = funcionario.defVisual
                        trabalhador2.defAuditiva = funcionario.defAuditiva
                        trabalhador2.defMental = funcionario.defMental
                        trabalhador2.defIntelectual = funcionario.defIntelectual
                        trabalhador2.reabReadap = funcionario.reabReadap
                        trabalhador2.infoCota = funcionario.infoCota

                        trabalhador2.observacao = funcionario.observacao

                        ' TABELA FILHA: Dependente

                        Dim listaDependente As New List(Of S2200Dependente)

                        ' A Nothing dependent list on the payroll row throws here and aborts the
                        ' remaining receipts as well.
                        For Each Dependente In funcionario.listaDependente

                            Dim dep As New S2200Dependente

                            dep.IDTrabalhador = Dependente.IDTrabalhador
                            dep.IDDependente = Dependente.IDDependente
                            dep.tpDep = Dependente.tpDep
                            dep.nmDep = Dependente.nmDep
                            dep.dtNascto = Dependente.dtNascto
                            dep.cpfDep = Dependente.cpfDep

                            ' The dependent's sex is kept only under tpRegPrev 2.
                            If funcionario.tpRegPrev <> 2 Then
                                dep.sexoDep = Nothing
                            Else
                                dep.sexoDep = Dependente.sexoDep

                            End If

                            dep.depIRRF = Dependente.depIRRF
                            dep.depSF = Dependente.depSF
                            dep.incTrab = Dependente.incTrab

                            listaDependente.Add(dep)

                        Next

                        ' Dependents are rebuilt from payroll for the correction.
                        trabalhador2.listaDependente = listaDependente

                        trabalhador2.fonePrinc = funcionario.fonePrinc
                        trabalhador2.emailPrinc = funcionario.emailPrinc

                        trabalhador2.matricula = funcionario.matricula
                        ' tpRegTrab is copied before the test that reads trabalhador2.tpRegTrab.
                        trabalhador2.tpRegTrab = funcionario.tpRegTrab
                        trabalhador2.tpRegPrev = funcionario.tpRegPrev
                        trabalhador2.cadIni = funcionario.cadIni

                        ' tpRegTrab 1 takes the CLT path and every other value the statutory path,
                        ' as in the comparison modes.
                        If trabalhador2.tpRegTrab = 1 Then

                            'TABELA GRUPO CLT
                            trabalhador2.dtAdm = funcionario.dtAdm
                            trabalhador2.tpAdmissao = funcionario.tpAdmissao
                            trabalhador2.indAdmissao = funcionario.indAdmissao
                            trabalhador2.nrProcTrab = funcionario.nrProcTrab
                            trabalhador2.tpRegJor = funcionario.tpRegJor
                            trabalhador2.natAtividade = funcionario.natAtividade
                            trabalhador2.dtBase = funcionario.dtBase

                            trabalhador2.cnpjSindCategProf = funcionario.cnpjSindCategProf
                            trabalhador2.dtOpcFGTS = funcionario.dtOpcFGTS
                            trabalhador2.hipLeg = funcionario.hipLeg
                            trabalhador2.justContr = funcionario.justContr
                            trabalhador2.tpInsc_ideEstabVinc = funcionario.tpInsc_ideEstabVinc
                            trabalhador2.nrInsc_ideEstabVinc = funcionario.nrInsc_ideEstabVinc

                            ' Substitutes are filtered to this worker's IDTrabalhador; a Nothing
                            ' list leaves the property unassigned.
                            If Not IsNothing(funcionario.listaIdeTrabSubstituido) Then

                                Dim listaideTrabSubstituido As New List(Of S2200IdeTrabSubstituido)

                                For Each trabSubstituido In funcionario.listaIdeTrabSubstituido
                                    If trabSubstituido.IDTrabalhador = funcionario.IDTrabalhador Then

                                        Dim ideTrabSubstituido As New S2200IdeTrabSubstituido

                                        ideTrabSubstituido.IDTrabalhador = trabSubstituido.IDTrabalhador
                                        ideTrabSubstituido.cpfTrabSubst = trabSubstituido.cpfTrabSubst

                                        listaideTrabSubstituido.Add(ideTrabSubstituido)
                                    End If

                                Next

                                ' A list with no matches becomes an empty list.
                                trabalhador2.listaIdeTrabSubstituido = listaideTrabSubstituido
                            End If

                            trabalhador2.tpInsc_aprend = funcionario.tpInsc_aprend
                            trabalhador2.nrInsc_aprend = funcionario.nrInsc_aprend

                        Else
                            ' tpProv is copied only on statutory rows; later tests read
                            ' funcionario.tpProv.
                            trabalhador2.tpProv = funcionario.tpProv
                            trabalhador2.dtExercicio = funcionario.dtExercicio

                            ' Plan fields go out only under tpRegPrev 2 and are cleared otherwise.
                            If funcionario.tpRegPrev = 2 Then
                                'De servidor Efetivo

                                trabalhador2.tpPlanRP = funcionario.tpPlanRP
                                trabalhador2.indTetoRGPS = funcionario.indTetoRGPS
                                trabalhador2.indAbonoPerm = funcionario.indAbonoPerm
                            Else
                                trabalhador2.tpPlanRP = Nothing
                                trabalhador2.indTetoRGPS = Nothing
                                trabalhador2.indAbonoPerm = Nothing

                            End If
                            ' This reads trabalhador2.indAbonoPerm as just set, so dtIniAbono is
                            ' cleared whenever tpRegPrev is not 2.
                            If trabalhador2.indAbonoPerm = "S" Then

                                trabalhador2.dtIniAbono = funcionario.dtIniAbono
                            Else
                                trabalhador2.dtIniAbono = Nothing
                            End If

                        End If

                        ' The cargo pair is dropped only for tpRegTrab 2 together with tpProv 2.
                        If (funcionario.tpRegTrab = 2 And funcionario.tpProv = 2) Then
                            '@NmCargo Varchar(50)=Null,--N  
                            '@CodCBO Varchar(6)=Null,--N  
                            trabalhador2.nmCargo = Nothing
                            trabalhador2.CBOCargo = Nothing
                        Else
                            trabalhador2.nmCargo = funcionario.nmCargo
                            trabalhador2.CBOCargo = funcionario.CBOCargo
                        End If

                        ' Example: a CLT row or a statutory row with tpProv 10 sends dtIngrCargo
                        ' Nothing.
                        If (trabalhador2.CBOCargo = Nothing Or funcionario.tpRegTrab = 1) Or
                           (funcionario.tpProv = 5 Or funcionario.tpProv = 8 Or funcionario.tpProv = 10) Then
                            trabalhador2.dtIngrCargo = Nothing
                        Else
                            'dtIngrCargo 

                            If (ExtendedMethods.IntegerToString(funcionario.tpRegTrab) <> "1" Or
                         String.IsNullOrEmpty(funcionario.CBOCargo) And
                          (funcionario.cadIni = "N" And
                          ExtendedMethods.IntegerToString(funcionario.tpProv) = "5")) Then

                                ' If a nested test fails, dtIngrCargo stays unassigned rather than
                                ' cleared.
                                If (ExtendedMethods.IntegerToString(funcionario.tpProv) <> "8" And
                            ExtendedMethods.IntegerToString(funcionario.tpProv) <> "10") Then

                                    trabalhador2.dtIngrCargo = funcionario.dtIngrCargo

                                End If
                            End If
                        End If

                        ' nmFuncao and CBOFuncao are copied whatever the regime.
                        trabalhador2.nmFuncao = funcionario.nmFuncao
                        trabalhador2.CBOFuncao = funcionario.CBOFuncao

                        trabalhador2.acumCargo = funcionario.acumCargo
                        trabalhador2.codCateg = funcionario.codCateg

                        ' The salary fields are copied for CLT rows only.
                        If funcionario.tpRegTrab = 1 Then
                            '@vrSalFx numeric(14,2)=Null,--N  
                            '@undSalFixo int=Null,--N  
                            '@dscSalVar varchar(999)=Null,--N  
                            trabalhador2.vrSalFx = funcionario.vrSalFx
                            trabalhador2.undSalFixo = funcionario.undSalFixo
                            trabalhador2.dscSalVar = funcionario.dscSalVar
                        End If

                        ' The contract fields are copied for CLT rows only.
                        If funcionario.tpRegTrab = 1 Then
                            '@tpContr int=Null,--N  
                            '@dtTerm datetime=Null,--N  
                            '@clauAssec int=Null,--N  
                            '@objDet varchar(999)=Null,--N  
                            trabalhador2.tpContr = funcionario.tpContr
                            ' tpContr 1 clears dtTerm and clauAssec; any other tpContr copies
                            ' them.
                            If funcionario.tpContr = 1 Then 'Contrato por prazo indeterminado 
                                trabalhador2.dtTerm = Nothing
                                trabalhador2.clauAssec = Nothing
                            Else
                                trabalhador2.dtTerm = funcionario.dtTerm
                                trabalhador2.clauAssec = funcionario.clauAssec
                            End If

                            ' objDet goes out only for tpContr 3.
                            If funcionario.tpContr = 3 Then ' Contrato de trabalho por prazo determinado – Obra Certa 

                                trabalhador2.objDet = funcionario.objDet
                            End If

                        End If

                        ' The workplace and domicile fields are copied unconditionally.
                        trabalhador2.tpInsc_localTrabGeral = funcionario.tpInsc_localTrabGeral
                        trabalhador2.nrInsc_localTrabGeral = funcionario.nrInsc_localTrabGeral
                        trabalhador2.descComp = funcionario.descComp
                        trabalhador2.tpLograd_LocalTempDom = funcionario.tpLograd_LocalTempDom
                        trabalhador2.dscLograd_LocalTempDom = funcionario.dscLograd_LocalTempDom
                        trabalhador2.nrLograd_LocalTempDom = funcionario.nrLograd_LocalTempDom
                        trabalhador2.complemento_LocalTempDom = funcionario.complemento_LocalTempDom
                        trabalhador2.bairro_LocalTempDom = funcionario.bairro_LocalTempDom
                        trabalhador2.cep_LocalTempDom = funcionario.cep_LocalTempDom
                        trabalhador2.codMunic_LocalTempDom = funcionario.codMunic_LocalTempDom
                        trabalhador2.uf_LocalTempDom = funcionario.uf_LocalTempDom
                        trabalhador2.qtdHrsSem = funcionario.qtdHrsSem
                        trabalhador2.tpJornada = funcionario.tpJornada
                        trabalhador2.tmpParc = funcionario.tmpParc
                        trabalhador2.horNoturno = funcionario.horNoturno
                        trabalhador2.dscJorn = funcionario.dscJorn

                        ' The observation and training lists are taken from payroll unfiltered.
                        trabalhador2.listaObservacoes = funcionario.listaObservacoes
                        trabalhador2.listaTreiCap = funcionario.listaTreiCap

                        ' The succession employer fields are copied whatever cadIni holds.
                        trabalhador2.tpInsc_sucessaoVinc = funcionario.tpInsc_sucessaoVinc
                        trabalhador2.nrInsc_sucessaoVinc = funcionario.nrInsc_sucessaoVinc

                        'inclusão 
                        If (funcionario.cadIni = "N") Then
                            ' The previous registration is copied only when funcionario.cadIni is
                            ' "N".
                            trabalhador2.matricAnt_sucessaoVinc = funcionario.matricAnt_sucessaoVinc
                        End If

                        trabalhador2.dtTransf_sucessaoVinc = funcionario.dtTransf_sucessaoVinc
                        trabalhador2.observacao_sucessaoVinc = funcionario.observacao_sucessaoVinc

                        trabalhador2.cpfSubstituido_TransfDom = funcionario.cpfSubstituido_TransfDom
                        trabalhador2.matricAnt_TransfDom = funcionario.matricAnt_TransfDom
                        trabalhador2.dtTransf_TransfDom = funcionario.dtTransf_TransfDom

                        trabalhador2.cpfAnt_mudancaCPF = funcionario.cpfAnt_mudancaCPF
                        trabalhador2.matricAnt_mudancaCPF = funcionario.matricAnt_mudancaCPF
                        trabalhador2.dtAltCPF_mudancaCPF = funcionario.dtAltCPF_mudancaCPF
                        trabalhador2.observacao_mudancaCPF = funcionario.observacao_mudancaCPF

                        trabalhador2.dtIniAfast_afastamento = funcionario.dtIniAfast_afastamento
                        trabalhador2.codMotAfast_afastamento = funcionario.codMotAfast_afastamento

                        ' The dismissal date from payroll goes into the correction as stored.
                        trabalhador2.dtDeslig = funcionario.dtDeslig

                        trabalhador2.dtIniCessao = funcionario.dtIniCessao

                        ' Records are added in the order of listaNumeroRecibo; skipped receipts
                        ' leave no placeholder.
                        listaretorno.Add(trabalhador2)
                    Else
                        ' The message names the worker by the Descricao of the selected row. It
                        ' blocks once per missing worker until the user closes it.
                        MsgBox("IDTrabalhador " & enviado.Descricao & " não encontrado para o Mês especificado verifique se categoria do esocial, atividade, não gera esocial e a natureza da adimissão são parametrizados corretamente com o evento a ser retificado ou se o funcionario ja se encontra desligado")
                    End If

                Next

            End If

            ' Records come out in payroll order in the comparison modes and in listaNumeroRecibo
            ' order in the correction mode.
            Return listaretorno
        Catch ex As Exception
            ' Any exception from loading, lookup or mapping ends here. The full exception text is
            ' shown, and Nothing is returned instead of the partial list.
            MsgBox(ex.ToString)
            ' Records built before the failure are discarded. The modal message box has already
            ' been closed by the user by the time Nothing is returned.
            Return Nothing
        End Try

    End Function

End Class
