' Builds the S1207Mapping events to send from payroll data, choosing for each worker between a new
' event (indRetif 1) and a correction that carries a receipt number (indRetif 2). RETORNA_DADOS
' loads two lists from fresh S1207Business instances: ListFolha with the payroll workers and
' ListESocial with events already on record. It compares them by worker, indApuracao, CPF and
' period. Each output event is rebuilt level by level from a payroll worker (DmDev, establishment,
' item), and all three levels share one composed ideDmDev key. Period, environment, version, user
' and employer number are read from [Shared], so those must be set before the call. The correction
' path also updates the PrincipalForm progress bar and status label.
Partial Public Class S1207Business

#Region "RETORNA DADOS DOS PRORPIO ESOCIAL OU RETIFICAÇÃO"
    ''' <summary>
    ''' With no receipt list, builds new events (indRetif 1) from the payroll. With a receipt list,
    ''' builds only correction events (indRetif 2). Any exception is passed on to the caller,
    ''' S1207.Gera, which shows it and returns Nothing.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S1207Mapping)

        ' Collects every event built by any branch; it is the only result, so an empty list means
        ' no payroll worker qualified in the chosen mode.
        Dim ListaGeral As New List(Of S1207Mapping)
        Try


            ' Monthly period as year, hyphen, two-digit month: PadLeft turns a month of "3" into
            ' "03", so the result has the form year-03, while "11" stays as it is.
            Dim PerApuracaoESocial As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")

            ' ListaMapping is used as the set of events already on record: it is searched by
            ' worker and indApuracao, and its idTipoRetorno and excluido flags decide whether a
            ' new event is still needed.
            Dim ListaMapping As List(Of S1207Mapping) = (New S1207Business).ListESocial
            ' ListFolha drives every branch: one output event is built per payroll worker at most,
            ' except in the correction path, where one is built per matching receipt.
            Dim ListaFolha As List(Of S1207Mapping) = (New S1207Business).ListFolha

            ' New events are built only when no receipt list is given; the correction block
            ' further down runs only when one is, so a single call never mixes indRetif 1 and 2.
            If IsNothing(listaNumeroRecibo) Then

                ' With no events on record at all, every payroll worker becomes a new event
                ' without any comparison.
                If ListaMapping.Count = 0 Then


                    For Each e As S1207Mapping In ListaFolha
                        Dim i As New S1207Mapping
                        i.indRetif = 1
                        i.nrRecibo = Nothing
                        i.indApuracao = e.indApuracao


                        ' indApuracao 1 gets the year-month period and 2 gets the year alone; any
                        ' other value leaves perApur unset.
                        If i.indApuracao = 1 Then
                            i.perApur = PerApuracaoESocial
                        ElseIf i.indApuracao = 2 Then
                            ' CInt throws if [Shared].Ano is not numeric, and that exception
                            ' leaves through the Catch below.
                            i.perApur = ExtendedMethods.IntegerToString(CInt([Shared].Ano))
                        End If

                        i.tpAmb = [Shared].TipoAmbiente
                        i.procEmi = 1
                        i.verProc = [Shared].VersaoAplicativoEsocial

                        'Trabalhador
                        i.IDTrabalhador = e.IDTrabalhador
                        i.IDOperacao = OperacaoEvento.INCLUSAO
                        'controle
                        i.Usuario = [Shared].UsuarioBanco
                        i.Maquina = Environment.MachineName

                        'IDE empregador
                        i.tpInsc = 1
                        ' Mid is 1-based and keeps the first eight characters of the employer
                        ' number; a shorter value is taken whole.
                        i.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                        'ideTrabalhador
                        i.Cpf = e.Cpf
                        i.nome = e.nome

                        'lista DMDEV
                        Dim listaDMDEV As New List(Of S1207DmDev)
                        For Each f As S1207DmDev In e.listaDmDev
                            Dim x As New S1207DmDev
                            x.IDTrabalhador = f.IDTrabalhador
                            'ambos sao necessarios para amarrar
                            x.ideDmDev = f.ideDmDev & "-" & f.nrBeneficio
                            x.nrBeneficio = f.nrBeneficio
                            'infoPerApur
                            x.dtPgto = f.dtPgto

                            'Calcularemos para o menor nível 
                            Dim listaInfoPerApur_IdeEstab As New List(Of S1207InfoPerApur_IdeEstab)
                            ' Each establishment and item is a new object holding copied values,
                            ' so later changes to the output do not touch the payroll objects.
                            For Each l As S1207InfoPerApur_IdeEstab In f.listaInfoPerApur_IdeEstab
                                Dim ide As New S1207InfoPerApur_IdeEstab
                                ide.IDTrabalhador = l.IDTrabalhador
                                ide.tpInsc = l.tpInsc
                                ide.nrInsc = l.nrInsc
                                ide.ideDmDev = x.ideDmDev

                                Dim listaInfoPerApur_ItensRemun As New List(Of S1207InfoPerApur_ItensRemun)
                                ' In this branch an establishment is added only when it has an
                                ' item list, so one whose list is Nothing is dropped. The other
                                ' two branches keep it with an empty list.
                                If Not IsNothing(l.listaInfoPerApur_ItensRemun) Then
                                    For Each p In l.listaInfoPerApur_ItensRemun
                                        Dim item As New S1207InfoPerApur_ItensRemun
                                        item.IDTrabalhador = p.IDTrabalhador
                                        item.ideDmDev = x.ideDmDev
                                        item.codRubr = p.codRubr
                                        item.ideTabRubr = p.ideTabRubr
                                        ' Any quantity, factor or value not above zero is replaced
                                        ' by Nothing, so only positive figures are carried over
                                        ' from the payroll.
                                        item.qtdRubr = If(p.qtdRubr > 0, p.qtdRubr, Nothing)
                                        item.fatorRubr = If(p.fatorRubr > 0, p.fatorRubr, Nothing)
                                        item.vrRubr = If(p.vrRubr > 0, p.vrRubr, Nothing)
                                        item.indApurIR = p.indApurIR
                                        listaInfoPerApur_ItensRemun.Add(item)
                                    Next

                                    ide.listaInfoPerApur_ItensRemun = listaInfoPerApur_ItensRemun

                                    listaInfoPerApur_IdeEstab.Add(ide)
                                End If
                            Next
                            x.listaInfoPerApur_IdeEstab = listaInfoPerApur_IdeEstab

                            listaDMDEV.Add(x)
                        Next
                        i.listaDmDev = listaDMDEV

                        ListaGeral.Add(i)

                    Next

                Else

                    ' Events already exist on record, so each payroll worker is checked against
                    ' them before deciding what to build.
                    For Each e As S1207Mapping In ListaFolha 'Somente quando existe um evento já envido.
                        'verificar retificação se o trabalhador existe.
                        Dim vQtdTrabalhador As Integer
                        If e.indApuracao = 1 Then
                            ' The count matches on worker only, in both arms, so any recorded
                            ' event for the worker sends it to the Else path whatever that event's
                            ' indApuracao.
                            vQtdTrabalhador = ListaMapping.Where(Function(x) x.IDTrabalhador = e.IDTrabalhador).Count
                        ElseIf e.indApuracao = 2 Then
                            vQtdTrabalhador = ListaMapping.Where(Function(x) x.IDTrabalhador = e.IDTrabalhador).Count
                        End If

                        'Trabalh empresa começará a receber retorno a falta de retorno do eventos de envio do eSocial.
                        'Não estavam sendo processados e enviados esta qtd para o servidor. Descobrimos isto aqui.
                        If vQtdTrabalhador = 0 Then
                            ' A worker with no recorded event is built exactly as in the first
                            ' branch, except that establishments without items are kept.
                            Dim i As New S1207Mapping
                            i.indRetif = 1
                            i.nrRecibo = Nothing
                            i.indApuracao = e.indApuracao

                            If i.indApuracao = 1 Then
                                i.perApur = PerApuracaoESocial
                            ElseIf i.indApuracao = 2 Then
                                i.perApur = ExtendedMethods.IntegerToString(CInt([Shared].Ano))
                            End If

                            i.tpAmb = [Shared].TipoAmbiente
                            i.procEmi = 1
                            i.verProc = [Shared].VersaoAplicativoEsocial

                            'Trabalhador
                            i.IDTrabalhador = e.IDTrabalhador
                            i.IDOperacao = OperacaoEvento.INCLUSAO
                            'controle
                            i.Usuario = [Shared].UsuarioBanco
                            i.Maquina = Environment.MachineName

                            'IDE empregador
                            i.tpInsc = 1
                            i.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                            'ideTrabalhador
                            i.Cpf = e.Cpf
                            i.nome = e.nome

                            'lista DMDEV
                            Dim listaDMDEV As New List(Of S1207DmDev)
                            For Each f As S1207DmDev In e.listaDmDev
                                Dim x As New S1207DmDev
                                x.IDTrabalhador = f.IDTrabalhador
                                'ambos sao necessarios para amarrar
                                x.ideDmDev = f.ideDmDev & "-" & f.nrBeneficio
                                x.nrBeneficio = f.nrBeneficio
                                'infoPerApur
                                x.dtPgto = f.dtPgto

                                'Calcularemos para o menor nível 
                                Dim listaInfoPerApur_IdeEstab As New List(Of S1207InfoPerApur_IdeEstab)
                                For Each l As S1207InfoPerApur_IdeEstab In f.listaInfoPerApur_IdeEstab
                                    Dim ide As New S1207InfoPerApur_IdeEstab
                                    ide.IDTrabalhador = l.IDTrabalhador
                                    ide.tpInsc = l.tpInsc
                                    ide.nrInsc = l.nrInsc
                                    ide.ideDmDev = x.ideDmDev

                                    Dim listaInfoPerApur_ItensRemun As New List(Of S1207InfoPerApur_ItensRemun)
                                    If Not IsNothing(l.listaInfoPerApur_ItensRemun) Then
                                        For Each p In l.listaInfoPerApur_ItensRemun
                                            Dim item As New S1207InfoPerApur_ItensRemun
                                            item.IDTrabalhador = p.IDTrabalhador
                                            item.ideDmDev = x.ideDmDev
                                            item.codRubr = p.codRubr
                                            item.ideTabRubr = p.ideTabRubr
                                            item.qtdRubr = If(p.qtdRubr > 0, p.qtdRubr, Nothing)
                                            item.fatorRubr = If(p.fatorRubr > 0, p.fatorRubr, Nothing)
                                            item.vrRubr = If(p.vrRubr > 0, p.vrRubr, Nothing)
                                            item.indApurIR = p.indApurIR
                                            listaInfoPerApur_ItensRemun.Add(item)
                                        Next
                                    End If

                                    ide.listaInfoPerApur_ItensRemun = listaInfoPerApur_ItensRemun

                                    listaInfoPerApur_IdeEstab.Add(ide)
                                Next
                                x.listaInfoPerApur_IdeEstab = listaInfoPerApur_IdeEstab

                                listaDMDEV.Add(x)
                            Next
                            i.listaDmDev = listaDMDEV

                            ListaGeral.Add(i)







                        Else

                            ' The Else path applies when the worker has at least one recorded
                            ' event; the lookup below narrows it to the payroll row's own
                            ' indApuracao.
                            Dim vLocalizaEventoAlterar As New S1207Mapping

                            If e.indApuracao = 1 Then
                                ' SingleOrDefault allows at most one registered event per worker
                                ' and indApuracao. A second one throws, and the error is passed
                                ' on to the caller.
                                vLocalizaEventoAlterar = ListaMapping.Where(Function(x) x.IDTrabalhador = e.IDTrabalhador And x.indApuracao = 1).SingleOrDefault
                            ElseIf e.indApuracao = 2 Then
                                vLocalizaEventoAlterar = ListaMapping.Where(Function(x) x.IDTrabalhador = e.IDTrabalhador And x.indApuracao = 2).SingleOrDefault
                            End If

                            'Apenas para esclarecer: o IdTipoRetorno = 2 é exclusivo para identificar exclusão. Já o campo: excluido, também é utilizado para verificar outras situações.
                            If IsNothing(vLocalizaEventoAlterar) OrElse (vLocalizaEventoAlterar.idTipoRetorno = TipoRetorno.REJEITADOS Or vLocalizaEventoAlterar.excluido = True) Then
                                ' The earlier event was excluded, or none exists for this indApuracao,
                                ' so the worker is reported as a new event without a receipt.
                                Dim i As New S1207Mapping
                                ' When a matching event exists and was neither rejected nor
                                ' excluded, this If is skipped and the worker adds nothing here.
                                ' Changing such an event needs the receipt-list path.
                                i.indRetif = 1
                                i.nrRecibo = Nothing
                                i.indApuracao = e.indApuracao

                                If i.indApuracao = 1 Then
                                    i.perApur = PerApuracaoESocial
                                ElseIf i.indApuracao = 2 Then
                                    i.perApur = ExtendedMethods.IntegerToString(CInt([Shared].Ano))
                                End If

                                i.tpAmb = [Shared].TipoAmbiente
                                i.procEmi = 1
                                i.verProc = [Shared].VersaoAplicativoEsocial

                                'Trabalhador
                                i.IDTrabalhador = e.IDTrabalhador
                                i.IDOperacao = OperacaoEvento.INCLUSAO
                                'controle
                                i.Usuario = [Shared].UsuarioBanco
                                i.Maquina = Environment.MachineName

                                'IDE empregador
                                i.tpInsc = 1
                                i.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                                'ideTrabalhador
                                i.Cpf = e.Cpf
                                i.nome = e.nome

                                'lista DMDEV
                                Dim listaDMDEV As New List(Of S1207DmDev)
                                For Each f As S1207DmDev In e.listaDmDev
                                    Dim x As New S1207DmDev
                                    x.IDTrabalhador = f.IDTrabalhador
                                    'ambos sao necessarios para amarrar
                                    x.ideDmDev = f.ideDmDev & "-" & f.nrBeneficio
                                    x.nrBeneficio = f.nrBeneficio
                                    'infoPerApur
                                    x.dtPgto = f.dtPgto

                                    'Calcularemos para o menor nível 
                                    Dim listaInfoPerApur_IdeEstab As New List(Of S1207InfoPerApur_IdeEstab)
                                    For Each l As S1207InfoPerApur_IdeEstab In f.listaInfoPerApur_IdeEstab
                                        Dim ide As New S1207InfoPerApur_IdeEstab
                                        ide.IDTrabalhador = l.IDTrabalhador
                                        ide.tpInsc = l.tpInsc
                                        ide.nrInsc = l.nrInsc
                                        ide.ideDmDev = x.ideDmDev

                                        Dim listaInfoPerApur_ItensRemun As New List(Of S1207InfoPerApur_ItensRemun)
                                        If Not IsNothing(l.listaInfoPerApur_ItensRemun) Then
                                        For Each p In l.listaInfoPerApur_ItensRemun
                                            Dim item As New S1207InfoPerApur_ItensRemun
                                            item.IDTrabalhador = p.IDTrabalhador
                                            item.ideDmDev = x.ideDmDev
                                            item.codRubr = p.codRubr
                                            item.ideTabRubr = p.ideTabRubr
                                            item.qtdRubr = If(p.qtdRubr > 0, p.qtdRubr, Nothing)
                                            item.fatorRubr = If(p.fatorRubr > 0, p.fatorRubr, Nothing)
                                            item.vrRubr = If(p.vrRubr > 0, p.vrRubr, Nothing)
                                            item.indApurIR = p.indApurIR
                                            listaInfoPerApur_ItensRemun.Add(item)
                                        Next
                                        End If

                                        ide.listaInfoPerApur_ItensRemun = listaInfoPerApur_ItensRemun

                                        listaInfoPerApur_IdeEstab.Add(ide)
                                    Next
                                    x.listaInfoPerApur_IdeEstab = listaInfoPerApur_IdeEstab

                                    listaDMDEV.Add(x)
                                Next
                                i.listaDmDev = listaDMDEV

                                ListaGeral.Add(i)
                            End If

                        End If

                    Next

                End If

            End If

            If Not IsNothing(listaNumeroRecibo) Then
                ' Progress is counted per payroll worker, not per receipt: the bar is reset here
                ' and raised by one after each worker's receipts have been checked.
                PrincipalForm.BarraCarregamento.EditValue = 0
                ' The bar maximum is the payroll worker count.
                PrincipalForm.BarraCarregamento.Properties.Maximum = ListaFolha.Count
                PrincipalForm.statusLabel.Text = "Analisando Itens de Retificação ..."

                'Utilizada para retificações.
                For Each e As S1207Mapping In ListaFolha 'Somente quando existe um evento já envido.
                    'verificar retificação se o trabalhador existe baseado na folha.

                    For Each u In listaNumeroRecibo

                        ' GetIdesocial is called once per receipt for every payroll worker, so 50
                        ' workers and 4 receipts mean 200 lookups.
                        Dim Resultradosesocial As S1207Mapping = GetIdesocial(u.IdESocial)
                        ' Receipts whose lookup returns Nothing, or whose event did not end in
                        ' SUCESSO, are passed over without producing anything.
                        If Not IsNothing(Resultradosesocial) Then

                            'identificação do evento original:
                            If Resultradosesocial.idTipoRetorno = TipoRetorno.SUCESSO Then

                                ' A receipt belongs to a worker only when indApuracao, CPF and
                                ' perApur all agree. The payroll perApur must therefore be in the
                                ' same format as the recorded one. Each matching receipt adds its
                                ' own correction, so two successful matches for one worker give
                                ' two entries.
                                If Resultradosesocial.indApuracao = e.indApuracao And Resultradosesocial.Cpf = e.Cpf And Resultradosesocial.perApur = e.perApur Then
                                    'preparando o evento para processar a retificação com Recibo.
                                    'Utilizado para Retificações
                                    Dim i As New S1207Mapping
                                    i.indRetif = 2
                                    ' The correction points at the recorded event through its
                                    ' receipt number. This is the only field that differs in kind
                                    ' from the new-event branches, apart from indRetif.
                                    i.nrRecibo = Resultradosesocial.numeroRecibo
                                    i.indApuracao = e.indApuracao

                                    If i.indApuracao = 1 Then
                                        ' The period is rebuilt from [Shared] rather than copied
                                        ' from the payroll row that was just matched, so the two
                                        ' agree only when the payroll perApur uses the same
                                        ' year-month form.
                                        i.perApur = PerApuracaoESocial
                                    ElseIf i.indApuracao = 2 Then
                                        i.perApur = ExtendedMethods.IntegerToString(CInt([Shared].Ano))
                                    End If

                                    i.tpAmb = [Shared].TipoAmbiente
                                    i.procEmi = 1
                                    i.verProc = [Shared].VersaoAplicativoEsocial

                                    'Trabalhador
                                    i.IDTrabalhador = e.IDTrabalhador
                                    ' IDOperacao is set to INCLUSAO even for a correction; the
                                    ' kind of event is carried by indRetif and nrRecibo.
                                    i.IDOperacao = OperacaoEvento.INCLUSAO
                                    'controle
                                    i.Usuario = [Shared].UsuarioBanco
                                    i.Maquina = Environment.MachineName

                                    'IDE empregador
                                    i.tpInsc = 1
                                    i.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                                    'ideTrabalhador
                                    i.Cpf = e.Cpf
                                    i.nome = e.nome

                                    'lista DMDEV
                                    Dim listaDMDEV As New List(Of S1207DmDev)
                                    For Each f As S1207DmDev In e.listaDmDev
                                        Dim x As New S1207DmDev
                                        x.IDTrabalhador = f.IDTrabalhador
                                        'ambos sao necessarios para amarrar
                                        x.ideDmDev = f.ideDmDev & "-" & f.nrBeneficio
                                        x.nrBeneficio = f.nrBeneficio
                                        'infoPerApur
                                        x.dtPgto = f.dtPgto

                                        'Calcularemos para o menor nível 
                                        Dim listaInfoPerApur_IdeEstab As New List(Of S1207InfoPerApur_IdeEstab)
                                        For Each l As S1207InfoPerApur_IdeEstab In f.listaInfoPerApur_IdeEstab
                                            Dim ide As New S1207InfoPerApur_IdeEstab
                                            ide.IDTrabalhador = l.IDTrabalhador
                                            ide.tpInsc = l.tpInsc
                                            ide.nrInsc = l.nrInsc
                                            ide.ideDmDev = x.ideDmDev

                                            ' As in the second and third branches, the
                                            ' establishment is added even when its item list is
                                            ' Nothing, with an empty item list.
                                            Dim listaInfoPerApur_ItensRemun As New List(Of S1207InfoPerApur_ItensRemun)
                                            ' Here the item list is iterated only when it is not
                                            ' Nothing, as in the first two branches.
                                            If Not IsNothing(l.listaInfoPerApur_ItensRemun) Then
                                            For Each p In l.listaInfoPerApur_ItensRemun
                                                Dim item As New S1207InfoPerApur_ItensRemun
                                                item.IDTrabalhador = p.IDTrabalhador
                                                item.ideDmDev = x.ideDmDev
                                                item.codRubr = p.codRubr
                                                item.ideTabRubr = p.ideTabRubr
                                                item.qtdRubr = If(p.qtdRubr > 0, p.qtdRubr, Nothing)
                                                item.fatorRubr = If(p.fatorRubr > 0, p.fatorRubr, Nothing)
                                                item.vrRubr = If(p.vrRubr > 0, p.vrRubr, Nothing)
                                                item.indApurIR = p.indApurIR
                                                listaInfoPerApur_ItensRemun.Add(item)
                                            Next
                                            End If

                                            ide.listaInfoPerApur_ItensRemun = listaInfoPerApur_ItensRemun

                                            listaInfoPerApur_IdeEstab.Add(ide)
                                        Next
                                        x.listaInfoPerApur_IdeEstab = listaInfoPerApur_IdeEstab

                                        listaDMDEV.Add(x)
                                    Next
                                    i.listaDmDev = listaDMDEV

                                    ListaGeral.Add(i)

                                End If

                            End If


                        End If

                    Next

                    ' DoEvents lets the form repaint the bar and label while this loop holds the
                    ' UI thread.
                    Application.DoEvents()
                    PrincipalForm.BarraCarregamento.EditValue += 1
                Next


            End If

            ' In correction mode the list holds only indRetif 2 entries, and it is empty when no
            ' receipt matched.
            Return ListaGeral
        Catch ex As Exception
            ' The caller, S1207.Gera, shows the error and returns Nothing.
            Throw
        End Try
    End Function
#End Region

End Class
