' Builds the S1207 event list for a grid by matching payroll records (listFolha) against the rows
' stored in the eSocial database. ListESocial loads, for the current environment, the newest
' stored row for each cpf, indApuracao and perApur. mostraGridS1207 turns each payroll record into
' an Evento whose status comes from its matching stored row, then adds stored rows still awaiting
' processing that have no payroll match. For each matched row, RetornaIDOperacao rereads the
' operation id by exact key and timestamp. All three methods catch exceptions, show them in a
' message box and return a fallback value instead of throwing.
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S1207Business


    ''' <summary>
    ''' Returns only the latest version of each stored S1207 record, so earlier resends of the same
    ''' cpf/indApuracao/perApur do not show up as separate events.
    ''' </summary>
    Public Function ListESocial() As List(Of S1207Mapping)
        Try

            Using banco = New Connection().bancoESocial

                ' The subquery groups rows of environment @tpAmb and keeps MAX(datahora) per cpf,
                ' indApuracao and perApur. Joining back on all four columns returns the full row
                ' with that timestamp. For example, rows for one key at 10:00 and 11:00 yield only
                ' the 11:00 row. If two rows share the maximum timestamp, both are returned.
                Dim sSQL = "SELECT S1207.* FROM S1207 " &
                    "INNER JOIN( SELECT S1207.cpf, indApuracao, perApur, MAX ( datahora) AS datahora FROM S1207 " &
                    "WHERE tpAmb = @tpAmb" &
                    " GROUP BY cpf, indApuracao, perApur ) AS tb1 ON S1207.cpf = tb1.cpf AND tb1.indApuracao = S1207.indApuracao " &
                    "AND tb1.perApur = S1207.perApur AND S1207.dataHora = tb1.datahora"

                ' Dapper maps result columns to S1207Mapping properties by name. The anonymous
                ' object binds TipoAmbiente to @tpAmb.
                Return banco.Query(Of S1207Mapping)(sSQL, New With {.tpAmb = TipoAmbiente}).ToList()

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            ' On failure the caller gets Nothing, not an empty list. Passing that into
            ' mostraGridS1207 makes its first Count call throw, which that method catches.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Produces one Evento per payroll record, plus extra entries for stored records awaiting
    ''' processing that have no payroll counterpart. Payroll entries come first in the result, in
    ''' listFolha order.
    ''' </summary>
    Public Function mostraGridS1207(listESocial As List(Of S1207Mapping), listFolha As List(Of S1207Mapping)) As List(Of Evento)
        Try

            Dim lista As New List(Of Evento)

            ' With nothing stored yet, every payroll record becomes a pending inclusion, and the
            ' matching passes below are skipped.
            If listESocial.Count = 0 Then
                For Each fl In listFolha
                    Dim objevento = New Evento
                    objevento.Nome = "S1207"
                    objevento.Descricao = "Benefícios - Entes Públicos"
                    objevento.IniValid = ""
                    objevento.Grupo = New Utils().GetGrupo(objevento.Nome)
                    ' The schema namespace is the fixed evtBenPrRP prefix followed by the version
                    ' that RetornaVersaoXSD returns for this event's XSD and VersaoEsocial.
                    objevento.Schema = "http://www.esocial.gov.br/schema/evt/evtBenPrRP/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objevento.Nome), VersaoEsocial)
                    objevento.XSD = Utils.eventoXml(objevento.Nome)
                    objevento.Protocolo = ""
                    objevento.XmlRetorno = ""
                    objevento.IDOperacao = OperacaoEvento.INCLUSAO
                    objevento.SituacaoEnvio = "Aguardando Envio"
                    objevento.idTipoRetorno = TipoRetorno.NAO_GERADO
                    objevento.NumeroRecibo = ""
                    objevento.Observacao = "CPF: " & fl.Cpf & " - Nome: " & fl.nome & " - IndApuracao: " & fl.indApuracao & " - Periodo: " & fl.perApur
                    objevento.Id = ""
                    lista.Add(objevento)
                Next
            Else

                For Each fl In listFolha

                    Dim id As Integer
                    ' For indApuracao 1 and 2, sent records are matched on cpf, indApuracao and
                    ' perApur. Any other indApuracao
                    ' leaves id at 0, so the record is listed as awaiting send.
                    If fl.indApuracao = 1 Then
                        ' id holds the number of stored rows matching this payroll record, not a
                        ' database id. Zero means the record was never sent.
                        id = (From x In listESocial
                              Where x.Cpf = fl.Cpf AndAlso x.indApuracao = fl.indApuracao AndAlso x.perApur = fl.perApur).Count
                    ElseIf fl.indApuracao = 2 Then
                        id = (From x In listESocial
                              Where x.Cpf = fl.Cpf AndAlso x.indApuracao = fl.indApuracao AndAlso x.perApur = fl.perApur).Count
                    End If

                    ' No stored counterpart, so the record is listed as a new inclusion awaiting
                    ' send, with empty protocol, receipt and Id.
                    If id = 0 Then

                        Dim objevento = New Evento
                        objevento.Nome = "S1207"
                        objevento.Descricao = "Benefícios - Entes Públicos"
                        objevento.IniValid = ""
                        objevento.Grupo = New Utils().GetGrupo(objevento.Nome)
                        objevento.Schema = "http://www.esocial.gov.br/schema/evt/evtBenPrRP/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objevento.Nome), VersaoEsocial)
                        objevento.XSD = Utils.eventoXml(objevento.Nome)
                        objevento.Protocolo = ""
                        objevento.XmlRetorno = ""
                        objevento.IDOperacao = OperacaoEvento.INCLUSAO
                        objevento.SituacaoEnvio = "Aguardando Envio"
                        objevento.idTipoRetorno = TipoRetorno.NAO_GERADO
                        objevento.NumeroRecibo = ""
                        objevento.Observacao = "CPF: " & fl.Cpf & " - Nome: " & fl.nome & " - IndApuracao: " & fl.indApuracao & " - Periodo: " & fl.perApur
                        objevento.Id = ""
                        lista.Add(objevento)


                    Else

                        ' The New instance is replaced by the query result. SingleOrDefault throws
                        ' if more than one stored row matches, for example when two rows tie on
                        ' the latest timestamp, and the outer Catch then returns an empty list.
                        Dim e As New S1207Mapping

                        If fl.indApuracao = 1 Then

                            e = (From x In listESocial
                                 Where x.Cpf = fl.Cpf AndAlso x.indApuracao = fl.indApuracao AndAlso x.perApur = fl.perApur).SingleOrDefault

                        ElseIf fl.indApuracao = 2 Then

                            e = (From x In listESocial
                                 Where x.Cpf = fl.Cpf AndAlso x.indApuracao = fl.indApuracao AndAlso x.perApur = fl.perApur).SingleOrDefault

                        End If

                        ' The operation id is reread from the database using the row's exact
                        ' dataHora, overwriting the value loaded by ListESocial. A lookup failure
                        ' yields 0.
                        e.IDOperacao = New S1207Business().RetornaIDOperacao(e.Cpf, e.indApuracao, e.perApur, e.dataHora)

                        ' This check must precede the plain SUCCESSO branch. A successful row
                        ' flagged as excluded is shown as a fresh inclusion awaiting send, not as
                        ' concluded. And evaluates both operands.
                        If e.idTipoRetorno = TipoRetorno.SUCESSO And e.excluido Then

                            Dim objevento = New Evento
                            objevento.Nome = "S1207"
                            objevento.Descricao = "Benefícios - Entes Públicos"
                            objevento.IniValid = ""
                            objevento.Grupo = New Utils().GetGrupo(objevento.Nome)
                            objevento.Schema = "http://www.esocial.gov.br/schema/evt/evtBenPrRP/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objevento.Nome), VersaoEsocial)
                            objevento.XSD = Utils.eventoXml(objevento.Nome)
                            objevento.Protocolo = ""
                            objevento.XmlRetorno = ""
                            objevento.IDOperacao = OperacaoEvento.INCLUSAO
                            objevento.SituacaoEnvio = "Aguardando Envio"
                            objevento.idTipoRetorno = TipoRetorno.NAO_GERADO
                            objevento.NumeroRecibo = ""
                            objevento.Observacao = "CPF: " & fl.Cpf & " - Nome: " & fl.nome & " - IndApuracao: " & fl.indApuracao & " - Periodo: " & fl.perApur
                            objevento.Id = ""
                            lista.Add(objevento)


                        ElseIf e.idTipoRetorno = TipoRetorno.SUCESSO Then

                            Dim objevento = New Evento
                            objevento.Nome = "S1207"
                            objevento.Descricao = "Benefícios - Entes Públicos"
                            objevento.IniValid = ""
                            objevento.Grupo = New Utils().GetGrupo(objevento.Nome)
                            objevento.Schema = "http://www.esocial.gov.br/schema/evt/evtBenPrRP/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objevento.Nome), VersaoEsocial)
                            objevento.XSD = Utils.eventoXml(objevento.Nome)
                            objevento.Protocolo = e.Protocolo
                            objevento.XmlRetorno = e.mensagemProcessamento
                            objevento.IDOperacao = e.IDOperacao
                            objevento.SituacaoEnvio = "Concluído"
                            objevento.idTipoRetorno = TipoRetorno.SUCESSO
                            objevento.NumeroRecibo = e.numeroRecibo
                            objevento.Observacao = "CPF: " & fl.Cpf & " - Nome: " & fl.nome & " - IndApuracao: " & fl.indApuracao & " - Periodo: " & fl.perApur
                            objevento.Id = e.IdESocial
                            lista.Add(objevento)

                        ElseIf e.idTipoRetorno = TipoRetorno.REJEITADOS Then


                            Dim objevento = New Evento
                            objevento.Nome = "S1207"
                            objevento.Descricao = "Benefícios - Entes Públicos"
                            objevento.IniValid = ""
                            objevento.Grupo = New Utils().GetGrupo(objevento.Nome)
                            objevento.Schema = "http://www.esocial.gov.br/schema/evt/evtBenPrRP/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objevento.Nome), VersaoEsocial)
                            objevento.XSD = Utils.eventoXml(objevento.Nome)
                            objevento.Protocolo = e.Protocolo
                            objevento.XmlRetorno = e.mensagemProcessamento
                            objevento.IDOperacao = e.IDOperacao
                            objevento.SituacaoEnvio = "Rejeitado"
                            objevento.idTipoRetorno = TipoRetorno.REJEITADOS
                            objevento.NumeroRecibo = e.numeroRecibo
                            objevento.Observacao = "CPF: " & fl.Cpf & " - Nome: " & fl.nome & " - IndApuracao: " & fl.indApuracao & " - Periodo: " & fl.perApur
                            objevento.Id = e.IdESocial
                            lista.Add(objevento)

                        ElseIf e.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then


                            Dim objevento = New Evento
                            objevento.Nome = "S1207"
                            objevento.Descricao = "Benefícios - Entes Públicos"
                            objevento.IniValid = ""
                            objevento.Grupo = New Utils().GetGrupo(objevento.Nome)
                            objevento.Schema = "http://www.esocial.gov.br/schema/evt/evtBenPrRP/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objevento.Nome), VersaoEsocial)
                            objevento.XSD = Utils.eventoXml(objevento.Nome)
                            objevento.Protocolo = e.Protocolo
                            objevento.XmlRetorno = e.mensagemProcessamento
                            objevento.IDOperacao = e.IDOperacao
                            objevento.SituacaoEnvio = "Aguardando Processamento"
                            objevento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            objevento.NumeroRecibo = e.numeroRecibo
                            objevento.Observacao = "CPF: " & fl.Cpf & " - Nome: " & fl.nome & " - IndApuracao: " & fl.indApuracao & " - Periodo: " & fl.perApur
                            objevento.Id = e.IdESocial
                            lista.Add(objevento)

                        End If

                    End If
                Next

                ' Only successful or still-processing rows take part in the reverse pass. The
                ' reassignment changes only the local parameter, not the caller's list.
                listESocial = listESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList

                ' Reverse pass: each remaining stored row is looked up in the payroll list with
                ' the same key match as the first pass.
                For Each fl In listESocial

                    Dim id As Integer
                    If fl.indApuracao = 1 Then
                        id = (From x In listFolha
                              Where x.Cpf = fl.Cpf AndAlso x.indApuracao = fl.indApuracao AndAlso x.perApur = fl.perApur).Count
                    ElseIf fl.indApuracao = 2 Then
                        ' For indApuracao 2 this pass matches payroll records by cpf, indApuracao
                        ' and perApur, as the first pass does.
                        id = (From x In listFolha
                              Where x.Cpf = fl.Cpf AndAlso x.indApuracao = fl.indApuracao AndAlso x.perApur = fl.perApur).Count
                    End If

                    ' A stored row with no payroll counterpart appears only when still awaiting
                    ' processing. For example, a SUCCESSO row whose payroll record is gone adds
                    ' nothing, while an AGUARDANDO_PROCESSAMENTO row is listed so its pending send
                    ' stays visible.
                    If id = 0 Then

                        If fl.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            Dim objevento = New Evento
                            objevento.Nome = "S1207"
                            objevento.Descricao = "Benefícios - Entes Públicos"
                            objevento.IniValid = ""
                            objevento.Grupo = New Utils().GetGrupo(objevento.Nome)
                            objevento.Schema = "http://www.esocial.gov.br/schema/evt/evtBenPrRP/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objevento.Nome), VersaoEsocial)
                            objevento.XSD = Utils.eventoXml(objevento.Nome)
                            objevento.Protocolo = fl.Protocolo
                            objevento.XmlRetorno = fl.mensagemProcessamento
                            ' Here IDOperacao is the value loaded by ListESocial.
                            ' RetornaIDOperacao is not called for these rows.
                            objevento.IDOperacao = fl.IDOperacao
                            objevento.SituacaoEnvio = "Aguardando Processamento"
                            objevento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            objevento.NumeroRecibo = fl.numeroRecibo
                            ' Name and other details come from the stored row, since there is no
                            ' payroll record to take them from.
                            objevento.Observacao = "CPF: " & fl.Cpf & " - Nome: " & fl.nome & " - IndApuracao: " & fl.indApuracao & " - Periodo: " & fl.perApur
                            objevento.Id = fl.IdESocial
                            lista.Add(objevento)
                        End If
                    End If
                Next
            End If
            ' When listFolha is empty and listESocial is not, the result holds only the
            ' awaiting-processing rows from the reverse pass.
            Return lista

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim l As New List(Of Evento)
            ' Errors yield an empty list rather than Nothing, so a grid bound to the result still
            ' receives a list.
            Return l
        End Try
    End Function

    ''' <summary>
    ''' Looks up the operation id of the single S1207 row identified by cpf, indApuracao, perApur
    ''' and its exact timestamp.
    ''' </summary>
    Public Function RetornaIDOperacao(cpf As String, indApuracao As Integer, perApur As String, DataHora As DateTime) As Integer

        Try

            Dim sSQL = "SELECT IDOperacao FROM S1207 WHERE cpf = @cpf AND indApuracao = @indApuracao and perApur = @perApur and dataHora = @dataHora"

            Using banco = New Connection().bancoESocial

                ' SingleOrDefault returns 0 when no row matches and throws when more than one
                ' does. The Catch below turns that into 0 as well.
                Return banco.Query(Of Integer)(sSQL, New With {.cpf = cpf, .indApuracao = indApuracao, .perApur = perApur, .dataHora = DataHora},
                                transaction:=Nothing, buffered:=True).SingleOrDefault()

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Returning Nothing from an Integer function yields 0, the same value as "no row
            ' found".
            Return Nothing
        End Try

    End Function


End Class
