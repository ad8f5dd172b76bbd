' Turns the payroll's S-2240 records and the records already sent to eSocial into the list of
' events shown on screen, and writes a returned protocol back onto a sent log entry.
' mostraGridS2240 first walks the payroll list. It matches each entry by CPF to a sent record and
' picks the event status from that record's return type and excluded flag. It then appends sent
' records still awaiting processing whose CPF no longer appears in the payroll. UpdateEventoAceito
' updates one row of the logXML table by its ID.
Imports Dapper
Imports MySql.Data.MySqlClient
Imports System.Xml.Serialization
Imports Ionic.Zip
Imports System.Data.SqlClient

Partial Public Class S2240Business


#Region "mostraGrid"

    ''' <summary>
    ''' Lists one event per payroll record, plus sent records still processing whose CPF is no
    ''' longer in the payroll. Records are matched by CPF, preferring one with the same risk ID.
    ''' </summary>
    Public Function mostraGridS2240(listESocial As List(Of S2240Mapping), listFolha As List(Of S2240Mapping)) As List(Of Evento)
        ' Any exception shows a message box and yields an empty list, so callers get the same
        ' result for a failure as for having no events.
        Try
            Dim ev As Evento

            Dim eventos As New List(Of Evento)

            ' With nothing sent yet, every payroll record becomes a new inclusion awaiting send,
            ' with blank protocol, receipt and ID.
            If listESocial.Count = 0 Then
                For Each s As S2240Mapping In listFolha
                    ev = New Evento
                    ev.Nome = "S2240"
                    ev.Descricao = "Condições Ambientais do Trabalho - Agentes Nocivos"
                    ev.IniValid = ""
                    ev.Grupo = New Utils().GetGrupo(ev.Nome)
                    ' The schema namespace ends with the XSD version that RetornaVersaoXSD returns
                    ' for this event's XSD name and the configured eSocial version; the same
                    ' expression repeats in every branch below.
                    ev.Schema = "http://www.esocial.gov.br/schema/evt/evtExpRisco/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                    ev.XSD = Utils.eventoXml(ev.Nome)
                    ev.Protocolo = ""
                    ev.XmlRetorno = ""

                    ev.IDOperacao = OperacaoEvento.INCLUSAO
                    ev.SituacaoEnvio = "Aguardando Envio"
                    ev.idTipoRetorno = TipoRetorno.NAO_GERADO
                    ev.NumeroRecibo = ""
                    ev.Observacao = "IDTrabalhador: " & s.IDTrabalhador & " - Cpf: " & s.cpf & " - Matricula: " & s.matricula & " - Nome: " & s.nmTrab & " IDRisco: " & s.IDRisco
                    ev.Id = ""
                    eventos.Add(ev)
                Next
            Else
                For Each s As S2240Mapping In listFolha
                    ' A CPF with no sent record at all is treated as never sent, whatever its risk
                    ' ID.
                    Dim continua = listESocial.Where(Function(x) x.cpf = s.cpf).Count
                    If continua = 0 Then
                        Dim ev2 = New Evento

                        ev2.Nome = "S2240"
                        ev2.Descricao = "Condições Ambientais do Trabalho - Agentes Nocivos"
                        ev2.IniValid = ""
                        ev2.Grupo = New Utils().GetGrupo(ev2.Nome)
                        ev2.Schema = "http://www.esocial.gov.br/schema/evt/evtExpRisco/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev2.Nome), [Shared].VersaoEsocial)
                        ev2.XSD = Utils.eventoXml(ev2.Nome)
                        ev2.Protocolo = ""
                        ev2.XmlRetorno = ""
                        ev2.IDOperacao = OperacaoEvento.INCLUSAO
                        ev2.SituacaoEnvio = "Aguardando Envio"
                        ev2.idTipoRetorno = TipoRetorno.NAO_GERADO
                        ev2.NumeroRecibo = ""
                        ev2.Observacao = "IDTrabalhador: " & s.IDTrabalhador & " - Cpf: " & s.cpf & " - Matricula: " & s.matricula & " - Nome: " & s.nmTrab & " IDRisco: " & s.IDRisco
                        ev2.Id = ""
                        eventos.Add(ev2)
                    Else
                        ' When several sent records share this CPF, the one with the same risk ID
                        ' is taken, else the first. A null result cannot happen here,
                        ' because the count above was greater than zero.
                        Dim enviadosDoCpf = listESocial.Where(Function(x) x.cpf = s.cpf)
                        ' Example: payroll CPF A with risk 1, checked against sent records (A,
                        ' risk 2, SUCESSO) and (A, risk 1, REJEITADOS), picks the second and
                        ' yields a rejected event. Two payroll rows with the same CPF can pick the
                        ' same sent record, and each yields an event.
                        Dim folhaLinq As S2240Mapping = If(enviadosDoCpf.FirstOrDefault(Function(x) [Object].Equals(x.IDRisco, s.IDRisco)), enviadosDoCpf.FirstOrDefault)
                        ' The operation type is recomputed from worker ID, risk ID and date-time
                        ' and written onto the matched sent record. The accepted, rejected and
                        ' waiting branches copy it, while the excluded branch replaces it with
                        ' INCLUSAO.
                        folhaLinq.IDOperacao = New S2240Business().RetornaIDOperacao(folhaLinq.IDTrabalhador, folhaLinq.IDRisco, folhaLinq.dataHora)

                        Dim sucesso = If(folhaLinq.idTipoRetorno = TipoRetorno.SUCESSO, True, False)
                        Dim excluido = If(folhaLinq.excluido IsNot Nothing, folhaLinq.excluido, Nothing)

                        ' An accepted record that is also marked excluded is treated as gone, so
                        ' the payroll record is offered again as a new inclusion awaiting send.
                        If (sucesso = True) AndAlso (excluido = True) Then

                            Dim ev5 As New Evento

                            ev5.Nome = "S2240"
                            ev5.Descricao = "Condições Ambientais do Trabalho - Agentes Nocivos"
                            ev5.IniValid = ""
                            ev5.Grupo = New Utils().GetGrupo(ev5.Nome)
                            ev5.Schema = "http://www.esocial.gov.br/schema/evt/evtExpRisco/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev5.Nome), [Shared].VersaoEsocial)
                            ev5.XSD = Utils.eventoXml(ev5.Nome)
                            ev5.Protocolo = ""
                            ev5.XmlRetorno = ""

                            ev5.IDOperacao = OperacaoEvento.INCLUSAO
                            ev5.SituacaoEnvio = "Aguardando Envio"
                            ev5.idTipoRetorno = TipoRetorno.NAO_GERADO
                            ev5.NumeroRecibo = ""
                            ev5.Observacao = "IDTrabalhador: " & s.IDTrabalhador & " - Cpf: " & s.cpf & " - Matricula: " & s.matricula & " - Nome: " & s.nmTrab & " IDRisco: " & s.IDRisco
                            ev5.Id = ""
                            eventos.Add(ev5)

                        Else
                            ' The three branches below copy protocol, processing message, receipt
                            ' and eSocial ID from the sent record; a return type other than these
                            ' three adds no event for this payroll record.
                            If folhaLinq.idTipoRetorno = TipoRetorno.SUCESSO Then
                                Dim ev2 As New Evento

                                ev2.Nome = "S2240"
                                ev2.Descricao = "Condições Ambientais do Trabalho - Agentes Nocivos"
                                ev2.Grupo = New Utils().GetGrupo(ev2.Nome)
                                ev2.Schema = "http://www.esocial.gov.br/schema/evt/evtExpRisco/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev2.Nome), [Shared].VersaoEsocial)
                                ev2.XSD = Utils.eventoXml(ev2.Nome)
                                ev2.Protocolo = folhaLinq.Protocolo
                                ev2.XmlRetorno = folhaLinq.mensagemProcessamento
                                ev2.IDOperacao = folhaLinq.IDOperacao
                                ev2.SituacaoEnvio = "Concluído"
                                ev2.idTipoRetorno = TipoRetorno.SUCESSO
                                ev2.NumeroRecibo = folhaLinq.numeroRecibo
                                ' In this loop Observacao always takes worker, CPF, registration,
                                ' name and risk from the payroll record s, even when the status
                                ' fields come from the matched sent record.
                                ev2.Observacao = "IDTrabalhador: " & s.IDTrabalhador & " - Cpf: " & s.cpf & " - Matricula: " & s.matricula & " - Nome: " & s.nmTrab & " IDRisco: " & s.IDRisco
                                ev2.Id = folhaLinq.IdESocial
                                eventos.Add(ev2)
                            ElseIf folhaLinq.idTipoRetorno = TipoRetorno.REJEITADOS Then
                                Dim ev3 As New Evento

                                ev3.Nome = "S2240"
                                ev3.Descricao = "Condições Ambientais do Trabalho - Agentes Nocivos"
                                ev3.Grupo = New Utils().GetGrupo(ev3.Nome)
                                ev3.Schema = "http://www.esocial.gov.br/schema/evt/evtExpRisco/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev3.Nome), [Shared].VersaoEsocial)
                                ev3.XSD = Utils.eventoXml(ev3.Nome)
                                ev3.Protocolo = folhaLinq.Protocolo
                                ev3.XmlRetorno = folhaLinq.mensagemProcessamento
                                ev3.IDOperacao = folhaLinq.IDOperacao
                                ev3.SituacaoEnvio = "Rejeitado"
                                ev3.idTipoRetorno = TipoRetorno.REJEITADOS
                                ev3.NumeroRecibo = folhaLinq.numeroRecibo
                                ev3.Observacao = "IDTrabalhador: " & s.IDTrabalhador & " - Cpf: " & s.cpf & " - Matricula: " & s.matricula & " - Nome: " & s.nmTrab & " IDRisco: " & s.IDRisco
                                ev3.Id = folhaLinq.IdESocial
                                eventos.Add(ev3)
                            ElseIf folhaLinq.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                                Dim ev4 As New Evento

                                ev4.Nome = "S2240"
                                ev4.Descricao = "Condições Ambientais do Trabalho - Agentes Nocivos"
                                ev4.Grupo = New Utils().GetGrupo(ev4.Nome)
                                ev4.Schema = "http://www.esocial.gov.br/schema/evt/evtExpRisco/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev4.Nome), [Shared].VersaoEsocial)
                                ev4.XSD = Utils.eventoXml(ev4.Nome)
                                ev4.Protocolo = folhaLinq.Protocolo
                                ev4.XmlRetorno = folhaLinq.mensagemProcessamento
                                ev4.IDOperacao = folhaLinq.IDOperacao
                                ev4.SituacaoEnvio = "Aguardando Processamento"
                                ev4.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                                ev4.NumeroRecibo = folhaLinq.numeroRecibo
                                ev4.Observacao = "IDTrabalhador: " & s.IDTrabalhador & " - Cpf: " & s.cpf & " - Matricula: " & s.matricula & " - Nome: " & s.nmTrab & " IDRisco: " & s.IDRisco
                                ev4.Id = folhaLinq.IdESocial
                                eventos.Add(ev4)
                            End If
                        End If

                    End If
                Next

                ' Reassigning the parameter only replaces the local reference with a new filtered
                ' list; the caller's list is left as it was.
                listESocial = listESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList()

                ' This second pass appends after all payroll events. Of the kept records, only
                ' those awaiting processing with a CPF absent from the payroll produce an event,
                ' so accepted records of workers no longer in the payroll are not listed.
                For Each s As S2240Mapping In listESocial
                    Dim continua = listFolha.Where(Function(x) x.cpf = s.cpf).Count
                    If continua = 0 Then
                        If s.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            Dim ev1 = New Evento
                            ev1.Nome = "S2240"
                            ev1.Descricao = "Condições Ambientais do Trabalho - Agentes Nocivos"
                            ev1.Grupo = New Utils().GetGrupo(ev1.Nome)
                            ev1.Schema = "http://www.esocial.gov.br/schema/evt/evtExpRisco/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev1.Nome), [Shared].VersaoEsocial)
                            ev1.XSD = Utils.eventoXml(ev1.Nome)
                            ev1.Protocolo = s.Protocolo
                            ev1.XmlRetorno = s.mensagemProcessamento
                            ' IDOperacao is taken as stored here, because RetornaIDOperacao was
                            ' only run for sent records matched to a payroll CPF.
                            ev1.IDOperacao = s.IDOperacao
                            ev1.SituacaoEnvio = "Aguardando Processamento"
                            ev1.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            ev1.NumeroRecibo = s.numeroRecibo
                            ' Observacao here comes from the sent record itself, since no payroll
                            ' record exists for this CPF.
                            ev1.Observacao = "IDTrabalhador: " & s.IDTrabalhador & " - Cpf: " & s.cpf & " - Matricula: " & s.matricula & " - Nome: " & s.nmTrab & " IDRisco: " & s.IDRisco
                            ev1.Id = s.IdESocial
                            eventos.Add(ev1)
                        End If
                    End If
                Next

            End If

            Return eventos

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return New List(Of Evento)
        End Try
    End Function

#End Region


    'Retorno SOAP
    Public Function UpdateEventoAceito(s2240 As S2240Mapping) As Boolean

        Try
            ' The Using block disposes the connection whether the update succeeds or throws.
            Using bd As SqlConnection = New Connection().bancoESocial
                ' Dapper binds @protocolo and @idESocial from the s2240 properties with matching
                ' names. The affected-row count is not checked, so True means only that the
                ' statement ran without error, even if no row had that ID.
                bd.Execute("UPDATE logXML SET protocolo = @protocolo WHERE  id = @idESocial", s2240)
                Return True
            End Using
        Catch ex As Exception
            ' Errors are shown in a message box and reach the caller only as False.
            MsgBox(ex.ToString)
            Return False

        End Try

    End Function
End Class
