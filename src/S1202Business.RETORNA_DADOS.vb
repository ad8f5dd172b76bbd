Partial Public Class S1202Business

    ''' <summary>
    ''' Returns Nothing, not an empty list, when anything throws. With listaNumeroRecibo left as
    ''' Nothing it builds original events only. With any list, even an empty one, it builds
    ''' rectifications only.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S1202Mapping)

        ' Everything below, including the progress bar and status label updates on PrincipalForm,
        ' runs inside this Try. A failure in any load, lookup, query, conversion or UI call drops
        ' the partly built list and goes straight to the Catch.
        Try
            ' Collects every event built by either path, in the order of listafolha. In the
            ' rectification path, records also follow the receipt order within each payroll item.
            ' This list is returned on success and may be empty.
            Dim listaEventos = New List(Of S1202Mapping)
            ' Computed once per call and reused by every branch, so all monthly records and all
            ' monthly queries in one run share the same period string.
            Dim retornaPerapur As String
            ' The month is padded to two digits, so Mes "7" gives "07" and the period reads year,
            ' hyphen, two-digit month. The monthly comparisons with listaESocial below rely on
            ' this exact form.
            retornaPerapur = Ano & "-" & Mes.PadLeft(2, "0")

            ' Previously sent S1202 events, loaded through a new S1202Business instance rather
            ' than this one. The inclusion path uses their count to pick a branch and then queries
            ' them by indApuracao, cpf and perApur. The rectification path reads events through
            ' GetIdesocial instead.
            Dim listaESocial = New S1202Business().ListESocial()
            ' Payroll items, also loaded through a fresh instance. Each item carries one worker's
            ' cpf, nome, indApuracao and perApur, plus the dmDev tree that every branch copies
            ' into a new event. Both paths walk this list in its own order.
            Dim listafolha = New S1202Business().ListFolha()
            ' Nothing selects the inclusion path. An empty list skips it and enters the
            ' rectification block instead. There the inner receipt loop never runs, so the result
            ' is an empty list while the progress bar still advances once per payroll item.
            If IsNothing(listaNumeroRecibo) Then
                'Inclusão
                If (listaESocial.Count = 0) Then
                    ' With no sent events at all there is nothing to compare against. Every
                    ' payroll item therefore yields exactly one original event, whatever its cpf
                    ' or period.
                    For Each itemFolha In listafolha
                        Dim dadosEvento = New S1202Mapping
                        ' indRetif 1 with no receipt marks an original event rather than a
                        ' rectification.
                        dadosEvento.indRetif = 1
                        ' The original-event pattern is indRetif 1 with nrRecibo Nothing. Every
                        ' inclusion branch repeats it; only the rectification block sets a
                        ' receipt.
                        dadosEvento.nrRecibo = Nothing
                        ' Copied straight from the payroll item. The If below reads it back from
                        ' dadosEvento, so the stored indicator and the chosen period format always
                        ' agree.
                        dadosEvento.indApuracao = itemFolha.indApuracao
                        ' indApuracao 1 uses the year-month period and 2 uses the year alone. Any
                        ' other value leaves perApur unset.
                        If dadosEvento.indApuracao = 1 Then
                            dadosEvento.perApur = retornaPerapur
                        ElseIf dadosEvento.indApuracao = 2 Then
                            ' The annual period comes from [Shared].Ano, converted with
                            ' ExtendedMethods.IntegerToString. The monthly string uses the class's
                            ' own Ano and Mes, so the two formats draw on different members. CInt
                            ' throws if [Shared].Ano cannot be converted, which ends in the Catch.
                            dadosEvento.perApur = ExtendedMethods.IntegerToString(CInt([Shared].Ano))
                        End If
                        ' Environment, emission process code 1 and application version are
                        ' identical for every record in the run, since they come from [Shared] and
                        ' constants.
                        dadosEvento.tpAmb = [Shared].TipoAmbiente
                        dadosEvento.procEmi = 1
                        dadosEvento.verProc = [Shared].VersaoAplicativoEsocial
                        dadosEvento.IDOperacao = OperacaoEvento.INCLUSAO
                        ' Usuario holds the database user from [Shared] and Maquina the local
                        ' machine name, stamping each record with where it was built.
                        dadosEvento.Usuario = [Shared].UsuarioBanco
                        dadosEvento.Maquina = System.Environment.MachineName
                        ' The time is local and in 24-hour format, taken when each record is
                        ' built. Records in one run can therefore differ by seconds.
                        dadosEvento.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                        ' tpInsc 1 pairs with the prefix of CNPJEmpregador below. Mid stops at the
                        ' end of the string, so a 14-character value yields its first 8 characters
                        ' and a 5-character value yields all 5.
                        dadosEvento.tpInsc = 1
                        ' Mid is 1-based, so this keeps the first 8 characters of CNPJEmpregador.
                        dadosEvento.nrInsc = Mid(CNPJEmpregador, 1, 8)
                        ' cpf and nome identify the worker on the event. The sent-event queries in
                        ' the next branch match on this same cpf.
                        dadosEvento.cpf = itemFolha.cpf
                        dadosEvento.nome = itemFolha.nome
                        ' Collects the rebuilt demonstratives for this worker. It is assigned to
                        ' dadosEvento only after every nested level has been filled.
                        Dim listaDmDev As New List(Of S1202DmDev)

                        ' The payroll tree (dmDev, establishment, remuneration, items) is rebuilt
                        ' into new objects level by level. The objects from listafolha are never
                        ' added to the result.
                        For Each itemDmDev In itemFolha.listaDmDev
                            ' One new S1202DmDev is made per payroll demonstrative, so the output
                            ' keeps the count and order of itemFolha.listaDmDev.
                            Dim dmdev As New S1202DmDev
                            dmdev.cpf = itemDmDev.cpf
                            ' The category code is appended so each ideDmDev is distinct per
                            ' category. For example, ideDmDev "10" with codCateg "101" becomes
                            ' "10-101". The child records below copy this suffixed value, not the
                            ' raw one.
                            dmdev.ideDmDev = itemDmDev.ideDmDev & "-" & itemDmDev.codCateg
                            ' codCateg is still kept in its own field, next to the suffixed
                            ' identifier. dtPgto below also passes through unchanged.
                            dmdev.codCateg = itemDmDev.codCateg
                            dmdev.dtPgto = itemDmDev.dtPgto
                            ' Establishment records for this demonstrative. Each keeps the tpInsc
                            ' and nrInsc from the payroll, unlike the event header, which uses the
                            ' fixed tpInsc 1 and the CNPJ prefix.
                            Dim listaInfoPerApurIdeEstab As New List(Of S1202InfoPerApurIdeEstab)
                            For Each itemInfoPerApurIdeEstab In itemDmDev.listaInfoPerApur
                                Dim infoPerApurIdeEstab = New S1202InfoPerApurIdeEstab
                                infoPerApurIdeEstab.cpf = itemInfoPerApurIdeEstab.cpf
                                infoPerApurIdeEstab.tpInsc = itemInfoPerApurIdeEstab.tpInsc
                                infoPerApurIdeEstab.nrInsc = itemInfoPerApurIdeEstab.nrInsc
                                ' Uses the suffixed identifier, so establishment, remuneration and
                                ' item records all carry the dmdev value, such as "10-101", rather
                                ' than the payroll's "10".
                                infoPerApurIdeEstab.ideDmDev = dmdev.ideDmDev

                                ' Remuneration records under this establishment, one per payroll
                                ' record, in payroll order.
                                Dim infoPerApurRemunPerApur As New List(Of S1202InfoPerApurRenumPerApur)
                                For Each itemInfoPerApurRemunPerApur In itemInfoPerApurIdeEstab.listaInfoPerApurRemunPerApur
                                    Dim renumperipaerporEstab As New S1202InfoPerApurRenumPerApur
                                    ' IDTrabalhador is copied first because both matricula lookups
                                    ' below are keyed on it.
                                    renumperipaerporEstab.IDTrabalhador = itemInfoPerApurRemunPerApur.IDTrabalhador
                                    renumperipaerporEstab.ideDmDev = dmdev.ideDmDev
                                    ' If an earlier matricula exists for this worker, it replaces
                                    ' the payroll one. This keeps the registration the same as in
                                    ' events already generated.
                                    Dim quant As Integer = ContarMatriculaAnterior(renumperipaerporEstab.IDTrabalhador)

                                    ' The count from ContarMatriculaAnterior only selects the
                                    ' source. Zero keeps the payroll matricula; any other value
                                    ' asks RetornaMatriculaAnteriorGeradaEsocial for the earlier
                                    ' one. Both calls run again for each remuneration record, even
                                    ' for a worker already handled.
                                    If quant = 0 Then
                                        renumperipaerporEstab.matricula = itemInfoPerApurRemunPerApur.matricula
                                    Else
                                        renumperipaerporEstab.matricula = RetornaMatriculaAnteriorGeradaEsocial(renumperipaerporEstab.IDTrabalhador)
                                    End If

                                    ' Rubric items of this remuneration record, rebuilt one for
                                    ' one.
                                    Dim listaInfoPerApurItensRemun As New List(Of S1202InfoPerApurItensRemun)
                                    For Each itemInfoPerApurItensRemun In itemInfoPerApurRemunPerApur.listaInfoPerApurItensRemun
                                        Dim itemperitenremun As New S1202InfoPerApurItensRemun
                                        itemperitenremun.IDTrabalhador = itemInfoPerApurItensRemun.IDTrabalhador
                                        itemperitenremun.ideDmDev = dmdev.ideDmDev
                                        ' codRubr and ideTabRubr are copied unchanged, so the pair
                                        ' names the rubric exactly as the payroll does.
                                        itemperitenremun.codRubr = itemInfoPerApurItensRemun.codRubr
                                        itemperitenremun.ideTabRubr = itemInfoPerApurItensRemun.ideTabRubr

                                        ' Only a positive quantity is copied. Zero or a negative
                                        ' value is set to Nothing instead.
                                        If itemInfoPerApurItensRemun.qtdRubr > 0 Then
                                            itemperitenremun.qtdRubr = itemInfoPerApurItensRemun.qtdRubr
                                        Else
                                            ' For example, a qtdRubr of 0 or -2 reaches this
                                            ' assignment, while 3 is copied above. fatorRubr and
                                            ' vrRubr below follow the same test separately, so one
                                            ' item can keep some values and lose others.
                                            itemperitenremun.qtdRubr = Nothing
                                        End If
                                        ' Only a positive factor is copied. Zero or a negative
                                        ' value is set to Nothing instead.
                                        If itemInfoPerApurItensRemun.fatorRubr > 0 Then
                                            itemperitenremun.fatorRubr = itemInfoPerApurItensRemun.fatorRubr
                                        Else
                                            itemperitenremun.fatorRubr = Nothing
                                        End If
                                        ' Only a positive amount is copied. A zero or negative
                                        ' rubric value is set to Nothing, not passed through.
                                        If itemInfoPerApurItensRemun.vrRubr > 0 Then
                                            itemperitenremun.vrRubr = itemInfoPerApurItensRemun.vrRubr
                                        Else
                                            itemperitenremun.vrRubr = Nothing
                                        End If

                                        ' indApurIR and descFolha are copied without any check,
                                        ' unlike the three numeric fields above.
                                        itemperitenremun.indApurIR = itemInfoPerApurItensRemun.indApurIR
                                        itemperitenremun.descFolha = itemInfoPerApurItensRemun.descFolha

                                        ' Items are added in payroll order. An empty source list
                                        ' leaves an empty list on the remuneration record, not
                                        ' Nothing.
                                        listaInfoPerApurItensRemun.Add(itemperitenremun)
                                    Next
                                    renumperipaerporEstab.listaInfoPerApurItensRemun = listaInfoPerApurItensRemun
                                    infoPerApurRemunPerApur.Add(renumperipaerporEstab)
                                Next
                                ' Lists are attached bottom-up: items to remuneration,
                                ' remuneration to establishment, establishment to demonstrative,
                                ' each only once it is complete.
                                infoPerApurIdeEstab.listaInfoPerApurRemunPerApur = infoPerApurRemunPerApur
                                listaInfoPerApurIdeEstab.Add(infoPerApurIdeEstab)
                            Next
                            dmdev.listaInfoPerApur = listaInfoPerApurIdeEstab
                            listaDmDev.Add(dmdev)
                        Next
                        dadosEvento.listaDmDev = listaDmDev
                        ' The event joins the result only after its whole tree is built. A worker
                        ' with no demonstratives still produces an event, with an empty
                        ' listaDmDev.
                        listaEventos.Add(dadosEvento)
                    Next


                Else
                    ' Sent events exist, so each payroll item is checked against them on its own.
                    ' No match gives an original event; a match gives either a new original or
                    ' nothing.
                    For Each itemPeriodoBanco In listafolha
                        ' The queries below read cpf from this variable. Count and FirstOrDefault
                        ' run the queries at once, inside the current iteration.
                        Dim id_da_look_linq = itemPeriodoBanco ' Para alternativa com LINQ ao invés de loop
                        ' Holds the number of sent events matching this worker and period. The
                        ' branch below only tests it against zero.
                        Dim quantidade As Integer
                        If itemPeriodoBanco.indApuracao = 1 Then
                            ' Counts sent events for this cpf with the same indApuracao and
                            ' period. Zero means nothing was sent yet.
                            quantidade = (From i In listaESocial Where i.indApuracao = 1 AndAlso
                                     i.cpf = id_da_look_linq.cpf AndAlso
                                     i.perApur = retornaPerapur).Count
                        ElseIf itemPeriodoBanco.indApuracao = 2 Then
                            ' Annual check: the sent event's perApur must equal the year string
                            ' built the same way as for the records, so both sides use
                            ' [Shared].Ano.
                            quantidade = (From i In listaESocial Where i.indApuracao = 2 AndAlso
                                     i.cpf = id_da_look_linq.cpf AndAlso
                                     i.perApur = ExtendedMethods.IntegerToString(CInt([Shared].Ano))).Count
                        End If
                        ' Builds the same original event as the branch with no sent events. Keep
                        ' the two in step when either one changes.
                        If quantidade = 0 Then
                            Dim dadosEvento = New S1202Mapping
                            dadosEvento.indRetif = 1
                            dadosEvento.nrRecibo = Nothing
                            dadosEvento.indApuracao = itemPeriodoBanco.indApuracao
                            If dadosEvento.indApuracao = 1 Then
                                dadosEvento.perApur = retornaPerapur
                            ElseIf dadosEvento.indApuracao = 2 Then
                                dadosEvento.perApur = ExtendedMethods.IntegerToString(CInt([Shared].Ano))
                            End If
                            dadosEvento.tpAmb = [Shared].TipoAmbiente
                            dadosEvento.procEmi = 1
                            dadosEvento.verProc = [Shared].VersaoAplicativoEsocial
                            dadosEvento.IDOperacao = OperacaoEvento.INCLUSAO
                            dadosEvento.Usuario = [Shared].UsuarioBanco
                            dadosEvento.Maquina = System.Environment.MachineName
                            dadosEvento.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                            dadosEvento.tpInsc = 1
                            dadosEvento.nrInsc = Mid(CNPJEmpregador, 1, 8)
                            ' cpf and nome come from itemPeriodoBanco, the same item the count
                            ' above compared with listaESocial.
                            dadosEvento.cpf = itemPeriodoBanco.cpf
                            dadosEvento.nome = itemPeriodoBanco.nome
                            Dim listaDmDev As New List(Of S1202DmDev)

                            For Each itemDmDev In itemPeriodoBanco.listaDmDev
                                Dim dmdev As New S1202DmDev
                                dmdev.cpf = itemDmDev.cpf
                                ' Same "-" & codCateg suffix as in the first branch, so events
                                ' built from the same payroll data carry identical identifiers in
                                ' every path.
                                dmdev.ideDmDev = itemDmDev.ideDmDev & "-" & itemDmDev.codCateg
                                dmdev.codCateg = itemDmDev.codCateg
                                dmdev.dtPgto = itemDmDev.dtPgto
                                Dim listaInfoPerApurIdeEstab As New List(Of S1202InfoPerApurIdeEstab)
                                For Each itemInfoPerApurIdeEstab In itemDmDev.listaInfoPerApur
                                    Dim infoPerApurIdeEstab = New S1202InfoPerApurIdeEstab
                                    infoPerApurIdeEstab.cpf = itemInfoPerApurIdeEstab.cpf
                                    infoPerApurIdeEstab.tpInsc = itemInfoPerApurIdeEstab.tpInsc
                                    infoPerApurIdeEstab.nrInsc = itemInfoPerApurIdeEstab.nrInsc
                                    infoPerApurIdeEstab.ideDmDev = dmdev.ideDmDev

                                    Dim infoPerApurRemunPerApur As New List(Of S1202InfoPerApurRenumPerApur)
                                    For Each itemInfoPerApurRemunPerApur In itemInfoPerApurIdeEstab.listaInfoPerApurRemunPerApur
                                        Dim renumperipaerporEstab As New S1202InfoPerApurRenumPerApur
                                        renumperipaerporEstab.IDTrabalhador = itemInfoPerApurRemunPerApur.IDTrabalhador
                                        renumperipaerporEstab.ideDmDev = dmdev.ideDmDev
                                        ' Same matricula rule as the first branch: a nonzero count
                                        ' replaces the payroll matricula with the earlier one.
                                        Dim quant As Integer = ContarMatriculaAnterior(renumperipaerporEstab.IDTrabalhador)

                                        If quant = 0 Then
                                            renumperipaerporEstab.matricula = itemInfoPerApurRemunPerApur.matricula
                                        Else
                                            renumperipaerporEstab.matricula = RetornaMatriculaAnteriorGeradaEsocial(renumperipaerporEstab.IDTrabalhador)
                                        End If

                                        Dim listaInfoPerApurItensRemun As New List(Of S1202InfoPerApurItensRemun)
                                        For Each itemInfoPerApurItensRemun In itemInfoPerApurRemunPerApur.listaInfoPerApurItensRemun
                                            Dim itemperitenremun As New S1202InfoPerApurItensRemun
                                            itemperitenremun.IDTrabalhador = itemInfoPerApurItensRemun.IDTrabalhador
                                            itemperitenremun.ideDmDev = dmdev.ideDmDev
                                            itemperitenremun.codRubr = itemInfoPerApurItensRemun.codRubr
                                            itemperitenremun.ideTabRubr = itemInfoPerApurItensRemun.ideTabRubr

                                            ' Same positive-only rule for quantity, factor and
                                            ' amount as in the first branch.
                                            If itemInfoPerApurItensRemun.qtdRubr > 0 Then
                                                itemperitenremun.qtdRubr = itemInfoPerApurItensRemun.qtdRubr
                                            Else
                                                itemperitenremun.qtdRubr = Nothing
                                            End If
                                            If itemInfoPerApurItensRemun.fatorRubr > 0 Then
                                                itemperitenremun.fatorRubr = itemInfoPerApurItensRemun.fatorRubr
                                            Else
                                                itemperitenremun.fatorRubr = Nothing
                                            End If
                                            If itemInfoPerApurItensRemun.vrRubr > 0 Then
                                                itemperitenremun.vrRubr = itemInfoPerApurItensRemun.vrRubr
                                            Else
                                                itemperitenremun.vrRubr = Nothing
                                            End If

                                            itemperitenremun.indApurIR = itemInfoPerApurItensRemun.indApurIR
                                            itemperitenremun.descFolha = itemInfoPerApurItensRemun.descFolha

                                            listaInfoPerApurItensRemun.Add(itemperitenremun)
                                        Next
                                        renumperipaerporEstab.listaInfoPerApurItensRemun = listaInfoPerApurItensRemun
                                        infoPerApurRemunPerApur.Add(renumperipaerporEstab)
                                    Next
                                    infoPerApurIdeEstab.listaInfoPerApurRemunPerApur = infoPerApurRemunPerApur
                                    listaInfoPerApurIdeEstab.Add(infoPerApurIdeEstab)
                                Next
                                dmdev.listaInfoPerApur = listaInfoPerApurIdeEstab
                                listaDmDev.Add(dmdev)
                            Next
                            dadosEvento.listaDmDev = listaDmDev
                            ' For example, with three payroll items where only the second matches
                            ' a sent event, this branch adds records for the first and third. The
                            ' second goes to the Else below.
                            listaEventos.Add(dadosEvento)


                        Else
                            ' Starts as an empty mapping so evento refers to an object even when
                            ' neither query below runs.
                            Dim evento As S1202Mapping = New S1202Mapping
                            ' Sorting on a Boolean puts False before True. For example, two
                            ' matches keyed True (rejected) and False (accepted) sort accepted
                            ' first, so FirstOrDefault returns the accepted one.
                            If itemPeriodoBanco.indApuracao = 1 Then

                                ' When two sent events share indApuracao, cpf and perApur, one that
                                ' is neither rejected nor excluded is preferred.
                                evento = (From i In listaESocial Where i.indApuracao = 1 AndAlso
                                         i.cpf = id_da_look_linq.cpf AndAlso
                                         i.perApur = retornaPerapur).OrderBy(Function(t) (t.idTipoRetorno = TipoRetorno.REJEITADOS) Or (t.excluido = True)).FirstOrDefault
                            ElseIf itemPeriodoBanco.indApuracao = 2 Then

                                ' Same rule as the monthly query.
                                evento = (From i In listaESocial Where i.indApuracao = 2 AndAlso
                                         i.cpf = id_da_look_linq.cpf AndAlso
                                         i.perApur = ExtendedMethods.IntegerToString(CInt([Shared].Ano))).OrderBy(Function(t) (t.idTipoRetorno = TipoRetorno.REJEITADOS) Or (t.excluido = True)).FirstOrDefault
                            End If

                            ' A sent event whose idTipoRetorno is 2, or which is flagged excluido,
                            ' is sent again as a fresh original. A null excluido counts as false
                            ' in the If. Any other match means the worker is already sent for this
                            ' period and no record is added.
                            Dim Alteracao As Boolean? = evento.idTipoRetorno = TipoRetorno.REJEITADOS
                            ' With that order, the first match is rejected or excluded only when
                            ' every match is. A new record is therefore built only in that case;
                            ' one accepted, non-excluded event for the worker and period is enough
                            ' to add nothing.
                            Dim Excluido As Boolean? = evento.excluido
                            If Alteracao OrElse Excluido Then
                                ' Builds the same original event as the other inclusion branches,
                                ' with indRetif 1 and no receipt.
                                Dim dadosEvento = New S1202Mapping
                                ' indRetif 1 and no receipt again: the rejected or excluded event
                                ' is not rectified but replaced by a new original.
                                dadosEvento.indRetif = 1
                                dadosEvento.nrRecibo = Nothing
                                dadosEvento.indApuracao = itemPeriodoBanco.indApuracao
                                If dadosEvento.indApuracao = 1 Then
                                    dadosEvento.perApur = retornaPerapur
                                ElseIf dadosEvento.indApuracao = 2 Then
                                    dadosEvento.perApur = ExtendedMethods.IntegerToString(CInt([Shared].Ano))
                                End If
                                dadosEvento.tpAmb = [Shared].TipoAmbiente
                                dadosEvento.procEmi = 1
                                dadosEvento.verProc = [Shared].VersaoAplicativoEsocial
                                dadosEvento.IDOperacao = OperacaoEvento.INCLUSAO
                                dadosEvento.Usuario = [Shared].UsuarioBanco
                                dadosEvento.Maquina = System.Environment.MachineName
                                dadosEvento.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                                dadosEvento.tpInsc = 1
                                dadosEvento.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                dadosEvento.cpf = itemPeriodoBanco.cpf
                                dadosEvento.nome = itemPeriodoBanco.nome
                                Dim listaDmDev As New List(Of S1202DmDev)

                                For Each itemDmDev In itemPeriodoBanco.listaDmDev
                                    Dim dmdev As New S1202DmDev
                                    dmdev.cpf = itemDmDev.cpf
                                    ' Same suffix rule as the other branches, keeping the new
                                    ' original's identifiers equal to those of the event it
                                    ' replaces when the payroll data is unchanged.
                                    dmdev.ideDmDev = itemDmDev.ideDmDev & "-" & itemDmDev.codCateg
                                    dmdev.codCateg = itemDmDev.codCateg
                                    dmdev.dtPgto = itemDmDev.dtPgto
                                    Dim listaInfoPerApurIdeEstab As New List(Of S1202InfoPerApurIdeEstab)
                                    For Each itemInfoPerApurIdeEstab In itemDmDev.listaInfoPerApur
                                        Dim infoPerApurIdeEstab = New S1202InfoPerApurIdeEstab
                                        infoPerApurIdeEstab.cpf = itemInfoPerApurIdeEstab.cpf
                                        infoPerApurIdeEstab.tpInsc = itemInfoPerApurIdeEstab.tpInsc
                                        infoPerApurIdeEstab.nrInsc = itemInfoPerApurIdeEstab.nrInsc
                                        ' Takes the suffixed identifier of the enclosing dmdev, so
                                        ' this record carries the same ideDmDev as its
                                        ' remuneration records and items.
                                        infoPerApurIdeEstab.ideDmDev = dmdev.ideDmDev

                                        Dim infoPerApurRemunPerApur As New List(Of S1202InfoPerApurRenumPerApur)
                                        For Each itemInfoPerApurRemunPerApur In itemInfoPerApurIdeEstab.listaInfoPerApurRemunPerApur
                                            Dim renumperipaerporEstab As New S1202InfoPerApurRenumPerApur
                                            renumperipaerporEstab.IDTrabalhador = itemInfoPerApurRemunPerApur.IDTrabalhador
                                            renumperipaerporEstab.ideDmDev = dmdev.ideDmDev
                                            ' Same matricula rule, so a re-sent worker keeps the
                                            ' registration already used in earlier events.
                                            Dim quant As Integer = ContarMatriculaAnterior(renumperipaerporEstab.IDTrabalhador)

                                            If quant = 0 Then
                                                renumperipaerporEstab.matricula = itemInfoPerApurRemunPerApur.matricula
                                            Else
                                                renumperipaerporEstab.matricula = RetornaMatriculaAnteriorGeradaEsocial(renumperipaerporEstab.IDTrabalhador)
                                            End If

                                            Dim listaInfoPerApurItensRemun As New List(Of S1202InfoPerApurItensRemun)
                                            For Each itemInfoPerApurItensRemun In itemInfoPerApurRemunPerApur.listaInfoPerApurItensRemun
                                                Dim itemperitenremun As New S1202InfoPerApurItensRemun
                                                itemperitenremun.IDTrabalhador = itemInfoPerApurItensRemun.IDTrabalhador
                                                itemperitenremun.ideDmDev = dmdev.ideDmDev
                                                itemperitenremun.codRubr = itemInfoPerApurItensRemun.codRubr
                                                itemperitenremun.ideTabRubr = itemInfoPerApurItensRemun.ideTabRubr

                                                ' Same positive-only rule for quantity, factor and
                                                ' amount.
                                                If itemInfoPerApurItensRemun.qtdRubr > 0 Then
                                                    itemperitenremun.qtdRubr = itemInfoPerApurItensRemun.qtdRubr
                                                Else
                                                    itemperitenremun.qtdRubr = Nothing
                                                End If
                                                If itemInfoPerApurItensRemun.fatorRubr > 0 Then
                                                    itemperitenremun.fatorRubr = itemInfoPerApurItensRemun.fatorRubr
                                                Else
                                                    itemperitenremun.fatorRubr = Nothing
                                                End If
                                                If itemInfoPerApurItensRemun.vrRubr > 0 Then
                                                    itemperitenremun.vrRubr = itemInfoPerApurItensRemun.vrRubr
                                                Else
                                                    itemperitenremun.vrRubr = Nothing
                                                End If

                                                itemperitenremun.indApurIR = itemInfoPerApurItensRemun.indApurIR
                                                itemperitenremun.descFolha = itemInfoPerApurItensRemun.descFolha

                                                listaInfoPerApurItensRemun.Add(itemperitenremun)
                                            Next
                                            renumperipaerporEstab.listaInfoPerApurItensRemun = listaInfoPerApurItensRemun
                                            infoPerApurRemunPerApur.Add(renumperipaerporEstab)
                                        Next
                                        infoPerApurIdeEstab.listaInfoPerApurRemunPerApur = infoPerApurRemunPerApur
                                        listaInfoPerApurIdeEstab.Add(infoPerApurIdeEstab)
                                    Next
                                    dmdev.listaInfoPerApur = listaInfoPerApurIdeEstab
                                    listaDmDev.Add(dmdev)
                                Next
                                dadosEvento.listaDmDev = listaDmDev
                                ' This is the only place in the Else that adds a record. When the
                                ' chosen event is neither rejected nor excluded, the iteration
                                ' ends with nothing added for this worker.
                                listaEventos.Add(dadosEvento)
                            End If

                        End If

                    Next
                End If
            End If

            ' Progress is shown on the main window, so this path must run on the UI thread.
            If Not IsNothing(listaNumeroRecibo) Then
                ' The bar is reset and sized to listafolha.Count because it advances once per
                ' payroll item below. For example, 50 items give Maximum 50, and the bar ends at
                ' 50.
                PrincipalForm.BarraCarregamento.EditValue = 0
                PrincipalForm.BarraCarregamento.Properties.Maximum = listafolha.Count
                PrincipalForm.statusLabel.Text = "Analisando Itens de Retificação ..."


                ' The outer loop walks the payroll and the inner loop the receipts, so every
                ' payroll item sees every receipt.
                For Each itemPeriodoBanco In listafolha

                    ' Every receipt is tested against every payroll item, so GetIdesocial runs
                    ' once per pair. For example, 50 payroll items and 20 receipts make 1000
                    ' lookups.
                    For Each item In listaNumeroRecibo

                        ' Each receipt's IdESocial is looked up again for every payroll item. A
                        ' lookup that returns Nothing skips that receipt for this item only.
                        Dim evento As S1202Mapping = GetIdesocial(item.IdESocial)

                        If Not IsNothing(evento) Then

                            ' Only events with idTipoRetorno 1 that match this payroll item on
                            ' indApuracao, cpf and perApur become rectifications. Each qualifying
                            ' receipt adds its own record, so two matching receipts for one worker
                            ' give two rectifications.
                            If evento.idTipoRetorno = TipoRetorno.SUCESSO AndAlso evento.indApuracao = itemPeriodoBanco.indApuracao AndAlso evento.cpf = itemPeriodoBanco.cpf AndAlso evento.perApur = itemPeriodoBanco.perApur Then
                                ' The record tree matches the inclusion branches. Only indRetif
                                ' and nrRecibo differ, so keep all three in step.
                                Dim dadosEvento = New S1202Mapping
                                ' indRetif 2 together with the receipt of the matched event turns
                                ' this record into a rectification of that event. The original
                                ' branches always pair 1 with Nothing.
                                dadosEvento.indRetif = 2
                                ' The receipt comes from the matched event's numeroRecibo, not
                                ' from the grid row that selected it.
                                dadosEvento.nrRecibo = evento.numeroRecibo
                                ' Taken from the payroll item. The match above guarantees it
                                ' equals evento.indApuracao.
                                dadosEvento.indApuracao = itemPeriodoBanco.indApuracao
                                ' perApur is rebuilt from Ano and Mes, not copied from
                                ' itemPeriodoBanco.perApur, although the match above compared the
                                ' latter.
                                If dadosEvento.indApuracao = 1 Then
                                    dadosEvento.perApur = retornaPerapur
                                ElseIf dadosEvento.indApuracao = 2 Then
                                    dadosEvento.perApur = ExtendedMethods.IntegerToString(CInt([Shared].Ano))
                                End If
                                dadosEvento.tpAmb = [Shared].TipoAmbiente
                                dadosEvento.procEmi = 1
                                dadosEvento.verProc = [Shared].VersaoAplicativoEsocial
                                dadosEvento.IDOperacao = OperacaoEvento.INCLUSAO
                                dadosEvento.Usuario = [Shared].UsuarioBanco
                                dadosEvento.Maquina = System.Environment.MachineName
                                dadosEvento.tpInsc = 1
                                dadosEvento.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                dadosEvento.cpf = itemPeriodoBanco.cpf
                                dadosEvento.nome = itemPeriodoBanco.nome
                                ' dataHora is set here after nome, unlike the other branches. The
                                ' order of these assignments does not change the stored values.
                                dadosEvento.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                                Dim listaDmDev As New List(Of S1202DmDev)

                                For Each itemDmDev In itemPeriodoBanco.listaDmDev
                                    Dim dmdev As New S1202DmDev
                                    dmdev.cpf = itemDmDev.cpf
                                    ' Same suffix rule, so a rectification carries the same
                                    ' identifiers as an original built from the same data, for
                                    ' example "10-101" in both.
                                    dmdev.ideDmDev = itemDmDev.ideDmDev & "-" & itemDmDev.codCateg
                                    dmdev.codCateg = itemDmDev.codCateg
                                    dmdev.dtPgto = itemDmDev.dtPgto
                                    Dim listaInfoPerApurIdeEstab As New List(Of S1202InfoPerApurIdeEstab)

                                    For Each itemInfoPerApurIdeEstab In itemDmDev.listaInfoPerApur
                                        Dim infoPerApurIdeEstab = New S1202InfoPerApurIdeEstab
                                        infoPerApurIdeEstab.cpf = itemInfoPerApurIdeEstab.cpf
                                        infoPerApurIdeEstab.tpInsc = itemInfoPerApurIdeEstab.tpInsc
                                        infoPerApurIdeEstab.nrInsc = itemInfoPerApurIdeEstab.nrInsc
                                        ' Takes the suffixed identifier of the enclosing dmdev, so
                                        ' this record carries the same ideDmDev as its
                                        ' remuneration records and items.
                                        infoPerApurIdeEstab.ideDmDev = dmdev.ideDmDev
                                        Dim infoPerApurRemunPerApur As New List(Of S1202InfoPerApurRenumPerApur)

                                        For Each itemInfoPerApurRemunPerApur In itemInfoPerApurIdeEstab.listaInfoPerApurRemunPerApur
                                            Dim renumperipaerporEstab As New S1202InfoPerApurRenumPerApur
                                            renumperipaerporEstab.IDTrabalhador = itemInfoPerApurRemunPerApur.IDTrabalhador
                                            renumperipaerporEstab.ideDmDev = dmdev.ideDmDev
                                            ' Same matricula rule as the inclusion branches.
                                            Dim quant As Integer = ContarMatriculaAnterior(renumperipaerporEstab.IDTrabalhador)

                                            If quant = 0 Then
                                                renumperipaerporEstab.matricula = itemInfoPerApurRemunPerApur.matricula
                                            Else
                                                renumperipaerporEstab.matricula = RetornaMatriculaAnteriorGeradaEsocial(renumperipaerporEstab.IDTrabalhador)
                                            End If

                                            Dim listaInfoPerApurItensRemun As New List(Of S1202InfoPerApurItensRemun)

                                            For Each itemInfoPerApurItensRemun In itemInfoPerApurRemunPerApur.listaInfoPerApurItensRemun
                                                Dim itemperitenremun As New S1202InfoPerApurItensRemun
                                                itemperitenremun.IDTrabalhador = itemInfoPerApurItensRemun.IDTrabalhador
                                                itemperitenremun.ideDmDev = dmdev.ideDmDev
                                                itemperitenremun.codRubr = itemInfoPerApurItensRemun.codRubr
                                                itemperitenremun.ideTabRubr = itemInfoPerApurItensRemun.ideTabRubr


                                                ' Same positive-only rule for quantity, factor and
                                                ' amount.
                                                If itemInfoPerApurItensRemun.qtdRubr > 0 Then
                                                    itemperitenremun.qtdRubr = itemInfoPerApurItensRemun.qtdRubr
                                                Else
                                                    itemperitenremun.qtdRubr = Nothing
                                                End If

                                                If itemInfoPerApurItensRemun.fatorRubr > 0 Then
                                                    itemperitenremun.fatorRubr = itemInfoPerApurItensRemun.fatorRubr
                                                Else
                                                    itemperitenremun.fatorRubr = Nothing
                                                End If
                                                If itemInfoPerApurItensRemun.vrRubr > 0 Then
                                                    itemperitenremun.vrRubr = itemInfoPerApurItensRemun.vrRubr
                                                Else
                                                    itemperitenremun.vrRubr = Nothing
                                                End If

                                                itemperitenremun.indApurIR = itemInfoPerApurItensRemun.indApurIR
                                                itemperitenremun.descFolha = itemInfoPerApurItensRemun.descFolha

                                                listaInfoPerApurItensRemun.Add(itemperitenremun)
                                            Next

                                            renumperipaerporEstab.listaInfoPerApurItensRemun = listaInfoPerApurItensRemun
                                            infoPerApurRemunPerApur.Add(renumperipaerporEstab)
                                        Next

                                        infoPerApurIdeEstab.listaInfoPerApurRemunPerApur = infoPerApurRemunPerApur
                                        listaInfoPerApurIdeEstab.Add(infoPerApurIdeEstab)
                                    Next

                                    dmdev.listaInfoPerApur = listaInfoPerApurIdeEstab
                                    listaDmDev.Add(dmdev)
                                Next

                                dadosEvento.listaDmDev = listaDmDev
                                ' Added once per qualifying receipt, inside the receipt loop, so
                                ' each match contributes its own complete tree.
                                listaEventos.Add(dadosEvento)
                            End If
                        End If
                    Next
                    ' DoEvents lets the form repaint the status label and the progress bar between
                    ' payroll items during this long loop.
                    Application.DoEvents()
                    ' Advances once per payroll item, after all of its receipts have been checked.
                    PrincipalForm.BarraCarregamento.EditValue += 1
                Next
            End If
            ' On success the list is returned and may be empty; it is never Nothing here.
            Return listaEventos
        Catch ex As Exception
            ' The full exception text, including the stack trace, is shown to the user before
            ' Nothing is returned.
            MsgBox(ex.ToString)
            ' Callers must treat Nothing as the failure signal, since an empty list means success
            ' with nothing to send.
            Return Nothing
        End Try
     
    End Function

End Class
