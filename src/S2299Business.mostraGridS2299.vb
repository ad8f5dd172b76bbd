' Builds the list of S2299 termination events ("Desligamento") shown in a grid by comparing
' payroll records with S2299Mapping records that carry an eSocial return status, and with the
' S2200Mapping admission records. A first pass over the payroll proposes, for each record, either
' a new inclusion or an alteration event. It needs an accepted, non-excluded admission, and for
' alterations a termination date that differs from the stored one or a stored termination marked
' excluded. A second pass appends stored records that were rejected or are still awaiting
' processing, copying their protocol, receipt, message and id. It reads [Shared].VersaoEsocial and
' calls ContarMatriculaAnterior, and any exception yields an empty list after a message box.
Imports System.ServiceModel
Imports BraleLio.ServiceReference
Imports System.IO.Compression
Imports System.IO.File

Partial Public Class S2299Business


    ''' <summary>
    ''' listFolha drives both passes; listESocial is matched by cpf and IDTrabalhador, and
    ''' listEsocialPrimario by cpf with matricula or IDTrabalhador, depending on the branch. Each
    ''' payroll record yields at most one event: the first pass adds at most one per record, the
    ''' second pass needs REJEITADOS or AGUARDANDO_PROCESSAMENTO, and the first pass only emits for
    ''' stored records with no match or with SUCESSO.
    ''' </summary>
    Public Function mostraGridS2299(ByVal listESocial As List(Of S2299Mapping), ByVal listFolha As List(Of S2299Mapping), ByVal listEsocialPrimario As List(Of S2200Mapping)) As List(Of Evento)

        Try

            ' Shared by both passes, so the grid lists the new and alteration events in payroll
            ' order first, then the rejected and pending ones.
            Dim listEventos As New List(Of Evento)
            Dim dtPrimeiroDiaMes As String = [Shared].Ano & "-" & [Shared].Mes & "-01"

            If listEsocialPrimario.Count = 0 And listEsocialPrimario.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO).Count >= 1 Then
                Return listEventos
            End If

            ' Each payroll record is classified separately; the branch depends on whether any
            ' S2299 status records exist at all, then on whether one exists for this contract.
            For Each registroFolha In listFolha

                ' With no S2299 status records at all, every payroll record is a candidate for a
                ' first inclusion.
                If listESocial.Count = 0 Then

                    ' SingleOrDefault gives Nothing when no admission matches this cpf and
                    ' matricula, so the record is skipped. It throws when two or more match, and
                    ' the Catch then makes the whole call return an empty list.
                    Dim eventoInicialEsocial = listEsocialPrimario.Where(Function(x) x.cpf = registroFolha.cpf And x.matricula = registroFolha.matricula).SingleOrDefault

                    'Verifica se eSocial possuí evento inicial 
                    If Not IsNothing(eventoInicialEsocial) Then

                        ' Both flags must be True: the admission was accepted (SUCESSO) and is not
                        ' marked excluido. A termination is only proposed for a contract whose
                        ' admission stands.
                        Dim situacaoEsocial = eventoInicialEsocial.idTipoRetorno = TipoRetorno.SUCESSO
                        Dim situacaoExcluido = Not eventoInicialEsocial.excluido


                        If situacaoEsocial = True AndAlso situacaoExcluido = True Then

                            Dim cont As Integer = 0

                            ' eventoInicialEsocial was selected by this same cpf and matricula, so
                            ' this test holds, and cont becomes 1 exactly when the payroll record
                            ' carries a dtDeslig.
                            If eventoInicialEsocial.cpf = registroFolha.cpf And eventoInicialEsocial.matricula = registroFolha.matricula Then
                                If Not IsNothing(registroFolha.dtDeslig) Then
                                    cont = 1
                                End If

                            End If

                            ' The second test matches on IDTrabalhador and cpf, and only applies
                            ' when ContarMatriculaAnterior returns 1. It can only set cont to 1,
                            ' under the same dtDeslig condition, so it never clears a result from
                            ' the test above.
                            Dim contMatriculaAnterior As Integer = ContarMatriculaAnterior(registroFolha.IDTrabalhador)

                            'Quando o trabalhador já existia em período anterior 'S2299'
                            If contMatriculaAnterior = 1 Then

                                If eventoInicialEsocial.IDTrabalhador = registroFolha.IDTrabalhador AndAlso eventoInicialEsocial.cpf = registroFolha.cpf Then

                                    If Not IsNothing(registroFolha.dtDeslig) Then
                                        cont = 1
                                    End If
                                End If

                            End If

                            ' cont is a 0/1 flag; only 1 produces an event.
                            If cont = 1 Then

                                Dim ev = New Evento
                                ev.Nome = "S2299"
                                ev.Descricao = "Desligamento"
                                ' Protocol, return XML, receipt and Id are blank because nothing
                                ' has been sent for this contract yet. The second pass instead
                                ' copies them from the stored record.
                                ev.IniValid = ""
                                ev.Grupo = New Utils().GetGrupo(ev.Nome)
                                ' The schema is a fixed namespace plus the version that
                                ' Utils.RetornaVersaoXSD returns for the event's XSD name and
                                ' [Shared].VersaoEsocial. XSD keeps the bare name.
                                ev.Schema = "http://www.esocial.gov.br/schema/evt/evtDeslig/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                                ev.XSD = Utils.eventoXml(ev.Nome)
                                ev.Protocolo = ""
                                ev.XmlRetorno = ""
                                ' New terminations go out as INCLUSAO with NAO_GERADO; only the
                                ' alteration paths below use ALTERACAO.
                                ev.IDOperacao = OperacaoEvento.INCLUSAO
                                ev.SituacaoEnvio = "Aguardando Envio"
                                ev.idTipoRetorno = TipoRetorno.NAO_GERADO 'Aguardando Envio esocial
                                ev.NumeroRecibo = ""
                                ' Identifies the worker in the grid, for example IDTrabalhador 15,
                                ' cpf "X", matricula "7" and name "Y" give "15 - X - 7 - Y".
                                ev.Observacao = registroFolha.IDTrabalhador & " - " & registroFolha.cpf & " - " & registroFolha.matricula & " - " & registroFolha.nmTrab
                                ev.Id = ""

                                listEventos.Add(ev)

                            End If

                        End If
                    End If

                Else 'Else Da ESocial > 0

                    'Caso de inclusão
                    Dim existeESocial = listESocial.Where(Function(x) x.cpf = registroFolha.cpf And x.IDTrabalhador = registroFolha.IDTrabalhador).Count

                    ' A contract (CPF and IDTrabalhador) with no S2299 record yet is treated as a new
                    ' termination and goes through the same checks as the branch for an empty list.
                    If existeESocial = 0 Then

                        ' Same checks as the empty-list branch. It is reached when S2299 status
                        ' records exist but none has this cpf and IDTrabalhador.
                        Dim eventoInicialEsocial = listEsocialPrimario.Where(Function(x) x.cpf = registroFolha.cpf And x.matricula = registroFolha.matricula).SingleOrDefault

                        'Verifica se eSocial possuí evento inicial 
                        If Not IsNothing(eventoInicialEsocial) Then

                            Dim situacaoEsocial = eventoInicialEsocial.idTipoRetorno = TipoRetorno.SUCESSO
                            Dim situacaoExcluido = Not eventoInicialEsocial.excluido

                            If situacaoEsocial = True AndAlso situacaoExcluido = True Then

                                Dim cont As Integer = 0

                                If eventoInicialEsocial.cpf = registroFolha.cpf And eventoInicialEsocial.matricula = registroFolha.matricula Then
                                    If Not IsNothing(registroFolha.dtDeslig) Then
                                        cont = 1
                                    End If

                                End If

                                ' As above, this can only confirm cont = 1 when dtDeslig is
                                ' present.
                                Dim contMatriculaAnterior As Integer = ContarMatriculaAnterior(registroFolha.IDTrabalhador)

                                'Quando o trabalhador já existia em período anterior 'S2299'
                                If contMatriculaAnterior = 1 Then

                                    If eventoInicialEsocial.IDTrabalhador = registroFolha.IDTrabalhador AndAlso eventoInicialEsocial.cpf = registroFolha.cpf Then

                                        If Not IsNothing(registroFolha.dtDeslig) Then
                                            cont = 1
                                        End If
                                    End If

                                End If


                                ' Same event as the empty-list branch: INCLUSAO, NAO_GERADO and
                                ' blank protocol fields.
                                If cont = 1 Then

                                    Dim ev = New Evento
                                    ev.Nome = "S2299"
                                    ev.Descricao = "Desligamento"
                                    ev.IniValid = ""
                                    ev.Grupo = New Utils().GetGrupo(ev.Nome)
                                    ev.Schema = "http://www.esocial.gov.br/schema/evt/evtDeslig/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                                    ev.XSD = Utils.eventoXml(ev.Nome)
                                    ev.Protocolo = ""
                                    ev.XmlRetorno = ""
                                    ev.IDOperacao = OperacaoEvento.INCLUSAO
                                    ev.SituacaoEnvio = "Aguardando Envio"
                                    ev.idTipoRetorno = TipoRetorno.NAO_GERADO 'Aguardando Envio esocial
                                    ev.NumeroRecibo = ""
                                    ev.Observacao = registroFolha.IDTrabalhador & " - " & registroFolha.cpf & " - " & registroFolha.matricula & " - " & registroFolha.nmTrab
                                    ev.Id = ""

                                    listEventos.Add(ev)

                                End If

                            End If
                        End If
                    Else

                        'Alteração estes dados necessitam de alteração
                        Dim existeESocialAlteracao = listESocial.Where(Function(x) x.cpf = registroFolha.cpf And x.IDTrabalhador = registroFolha.IDTrabalhador).SingleOrDefault

                        ' The Where above has the same predicate as the count, so more than one
                        ' stored record for this contract makes SingleOrDefault throw, and the
                        ' call returns an empty list.
                        If Not IsNothing(existeESocialAlteracao) Then

                            'Caso o evento da folha necessite de uma inclusão ao esocial 
                            'Precisamos verificar se esse evento está corretos, pois se houver alguma alteração na folha que já foi aceita no esocial
                            'Existe a necessidade de criar um novo evento de alteração
                            'Os dados que verificamos estão indicando uma necessidade de retificação 

                            Dim retorno = existeESocialAlteracao.idTipoRetorno = TipoRetorno.SUCESSO
                            ' Path for a stored termination that was accepted and not excluded. An
                            ' alteration is only proposed when the payroll data no longer agrees
                            ' with it.
                            Dim esocialExcluido = Not existeESocialAlteracao.excluido

                            If retorno = True AndAlso esocialExcluido = True Then

                                Dim cont As Integer = 0

                                If existeESocialAlteracao.cpf = registroFolha.cpf And existeESocialAlteracao.matricula = registroFolha.matricula Then
                                    ' Only the termination date is compared. A stored date one day
                                    ' earlier than the payroll date gives cont = 1; equal dates
                                    ' leave 0 and no event.
                                    If existeESocialAlteracao.dtDeslig <> registroFolha.dtDeslig Then
                                        cont = 1
                                    End If
                                End If

                                ' The second test uses IDTrabalhador and cpf instead of matricula,
                                ' with the same date comparison.
                                Dim contMatriculaAnterior As Integer = ContarMatriculaAnterior(registroFolha.IDTrabalhador)

                                'Quando o trabalhador já existia em período anterior 'S2299'
                                If contMatriculaAnterior = 1 Then

                                    If existeESocialAlteracao.IDTrabalhador = registroFolha.IDTrabalhador AndAlso existeESocialAlteracao.cpf = registroFolha.cpf Then

                                        If existeESocialAlteracao.dtDeslig <> registroFolha.dtDeslig Then
                                            cont = 1
                                        End If
                                    End If


                                End If


                                If cont = 1 Then

                                    Dim sqlInsert As S2206Mapping
                                    sqlInsert = New S2206Mapping
                                    Dim ev = New Evento
                                    ev.Nome = "S2299"
                                    ev.Descricao = "Desligamento"
                                    ev.IniValid = ""
                                    ev.Grupo = New Utils().GetGrupo(ev.Nome)
                                    ev.Schema = "http://www.esocial.gov.br/schema/evt/evtDeslig/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                                    ev.XSD = Utils.eventoXml(ev.Nome)
                                    ev.Protocolo = ""
                                    ev.XmlRetorno = ""
                                    ' Marked ALTERACAO but still NAO_GERADO, so the grid offers it
                                    ' for sending.
                                    ev.IDOperacao = OperacaoEvento.ALTERACAO
                                    ev.SituacaoEnvio = "Alterarção"
                                    ev.idTipoRetorno = TipoRetorno.NAO_GERADO 'Alteração esocial
                                    ev.NumeroRecibo = ""
                                    ev.Observacao = registroFolha.IDTrabalhador & " - " & registroFolha.cpf & " - " & registroFolha.matricula & " - " & registroFolha.nmTrab
                                    ev.Id = ""

                                    listEventos.Add(ev)

                                End If

                            Else

                                ' Reached when the stored termination is not accepted or is
                                ' excluded. esocialExcluido now holds excluido itself, not its
                                ' negation, so the next test selects a termination that was
                                ' accepted and then excluded.
                                retorno = existeESocialAlteracao.idTipoRetorno = TipoRetorno.SUCESSO
                                esocialExcluido = existeESocialAlteracao.excluido

                                If retorno = True AndAlso esocialExcluido = True Then

                                    ' This admission lookup uses cpf and IDTrabalhador, not
                                    ' matricula as in the inclusion branches. The admission must
                                    ' still be accepted and not excluded before the termination is
                                    ' proposed again.
                                    Dim eventoCriacao = listEsocialPrimario.Where(Function(x) x.cpf = registroFolha.cpf And x.IDTrabalhador = registroFolha.IDTrabalhador).SingleOrDefault

                                    If Not IsNothing(eventoCriacao) Then

                                        Dim tipoRetornoCriacao = eventoCriacao.idTipoRetorno = TipoRetorno.SUCESSO
                                        Dim esocialExcluidoCriacao = Not eventoCriacao.excluido

                                        If tipoRetornoCriacao = True AndAlso esocialExcluidoCriacao = True Then

                                            Dim cont As Integer = 0

                                            If existeESocialAlteracao.cpf = registroFolha.cpf And existeESocialAlteracao.matricula = registroFolha.matricula Then
                                                ' On this path excluido is True, so the right side
                                                ' of OrElse holds, and cont becomes 1 whenever cpf
                                                ' and matricula match, whatever the two dates are.
                                                If existeESocialAlteracao.dtDeslig <> registroFolha.dtDeslig OrElse existeESocialAlteracao.excluido = True Then
                                                    cont = 1
                                                End If
                                            End If

                                            ' The IDTrabalhador and cpf test likewise succeeds
                                            ' whenever it is evaluated, because excluido is True
                                            ' here.
                                            Dim contMatriculaAnterior As Integer = ContarMatriculaAnterior(registroFolha.IDTrabalhador)

                                            'Quando o trabalhador já existia em período anterior 'S2299'
                                            If contMatriculaAnterior = 1 Then
                                                If existeESocialAlteracao.IDTrabalhador = registroFolha.IDTrabalhador AndAlso existeESocialAlteracao.cpf = registroFolha.cpf Then
                                                    If existeESocialAlteracao.dtDeslig <> registroFolha.dtDeslig OrElse existeESocialAlteracao.excluido = True Then
                                                        cont = 1
                                                    End If
                                                End If

                                            End If


                                            ' An accepted termination that was later excluded is
                                            ' proposed again for this contract, as long as its
                                            ' admission stands.
                                            If cont = 1 Then

                                                Dim sqlInsert As S2206Mapping
                                                sqlInsert = New S2206Mapping
                                                Dim ev = New Evento
                                                ev.Nome = "S2299"
                                                ev.Descricao = "Desligamento"
                                                ev.IniValid = ""
                                                ev.Grupo = New Utils().GetGrupo(ev.Nome)
                                                ev.Schema = "http://www.esocial.gov.br/schema/evt/evtDeslig/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                                                ev.XSD = Utils.eventoXml(ev.Nome)
                                                ev.Protocolo = ""
                                                ev.XmlRetorno = ""
                                                ' Sent as ALTERACAO with NAO_GERADO, like the
                                                ' date-change alteration above.
                                                ev.IDOperacao = OperacaoEvento.ALTERACAO
                                                ev.SituacaoEnvio = "Alterarção"
                                                ev.idTipoRetorno = TipoRetorno.NAO_GERADO 'Aguardando Envio esocial
                                                ev.NumeroRecibo = ""
                                                ev.Observacao = registroFolha.IDTrabalhador & " - " & registroFolha.cpf & " - " & registroFolha.matricula & " - " & registroFolha.nmTrab
                                                ev.Id = ""

                                                listEventos.Add(ev)

                                            End If

                                        End If
                                    End If
                                End If

                            End If


                        End If

                    End If

                End If

            Next


            Dim gridList As Evento


            ' Second pass over the same payroll records, to show stored terminations whose last
            ' return was a rejection or is still pending. Records without a stored match, or with
            ' any other status, add nothing here.
            For Each esocial In listFolha

                ' Same cpf and IDTrabalhador predicate as the first pass. Two matches make
                ' SingleOrDefault throw, and the Catch returns an empty list, dropping the events
                ' built so far.
                Dim existeESocial = listESocial.Where(Function(x) x.cpf = esocial.cpf And x.IDTrabalhador = esocial.IDTrabalhador).SingleOrDefault

                If Not IsNothing(existeESocial) Then

                    ' Rejected records keep their stored protocol, receipt, IDOperacao and
                    ' IdESocial, and the processing message goes into XmlRetorno, so the grid can
                    ' show why eSocial rejected the record. IniValid is not set on these events.
                    If existeESocial.idTipoRetorno = TipoRetorno.REJEITADOS Then

                        gridList = New Evento
                        gridList.Nome = "S2299"
                        gridList.Descricao = "Desligamento"
                        gridList.Grupo = New Utils().GetGrupo(gridList.Nome)
                        gridList.Schema = "http://www.esocial.gov.br/schema/evt/evtDeslig/" & Utils.RetornaVersaoXSD(Utils.eventoXml(gridList.Nome), [Shared].VersaoEsocial)
                        gridList.XSD = Utils.eventoXml(gridList.Nome)
                        gridList.Protocolo = existeESocial.Protocolo
                        gridList.XmlRetorno = existeESocial.mensagemProcessamento
                        gridList.IDOperacao = existeESocial.IDOperacao
                        gridList.SituacaoEnvio = "Rejeitado"
                        gridList.idTipoRetorno = TipoRetorno.REJEITADOS 'Rejeitado
                        gridList.NumeroRecibo = existeESocial.numeroRecibo
                        gridList.Observacao = esocial.IDTrabalhador & " - " & esocial.cpf & " - " & esocial.matricula & " - " & esocial.nmTrab
                        gridList.Id = existeESocial.IdESocial
                        listEventos.Add(gridList)

                    ElseIf existeESocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                        ' Pending records carry the same copied fields; only SituacaoEnvio and
                        ' idTipoRetorno differ from the rejected case.
                        gridList = New Evento
                        gridList.Nome = "S2299"
                        gridList.Descricao = "Desligamento"
                        gridList.Grupo = New Utils().GetGrupo(gridList.Nome)
                        gridList.Schema = "http://www.esocial.gov.br/schema/evt/evtDeslig/" & Utils.RetornaVersaoXSD(Utils.eventoXml(gridList.Nome), [Shared].VersaoEsocial)
                        gridList.XSD = Utils.eventoXml(gridList.Nome)
                        gridList.Protocolo = existeESocial.Protocolo
                        gridList.XmlRetorno = existeESocial.mensagemProcessamento
                        gridList.IDOperacao = existeESocial.IDOperacao
                        gridList.SituacaoEnvio = "Aguardando Processamento"
                        gridList.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO 'Aguardando Processamento
                        gridList.NumeroRecibo = existeESocial.numeroRecibo
                        gridList.Observacao = esocial.IDTrabalhador & " - " & esocial.cpf & " - " & esocial.matricula & " - " & esocial.nmTrab
                        gridList.Id = existeESocial.IdESocial
                        listEventos.Add(gridList)
                    End If

                End If
            Next

            ' The list is empty when no payroll record meets any branch, for example when
            ' listFolha is empty.
            Return listEventos

        Catch ex As Exception
            ' Any exception shows the full trace and returns an empty list. The whole grid is
            ' then blank rather than partial, and the caller never receives Nothing.
            MsgBox(ex.ToString())

            ' A fresh list is returned instead of listEventos, so events added before the failure
            ' are discarded.
            Return New List(Of Evento)

        End Try

    End Function

End Class
