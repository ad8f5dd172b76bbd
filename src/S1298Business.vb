' Manages S1298 "Reabertura dos Eventos Periódicos" records. It derives candidate periods from the
' ERP Movimento table and compares them with the latest stored S1298 rows and with the S1299
' closings. The result becomes either grid rows or new records ready to insert. The period handled
' comes from shared values such as Ano, Mes, Empresa, Firma and TipoAmbiente; in December both the
' monthly "yyyy-MM" record and an annual record keyed by the bare year are processed.
' DeserializeXML stores a parsed response once per IdESocial. VerificaFechamento later flags a
' successful record as excluded, and mostraGridS1298 and RETORNA_DADOS read that flag as a reason
' to offer the period again.
Imports System.Data.SqlClient
Imports Dapper
Imports MySql.Data.MySqlClient
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' Methods that touch the database each open their own connection in a Using block, so no
''' connection is shared between calls. Most methods catch every exception, show it in a message
''' box, and return Nothing, False, 0, -1 or an empty list instead of throwing.
''' </summary>
Public Class S1298Business

    ''' <summary>
    ''' Retona nossa tabela normalizada pela equipe de análise, 
    ''' com os totais do relatório de totalização
    ''' </summary>
    ''' <returns></returns>
    Function [Get]() As List(Of S1298Mapping)
        ' The single record's values are set in code, so every call returns the same one-element
        ' list. Any exception gives the caller Nothing, not an empty list.
        Try

            Using conn As IDbConnection = New Connection().banco

                Dim Resultado As New List(Of S1298Mapping)

                Dim S1298 As New S1298Mapping

                S1298.indApuracao = 1
                S1298.perApur = "2018-01"
                S1298.tpAmb = 1
                S1298.procEmi = 1
                S1298.verProc = "1.0"
                S1298.tpInsc = 1
                S1298.nrInsc = "11222333000181"

                Resultado.Add(S1298)

                Dim sql As String = ""

                Return Resultado

            End Using

        Catch ex As Exception
            Return Nothing

        End Try

    End Function

    Public Function Insert(s1298 As S1298Mapping, IDTipoRetorno As Integer) As Boolean

        Try

            Using conn As SqlConnection = New Connection().bancoESocial

                ' Dapper binds each @name to the same-named property of s1298. IDTipoRetorno is
                ' written into the text as an integer rather than bound, and excluido is always
                ' written as 0, so a newly inserted row starts out not excluded.
                Dim sql As String =
                        "INSERT INTO S1298( idESocial, protocolo, retornoProcessamento, mensagemProcessamento, dataHora, usuario, maquina, IDTipoRetorno, IDOperacao, numeroRecibo, indApuracao, perApur, indGuia, tpAmb, procEmi, verProc, tpInsc, nrInsc, excluido, idEsocialEvento) VALUES ( @idESocial, @protocolo, @retornoProcessamento, @mensagemProcessamento, @dataHora, @usuario, @maquina, " & IDTipoRetorno & ", @IDOperacao, @numeroRecibo, @indApuracao, @perApur, @indGuia, @tpAmb, @procEmi, @verProc, @tpInsc, @nrInsc,0,@idEsocialEvento)"

                ' Execute returns the affected row count, so one inserted row gives True. A
                ' database failure goes to the Catch, which shows the exception and returns False.
                Return conn.Execute(sql, s1298) <> 0

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False

        End Try

    End Function

    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try

            Using conn As SqlConnection = New Connection().bancoESocial

                ' A successful processing return updates the row only when
                ' S1299Business().RetornaEstadoEsocial accepts this IdESocial. If that returns
                ' False, no Return runs, so the function yields the Boolean default, False, and
                ' the row is unchanged.
                If retornoProcessamento Then
                    Dim chamaFolha = New S1299Business().RetornaEstadoEsocial(IdESocial)

                    If chamaFolha Then
                        ' Only this branch stores numeroRecibo; the Else branch keeps whatever
                        ' receipt number the row already had.
                        Dim sql As String = "UPDATE S1298 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial"
                        conn.Execute(sql, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .numeroRecibo = numeroRecibo, .IdESocial = IdESocial})

                        ' True is returned whatever number of rows matched, so an IdESocial that
                        ' matches no row still reports True.
                        Return True

                    End If
                Else

                    Dim sql As String = "UPDATE S1298 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial"
                    conn.Execute(sql, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .IdESocial = IdESocial})
                    Return True

                End If

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function

    Public Function mostraGridS1298(listESocial As List(Of S1298Mapping), listFolha As List(Of S1298Mapping), listEsocialPrimario As List(Of S1299Mapping)) As List(Of Evento)
        Try
            ' Reconciles listFolha (the ERP-side periods) with listESocial (stored records). Folha
            ' entries with no stored match, or whose stored success was later excluded, appear as
            ' "Aguardando Envio" inclusions. Matched entries show their stored state. Stored
            ' records absent from folha appear only while still awaiting processing.
            Dim lista As New List(Of Evento)

            'Caso não tenha filial enviado para o Erp primário, não aparecerá na grid S1298.
            If listEsocialPrimario.Count = 0 Then
                Return lista
            End If

            ' With no stored records at all, every listFolha entry becomes a not-yet-generated
            ' inclusion row with no protocol, receipt or Id.
            If listESocial.Count = 0 Then

                For Each item In listFolha

                    Dim eve As New Evento
                    eve.Nome = "S1298"
                    eve.Descricao = "Reabertura dos Eventos Periódicos"
                    eve.IniValid = ""
                    eve.Grupo = New Utils().GetGrupo(eve.Nome)
                    ' Schema is the evtReabreEvPer namespace followed by the version that
                    ' Utils.RetornaVersaoXSD picks for this event's XSD under VersaoEsocial; every
                    ' row below builds it the same way.
                    eve.Schema = "http://www.esocial.gov.br/schema/evt/evtReabreEvPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eve.Nome), VersaoEsocial)
                    eve.XSD = Utils.eventoXml(eve.Nome)
                    eve.Protocolo = ""
                    eve.XmlRetorno = ""
                    eve.IDOperacao = OperacaoEvento.INCLUSAO
                    eve.SituacaoEnvio = "Aguardando Envio"
                    eve.idTipoRetorno = TipoRetorno.NAO_GERADO
                    eve.NumeroRecibo = ""
                    eve.Observacao = "indApuracao: " & item.indApuracao & " perApur: " & item.perApur
                    eve.Id = ""

                    lista.Add(eve)

                Next
            Else

                For Each total In listFolha

                    ' The match key is the exact pair (indApuracao, perApur). For example, a folha
                    ' item (2, "2018") matches only a stored row whose indApuracao is 2 and whose
                    ' perApur is also "2018".
                    Dim countTotal = listESocial.Where(Function(x) x.indApuracao = total.indApuracao And x.perApur = total.perApur).Count

                    If countTotal = 0 Then

                        Dim eve As New Evento
                        eve.Nome = "S1298"
                        eve.Descricao = "Reabertura dos Eventos Periódicos"
                        eve.IniValid = ""
                        eve.Grupo = New Utils().GetGrupo(eve.Nome)
                        eve.Schema = "http://www.esocial.gov.br/schema/evt/evtReabreEvPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eve.Nome), VersaoEsocial)
                        eve.XSD = Utils.eventoXml(eve.Nome)
                        eve.Protocolo = ""
                        eve.XmlRetorno = ""
                        eve.IDOperacao = OperacaoEvento.INCLUSAO
                        eve.SituacaoEnvio = "Aguardando Envio"
                        eve.idTipoRetorno = TipoRetorno.NAO_GERADO
                        eve.NumeroRecibo = ""
                        eve.Observacao = "indApuracao: " & total.indApuracao & " perApur: " & total.perApur
                        eve.Id = ""

                        lista.Add(eve)

                    Else

                        ' SingleOrDefault throws when two stored rows share the pair, which sends
                        ' the whole call to the Catch and returns an empty grid. When the list
                        ' comes from ListESocial, that happens only if two rows tie on the latest
                        ' dataHora.
                        Dim eSocial = listESocial.Where(Function(x) x.indApuracao = total.indApuracao And x.perApur = total.perApur).SingleOrDefault

                        ' IDOperacao is re-read from the database using this row's exact dataHora,
                        ' and it overwrites the value on the caller's list item itself. If no row
                        ' matches, RetornaIDOperacao gives 0.
                        eSocial.IDOperacao = New S1298Business().RetornaIDOperacao(eSocial.indApuracao, eSocial.perApur, eSocial.dataHora)
                        'Existe no banco de dado ERP e no eSocial, verificar se o total eSocial está excluido.
                        'Se estiver excluído, compara para criá-lo.
                        'Se não estive excluido, compara se o total está correto.

                        If (eSocial.idTipoRetorno = TipoRetorno.SUCESSO And eSocial.excluido) Then

                            ' Reached only for a success flagged excluido. This test sits ahead of
                            ' the plain SUCESSO branch, which would otherwise catch it and show
                            ' Concluído; here the period is offered again as a fresh inclusion.
                            Dim eve As New Evento
                            eve.Nome = "S1298"
                            eve.Descricao = "Reabertura dos Eventos Periódicos"
                            eve.IniValid = ""
                            eve.Grupo = New Utils().GetGrupo(eve.Nome)
                            eve.Schema = "http://www.esocial.gov.br/schema/evt/evtReabreEvPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eve.Nome), VersaoEsocial)
                            eve.XSD = Utils.eventoXml(eve.Nome)
                            eve.Protocolo = ""
                            eve.XmlRetorno = ""
                            eve.IDOperacao = OperacaoEvento.INCLUSAO
                            eve.SituacaoEnvio = "Aguardando Envio"
                            eve.idTipoRetorno = TipoRetorno.NAO_GERADO
                            eve.NumeroRecibo = ""
                            eve.Observacao = "indApuracao: " & total.indApuracao & " perApur: " & total.perApur
                            eve.Id = ""

                            lista.Add(eve)

                        ElseIf eSocial.idTipoRetorno = TipoRetorno.SUCESSO Then


                            ' A success that is not excluded shows its stored protocol, processing
                            ' message, receipt and Id as Concluído.
                            Dim eve As New Evento

                            eve.Nome = "S1298"
                            eve.Descricao = "Reabertura dos Eventos Periódicos"
                            eve.IniValid = ""
                            eve.Grupo = New Utils().GetGrupo(eve.Nome)
                            eve.Schema = "http://www.esocial.gov.br/schema/evt/evtReabreEvPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eve.Nome), VersaoEsocial)
                            eve.XSD = Utils.eventoXml(eve.Nome)
                            eve.Protocolo = eSocial.Protocolo
                            eve.XmlRetorno = eSocial.mensagemProcessamento
                            eve.IDOperacao = eSocial.IDOperacao
                            eve.SituacaoEnvio = "Concluído"
                            eve.idTipoRetorno = TipoRetorno.SUCESSO
                            eve.NumeroRecibo = eSocial.numeroRecibo
                            eve.Observacao = "indApuracao: " & total.indApuracao & " perApur: " & total.perApur

                            eve.Id = eSocial.IdESocial
                            lista.Add(eve)

                        ElseIf eSocial.idTipoRetorno = TipoRetorno.REJEITADOS Then

                            Dim eve As New Evento

                            eve.Nome = "S1298"
                            eve.Descricao = "Reabertura dos Eventos Periódicos"
                            eve.IniValid = ""
                            eve.Grupo = New Utils().GetGrupo(eve.Nome)
                            eve.Schema = "http://www.esocial.gov.br/schema/evt/evtReabreEvPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eve.Nome), VersaoEsocial)
                            eve.XSD = Utils.eventoXml(eve.Nome)
                            eve.Protocolo = eSocial.Protocolo
                            eve.XmlRetorno = eSocial.mensagemProcessamento
                            eve.IDOperacao = eSocial.IDOperacao
                            eve.SituacaoEnvio = "Rejeitado"
                            eve.idTipoRetorno = TipoRetorno.REJEITADOS
                            eve.NumeroRecibo = eSocial.numeroRecibo
                            eve.Observacao = "indApuracao: " & total.indApuracao & " perApur: " & total.perApur

                            eve.Id = eSocial.IdESocial
                            lista.Add(eve)

                        ElseIf eSocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then

                            ' Awaiting rows carry the same stored details. A stored status that
                            ' matches none of these branches adds no grid row at all for this
                            ' folha entry.
                            Dim eve As New Evento
                            eve.Nome = "S1298"
                            eve.Descricao = "Reabertura dos Eventos Periódicos"
                            eve.IniValid = ""
                            eve.Grupo = New Utils().GetGrupo(eve.Nome)
                            eve.Schema = "http://www.esocial.gov.br/schema/evt/evtReabreEvPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eve.Nome), VersaoEsocial)
                            eve.XSD = Utils.eventoXml(eve.Nome)
                            eve.Protocolo = eSocial.Protocolo
                            eve.XmlRetorno = eSocial.mensagemProcessamento
                            eve.IDOperacao = eSocial.IDOperacao
                            eve.SituacaoEnvio = "Aguardando Processamento"
                            eve.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            eve.NumeroRecibo = eSocial.numeroRecibo
                            eve.Observacao = "indApuracao: " & total.indApuracao & " perApur: " & total.perApur

                            eve.Id = eSocial.IdESocial
                            lista.Add(eve)

                        End If

                    End If

                Next

                ' This second pass looks at stored records that have no folha counterpart. Only
                ' SUCESSO and AGUARDANDO_PROCESSAMENTO records are candidates, and only the
                ' awaiting ones become rows, so a completed record missing from folha is not
                ' shown.
                Dim listaTotalExclusao = listESocial.Where(Function(x) (x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO)).ToList

                For Each excluir In listaTotalExclusao

                    Dim totalGrid = listFolha.Where(Function(x) x.indApuracao = excluir.indApuracao And x.perApur = excluir.perApur).Count

                    If totalGrid = 0 Then

                        If excluir.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then

                            Dim eve As New Evento
                            eve.Nome = "S1298"
                            eve.Descricao = "Reabertura dos Eventos Periódicos"
                            eve.IniValid = ""
                            eve.Grupo = New Utils().GetGrupo(eve.Nome)
                            eve.Schema = "http://www.esocial.gov.br/schema/evt/evtReabreEvPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eve.Nome), VersaoEsocial)
                            eve.XSD = Utils.eventoXml(eve.Nome)
                            eve.Protocolo = excluir.Protocolo
                            eve.XmlRetorno = excluir.mensagemProcessamento
                            ' IDOperacao here is the value loaded with the record, since the first
                            ' pass refreshed only records that matched a folha entry.
                            eve.IDOperacao = excluir.IDOperacao
                            eve.SituacaoEnvio = "Aguardando Processamento"
                            eve.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            eve.NumeroRecibo = excluir.numeroRecibo
                            eve.Observacao = "indApuracao: " & excluir.indApuracao & " perApur: " & excluir.perApur

                            eve.Id = excluir.IdESocial
                            lista.Add(eve)

                        End If

                    End If

                Next

            End If

            Return lista

        Catch ex As Exception
            ' Any failure, including a Nothing list argument or a duplicate match, shows the
            ' exception and yields an empty list, never Nothing.
            MsgBox(ex.ToString)
            Dim listas As New List(Of Evento)
            Return listas
        End Try

    End Function
    Public Function RetornaIDOperacao(indApuracao As Integer, perApur As String, DataHora As Date) As Integer
        Try
            Using conn As SqlConnection = New Connection().bancoESocial

                Dim sql As String = "SELECT IDOperacao FROM S1298 WHERE indApuracao = @indApuracao AND perApur = @perApur and dataHora = @dataHora"

                ' The three-column match picks one specific submission of a period. No match
                ' yields 0 from SingleOrDefault; more than one match throws and, after the message
                ' box, also returns 0.
                Return conn.Query(Of Integer)(sql, New With {.indApuracao = indApuracao, .perApur = perApur, .dataHora = DataHora}, buffered:=True).SingleOrDefault

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return 0
        End Try
    End Function
    Public Function ListESocial() As List(Of S1298Mapping)
        Try
            Using conn As IDbConnection = New Connection().bancoESocial

                Dim resultado As New List(Of S1298Mapping)

                ' perApur for the monthly event is "yyyy-MM". For example, Ano "2018" and Mes "3"
                ' give "2018-03", because PadLeft adds the leading zero.
                Dim perAppur = Ano & "-" & Mes.PadLeft(2, "0")

                ' The inner query takes the latest dataHora per (indApuracao, perApur) within the
                ' current TipoAmbiente, and the join keeps the full rows at that time. Each pair
                ' therefore yields its most recent record, or more than one only on an exact time
                ' tie.
                Dim sql As String = "SELECT S1298.* FROM S1298 INNER JOIN( SELECT indApuracao, perApur, MAX ( datahora) AS datahora FROM S1298 WHERE tpAmb = " & TipoAmbiente & " and perApur = @perApur GROUP BY indApuracao, perApur ) AS tb1 ON tb1.indApuracao = S1298.indApuracao AND tb1.perApur = S1298.perApur AND S1298.dataHora = tb1.datahora"

                resultado = conn.Query(Of S1298Mapping)(sql, New With {.perApur = perAppur}).ToList

                ' In December the annual record, keyed by the bare year as perApur, is fetched too
                ' under the same latest-per-pair rule; other months return monthly records only.
                If Mes = 12 Then

                    sql = "SELECT S1298.* FROM S1298 INNER JOIN( SELECT indApuracao, perApur, MAX ( datahora) AS datahora FROM S1298 WHERE tpAmb = " & TipoAmbiente & " and perApur = @perApur GROUP BY indApuracao, perApur ) AS tb1 ON tb1.indApuracao = S1298.indApuracao AND tb1.perApur = S1298.perApur AND S1298.dataHora = tb1.datahora"

                    Dim resultado1 As List(Of S1298Mapping) = conn.Query(Of S1298Mapping)(sql, New With {.perApur = [Shared].Ano}).ToList

                    resultado.AddRange(resultado1)

                End If

                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Returning Nothing rather than an empty list means that RETORNA_DADOS fails on
            ' eSocial.Count and ends in its own Catch.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Normaliza os dados do ERP
    ''' </summary>
    ''' <returns></returns>
    Function ListFolha() As List(Of S1298Mapping)
        Try

            Dim Resultado As New List(Of S1298Mapping)

            ' Passes ListFiltro's result straight through, including the Nothing it returns on
            ' failure; the empty list created above is replaced.
            Resultado = ListFiltro()

            Return Resultado

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing

        End Try

    End Function
    Function ListFiltro() As List(Of S1298Mapping)
        Try

            Using conn As IDbConnection = New Connection().banco
                Dim resultado As New List(Of S1298Mapping)
                Dim perAppur = Ano & "-" & Mes.PadLeft(2, "0")
                ' Movimento is filtered by the shared Empresa, Firma, Ano and Mes. The Any below
                ' then requires at least one such row still marked Encerrado = "N".
                Dim sql As String = "SELECT ID, Ano, mes, Encerrado FROM Movimento WHERE codemp = @codemp and CodFirma = @codFirma and ano = @ano and mes = @mes"
                Dim folha As List(Of S1299Consultar) = conn.Query(Of S1299Consultar)(sql, New With {.codemp = [Shared].Empresa, .codFirma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes}, buffered:=True).ToList

                Dim teste = folha.Any(Function(x)
                                          Return x.Ano = CInt([Shared].Ano) And x.Mes = CInt([Shared].Mes) And x.Encerrado = "N"
                                      End Function)

                ' With no open movement the result is empty, so RETORNA_DADOS proposes nothing for
                ' the period.
                If teste Then

                    Dim S1298 As New S1298Mapping
                    S1298.indApuracao = 1
                    S1298.perApur = perAppur

                    S1298.tpInsc = 1
                    ' nrInsc is the first eight characters of CNPJEmpregador. A shorter value
                    ' makes Substring throw, which ends in the Catch with a Nothing result.
                    S1298.nrInsc = [Shared].CNPJEmpregador.Substring(0, 8)
                    resultado.Add(S1298)

                    ' December adds the annual record: indApuracao 2 with perApur set to the year
                    ' alone, for example "2018" beside the monthly "2018-12".
                    If Mes = 12 Then
                        Dim S1298Folha = New S1298Mapping
                        S1298Folha.indApuracao = 2
                        S1298Folha.perApur = [Shared].Ano

                        S1298Folha.tpInsc = 1
                        S1298Folha.nrInsc = [Shared].CNPJEmpregador.Substring(0, 8)
                        resultado.Add(S1298Folha)
                    End If
                End If

                Return resultado
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    Public Function ListESocialSucesso() As List(Of S1298Mapping)
        Try
            Using conn As IDbConnection = New Connection().bancoESocial

                Dim perAppur = Ano & "-" & Mes.PadLeft(2, "0")

                ' Returns every non-excluded row with idTipoRetorno = 1 for the period in the
                ' current environment, oldest first. Unlike ListESocial, it keeps all such rows,
                ' not just the latest per pair. In December the annual rows are appended after the
                ' monthly ones, so ordering holds within each part only.
                Dim sql As String = "SELECT s.* FROM S1298 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @perApur and s.tpAmb = " & TipoAmbiente & " ORDER BY S.dataHora"
                Dim resultado As List(Of S1298Mapping) = conn.Query(Of S1298Mapping)(sql, New With {.perApur = perAppur}).ToList

                If Mes = 12 Then

                    Dim sql2 As String = "SELECT s.* FROM S1298 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @perApur and s.tpAmb = " & TipoAmbiente & " ORDER BY S.dataHora"
                    Dim resultado2 As List(Of S1298Mapping) = conn.Query(Of S1298Mapping)(sql2, New With {.perApur = [Shared].Ano}).ToList

                    resultado.AddRange(resultado2)

                End If

                Return resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    Public Function RETORNA_DADOS() As List(Of S1298Mapping)

        Try

            Dim Lista As New List(Of S1298Mapping)

            Dim perAppur = Ano & "-" & Mes.PadLeft(2, "0")

            ' Builds the S1298 records ready to insert and send. A folha period qualifies only if
            ' S1299Business().VerificaFechamento lists a closing for the same (indApuracao,
            ' perApur), and each new record links to that closing through IDEsocialEvento. A
            ' period already stored is proposed again only when its latest record was rejected or
            ' excluded.
            Dim eSocial = New S1298Business().ListESocial

            Dim folha = New S1298Business().ListFolha()

            Dim fechamento = New S1299Business().VerificaFechamento

            ' Estrutura do if:
            ' Verifica lista do eSocial é 0, se for zero e há período aberto, insere no eSocial MÊS
            '                                Se não há período aberto, não insere mês nem ano no e-Social
            'caso contrário inseri mês
            If eSocial.Count = 0 Then

                ' With nothing stored, each folha period that has a closing becomes an inclusion
                ' record. SingleOrDefault throws if the closing list holds two entries for one
                ' pair, and the whole call then returns Nothing.
                For Each item In folha

                    Dim fechamentoResult = fechamento.Where(Function(x)
                                                                Return x.indApuracao = item.indApuracao And x.perApur = item.perApur
                                                            End Function).SingleOrDefault

                    If Not IsNothing(fechamentoResult) Then

                        Dim s1298 As New S1298Mapping
                        s1298.Usuario = UsuarioBanco
                        s1298.Maquina = Environment.MachineName
                        s1298.indApuracao = item.indApuracao
                        s1298.perApur = item.perApur
                        ' indGuia is left unset. Usuario, tpAmb and verProc come from shared
                        ' session values, and procEmi and tpInsc are fixed at 1.
                        s1298.indGuia = Nothing
                        s1298.tpAmb = TipoAmbiente
                        s1298.procEmi = 1
                        s1298.verProc = VersaoAplicativoEsocial
                        s1298.IDOperacao = OperacaoEvento.INCLUSAO
                        s1298.tpInsc = 1
                        s1298.nrInsc = [Shared].CNPJEmpregador.Substring(0, 8)
                        s1298.IDEsocialEvento = fechamentoResult.IdESocial

                        Lista.Add(s1298)

                    End If

                Next

            Else

                For Each item In folha

                    Dim esocial_count As Integer

                    ' Stored monthly records are compared on the full "yyyy-MM" text, while annual
                    ' ones use the first four characters of the folha perApur. Since ListFiltro
                    ' already sets the annual value to the bare year, both forms give the same
                    ' key.
                    If item.indApuracao = 1 Then

                        esocial_count = eSocial.Where(Function(x)
                                                          Return x.indApuracao = item.indApuracao And x.perApur = item.perApur
                                                      End Function).Count

                    ElseIf item.indApuracao = 2 Then

                        esocial_count = eSocial.Where(Function(x)
                                                          Return x.indApuracao = item.indApuracao And x.perApur = item.perApur.Substring(0, 4)
                                                      End Function).Count

                    End If

                    ' Se esocial count for 0, significa que não há relação de remuneração com o e-social,
                    ' logo, podemos criar o evento S1298, se ele não tiver sido criado.
                    If esocial_count = 0 Then

                        Dim FechamentoResult = fechamento.Where(Function(x)
                                                                    Return x.indApuracao = item.indApuracao And x.perApur = item.perApur
                                                                End Function).SingleOrDefault

                        If Not IsNothing(FechamentoResult) Then

                            Dim s1298 As New S1298Mapping
                            s1298.Usuario = UsuarioBanco
                            s1298.Maquina = Environment.MachineName
                            s1298.indApuracao = item.indApuracao
                            s1298.perApur = item.perApur
                            s1298.indGuia = Nothing
                            s1298.tpAmb = TipoAmbiente
                            s1298.procEmi = 1
                            s1298.verProc = VersaoAplicativoEsocial
                            s1298.IDOperacao = OperacaoEvento.INCLUSAO
                            s1298.tpInsc = 1
                            s1298.nrInsc = [Shared].CNPJEmpregador.Substring(0, 8)
                            s1298.IDEsocialEvento = FechamentoResult.IdESocial

                            Lista.Add(s1298)

                        End If

                    Else

                        ' image is replaced below by the single stored match. More than one stored
                        ' match for the key throws, and the call returns Nothing.
                        Dim image As New S1298Mapping

                        If item.indApuracao = 1 Then

                            image = eSocial.Where(Function(s)
                                                      Return s.indApuracao = item.indApuracao And s.perApur = item.perApur
                                                  End Function).SingleOrDefault

                        ElseIf item.indApuracao = 2 Then

                            image = eSocial.Where(Function(s)
                                                      Return s.indApuracao = item.indApuracao And s.perApur = item.perApur.Substring(0, 4)
                                                  End Function).SingleOrDefault

                        End If

                        ' A period is proposed again only when its latest record was rejected or
                        ' excluded, and only if a closing still exists for it. A period whose
                        ' latest record succeeded or is awaiting processing gets no new record.
                        If image.idTipoRetorno = TipoRetorno.REJEITADOS Or image.excluido Then

                            Dim CanChange = fechamento.Where(Function(z)
                                                                 Return z.indApuracao = item.indApuracao And z.perApur = item.perApur
                                                             End Function).SingleOrDefault

                            If Not IsNothing(CanChange) Then

                                Dim s1298 As New S1298Mapping
                                s1298.Usuario = UsuarioBanco
                                s1298.Maquina = Environment.MachineName
                                s1298.indApuracao = item.indApuracao
                                s1298.perApur = item.perApur
                                s1298.indGuia = Nothing
                                s1298.tpAmb = TipoAmbiente
                                s1298.procEmi = 1
                                s1298.verProc = VersaoAplicativoEsocial
                                s1298.IDOperacao = OperacaoEvento.INCLUSAO
                                s1298.tpInsc = 1
                                s1298.nrInsc = [Shared].CNPJEmpregador.Substring(0, 8)
                                s1298.IDEsocialEvento = CanChange.IdESocial

                                Lista.Add(s1298)

                            End If

                        End If

                    End If

                Next

            End If

            Return Lista

        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Nothing, not an empty list, signals failure, so callers must tell the two apart.
            Return Nothing

        End Try

    End Function

    Public Function UpdateEventoAceito(s1298 As S1298Mapping) As Boolean
        Try

            Using conn As SqlConnection = New Connection().bancoESocial

                ' Writes to logXml, not S1298, setting the protocol on the log row whose id equals
                ' the record's IdESocial. The result is True whether or not a row matched.
                conn.Execute("UPDATE logXml SET protocolo = @protocolo WHERE id = @idESocial", s1298)
                Return True

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False

        End Try

    End Function
    Public Function LimpaBase() As Boolean
        Try
            Using conn As IDbConnection = New Connection().bancoESocial
                ' Removes every S1298 row whose tpAmb is 2, across all periods. False means either
                ' an error or that no such rows existed.
                Dim sql As String = "delete from S1298 where tpAmb = 2"
                Return conn.Execute(sql) <> 0
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    Public Function VerificaFechamento(idEsocial As String) As Boolean
        Try

            Using conn As SqlConnection = New Connection().bancoESocial
                Dim sql As String = "Select * from S1299 where idEsocial = @id"
                Dim s1299 As S1299Mapping
                ' An unknown idEsocial leaves s1299 as Nothing, so reading its fields below throws
                ' and the call returns False through the Catch.
                s1299 = conn.Query(Of S1299Mapping)(sql, New With {.id = idEsocial}, buffered:=True).SingleOrDefault

                ' Counts, in the current environment, the rows at the latest dataHora among
                ' IDTipoRetorno 1 rows, limited to the S1299's (indApuracao, perApur).
                Dim sqlTotal As String = "SELECT Count(*) FROM S1298 s INNER JOIN( SELECT indApuracao, perApur, max(dataHora) AS dataHora FROM S1298 WHERE tpAmb = " _
                                        & [Shared].TipoAmbiente & " AND IDTipoRetorno = 1 GROUP BY indApuracao, perApur) as tb on s.indApuracao = tb.indApuracao and s.perApur = tb.perApur and s.dataHora = tb.datahora " _
                                        & "where s.indApuracao = @indApuracao and s.perapur = @perapur"
                Dim total As Integer = conn.Query(Of Integer)(sqlTotal, New With {.indApuracao = s1299.indApuracao, .perApur = s1299.perApur}, buffered:=True).SingleOrDefault

                If total > 0 Then
                    Dim sql2 As String = "SELECT s.* FROM S1298 s INNER JOIN( SELECT indApuracao, perApur, max(dataHora) AS dataHora FROM S1298 WHERE tpAmb = " _
                                        & [Shared].TipoAmbiente & " AND IDTipoRetorno = 1 GROUP BY indApuracao, perApur) as tb on s.indApuracao = tb.indApuracao and s.perApur = tb.perApur and s.dataHora = tb.datahora " _
                                        & "where s.indApuracao = @indApuracao and s.perapur = @perapur"

                    ' This is the same query as the count, now returning the row. If the count was
                    ' above 1, SingleOrDefault throws and the method returns False without
                    ' flagging anything.
                    Dim s1298 As S1298Mapping = conn.Query(Of S1298Mapping)(sql2, New With {.indApuracao = s1299.indApuracao, .perApur = s1299.perApur}, buffered:=True).SingleOrDefault

                    ' Only excluido changes and the row keeps its status. An excluded success is
                    ' exactly what makes mostraGridS1298 and RETORNA_DADOS offer the period as a
                    ' new inclusion.
                    Dim sql3 As String = "update S1298 set excluido = 1 where idEsocial = @id"
                    conn.Execute(sql3, New With {.id = s1298.IdESocial})

                    Return True
                Else
                    Return False
                End If

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    Public Function DeserializeXML(xml As String) As S1298Mapping
        Try

            ' Expects a response holding an "evento" element and a "recibo" element, each wrapping
            ' an "eSocial" element. If one is missing, GetElement returns Nothing, the following
            ' ToString throws, and the call returns Nothing.
            Dim document As XDocument = XDocument.Parse(xml)

            Dim xEvento = GetElement(document, "evento")

            Dim Stringevento As String = xEvento.ToString

            ' Re-parsing the found element as its own document confines the next GetElement search
            ' to its subtree. The "eSocial" found is then the first one inside this element, not
            ' the first anywhere in the response.
            Dim documentEvento As XDocument = XDocument.Parse(Stringevento)

            Dim element = GetElement(documentEvento, "eSocial")

            Dim informacoesSemCabecalho As String = element.ToString


            Dim doc As XDocument = XDocument.Parse(informacoesSemCabecalho)

            Dim ds As New System.Data.DataSet()

            ' DataSet.ReadXml infers tables named by element local names, with attributes and
            ' simple child elements as columns. The lookups below depend on tables such as
            ' recepcao, recibo, evtReabreEvPer, ideEvento and ideEmpregador.
            ds.ReadXml(doc.CreateReader)


            Dim xRecibo = GetElement(document, "recibo")

            Dim stringRecibo As String = xRecibo.ToString

            Dim documentRecibo As XDocument = XDocument.Parse(stringRecibo)

            Dim elements = GetElement(documentRecibo, "eSocial")

            Dim informacoesReciboSemCabecalho As String = elements.ToString


            Dim doc2 As XDocument = XDocument.Parse(informacoesReciboSemCabecalho)

            Dim ds2 As New System.Data.DataSet()

            ds2.ReadXml(doc2.CreateReader)


            Dim retorno As New S1298Mapping
            retorno.Usuario = [Shared].UsuarioBanco
            retorno.Maquina = Environment.MachineName

            ' If several recepcao rows exist, the last dhRecepcao wins. CDate parses it with the
            ' current culture, and a missing recepcao table throws.
            For Each row As DataRow In ds2.Tables("recepcao").Rows

                Dim dataHoraReal = row("dhRecepcao").ToString
                retorno.dataHora = CDate(dataHoraReal)

            Next

            For Each row As DataRow In ds2.Tables("recepcao").Rows
                ' protocoloEnvioLote may be absent, so the column is tested before reading;
                ' without it Protocolo is left unset.
                If row.Table.Columns.Contains("protocoloEnvioLote") Then
                    Dim protocolo As String = row("protocoloEnvioLote").ToString()
                    retorno.Protocolo = protocolo
                End If
            Next

            If Not IsNothing(ds2.Tables("recibo")) Then
                For Each row As DataRow In ds2.Tables("recibo").Rows
                    Dim recibo As String = row("nrRecibo").ToString()
                    retorno.numeroRecibo = recibo
                Next
            End If

            ' The receipt number decides the outcome. If one is present, the status is SUCESSO and
            ' the receipt XML is kept as the processing message; if absent, the status is
            ' REJEITADOS and no message is stored.
            If Not String.IsNullOrEmpty(retorno.numeroRecibo) Then
                retorno.idTipoRetorno = TipoRetorno.SUCESSO
                retorno.mensagemProcessamento = informacoesReciboSemCabecalho
            Else
                retorno.idTipoRetorno = TipoRetorno.REJEITADOS
            End If

            retorno.excluido = False

            retorno.IDOperacao = OperacaoEvento.INCLUSAO
            retorno.retornoProcessamento = True

            For Each row As DataRow In ds.Tables("evtReabreEvPer").Rows
                ' id is the event's Id attribute, exposed by ReadXml as a column. It becomes the
                ' key for the duplicate check and the insert.
                Dim id As String = row("id").ToString
                retorno.IdESocial = id
            Next

            For Each row As DataRow In ds.Tables("ideEvento").Rows
                retorno.indApuracao = CInt(row("indApuracao").ToString)
                retorno.perApur = row("perApur").ToString
                ' indGuia is read only when its column exists; otherwise it keeps its default.
                If row.Table.Columns.Contains("indGuia") Then
                    retorno.indGuia = CInt(row("indGuia").ToString)
                End If
                retorno.tpAmb = CInt(row("tpAmb").ToString)
                retorno.procEmi = CInt(row("procEmi").ToString)
                retorno.verProc = row("verProc").ToString
            Next

            For Each row As DataRow In ds.Tables("ideEmpregador").Rows
                retorno.tpInsc = CInt(row("tpInsc").ToString)
                retorno.nrInsc = row("nrInsc").ToString
            Next

            If Not IsNothing(retorno) Then
                ' The record is inserted and logged only when no row has this IdESocial yet. A
                ' count of -1 from a failed check skips both, and the parsed mapping is still
                ' returned.
                Dim ret = VerificaRegitroS1298(retorno.IdESocial)

                If ret = 0 Then
                    ' Insert receives the parsed status, so the stored row is SUCESSO or
                    ' REJEITADOS. A failed insert returns Nothing and writes no log.
                    If Not Insert(retorno, retorno.idTipoRetorno) Then
                        Return Nothing
                    End If
                    Utils.InsertLog(retorno.IdESocial.ToString, "S1298", Stringevento, informacoesReciboSemCabecalho, retorno.dataHora, retorno.Protocolo)
                End If

            End If

            Return retorno

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try


    End Function

    Public Function GetElement(doc As XDocument, elementName As String) As XElement

        ' Walks every node in document order and returns the first element whose local name
        ' matches exactly (case-sensitive, namespace ignored), or Nothing when none does. An outer
        ' element is therefore found before a nested one with the same name.
        For Each n As XNode In doc.DescendantNodes()

            If TypeOf n Is XElement Then
                Dim e As XElement = DirectCast(n, XElement)
                If e.Name.LocalName.Equals(elementName) Then
                    Return e
                End If
            End If

        Next
        Return Nothing

    End Function

    Public Function VerificaRegitroS1298(idEsocial As String) As Integer
        Try
            Using conn As IDbConnection = New Connection().bancoESocial
                Dim sql As String = "select count(*) from s1298 where idEsocial = @idEsocial"
                ' Count of rows with this idEsocial: 0 means not yet stored, and -1 comes only
                ' from the Catch.
                Return conn.Query(Of Int32)(sql, New With {.idEsocial = idEsocial}, buffered:=True).SingleOrDefault
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return -1
        End Try
    End Function

End Class
