' Builds the S1202 event list for a grid by matching the rows in listFolha against the S1202
' records stored in the eSocial database, and holds a few database helpers for that table.
' ListESocial returns the newest stored record for each cpf, indApuracao and perApur.
' mostraGridS1202 takes that list and the folha list and turns each key into an Evento whose
' status comes from the stored record, calling RetornaIDOperacao for each matched key to read back
' the operation id. Every method opens its own connection through Connection().bancoESocial inside
' a Using block and shows any exception in a message box instead of rethrowing it. [Shared]
' supplies the environment (TipoAmbiente), the eSocial version and the selected Ano and Mes.
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S1202Business

#Region "Métodos"

    ''' <summary>
    ''' Returns, for the current TipoAmbiente, the latest stored S1202 row for each cpf, indApuracao
    ''' and perApur key, ready to be passed as the first argument of mostraGridS1202.
    ''' </summary>
    Public Function ListESocial() As List(Of S1202Mapping)

        Try

            Using banco As SqlConnection = New Connection().bancoESocial
                ' The subquery finds the highest datahora per key among rows of the current tpAmb,
                ' and the join brings back the full rows with that timestamp; if two rows share
                ' the same maximum datahora, both are returned, and mostraGridS1202 then picks one
                ' of them.
                Return banco.Query(Of S1202Mapping)("SELECT S1202.* FROM S1202 INNER JOIN( SELECT S1202.cpf, indApuracao, perApur, " _
                                        & "MAX ( datahora) AS datahora FROM S1202 WHERE tpAmb = @tpAmb GROUP BY cpf, indApuracao, perApur ) AS tb1 ON S1202.cpf = tb1.cpf AND tb1.indApuracao = S1202.indApuracao AND tb1.perApur = S1202.perApur AND S1202.dataHora = tb1.datahora",
                                        New With {.tpAmb = [Shared].TipoAmbiente}, buffered:=True).ToList()

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Returns Nothing rather than an empty list, so passing this result straight to
            ' mostraGridS1202 raises an exception inside that method's Try and yields an empty
            ' grid.
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Merges listFolha with the stored eSocial records into one Evento per folha row, plus stored
    ''' records still awaiting processing that have no folha row; the Evento's status, protocol,
    ''' receipt and Id come from the matching stored record, or stay blank when the row still has to
    ''' be sent.
    ''' </summary>
    Public Function mostraGridS1202(listESocial As List(Of S1202Mapping), listFolha As List(Of S1202Mapping)) As List(Of Evento)

        Try

            Dim listaEventos As New List(Of Evento)
            Dim eventoAdicionar As Evento

            ' With no stored records, nothing can match, so every folha row becomes an inclusion
            ' awaiting sending with blank protocol, receipt and Id.
            If listESocial.Count() = 0 Then
                For Each item As S1202Mapping In listFolha
                    eventoAdicionar = New Evento
                    With eventoAdicionar
                        .Nome = "S1202"
                        .Descricao = " Remuneração de Servidor vinculado ao Regime Próprio de Previd. Social"
                        .IniValid = ""
                        .Grupo = CInt(New Utils().GetGrupo(.Nome))
                        ' The schema address is the fixed evtRmnRPPS base followed by whatever
                        ' RetornaVersaoXSD returns for this event's XSD name and the configured
                        ' eSocial version; each branch below builds it the same way.
                        .Schema = "http://www.esocial.gov.br/schema/evt/evtRmnRPPS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial)
                        .XSD = Utils.eventoXml(eventoAdicionar.Nome)
                        .Protocolo = ""
                        .XmlRetorno = ""
                        .IDOperacao = OperacaoEvento.INCLUSAO
                        .SituacaoEnvio = "Aguardando Envio"
                        .idTipoRetorno = TipoRetorno.NAO_GERADO
                        .NumeroRecibo = ""
                        ' Nome is S1202 for every event, so Observacao, built from cpf, nome,
                        ' indApuracao and perApur, is what tells the grid rows apart.
                        .Observacao = "CPF: " & item.cpf & " - Nome: " & item.nome & " - IndApuracao: " & item.indApuracao & " - Periodo: " & item.perApur
                        .Id = ""
                        listaEventos.Add(eventoAdicionar)
                    End With
                Next
            Else
                For Each item As S1202Mapping In listFolha
                    ' Despite its name this holds a count of stored records with the same key, not
                    ' an id; it is computed only for indApuracao 1 or 2.
                    Dim idTabelaExterna As Integer
                    If item.indApuracao = 1 Then
                        idTabelaExterna = listESocial.Where(Function(x) x.cpf = item.cpf AndAlso x.perApur = item.perApur AndAlso x.indApuracao = 1).Count()
                    ElseIf item.indApuracao = 2 Then
                        idTabelaExterna = listESocial.Where(Function(x) x.cpf = item.cpf AndAlso x.perApur = item.perApur AndAlso x.indApuracao = 2).Count()
                    End If
                    ' A folha row with no stored record for its key is treated like the empty-list
                    ' case: a new inclusion awaiting sending.
                    If idTabelaExterna = 0 Then
                        eventoAdicionar = New Evento
                        With eventoAdicionar
                            .Nome = "S1202"
                            .Descricao = " Remuneração de Servidor vinculado ao Regime Próprio de Previd. Social"
                            .IniValid = ""
                            .Grupo = CInt(New Utils().GetGrupo(.Nome))
                            .Schema = "http://www.esocial.gov.br/schema/evt/evtRmnRPPS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial)
                            .XSD = Utils.eventoXml(eventoAdicionar.Nome)
                            .Protocolo = ""
                            .XmlRetorno = ""
                            .IDOperacao = OperacaoEvento.INCLUSAO
                            .SituacaoEnvio = "Aguardando Envio"
                            .idTipoRetorno = TipoRetorno.NAO_GERADO
                            .NumeroRecibo = ""
                            .Observacao = "CPF: " & item.cpf & " - Nome: " & item.nome & " - IndApuracao: " & item.indApuracao & " - Periodo: " & item.perApur
                            .Id = ""
                            listaEventos.Add(eventoAdicionar)
                        End With
                    Else
                        ' The New S1202Mapping is replaced by the chosen stored record when
                        ' indApuracao is 1 or 2.
                        Dim itemESocial = New S1202Mapping
                        If item.indApuracao = 1 Then
                            ' When two rows share the key, one that is neither rejected nor
                            ' excluded is preferred.
                            itemESocial = listESocial.Where(Function(x) x.cpf = item.cpf AndAlso x.perApur = item.perApur AndAlso x.indApuracao = 1).OrderBy(Function(x) (x.idTipoRetorno = TipoRetorno.REJEITADOS) Or (x.excluido = True)).FirstOrDefault()
                        ElseIf item.indApuracao = 2 Then
                            ' Example: matches [REJEITADOS, SUCESSO not excluded] give sort keys
                            ' True and False; False sorts first, so the SUCESSO row is chosen and
                            ' shown as Concluído; if every match is rejected or excluded, OrderBy
                            ' keeps their list order and the first is taken.
                            itemESocial = listESocial.Where(Function(x) x.cpf = item.cpf AndAlso x.perApur = item.perApur AndAlso x.indApuracao = 2).OrderBy(Function(x) (x.idTipoRetorno = TipoRetorno.REJEITADOS) Or (x.excluido = True)).FirstOrDefault()
                        End If

                        ' IDOperacao is read again from the database for the chosen row's exact
                        ' key and dataHora; RetornaIDOperacao yields 0 when no row is found.
                        itemESocial.IDOperacao = New S1202Business().RetornaIDOperacao(itemESocial.cpf, itemESocial.indApuracao, itemESocial.perApur, itemESocial.dataHora)

                        ' A record that succeeded but is flagged excluido is shown as a fresh
                        ' inclusion awaiting sending, carrying over no protocol, processing
                        ' message, receipt or Id.
                        If itemESocial.idTipoRetorno = TipoRetorno.SUCESSO And itemESocial.excluido = True Then
                            eventoAdicionar = New Evento
                            With eventoAdicionar
                                .Nome = "S1202"
                                .Descricao = " Remuneração de Servidor vinculado ao Regime Próprio de Previd. Social"
                                .IniValid = ""
                                .Grupo = CInt(New Utils().GetGrupo(.Nome))
                                .Schema = "http://www.esocial.gov.br/schema/evt/evtRmnRPPS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial)
                                .XSD = Utils.eventoXml(eventoAdicionar.Nome)
                                .Protocolo = ""
                                .XmlRetorno = ""
                                .IDOperacao = OperacaoEvento.INCLUSAO
                                .SituacaoEnvio = "Aguardando Envio"
                                .idTipoRetorno = TipoRetorno.NAO_GERADO
                                .NumeroRecibo = ""
                                .Observacao = "CPF: " & item.cpf & " - Nome: " & item.nome & " - IndApuracao: " & item.indApuracao & " - Periodo: " & item.perApur
                                .Id = ""
                                listaEventos.Add(eventoAdicionar)
                            End With

                        ElseIf itemESocial.idTipoRetorno = TipoRetorno.SUCESSO Then
                            ' A successful record is shown as Concluído with its protocol,
                            ' processing message, receipt, operation id and IdESocial copied from
                            ' the stored row.
                            eventoAdicionar = New Evento
                            With eventoAdicionar
                                .Nome = "S1202"
                                .Descricao = " Remuneração de Servidor vinculado ao Regime Próprio de Previd. Social"
                                .IniValid = ""
                                .Grupo = CInt(New Utils().GetGrupo(.Nome))
                                .Schema = "http://www.esocial.gov.br/schema/evt/evtRmnRPPS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial)
                                .XSD = Utils.eventoXml(eventoAdicionar.Nome)
                                .Protocolo = itemESocial.Protocolo
                                .XmlRetorno = itemESocial.mensagemProcessamento
                                .IDOperacao = itemESocial.IDOperacao
                                .SituacaoEnvio = "Concluído"
                                .idTipoRetorno = TipoRetorno.SUCESSO
                                .NumeroRecibo = itemESocial.numeroRecibo
                                .Observacao = "CPF: " & item.cpf & " - Nome: " & item.nome & " - IndApuracao: " & item.indApuracao & " - Periodo: " & item.perApur
                                .Id = itemESocial.IdESocial
                                listaEventos.Add(eventoAdicionar)
                            End With

                        ElseIf itemESocial.idTipoRetorno = TipoRetorno.REJEITADOS Then
                            ' A rejected record keeps its protocol and puts mensagemProcessamento
                            ' into XmlRetorno, so the stored processing message travels with the
                            ' Rejeitado event.
                            eventoAdicionar = New Evento
                            With eventoAdicionar
                                .Nome = "S1202"
                                .Descricao = " Remuneração de Servidor vinculado ao Regime Próprio de Previd. Social"
                                .IniValid = ""
                                .Grupo = CInt(New Utils().GetGrupo(.Nome))
                                .Schema = "http://www.esocial.gov.br/schema/evt/evtRmnRPPS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial)
                                .XSD = Utils.eventoXml(eventoAdicionar.Nome)
                                .Protocolo = itemESocial.Protocolo
                                .XmlRetorno = itemESocial.mensagemProcessamento
                                .IDOperacao = itemESocial.IDOperacao
                                .SituacaoEnvio = "Rejeitado"
                                .idTipoRetorno = TipoRetorno.REJEITADOS
                                .NumeroRecibo = itemESocial.numeroRecibo
                                .Observacao = "CPF: " & item.cpf & " - Nome: " & item.nome & " - IndApuracao: " & item.indApuracao & " - Periodo: " & item.perApur
                                .Id = itemESocial.IdESocial
                                listaEventos.Add(eventoAdicionar)
                            End With
                        ElseIf itemESocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            ' Records awaiting processing keep their stored fields; a matched
                            ' record whose idTipoRetorno is none of the four handled cases adds no
                            ' event for that folha row.
                            eventoAdicionar = New Evento
                            With eventoAdicionar

                                .Nome = "S1202"
                                .Descricao = " Remuneração de Servidor vinculado ao Regime Próprio de Previd. Social"
                                .IniValid = ""
                                .Grupo = CInt(New Utils().GetGrupo(.Nome))
                                .Schema = "http://www.esocial.gov.br/schema/evt/evtRmnRPPS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial)
                                .XSD = Utils.eventoXml(eventoAdicionar.Nome)
                                .Protocolo = itemESocial.Protocolo
                                .XmlRetorno = itemESocial.mensagemProcessamento
                                .IDOperacao = itemESocial.IDOperacao

                                .SituacaoEnvio = "Aguardando Processamento"
                                .idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                                .NumeroRecibo = itemESocial.numeroRecibo
                                .Observacao = "CPF: " & item.cpf & " - Nome: " & item.nome & " - IndApuracao: " & item.indApuracao & " - Periodo: " & item.perApur
                                .Id = itemESocial.IdESocial
                                listaEventos.Add(eventoAdicionar)
                            End With
                        End If
                    End If
                Next
                ' The second pass looks only at stored records that succeeded or are awaiting
                ' processing; reassigning the parameter changes only this local reference, not the
                ' caller's list.
                listESocial = listESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList()
                For Each item As S1202Mapping In listESocial
                    Dim idTabelaExterna As Integer
                    If item.indApuracao = 1 Then
                        idTabelaExterna = listFolha.Where(Function(x) x.cpf = item.cpf AndAlso x.perApur = item.perApur AndAlso x.indApuracao = 1).Count()
                    ElseIf item.indApuracao = 2 Then
                        idTabelaExterna = listFolha.Where(Function(x) x.cpf = item.cpf AndAlso x.perApur = item.perApur AndAlso x.indApuracao = 2).Count()
                    End If
                    ' A stored record with no folha row for its key is listed only while awaiting
                    ' processing, built from the stored row's own fields; successful records
                    ' without a folha row do not appear.
                    If idTabelaExterna = 0 Then
                        If item.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            eventoAdicionar = New Evento
                            With eventoAdicionar

                                .Nome = "S1202"
                                .Descricao = " Remuneração de Servidor vinculado ao Regime Próprio de Previd. Social"
                                .IniValid = ""
                                .Grupo = CInt(New Utils().GetGrupo(.Nome))
                                .Schema = "http://www.esocial.gov.br/schema/evt/evtRmnRPPS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(.Nome), [Shared].VersaoEsocial)
                                .XSD = Utils.eventoXml(eventoAdicionar.Nome)
                                .Protocolo = item.Protocolo
                                .XmlRetorno = item.mensagemProcessamento
                                .IDOperacao = item.IDOperacao

                                .SituacaoEnvio = "Aguardando Processamento"
                                .idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                                .NumeroRecibo = item.numeroRecibo
                                .Observacao = "CPF: " & item.cpf & " - Nome: " & item.nome & " - IndApuracao: " & item.indApuracao & " - Periodo: " & item.perApur
                                .Id = item.IdESocial
                                listaEventos.Add(eventoAdicionar)
                            End With
                        End If
                    End If
                Next

            End If

            ' In the non-empty branch, events from the folha pass come first, followed by the
            ' unmatched stored records awaiting processing.
            Return listaEventos
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' On any error the grid gets an empty list, so callers never receive Nothing from this
            ' method.
            Dim listaEventos As New List(Of Evento)
            Return listaEventos
        End Try

    End Function

    ''' <summary>
    ''' Reads the IDOperacao stored on the S1202 row identified by cpf, indApuracao, perApur and the
    ''' exact dataHora; mostraGridS1202 calls it once per matched folha row.
    ''' </summary>
    Public Function RetornaIDOperacao(cpf As String, indApuracao As Integer, perApur As String, DataHora As DateTime) As Integer

        Try

            Using banco As SqlConnection = New Connection().bancoESocial

                ' SingleOrDefault returns 0 when no row matches and throws when more than one
                ' does; that exception is caught below.
                Return banco.Query(Of Integer)("SELECT IDOperacao FROM S1202 WHERE cpf = @cpf AND indApuracao = @indApuracao and perApur = @perApur and dataHora = @dataHora",
                             New With {.cpf = cpf, .indApuracao = indApuracao, .perApur = perApur, .dataHora = DataHora}, buffered:=True).SingleOrDefault()

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Returning Nothing from an Integer function gives 0, the same value as the no-row
            ' case.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes the protocol of an accepted event into the logXml table, keyed by the event's
    ''' IdESocial.
    ''' </summary>
    Public Function UpdateEventoAceito(s1202 As S1202Mapping) As Boolean

        Try

            Using banco As SqlConnection = New Connection().bancoESocial

                ' Dapper fills @protocolo and @idESocial from the matching properties of s1202;
                ' the affected row count is not checked, so True is returned even when no row was
                ' updated.
                Dim result As Integer = banco.Execute("UPDATE logXml SET protocolo = @protocolo WHERE id = @idESocial", s1202)
                Return True

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the stored S1202 rows with idTipoRetorno 1 that are not excluded, for the selected
    ''' period in the current environment, ordered by dataHora.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S1202Mapping)

        Try

            Using banco As SqlConnection = New Connection().bancoESocial
                ' perApur is built as year, dash and two-digit month; for example Mes "3" becomes
                ' "03", giving Ano & "-03".
                Dim AnoMes As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0"c)
                Dim retorno As List(Of S1202Mapping) = banco.Query(Of S1202Mapping)("SELECT s.* FROM S1202 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @perApur" _
                                        & " and s.tpAmb = @tpAmb ORDER BY S.dataHora", New With {.perApur = AnoMes, .tpAmb = [Shared].TipoAmbiente}, buffered:=True).ToList()
                ' In December the rows whose perApur is the year alone are also loaded and
                ' appended after the month's rows, so dataHora ordering holds within each part but
                ' not across the combined list.
                If [Shared].Mes = 12 Then
                    Dim retornoAno As List(Of S1202Mapping) = banco.Query(Of S1202Mapping)("SELECT s.* FROM S1202 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @perApur" _
                                         & " and s.tpAmb = @tpAmb ORDER BY S.dataHora", New With {.perApur = [Shared].Ano, .tpAmb = [Shared].TipoAmbiente}, buffered:=True).ToList()
                    retorno.AddRange(retornoAno)
                End If
                Return retorno
            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Returns Nothing on error, unlike mostraGridS1202, so callers must check for it
            ' before using the list.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Deletes every S1202 row whose tpAmb is 2, regardless of period or status.
    ''' </summary>
    Function LimpaBase() As Boolean

        Try
            Using banco As SqlConnection = New Connection().bancoESocial

                Dim comandoSQL As String = "delete from S1202 where tpAmb = 2"
                Dim result As Integer = banco.Execute(comandoSQL)

                ' Returns True only when at least one row was deleted; an empty table or an error
                ' both give False.
                Return If(result = 0, False, True)

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try

    End Function

#End Region

End Class
