Imports System.ServiceModel
Imports BraleLio.SVCSocial


Partial Public Class S1200Business

    ''' <summary>
    ''' Returns one S1200Mapping per event to send. Without listaNumeroRecibo, it builds original
    ''' events for payroll workers that lack a valid recorded submission for the period. With it, it
    ''' builds corrected events for the selected accepted receipts. On any failure it shows the
    ''' error and returns Nothing.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S1200Mapping)

        ' listaGeral collects every event built in any branch and is handed back only when the
        ' whole run finishes. If anything throws part way through, the events already added are
        ' dropped, because the Catch returns Nothing instead of this list.
        Dim listaGeral As New List(Of S1200Mapping)
        ' The Try covers loading both lists, every helper call inside the loops and, in receipt
        ' mode, the form updates. A throw from any of them ends the run the same way, with a
        ' message box and no result.
        Try
            ' Period for monthly events: the month is left-padded to two digits, so Mes "3" gives
            ' Ano followed by "-03", while a two-digit month is unchanged. Yearly events use the
            ' year alone.
            Dim PerApur As String = String.Concat(Ano, "-", Mes.PadLeft(2, "0"))
            ' Both lists are loaded once up front through fresh S1200Business instances, and every
            ' lookup below works on that snapshot.
            Dim listaESocial As List(Of S1200Mapping) = New S1200Business().ListESocial()
            ' listaFolha drives every loop below, so the result follows its order. In the original
            ' branches events appear in payroll order. In receipt mode a worker's events follow
            ' the order of listaNumeroRecibo. A Nothing listaFolha makes its first For Each or
            ' Count throw into the Catch.
            Dim listaFolha As List(Of S1200Mapping) = New S1200Business().ListFolha()
            ' Without a receipt list the method builds original events. With one, it builds
            ' corrections only for the receipts the user picked.
            If IsNothing(listaNumeroRecibo) Then

                ' With no recorded submissions at all, every payroll worker gets a new original
                ' event and no lookup is made.
                If listaESocial.Count = 0 Then


                    ' The payroll item is only read. Every record of the event, down to each
                    ' remuneration item, is a new object, so building events never changes the
                    ' listaFolha snapshot that later iterations still use.
                    For Each itemFolha As S1200Mapping In listaFolha
                        ' Fields not assigned below, such as idTipoRetorno and excluido, keep
                        ' whatever the S1200Mapping constructor gives them.
                        Dim itemESocial As New S1200Mapping
                        ' A new event carries indRetif 1 and no receipt number, since there is no
                        ' earlier submission for it to refer to.
                        itemESocial.indRetif = 1
                        itemESocial.nrRecibo = Nothing
                        ' indApuracao is copied from the payroll item and not from the form, so
                        ' each worker's own value picks between the monthly and yearly period
                        ' below. The period text itself still comes from Ano and Mes, not from
                        ' itemFolha.perApur.
                        itemESocial.indApuracao = itemFolha.indApuracao
                        ' indApuracao 1 takes the year-month period and 2 takes the year alone.
                        ' Any other value leaves perApur unset.
                        If itemESocial.indApuracao = 1 Then
                            ' PerApur is computed once before the loops, so every monthly event of
                            ' the run, whatever its branch, gets identical period text.
                            itemESocial.perApur = PerApur
                        ElseIf itemESocial.indApuracao = 2 Then
                            itemESocial.perApur = IntegerToString(Ano)
                        End If
                        ' tpAmb and verProc come from class-level values, so every event of one
                        ' run carries the same environment and application version. procEmi is
                        ' fixed at 1 in all four builders of this method.
                        itemESocial.tpAmb = TipoAmbiente
                        itemESocial.procEmi = 1
                        itemESocial.verProc = VersaoAplicativoEsocial
                        ' Stamped with local time in 24-hour form, once per event, so events built
                        ' in the same run can differ by a second.
                        itemESocial.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                        ' IDOperacao is OperacaoEvento.INCLUSAO in every builder of this method,
                        ' for originals, resends and corrections alike.
                        itemESocial.IDOperacao = OperacaoEvento.INCLUSAO
                        ' Usuario and Maquina record UsuarioBanco and the local computer's NetBIOS
                        ' name. Both are the same for every event built in one run.
                        itemESocial.Usuario = UsuarioBanco
                        itemESocial.Maquina = Environment.MachineName
                        ' tpInsc is fixed at 1 for every event and goes together with the
                        ' truncated nrInsc on the next line.
                        itemESocial.tpInsc = 1
                        ' Mid is 1-based, so this keeps characters 1 to 8 of CNPJEmpregador. A
                        ' shorter value is returned whole.
                        itemESocial.nrInsc = Mid(CNPJEmpregador, 1, 8)
                        ' cpf is the key used elsewhere in this method. The other original branch
                        ' matches it against listaESocial when looking for earlier submissions,
                        ' and receipt mode compares it with the receipt's cpf.
                        itemESocial.cpf = itemFolha.cpf
                        itemESocial.nome = itemFolha.nome
                        ' nmTrab and dtNascto must be set before the payment loop below, because
                        ' the category 701 matricula rule reads them from itemESocial, not from
                        ' itemFolha. If these assignments came later, both would still be Nothing
                        ' at that point and the 701 records would always take the payroll
                        ' matricula.
                        itemESocial.nmTrab = itemFolha.nmTrab
                        itemESocial.dtNascto = itemFolha.dtNascto
                        itemESocial.indMV = itemFolha.indMV
                        ' The list is created for every worker but assigned only when the check
                        ' below passes. When the check fails, this empty list is discarded.
                        Dim listaRemunOutrEmpr As New List(Of S1200RemunOutrEmpr)
                        ' Other-employer remuneration is copied only when indMV yields text and
                        ' the source list exists. Otherwise the new mapping's listaRemunOutrEmpr
                        ' is left as the constructor set it.
                        If (Not String.IsNullOrEmpty(IntegerToString(itemFolha.indMV)) And (Not IsNothing(itemFolha.listaRemunOutrEmpr))) Then
                            For Each itemRemuneracao As S1200RemunOutrEmpr In itemFolha.listaRemunOutrEmpr
                                ' Each other-employer record becomes a new object with five copied
                                ' fields. Any other field of S1200RemunOutrEmpr keeps its default.
                                Dim remuneracao As New S1200RemunOutrEmpr
                                remuneracao.cpf = itemRemuneracao.cpf
                                remuneracao.tpInsc = itemRemuneracao.tpInsc
                                remuneracao.nrInsc = itemRemuneracao.nrInsc
                                remuneracao.codCateg = itemRemuneracao.codCateg
                                remuneracao.vlrRemunOE = itemRemuneracao.vlrRemunOE
                                listaRemunOutrEmpr.Add(remuneracao)
                            Next
                            itemESocial.listaRemunOutrEmpr = listaRemunOutrEmpr
                        End If

                        ' A worker with no payment entries still gets an event, with an empty
                        ' listaDmDev.
                        Dim listaDmDev As New List(Of S1200Dmdev)

                        ' listaDmDev and every nested list below must not be Nothing. A For Each
                        ' over Nothing throws, and the Catch then returns Nothing for the whole
                        ' run.
                        For Each itemDmDev As S1200Dmdev In itemFolha.listaDmDev
                            ' dmDev takes cpf and dtPgto from the payment entry itself, not from
                            ' the worker-level item.
                            Dim dmDev As New S1200Dmdev
                            dmDev.cpf = itemDmDev.cpf
                            dmDev.dtPgto = itemDmDev.dtPgto
                            ' The category is appended to the payment id. For example, ideDmDev
                            ' "15" with codCateg 101 becomes "15-101", so one payment id used
                            ' under two categories yields two distinct ids.
                            dmDev.ideDmDev = itemDmDev.ideDmDev & "-" & itemDmDev.codCateg
                            ' The unsuffixed codCateg is kept here, and it is what the 701 tests
                            ' below compare, because ideDmDev now holds combined text such as
                            ' "15-101".
                            dmDev.codCateg = itemDmDev.codCateg
                            Dim listaInfoPerApurIdeEstabLot As New List(Of S1200InfoPerApurIdeEstabLot)
                            ' Establishment records keep their payroll order, and each one gets
                            ' its own new remuneration list.
                            For Each itemInfoPerApurIdeEstabLot As S1200InfoPerApurIdeEstabLot In itemDmDev.listaInfoPerApurIdeEstabLot
                                Dim infoPerApurIdeEstabLot As New S1200InfoPerApurIdeEstabLot
                                infoPerApurIdeEstabLot.cpf = itemInfoPerApurIdeEstabLot.cpf
                                infoPerApurIdeEstabLot.tpInsc = itemInfoPerApurIdeEstabLot.tpInsc
                                infoPerApurIdeEstabLot.nrInsc = itemInfoPerApurIdeEstabLot.nrInsc
                                ' Nested records take the suffixed id from dmDev, not the raw
                                ' payroll id, so every child carries the same ideDmDev as its
                                ' parent.
                                infoPerApurIdeEstabLot.ideDmDev = dmDev.ideDmDev
                                infoPerApurIdeEstabLot.codLotacao = itemInfoPerApurIdeEstabLot.codLotacao
                                ' qtdDiasAv is copied as it stands. The positive-value filter
                                ' applies only to the item-level quantity, factor and amount.
                                infoPerApurIdeEstabLot.qtdDiasAv = itemInfoPerApurIdeEstabLot.qtdDiasAv
                                Dim listaRemunPerApur As New List(Of S1200RemunPerApur)
                                For Each itemRemunPerApur As S1200RemunPerApur In itemInfoPerApurIdeEstabLot.listaRemunPerApur
                                    Dim remunPerApur As New S1200RemunPerApur
                                    ' IDTrabalhador has to be assigned before the matricula
                                    ' lookup, which reads it from remunPerApur. Set later, the
                                    ' helpers would receive the field's default instead of the
                                    ' worker id.
                                    remunPerApur.IDTrabalhador = itemRemunPerApur.IDTrabalhador
                                    remunPerApur.ideDmDev = dmDev.ideDmDev

                                    ' Matricula rule outside category 701: the payroll matricula
                                    ' is used only when ContarMatriculaAnterior reports zero for
                                    ' the worker. Otherwise the value from
                                    ' RetornaMatriculaAnteriorGeradaEsocial is used. In category
                                    ' 701 the payroll matricula is copied only when both nmTrab
                                    ' and dtNascto are Nothing, and it stays unset when either one
                                    ' is present.
                                    If itemDmDev.codCateg <> 701 Then
                                        ' ContarMatriculaAnterior runs once per remuneration
                                        ' record. A worker with two establishments holding one
                                        ' record each therefore triggers two calls, and only
                                        ' whether each result is zero matters.
                                        Dim QTDADE = ContarMatriculaAnterior(remunPerApur.IDTrabalhador)
                                        If QTDADE = 0 Then
                                            remunPerApur.matricula = itemRemunPerApur.matricula
                                        Else
                                            ' Example: with a count of 3, the payroll matricula on
                                            ' itemRemunPerApur is ignored and the value returned
                                            ' for the same IDTrabalhador replaces it.
                                            remunPerApur.matricula = RetornaMatriculaAnteriorGeradaEsocial(remunPerApur.IDTrabalhador)
                                        End If
                                    ElseIf (itemDmDev.codCateg = 701) And (IsNothing(itemESocial.nmTrab) And IsNothing(itemESocial.dtNascto)) Then
                                        remunPerApur.matricula = itemRemunPerApur.matricula
                                    End If
                                    ' indSimples and grauExp are copied for every category,
                                    ' including 701 records whose matricula stays unset.
                                    remunPerApur.indSimples = itemRemunPerApur.indSimples

                                    Dim listaInfoPerApurItensRemun As New List(Of S1200InfoPerApurItensRemun)
                                    ' Items are copied in payroll order. Each keeps its own
                                    ' IDTrabalhador rather than taking the parent record's.
                                    For Each itemInfoPerApurItensRemun As S1200InfoPerApurItensRemun In itemRemunPerApur.listaInfoPerApurItensRemun
                                        Dim infoPerApurItensRemun As New S1200InfoPerApurItensRemun
                                        infoPerApurItensRemun.IDTrabalhador = itemInfoPerApurItensRemun.IDTrabalhador
                                        infoPerApurItensRemun.ideDmDev = dmDev.ideDmDev
                                        infoPerApurItensRemun.codRubr = itemInfoPerApurItensRemun.codRubr
                                        infoPerApurItensRemun.ideTabRubr = itemInfoPerApurItensRemun.ideTabRubr
                                        ' Only positive values are carried over. Zero or negative
                                        ' quantities, factors and amounts are set to Nothing.
                                        If (itemInfoPerApurItensRemun.qtdRubr > 0) Then
                                            infoPerApurItensRemun.qtdRubr = itemInfoPerApurItensRemun.qtdRubr
                                        Else
                                            infoPerApurItensRemun.qtdRubr = Nothing
                                        End If
                                        If (itemInfoPerApurItensRemun.fatorRubr > 0) Then
                                            infoPerApurItensRemun.fatorRubr = itemInfoPerApurItensRemun.fatorRubr
                                        Else
                                            infoPerApurItensRemun.fatorRubr = Nothing
                                        End If
                                        ' For example, an item with qtdRubr 0, fatorRubr 1.5 and
                                        ' vrRubr -50 keeps only fatorRubr 1.5. The negative amount
                                        ' is dropped, not kept with its sign.
                                        If (itemInfoPerApurItensRemun.vrRubr > 0) Then
                                            infoPerApurItensRemun.vrRubr = itemInfoPerApurItensRemun.vrRubr
                                        Else
                                            infoPerApurItensRemun.vrRubr = Nothing
                                        End If

                                        ' natRubr, descFolha and indApurIR pass through unchanged,
                                        ' with no filter.
                                        infoPerApurItensRemun.natRubr = itemInfoPerApurItensRemun.natRubr
                                        infoPerApurItensRemun.descFolha = itemInfoPerApurItensRemun.descFolha
                                        infoPerApurItensRemun.indApurIR = itemInfoPerApurItensRemun.indApurIR
                                        listaInfoPerApurItensRemun.Add(infoPerApurItensRemun)
                                    Next

                                    remunPerApur.grauExp = itemRemunPerApur.grauExp

                                    ' Each child list is attached to its parent before the parent
                                    ' is added to the list one level up, so every record handed on
                                    ' is already complete.
                                    remunPerApur.listaInfoPerApurItensRemun = listaInfoPerApurItensRemun
                                    listaRemunPerApur.Add(remunPerApur)
                                Next
                                ' An establishment with no remuneration records is still kept,
                                ' with an empty listaRemunPerApur.
                                infoPerApurIdeEstabLot.listaRemunPerApur = listaRemunPerApur
                                listaInfoPerApurIdeEstabLot.Add(infoPerApurIdeEstabLot)
                            Next
                            dmDev.listaInfoPerApurIdeEstabLot = listaInfoPerApurIdeEstabLot
                            ' codCBO is copied after the nested lists, which has no effect on
                            ' their content. It comes from the payment entry, so two entries of
                            ' one worker can carry different values.
                            dmDev.codCBO = itemDmDev.codCBO

                            listaDmDev.Add(dmDev)
                        Next
                        ' listaDmDev replaces whatever the constructor set, even when it is empty.
                        itemESocial.listaDmDev = listaDmDev
                        ' In this branch each payroll worker adds exactly one event.
                        listaGeral.Add(itemESocial)
                    Next
                Else

                    ' Each payroll worker is checked against the whole listaESocial snapshot with
                    ' a linear Where. Matches are never removed, so several payroll items with the
                    ' same cpf and period all see the same recorded submissions.
                    For Each itemFolha As S1200Mapping In listaFolha
                        Dim qtdade As Integer
                        If itemFolha.indApuracao = 1 Then
                            ' Monthly items are matched on the payroll's own perApur. Yearly items
                            ' are matched on the year text, the same value that gets written into
                            ' new yearly events.
                            qtdade = listaESocial.Where(Function(t) t.cpf = itemFolha.cpf And t.perApur = itemFolha.perApur).Count()
                        ElseIf itemFolha.indApuracao = 2 Then
                            ' Yearly items ignore itemFolha.perApur here, so any yearly payroll
                            ' item of the same cpf matches the same recorded rows.
                            qtdade = listaESocial.Where(Function(t) t.cpf = itemFolha.cpf And t.perApur = IntegerToString(Ano)).Count()
                        End If

                        ' Example: a monthly worker whose cpf and perApur appear in no recorded
                        ' submission gives qtdade 0 and is sent as new. One recorded row of any
                        ' status sends control to the Else below instead.
                        If qtdade = 0 Then
                            ' This event is built field by field exactly as in the first loop. Any
                            ' change to the event layout has to be repeated in all four copies in
                            ' this method.
                            Dim itemESocial As New S1200Mapping
                            itemESocial.indRetif = 1
                            ' The new event carries no receipt, and nothing from listaESocial
                            ' flows into it.
                            itemESocial.nrRecibo = Nothing
                            itemESocial.indApuracao = itemFolha.indApuracao
                            itemESocial.cpf = itemFolha.cpf
                            If itemESocial.indApuracao = 1 Then
                                ' The period written here comes from Ano and Mes, while the lookup
                                ' above compared itemFolha.perApur, so the two are separate
                                ' values.
                                itemESocial.perApur = PerApur
                            ElseIf itemESocial.indApuracao = 2 Then
                                itemESocial.perApur = IntegerToString(Ano)
                            End If
                            itemESocial.tpAmb = TipoAmbiente
                            itemESocial.procEmi = 1
                            itemESocial.verProc = VersaoAplicativoEsocial
                            itemESocial.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                            itemESocial.IDOperacao = OperacaoEvento.INCLUSAO
                            itemESocial.Usuario = UsuarioBanco
                            itemESocial.Maquina = Environment.MachineName
                            itemESocial.tpInsc = 1
                            itemESocial.nrInsc = Mid(CNPJEmpregador, 1, 8)
                            itemESocial.cpf = itemFolha.cpf
                            itemESocial.nome = itemFolha.nome
                            itemESocial.nmTrab = itemFolha.nmTrab
                            itemESocial.dtNascto = itemFolha.dtNascto
                            itemESocial.indMV = itemFolha.indMV
                            Dim listaRemunOutrEmpr As New List(Of S1200RemunOutrEmpr)
                            If (Not String.IsNullOrEmpty(IntegerToString(itemFolha.indMV)) And (Not IsNothing(itemFolha.listaRemunOutrEmpr))) Then
                                For Each itemRemuneracao As S1200RemunOutrEmpr In itemFolha.listaRemunOutrEmpr
                                    Dim remuneracao As New S1200RemunOutrEmpr
                                    remuneracao.cpf = itemRemuneracao.cpf
                                    remuneracao.tpInsc = itemRemuneracao.tpInsc
                                    remuneracao.nrInsc = itemRemuneracao.nrInsc
                                    remuneracao.codCateg = itemRemuneracao.codCateg
                                    remuneracao.vlrRemunOE = itemRemuneracao.vlrRemunOE
                                    listaRemunOutrEmpr.Add(remuneracao)
                                Next
                                itemESocial.listaRemunOutrEmpr = listaRemunOutrEmpr
                            End If

                            Dim listaDmDev As New List(Of S1200Dmdev)

                            For Each itemDmDev As S1200Dmdev In itemFolha.listaDmDev
                                Dim dmDev As New S1200Dmdev
                                dmDev.cpf = itemDmDev.cpf
                                dmDev.dtPgto = itemDmDev.dtPgto
                                dmDev.ideDmDev = itemDmDev.ideDmDev & "-" & itemDmDev.codCateg
                                dmDev.codCateg = itemDmDev.codCateg
                                Dim listaInfoPerApurIdeEstabLot As New List(Of S1200InfoPerApurIdeEstabLot)
                                For Each itemInfoPerApurIdeEstabLot As S1200InfoPerApurIdeEstabLot In itemDmDev.listaInfoPerApurIdeEstabLot
                                    Dim infoPerApurIdeEstabLot As New S1200InfoPerApurIdeEstabLot
                                    infoPerApurIdeEstabLot.cpf = itemInfoPerApurIdeEstabLot.cpf
                                    infoPerApurIdeEstabLot.tpInsc = itemInfoPerApurIdeEstabLot.tpInsc
                                    infoPerApurIdeEstabLot.nrInsc = itemInfoPerApurIdeEstabLot.nrInsc
                                    infoPerApurIdeEstabLot.ideDmDev = dmDev.ideDmDev
                                    infoPerApurIdeEstabLot.codLotacao = itemInfoPerApurIdeEstabLot.codLotacao
                                    infoPerApurIdeEstabLot.qtdDiasAv = itemInfoPerApurIdeEstabLot.qtdDiasAv
                                    Dim listaRemunPerApur As New List(Of S1200RemunPerApur)
                                    For Each itemRemunPerApur As S1200RemunPerApur In itemInfoPerApurIdeEstabLot.listaRemunPerApur
                                        Dim remunPerApur As New S1200RemunPerApur
                                        remunPerApur.IDTrabalhador = itemRemunPerApur.IDTrabalhador
                                        remunPerApur.ideDmDev = dmDev.ideDmDev

                                        If itemDmDev.codCateg <> 701 Then
                                            ' Named qtdadeMatricula because VB does not allow a
                                            ' nested local with the same name as the qtdade count
                                            ' declared earlier in this loop body.
                                            Dim qtdadeMatricula = ContarMatriculaAnterior(remunPerApur.IDTrabalhador)
                                            If qtdadeMatricula = 0 Then
                                                remunPerApur.matricula = itemRemunPerApur.matricula
                                            Else
                                                remunPerApur.matricula = RetornaMatriculaAnteriorGeradaEsocial(remunPerApur.IDTrabalhador)
                                            End If
                                        ElseIf (itemDmDev.codCateg = 701) And (IsNothing(itemESocial.nmTrab) And IsNothing(itemESocial.dtNascto)) Then
                                            remunPerApur.matricula = itemRemunPerApur.matricula
                                        End If
                                        remunPerApur.indSimples = itemRemunPerApur.indSimples

                                        Dim listaInfoPerApurItensRemun As New List(Of S1200InfoPerApurItensRemun)
                                        For Each itemInfoPerApurItensRemun As S1200InfoPerApurItensRemun In itemRemunPerApur.listaInfoPerApurItensRemun
                                            Dim infoPerApurItensRemun As New S1200InfoPerApurItensRemun
                                            infoPerApurItensRemun.IDTrabalhador = itemInfoPerApurItensRemun.IDTrabalhador
                                            infoPerApurItensRemun.ideDmDev = dmDev.ideDmDev
                                            infoPerApurItensRemun.codRubr = itemInfoPerApurItensRemun.codRubr
                                            infoPerApurItensRemun.ideTabRubr = itemInfoPerApurItensRemun.ideTabRubr
                                            If (itemInfoPerApurItensRemun.qtdRubr > 0) Then
                                                infoPerApurItensRemun.qtdRubr = itemInfoPerApurItensRemun.qtdRubr
                                            Else
                                                infoPerApurItensRemun.qtdRubr = Nothing
                                            End If
                                            If (itemInfoPerApurItensRemun.fatorRubr > 0) Then
                                                infoPerApurItensRemun.fatorRubr = itemInfoPerApurItensRemun.fatorRubr
                                            Else
                                                infoPerApurItensRemun.fatorRubr = Nothing
                                            End If
                                            If (itemInfoPerApurItensRemun.vrRubr > 0) Then
                                                infoPerApurItensRemun.vrRubr = itemInfoPerApurItensRemun.vrRubr
                                            Else
                                                infoPerApurItensRemun.vrRubr = Nothing
                                            End If

                                            infoPerApurItensRemun.natRubr = itemInfoPerApurItensRemun.natRubr
                                            infoPerApurItensRemun.descFolha = itemInfoPerApurItensRemun.descFolha
                                            infoPerApurItensRemun.indApurIR = itemInfoPerApurItensRemun.indApurIR
                                            listaInfoPerApurItensRemun.Add(infoPerApurItensRemun)
                                        Next

                                        remunPerApur.grauExp = itemRemunPerApur.grauExp

                                        remunPerApur.listaInfoPerApurItensRemun = listaInfoPerApurItensRemun
                                        listaRemunPerApur.Add(remunPerApur)
                                    Next
                                    infoPerApurIdeEstabLot.listaRemunPerApur = listaRemunPerApur
                                    listaInfoPerApurIdeEstabLot.Add(infoPerApurIdeEstabLot)
                                Next
                                dmDev.listaInfoPerApurIdeEstabLot = listaInfoPerApurIdeEstabLot
                                dmDev.codCBO = itemDmDev.codCBO

                                listaDmDev.Add(dmDev)
                            Next
                            itemESocial.listaDmDev = listaDmDev
                            listaGeral.Add(itemESocial)
                        Else

                            ' For indApuracao outside 1 and 2 neither query below runs, and the
                            ' status check then reads the defaults of this fresh instance.
                            Dim getESocial As New S1200Mapping
                            ' The branch order matches the count above. The query that found
                            ' matches is repeated here to fetch one of them.
                            If itemFolha.indApuracao = 1 Then
                                ' When more than one recorded submission shares this cpf and
                                ' period, one that is neither rejected nor excluded is preferred.
                                ' The count above was at least one, so for indApuracao 1 or 2 a
                                ' match is always found.
                                getESocial = listaESocial.Where(Function(t) t.cpf = itemFolha.cpf And t.perApur = itemFolha.perApur).OrderBy(Function(t) (t.idTipoRetorno = TipoRetorno.REJEITADOS) Or (t.excluido = True)).FirstOrDefault
                            ElseIf itemFolha.indApuracao = 2 Then
                                ' The yearly query filters on the same IntegerToString(Ano) text
                                ' as its count above, so both see the same rows.
                                getESocial = listaESocial.Where(Function(t) t.cpf = itemFolha.cpf And t.perApur = IntegerToString(Ano)).OrderBy(Function(t) (t.idTipoRetorno = TipoRetorno.REJEITADOS) Or (t.excluido = True)).FirstOrDefault
                            End If

                            ' A record with idTipoRetorno 2, or one flagged excluido, counts as
                            ' not sent, so a fresh original event is built. Any other existing
                            ' record leaves this worker out of the result.
                            If (getESocial.idTipoRetorno = TipoRetorno.REJEITADOS) Or (getESocial.excluido = True) Then


                                ' Same layout as the other copies; the worker is sent again as an
                                ' original event, not as a correction.
                                Dim itemESocial As New S1200Mapping
                                itemESocial.indRetif = 1
                                ' Nothing from the rejected or excluded record is reused. The
                                ' resent event has no receipt number and rebuilds all its content
                                ' from the payroll item.
                                itemESocial.nrRecibo = Nothing
                                itemESocial.indApuracao = itemFolha.indApuracao

                                If itemESocial.indApuracao = 1 Then
                                    itemESocial.perApur = PerApur
                                ElseIf itemESocial.indApuracao = 2 Then
                                    itemESocial.perApur = IntegerToString(Ano)
                                End If
                                itemESocial.tpAmb = TipoAmbiente
                                itemESocial.procEmi = 1
                                itemESocial.verProc = VersaoAplicativoEsocial
                                itemESocial.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                                itemESocial.IDOperacao = OperacaoEvento.INCLUSAO
                                itemESocial.Usuario = UsuarioBanco
                                itemESocial.Maquina = Environment.MachineName
                                itemESocial.tpInsc = 1
                                itemESocial.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                itemESocial.cpf = itemFolha.cpf
                                itemESocial.nome = itemFolha.nome
                                itemESocial.nmTrab = itemFolha.nmTrab
                                itemESocial.dtNascto = itemFolha.dtNascto
                                itemESocial.indMV = itemFolha.indMV
                                Dim listaRemunOutrEmpr As New List(Of S1200RemunOutrEmpr)
                                If (Not String.IsNullOrEmpty(IntegerToString(itemFolha.indMV)) And (Not IsNothing(itemFolha.listaRemunOutrEmpr))) Then
                                    For Each itemRemuneracao As S1200RemunOutrEmpr In itemFolha.listaRemunOutrEmpr
                                        Dim remuneracao As New S1200RemunOutrEmpr
                                        remuneracao.cpf = itemRemuneracao.cpf
                                        remuneracao.tpInsc = itemRemuneracao.tpInsc
                                        remuneracao.nrInsc = itemRemuneracao.nrInsc
                                        remuneracao.codCateg = itemRemuneracao.codCateg
                                        remuneracao.vlrRemunOE = itemRemuneracao.vlrRemunOE
                                        listaRemunOutrEmpr.Add(remuneracao)
                                    Next
                                    itemESocial.listaRemunOutrEmpr = listaRemunOutrEmpr
                                End If

                                Dim listaDmDev As New List(Of S1200Dmdev)

                                For Each itemDmDev As S1200Dmdev In itemFolha.listaDmDev
                                    Dim dmDev As New S1200Dmdev
                                    dmDev.cpf = itemDmDev.cpf
                                    dmDev.dtPgto = itemDmDev.dtPgto
                                    dmDev.ideDmDev = itemDmDev.ideDmDev & "-" & itemDmDev.codCateg
                                    dmDev.codCateg = itemDmDev.codCateg
                                    Dim listaInfoPerApurIdeEstabLot As New List(Of S1200InfoPerApurIdeEstabLot)
                                    For Each itemInfoPerApurIdeEstabLot As S1200InfoPerApurIdeEstabLot In itemDmDev.listaInfoPerApurIdeEstabLot
                                        Dim infoPerApurIdeEstabLot As New S1200InfoPerApurIdeEstabLot
                                        infoPerApurIdeEstabLot.cpf = itemInfoPerApurIdeEstabLot.cpf
                                        infoPerApurIdeEstabLot.tpInsc = itemInfoPerApurIdeEstabLot.tpInsc
                                        infoPerApurIdeEstabLot.nrInsc = itemInfoPerApurIdeEstabLot.nrInsc
                                        infoPerApurIdeEstabLot.ideDmDev = dmDev.ideDmDev
                                        infoPerApurIdeEstabLot.codLotacao = itemInfoPerApurIdeEstabLot.codLotacao
                                        infoPerApurIdeEstabLot.qtdDiasAv = itemInfoPerApurIdeEstabLot.qtdDiasAv
                                        Dim listaRemunPerApur As New List(Of S1200RemunPerApur)
                                        For Each itemRemunPerApur As S1200RemunPerApur In itemInfoPerApurIdeEstabLot.listaRemunPerApur
                                            Dim remunPerApur As New S1200RemunPerApur
                                            remunPerApur.IDTrabalhador = itemRemunPerApur.IDTrabalhador
                                            remunPerApur.ideDmDev = dmDev.ideDmDev

                                            If itemDmDev.codCateg <> 701 Then
                                                ' The matricula lookup runs again for the resent
                                                ' event, so its matricula comes from the helper's
                                                ' current answer and not from getESocial.
                                                Dim qtdadeMatricula = ContarMatriculaAnterior(remunPerApur.IDTrabalhador)
                                                If qtdadeMatricula = 0 Then
                                                    remunPerApur.matricula = itemRemunPerApur.matricula
                                                Else
                                                    remunPerApur.matricula = RetornaMatriculaAnteriorGeradaEsocial(remunPerApur.IDTrabalhador)
                                                End If
                                            ElseIf (itemDmDev.codCateg = 701) And (IsNothing(itemESocial.nmTrab) And IsNothing(itemESocial.dtNascto)) Then
                                                remunPerApur.matricula = itemRemunPerApur.matricula
                                            End If
                                            remunPerApur.indSimples = itemRemunPerApur.indSimples

                                            Dim listaInfoPerApurItensRemun As New List(Of S1200InfoPerApurItensRemun)
                                            For Each itemInfoPerApurItensRemun As S1200InfoPerApurItensRemun In itemRemunPerApur.listaInfoPerApurItensRemun
                                                Dim infoPerApurItensRemun As New S1200InfoPerApurItensRemun
                                                infoPerApurItensRemun.IDTrabalhador = itemInfoPerApurItensRemun.IDTrabalhador
                                                infoPerApurItensRemun.ideDmDev = dmDev.ideDmDev
                                                infoPerApurItensRemun.codRubr = itemInfoPerApurItensRemun.codRubr
                                                infoPerApurItensRemun.ideTabRubr = itemInfoPerApurItensRemun.ideTabRubr
                                                If (itemInfoPerApurItensRemun.qtdRubr > 0) Then
                                                    infoPerApurItensRemun.qtdRubr = itemInfoPerApurItensRemun.qtdRubr
                                                Else
                                                    infoPerApurItensRemun.qtdRubr = Nothing
                                                End If
                                                If (itemInfoPerApurItensRemun.fatorRubr > 0) Then
                                                    infoPerApurItensRemun.fatorRubr = itemInfoPerApurItensRemun.fatorRubr
                                                Else
                                                    infoPerApurItensRemun.fatorRubr = Nothing
                                                End If
                                                If (itemInfoPerApurItensRemun.vrRubr > 0) Then
                                                    infoPerApurItensRemun.vrRubr = itemInfoPerApurItensRemun.vrRubr
                                                Else
                                                    infoPerApurItensRemun.vrRubr = Nothing
                                                End If

                                                infoPerApurItensRemun.natRubr = itemInfoPerApurItensRemun.natRubr
                                                infoPerApurItensRemun.descFolha = itemInfoPerApurItensRemun.descFolha
                                                infoPerApurItensRemun.indApurIR = itemInfoPerApurItensRemun.indApurIR
                                                listaInfoPerApurItensRemun.Add(infoPerApurItensRemun)
                                            Next

                                            remunPerApur.grauExp = itemRemunPerApur.grauExp

                                            remunPerApur.listaInfoPerApurItensRemun = listaInfoPerApurItensRemun
                                            listaRemunPerApur.Add(remunPerApur)
                                        Next
                                        infoPerApurIdeEstabLot.listaRemunPerApur = listaRemunPerApur
                                        listaInfoPerApurIdeEstabLot.Add(infoPerApurIdeEstabLot)
                                    Next
                                    dmDev.listaInfoPerApurIdeEstabLot = listaInfoPerApurIdeEstabLot
                                    dmDev.codCBO = itemDmDev.codCBO

                                    listaDmDev.Add(dmDev)
                                Next
                                itemESocial.listaDmDev = listaDmDev
                                ' In this Else branch at most one event is added per worker. It is
                                ' this resent one, or none when the preferred record is neither
                                ' rejected nor excluded.
                                listaGeral.Add(itemESocial)

                            End If

                        End If
                    Next

                End If

            Else

                ' Receipt mode writes to PrincipalForm directly, so this branch needs the main
                ' form's progress bar and status label. The original-event branches touch no form.
                With PrincipalForm
                    ' The bar is reset here so a previous run's value does not carry over. Its
                    ' maximum is the number of payroll workers.
                    .BarraCarregamento.EditValue = 0
                    ' With an empty payroll list the maximum is 0, the loop below does not run,
                    ' and the method returns an empty list.
                    .BarraCarregamento.Properties.Maximum = listaFolha.Count
                    ' The status text is set once here and is not changed again in this method,
                    ' either after the loop ends or in the Catch.
                    .statusLabel.Text = "Analisando Itens de Retificação ..."
                End With

                ' GetIdesocial runs once for every pair of payroll worker and selected receipt, so
                ' the work grows with the size of both lists.
                For Each itemFolha As S1200Mapping In listaFolha

                    ' Example: 200 payroll workers and 3 selected receipts give 600 GetIdesocial
                    ' calls, because the same receipt is fetched again for every worker.
                    For Each itemNumeroRecibos As EnviadosGrid In listaNumeroRecibo

                        ' Receipts for which GetIdesocial returns Nothing are skipped without
                        ' notice.
                        Dim itemIdeSocial = GetIdesocial(itemNumeroRecibos.IdESocial)

                        ' A Nothing result adds nothing for this pair, and the loop moves on to
                        ' the next selected receipt.
                        If Not IsNothing(itemIdeSocial) Then

                            ' Only idTipoRetorno SUCESSO passes. Rejected receipts and any other
                            ' return type are skipped, so a correction is built only from an
                            ' accepted submission.
                            If itemIdeSocial.idTipoRetorno = TipoRetorno.SUCESSO Then
                                ' A corrected event is built only for an accepted receipt
                                ' (idTipoRetorno 1) whose cpf, indApuracao and perApur all match
                                ' this payroll worker. For yearly items this compares against the
                                ' payroll's own perApur, unlike the yearly lookup in the other
                                ' branch. A worker matched by several selected receipts gets one
                                ' corrected event per receipt.
                                If (itemIdeSocial.cpf = itemFolha.cpf) And (itemIdeSocial.indApuracao = itemFolha.indApuracao) And (itemIdeSocial.perApur = itemFolha.perApur) Then

                                    ' Same layout as the original-event copies except for indRetif
                                    ' and nrRecibo.
                                    Dim itemESocial As New S1200Mapping
                                    ' indRetif 2, together with the accepted submission's receipt
                                    ' number, marks this event as a correction of that submission.
                                    itemESocial.indRetif = 2
                                    ' The receipt number is taken from the record GetIdesocial
                                    ' returned, not from the grid row. The grid row supplies only
                                    ' IdESocial.
                                    itemESocial.nrRecibo = itemIdeSocial.numeroRecibo
                                    ' The payroll's indApuracao equals the receipt's here, since
                                    ' the test above required them to be equal.
                                    itemESocial.indApuracao = itemFolha.indApuracao
                                    ' perApur is rebuilt from Ano and Mes rather than copied from
                                    ' the matched receipt.
                                    If itemESocial.indApuracao = 1 Then
                                        itemESocial.perApur = PerApur
                                    ElseIf itemESocial.indApuracao = 2 Then
                                        itemESocial.perApur = IntegerToString(Ano)
                                    End If
                                    itemESocial.tpAmb = TipoAmbiente
                                    itemESocial.procEmi = 1
                                    itemESocial.verProc = VersaoAplicativoEsocial
                                    ' Each correction is stamped when it is built, not with the
                                    ' time of the accepted submission it replaces.
                                    itemESocial.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                                    itemESocial.IDOperacao = OperacaoEvento.INCLUSAO
                                    itemESocial.Usuario = UsuarioBanco
                                    itemESocial.Maquina = Environment.MachineName
                                    itemESocial.tpInsc = 1
                                    itemESocial.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                    ' cpf equals itemIdeSocial.cpf because of the match test, so
                                    ' the correction targets the same worker as the accepted
                                    ' receipt.
                                    itemESocial.cpf = itemFolha.cpf
                                    itemESocial.nome = itemFolha.nome
                                    itemESocial.nmTrab = itemFolha.nmTrab
                                    itemESocial.dtNascto = itemFolha.dtNascto
                                    itemESocial.indMV = itemFolha.indMV
                                    Dim listaRemunOutrEmpr As New List(Of S1200RemunOutrEmpr)
                                    If (Not String.IsNullOrEmpty(IntegerToString(itemFolha.indMV)) And (Not IsNothing(itemFolha.listaRemunOutrEmpr))) Then
                                        For Each itemRemuneracao As S1200RemunOutrEmpr In itemFolha.listaRemunOutrEmpr
                                            Dim remuneracao As New S1200RemunOutrEmpr
                                            remuneracao.cpf = itemRemuneracao.cpf
                                            remuneracao.tpInsc = itemRemuneracao.tpInsc
                                            remuneracao.nrInsc = itemRemuneracao.nrInsc
                                            remuneracao.codCateg = itemRemuneracao.codCateg
                                            remuneracao.vlrRemunOE = itemRemuneracao.vlrRemunOE
                                            listaRemunOutrEmpr.Add(remuneracao)
                                        Next
                                        itemESocial.listaRemunOutrEmpr = listaRemunOutrEmpr
                                    End If

                                    ' All payment content of a correction comes from the current
                                    ' payroll item. The accepted submission contributes only its
                                    ' receipt number, so a correction carries every current
                                    ' payroll value.
                                    Dim listaDmDev As New List(Of S1200Dmdev)

                                    For Each itemDmDev As S1200Dmdev In itemFolha.listaDmDev
                                        Dim dmDev As New S1200Dmdev
                                        dmDev.cpf = itemDmDev.cpf
                                        dmDev.dtPgto = itemDmDev.dtPgto
                                        ' Under the same suffix rule, a payment whose payroll id
                                        ' and category are unchanged gets the same ideDmDev it had
                                        ' when first built, for example "15-101" both times.
                                        dmDev.ideDmDev = itemDmDev.ideDmDev & "-" & itemDmDev.codCateg
                                        dmDev.codCateg = itemDmDev.codCateg
                                        Dim listaInfoPerApurIdeEstabLot As New List(Of S1200InfoPerApurIdeEstabLot)
                                        For Each itemInfoPerApurIdeEstabLot As S1200InfoPerApurIdeEstabLot In itemDmDev.listaInfoPerApurIdeEstabLot
                                            Dim infoPerApurIdeEstabLot As New S1200InfoPerApurIdeEstabLot
                                            infoPerApurIdeEstabLot.cpf = itemInfoPerApurIdeEstabLot.cpf
                                            infoPerApurIdeEstabLot.tpInsc = itemInfoPerApurIdeEstabLot.tpInsc
                                            infoPerApurIdeEstabLot.nrInsc = itemInfoPerApurIdeEstabLot.nrInsc
                                            infoPerApurIdeEstabLot.ideDmDev = dmDev.ideDmDev
                                            infoPerApurIdeEstabLot.codLotacao = itemInfoPerApurIdeEstabLot.codLotacao
                                            infoPerApurIdeEstabLot.qtdDiasAv = itemInfoPerApurIdeEstabLot.qtdDiasAv
                                            Dim listaRemunPerApur As New List(Of S1200RemunPerApur)
                                            For Each itemRemunPerApur As S1200RemunPerApur In itemInfoPerApurIdeEstabLot.listaRemunPerApur
                                                Dim remunPerApur As New S1200RemunPerApur
                                                remunPerApur.IDTrabalhador = itemRemunPerApur.IDTrabalhador
                                                remunPerApur.ideDmDev = dmDev.ideDmDev

                                                If itemDmDev.codCateg <> 701 Then
                                                    Dim QTDADE = ContarMatriculaAnterior(remunPerApur.IDTrabalhador)
                                                    If QTDADE = 0 Then
                                                        remunPerApur.matricula = itemRemunPerApur.matricula
                                                    Else
                                                        remunPerApur.matricula = RetornaMatriculaAnteriorGeradaEsocial(remunPerApur.IDTrabalhador)
                                                    End If
                                                ElseIf (itemDmDev.codCateg = 701) And (IsNothing(itemESocial.nmTrab) And IsNothing(itemESocial.dtNascto)) Then
                                                    remunPerApur.matricula = itemRemunPerApur.matricula
                                                End If
                                                remunPerApur.indSimples = itemRemunPerApur.indSimples

                                                Dim listaInfoPerApurItensRemun As New List(Of S1200InfoPerApurItensRemun)
                                                For Each itemInfoPerApurItensRemun As S1200InfoPerApurItensRemun In itemRemunPerApur.listaInfoPerApurItensRemun
                                                    Dim infoPerApurItensRemun As New S1200InfoPerApurItensRemun
                                                    infoPerApurItensRemun.IDTrabalhador = itemInfoPerApurItensRemun.IDTrabalhador
                                                    infoPerApurItensRemun.ideDmDev = dmDev.ideDmDev
                                                    infoPerApurItensRemun.codRubr = itemInfoPerApurItensRemun.codRubr
                                                    infoPerApurItensRemun.ideTabRubr = itemInfoPerApurItensRemun.ideTabRubr
                                                    If (itemInfoPerApurItensRemun.qtdRubr > 0) Then
                                                        infoPerApurItensRemun.qtdRubr = itemInfoPerApurItensRemun.qtdRubr
                                                    Else
                                                        infoPerApurItensRemun.qtdRubr = Nothing
                                                    End If
                                                    If (itemInfoPerApurItensRemun.fatorRubr > 0) Then
                                                        infoPerApurItensRemun.fatorRubr = itemInfoPerApurItensRemun.fatorRubr
                                                    Else
                                                        infoPerApurItensRemun.fatorRubr = Nothing
                                                    End If
                                                    If (itemInfoPerApurItensRemun.vrRubr > 0) Then
                                                        infoPerApurItensRemun.vrRubr = itemInfoPerApurItensRemun.vrRubr
                                                    Else
                                                        infoPerApurItensRemun.vrRubr = Nothing
                                                    End If

                                                    infoPerApurItensRemun.natRubr = itemInfoPerApurItensRemun.natRubr
                                                    infoPerApurItensRemun.descFolha = itemInfoPerApurItensRemun.descFolha
                                                    infoPerApurItensRemun.indApurIR = itemInfoPerApurItensRemun.indApurIR
                                                    listaInfoPerApurItensRemun.Add(infoPerApurItensRemun)
                                                Next

                                                remunPerApur.grauExp = itemRemunPerApur.grauExp

                                                remunPerApur.listaInfoPerApurItensRemun = listaInfoPerApurItensRemun
                                                listaRemunPerApur.Add(remunPerApur)
                                            Next
                                            infoPerApurIdeEstabLot.listaRemunPerApur = listaRemunPerApur
                                            listaInfoPerApurIdeEstabLot.Add(infoPerApurIdeEstabLot)
                                        Next
                                        dmDev.listaInfoPerApurIdeEstabLot = listaInfoPerApurIdeEstabLot
                                        dmDev.codCBO = itemDmDev.codCBO

                                        listaDmDev.Add(dmDev)
                                    Next
                                    itemESocial.listaDmDev = listaDmDev
                                    ' Each correction is a separate object tree even when two
                                    ' receipts match the same worker, so changing one event's
                                    ' lists leaves the others untouched.
                                    listaGeral.Add(itemESocial)

                                End If
                            End If
                        End If
                    Next
                    ' DoEvents lets the window repaint the progress bar during this long loop. It
                    ' also dispatches pending user input while the method is still running.
                    Application.DoEvents()
                    ' The bar advances once per payroll worker, after all receipts have been
                    ' checked for that worker.
                    PrincipalForm.BarraCarregamento.EditValue += 1
                Next
            End If

            ' In receipt mode this list can be empty when no selected receipt matches any payroll
            ' worker.
            Return listaGeral
        Catch ex As Exception
            ' ex.ToString includes the stack trace. Callers get Nothing, never a partial list, and
            ' must check for it.
            MsgBox(ex.ToString)
            ' The Catch does not reset BarraCarregamento or statusLabel. In receipt mode they keep
            ' the values they had reached when the error occurred.
            Return Nothing
        End Try

    End Function

End Class
