' Reconciles accident-at-work (S2210) entries from the payroll side against rows already logged
' for eSocial, producing the Evento rows a grid shows, and separately stores a protocol on a
' logged row. mostraGridS2210 walks listFolha, pairs each entry with the log list by worker and
' accident IDs, and turns each pairing into a pending, concluded, rejected or processing row. It
' then scans the log list for pending submissions whose worker has no payroll entry. It also
' writes IDOperacao back onto matched log mappings, so the caller's objects change. Both methods
' catch every exception, show it in a message box and return a fallback instead of rethrowing.
Imports System.Collections.Generic
Imports System.Linq
Imports Dapper
Partial Public Class S2210Business

    Public Function UpdateEventoAceito(S2210 As S2210Mapping)
        Try
            ' The Using block disposes the connection on the normal return and on the exception
            ' path alike.
            Using conn = New Connection().bancoESocial

                Dim sql = "UPDATE logXML SET protocolo = @protocolo " &
                          "WHERE  id = @idESocial"

                ' Execute returns the affected row count, so 1 gives True and 0 gives False.
                Dim Update As Boolean = conn.Execute(sql, S2210) <> 0
                Return Update

            End Using
        Catch myerror As Exception
            ' The error reaches only the user, as a dialog; the caller sees Nothing, which differs
            ' from the False returned for an unmatched id.
            MsgBox(myerror.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Rows come out in listFolha order, then orphan pending log rows in log order. A payroll entry
    ''' adds nothing when its matched log row has a status other than SUCESSO, REJEITADOS or
    ''' AGUARDANDO_PROCESSAMENTO.
    ''' </summary>
    Public Function mostraGridS2210(listESocial As List(Of S2210Mapping), listFolha As List(Of S2210Mapping)) As List(Of Evento)
        Try
            Dim ListEventos = New List(Of Evento)
            ' With no log rows nothing has been sent, so every listFolha entry becomes a new
            ' inclusion awaiting send, with empty protocol, receipt and Id; the orphan scan below
            ' has nothing to scan in this case.
            If listESocial.Count = 0 Then

                For Each S2210 As S2210Mapping In listFolha
                    Dim eventoRetorno As Evento = New Evento
                    eventoRetorno.Nome = "S2210"
                    eventoRetorno.Descricao = "Comunicação de Acidente de Trabalho"
                    eventoRetorno.IniValid = ""
                    ' Group, XSD name and schema all derive from the event name; the schema is the
                    ' evtCAT base namespace followed by whatever RetornaVersaoXSD returns for this
                    ' XSD and VersaoEsocial.
                    eventoRetorno.Grupo = New Utils().GetGrupo(eventoRetorno.Nome)
                    eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtCAT/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), VersaoEsocial)
                    eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                    eventoRetorno.Protocolo = ""
                    eventoRetorno.XmlRetorno = ""
                    eventoRetorno.IDOperacao = OperacaoEvento.INCLUSAO
                    eventoRetorno.SituacaoEnvio = "Aguardando Envio"
                    eventoRetorno.idTipoRetorno = TipoRetorno.NAO_GERADO
                    eventoRetorno.NumeroRecibo = ""
                    ' Of the fields set here, only Observacao carries the payroll worker and
                    ' accident IDs, because Id stays empty until a log row exists.
                    eventoRetorno.Observacao = "IDTrabalahdor: " & S2210.IDTrabalhador & " - CPF:" & S2210.cpf & " - CHAPA: " & S2210.matricula & " - Nome: " & S2210.nome & "- IDAcidente: " & S2210.IDAcidente
                    eventoRetorno.Id = ""
                    ListEventos.Add(eventoRetorno)
                Next
            Else
                ' The pairing key is worker ID plus accident ID; for example, payroll entries 10/3
                ' and 10/4 with a single log row 10/3 yield a status row for 10/3 and a fresh
                ' inclusion for 10/4.
                For Each S2210 As S2210Mapping In listFolha
                    'realizando analise dos empregados

                    Dim count = Aggregate reg In listESocial Where reg.IDTrabalhador = S2210.IDTrabalhador AndAlso reg.IDAcidente = S2210.IDAcidente Into total = Count()
                    ' No log row yet for this worker and accident, so the entry is queued as a new
                    ' inclusion exactly as in the empty-log case.
                    If count = 0 Then
                        Dim eventoRetorno As New Evento
                        eventoRetorno.Nome = "S2210"
                        eventoRetorno.Descricao = "Comunicação de Acidente de Trabalho"
                        eventoRetorno.IniValid = ""
                        eventoRetorno.Grupo = New Utils().GetGrupo(eventoRetorno.Nome)
                        eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtCAT/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), VersaoEsocial)
                        eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                        eventoRetorno.Protocolo = ""
                        eventoRetorno.XmlRetorno = ""
                        eventoRetorno.IDOperacao = OperacaoEvento.INCLUSAO
                        eventoRetorno.SituacaoEnvio = "Aguardando Envio"
                        eventoRetorno.idTipoRetorno = TipoRetorno.NAO_GERADO
                        eventoRetorno.NumeroRecibo = ""
                        eventoRetorno.Observacao = "IDTrabalahdor: " & S2210.IDTrabalhador & " - CPF:" & S2210.cpf & " - CHAPA: " & S2210.matricula & " - Nome: " & S2210.nome & "- IDAcidente: " & S2210.IDAcidente
                        eventoRetorno.Id = ""
                        ListEventos.Add(eventoRetorno)
                    Else
                        ' SingleOrDefault expects at most one log row per worker and accident. A second match
                        ' throws, and the catch then returns an empty list for the whole grid.
                        Dim eSocial = (From reg In listESocial
                                       Where reg.IDTrabalhador = S2210.IDTrabalhador AndAlso reg.IDAcidente = S2210.IDAcidente).SingleOrDefault()

                        ' The result of RetornaIDOperacao for this worker, accident and log
                        ' timestamp overwrites IDOperacao on a mapping that belongs to the
                        ' caller's list, so the change outlives this call; the status branches
                        ' below copy it into the grid row.
                        eSocial.IDOperacao = New S2210Business().RetornaIDOperacao(eSocial.IDTrabalhador, S2210.IDAcidente, eSocial.dataHora)

                        ' A log row that was accepted but also marked excluido is queued again as
                        ' a fresh inclusion instead of being shown as concluded.
                        Dim flagaceito, flagdivergente As Boolean?
                        flagaceito = eSocial.idTipoRetorno = TipoRetorno.SUCESSO
                        flagdivergente = eSocial.excluido

                        'evento reprocessar
                        If flagaceito AndAlso flagdivergente Then
                            Dim eventoRetorno As New Evento
                            eventoRetorno.Nome = "S2210"
                            eventoRetorno.Descricao = "Comunicação de Acidente de Trabalho"
                            eventoRetorno.IniValid = ""
                            eventoRetorno.Grupo = New Utils().GetGrupo(eventoRetorno.Nome)
                            eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtCAT/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), VersaoEsocial)
                            eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                            eventoRetorno.Protocolo = ""
                            eventoRetorno.XmlRetorno = ""
                            eventoRetorno.IDOperacao = OperacaoEvento.INCLUSAO
                            eventoRetorno.SituacaoEnvio = "Aguardando Envio"
                            eventoRetorno.idTipoRetorno = TipoRetorno.NAO_GERADO
                            eventoRetorno.NumeroRecibo = ""
                            eventoRetorno.Observacao = "IDTrabalahdor: " & S2210.IDTrabalhador & " - CPF:" & S2210.cpf & " - CHAPA: " & S2210.matricula & " - Nome: " & S2210.nome & "- IDAcidente: " & S2210.IDAcidente
                            eventoRetorno.Id = ""
                            ListEventos.Add(eventoRetorno)
                            ' Without this skip the SUCESSO test below would match the same
                            ' accepted row and add a second, "Concluído" row for the same
                            ' accident.
                            Continue For
                        End If

                        If eSocial.idTipoRetorno = TipoRetorno.SUCESSO Then
                            ' Status rows carry the log's protocol, processing message, receipt
                            ' and log id, linking the grid row to its logXML entry; IniValid is
                            ' not set in these branches, so it keeps Evento's default.
                            Dim eventoRetorno As New Evento
                            eventoRetorno.Nome = "S2210"
                            eventoRetorno.Descricao = "Comunicação de Acidente de Trabalho"
                            eventoRetorno.Grupo = New Utils().GetGrupo(eventoRetorno.Nome)
                            eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtCAT/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), VersaoEsocial)
                            eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                            eventoRetorno.Protocolo = eSocial.Protocolo
                            eventoRetorno.XmlRetorno = eSocial.mensagemProcessamento
                            eventoRetorno.IDOperacao = eSocial.IDOperacao
                            eventoRetorno.SituacaoEnvio = "Concluído"
                            eventoRetorno.idTipoRetorno = TipoRetorno.SUCESSO '"Aceito"
                            eventoRetorno.NumeroRecibo = eSocial.numeroRecibo
                            eventoRetorno.Observacao = "IDTrabalahdor: " & S2210.IDTrabalhador & " - CPF:" & S2210.cpf & " - CHAPA: " & S2210.matricula & " - Nome: " & S2210.nome & "- IDAcidente: " & S2210.IDAcidente
                            eventoRetorno.Id = eSocial.IdESocial
                            ListEventos.Add(eventoRetorno)

                        ElseIf eSocial.idTipoRetorno = TipoRetorno.REJEITADOS Then
                            ' XmlRetorno keeps the log's processing message, so the rejection text
                            ' travels with the row.
                            Dim eventoRetorno As New Evento
                            eventoRetorno.Nome = "S2210"
                            eventoRetorno.Descricao = "Comunicação de Acidente de Trabalho"
                            eventoRetorno.Grupo = New Utils().GetGrupo(eventoRetorno.Nome)
                            eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtCAT/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), VersaoEsocial)
                            eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                            eventoRetorno.Protocolo = eSocial.Protocolo
                            eventoRetorno.XmlRetorno = eSocial.mensagemProcessamento
                            eventoRetorno.IDOperacao = eSocial.IDOperacao
                            eventoRetorno.SituacaoEnvio = "Rejeitado"
                            eventoRetorno.idTipoRetorno = TipoRetorno.REJEITADOS '"Rejeitado"
                            eventoRetorno.NumeroRecibo = eSocial.numeroRecibo
                            eventoRetorno.Observacao = "IDTrabalahdor: " & S2210.IDTrabalhador & " - CPF:" & S2210.cpf & " - CHAPA: " & S2210.matricula & " - Nome: " & S2210.nome & "- IDAcidente: " & S2210.IDAcidente
                            eventoRetorno.Id = eSocial.IdESocial
                            ListEventos.Add(eventoRetorno)

                        ElseIf eSocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            ' Any other idTipoRetorno fails all three tests, so that payroll entry
                            ' produces no grid row at all.
                            Dim eventoRetorno As New Evento
                            eventoRetorno.Nome = "S2210"
                            eventoRetorno.Descricao = "Comunicação de Acidente de Trabalho"
                            eventoRetorno.Grupo = New Utils().GetGrupo(eventoRetorno.Nome)
                            eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtCAT/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), VersaoEsocial)
                            eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                            eventoRetorno.Protocolo = eSocial.Protocolo
                            eventoRetorno.XmlRetorno = eSocial.mensagemProcessamento
                            eventoRetorno.IDOperacao = eSocial.IDOperacao
                            eventoRetorno.SituacaoEnvio = "Aguardando Processamento"
                            eventoRetorno.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO '"Processamento"
                            eventoRetorno.NumeroRecibo = eSocial.numeroRecibo
                            eventoRetorno.Observacao = "IDTrabalahdor: " & S2210.IDTrabalhador & " - CPF:" & S2210.cpf & " - CHAPA: " & S2210.matricula & " - Nome: " & S2210.nome & "- IDAcidente: " & S2210.IDAcidente
                            eventoRetorno.Id = eSocial.IdESocial
                            ListEventos.Add(eventoRetorno)

                        End If

                    End If
                Next
                'verificando os empregados com retorno no eSocial New, mas bloqueados no Sistema
                listESocial = (From reg In listESocial
                               Where (reg.idTipoRetorno = TipoRetorno.SUCESSO OrElse reg.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO)).ToList()
                ' Only accepted or still-processing log rows are kept; reassigning the parameter
                ' replaces the local reference only, so the caller's list is untouched.
                For Each ESocial As S2210Mapping In listESocial
                    ' Only the worker ID is compared here, not the accident; log row 20/5 is
                    ' skipped whenever payroll has any entry for worker 20, even just 20/6. Rows
                    ' that do pass never matched in the first loop, so their IDOperacao is
                    ' whatever the caller supplied.
                    Dim count = Aggregate reg In listFolha Where reg.IDTrabalhador = ESocial.IDTrabalhador Into total = Count()
                    If count = 0 Then
                        ' Pending submissions whose worker left the payroll list still surface, so
                        ' work in flight stays visible.
                        If ESocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            Dim eventoRetorno As New Evento
                            eventoRetorno.Nome = "S2210"
                            eventoRetorno.Descricao = "Comunicação de Acidente de Trabalho"
                            eventoRetorno.Grupo = New Utils().GetGrupo(eventoRetorno.Nome)
                            eventoRetorno.Schema = "http://www.esocial.gov.br/schema/evt/evtCAT/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoRetorno.Nome), VersaoEsocial)
                            eventoRetorno.XSD = Utils.eventoXml(eventoRetorno.Nome)
                            eventoRetorno.Protocolo = ESocial.Protocolo
                            eventoRetorno.XmlRetorno = ESocial.mensagemProcessamento
                            eventoRetorno.IDOperacao = ESocial.IDOperacao
                            eventoRetorno.SituacaoEnvio = "Aguardando Processamento"
                            eventoRetorno.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO '"Processamento"
                            eventoRetorno.NumeroRecibo = ESocial.numeroRecibo
                            eventoRetorno.Observacao = "IDTrabalahdor: " & ESocial.IDTrabalhador & " - CPF:" & ESocial.cpf & " - CHAPA: " & ESocial.matricula & " - Nome: " & ESocial.nome & "- IDAcidente: " & ESocial.IDAcidente
                            eventoRetorno.Id = ESocial.IdESocial
                            ListEventos.Add(eventoRetorno)
                        Else
                            ' Accepted log rows whose worker is absent from payroll produce no
                            ' grid row.
                            Continue For
                        End If

                    End If
                Next

            End If
            Return ListEventos
        Catch ex As Exception
            ' Rows built before the failure are discarded; the caller gets a new empty list, never
            ' Nothing.
            MsgBox(ex.ToString)
            Dim ListEventos = New List(Of Evento)
            Return ListEventos
        End Try

    End Function

End Class
