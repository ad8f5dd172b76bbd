' Builds the grid rows that compare payroll S1200 remuneration records with the records already
' held on the eSocial side, and holds the database lookups this needs. mostraGridS1200 matches the
' two lists on the key cpf, indApuracao and perApur, and calls RetornaIDOperacao once for each
' payroll record that has a match. RetornaIDOperacao and UpdateEventoAceito use the eSocial
' connection. RetornaIndMvFuncionario reads the payroll database for the period held in
' [Shared].Ano and [Shared].Mes. Every method catches its own exceptions, shows them in a message
' box and returns a default value instead of throwing.
Imports BraleLio.S1200
Imports Dapper
Imports System.Data.SqlClient
Imports BraleLio.S2299
Imports System.Xml.Serialization
Partial Public Class S1200Business

    ''' <summary>
    ''' Rows come out in a fixed order. First comes one row or none for each payroll record, in
    ''' listFolha order. After that come the eSocial records that have no payroll counterpart and
    ''' are still awaiting processing. Each row's Observacao is built from the source record's CPF,
    ''' name, indApuracao, period and observation.
    ''' </summary>
    Public Function mostraGridS1200(listESocial As List(Of S1200Mapping), listFolha As List(Of S1200Mapping)) As List(Of Evento)
        Try
            Dim listGrid As New List(Of Evento)
            ' With no eSocial records there is nothing to match against. Every payroll record
            ' becomes a new inclusion row with empty protocol, receipt and Id, marked as awaiting
            ' submission.
            If listESocial.Count = 0 Then
                For Each v In listFolha
                    Dim ev As New Evento()
                    ev.Nome = "S1200"
                    ev.Descricao = "Remuneração de Trabalhador vinculado ao Regime Geral de Previd. Social"
                    ev.IniValid = ""
                    ' Grupo comes from a Utils instance. Schema is the evtRemun base URL joined to
                    ' the version that RetornaVersaoXSD derives from the event's XSD name and
                    ' [Shared].VersaoEsocial.
                    ev.Grupo = CStr(New Utils().GetGrupo(ev.Nome))
                    ev.Schema = "http://www.esocial.gov.br/schema/evt/evtRemun/" + Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                    ev.XSD = Utils.eventoXml(ev.Nome)
                    ev.Protocolo = ""
                    ev.XmlRetorno = ""
                    ev.IDOperacao = OperacaoEvento.INCLUSAO
                    ev.SituacaoEnvio = "Aguardando Envio"
                    ev.idTipoRetorno = TipoRetorno.NAO_GERADO
                    ev.NumeroRecibo = ""
                    ev.Observacao = "CPF: " + v.cpf + " - Nome: " + v.nome + " - IndApuracao: " + v.indApuracao.ToString + " - Periodo: " + v.perApur + " - Obs: " + v.observacao
                    ev.Id = ""
                    listGrid.Add(ev)


                Next
            Else
                ' ind2 counts the eSocial records that share the payroll record's key. The
                ' branches for indApuracao 1 and 2 apply the same predicate.
                Dim ind2 As Integer
                For Each v In listFolha
                    If v.indApuracao = 1 Then
                        ind2 = listESocial.Where(Function(x) x.cpf = v.cpf AndAlso x.indApuracao = v.indApuracao AndAlso x.perApur = v.perApur).Count()
                    ElseIf v.indApuracao = 2 Then
                        ind2 = listESocial.Where(Function(x) x.cpf = v.cpf AndAlso x.indApuracao = v.indApuracao AndAlso x.perApur = v.perApur).Count()
                    End If
                    ' The payroll record has no counterpart on the eSocial side, so it is offered
                    ' as a new inclusion awaiting submission.
                    If ind2 = 0 Then
                        Dim ev1 As New Evento()
                        ev1.Nome = "S1200"
                        ev1.Descricao = "Remuneração de Trabalhador vinculado ao Regime Geral de Previd. Social"
                        ev1.IniValid = ""
                        ev1.Grupo = CStr(New Utils().GetGrupo(ev1.Nome))
                        ev1.Schema = "http://www.esocial.gov.br/schema/evt/evtRemun/" + Utils.RetornaVersaoXSD(Utils.eventoXml(ev1.Nome), [Shared].VersaoEsocial)
                        ev1.XSD = Utils.eventoXml(ev1.Nome)
                        ev1.Protocolo = ""
                        ev1.XmlRetorno = ""
                        ev1.IDOperacao = OperacaoEvento.INCLUSAO
                        ev1.SituacaoEnvio = "Aguardando Envio"
                        ev1.idTipoRetorno = TipoRetorno.NAO_GERADO
                        ev1.NumeroRecibo = ""
                        ev1.Observacao = "CPF: " + v.cpf + " - Nome: " + v.nome + " - IndApuracao: " + v.indApuracao.ToString + " - Periodo: " + v.perApur + " - Obs: " + v.observacao
                        ev1.Id = ""
                        listGrid.Add(ev1)
                    Else
                        Dim s1200 As New S1200Mapping()
                        ' OrderBy sorts on a Boolean key, and False sorts before True. A record
                        ' that is neither rejected nor excluded therefore comes first, and ties
                        ' keep their listESocial order. Example: the first record is rejected (key
                        ' True) and the second succeeded (key False), so FirstOrDefault returns
                        ' the second.
                        If v.indApuracao = 1 Then
                            ' When two eSocial records share the same key, one that is neither
                            ' rejected nor excluded is preferred.
                            s1200 = listESocial.Where(Function(x) x.cpf = v.cpf AndAlso x.indApuracao = v.indApuracao AndAlso x.perApur = v.perApur).OrderBy(Function(x) (x.idTipoRetorno = TipoRetorno.REJEITADOS) Or (x.excluido = True)).FirstOrDefault()
                        ElseIf v.indApuracao = 2 Then
                            s1200 = listESocial.Where(Function(x) x.cpf = v.cpf AndAlso x.indApuracao = v.indApuracao AndAlso x.perApur = v.perApur).OrderBy(Function(x) (x.idTipoRetorno = TipoRetorno.REJEITADOS) Or (x.excluido = True)).FirstOrDefault()
                        End If
                        ' The chosen record's IDOperacao is replaced by the value stored in the
                        ' eSocial S1200 table for its exact cpf, indApuracao, perApur and
                        ' dataHora. That is 0 when no non-excluded row matches, or when the lookup
                        ' fails. Each matched payroll record costs one database round trip.
                        s1200.IDOperacao = New S1200Business().RetornaIDOperacao(s1200.cpf, s1200.indApuracao, s1200.perApur, s1200.dataHora)

                        ' An event that was accepted and later excluded no longer counts as sent.
                        ' The payroll record is offered again as a fresh inclusion with no
                        ' protocol, receipt or Id.
                        If (s1200.idTipoRetorno = TipoRetorno.SUCESSO) And (s1200.excluido = True) Then 'excluido evento
                            Dim ev1 As New Evento()
                            ev1.Nome = "S1200"
                            ev1.Descricao = "Remuneração de Trabalhador vinculado ao Regime Geral de Previd. Social"
                            ev1.IniValid = ""
                            ev1.Grupo = CStr(New Utils().GetGrupo(ev1.Nome))
                            ev1.Schema = "http://www.esocial.gov.br/schema/evt/evtRemun/" + Utils.RetornaVersaoXSD(Utils.eventoXml(ev1.Nome), [Shared].VersaoEsocial)
                            ev1.XSD = Utils.eventoXml(ev1.Nome)
                            ev1.Protocolo = ""
                            ev1.XmlRetorno = ""
                            ev1.IDOperacao = OperacaoEvento.INCLUSAO
                            ev1.SituacaoEnvio = "Aguardando Envio"
                            ev1.idTipoRetorno = TipoRetorno.NAO_GERADO
                            ev1.NumeroRecibo = ""
                            ev1.Observacao = "CPF: " + v.cpf + " - Nome: " + v.nome + " - IndApuracao: " + v.indApuracao.ToString + " - Periodo: " + v.perApur + " - Obs: " + v.observacao
                            ev1.Id = ""
                            listGrid.Add(ev1)
                        Else 'evento normal
                            ' Status rows carry the protocol, processing message, receipt and Id
                            ' from the eSocial record. The operation is the one re-read above. If
                            ' the status is none of success, rejected or awaiting processing, the
                            ' payroll record adds no row.
                            If s1200.idTipoRetorno = TipoRetorno.SUCESSO Then
                                Dim ev As New Evento()
                                ev.Nome = "S1200"
                                ev.Descricao = "Remuneração de Trabalhador vinculado ao Regime Geral de Previd. Social"
                                ev.IniValid = ""
                                ev.Grupo = CStr(New Utils().GetGrupo(ev.Nome))
                                ev.Schema = "http://www.esocial.gov.br/schema/evt/evtRemun/" + Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                                ev.XSD = Utils.eventoXml(ev.Nome)
                                ev.Protocolo = s1200.Protocolo
                                ev.XmlRetorno = s1200.mensagemProcessamento
                                ev.IDOperacao = s1200.IDOperacao
                                ev.SituacaoEnvio = "Concluído"
                                ev.idTipoRetorno = TipoRetorno.SUCESSO
                                ev.NumeroRecibo = s1200.numeroRecibo
                                ev.Observacao = "CPF: " + v.cpf + " - Nome: " + v.nome + " - IndApuracao: " + v.indApuracao.ToString + " - Periodo: " + v.perApur + " - Obs: " + v.observacao
                                ev.Id = s1200.IdESocial
                                listGrid.Add(ev)
                            ElseIf s1200.idTipoRetorno = TipoRetorno.REJEITADOS Then
                                Dim ev As New Evento()
                                ev.Nome = "S1200"
                                ev.Descricao = "Remuneração de Trabalhador vinculado ao Regime Geral de Previd. Social"
                                ev.IniValid = ""
                                ev.Grupo = CStr(New Utils().GetGrupo(ev.Nome))
                                ev.Schema = "http://www.esocial.gov.br/schema/evt/evtRemun/" + Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                                ev.XSD = Utils.eventoXml(ev.Nome)
                                ev.Protocolo = s1200.Protocolo
                                ev.XmlRetorno = s1200.mensagemProcessamento
                                ev.IDOperacao = s1200.IDOperacao
                                ev.SituacaoEnvio = "Rejeitado"
                                ev.idTipoRetorno = TipoRetorno.REJEITADOS
                                ev.NumeroRecibo = s1200.numeroRecibo
                                ev.Observacao = "CPF: " + v.cpf + " - Nome: " + v.nome + " - IndApuracao: " + v.indApuracao.ToString + " - Periodo: " + v.perApur + " - Obs: " + v.observacao
                                ev.Id = s1200.IdESocial
                                listGrid.Add(ev)
                            ElseIf s1200.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                                Dim ev As New Evento()
                                ev.Nome = "S1200"
                                ev.Descricao = "Remuneração de Trabalhador vinculado ao Regime Geral de Previd. Social"
                                ev.IniValid = ""
                                ev.Grupo = CStr(New Utils().GetGrupo(ev.Nome))
                                ev.Schema = "http://www.esocial.gov.br/schema/evt/evtRemun/" + Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                                ev.XSD = Utils.eventoXml(ev.Nome)
                                ev.Protocolo = s1200.Protocolo
                                ev.XmlRetorno = s1200.mensagemProcessamento
                                ev.IDOperacao = s1200.IDOperacao
                                ev.SituacaoEnvio = "Aguardando Processamento"
                                ev.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                                ev.NumeroRecibo = s1200.numeroRecibo
                                ev.Observacao = "CPF: " + v.cpf + " - Nome: " + v.nome + " - IndApuracao: " + v.indApuracao.ToString + " - Periodo: " + v.perApur + " - Obs: " + v.observacao
                                ev.Id = s1200.IdESocial
                                listGrid.Add(ev)
                            End If

                        End If

                    End If

                Next
                ' The second pass keeps only eSocial records that succeeded or are awaiting
                ' processing. Reassigning the ByVal parameter replaces only the local reference,
                ' so the caller's list is left unchanged.
                listESocial = listESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList()
                For Each v In listESocial
                    Dim ind1 As Integer
                    If v.indApuracao = 1 Then
                        ind1 = listFolha.Where(Function(x) x.cpf = v.cpf AndAlso x.indApuracao = v.indApuracao AndAlso x.perApur = v.perApur).Count()
                    ElseIf v.indApuracao = 2 Then
                        ind1 = listFolha.Where(Function(x) x.cpf = v.cpf AndAlso x.indApuracao = v.indApuracao AndAlso x.perApur = v.perApur).Count()
                    End If
                    ' ind1 counts the payroll records with the same key. A zero count means the
                    ' eSocial record has no payroll counterpart. Only those awaiting processing
                    ' get a row, and their IDOperacao is used as stored, without the database
                    ' lookup. A successful record with no payroll counterpart adds no row.
                    If ind1 = 0 Then
                        If v.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            Dim ev1 As New Evento()
                            ev1.Nome = "S1200"
                            ev1.Descricao = "Remuneração de Trabalhador vinculado ao Regime Geral de Previd. Social"
                            ev1.IniValid = ""
                            ev1.Grupo = CStr(New Utils().GetGrupo(ev1.Nome))
                            ev1.Schema = "http://www.esocial.gov.br/schema/evt/evtRemun/" + Utils.RetornaVersaoXSD(Utils.eventoXml(ev1.Nome), [Shared].VersaoEsocial)
                            ev1.XSD = Utils.eventoXml(ev1.Nome)
                            ev1.Protocolo = v.Protocolo
                            ev1.XmlRetorno = v.mensagemProcessamento
                            ev1.IDOperacao = v.IDOperacao
                            ev1.SituacaoEnvio = "Aguardando Processamento"
                            ev1.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            ev1.NumeroRecibo = v.numeroRecibo
                            ev1.Observacao = "CPF: " + v.cpf + " - Nome: " + v.nome + " - IndApuracao: " + v.indApuracao.ToString + " - Periodo: " + v.perApur + " - Obs: " + v.observacao
                            ev1.Id = v.IdESocial
                            listGrid.Add(ev1)
                        End If

                    End If
                Next
            End If
            Return listGrid
        Catch ex As Exception
            ' Any failure in the loops shows the message and returns an empty list, so rows built
            ' before the error are discarded.
            MsgBox(ex.Message.ToString)
            Dim listGrid1 As New List(Of Evento)
            Return listGrid1
        End Try
    End Function
    ''' <summary>
    ''' Retorna IndMv do funcionário
    ''' </summary>
    ''' <param name="cpf"></param>
    ''' <returns></returns>
    Public Function RetornaIndMvFuncionario(cpf As String) As Integer?
        ' The parameter is copied to a local, and the lambdas below compare against that copy.
        Dim cpf1 = cpf
        Try
            Using conn As SqlConnection = (New Connection()).banco
                ' Workers come from AFPAI07 for the current period, skipping ATIVID 1 and keeping
                ' only tbinssemp rows with TipoTrabalhador 1. The joins match on company, firm,
                ' chapa and, for tbinssemp, year and month. The AFPAI09 join is a LEFT join, so
                ' its cpf can be null for a worker.
                Dim Sql As String = "SELECT AFPAI09.cpf AS cpf, AFPAI09.CHAPA, tbinssemp.baseinss AS valorBaseInss, tbinssemp.valorinss, tbinssemp.indMv" & " FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP" & " AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA" & " INNER JOIN tbinssemp ON AFPAI07.CODEMP = tbinssemp.codemp" & " AND AFPAI07.CODFIRMA = tbinssemp.codfirma AND AFPAI07.ANO = tbinssemp.ANO" & " AND AFPAI07.MES = tbinssemp.MES AND AFPAI07.CHAPA = tbinssemp.chapa" & " WHERE( AFPAI07.ANO = @ano AND AFPAI07.MES = @mes AND afpai07.ATIVID <> 1)" & " and tbinssemp.TipoTrabalhador = 1" & " ORDER BY AFPAI09.ID"

                ' Every row for the period is loaded, and the CPF filter is applied in memory
                ' afterwards.
                Dim Resultados As List(Of S2299RetornaIndMv) = conn.Query(Of S2299RetornaIndMv)(Sql, New With {.ano = [Shared].Ano, .mes = [Shared].Mes}).ToList()
                Dim Retorno As Integer? = 0
                ' No row for the CPF returns Nothing, while a failure returns 0, so callers can
                ' tell the two apart. More than one row for the CPF makes SingleOrDefault throw,
                ' and the catch then returns 0.
                Dim ind = Resultados.Where(Function(x) x.cpf = cpf1).Count
                If ind > 0 Then
                    Retorno = Resultados.Where(Function(x) x.cpf = cpf1).SingleOrDefault.indMv
                Else
                    Return Nothing
                End If
                Return Retorno

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return New Integer?(0)
        End Try
    End Function
    ''' <summary>
    ''' Consulta ID operação - esocial
    ''' </summary>
    ''' <param name="cpf"></param>
    ''' <param name="indApuracao"></param>
    ''' <param name="perApur"></param>
    ''' <returns></returns>
    Public Function RetornaIDOperacao(cpf As String, indApuracao As Integer, perApur As String, DataHora As Date) As Integer
        ' Looks up the operation stored for a non-excluded S1200 record. dataHora must match
        ' exactly, so a record whose timestamp differs by any amount is not found.
        Try

            Using conn As SqlConnection = (New Connection()).bancoESocial

                Dim Sql As String = "SELECT IDOperacao FROM S1200 WHERE cpf = @cpf AND indApuracao = @indApuracao and perApur = @perApur and dataHora = @dataHora and excluido = 0"
                ' SingleOrDefault gives 0 when no row matches. Two or more matching rows make it
                ' throw, which the catch also turns into 0.
                Dim ID As Integer = conn.Query(Of Integer)(Sql, New With {.cpf = cpf, .indApuracao = indApuracao, .perApur = perApur, .dataHora = DataHora}).SingleOrDefault
                Return ID

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Writes the protocol of an accepted event into logXml for the row whose id equals the
    ''' record's eSocial Id.
    ''' </summary>
    Public Function UpdateEventoAceito(s1200 As S1200Mapping) As Boolean
        Try

            Using conn As SqlConnection = (New Connection()).bancoESocial

                ' Dapper fills @protocolo and @idESocial from the s1200 object's properties with
                ' those names. The method returns True even if no row was updated.
                conn.Execute("UPDATE logXml SET protocolo = @protocolo WHERE id = @idESocial", s1200)
                Return True

            End Using
        Catch ex As Exception
            ' Any database error is shown to the user and reported to the caller only as False.
            MsgBox(ex.ToString)
            Return False
        End Try

    End Function
  End Class
