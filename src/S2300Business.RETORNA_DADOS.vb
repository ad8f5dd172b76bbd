' Builds the S2300Mapping records to send for workers by comparing payroll rows from ListFolha
' with stored eSocial rows from ListESocial. Called without a receipt list, it emits a fresh
' record (indRetif 1, no receipt) for each payroll row that has no counted eSocial match, or whose
' single match was rejected or excluded. Called with a receipt list, it emits one record per
' receipt whose eSocial row links back to a payroll row, carrying indRetif 2 and that receipt
' number. Every output record takes the same header values from [Shared] and copies the worker
' payload field by field. Any exception is shown in a message box and makes the result Nothing.
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.Serialization

Partial Public Class S2300Business

    ''' <summary>
    ''' Both source lists are loaded on every call, before any branch is chosen. listaNumeroRecibo
    ''' only selects the mode: Nothing means "find what still has to be sent", and a list means
    ''' "rebuild records for these receipts". Records come out in the order of listaFolha in the
    ''' first mode and in the order of listaNumeroRecibo in the second. A payroll row or receipt
    ''' that does not qualify is skipped silently rather than reported.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional ByVal listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2300Mapping)

        ' Everything, including both list loads and every LINQ lookup, runs inside this Try. A
        ' failure anywhere discards the partial listaRetorno instead of returning it.
        Try

            ' This is the only list the method returns on success. It stays empty when listaFolha
            ' is empty or nothing qualifies, so callers can tell "nothing to send" (empty list)
            ' from "failed" (Nothing).
            Dim listaRetorno As New List(Of S2300Mapping)
            ' These are the rows already known on the eSocial side, matched later by
            ' IDTrabalhador, IDAutonomo or nrRecibo. Their IDTipoRetorno and excluido flags decide
            ' whether a payroll row is sent again. A fresh S2300Business instance is used rather
            ' than Me.
            Dim listaTP As List(Of S2300Mapping) = New S2300Business().ListESocial()
            ' These are the payroll rows that supply every payload field copied below. In the
            ' receipt branch they are looked up by ID, so each ID is expected to appear at most
            ' once here.
            Dim listaFolha As List(Of S2300Mapping) = New S2300Business().ListFolha()

            ' Mode switch. Only the presence of the argument matters: an empty list that is not
            ' Nothing takes the receipt branch and simply returns an empty result.
            If IsNothing(listaNumeroRecibo) Then

                ' With no eSocial rows at all there is nothing to compare against, so each payroll
                ' row becomes a new record with no per-row ID checks.
                If listaTP.Count = 0 Then

                    For Each dados In listaFolha

                        Dim linha = New S2300Mapping

                        ' These header fields are identical in all four record-building blocks,
                        ' except that the receipt branch uses indRetif 2 and a receipt number. A
                        ' fresh record always pairs indRetif 1 with nrRecibo Nothing.
                        linha.IDOperacao = OperacaoEvento.INCLUSAO
                        linha.indRetif = 1
                        linha.nrRecibo = Nothing
                        ' The [Shared] settings are read again for each row. Changing them while
                        ' the loop runs would give rows different header values.
                        linha.tpAmb = [Shared].TipoAmbiente
                        linha.procEmi = 1
                        linha.verProc = [Shared].VersaoAplicativoEsocial
                        linha.versaoEsocial = [Shared].VersaoEsocial
                        linha.usuario = [Shared].UsuarioBanco
                        ' This is the name of the machine running this process, not of any server.
                        linha.maquina = Environment.MachineName
                        linha.tpInsc = 1
                        ' Mid is 1-based, so this keeps the first eight characters. For example,
                        ' "12345678000199" becomes "12345678". A shorter string is returned whole
                        ' rather than padded.
                        linha.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                        ' From here to dtTerm the payroll row's fields are copied one by one. The
                        ' same list is repeated in all four blocks of this method, so a field
                        ' added to S2300Mapping must be added to each block or it will be silently
                        ' left at its default in some modes.
                        linha.IDTrabalhador = dados.IDTrabalhador
                        linha.IDAutonomo = dados.IDAutonomo
                        linha.Cpf = dados.Cpf
                        linha.nmTrab = dados.nmTrab
                        linha.sexo = dados.sexo
                        linha.racaCor = dados.racaCor
                        linha.estCiv = dados.estCiv
                        linha.grauInstr = dados.grauInstr
                        linha.nmSoc = dados.nmSoc
                        linha.dtNascto = dados.dtNascto
                        linha.paisNascto = dados.paisNascto
                        linha.paisNac = dados.paisNac
                        linha.tpLograd_brasil = dados.tpLograd_brasil
                        linha.dscLograd_brasil = dados.dscLograd_brasil
                        linha.nrLograd_brasil = dados.nrLograd_brasil
                        linha.complemento_brasil = dados.complemento_brasil
                        linha.bairro_brasil = dados.bairro_brasil
                        linha.cep_brasil = dados.cep_brasil
                        linha.codMunic_brasil = dados.codMunic_brasil
                        linha.uf_brasil = dados.uf_brasil
                        linha.defFisica = dados.defFisica
                        linha.defVisual = dados.defVisual
                        linha.defAuditiva = dados.defAuditiva
                        linha.defMental = dados.defMental
                        linha.defIntelectual = dados.defIntelectual
                        linha.reabReadap = dados.reabReadap
                        linha.observacao = dados.observacao
                        linha.listaDependente = dados.listaDependente
                        linha.fonePrinc = dados.fonePrinc
                        linha.emailPrinc = dados.emailPrinc
                        linha.cadIni = dados.cadIni
                        linha.matricula = dados.matricula
                        linha.codCateg = dados.codCateg
                        linha.dtInicio = dados.dtInicio
                        linha.natAtividade = dados.natAtividade
                        linha.nmCargo = dados.nmCargo
                        linha.CBOCargo = dados.CBOCargo
                        linha.nmFuncao = dados.nmFuncao
                        linha.CBOFuncao = dados.CBOFuncao
                        linha.vrSalFx = dados.vrSalFx
                        linha.undSalFixo = dados.undSalFixo
                        linha.dscSalVar = dados.dscSalVar
                        linha.dtOpcFGTS = dados.dtOpcFGTS
                        ' The _infoDirigenteSindical, _infoTrabCedido and _infoMandElet groups,
                        ' and the internship fields after them, are copied unconditionally. No
                        ' check against codCateg is made here, so whatever the payroll row holds,
                        ' empty or not, is passed on.
                        linha.categOrig_infoDirigenteSindical = dados.categOrig_infoDirigenteSindical
                        linha.tpInsc_infoDirigenteSindical = dados.tpInsc_infoDirigenteSindical
                        linha.nrInsc_infoDirigenteSindical = dados.nrInsc_infoDirigenteSindical
                        linha.dtAdmOrig_infoDirigenteSindical = dados.dtAdmOrig_infoDirigenteSindical
                        linha.matricOrig_infoDirigenteSindical = dados.matricOrig_infoDirigenteSindical
                        linha.tpRegTrab_infoDirigenteSindical = dados.tpRegTrab_infoDirigenteSindical
                        linha.tpRegPrev_infoDirigenteSindical = dados.tpRegPrev_infoDirigenteSindical
                        linha.categOrig_infoTrabCedido = dados.categOrig_infoTrabCedido
                        linha.cnpjCednt_infoTrabCedido = dados.cnpjCednt_infoTrabCedido
                        linha.matricCed_infoTrabCedido = dados.matricCed_infoTrabCedido
                        linha.dtAdmCed_infoTrabCedido = dados.dtAdmCed_infoTrabCedido
                        linha.tpRegTrab_infoTrabCedido = dados.tpRegTrab_infoTrabCedido
                        linha.tpRegPrev_infoTrabCedido = dados.tpRegPrev_infoTrabCedido
                        linha.indRemunCargo_infoMandElet = dados.indRemunCargo_infoMandElet
                        linha.tpRegTrab_infoMandElet = dados.tpRegTrab_infoMandElet
                        linha.tpRegPrev_infoMandElet = dados.tpRegPrev_infoMandElet
                        linha.natEstagio = dados.natEstagio
                        linha.nivEstagio = dados.nivEstagio
                        linha.areaAtuacao = dados.areaAtuacao
                        linha.nrApol = dados.nrApol
                        linha.dtPrevTerm = dados.dtPrevTerm
                        linha.cnpjInstEnsino_instEnsino = dados.cnpjInstEnsino_instEnsino
                        linha.nmRazao_instEnsino = dados.nmRazao_instEnsino
                        linha.dscLograd_instEnsino = dados.dscLograd_instEnsino
                        linha.nrLograd_instEnsino = dados.nrLograd_instEnsino
                        linha.bairro_instEnsino = dados.bairro_instEnsino
                        linha.cep_instEnsino = dados.cep_instEnsino
                        linha.codMunic_instEnsino = dados.codMunic_instEnsino
                        linha.uf_instEnsino = dados.uf_instEnsino
                        linha.cnpjAgntInteg_ageIntegracao = dados.cnpjAgntInteg_ageIntegracao
                        linha.localTrabGeral_tpInsc = dados.localTrabGeral_tpInsc
                        linha.localTrabGeral_nrInsc = dados.localTrabGeral_nrInsc
                        linha.cpfSupervisor = dados.cpfSupervisor
                        linha.cpfAnt = dados.cpfAnt
                        linha.matricAnt = dados.matricAnt
                        linha.dtAltCPF = dados.dtAltCPF
                        linha.observacao_mudancaCPF = dados.observacao_mudancaCPF
                        linha.dtIniAfast = dados.dtIniAfast
                        linha.codMotAfast = dados.codMotAfast
                        linha.dtTerm = dados.dtTerm

                        ' Output order follows listaFolha. No deduplication is done, so a payroll
                        ' row listed twice produces two records.
                        listaRetorno.Add(linha)
                    Next

                Else

                    ' Each payroll row is checked against the eSocial rows. It is either emitted
                    ' as new, emitted again because its earlier submission was rejected or
                    ' excluded, or skipped because it is already present and neither rejected nor
                    ' excluded.
                    For Each dados In listaFolha

                        ' This is reset per row. It stays 0 unless exactly one of the two IDs is
                        ' set, so a row with both IDs set, or neither, is always treated as new.
                        Dim i As Integer = 0

                        ' An ID counts as set when its IntegerToString text is non-empty. Because
                        ' And does not short-circuit, both IDs are converted every time. This test
                        ' matches by worker ID only when the autonomous ID is empty.
                        If Not String.IsNullOrEmpty(dados.IDTrabalhador.IntegerToString()) And String.IsNullOrEmpty(dados.IDAutonomo.IntegerToString()) Then
                            i = (From tr In listaTP Where tr.IDTrabalhador = dados.IDTrabalhador).Count
                        End If
                        ' This is the mirror test, matching by autonomous ID only when the worker
                        ' ID is empty. The two conditions cannot both be true, so at most one
                        ' count is stored.
                        If Not String.IsNullOrEmpty(dados.IDAutonomo.IntegerToString()) And String.IsNullOrEmpty(dados.IDTrabalhador.IntegerToString()) Then
                            i = (From tr In listaTP Where tr.IDAutonomo = dados.IDAutonomo).Count
                        End If

                        ' For example, a payroll row with IDTrabalhador 42 and no IDAutonomo,
                        ' where listaTP holds no row with IDTrabalhador 42, gets i = 0 and is
                        ' emitted here as a new record. If listaTP did hold that row, i = 1 and
                        ' the Else branch decides.
                        If i = 0 Then

                            Dim linha = New S2300Mapping

                            ' This block builds the same record as the empty-listaTP branch above.
                            linha.IDOperacao = OperacaoEvento.INCLUSAO
                            linha.indRetif = 1
                            linha.nrRecibo = Nothing
                            linha.tpAmb = [Shared].TipoAmbiente
                            linha.procEmi = 1
                            linha.verProc = [Shared].VersaoAplicativoEsocial
                            linha.versaoEsocial = [Shared].VersaoEsocial
                            linha.usuario = [Shared].UsuarioBanco
                            linha.maquina = Environment.MachineName
                            linha.tpInsc = 1
                            linha.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                            linha.IDTrabalhador = dados.IDTrabalhador
                            linha.IDAutonomo = dados.IDAutonomo
                            linha.Cpf = dados.Cpf
                            linha.nmTrab = dados.nmTrab
                            linha.sexo = dados.sexo
                            linha.racaCor = dados.racaCor
                            linha.estCiv = dados.estCiv
                            linha.grauInstr = dados.grauInstr
                            linha.nmSoc = dados.nmSoc
                            linha.dtNascto = dados.dtNascto
                            linha.paisNascto = dados.paisNascto
                            linha.paisNac = dados.paisNac
                            linha.tpLograd_brasil = dados.tpLograd_brasil
                            linha.dscLograd_brasil = dados.dscLograd_brasil
                            linha.nrLograd_brasil = dados.nrLograd_brasil
                            linha.complemento_brasil = dados.complemento_brasil
                            linha.bairro_brasil = dados.bairro_brasil
                            linha.cep_brasil = dados.cep_brasil
                            linha.codMunic_brasil = dados.codMunic_brasil
                            linha.uf_brasil = dados.uf_brasil
                            linha.defFisica = dados.defFisica
                            linha.defVisual = dados.defVisual
                            linha.defAuditiva = dados.defAuditiva
                            linha.defMental = dados.defMental
                            linha.defIntelectual = dados.defIntelectual
                            linha.reabReadap = dados.reabReadap
                            linha.observacao = dados.observacao
                            linha.listaDependente = dados.listaDependente
                            linha.fonePrinc = dados.fonePrinc
                            linha.emailPrinc = dados.emailPrinc
                            linha.cadIni = dados.cadIni
                            linha.matricula = dados.matricula
                            linha.codCateg = dados.codCateg
                            linha.dtInicio = dados.dtInicio
                            linha.natAtividade = dados.natAtividade
                            linha.nmCargo = dados.nmCargo
                            linha.CBOCargo = dados.CBOCargo
                            linha.nmFuncao = dados.nmFuncao
                            linha.CBOFuncao = dados.CBOFuncao
                            linha.vrSalFx = dados.vrSalFx
                            linha.undSalFixo = dados.undSalFixo
                            linha.dscSalVar = dados.dscSalVar
                            linha.dtOpcFGTS = dados.dtOpcFGTS
                            linha.categOrig_infoDirigenteSindical = dados.categOrig_infoDirigenteSindical
                            linha.tpInsc_infoDirigenteSindical = dados.tpInsc_infoDirigenteSindical
                            linha.nrInsc_infoDirigenteSindical = dados.nrInsc_infoDirigenteSindical
                            linha.dtAdmOrig_infoDirigenteSindical = dados.dtAdmOrig_infoDirigenteSindical
                            linha.matricOrig_infoDirigenteSindical = dados.matricOrig_infoDirigenteSindical
                            linha.tpRegTrab_infoDirigenteSindical = dados.tpRegTrab_infoDirigenteSindical
                            linha.tpRegPrev_infoDirigenteSindical = dados.tpRegPrev_infoDirigenteSindical
                            linha.categOrig_infoTrabCedido = dados.categOrig_infoTrabCedido
                            linha.cnpjCednt_infoTrabCedido = dados.cnpjCednt_infoTrabCedido
                            linha.matricCed_infoTrabCedido = dados.matricCed_infoTrabCedido
                            linha.dtAdmCed_infoTrabCedido = dados.dtAdmCed_infoTrabCedido
                            linha.tpRegTrab_infoTrabCedido = dados.tpRegTrab_infoTrabCedido
                            linha.tpRegPrev_infoTrabCedido = dados.tpRegPrev_infoTrabCedido
                            linha.indRemunCargo_infoMandElet = dados.indRemunCargo_infoMandElet
                            linha.tpRegTrab_infoMandElet = dados.tpRegTrab_infoMandElet
                            linha.tpRegPrev_infoMandElet = dados.tpRegPrev_infoMandElet
                            linha.natEstagio = dados.natEstagio
                            linha.nivEstagio = dados.nivEstagio
                            linha.areaAtuacao = dados.areaAtuacao
                            linha.nrApol = dados.nrApol
                            linha.dtPrevTerm = dados.dtPrevTerm
                            linha.cnpjInstEnsino_instEnsino = dados.cnpjInstEnsino_instEnsino
                            linha.nmRazao_instEnsino = dados.nmRazao_instEnsino
                            linha.dscLograd_instEnsino = dados.dscLograd_instEnsino
                            linha.nrLograd_instEnsino = dados.nrLograd_instEnsino
                            linha.bairro_instEnsino = dados.bairro_instEnsino
                            linha.cep_instEnsino = dados.cep_instEnsino
                            linha.codMunic_instEnsino = dados.codMunic_instEnsino
                            linha.uf_instEnsino = dados.uf_instEnsino
                            linha.cnpjAgntInteg_ageIntegracao = dados.cnpjAgntInteg_ageIntegracao
                            linha.localTrabGeral_tpInsc = dados.localTrabGeral_tpInsc
                            linha.localTrabGeral_nrInsc = dados.localTrabGeral_nrInsc
                            linha.cpfSupervisor = dados.cpfSupervisor
                            linha.cpfAnt = dados.cpfAnt
                            linha.matricAnt = dados.matricAnt
                            linha.dtAltCPF = dados.dtAltCPF
                            linha.observacao_mudancaCPF = dados.observacao_mudancaCPF
                            linha.dtIniAfast = dados.dtIniAfast
                            linha.codMotAfast = dados.codMotAfast
                            linha.dtTerm = dados.dtTerm

                            ' Only the i = 0 path adds here. The Else path adds at most one record
                            ' per row further down.
                            listaRetorno.Add(linha)

                        Else

                            ' This placeholder is always replaced. Reaching Else means i > 0,
                            ' which only happens when one of the two ID tests below holds.
                            Dim linha = New S2300Mapping

                            If Not String.IsNullOrEmpty(dados.IDTrabalhador.IntegerToString()) And String.IsNullOrEmpty(dados.IDAutonomo.IntegerToString()) Then
                                ' SingleOrDefault throws when more than one eSocial row shares the
                                ' ID. In that case the Catch ends the whole call with Nothing, so
                                ' each worker ID must appear at most once in listaTP.
                                linha = (From tr In listaTP Where tr.IDTrabalhador = dados.IDTrabalhador).SingleOrDefault
                            End If
                            If Not String.IsNullOrEmpty(dados.IDAutonomo.IntegerToString()) And String.IsNullOrEmpty(dados.IDTrabalhador.IntegerToString()) Then
                                linha = (From tr In listaTP Where tr.IDAutonomo = dados.IDAutonomo).SingleOrDefault
                            End If

                            ' This is the resend rule. For example, if the eSocial row for worker
                            ' 42 has IDTipoRetorno REJEITADOS, or has excluido True, a new record
                            ' is added. If it was neither rejected nor excluded, the row is
                            ' skipped. Or evaluates both sides, so both fields are read every
                            ' time.
                            If linha.IDTipoRetorno = TipoRetorno.REJEITADOS Or linha.excluido = True Then
                                Dim novaLinha = New S2300Mapping

                                ' A resend is built as a brand-new record. It keeps indRetif 1 and
                                ' no receipt, and its payload comes from the current payroll row,
                                ' not from the stored eSocial row.
                                novaLinha.IDOperacao = OperacaoEvento.INCLUSAO
                                novaLinha.indRetif = 1
                                novaLinha.nrRecibo = Nothing
                                novaLinha.tpAmb = [Shared].TipoAmbiente
                                novaLinha.procEmi = 1
                                novaLinha.verProc = [Shared].VersaoAplicativoEsocial
                                novaLinha.versaoEsocial = [Shared].VersaoEsocial
                                novaLinha.usuario = [Shared].UsuarioBanco
                                novaLinha.maquina = Environment.MachineName
                                novaLinha.tpInsc = 1
                                novaLinha.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                                novaLinha.IDTrabalhador = dados.IDTrabalhador
                                novaLinha.IDAutonomo = dados.IDAutonomo
                                novaLinha.Cpf = dados.Cpf
                                novaLinha.nmTrab = dados.nmTrab
                                novaLinha.sexo = dados.sexo
                                novaLinha.racaCor = dados.racaCor
                                novaLinha.estCiv = dados.estCiv
                                novaLinha.grauInstr = dados.grauInstr
                                novaLinha.nmSoc = dados.nmSoc
                                novaLinha.dtNascto = dados.dtNascto
                                novaLinha.paisNascto = dados.paisNascto
                                novaLinha.paisNac = dados.paisNac
                                novaLinha.tpLograd_brasil = dados.tpLograd_brasil
                                novaLinha.dscLograd_brasil = dados.dscLograd_brasil
                                novaLinha.nrLograd_brasil = dados.nrLograd_brasil
                                novaLinha.complemento_brasil = dados.complemento_brasil
                                novaLinha.bairro_brasil = dados.bairro_brasil
                                novaLinha.cep_brasil = dados.cep_brasil
                                novaLinha.codMunic_brasil = dados.codMunic_brasil
                                novaLinha.uf_brasil = dados.uf_brasil
                                novaLinha.defFisica = dados.defFisica
                                novaLinha.defVisual = dados.defVisual
                                novaLinha.defAuditiva = dados.defAuditiva
                                novaLinha.defMental = dados.defMental
                                novaLinha.defIntelectual = dados.defIntelectual
                                novaLinha.reabReadap = dados.reabReadap
                                novaLinha.observacao = dados.observacao
                                novaLinha.listaDependente = dados.listaDependente
                                novaLinha.fonePrinc = dados.fonePrinc
                                novaLinha.emailPrinc = dados.emailPrinc
                                novaLinha.cadIni = dados.cadIni
                                novaLinha.matricula = dados.matricula
                                novaLinha.codCateg = dados.codCateg
                                novaLinha.dtInicio = dados.dtInicio
                                novaLinha.natAtividade = dados.natAtividade
                                novaLinha.nmCargo = dados.nmCargo
                                novaLinha.CBOCargo = dados.CBOCargo
                                novaLinha.nmFuncao = dados.nmFuncao
                                novaLinha.CBOFuncao = dados.CBOFuncao
                                novaLinha.vrSalFx = dados.vrSalFx
                                novaLinha.undSalFixo = dados.undSalFixo
                                novaLinha.dscSalVar = dados.dscSalVar
                                novaLinha.dtOpcFGTS = dados.dtOpcFGTS
                                novaLinha.categOrig_infoDirigenteSindical = dados.categOrig_infoDirigenteSindical
                                novaLinha.tpInsc_infoDirigenteSindical = dados.tpInsc_infoDirigenteSindical
                                novaLinha.nrInsc_infoDirigenteSindical = dados.nrInsc_infoDirigenteSindical
                                novaLinha.dtAdmOrig_infoDirigenteSindical = dados.dtAdmOrig_infoDirigenteSindical
                                novaLinha.matricOrig_infoDirigenteSindical = dados.matricOrig_infoDirigenteSindical
                                novaLinha.tpRegTrab_infoDirigenteSindical = dados.tpRegTrab_infoDirigenteSindical
                                novaLinha.tpRegPrev_infoDirigenteSindical = dados.tpRegPrev_infoDirigenteSindical
                                novaLinha.categOrig_infoTrabCedido = dados.categOrig_infoTrabCedido
                                novaLinha.cnpjCednt_infoTrabCedido = dados.cnpjCednt_infoTrabCedido
                                novaLinha.matricCed_infoTrabCedido = dados.matricCed_infoTrabCedido
                                novaLinha.dtAdmCed_infoTrabCedido = dados.dtAdmCed_infoTrabCedido
                                novaLinha.tpRegTrab_infoTrabCedido = dados.tpRegTrab_infoTrabCedido
                                novaLinha.tpRegPrev_infoTrabCedido = dados.tpRegPrev_infoTrabCedido
                                novaLinha.indRemunCargo_infoMandElet = dados.indRemunCargo_infoMandElet
                                novaLinha.tpRegTrab_infoMandElet = dados.tpRegTrab_infoMandElet
                                novaLinha.tpRegPrev_infoMandElet = dados.tpRegPrev_infoMandElet
                                novaLinha.natEstagio = dados.natEstagio
                                novaLinha.nivEstagio = dados.nivEstagio
                                novaLinha.areaAtuacao = dados.areaAtuacao
                                novaLinha.nrApol = dados.nrApol
                                novaLinha.dtPrevTerm = dados.dtPrevTerm
                                novaLinha.cnpjInstEnsino_instEnsino = dados.cnpjInstEnsino_instEnsino
                                novaLinha.nmRazao_instEnsino = dados.nmRazao_instEnsino
                                novaLinha.dscLograd_instEnsino = dados.dscLograd_instEnsino
                                novaLinha.nrLograd_instEnsino = dados.nrLograd_instEnsino
                                novaLinha.bairro_instEnsino = dados.bairro_instEnsino
                                novaLinha.cep_instEnsino = dados.cep_instEnsino
                                novaLinha.codMunic_instEnsino = dados.codMunic_instEnsino
                                novaLinha.uf_instEnsino = dados.uf_instEnsino
                                novaLinha.cnpjAgntInteg_ageIntegracao = dados.cnpjAgntInteg_ageIntegracao
                                novaLinha.localTrabGeral_tpInsc = dados.localTrabGeral_tpInsc
                                novaLinha.localTrabGeral_nrInsc = dados.localTrabGeral_nrInsc
                                novaLinha.cpfSupervisor = dados.cpfSupervisor
                                novaLinha.cpfAnt = dados.cpfAnt
                                novaLinha.matricAnt = dados.matricAnt
                                novaLinha.dtAltCPF = dados.dtAltCPF
                                novaLinha.observacao_mudancaCPF = dados.observacao_mudancaCPF
                                novaLinha.dtIniAfast = dados.dtIniAfast
                                novaLinha.codMotAfast = dados.codMotAfast
                                novaLinha.dtTerm = dados.dtTerm

                                ' This is the only add on the Else path. Rows that were accepted
                                ' and not excluded never reach it.
                                listaRetorno.Add(novaLinha)

                            End If

                        End If

                    Next

                End If

            Else
                ' Receipt mode. Each receipt is matched to its eSocial row, and the payroll row
                ' with the same ID supplies the payload. Receipts whose eSocial row has no payroll
                ' counterpart add nothing.
                For Each enviados In listaNumeroRecibo

                    ' Each receipt number is expected to match exactly one listaTP row by
                    ' nrRecibo. Several matches make SingleOrDefault throw, which ends the call
                    ' through the Catch.
                    Dim tabelaTP = (From tr In listaTP Where tr.nrRecibo = enviados.numeroRecibo).SingleOrDefault
                    ' In this branch the names swap roles: linha holds the payroll source row and
                    ' dados below is the record being built.
                    Dim linha As New S2300Mapping

                    ' This uses the same one-ID-only rule as the other branch, but applied to the
                    ' matched eSocial row so that the ID can be carried over to listaFolha.
                    If Not String.IsNullOrEmpty(tabelaTP.IDTrabalhador.IntegerToString()) And String.IsNullOrEmpty(tabelaTP.IDAutonomo.IntegerToString()) Then
                        ' Payroll IDs must be unique here as well, or SingleOrDefault throws.
                        linha = (From fl In listaFolha Where fl.IDTrabalhador = tabelaTP.IDTrabalhador).SingleOrDefault
                    End If

                    If Not String.IsNullOrEmpty(tabelaTP.IDAutonomo.IntegerToString()) And String.IsNullOrEmpty(tabelaTP.IDTrabalhador.IntegerToString()) Then
                        ' This lookup only runs when the worker ID is empty and the autonomous ID
                        ' is set on the eSocial row.
                        linha = (From fl In listaFolha Where fl.IDAutonomo = tabelaTP.IDAutonomo).SingleOrDefault
                    End If


                    ' A receipt whose ID is not found in listaFolha leaves linha as Nothing and is
                    ' skipped, so the output can be shorter than listaNumeroRecibo.
                    If Not IsNothing(linha) Then
                        Dim dados = New S2300Mapping

                        dados.IDOperacao = OperacaoEvento.INCLUSAO
                        ' This is the only place indRetif is 2. It is paired with a receipt
                        ' number, while IDOperacao still stays INCLUSAO.
                        dados.indRetif = 2
                        ' The receipt is taken from the matched row's numeroRecibo field, not from
                        ' the nrRecibo field used to find that row.
                        dados.nrRecibo = tabelaTP.numeroRecibo
                        dados.tpAmb = [Shared].TipoAmbiente
                        dados.procEmi = 1
                        dados.verProc = [Shared].VersaoAplicativoEsocial
                        dados.versaoEsocial = [Shared].VersaoEsocial
                        dados.usuario = [Shared].UsuarioBanco
                        dados.maquina = Environment.MachineName
                        dados.tpInsc = 1
                        dados.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                        ' The payload comes from the current payroll row, so any changes there
                        ' since the receipt was issued are carried into this record.
                        dados.IDTrabalhador = linha.IDTrabalhador
                        dados.IDAutonomo = linha.IDAutonomo
                        dados.Cpf = linha.Cpf
                        dados.nmTrab = linha.nmTrab
                        dados.sexo = linha.sexo
                        dados.racaCor = linha.racaCor
                        dados.estCiv = linha.estCiv
                        dados.grauInstr = linha.grauInstr
                        dados.nmSoc = linha.nmSoc
                        dados.dtNascto = linha.dtNascto
                        dados.paisNascto = linha.paisNascto
                        dados.paisNac = linha.paisNac
                        dados.tpLograd_brasil = linha.tpLograd_brasil
                        dados.dscLograd_brasil = linha.dscLograd_brasil
                        dados.nrLograd_brasil = linha.nrLograd_brasil
                        dados.complemento_brasil = linha.complemento_brasil
                        dados.bairro_brasil = linha.bairro_brasil
                        dados.cep_brasil = linha.cep_brasil
                        dados.codMunic_brasil = linha.codMunic_brasil
                        dados.uf_brasil = linha.uf_brasil
                        dados.defFisica = linha.defFisica
                        dados.defVisual = linha.defVisual
                        dados.defAuditiva = linha.defAuditiva
                        dados.defMental = linha.defMental
                        dados.defIntelectual = linha.defIntelectual
                        dados.reabReadap = linha.reabReadap
                        dados.observacao = linha.observacao
                        dados.listaDependente = linha.listaDependente
                        dados.fonePrinc = linha.fonePrinc
                        dados.emailPrinc = linha.emailPrinc
                        dados.cadIni = linha.cadIni
                        dados.matricula = linha.matricula
                        dados.codCateg = linha.codCateg
                        dados.dtInicio = linha.dtInicio
                        dados.natAtividade = linha.natAtividade
                        dados.nmCargo = linha.nmCargo
                        dados.CBOCargo = linha.CBOCargo
                        dados.nmFuncao = linha.nmFuncao
                        dados.CBOFuncao = linha.CBOFuncao
                        dados.vrSalFx = linha.vrSalFx
                        dados.undSalFixo = linha.undSalFixo
                        dados.dscSalVar = linha.dscSalVar
                        dados.dtOpcFGTS = linha.dtOpcFGTS
                        dados.categOrig_infoDirigenteSindical = linha.categOrig_infoDirigenteSindical
                        dados.tpInsc_infoDirigenteSindical = linha.tpInsc_infoDirigenteSindical
                        dados.nrInsc_infoDirigenteSindical = linha.nrInsc_infoDirigenteSindical
                        dados.dtAdmOrig_infoDirigenteSindical = linha.dtAdmOrig_infoDirigenteSindical
                        dados.matricOrig_infoDirigenteSindical = linha.matricOrig_infoDirigenteSindical
                        dados.tpRegTrab_infoDirigenteSindical = linha.tpRegTrab_infoDirigenteSindical
                        dados.tpRegPrev_infoDirigenteSindical = linha.tpRegPrev_infoDirigenteSindical
                        dados.categOrig_infoTrabCedido = linha.categOrig_infoTrabCedido
                        dados.cnpjCednt_infoTrabCedido = linha.cnpjCednt_infoTrabCedido
                        dados.matricCed_infoTrabCedido = linha.matricCed_infoTrabCedido
                        dados.dtAdmCed_infoTrabCedido = linha.dtAdmCed_infoTrabCedido
                        dados.tpRegTrab_infoTrabCedido = linha.tpRegTrab_infoTrabCedido
                        dados.tpRegPrev_infoTrabCedido = linha.tpRegPrev_infoTrabCedido
                        dados.indRemunCargo_infoMandElet = linha.indRemunCargo_infoMandElet
                        dados.tpRegTrab_infoMandElet = linha.tpRegTrab_infoMandElet
                        dados.tpRegPrev_infoMandElet = linha.tpRegPrev_infoMandElet
                        dados.natEstagio = linha.natEstagio
                        dados.nivEstagio = linha.nivEstagio
                        dados.areaAtuacao = linha.areaAtuacao
                        dados.nrApol = linha.nrApol
                        dados.dtPrevTerm = linha.dtPrevTerm
                        dados.cnpjInstEnsino_instEnsino = linha.cnpjInstEnsino_instEnsino
                        dados.nmRazao_instEnsino = linha.nmRazao_instEnsino
                        dados.dscLograd_instEnsino = linha.dscLograd_instEnsino
                        dados.nrLograd_instEnsino = linha.nrLograd_instEnsino
                        dados.bairro_instEnsino = linha.bairro_instEnsino
                        dados.cep_instEnsino = linha.cep_instEnsino
                        dados.codMunic_instEnsino = linha.codMunic_instEnsino
                        dados.uf_instEnsino = linha.uf_instEnsino
                        dados.cnpjAgntInteg_ageIntegracao = linha.cnpjAgntInteg_ageIntegracao
                        ' cpfSupervisor is set before the localTrabGeral fields here, unlike the
                        ' other blocks. Assignment order has no effect on the result.
                        dados.cpfSupervisor = linha.cpfSupervisor
                        dados.localTrabGeral_tpInsc = linha.localTrabGeral_tpInsc
                        dados.localTrabGeral_nrInsc = linha.localTrabGeral_nrInsc
                        dados.cpfAnt = linha.cpfAnt
                        dados.matricAnt = linha.matricAnt
                        dados.dtAltCPF = linha.dtAltCPF
                        dados.observacao_mudancaCPF = linha.observacao_mudancaCPF
                        dados.dtIniAfast = linha.dtIniAfast
                        dados.codMotAfast = linha.codMotAfast
                        dados.dtTerm = linha.dtTerm

                        ' At most one record is added per receipt, in the order of
                        ' listaNumeroRecibo.
                        listaRetorno.Add(dados)


                    End If

                Next

            End If

            ' This is reached only when no step threw. The list may be empty but is never Nothing
            ' here.
            Return listaRetorno

        Catch ex As Exception

            ' The full exception text, including the stack trace, is shown in a modal box that
            ' blocks until the user dismisses it, so this method assumes an interactive session.
            MsgBox(ex.ToString)
            ' Callers must check for Nothing before iterating, since every failure path ends here
            ' without a partial list.
            Return Nothing

        End Try

    End Function

End Class
