' Builds the list of S2306Mapping records to send for workers by comparing current payroll rows
' from ListFolha with records already generated, read through S2306Business.ListESocial and
' S2300Business.ListESocial. Without receipts, a worker gets a record in two cases. The first is
' when a baseline record marked SUCESSO and not excluded differs from the payroll row in any
' compared field. The second is when the worker's S2306 record is REJEITADOS. With receipts, one
' rectification is rebuilt per receipt from current payroll data. Every record shares one
' alteration date computed up front and header values read from class-level members, and any
' exception turns the result into Nothing.
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Dapper
Partial Public Class S2306Business

    ''' <summary>
    ''' The optional list selects the mode: Nothing means detect changed workers from the payroll,
    ''' while a list means rebuild one rectification per receipt that resolves to a payroll row. The
    ''' result can be an empty list, or Nothing when an exception is caught.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2306Mapping)

        Try
            ' Collects the records from every branch in the order found: first-pass records, then
            ' rejected resends, or receipt records in the other mode.
            Dim listagem As New List(Of S2306Mapping)
            ' Previously generated S2306 records, loaded once through a fresh S2306Business
            ' instance. When this list is empty, the first pass compares each worker against S2300
            ' records only.
            Dim listaESocial = New S2306Business().ListESocial()
            ' Current payroll rows, loaded once. Every mapping built below copies its field values
            ' from one of these rows, never from the baseline it was compared with.
            Dim lista = New S2306Business().ListFolha()
            ' S2300 records serve as the baseline whenever no usable S2306 record exists for a
            ' worker. In the no-receipt mode, nothing is produced unless at least one of them is
            ' marked SUCESSO.
            Dim listaS2300 As List(Of S2300Mapping) = New S2300Business().ListESocial()
            ' The alteration date is kept as one string and converted per mapping with
            ' Convert.ToDateTime, so every record in the result carries the same dtAlteracao.
            Dim data As String = ""
            ' When possuiAlteracaoData is set, the explicit DataAlteracao takes precedence over
            ' the reference month and is formatted as yyyy-MM-dd.
            If possuiAlteracaoData Then
                data = DataAlteracao.Value.ToString("yyyy-MM-dd")
            Else
                ' Falls back to the first day of the reference month. For example, Ano 2024 and
                ' Mes 03 give "2024-03-01". Mes is concatenated as it is, with no padding added
                ' here.
                data = Ano & "-" & Mes & "-01"
            End If

            ' Without receipts the code searches the payroll for workers needing an event; with
            ' receipts it re-emits the events identified by them.
            If IsNothing(listaNumeroRecibo) Then
                ' With no S2300 record marked SUCESSO, no worker can have an accepted baseline.
                ' The empty list is returned before any comparison, which also skips the
                ' rejected-resend pass below.
                If listaS2300.Count = 0 OrElse listaS2300.Where(Function(x) x.IDTipoRetorno = TipoRetorno.SUCESSO).Count < 1 Then
                    Return listagem
                End If
                ' First pass, with one decision per payroll row. The baseline depends on three
                ' cases: no S2306 records exist at all, none exist for this worker, or one exists
                ' for this worker.
                For Each item In lista
                    Dim itemExistente As S2300Mapping
                    ' Nullable flags: if a compared value is Nothing, the flag can become Nothing,
                    ' and the "= True" tests below then leave the worker without a record.
                    Dim itemExistenteIniciaAlteracao As Boolean?
                    Dim moveu As Boolean?
                    ' With no S2306 records at all, the worker's S2300 record is the only possible
                    ' baseline.
                    If listaESocial.Count = 0 Then
                        ' Matches on matricula and Cpf together. SingleOrDefault gives Nothing
                        ' when no record matches, and it throws when two S2300 records share both
                        ' keys, which ends the whole run in the Catch.
                        itemExistente = listaS2300.Where(Function(x) x.matricula = item.matricula And x.Cpf = item.Cpf).SingleOrDefault
                        If Not IsNothing(itemExistente) Then
                            ' Only an S2300 record marked SUCESSO counts as a baseline; any other
                            ' return type produces no record for this worker in this branch.
                            itemExistenteIniciaAlteracao = itemExistente.IDTipoRetorno = TipoRetorno.SUCESSO
                            ' moveu stays True unless the record is flagged excluido, so an
                            ' excluded baseline is never compared.
                            moveu = itemExistente.excluido <> True
                            If itemExistenteIniciaAlteracao = True And moveu = True Then
                                ' fazAlteracao acts as a flag. Each check below can only raise it
                                ' to 1, so the order of the checks does not matter and a single
                                ' difference is enough.
                                Dim fazAlteracao As Integer = 0
                                If itemExistente.codCateg <> item.codCateg Then fazAlteracao = 1
                                If itemExistente.Cpf <> item.Cpf Or itemExistente.matricula <> item.matricula Then fazAlteracao = 1
                                If itemExistente.natAtividade <> item.natAtividade Then fazAlteracao = 1
                                ' Position data is one group: a different cargo or função name, or
                                ' a different CBO code for either, triggers the event.
                                If itemExistente.nmCargo <> item.nmCargo Or itemExistente.CBOCargo <> item.CBOCargo Or itemExistente.nmFuncao <> item.nmFuncao Or itemExistente.CBOFuncao <> item.CBOFuncao Then fazAlteracao = 1
                                ' Fixed salary value and its unit are checked together, so a new
                                ' amount with the same unit still counts as a change.
                                If itemExistente.vrSalFx <> item.vrSalFx Or itemExistente.undSalFixo <> item.undSalFixo Then fazAlteracao = 1
                                If itemExistente.dscSalVar <> item.dscSalVar Then fazAlteracao = 1
                                If itemExistente.tpRegPrev_infoDirigenteSindical <> item.tpRegPrev_infoDirigenteSindical Then fazAlteracao = 1
                                If itemExistente.tpRegPrev_infoMandElet <> item.tpRegPrev_infoMandElet Then fazAlteracao = 1
                                If itemExistente.indRemunCargo_infoMandElet <> item.indRemunCargo_infoMandElet Then fazAlteracao = 1
                                ' Internship data (level, nature, area, policy number and planned
                                ' end date) is compared as one group.
                                If itemExistente.nivEstagio <> item.nivEstagio Or itemExistente.natEstagio <> item.natEstagio Or itemExistente.areaAtuacao <> item.areaAtuacao Or itemExistente.nrApol <> item.nrApol Or itemExistente.dtPrevTerm <> item.dtPrevTerm Then fazAlteracao = 1
                                ' Teaching institution identity and address fields: municipality,
                                ' CNPJ, name, street, number, district, postal code and state. Any
                                ' single difference triggers the event.
                                If itemExistente.codMunic_instEnsino <> item.codMunic_instEnsino Or itemExistente.cnpjInstEnsino_instEnsino <> item.cnpjInstEnsino_instEnsino Or itemExistente.nmRazao_instEnsino <> item.nmRazao_instEnsino Or itemExistente.dscLograd_instEnsino <> item.dscLograd_instEnsino Or itemExistente.nrLograd_instEnsino <> item.nrLograd_instEnsino Or itemExistente.bairro_instEnsino <> item.bairro_instEnsino Or itemExistente.cep_instEnsino <> item.cep_instEnsino Or itemExistente.uf_instEnsino <> item.uf_instEnsino Then fazAlteracao = 1
                                If itemExistente.cnpjAgntInteg_ageIntegracao <> item.cnpjAgntInteg_ageIntegracao Then fazAlteracao = 1
                                ' tpRegPrev_infoTrabCedido is copied into the mapping below but is
                                ' not among the compared fields, so a change in it alone produces
                                ' no record.
                                If itemExistente.cpfSupervisor <> item.cpfSupervisor Then fazAlteracao = 1
                                ' The record is built from the payroll row. The baseline only
                                ' decides whether a record is emitted, not what it contains.
                                If fazAlteracao = 1 Then
                                    Dim mapping As New S2306Mapping
                                    mapping.IDTrabalhador = item.IDTrabalhador
                                    ' Every path in this method sets INCLUSAO as the operation,
                                    ' including the receipt path.
                                    mapping.IDOperacao = OperacaoEvento.INCLUSAO
                                    mapping.versaoEsocial = VersaoEsocial
                                    ' usuario and maquina record where the record was built: the
                                    ' class-level database user and the machine name of the
                                    ' running process.
                                    mapping.usuario = UsuarioBanco
                                    mapping.maquina = Environment.MachineName
                                    ' indRetif 1 with an empty nrRecibo marks an original
                                    ' submission. The receipt path uses 2 together with the
                                    ' receipt number.
                                    mapping.indRetif = 1
                                    mapping.nrRecibo = Nothing
                                    mapping.tpAmb = TipoAmbiente
                                    ' procEmi and tpInsc are the constant 1 in every path. Only
                                    ' indRetif, nrRecibo and IDTipoRetorno vary between paths.
                                    mapping.procEmi = 1
                                    mapping.verProc = VersaoAplicativoEsocial
                                    mapping.tpInsc = 1
                                    ' nrInsc keeps the first eight characters of CNPJEmpregador.
                                    ' For a 14-digit value such as 12345678000190, the result is
                                    ' 12345678.
                                    mapping.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                    mapping.Cpf = item.Cpf
                                    mapping.nmTrab = item.nmTrab
                                    mapping.IDTrabalhador = item.IDTrabalhador
                                    mapping.matricula = item.matricula
                                    mapping.codCateg = item.codCateg
                                    ' Convert.ToDateTime parses the shared string with the current
                                    ' culture. A string it cannot parse throws, which aborts the
                                    ' run through the Catch and discards all records built so far.
                                    mapping.dtAlteracao = Convert.ToDateTime(data)
                                    mapping.natAtividade = item.natAtividade
                                    mapping.nmCargo = item.nmCargo
                                    mapping.CBOCargo = item.CBOCargo
                                    mapping.nmFuncao = item.nmFuncao
                                    mapping.CBOFuncao = item.CBOFuncao
                                    mapping.vrSalFx = item.vrSalFx
                                    mapping.undSalFixo = item.undSalFixo
                                    mapping.dscSalVar = item.dscSalVar
                                    mapping.tpRegPrev_infoDirigenteSindical = item.tpRegPrev_infoDirigenteSindical
                                    mapping.tpRegPrev_infoTrabCedido = item.tpRegPrev_infoTrabCedido
                                    mapping.indRemunCargo_infoMandElet = item.indRemunCargo_infoMandElet
                                    mapping.tpRegPrev_infoMandElet = item.tpRegPrev_infoMandElet
                                    mapping.natEstagio = item.natEstagio
                                    mapping.nivEstagio = item.nivEstagio
                                    mapping.areaAtuacao = item.areaAtuacao
                                    mapping.dtPrevTerm = item.dtPrevTerm
                                    mapping.cnpjInstEnsino_instEnsino = item.cnpjInstEnsino_instEnsino
                                    mapping.nmRazao_instEnsino = item.nmRazao_instEnsino
                                    mapping.dscLograd_instEnsino = item.dscLograd_instEnsino
                                    mapping.nrLograd_instEnsino = item.nrLograd_instEnsino
                                    mapping.bairro_instEnsino = item.bairro_instEnsino
                                    mapping.cep_instEnsino = item.cep_instEnsino
                                    mapping.codMunic_instEnsino = item.codMunic_instEnsino
                                    mapping.uf_instEnsino = item.uf_instEnsino
                                    mapping.cnpjAgntInteg_ageIntegracao = item.cnpjAgntInteg_ageIntegracao
                                    mapping.nrApol = item.nrApol
                                    mapping.cpfSupervisor = item.cpfSupervisor
                                    ' Each branch of this pass ends in at most one Add, so a
                                    ' payroll row contributes at most one record here.
                                    listagem.Add(mapping)
                                End If
                            End If
                        End If
                    Else
                        ' Counts this worker's S2306 records by matricula and Cpf. Zero means the
                        ' S2300 record is the baseline, exactly as in the empty-list case.
                        Dim existeNesseMes = listaESocial.Where(Function(x) x.matricula = item.matricula And x.Cpf = item.Cpf).Count
                        If existeNesseMes = 0 Then
                            ' Same single-match rule as before: two S2300 records with the same
                            ' matricula and Cpf throw.
                            itemExistente = listaS2300.Where(Function(x) x.matricula = item.matricula And x.Cpf = item.Cpf).SingleOrDefault
                            If Not IsNothing(itemExistente) Then
                                itemExistenteIniciaAlteracao = itemExistente.IDTipoRetorno = TipoRetorno.SUCESSO
                                moveu = itemExistente.excluido <> True
                                ' As in the empty-list branch, the S2300 record must be SUCESSO
                                ' and not excluded before any field is compared.
                                If itemExistenteIniciaAlteracao = True And moveu = True Then
                                    Dim fazAlteracao As Integer = 0
                                    ' These are the same field checks as the empty-list branch,
                                    ' against the same kind of S2300 baseline.
                                    If itemExistente.codCateg <> item.codCateg Then fazAlteracao = 1
                                    If itemExistente.Cpf <> item.Cpf Or itemExistente.matricula <> item.matricula Then fazAlteracao = 1
                                    If itemExistente.natAtividade <> item.natAtividade Then fazAlteracao = 1
                                    If itemExistente.nmCargo <> item.nmCargo Or itemExistente.CBOCargo <> item.CBOCargo Or itemExistente.nmFuncao <> item.nmFuncao Or itemExistente.CBOFuncao <> item.CBOFuncao Then fazAlteracao = 1
                                    If itemExistente.vrSalFx <> item.vrSalFx Or itemExistente.undSalFixo <> item.undSalFixo Then fazAlteracao = 1
                                    If itemExistente.dscSalVar <> item.dscSalVar Then fazAlteracao = 1
                                    If itemExistente.tpRegPrev_infoDirigenteSindical <> item.tpRegPrev_infoDirigenteSindical Then fazAlteracao = 1
                                    If itemExistente.tpRegPrev_infoMandElet <> item.tpRegPrev_infoMandElet Then fazAlteracao = 1
                                    If itemExistente.indRemunCargo_infoMandElet <> item.indRemunCargo_infoMandElet Then fazAlteracao = 1
                                    If itemExistente.nivEstagio <> item.nivEstagio Or itemExistente.natEstagio <> item.natEstagio Or itemExistente.areaAtuacao <> item.areaAtuacao Or itemExistente.nrApol <> item.nrApol Or itemExistente.dtPrevTerm <> item.dtPrevTerm Then fazAlteracao = 1
                                    If itemExistente.codMunic_instEnsino <> item.codMunic_instEnsino Or itemExistente.cnpjInstEnsino_instEnsino <> item.cnpjInstEnsino_instEnsino Or itemExistente.nmRazao_instEnsino <> item.nmRazao_instEnsino Or itemExistente.dscLograd_instEnsino <> item.dscLograd_instEnsino Or itemExistente.nrLograd_instEnsino <> item.nrLograd_instEnsino Or itemExistente.bairro_instEnsino <> item.bairro_instEnsino Or itemExistente.cep_instEnsino <> item.cep_instEnsino Or itemExistente.uf_instEnsino <> item.uf_instEnsino Then fazAlteracao = 1
                                    If itemExistente.cnpjAgntInteg_ageIntegracao <> item.cnpjAgntInteg_ageIntegracao Then fazAlteracao = 1
                                    If itemExistente.cpfSupervisor <> item.cpfSupervisor Then fazAlteracao = 1
                                    If fazAlteracao = 1 Then
                                        Dim mapping As New S2306Mapping
                                        mapping.IDTrabalhador = item.IDTrabalhador
                                        mapping.IDOperacao = OperacaoEvento.INCLUSAO
                                        mapping.versaoEsocial = VersaoEsocial
                                        mapping.usuario = UsuarioBanco
                                        mapping.maquina = Environment.MachineName
                                        mapping.indRetif = 1
                                        mapping.nrRecibo = Nothing
                                        mapping.tpAmb = TipoAmbiente
                                        mapping.procEmi = 1
                                        mapping.verProc = VersaoAplicativoEsocial
                                        mapping.tpInsc = 1
                                        mapping.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                        mapping.Cpf = item.Cpf
                                        mapping.nmTrab = item.nmTrab
                                        mapping.IDTrabalhador = item.IDTrabalhador
                                        mapping.matricula = item.matricula
                                        mapping.codCateg = item.codCateg
                                        ' The date is the shared one for this run, regardless of
                                        ' which baseline was compared.
                                        mapping.dtAlteracao = Convert.ToDateTime(data)
                                        mapping.natAtividade = item.natAtividade
                                        mapping.nmCargo = item.nmCargo
                                        mapping.CBOCargo = item.CBOCargo
                                        mapping.nmFuncao = item.nmFuncao
                                        mapping.CBOFuncao = item.CBOFuncao
                                        mapping.vrSalFx = item.vrSalFx
                                        mapping.undSalFixo = item.undSalFixo
                                        mapping.dscSalVar = item.dscSalVar
                                        mapping.tpRegPrev_infoDirigenteSindical = item.tpRegPrev_infoDirigenteSindical
                                        mapping.tpRegPrev_infoTrabCedido = item.tpRegPrev_infoTrabCedido
                                        mapping.indRemunCargo_infoMandElet = item.indRemunCargo_infoMandElet
                                        mapping.tpRegPrev_infoMandElet = item.tpRegPrev_infoMandElet
                                        mapping.natEstagio = item.natEstagio
                                        mapping.nivEstagio = item.nivEstagio
                                        mapping.areaAtuacao = item.areaAtuacao
                                        mapping.dtPrevTerm = item.dtPrevTerm
                                        mapping.cnpjInstEnsino_instEnsino = item.cnpjInstEnsino_instEnsino
                                        mapping.nmRazao_instEnsino = item.nmRazao_instEnsino
                                        mapping.dscLograd_instEnsino = item.dscLograd_instEnsino
                                        mapping.nrLograd_instEnsino = item.nrLograd_instEnsino
                                        mapping.bairro_instEnsino = item.bairro_instEnsino
                                        mapping.cep_instEnsino = item.cep_instEnsino
                                        mapping.codMunic_instEnsino = item.codMunic_instEnsino
                                        mapping.uf_instEnsino = item.uf_instEnsino
                                        mapping.cnpjAgntInteg_ageIntegracao = item.cnpjAgntInteg_ageIntegracao
                                        mapping.nrApol = item.nrApol
                                        mapping.cpfSupervisor = item.cpfSupervisor
                                        listagem.Add(mapping)
                                    End If
                                End If
                            End If
                        Else
                            ' At least one S2306 record exists for this worker. SingleOrDefault
                            ' throws when there are two or more, so a count of 2 or more above
                            ' ends the run in the Catch.
                            Dim itemJaIniciado = listaESocial.Where(Function(x) x.matricula = item.matricula And x.Cpf = item.Cpf).SingleOrDefault
                            ' Given the count above and SingleOrDefault's rule, exactly one record
                            ' matched when execution reaches here, so this test always passes.
                            If Not IsNothing(itemJaIniciado) Then
                                itemExistenteIniciaAlteracao = itemJaIniciado.IDTipoRetorno = TipoRetorno.SUCESSO
                                moveu = itemJaIniciado.excluido <> True
                                ' An S2306 record marked SUCESSO and not excluded becomes the
                                ' baseline. Changes are then measured against the last accepted
                                ' S2306 data rather than the S2300 record.
                                If itemExistenteIniciaAlteracao = True And moveu = True Then
                                    Dim fazAlteracao As Integer = 0
                                    ' Same field set as the S2300 comparisons, read from the S2306
                                    ' record instead.
                                    If itemJaIniciado.codCateg <> item.codCateg Then fazAlteracao = 1
                                    If itemJaIniciado.Cpf <> item.Cpf Or itemJaIniciado.matricula <> item.matricula Then fazAlteracao = 1
                                    If itemJaIniciado.natAtividade <> item.natAtividade Then fazAlteracao = 1
                                    If itemJaIniciado.nmCargo <> item.nmCargo Or itemJaIniciado.CBOCargo <> item.CBOCargo Or itemJaIniciado.nmFuncao <> item.nmFuncao Or itemJaIniciado.CBOFuncao <> item.CBOFuncao Then fazAlteracao = 1
                                    If itemJaIniciado.vrSalFx <> item.vrSalFx Or itemJaIniciado.undSalFixo <> item.undSalFixo Then fazAlteracao = 1
                                    If itemJaIniciado.dscSalVar <> item.dscSalVar Then fazAlteracao = 1
                                    If itemJaIniciado.tpRegPrev_infoDirigenteSindical <> item.tpRegPrev_infoDirigenteSindical Then fazAlteracao = 1
                                    If itemJaIniciado.tpRegPrev_infoMandElet <> item.tpRegPrev_infoMandElet Then fazAlteracao = 1
                                    If itemJaIniciado.indRemunCargo_infoMandElet <> item.indRemunCargo_infoMandElet Then fazAlteracao = 1
                                    If itemJaIniciado.nivEstagio <> item.nivEstagio Or itemJaIniciado.natEstagio <> item.natEstagio Or itemJaIniciado.areaAtuacao <> item.areaAtuacao Or itemJaIniciado.nrApol <> item.nrApol Or itemJaIniciado.dtPrevTerm <> item.dtPrevTerm Then fazAlteracao = 1
                                    If itemJaIniciado.codMunic_instEnsino <> item.codMunic_instEnsino Or itemJaIniciado.cnpjInstEnsino_instEnsino <> item.cnpjInstEnsino_instEnsino Or itemJaIniciado.nmRazao_instEnsino <> item.nmRazao_instEnsino Or itemJaIniciado.dscLograd_instEnsino <> item.dscLograd_instEnsino Or itemJaIniciado.nrLograd_instEnsino <> item.nrLograd_instEnsino Or itemJaIniciado.bairro_instEnsino <> item.bairro_instEnsino Or itemJaIniciado.cep_instEnsino <> item.cep_instEnsino Or itemJaIniciado.uf_instEnsino <> item.uf_instEnsino Then fazAlteracao = 1
                                    If itemJaIniciado.cnpjAgntInteg_ageIntegracao <> item.cnpjAgntInteg_ageIntegracao Then fazAlteracao = 1
                                    If itemJaIniciado.cpfSupervisor <> item.cpfSupervisor Then fazAlteracao = 1
                                    If fazAlteracao = 1 Then
                                        Dim mapping As New S2306Mapping
                                        mapping.IDTrabalhador = item.IDTrabalhador
                                        mapping.IDOperacao = OperacaoEvento.INCLUSAO
                                        mapping.versaoEsocial = VersaoEsocial
                                        mapping.usuario = UsuarioBanco
                                        mapping.maquina = Environment.MachineName
                                        mapping.indRetif = 1
                                        mapping.nrRecibo = Nothing
                                        mapping.tpAmb = TipoAmbiente
                                        mapping.procEmi = 1
                                        mapping.verProc = VersaoAplicativoEsocial
                                        mapping.tpInsc = 1
                                        mapping.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                        mapping.Cpf = item.Cpf
                                        mapping.nmTrab = item.nmTrab
                                        mapping.IDTrabalhador = item.IDTrabalhador
                                        mapping.matricula = item.matricula
                                        mapping.codCateg = item.codCateg
                                        mapping.dtAlteracao = Convert.ToDateTime(data)
                                        mapping.natAtividade = item.natAtividade
                                        mapping.nmCargo = item.nmCargo
                                        mapping.CBOCargo = item.CBOCargo
                                        mapping.nmFuncao = item.nmFuncao
                                        mapping.CBOFuncao = item.CBOFuncao
                                        mapping.vrSalFx = item.vrSalFx
                                        mapping.undSalFixo = item.undSalFixo
                                        mapping.dscSalVar = item.dscSalVar
                                        mapping.tpRegPrev_infoDirigenteSindical = item.tpRegPrev_infoDirigenteSindical
                                        mapping.tpRegPrev_infoTrabCedido = item.tpRegPrev_infoTrabCedido
                                        mapping.indRemunCargo_infoMandElet = item.indRemunCargo_infoMandElet
                                        mapping.tpRegPrev_infoMandElet = item.tpRegPrev_infoMandElet
                                        mapping.natEstagio = item.natEstagio
                                        mapping.nivEstagio = item.nivEstagio
                                        mapping.areaAtuacao = item.areaAtuacao
                                        mapping.dtPrevTerm = item.dtPrevTerm
                                        mapping.cnpjInstEnsino_instEnsino = item.cnpjInstEnsino_instEnsino
                                        mapping.nmRazao_instEnsino = item.nmRazao_instEnsino
                                        mapping.dscLograd_instEnsino = item.dscLograd_instEnsino
                                        mapping.nrLograd_instEnsino = item.nrLograd_instEnsino
                                        mapping.bairro_instEnsino = item.bairro_instEnsino
                                        mapping.cep_instEnsino = item.cep_instEnsino
                                        mapping.codMunic_instEnsino = item.codMunic_instEnsino
                                        mapping.uf_instEnsino = item.uf_instEnsino
                                        mapping.cnpjAgntInteg_ageIntegracao = item.cnpjAgntInteg_ageIntegracao
                                        mapping.nrApol = item.nrApol
                                        mapping.cpfSupervisor = item.cpfSupervisor
                                        listagem.Add(mapping)
                                    End If
                                Else
                                    ' Reached when the S2306 record is not SUCESSO or is excluded.
                                    ' Only an accepted-and-excluded record continues; any other
                                    ' return type emits nothing here, and a REJEITADOS record is
                                    ' picked up by the second pass.
                                    Dim iniciaExclusao = itemJaIniciado.IDTipoRetorno = TipoRetorno.SUCESSO
                                    ' excluiu is tested with "= True" below, so False or Nothing
                                    ' ends this branch without a record.
                                    Dim excluiu = itemJaIniciado.excluido
                                    If iniciaExclusao = True And excluiu = True Then
                                        ' An accepted S2306 record that was later excluded no
                                        ' longer counts, so the comparison falls back to the
                                        ' worker's S2300 record under the same single-match rule.
                                        Dim existeInclusaoS2300 = listaS2300.Where(Function(x) x.matricula = item.matricula And x.Cpf = item.Cpf).SingleOrDefault
                                        If Not IsNothing(existeInclusaoS2300) Then
                                            Dim inciaInclusaoS2300 = existeInclusaoS2300.IDTipoRetorno = TipoRetorno.SUCESSO
                                            Dim moveuS2300 = existeInclusaoS2300.excluido <> True
                                            ' The S2300 record must itself be SUCESSO and not
                                            ' excluded, as in the other branches.
                                            If inciaInclusaoS2300 = True And moveuS2300 = True Then
                                                Dim fazAlteracao As Integer = 0
                                                ' Same field checks, now against the S2300 record
                                                ' found through the excluded S2306 record.
                                                If existeInclusaoS2300.codCateg <> item.codCateg Then fazAlteracao = 1
                                                If existeInclusaoS2300.Cpf <> item.Cpf Or existeInclusaoS2300.matricula <> item.matricula Then fazAlteracao = 1
                                                If existeInclusaoS2300.natAtividade <> item.natAtividade Then fazAlteracao = 1
                                                If existeInclusaoS2300.nmCargo <> item.nmCargo Or existeInclusaoS2300.CBOCargo <> item.CBOCargo Or existeInclusaoS2300.nmFuncao <> item.nmFuncao Or existeInclusaoS2300.CBOFuncao <> item.CBOFuncao Then fazAlteracao = 1
                                                If existeInclusaoS2300.vrSalFx <> item.vrSalFx Or existeInclusaoS2300.undSalFixo <> item.undSalFixo Then fazAlteracao = 1
                                                If existeInclusaoS2300.dscSalVar <> item.dscSalVar Then fazAlteracao = 1
                                                If existeInclusaoS2300.tpRegPrev_infoDirigenteSindical <> item.tpRegPrev_infoDirigenteSindical Then fazAlteracao = 1
                                                If existeInclusaoS2300.tpRegPrev_infoMandElet <> item.tpRegPrev_infoMandElet Then fazAlteracao = 1
                                                If existeInclusaoS2300.indRemunCargo_infoMandElet <> item.indRemunCargo_infoMandElet Then fazAlteracao = 1
                                                If existeInclusaoS2300.nivEstagio <> item.nivEstagio Or existeInclusaoS2300.natEstagio <> item.natEstagio Or existeInclusaoS2300.areaAtuacao <> item.areaAtuacao Or existeInclusaoS2300.nrApol <> item.nrApol Or existeInclusaoS2300.dtPrevTerm <> item.dtPrevTerm Then fazAlteracao = 1
                                                If existeInclusaoS2300.codMunic_instEnsino <> item.codMunic_instEnsino Or existeInclusaoS2300.cnpjInstEnsino_instEnsino <> item.cnpjInstEnsino_instEnsino Or existeInclusaoS2300.nmRazao_instEnsino <> item.nmRazao_instEnsino Or existeInclusaoS2300.dscLograd_instEnsino <> item.dscLograd_instEnsino Or existeInclusaoS2300.nrLograd_instEnsino <> item.nrLograd_instEnsino Or existeInclusaoS2300.bairro_instEnsino <> item.bairro_instEnsino Or existeInclusaoS2300.cep_instEnsino <> item.cep_instEnsino Or existeInclusaoS2300.uf_instEnsino <> item.uf_instEnsino Then fazAlteracao = 1
                                                If existeInclusaoS2300.cnpjAgntInteg_ageIntegracao <> item.cnpjAgntInteg_ageIntegracao Then fazAlteracao = 1
                                                If existeInclusaoS2300.cpfSupervisor <> item.cpfSupervisor Then fazAlteracao = 1
                                                ' The record is built the same way as in the other
                                                ' branches, from the payroll row and the shared
                                                ' date.
                                                If fazAlteracao = 1 Then
                                                    Dim mapping As New S2306Mapping
                                                    mapping.IDTrabalhador = item.IDTrabalhador
                                                    mapping.IDOperacao = OperacaoEvento.INCLUSAO
                                                    mapping.versaoEsocial = VersaoEsocial
                                                    mapping.usuario = UsuarioBanco
                                                    mapping.maquina = Environment.MachineName
                                                    mapping.indRetif = 1
                                                    mapping.nrRecibo = Nothing
                                                    mapping.tpAmb = TipoAmbiente
                                                    mapping.procEmi = 1
                                                    mapping.verProc = VersaoAplicativoEsocial
                                                    mapping.tpInsc = 1
                                                    mapping.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                                    mapping.Cpf = item.Cpf
                                                    mapping.nmTrab = item.nmTrab
                                                    mapping.IDTrabalhador = item.IDTrabalhador
                                                    mapping.matricula = item.matricula
                                                    mapping.codCateg = item.codCateg
                                                    mapping.dtAlteracao = Convert.ToDateTime(data)
                                                    mapping.natAtividade = item.natAtividade
                                                    mapping.nmCargo = item.nmCargo
                                                    mapping.CBOCargo = item.CBOCargo
                                                    mapping.nmFuncao = item.nmFuncao
                                                    mapping.CBOFuncao = item.CBOFuncao
                                                    mapping.vrSalFx = item.vrSalFx
                                                    mapping.undSalFixo = item.undSalFixo
                                                    mapping.dscSalVar = item.dscSalVar
                                                    mapping.tpRegPrev_infoDirigenteSindical = item.tpRegPrev_infoDirigenteSindical
                                                    mapping.tpRegPrev_infoTrabCedido = item.tpRegPrev_infoTrabCedido
                                                    mapping.indRemunCargo_infoMandElet = item.indRemunCargo_infoMandElet
                                                    mapping.tpRegPrev_infoMandElet = item.tpRegPrev_infoMandElet
                                                    mapping.natEstagio = item.natEstagio
                                                    mapping.nivEstagio = item.nivEstagio
                                                    mapping.areaAtuacao = item.areaAtuacao
                                                    mapping.dtPrevTerm = item.dtPrevTerm
                                                    mapping.cnpjInstEnsino_instEnsino = item.cnpjInstEnsino_instEnsino
                                                    mapping.nmRazao_instEnsino = item.nmRazao_instEnsino
                                                    mapping.dscLograd_instEnsino = item.dscLograd_instEnsino
                                                    mapping.nrLograd_instEnsino = item.nrLograd_instEnsino
                                                    mapping.bairro_instEnsino = item.bairro_instEnsino
                                                    mapping.cep_instEnsino = item.cep_instEnsino
                                                    mapping.codMunic_instEnsino = item.codMunic_instEnsino
                                                    mapping.uf_instEnsino = item.uf_instEnsino
                                                    mapping.cnpjAgntInteg_ageIntegracao = item.cnpjAgntInteg_ageIntegracao
                                                    mapping.nrApol = item.nrApol
                                                    mapping.cpfSupervisor = item.cpfSupervisor
                                                    listagem.Add(mapping)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                ' Second pass over the same payroll rows. A worker whose S2306 record is
                ' REJEITADOS is resent with current data, without any field comparison. The first
                ' pass never emits for such a worker, because that record fails both SUCESSO
                ' checks there, so the two passes do not both add the same worker.
                For Each item In lista

                    ' SingleOrDefault on matricula and Cpf: more than one S2306 record for a
                    ' worker throws here as well.
                    Dim movimento = listaESocial.Where(Function(x) x.matricula = item.matricula And x.Cpf = item.Cpf).SingleOrDefault
                    If Not IsNothing(movimento) Then
                        ' Only REJEITADOS triggers a resend; SUCESSO and other return types are
                        ' left to the first pass.
                        If movimento.IDTipoRetorno = TipoRetorno.REJEITADOS Then
                            Dim mapping As New S2306Mapping
                            mapping.IDTrabalhador = item.IDTrabalhador
                            mapping.IDOperacao = OperacaoEvento.INCLUSAO
                            mapping.versaoEsocial = VersaoEsocial
                            mapping.usuario = UsuarioBanco
                            mapping.maquina = Environment.MachineName
                            ' The resend is built as an original submission again, with indRetif 1
                            ' and no receipt.
                            mapping.indRetif = 1
                            mapping.nrRecibo = Nothing
                            mapping.tpAmb = TipoAmbiente
                            mapping.procEmi = 1
                            mapping.verProc = VersaoAplicativoEsocial
                            mapping.tpInsc = 1
                            mapping.nrInsc = Mid(CNPJEmpregador, 1, 8)
                            mapping.Cpf = item.Cpf
                            mapping.nmTrab = item.nmTrab
                            mapping.IDTrabalhador = item.IDTrabalhador
                            mapping.matricula = item.matricula
                            mapping.codCateg = item.codCateg
                            ' Uses the date of this run, not the date of the rejected record.
                            mapping.dtAlteracao = Convert.ToDateTime(data)
                            mapping.natAtividade = item.natAtividade
                            mapping.nmCargo = item.nmCargo
                            mapping.CBOCargo = item.CBOCargo
                            mapping.nmFuncao = item.nmFuncao
                            mapping.CBOFuncao = item.CBOFuncao
                            mapping.vrSalFx = item.vrSalFx
                            mapping.undSalFixo = item.undSalFixo
                            mapping.dscSalVar = item.dscSalVar
                            mapping.tpRegPrev_infoDirigenteSindical = item.tpRegPrev_infoDirigenteSindical
                            mapping.tpRegPrev_infoTrabCedido = item.tpRegPrev_infoTrabCedido
                            mapping.indRemunCargo_infoMandElet = item.indRemunCargo_infoMandElet
                            mapping.tpRegPrev_infoMandElet = item.tpRegPrev_infoMandElet
                            mapping.natEstagio = item.natEstagio
                            mapping.nivEstagio = item.nivEstagio
                            mapping.areaAtuacao = item.areaAtuacao
                            mapping.dtPrevTerm = item.dtPrevTerm
                            mapping.cnpjInstEnsino_instEnsino = item.cnpjInstEnsino_instEnsino
                            mapping.nmRazao_instEnsino = item.nmRazao_instEnsino
                            mapping.dscLograd_instEnsino = item.dscLograd_instEnsino
                            mapping.nrLograd_instEnsino = item.nrLograd_instEnsino
                            mapping.bairro_instEnsino = item.bairro_instEnsino
                            mapping.cep_instEnsino = item.cep_instEnsino
                            mapping.codMunic_instEnsino = item.codMunic_instEnsino
                            mapping.uf_instEnsino = item.uf_instEnsino
                            mapping.cnpjAgntInteg_ageIntegracao = item.cnpjAgntInteg_ageIntegracao
                            mapping.nrApol = item.nrApol
                            mapping.cpfSupervisor = item.cpfSupervisor
                            listagem.Add(mapping)
                        End If
                    End If

                Next

            Else
                ' Receipt mode: each grid row names a receipt. The S2306 record holding that
                ' receipt supplies the matricula used to find the current payroll row.
                For Each item In listaNumeroRecibo
                    ' Looks up by numeroRecibo alone. When no S2306 record carries the receipt,
                    ' movimento is Nothing and reading its matricula on the next line throws into
                    ' the Catch. Two records sharing a receipt also throw here.
                    Dim movimento = listaESocial.Where(Function(s) s.numeroRecibo = item.numeroRecibo).SingleOrDefault
                    ' The payroll row is found by matricula only, unlike the matricula-and-Cpf
                    ' match of the other mode. Two payroll rows with that matricula throw.
                    Dim infoMovimento = lista.Where(Function(s) s.matricula = movimento.matricula).SingleOrDefault
                    ' A receipt whose worker is not in the payroll list produces no record and no
                    ' error.
                    If Not IsNothing(infoMovimento) Then
                        Dim mapping As New S2306Mapping
                        ' IDTipoRetorno on the outgoing record is set only in this path, to
                        ' SUCESSO.
                        mapping.IDTipoRetorno = TipoRetorno.SUCESSO
                        ' indRetif 2 with nrRecibo set marks a rectification of the event
                        ' identified by that receipt. The current payroll data is sent whether or
                        ' not anything changed.
                        mapping.indRetif = 2
                        mapping.nrRecibo = movimento.numeroRecibo
                        mapping.procEmi = 1
                        mapping.verProc = VersaoAplicativoEsocial
                        mapping.versaoEsocial = VersaoEsocial
                        mapping.tpInsc = 1
                        mapping.tpAmb = TipoAmbiente
                        mapping.nrInsc = Mid(CNPJEmpregador, 1, 8)
                        mapping.IDOperacao = OperacaoEvento.INCLUSAO
                        mapping.usuario = UsuarioBanco
                        mapping.maquina = Environment.MachineName
                        mapping.Cpf = infoMovimento.Cpf
                        mapping.nmTrab = infoMovimento.nmTrab
                        mapping.IDTrabalhador = infoMovimento.IDTrabalhador
                        mapping.matricula = infoMovimento.matricula
                        mapping.codCateg = infoMovimento.codCateg
                        ' A rectification carries the date chosen for this run, not the date of
                        ' the event it rectifies.
                        mapping.dtAlteracao = Convert.ToDateTime(data)
                        mapping.natAtividade = infoMovimento.natAtividade
                        mapping.nmCargo = infoMovimento.nmCargo
                        mapping.CBOCargo = infoMovimento.CBOCargo
                        mapping.nmFuncao = infoMovimento.nmFuncao
                        mapping.CBOFuncao = infoMovimento.CBOFuncao
                        mapping.vrSalFx = infoMovimento.vrSalFx
                        mapping.undSalFixo = infoMovimento.undSalFixo
                        mapping.dscSalVar = infoMovimento.dscSalVar
                        mapping.tpRegPrev_infoDirigenteSindical = infoMovimento.tpRegPrev_infoDirigenteSindical
                        ' tpRegPrev_infoTrabCedido is copied here as well, so every path sends it
                        ' even though no path compares it.
                        mapping.tpRegPrev_infoTrabCedido = infoMovimento.tpRegPrev_infoTrabCedido
                        mapping.indRemunCargo_infoMandElet = infoMovimento.indRemunCargo_infoMandElet
                        mapping.tpRegPrev_infoMandElet = infoMovimento.tpRegPrev_infoMandElet
                        mapping.natEstagio = infoMovimento.natEstagio
                        mapping.nivEstagio = infoMovimento.nivEstagio
                        mapping.areaAtuacao = infoMovimento.areaAtuacao
                        mapping.dtPrevTerm = infoMovimento.dtPrevTerm
                        mapping.cnpjInstEnsino_instEnsino = infoMovimento.cnpjInstEnsino_instEnsino
                        mapping.nmRazao_instEnsino = infoMovimento.nmRazao_instEnsino
                        mapping.dscLograd_instEnsino = infoMovimento.dscLograd_instEnsino
                        mapping.nrLograd_instEnsino = infoMovimento.nrLograd_instEnsino
                        mapping.bairro_instEnsino = infoMovimento.bairro_instEnsino
                        mapping.cep_instEnsino = infoMovimento.cep_instEnsino
                        mapping.codMunic_instEnsino = infoMovimento.codMunic_instEnsino
                        mapping.uf_instEnsino = infoMovimento.uf_instEnsino
                        mapping.cnpjAgntInteg_ageIntegracao = infoMovimento.cnpjAgntInteg_ageIntegracao
                        mapping.nrApol = infoMovimento.nrApol
                        mapping.cpfSupervisor = infoMovimento.cpfSupervisor
                        ' Receipt records are added in the order of listaNumeroRecibo, at most one
                        ' per receipt.
                        listagem.Add(mapping)
                    End If
                Next
            End If

            ' The list is empty when nothing qualified. Callers receive Nothing only from the
            ' Catch below.
            Return listagem

        Catch ex As Exception
            ' Any exception is shown with its full text in a message box, including the
            ' SingleOrDefault, lookup and date parsing failures above. The call therefore blocks
            ' until a user dismisses it.
            MsgBox(ex.ToString)
            ' Returns Nothing instead of a partial list, discarding records built before the
            ' failure, so callers must test for Nothing before iterating.
            Return Nothing
        End Try

    End Function

End Class
