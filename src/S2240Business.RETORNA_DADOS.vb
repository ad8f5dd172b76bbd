' Builds the S2240Mapping records for a worker-and-risk send. It reads payroll rows through
' ListFolha and already-sent records through ListESocial, both fetched once at the start from new
' S2240Business instances. Without receipts, each payroll row becomes a record unless sent records
' for the same worker and risk block it. With receipts, each one is traced through GetIdesocial
' back to its payroll row, and that row is rebuilt. Every path fills a mapping the same way: fixed
' header values and [Shared] settings, then worker fields, then harmful agents with their
' protective equipment and responsible persons, each child list filtered again by worker and risk.
' Child fields are copied only when the agent code, tpAval, utilizEPC, utilizEPI or ideOC allow
' it, so a skipped field keeps the new object's default.
Imports System.Windows.Forms
Imports BraleLio.Funcoes

Partial Public Class S2240Business

    ''' <summary>
    ''' Returns one S2240Mapping per payroll worker-and-risk row to be sent. listaNumeroRecibo
    ''' selects the mode. Nothing builds from payroll and skips what was already sent, while a list
    ''' rebuilds only the rows behind the chosen receipts. An error is passed on to the caller.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional ByVal listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2240Mapping)

        ' The bare Throw in the Catch rethrows the same exception with its original stack trace,
        ' so this Try adds no handling of its own. A failure partway through a loop discards the
        ' partly filled lista, and the caller gets no partial result.
        Try

            ' This result list is shared by every mode and is only ever appended to. Its order
            ' follows listaMapping in the payroll modes and listaNumeroRecibo in the receipt mode.
            Dim lista As New List(Of S2240Mapping)

            ' Read once per call, before the mode is chosen, and consulted only by the payroll
            ' modes. When it is empty, every payroll row goes through the first loop. Otherwise
            ' each payroll row is checked against it by worker and risk.
            Dim listaEsocial = New S2240Business().ListESocial()
            ' These are the source rows for every mode. Each row carries its own child lists
            ' (listaAgNoc, listaRespReg and, per agent, listaEpcEpi), which the loops below copy
            ' into newly created objects instead of putting the payroll objects into the result.
            Dim listaMapping = New S2240Business().ListFolha()

            ' Only Nothing selects the payroll modes. An empty listaNumeroRecibo goes to the
            ' receipt branch, loops zero times and returns an empty list.
            If IsNothing(listaNumeroRecibo) Then
                ' With no sent records at all, nothing can block a row, so every payroll row is
                ' built. Example: three payroll rows and an empty listaEsocial give three
                ' mappings, in payroll order.
                If listaEsocial.Count = 0 Then
                    For Each itemBusiness In listaMapping
                        Dim itemMapping = New S2240Mapping
                        ' These three header values are the same in every branch, including the
                        ' receipt mode. A rebuilt record therefore also starts as an Incluir with
                        ' no nrRecibo.
                        itemMapping.IDOperacao = AcaoTela.Incluir
                        itemMapping.indRetif = 1
                        itemMapping.nrRecibo = Nothing

                        ' Environment, versions and user are read from [Shared] at the moment each
                        ' mapping is built. A change to [Shared] between two calls affects only
                        ' the records built after it.
                        itemMapping.tpAmb = [Shared].TipoAmbiente
                        itemMapping.procEmi = 1

                        itemMapping.verProc = [Shared].VersaoAplicativoEsocial
                        itemMapping.versaoEsocial = [Shared].VersaoEsocial

                        itemMapping.Usuario = [Shared].UsuarioBanco
                        ' Taken from the machine running this code, not from the payroll row, so
                        ' the same payroll data built on two machines differs in this field.
                        itemMapping.Maquina = Environment.MachineName

                        itemMapping.tpInsc = 1
                        ' Mid is 1-based and keeps the first eight characters of
                        ' [Shared].CNPJEmpregador. Example: the 14-character value ABCDEFGH000123
                        ' gives ABCDEFGH.
                        itemMapping.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                        'Eventos
                        itemMapping.IDTrabalhador = itemBusiness.IDTrabalhador
                        ' IDTrabalhador and IDRisco form the pair that keys everything in this
                        ' method: the sent-record checks, the receipt lookup and the filter on
                        ' every child list below.
                        itemMapping.IDRisco = itemBusiness.IDRisco

                        itemMapping.nmTrab = itemBusiness.nmTrab
                        itemMapping.cpf = itemBusiness.cpf
                        itemMapping.matricula = itemBusiness.matricula
                        ' codCateg is copied only when matricula is Nothing or empty. Example: a
                        ' row with matricula 123 leaves codCateg unset even if payroll has one,
                        ' while a row with matricula "" gets payroll's codCateg.
                        If String.IsNullOrEmpty(itemMapping.matricula) Then
                            itemMapping.codCateg = itemBusiness.codCateg
                        End If
                        itemMapping.dtIniCondicao = itemBusiness.dtIniCondicao

                        ' The environment fields are copied without checks. infoAmb_tpInsc and
                        ' infoAmb_nrInsc come from the payroll row, not from the employer values
                        ' used for tpInsc and nrInsc above.
                        itemMapping.localAmb = itemBusiness.localAmb
                        itemMapping.dscSetor = itemBusiness.dscSetor
                        itemMapping.infoAmb_tpInsc = itemBusiness.infoAmb_tpInsc
                        itemMapping.infoAmb_nrInsc = itemBusiness.infoAmb_nrInsc
                        itemMapping.dscAtivDes = itemBusiness.dscAtivDes

                        ' A new list is built for every mapping and is assigned even when nothing
                        ' matches. The mapping's listaAgNoc is therefore an empty list rather than
                        ' Nothing.
                        Dim listaAgNo As New List(Of S2240AgNoc)
                        For Each itemAgNoBusiness In itemBusiness.listaAgNoc

                            ' A child agent is taken only when both its worker and its risk match
                            ' the parent row. A child that belongs to another pair is skipped,
                            ' even though it sits in this row's list.
                            Dim ok As Boolean? = (itemBusiness.IDTrabalhador = itemAgNoBusiness.IDTrabalhador)
                            Dim ok1 As Boolean? = (itemBusiness.IDRisco = itemAgNoBusiness.IDRisco)
                            ' The If operator yields one of its two literals, so ok ends as a
                            ' plain True or False and the test below always gets a definite value.
                            ok = If(ok AndAlso ok1, True, False)

                            If ok Then
                                Dim itemAgNo As New S2240AgNoc

                                itemAgNo.IDTrabalhador = itemAgNoBusiness.IDTrabalhador
                                itemAgNo.IDRisco = itemAgNoBusiness.IDRisco

                                itemAgNo.IDAgNoc = itemAgNoBusiness.IDAgNoc
                                itemAgNo.codAgNoc = itemAgNoBusiness.codAgNoc

                                ' dscAgNoc is copied only for the codes listed here, compared as
                                ' exact strings. Any other code, for example 02.01.014 or
                                ' 09.01.001, leaves dscAgNoc unset whatever payroll holds.
                                If itemAgNo.codAgNoc = "01.01.001" Or
                                        itemAgNo.codAgNoc = "01.02.001" Or
                                        itemAgNo.codAgNoc = "01.03.001" Or
                                        itemAgNo.codAgNoc = "01.04.001" Or
                                        itemAgNo.codAgNoc = "01.05.001" Or
                                        itemAgNo.codAgNoc = "01.06.001" Or
                                        itemAgNo.codAgNoc = "01.07.001" Or
                                        itemAgNo.codAgNoc = "01.08.001" Or
                                        itemAgNo.codAgNoc = "01.09.001" Or
                                        itemAgNo.codAgNoc = "01.10.001" Or
                                         itemAgNo.codAgNoc = "01.12.001" Or
                                        itemAgNo.codAgNoc = "01.13.001" Or
                                        itemAgNo.codAgNoc = "01.14.001" Or
                                        itemAgNo.codAgNoc = "01.15.001" Or
                                        itemAgNo.codAgNoc = "01.16.001" Or
                                        itemAgNo.codAgNoc = "01.17.001" Or
                                           itemAgNo.codAgNoc = "01.18.001" Or
                                        itemAgNo.codAgNoc = "05.01.001" Then
                                    itemAgNo.dscAgNoc = itemAgNoBusiness.dscAgNoc
                                End If

                                ' For 09.01.001, tpAval is not copied and keeps the new
                                ' S2240AgNoc's default. Every later tpAval test reads itemAgNo
                                ' rather than payroll, so that default decides whether intConc,
                                ' limTol, unMed and tecMedicao are copied.
                                If itemAgNo.codAgNoc <> "09.01.001" Then
                                    itemAgNo.tpAval = itemAgNoBusiness.tpAval
                                End If

                                ' Example: tpAval 1 copies intConc, unMed and tecMedicao. tpAval 2
                                ' copies none of them, even if payroll holds values.
                                If itemAgNo.tpAval = 1 Then 'Nota 3: Preenchimento obrigatório se tpAval = [1].
                                    itemAgNo.intConc = itemAgNoBusiness.intConc
                                End If

                                ' limTol needs both tpAval = 1 and one of the two codes. Example:
                                ' code 02.01.014 with tpAval 1 gets limTol but, not being in the
                                ' list above, no dscAgNoc. Code 01.18.001 with tpAval 1 gets both.
                                If itemAgNo.tpAval = 1 And (itemAgNo.codAgNoc = "01.18.001" Or itemAgNo.codAgNoc = "02.01.014") Then itemAgNo.limTol = itemAgNoBusiness.limTol 'Nota 4: Preenchimento obrigatório para a Ficha Alteração do SESMT – modelo SEST (codAgNoc igual a ‘01.18.001’ ou ‘02.01.014’) e tpAval = [1].
                                ' unMed and tecMedicao share the plain tpAval = 1 test with
                                ' intConc, so all three are copied together or not at all.
                                If itemAgNo.tpAval = 1 Then itemAgNo.unMed = itemAgNoBusiness.unMed 'Nota 5. Preenchimento obrigatório se tpAval = [1].
                                If itemAgNo.tpAval = 1 Then itemAgNo.tecMedicao = itemAgNoBusiness.tecMedicao 'Nota 6. Preenchimento obrigatório se tpAval = [1].

                                ' utilizEPC and utilizEPI are skipped together for 09.01.001. For
                                ' that code, eficEpc, eficEpi, the equipment list and the detail
                                ' fields below all depend on the new object's defaults instead of
                                ' payroll.
                                If itemAgNo.codAgNoc <> "09.01.001" Then
                                    itemAgNo.utilizEPC = itemAgNoBusiness.utilizEPC 'Nota 7. Obrigatório para todos os agentes de risco, exceto 09.01.001.
                                    ' eficEpc follows utilizEPC only, and eficEpi follows
                                    ' utilizEPI only, so an agent can carry one efficiency value
                                    ' without the other.
                                    If itemAgNo.utilizEPC = "2" Then itemAgNo.eficEpc = itemAgNoBusiness.eficEpc 'Nota 7. Obrigatório se utilizEPC = [2].

                                    itemAgNo.utilizEPI = itemAgNoBusiness.utilizEPI 'Nota 7 - Obrigatório para todos os agentes de risco, exceto 09.01.001.
                                    If itemAgNo.utilizEPI = "2" Then itemAgNo.eficEpi = itemAgNoBusiness.eficEpi 'Nota 7. Obrigatório se utilizEPI = [2].
                                End If

                                ' This list is always assigned to the agent below. listaEpcEpi is
                                ' therefore an empty list rather than Nothing when utilizEPI is
                                ' not 2 or no equipment row matches.
                                Dim listaOrgas As New List(Of S2240EpcEpi)
                                ' The same utilizEPI value 2 that gates eficEpi gates both this
                                ' list and the six detail fields after it, so all of them are
                                ' copied under one condition.
                                If itemAgNo.utilizEPI = 2 Then
                                    For Each itemBuiness In itemAgNoBusiness.listaEpcEpi

                                        ' Each equipment row must match the parent payroll row's
                                        ' worker and risk and also this agent's IDAgNoc. Example:
                                        ' a row with the right worker and risk but another agent's
                                        ' IDAgNoc is left out.
                                        Dim ok3 As Boolean? = (itemBusiness.IDTrabalhador = itemBuiness.IDTrabalhador)
                                        Dim ok4 As Boolean? = (itemBusiness.IDRisco = itemBuiness.IDRisco)
                                        ok3 = If(ok3 AndAlso ok4, True, False)

                                        Dim ok5 As Boolean? = (itemAgNoBusiness.IDAgNoc = itemBuiness.IDAgNoc)
                                        ok3 = If(ok3 AndAlso ok5, True, False)

                                        If ok3 Then
                                            Dim item = New S2240EpcEpi
                                            item.IDTrabalhador = itemBuiness.IDTrabalhador
                                            item.IDRisco = itemBuiness.IDRisco
                                            item.IDAgNoc = itemBuiness.IDAgNoc
                                            item.IDEpi = itemBuiness.IDEpi

                                            ' docAval and dscEPI are copied as they are for every
                                            ' matching row, with no test on docAval or on their
                                            ' content.
                                            item.docAval = itemBuiness.docAval
                                            item.dscEPI = itemBuiness.dscEPI 'Nota 8 - Preenchimento previsto somente se utilizEPI = [1] e docAval = [9999]. Campo obrigatório, não nulo e não vazio se os critérios de preenchimento forem atendidos.
                                            listaOrgas.Add(item)

                                        End If

                                    Next
                                End If

                                'Nota 8 - Preenchimento previsto somente se utilizEPI = [1] e docAval = [9999]. Campo obrigatório, não nulo e não vazio se os critérios de preenchimento forem atendidos.
                                itemAgNo.listaEpcEpi = listaOrgas

                                If itemAgNo.utilizEPI = 2 Then
                                    ' These six fields are copied only when utilizEPI is 2.
                                    ' Otherwise they keep the defaults of the new S2240AgNoc.
                                    itemAgNo.medProtecao = itemAgNoBusiness.medProtecao
                                    itemAgNo.condFuncto = itemAgNoBusiness.condFuncto
                                    itemAgNo.usoInint = itemAgNoBusiness.usoInint
                                    itemAgNo.przValid = itemAgNoBusiness.przValid
                                    itemAgNo.periodicTroca = itemAgNoBusiness.periodicTroca
                                    itemAgNo.higienizacao = itemAgNoBusiness.higienizacao
                                End If

                                'Add 
                                listaAgNo.Add(itemAgNo)

                            End If
                        Next
                        'Atribui a lista de agentes nocivos no item do Mapping
                        itemMapping.listaAgNoc = listaAgNo

                        ' Like the agent list, this list is always assigned. The mapping's
                        ' listaRespReg is therefore empty rather than Nothing when payroll has
                        ' none or none match.
                        Dim listaResponsavel As New List(Of S2240RespReg)

                        'Adiciona Responsável em Perfil Profissional
                        If Not IsNothing(itemBusiness.listaRespReg) Then
                            ' A Nothing listaRespReg in payroll leaves the list empty. Each entry
                            ' that is present is filtered again by worker and risk.
                            For Each itemResponsavel As S2240RespReg In itemBusiness.listaRespReg

                                Dim ok2 As Boolean? = (itemBusiness.IDTrabalhador = itemResponsavel.IDTrabalhador)
                                Dim ok3 As Boolean? = (itemBusiness.IDRisco = itemResponsavel.IDRisco)
                                ok2 = If(ok2 AndAlso ok3, True, False)

                                If ok2 Then
                                    Dim item = New S2240RespReg
                                    item.IDTrabalhador = itemResponsavel.IDTrabalhador
                                    item.IDRisco = itemResponsavel.IDRisco
                                    'Nota 2 - Preenchimento previsto somente se não for conhecido um técnico responsável ou refutar a permanência do mesmo
                                    item.cpfResp = itemResponsavel.cpfResp
                                    ' ideOC is always copied. dscOC is copied only when ideOC
                                    ' equals 9, while nrOC and ufOC are copied for every value.
                                    ' Example: ideOC 1 gives nrOC and ufOC but no dscOC.
                                    item.ideOC = itemResponsavel.ideOC

                                    If item.ideOC = 9 Then item.dscOC = itemResponsavel.dscOC 'Nota 3. 
                                    item.nrOC = itemResponsavel.nrOC
                                    item.ufOC = itemResponsavel.ufOC

                                    listaResponsavel.Add(item)

                                End If

                            Next
                        End If

                        'Atribui a lista 
                        itemMapping.listaRespReg = listaResponsavel

                        ' This is the last field set before the mapping is appended, so every
                        ' mapping in lista is complete when it is added.
                        itemMapping.obsCompl = itemBusiness.obsCompl

                        ' There is one mapping per payroll row, even when the row has no matching
                        ' agents or responsible persons.
                        lista.Add(itemMapping)

                    Next

                Else
                    'listaEsocial.count
                    For Each itemBusiness In listaMapping

                        'Aqui filtra tudo que já foi gerado
                        Dim qtdTotal = listaEsocial.Where(Function(lnq) (lnq.IDTrabalhador = itemBusiness.IDTrabalhador And lnq.IDRisco = itemBusiness.IDRisco)).Count

                        'Se nao foi gerado 
                        If qtdTotal = 0 Then

                            ' Reached only when qtdTotal is zero. That count scans the whole
                            ' listaEsocial once per payroll row and uses And, which evaluates both
                            ' comparisons. Example: 200 payroll rows against 1,000 sent records
                            ' mean 200 full scans of 1,000 items each.
                            Dim itemMapping = New S2240Mapping
                            ' From here the record is filled exactly as in the loop used when
                            ' listaEsocial is empty. A change to the field rules must be made in
                            ' every copy of this construction, including the two below, or the
                            ' modes will produce different records for the same payroll row.
                            itemMapping.IDOperacao = AcaoTela.Incluir
                            itemMapping.indRetif = 1
                            itemMapping.nrRecibo = Nothing

                            itemMapping.tpAmb = [Shared].TipoAmbiente
                            itemMapping.procEmi = 1

                            itemMapping.verProc = [Shared].VersaoAplicativoEsocial
                            itemMapping.versaoEsocial = [Shared].VersaoEsocial

                            itemMapping.Usuario = [Shared].UsuarioBanco
                            itemMapping.Maquina = Environment.MachineName

                            itemMapping.tpInsc = 1
                            ' Example with a short value: ABC gives ABC, because Mid returns
                            ' whatever remains when the requested length runs past the end.
                            itemMapping.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                            'Eventos
                            itemMapping.IDTrabalhador = itemBusiness.IDTrabalhador
                            itemMapping.IDRisco = itemBusiness.IDRisco

                            itemMapping.nmTrab = itemBusiness.nmTrab
                            itemMapping.cpf = itemBusiness.cpf
                            itemMapping.matricula = itemBusiness.matricula
                            ' Example: matricula Nothing and codCateg 101 in payroll give codCateg
                            ' 101 here, while matricula 55 leaves codCateg unset.
                            If String.IsNullOrEmpty(itemMapping.matricula) Then
                                itemMapping.codCateg = itemBusiness.codCateg
                            End If
                            itemMapping.dtIniCondicao = itemBusiness.dtIniCondicao

                            itemMapping.localAmb = itemBusiness.localAmb
                            itemMapping.dscSetor = itemBusiness.dscSetor
                            itemMapping.infoAmb_tpInsc = itemBusiness.infoAmb_tpInsc
                            itemMapping.infoAmb_nrInsc = itemBusiness.infoAmb_nrInsc
                            itemMapping.dscAtivDes = itemBusiness.dscAtivDes

                            Dim listaAgNo As New List(Of S2240AgNoc)
                            ' The payroll row's whole agent list is walked, and entries of other
                            ' worker-risk pairs are dropped by the test below. The copied agents
                            ' keep the order of the payroll list.
                            For Each itemAgNoBusiness In itemBusiness.listaAgNoc

                                Dim ok As Boolean? = (itemBusiness.IDTrabalhador = itemAgNoBusiness.IDTrabalhador)
                                Dim ok1 As Boolean? = (itemBusiness.IDRisco = itemAgNoBusiness.IDRisco)
                                ok = If(ok AndAlso ok1, True, False)

                                If ok Then

                                    Dim itemAgNo As New S2240AgNoc

                                    itemAgNo.IDTrabalhador = itemAgNoBusiness.IDTrabalhador
                                    itemAgNo.IDRisco = itemAgNoBusiness.IDRisco

                                    itemAgNo.IDAgNoc = itemAgNoBusiness.IDAgNoc
                                    itemAgNo.codAgNoc = itemAgNoBusiness.codAgNoc

                                    ' Example: codes 01.05.001 and 05.01.001 get their
                                    ' description. Code 03.01.001 does not, because only these
                                    ' exact strings are accepted.
                                    If itemAgNo.codAgNoc = "01.01.001" Or
                                        itemAgNo.codAgNoc = "01.02.001" Or
                                        itemAgNo.codAgNoc = "01.03.001" Or
                                        itemAgNo.codAgNoc = "01.04.001" Or
                                        itemAgNo.codAgNoc = "01.05.001" Or
                                        itemAgNo.codAgNoc = "01.06.001" Or
                                        itemAgNo.codAgNoc = "01.07.001" Or
                                        itemAgNo.codAgNoc = "01.08.001" Or
                                        itemAgNo.codAgNoc = "01.09.001" Or
                                        itemAgNo.codAgNoc = "01.10.001" Or
                                         itemAgNo.codAgNoc = "01.12.001" Or
                                        itemAgNo.codAgNoc = "01.13.001" Or
                                        itemAgNo.codAgNoc = "01.14.001" Or
                                        itemAgNo.codAgNoc = "01.15.001" Or
                                        itemAgNo.codAgNoc = "01.16.001" Or
                                        itemAgNo.codAgNoc = "01.17.001" Or
                                           itemAgNo.codAgNoc = "01.18.001" Or
                                        itemAgNo.codAgNoc = "05.01.001" Then
                                        itemAgNo.dscAgNoc = itemAgNoBusiness.dscAgNoc
                                    End If

                                    ' Example: code 09.01.001 with tpAval 1 in payroll still
                                    ' leaves itemAgNo.tpAval at its default. intConc, limTol,
                                    ' unMed and tecMedicao then depend on that default rather than
                                    ' on the 1 in payroll.
                                    If itemAgNo.codAgNoc <> "09.01.001" Then
                                        itemAgNo.tpAval = itemAgNoBusiness.tpAval
                                    End If

                                    If itemAgNo.tpAval = 1 Then 'Nota 3: Preenchimento obrigatório se tpAval = [1].
                                        itemAgNo.intConc = itemAgNoBusiness.intConc
                                    End If

                                    ' And is used rather than AndAlso, so both sides are
                                    ' evaluated. The outcome is the same here because every
                                    ' operand is a plain comparison.
                                    If itemAgNo.tpAval = 1 And (itemAgNo.codAgNoc = "01.18.001" Or itemAgNo.codAgNoc = "02.01.014") Then itemAgNo.limTol = itemAgNoBusiness.limTol 'Nota 4: Preenchimento obrigatório para a Ficha Alteração do SESMT – modelo SEST (codAgNoc igual a ‘01.18.001’ ou ‘02.01.014’) e tpAval = [1].
                                    If itemAgNo.tpAval = 1 Then itemAgNo.unMed = itemAgNoBusiness.unMed 'Nota 5. Preenchimento obrigatório se tpAval = [1].
                                    If itemAgNo.tpAval = 1 Then itemAgNo.tecMedicao = itemAgNoBusiness.tecMedicao 'Nota 6. Preenchimento obrigatório se tpAval = [1].

                                    If itemAgNo.codAgNoc <> "09.01.001" Then
                                        itemAgNo.utilizEPC = itemAgNoBusiness.utilizEPC 'Nota 7. Obrigatório para todos os agentes de risco, exceto 09.01.001.
                                        ' Example: utilizEPC "2" copies eficEpc, while utilizEPC
                                        ' "1" leaves eficEpc unset whatever payroll holds.
                                        If itemAgNo.utilizEPC = "2" Then itemAgNo.eficEpc = itemAgNoBusiness.eficEpc 'Nota 7. Obrigatório se utilizEPC = [2].

                                        itemAgNo.utilizEPI = itemAgNoBusiness.utilizEPI 'Nota 7 - Obrigatório para todos os agentes de risco, exceto 09.01.001.
                                        If itemAgNo.utilizEPI = "2" Then itemAgNo.eficEpi = itemAgNoBusiness.eficEpi 'Nota 7. Obrigatório se utilizEPI = [2].
                                    End If


                                    Dim listaOrgas As New List(Of S2240EpcEpi)
                                    ' Example: an agent with utilizEPI 2 and three equipment rows
                                    ' for the row's worker and risk, two of them with its IDAgNoc,
                                    ' ends with a listaEpcEpi of two items. With utilizEPI 1 it
                                    ' ends with an empty list, even if payroll had rows.
                                    If itemAgNo.utilizEPI = 2 Then
                                        For Each itemBuiness In itemAgNoBusiness.listaEpcEpi

                                            ' The worker and risk checked here are those of the
                                            ' payroll row itemBusiness, while the agent ID comes
                                            ' from itemAgNoBusiness. Both levels must agree for an
                                            ' equipment row to be copied.
                                            Dim ok3 As Boolean? = (itemBusiness.IDTrabalhador = itemBuiness.IDTrabalhador)
                                            Dim ok4 As Boolean? = (itemBusiness.IDRisco = itemBuiness.IDRisco)
                                            ok3 = If(ok3 AndAlso ok4, True, False)

                                            Dim ok5 As Boolean? = (itemAgNoBusiness.IDAgNoc = itemBuiness.IDAgNoc)
                                            ok3 = If(ok3 AndAlso ok5, True, False)

                                            If ok3 Then
                                                Dim item = New S2240EpcEpi
                                                item.IDTrabalhador = itemBuiness.IDTrabalhador
                                                item.IDRisco = itemBuiness.IDRisco
                                                item.IDAgNoc = itemBuiness.IDAgNoc
                                                item.IDEpi = itemBuiness.IDEpi

                                                item.docAval = itemBuiness.docAval
                                                item.dscEPI = itemBuiness.dscEPI 'Nota 8 - Preenchimento previsto somente se utilizEPI = [1] e docAval = [9999]. Campo obrigatório, não nulo e não vazio se os critérios de preenchimento forem atendidos.
                                                listaOrgas.Add(item)

                                            End If

                                        Next
                                    End If

                                    'Nota 8 - Preenchimento previsto somente se utilizEPI = [1] e docAval = [9999]. Campo obrigatório, não nulo e não vazio se os critérios de preenchimento forem atendidos.
                                    itemAgNo.listaEpcEpi = listaOrgas

                                    ' Same condition as the equipment list. With utilizEPI 2, both
                                    ' the six fields and the list are copied; with any other
                                    ' value, neither is.
                                    If itemAgNo.utilizEPI = 2 Then
                                        itemAgNo.medProtecao = itemAgNoBusiness.medProtecao
                                        itemAgNo.condFuncto = itemAgNoBusiness.condFuncto
                                        itemAgNo.usoInint = itemAgNoBusiness.usoInint
                                        itemAgNo.przValid = itemAgNoBusiness.przValid
                                        itemAgNo.periodicTroca = itemAgNoBusiness.periodicTroca
                                        itemAgNo.higienizacao = itemAgNoBusiness.higienizacao
                                    End If

                                    'Add 
                                    listaAgNo.Add(itemAgNo)

                                End If

                            Next
                            'Atribui a lista de agentes nocivos no item do Mapping
                            itemMapping.listaAgNoc = listaAgNo

                            ' A new list is created per mapping, so responsible persons from one
                            ' payroll row never end up in another row's mapping.
                            Dim listaResponsavel As New List(Of S2240RespReg)

                            'Adiciona Responsável em Perfil Profissional
                            If Not IsNothing(itemBusiness.listaRespReg) Then
                                ' Responsible persons are filtered only by worker and risk, not by
                                ' agent, so each one applies to the whole mapping rather than to a
                                ' single agent.
                                For Each itemResponsavel As S2240RespReg In itemBusiness.listaRespReg

                                    Dim ok2 As Boolean? = (itemBusiness.IDTrabalhador = itemResponsavel.IDTrabalhador)
                                    Dim ok3 As Boolean? = (itemBusiness.IDRisco = itemResponsavel.IDRisco)
                                    ok2 = If(ok2 AndAlso ok3, True, False)

                                    If ok2 Then
                                        Dim item = New S2240RespReg
                                        item.IDTrabalhador = itemResponsavel.IDTrabalhador
                                        item.IDRisco = itemResponsavel.IDRisco
                                        'Nota 2 - Preenchimento previsto somente se não for conhecido um técnico responsável ou refutar a permanência do mesmo
                                        item.cpfResp = itemResponsavel.cpfResp
                                        ' Example: ideOC 9 with dscOC filled gives dscOC, nrOC and
                                        ' ufOC. ideOC 4 gives nrOC and ufOC and leaves dscOC
                                        ' unset.
                                        item.ideOC = itemResponsavel.ideOC

                                        If item.ideOC = 9 Then item.dscOC = itemResponsavel.dscOC 'Nota 3. 
                                        item.nrOC = itemResponsavel.nrOC
                                        item.ufOC = itemResponsavel.ufOC

                                        'Adiciona na lista
                                        listaResponsavel.Add(item)

                                    End If

                                Next
                            End If

                            'Atribui a lista 
                            itemMapping.listaRespReg = listaResponsavel

                            ' Set last, as in the other copies, so the mapping is appended only
                            ' after all of its lists are in place.
                            itemMapping.obsCompl = itemBusiness.obsCompl

                            'Adiciona na Lista 
                            lista.Add(itemMapping)

                        Else

                            'Caso seja uma Exclusão 
                            Dim itemEnviado = listaEsocial.Where(Function(lnq) (lnq.IDTrabalhador = itemBusiness.IDTrabalhador And lnq.IDRisco = itemBusiness.IDRisco)).ToList

                            ' The records counted above exist, so itemEnviado is not empty here.
                            ' Several sent records may share this worker and risk. A record is
                            ' rebuilt only if every sent record for the pair has return type 2 or
                            ' is marked excluded. Any
                            ' other pair that was already sent is left out of the result.
                            If itemEnviado.All(Function(env) If(env.idTipoRetorno = TipoRetorno.REJEITADOS OrElse
                                (env.excluido = True), True, False)) Then

                                ' Example of the All test above: a pair with two sent records, one
                                ' REJEITADOS and one marked excluido, is rebuilt here. A pair with
                                ' one REJEITADOS record and one record of another return type that
                                ' is not excluded is skipped and never reaches this construction.
                                Dim itemMapping = New S2240Mapping
                                ' A rebuilt record gets the same Incluir operation and empty
                                ' nrRecibo as a first send. Nothing in the mapping links it to the
                                ' earlier sent records.
                                itemMapping.IDOperacao = AcaoTela.Incluir
                                itemMapping.indRetif = 1
                                itemMapping.nrRecibo = Nothing

                                itemMapping.tpAmb = [Shared].TipoAmbiente
                                itemMapping.procEmi = 1

                                itemMapping.verProc = [Shared].VersaoAplicativoEsocial
                                itemMapping.versaoEsocial = [Shared].VersaoEsocial

                                itemMapping.Usuario = [Shared].UsuarioBanco
                                itemMapping.Maquina = Environment.MachineName

                                itemMapping.tpInsc = 1
                                itemMapping.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                                'Eventos
                                itemMapping.IDTrabalhador = itemBusiness.IDTrabalhador
                                itemMapping.IDRisco = itemBusiness.IDRisco

                                itemMapping.nmTrab = itemBusiness.nmTrab
                                itemMapping.cpf = itemBusiness.cpf
                                itemMapping.matricula = itemBusiness.matricula
                                If String.IsNullOrEmpty(itemMapping.matricula) Then
                                    itemMapping.codCateg = itemBusiness.codCateg
                                End If
                                itemMapping.dtIniCondicao = itemBusiness.dtIniCondicao

                                itemMapping.localAmb = itemBusiness.localAmb
                                itemMapping.dscSetor = itemBusiness.dscSetor
                                itemMapping.infoAmb_tpInsc = itemBusiness.infoAmb_tpInsc
                                itemMapping.infoAmb_nrInsc = itemBusiness.infoAmb_nrInsc
                                itemMapping.dscAtivDes = itemBusiness.dscAtivDes

                                Dim listaAgNo As New List(Of S2240AgNoc)
                                ' The child lists come from the current payroll row. Agents,
                                ' equipment and responsible persons added or removed in payroll
                                ' since the earlier send are reflected in the rebuilt record.
                                For Each itemAgNoBusiness In itemBusiness.listaAgNoc

                                    Dim ok As Boolean? = (itemBusiness.IDTrabalhador = itemAgNoBusiness.IDTrabalhador)
                                    Dim ok1 As Boolean? = (itemBusiness.IDRisco = itemAgNoBusiness.IDRisco)
                                    ok = If(ok AndAlso ok1, True, False)

                                    If ok Then

                                        Dim itemAgNo As New S2240AgNoc

                                        itemAgNo.IDTrabalhador = itemAgNoBusiness.IDTrabalhador
                                        itemAgNo.IDRisco = itemAgNoBusiness.IDRisco

                                        itemAgNo.IDAgNoc = itemAgNoBusiness.IDAgNoc
                                        itemAgNo.codAgNoc = itemAgNoBusiness.codAgNoc

                                        ' These are the same eighteen codes as in the other
                                        ' copies. Keep the lists identical, because a code added
                                        ' to only one copy gets a description in one mode and not
                                        ' in another.
                                        If itemAgNo.codAgNoc = "01.01.001" Or
                                            itemAgNo.codAgNoc = "01.02.001" Or
                                            itemAgNo.codAgNoc = "01.03.001" Or
                                            itemAgNo.codAgNoc = "01.04.001" Or
                                            itemAgNo.codAgNoc = "01.05.001" Or
                                            itemAgNo.codAgNoc = "01.06.001" Or
                                            itemAgNo.codAgNoc = "01.07.001" Or
                                            itemAgNo.codAgNoc = "01.08.001" Or
                                            itemAgNo.codAgNoc = "01.09.001" Or
                                            itemAgNo.codAgNoc = "01.10.001" Or
                                             itemAgNo.codAgNoc = "01.12.001" Or
                                            itemAgNo.codAgNoc = "01.13.001" Or
                                            itemAgNo.codAgNoc = "01.14.001" Or
                                            itemAgNo.codAgNoc = "01.15.001" Or
                                            itemAgNo.codAgNoc = "01.16.001" Or
                                            itemAgNo.codAgNoc = "01.17.001" Or
                                               itemAgNo.codAgNoc = "01.18.001" Or
                                             itemAgNo.codAgNoc = "05.01.001" Then
                                            itemAgNo.dscAgNoc = itemAgNoBusiness.dscAgNoc
                                        End If

                                        ' tpAval is copied with no check of its range. Only the
                                        ' value 1 changes which measurement fields follow.
                                        If itemAgNo.codAgNoc <> "09.01.001" Then
                                            itemAgNo.tpAval = itemAgNoBusiness.tpAval
                                        End If

                                        If itemAgNo.tpAval = 1 Then 'Nota 3: Preenchimento obrigatório se tpAval = [1].
                                            itemAgNo.intConc = itemAgNoBusiness.intConc
                                        End If

                                        If itemAgNo.tpAval = 1 And (itemAgNo.codAgNoc = "01.18.001" Or itemAgNo.codAgNoc = "02.01.014") Then itemAgNo.limTol = itemAgNoBusiness.limTol 'Nota 4: Preenchimento obrigatório para a Ficha Alteração do SESMT – modelo SEST (codAgNoc igual a ‘01.18.001’ ou ‘02.01.014’) e tpAval = [1].
                                        If itemAgNo.tpAval = 1 Then itemAgNo.unMed = itemAgNoBusiness.unMed 'Nota 5. Preenchimento obrigatório se tpAval = [1].
                                        If itemAgNo.tpAval = 1 Then itemAgNo.tecMedicao = itemAgNoBusiness.tecMedicao 'Nota 6. Preenchimento obrigatório se tpAval = [1].

                                        If itemAgNo.codAgNoc <> "09.01.001" Then
                                            itemAgNo.utilizEPC = itemAgNoBusiness.utilizEPC 'Nota 7. Obrigatório para todos os agentes de risco, exceto 09.01.001.
                                            If itemAgNo.utilizEPC = "2" Then itemAgNo.eficEpc = itemAgNoBusiness.eficEpc 'Nota 7. Obrigatório se utilizEPC = [2].

                                            itemAgNo.utilizEPI = itemAgNoBusiness.utilizEPI 'Nota 7 - Obrigatório para todos os agentes de risco, exceto 09.01.001.
                                            If itemAgNo.utilizEPI = "2" Then itemAgNo.eficEpi = itemAgNoBusiness.eficEpi 'Nota 7. Obrigatório se utilizEPI = [2].
                                        End If

                                        Dim listaOrgas As New List(Of S2240EpcEpi)
                                        ' When utilizEPI is not 2, the payroll agent's listaEpcEpi
                                        ' is never read. Its content has no effect on the record
                                        ' in that case.
                                        If itemAgNo.utilizEPI = 2 Then
                                            For Each itemBuiness In itemAgNoBusiness.listaEpcEpi

                                                Dim ok3 As Boolean? = (itemBusiness.IDTrabalhador = itemBuiness.IDTrabalhador)
                                                Dim ok4 As Boolean? = (itemBusiness.IDRisco = itemBuiness.IDRisco)
                                                ok3 = If(ok3 AndAlso ok4, True, False)

                                                Dim ok5 As Boolean? = (itemAgNoBusiness.IDAgNoc = itemBuiness.IDAgNoc)
                                                ok3 = If(ok3 AndAlso ok5, True, False)

                                                If ok3 Then
                                                    Dim item = New S2240EpcEpi
                                                    item.IDTrabalhador = itemBuiness.IDTrabalhador
                                                    item.IDRisco = itemBuiness.IDRisco
                                                    item.IDAgNoc = itemBuiness.IDAgNoc
                                                    item.IDEpi = itemBuiness.IDEpi

                                                    item.docAval = itemBuiness.docAval
                                                    item.dscEPI = itemBuiness.dscEPI 'Nota 8 - Preenchimento previsto somente se utilizEPI = [1] e docAval = [9999]. Campo obrigatório, não nulo e não vazio se os critérios de preenchimento forem atendidos.
                                                    listaOrgas.Add(item)

                                                End If

                                            Next
                                        End If

                                        'Nota 8 - Preenchimento previsto somente se utilizEPI = [1] e docAval = [9999]. Campo obrigatório, não nulo e não vazio se os critérios de preenchimento forem atendidos.
                                        itemAgNo.listaEpcEpi = listaOrgas

                                        ' Must stay under the same utilizEPI test as the list
                                        ' above, or an agent could carry equipment details without
                                        ' equipment rows, or the reverse.
                                        If itemAgNo.utilizEPI = 2 Then
                                            itemAgNo.medProtecao = itemAgNoBusiness.medProtecao
                                            itemAgNo.condFuncto = itemAgNoBusiness.condFuncto
                                            itemAgNo.usoInint = itemAgNoBusiness.usoInint
                                            itemAgNo.przValid = itemAgNoBusiness.przValid
                                            itemAgNo.periodicTroca = itemAgNoBusiness.periodicTroca
                                            itemAgNo.higienizacao = itemAgNoBusiness.higienizacao
                                        End If

                                        'Add 
                                        listaAgNo.Add(itemAgNo)

                                    End If

                                Next
                                'Atribui a lista de agentes nocivos no item do Mapping
                                itemMapping.listaAgNoc = listaAgNo

                                ' As in the other copies, this list is assigned even when empty,
                                ' so code reading the result can iterate listaRespReg without a
                                ' Nothing check.
                                Dim listaResponsavel As New List(Of S2240RespReg)

                                'Adiciona Responsável em Perfil Profissional
                                If Not IsNothing(itemBusiness.listaRespReg) Then
                                    ' Entries for other worker-risk pairs are skipped, so a shared
                                    ' or mixed list in payroll does not leak persons into this
                                    ' mapping.
                                    For Each itemResponsavel As S2240RespReg In itemBusiness.listaRespReg

                                        Dim ok2 As Boolean? = (itemBusiness.IDTrabalhador = itemResponsavel.IDTrabalhador)
                                        Dim ok3 As Boolean? = (itemBusiness.IDRisco = itemResponsavel.IDRisco)
                                        ok2 = If(ok2 AndAlso ok3, True, False)

                                        If ok2 Then
                                            Dim item = New S2240RespReg
                                            item.IDTrabalhador = itemResponsavel.IDTrabalhador
                                            item.IDRisco = itemResponsavel.IDRisco
                                            'Nota 2 - Preenchimento previsto somente se não for conhecido um técnico responsável ou refutar a permanência do mesmo
                                            item.cpfResp = itemResponsavel.cpfResp
                                            item.ideOC = itemResponsavel.ideOC

                                            ' dscOC depends on ideOC 9 alone, while cpfResp, nrOC
                                            ' and ufOC are copied for every entry that passes the
                                            ' filter.
                                            If item.ideOC = 9 Then item.dscOC = itemResponsavel.dscOC 'Nota 3. 
                                            item.nrOC = itemResponsavel.nrOC
                                            item.ufOC = itemResponsavel.ufOC

                                            'Adiciona na lista
                                            listaResponsavel.Add(item)

                                        End If

                                    Next
                                End If

                                'Atribui a lista 
                                itemMapping.listaRespReg = listaResponsavel

                                ' Appended only inside the All test, so a payroll row blocked by
                                ' its sent records contributes nothing to lista, not even an empty
                                ' mapping.
                                itemMapping.obsCompl = itemBusiness.obsCompl

                                'Adiciona na Lista 
                                lista.Add(itemMapping)

                            End If
                        End If
                    Next
                End If

                ' Returned from inside the payroll branch. The receipt branch has its own Return,
                ' so every path that does not throw returns lista, possibly empty.
                Return lista

            Else
                'Reenviar 
                For Each itemNumeroRecibo In listaNumeroRecibo

                    ' A receipt is linked back to payroll by the worker and risk of its sent
                    ' record.
                    Dim itemEnviado = New S2240Business().GetIdesocial(itemNumeroRecibo.IdESocial)

                    ' SingleOrDefault gives Nothing when no payroll row has the pair, and the
                    ' receipt is then dropped, so the result can be shorter than
                    ' listaNumeroRecibo. Two payroll rows with the same pair make it throw.
                    Dim itemBusiness = (From lnqBusiness In listaMapping
                                        Where lnqBusiness.IDTrabalhador = itemEnviado.IDTrabalhador And lnqBusiness.IDRisco = itemEnviado.IDRisco).SingleOrDefault

                    ' Two receipts that point to the same worker and risk both pass here and
                    ' produce two identical mappings, because nothing in this loop removes
                    ' duplicates.
                    If Not IsNothing(itemBusiness) Then ' ISNOTHING 

                        ' The record is rebuilt from current payroll data. Nothing from the sent
                        ' record is used except its worker and risk.
                        Dim itemMapping = New S2240Mapping
                        ' Same fixed header as in the payroll modes. The receipt that selected
                        ' this row is not written into nrRecibo.
                        itemMapping.IDOperacao = AcaoTela.Incluir
                        itemMapping.indRetif = 1
                        itemMapping.nrRecibo = Nothing

                        itemMapping.tpAmb = [Shared].TipoAmbiente
                        itemMapping.procEmi = 1

                        itemMapping.verProc = [Shared].VersaoAplicativoEsocial
                        itemMapping.versaoEsocial = [Shared].VersaoEsocial

                        itemMapping.Usuario = [Shared].UsuarioBanco
                        itemMapping.Maquina = Environment.MachineName

                        itemMapping.tpInsc = 1
                        ' The employer values come from [Shared], not from the sent record, so a
                        ' change to [Shared] since the earlier send shows up in the rebuilt
                        ' record.
                        itemMapping.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                        'Eventos
                        itemMapping.IDTrabalhador = itemBusiness.IDTrabalhador
                        itemMapping.IDRisco = itemBusiness.IDRisco

                        itemMapping.nmTrab = itemBusiness.nmTrab
                        itemMapping.cpf = itemBusiness.cpf
                        itemMapping.matricula = itemBusiness.matricula
                        If String.IsNullOrEmpty(itemMapping.matricula) Then
                            itemMapping.codCateg = itemBusiness.codCateg
                        End If
                        itemMapping.dtIniCondicao = itemBusiness.dtIniCondicao

                        itemMapping.localAmb = itemBusiness.localAmb
                        itemMapping.dscSetor = itemBusiness.dscSetor
                        itemMapping.infoAmb_tpInsc = itemBusiness.infoAmb_tpInsc
                        itemMapping.infoAmb_nrInsc = itemBusiness.infoAmb_nrInsc
                        itemMapping.dscAtivDes = itemBusiness.dscAtivDes

                        Dim listaAgNo As New List(Of S2240AgNoc)
                        ' Agents for the receipt's pair are taken from the payroll row found
                        ' above, with the same worker-and-risk filter as in the payroll modes.
                        For Each itemAgNoBusiness In itemBusiness.listaAgNoc

                            Dim ok As Boolean? = (itemBusiness.IDTrabalhador = itemAgNoBusiness.IDTrabalhador)
                            Dim ok1 As Boolean? = (itemBusiness.IDRisco = itemAgNoBusiness.IDRisco)
                            ok = If(ok AndAlso ok1, True, False)

                            If ok Then

                                Dim itemAgNo As New S2240AgNoc

                                itemAgNo.IDTrabalhador = itemAgNoBusiness.IDTrabalhador
                                itemAgNo.IDRisco = itemAgNoBusiness.IDRisco

                                itemAgNo.IDAgNoc = itemAgNoBusiness.IDAgNoc
                                itemAgNo.codAgNoc = itemAgNoBusiness.codAgNoc

                                ' This code list, the 09.01.001 exception and the tpAval,
                                ' utilizEPC and utilizEPI tests that follow must match the
                                ' payroll-mode copies, so a resend yields the same record as a
                                ' first send of the same payroll data.
                                If itemAgNo.codAgNoc = "01.01.001" Or
                                    itemAgNo.codAgNoc = "01.02.001" Or
                                    itemAgNo.codAgNoc = "01.03.001" Or
                                    itemAgNo.codAgNoc = "01.04.001" Or
                                    itemAgNo.codAgNoc = "01.05.001" Or
                                    itemAgNo.codAgNoc = "01.06.001" Or
                                    itemAgNo.codAgNoc = "01.07.001" Or
                                    itemAgNo.codAgNoc = "01.08.001" Or
                                    itemAgNo.codAgNoc = "01.09.001" Or
                                    itemAgNo.codAgNoc = "01.10.001" Or
                                     itemAgNo.codAgNoc = "01.12.001" Or
                                    itemAgNo.codAgNoc = "01.13.001" Or
                                    itemAgNo.codAgNoc = "01.14.001" Or
                                    itemAgNo.codAgNoc = "01.15.001" Or
                                    itemAgNo.codAgNoc = "01.16.001" Or
                                    itemAgNo.codAgNoc = "01.17.001" Or
                                       itemAgNo.codAgNoc = "01.18.001" Or
                                    itemAgNo.codAgNoc = "05.01.001" Then
                                    itemAgNo.dscAgNoc = itemAgNoBusiness.dscAgNoc
                                End If

                                If itemAgNo.codAgNoc <> "09.01.001" Then
                                    itemAgNo.tpAval = itemAgNoBusiness.tpAval
                                End If

                                If itemAgNo.tpAval = 1 Then 'Nota 3: Preenchimento obrigatório se tpAval = [1].
                                    itemAgNo.intConc = itemAgNoBusiness.intConc
                                End If

                                If itemAgNo.tpAval = 1 And (itemAgNo.codAgNoc = "01.18.001" Or itemAgNo.codAgNoc = "02.01.014") Then itemAgNo.limTol = itemAgNoBusiness.limTol 'Nota 4: Preenchimento obrigatório para a Ficha Alteração do SESMT – modelo SEST (codAgNoc igual a ‘01.18.001’ ou ‘02.01.014’) e tpAval = [1].
                                If itemAgNo.tpAval = 1 Then itemAgNo.unMed = itemAgNoBusiness.unMed 'Nota 5. Preenchimento obrigatório se tpAval = [1].
                                If itemAgNo.tpAval = 1 Then itemAgNo.tecMedicao = itemAgNoBusiness.tecMedicao 'Nota 6. Preenchimento obrigatório se tpAval = [1].

                                If itemAgNo.codAgNoc <> "09.01.001" Then
                                    itemAgNo.utilizEPC = itemAgNoBusiness.utilizEPC 'Nota 7. Obrigatório para todos os agentes de risco, exceto 09.01.001.
                                    If itemAgNo.utilizEPC = "2" Then itemAgNo.eficEpc = itemAgNoBusiness.eficEpc 'Nota 7. Obrigatório se utilizEPC = [2].

                                    itemAgNo.utilizEPI = itemAgNoBusiness.utilizEPI 'Nota 7 - Obrigatório para todos os agentes de risco, exceto 09.01.001.
                                    If itemAgNo.utilizEPI = "2" Then itemAgNo.eficEpi = itemAgNoBusiness.eficEpi 'Nota 7. Obrigatório se utilizEPI = [2].
                                End If

                                Dim listaOrgas As New List(Of S2240EpcEpi)
                                ' Example: a resent agent with utilizEPI 2 whose payroll equipment
                                ' rows all carry another IDAgNoc ends with an empty listaEpcEpi
                                ' but still gets the six detail fields below.
                                If itemAgNo.utilizEPI = 2 Then
                                    For Each itemBuiness In itemAgNoBusiness.listaEpcEpi

                                        Dim ok3 As Boolean? = (itemBusiness.IDTrabalhador = itemBuiness.IDTrabalhador)
                                        Dim ok4 As Boolean? = (itemBusiness.IDRisco = itemBuiness.IDRisco)
                                        ok3 = If(ok3 AndAlso ok4, True, False)

                                        Dim ok5 As Boolean? = (itemAgNoBusiness.IDAgNoc = itemBuiness.IDAgNoc)
                                        ok3 = If(ok3 AndAlso ok5, True, False)

                                        If ok3 Then
                                            Dim item = New S2240EpcEpi
                                            item.IDTrabalhador = itemBuiness.IDTrabalhador
                                            item.IDRisco = itemBuiness.IDRisco
                                            item.IDAgNoc = itemBuiness.IDAgNoc
                                            item.IDEpi = itemBuiness.IDEpi

                                            item.docAval = itemBuiness.docAval
                                            item.dscEPI = itemBuiness.dscEPI 'Nota 8 - Preenchimento previsto somente se utilizEPI = [1] e docAval = [9999]. Campo obrigatório, não nulo e não vazio se os critérios de preenchimento forem atendidos.
                                            listaOrgas.Add(item)

                                        End If

                                    Next
                                End If

                                'Nota 8 - Preenchimento previsto somente se utilizEPI = [1] e docAval = [9999]. Campo obrigatório, não nulo e não vazio se os critérios de preenchimento forem atendidos.
                                itemAgNo.listaEpcEpi = listaOrgas

                                If itemAgNo.utilizEPI = 2 Then
                                    itemAgNo.medProtecao = itemAgNoBusiness.medProtecao
                                    itemAgNo.condFuncto = itemAgNoBusiness.condFuncto
                                    itemAgNo.usoInint = itemAgNoBusiness.usoInint
                                    itemAgNo.przValid = itemAgNoBusiness.przValid
                                    itemAgNo.periodicTroca = itemAgNoBusiness.periodicTroca
                                    itemAgNo.higienizacao = itemAgNoBusiness.higienizacao
                                End If

                                'Add 
                                listaAgNo.Add(itemAgNo)

                            End If

                        Next
                        'Atribui a lista de agentes nocivos no item do Mapping
                        itemMapping.listaAgNoc = listaAgNo

                        ' Built and assigned per receipt, so each mapping in the result owns its
                        ' own list, even when two receipts lead to the same payroll row.
                        Dim listaResponsavel As New List(Of S2240RespReg)

                        'Adiciona Responsável em Perfil Profissional
                        If Not IsNothing(itemBusiness.listaRespReg) Then
                            For Each itemResponsavel As S2240RespReg In itemBusiness.listaRespReg

                                Dim ok2 As Boolean? = (itemBusiness.IDTrabalhador = itemResponsavel.IDTrabalhador)
                                Dim ok3 As Boolean? = (itemBusiness.IDRisco = itemResponsavel.IDRisco)
                                ok2 = If(ok2 AndAlso ok3, True, False)

                                If ok2 Then
                                    Dim item = New S2240RespReg
                                    item.IDTrabalhador = itemResponsavel.IDTrabalhador
                                    item.IDRisco = itemResponsavel.IDRisco
                                    'Nota 2 - Preenchimento previsto somente se não for conhecido um técnico responsável ou refutar a permanência do mesmo
                                    item.cpfResp = itemResponsavel.cpfResp
                                    item.ideOC = itemResponsavel.ideOC

                                    If item.ideOC = 9 Then item.dscOC = itemResponsavel.dscOC 'Nota 3. 
                                    item.nrOC = itemResponsavel.nrOC
                                    item.ufOC = itemResponsavel.ufOC

                                    'Adiciona na lista
                                    listaResponsavel.Add(item)

                                End If

                            Next
                        End If

                        'Atribui a lista 
                        itemMapping.listaRespReg = listaResponsavel

                        ' The mapping is appended in the order of listaNumeroRecibo. The result
                        ' lines up with the receipts except where a receipt found no payroll row.
                        itemMapping.obsCompl = itemBusiness.obsCompl

                        'Adiciona na Lista 
                        lista.Add(itemMapping)

                    End If  'ISNOTHING 

                Next

                'Retorna a lista
                Return lista

            End If

        Catch ex As Exception
            ' Any exception in any mode lands here, including a lookup that finds more than one
            ' match. It is passed on to the caller, S2240.Gera, which shows it and returns Nothing,
            ' so an error does not look the same as having nothing to send.
            Throw
        End Try

    End Function

End Class
