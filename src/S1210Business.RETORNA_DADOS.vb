' Builds the S1210 payment events for the competence month held in [Shared] by comparing payroll
' rows with the events already stored in the eSocial database, and records the protocol of an
' event. RETORNA_DADOS first asks ListESocial, on a fresh instance, for the latest stored event of
' each CPF in the month, and stops with Nothing if that read failed. It then walks the payroll
' list from ListFolha. Without a receipt list it emits original events (indRetif 1) for CPFs with
' no stored event or whose stored event was rejected or excluded; with a receipt list it emits
' rectifications (indRetif 2) carrying the earlier receipt number. Errors are shown in a message
' box and become Nothing, False or an empty list depending on the method.
Imports BraleLio.EnviadosGridBusiness
Imports BraleLio.S1000Business
Imports Dapper
Imports MySql.Data.MySqlClient
Partial Public Class S1210Business

    ''' <summary>
    ''' Set to True by ListESocial when its query throws, so a failed read can be told apart from an
    ''' empty result, since both return an empty list. Nothing here resets it, which is why
    ''' RETORNA_DADOS reads it from a freshly created instance.
    ''' </summary>
    Private falhaListESocial As Boolean

    ''' <summary>
    ''' Returns the events to send, Nothing when the eSocial read failed or any step threw, or an
    ''' empty list when no payroll row qualifies. Passing listaNumeroRecibo switches from the
    ''' original-event path to the rectification path; exactly one of the two paths runs.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S1210Mapping)
        Try

            Dim listaGeral As New List(Of S1210Mapping)
            ' Competence month as year-month with a two-digit month, e.g. Mes "7" becomes "07"; it
            ' becomes every new event's perApur.
            Dim mesCompetencia As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0"c)


            ' A new instance is used so its falhaListESocial starts False and reflects only this
            ' ListESocial call.
            Dim negocioESocial As New S1210Business()
            Dim dadosESocial As List(Of S1210Mapping) = negocioESocial.ListESocial()
            ' Returning Nothing here keeps an empty list from a failed read from sending every
            ' payroll CPF down the no-stored-event branch below, regardless of what is actually
            ' stored.
            If negocioESocial.falhaListESocial Then Return Nothing
            ' Each payroll row supplies Cpf, nome, perApur, listaInfoPgto and infoIRComplem for
            ' the events built below.
            Dim dadosFolha As List(Of S1210Mapping) = New S1210Business().ListFolha

            If IsNothing(listaNumeroRecibo) Then


                ' With no stored event for the month, every payroll CPF gets a new original event.
                If dadosESocial.Count = 0 Then
                    For Each folha In dadosFolha
                        Dim model As New S1210Mapping
                        ' indRetif 1 with no receipt marks an original event; the rectification
                        ' path below uses 2 plus the earlier receipt.
                        model.indRetif = 1
                        model.nrRecibo = Nothing
                        model.perApur = mesCompetencia
                        model.tpAmb = [Shared].TipoAmbiente
                        model.procEmi = 1
                        model.verProc = [Shared].VersaoAplicativoEsocial
                        model.IDOperacao = OperacaoEvento.INCLUSAO
                        model.Usuario = [Shared].UsuarioBanco
                        model.Maquina = Environment.MachineName
                        model.tpInsc = 1
                        ' Mid is 1-based, so this takes the first eight characters of the employer
                        ' CNPJ, its root.
                        model.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                        ' Formatting to text and parsing back drops the fractional seconds of the
                        ' current time.
                        model.dataHora = CDate(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                        'info cadastro
                        model.Cpf = folha.Cpf
                        model.nome = folha.nome
                        'info pgto
                        Dim listainfoPgto As New List(Of S1210InfoPgto)
                        For Each pgto In folha.listaInfoPgto
                            Dim item As New S1210InfoPgto
                            item.cpf = pgto.cpf
                            item.dtPgto = pgto.dtPgto
                            item.tpPgto = pgto.tpPgto
                            item.perRef = pgto.perRef
                            item.ideDmDev = pgto.ideDmDev
                            ' Each payment's net value passes through FormatDecimalPlaces with two
                            ' places; the other payment fields are copied as they are.
                            item.vrLiq = FormatDecimalPlaces(pgto.vrLiq, 2)
                            listainfoPgto.Add(item)
                        Next
                        model.listaInfoPgto = listainfoPgto

                        'infoIRComplem
                        model.infoIRComplem = folha.infoIRComplem
                        listaGeral.Add(model)
                    Next
                Else
                    For Each folha In dadosFolha

                        'Aqui é uma implementação de uma estrategia de linq para realizar contagem condicional de itens de um array.
                        Dim Qtd = dadosESocial.Where(Function(p) p.Cpf = folha.Cpf).Count
                        If Qtd = 0 Then
                            Dim model As New S1210Mapping
                            model.indRetif = 1
                            model.nrRecibo = Nothing
                            model.perApur = mesCompetencia
                            model.tpAmb = [Shared].TipoAmbiente
                            model.procEmi = 1
                            model.verProc = [Shared].VersaoAplicativoEsocial
                            model.IDOperacao = OperacaoEvento.INCLUSAO
                            model.Usuario = [Shared].UsuarioBanco
                            model.Maquina = Environment.MachineName
                            model.dataHora = CDate(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                            model.tpInsc = 1
                            model.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                            'info cadastro
                            model.Cpf = folha.Cpf
                            model.nome = folha.nome
                            'info pgto
                            Dim listainfoPgto As New List(Of S1210InfoPgto)
                            For Each pgto In folha.listaInfoPgto
                                Dim item As New S1210InfoPgto
                                item.cpf = pgto.cpf
                                item.dtPgto = pgto.dtPgto
                                item.tpPgto = pgto.tpPgto
                                item.perRef = pgto.perRef
                                item.ideDmDev = pgto.ideDmDev
                                item.vrLiq = FormatDecimalPlaces(pgto.vrLiq, 2)
                                listainfoPgto.Add(item)
                            Next
                            model.listaInfoPgto = listainfoPgto

                            'infoIRComplem
                            model.infoIRComplem = folha.infoIRComplem
                            listaGeral.Add(model)
                        Else

                            Dim EveCadastrados = New S1210Mapping
                            ' SingleOrDefault expects at most one stored event per CPF; two rows
                            ' for one CPF, as ListESocial returns when two rows tie on the latest
                            ' dataHora, make it throw, and the outer Catch then returns Nothing
                            ' for the whole call.
                            EveCadastrados = dadosESocial.Where(Function(p) p.Cpf = folha.Cpf).SingleOrDefault
                            Dim modelVerificaExcluido As Boolean? = EveCadastrados.idTipoRetorno = TipoRetorno.REJEITADOS
                            Dim mostraExcluido As Boolean? = EveCadastrados.excluido
                            ' With nullable Booleans, an operand that is Nothing does not count as
                            ' True, so the branch runs only when the stored event is rejected or
                            ' flagged excluded; a CPF whose stored event is neither produces no
                            ' event at all.
                            If modelVerificaExcluido OrElse mostraExcluido Then


                                ' The replacement is again an original event with no receipt, not
                                ' a rectification.
                                Dim model As New S1210Mapping
                                model.indRetif = 1
                                model.nrRecibo = Nothing
                                model.perApur = mesCompetencia
                                model.tpAmb = [Shared].TipoAmbiente
                                model.procEmi = 1
                                model.verProc = [Shared].VersaoAplicativoEsocial
                                model.IDOperacao = OperacaoEvento.INCLUSAO
                                model.Usuario = [Shared].UsuarioBanco
                                model.Maquina = Environment.MachineName
                                model.dataHora = CDate(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                                model.tpInsc = 1
                                model.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                                'info cadastro
                                model.Cpf = folha.Cpf
                                model.nome = folha.nome
                                'info pgto
                                Dim listainfoPgto As New List(Of S1210InfoPgto)
                                For Each pgto In folha.listaInfoPgto
                                    Dim item As New S1210InfoPgto
                                    item.cpf = pgto.cpf
                                    item.dtPgto = pgto.dtPgto
                                    item.tpPgto = pgto.tpPgto
                                    item.perRef = pgto.perRef
                                    item.ideDmDev = pgto.ideDmDev
                                    item.vrLiq = FormatDecimalPlaces(pgto.vrLiq, 2)
                                    listainfoPgto.Add(item)
                                Next
                                model.listaInfoPgto = listainfoPgto

                                'infoIRComplem
                                model.infoIRComplem = folha.infoIRComplem
                                listaGeral.Add(model)
                            End If
                        End If
                    Next
                End If

            End If

            ' Rectification path: every payroll row is paired with every receipt entry, so 40
            ' payroll rows and 3 receipts make 120 calls each to verificaEnvioEventoRetificado and
            ' GetIdesocial.
            If IsNothing(listaNumeroRecibo) = False Then

                For Each folha In dadosFolha

                    For Each esocial In listaNumeroRecibo

                        ' Only a result of 0 lets this receipt produce a rectification; any other
                        ' value skips it.
                        Dim resultado As Integer = New S1210Business().verificaEnvioEventoRetificado(esocial.IdESocial)

                        If resultado = 0 Then

                            Dim modeltpRetificacao As S1210Mapping = GetIdesocial(esocial.IdESocial)

                            If IsNothing(modeltpRetificacao) = False Then
                                ' And evaluates both comparisons; the event is emitted only when
                                ' the stored event has this row's CPF and its perApur equals the
                                ' row's perApur, while the new event itself takes mesCompetencia
                                ' as its period.
                                If modeltpRetificacao.Cpf = folha.Cpf And modeltpRetificacao.perApur = folha.perApur Then

                                    Dim model As New S1210Mapping
                                    model.indRetif = 2
                                    ' indRetif 2 together with the stored receipt number points
                                    ' the new event at the earlier one it rectifies.
                                    model.nrRecibo = modeltpRetificacao.numeroRecibo
                                    model.perApur = mesCompetencia
                                    model.tpAmb = [Shared].TipoAmbiente
                                    model.procEmi = 1
                                    model.verProc = [Shared].VersaoAplicativoEsocial
                                    model.IDOperacao = OperacaoEvento.INCLUSAO
                                    model.Usuario = [Shared].UsuarioBanco
                                    model.Maquina = Environment.MachineName
                                    model.tpInsc = 1
                                    model.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                                    model.dataHora = CDate(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))

                                    'info cadastro
                                    model.Cpf = folha.Cpf
                                    model.nome = folha.nome
                                    'info pgto
                                    Dim listainfoPgto As New List(Of S1210InfoPgto)
                                    For Each pgto In folha.listaInfoPgto
                                        Dim item As New S1210InfoPgto
                                        item.cpf = pgto.cpf
                                        item.dtPgto = pgto.dtPgto
                                        item.tpPgto = pgto.tpPgto
                                        item.perRef = pgto.perRef
                                        item.ideDmDev = pgto.ideDmDev
                                        item.vrLiq = FormatDecimalPlaces(pgto.vrLiq, 2)
                                        listainfoPgto.Add(item)
                                    Next
                                    model.listaInfoPgto = listainfoPgto

                                    'infoIRComplem
                                    model.infoIRComplem = folha.infoIRComplem
                                    listaGeral.Add(model)
                                End If
                            End If

                        End If
                    Next

                Next
            End If

            Return listaGeral

        Catch ex As Exception
            ' Any exception, including one from SingleOrDefault or the inner calls, is shown to
            ' the user and discards the whole result as Nothing, so callers must check for Nothing
            ' before using the list.
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    Public Function UpdateEventoAceito(s1210 As S1210Mapping) As Boolean

        Try

            Using bancoESocial = New Connection().bancoESocial
                Dim sql As String = "UPDATE logXml SET protocolo = @protocolo WHERE id = @idESocial"
                Dim result As Integer = bancoESocial.Execute(sql, s1210)
                ' True only means the UPDATE ran without throwing; it is also returned when no row
                ' has that id, because the affected count is not checked.
                Return True
            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Collects distinct payroll CPFs with trimmed names, first from AFPAI07/AFPAI09 for the
    ''' current company, firm, year and month, then adding CPFs found only in AFPAI07A/AFPAI09A. On
    ''' any error, including a CPF with no matching name row, it shows the message and returns an
    ''' empty list, not Nothing.
    ''' </summary>
    Public Function BuscaRegistrosFolha() As List(Of S1210Mapping)
        Try
            Using banco = New Connection().banco


                Dim listaFolha As New List(Of S1210Mapping)

                Dim parametrosFolha = New With {.codemp = [Shared].Empresa, .codfirma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes}

                ' The LEFT JOIN together with cpf is not null keeps only payroll rows that have a
                ' registration row with a CPF; NaoGerarEsocial = 0 drops rows flagged out of
                ' eSocial.
                Dim sql1 = "SELECT DISTINCT " &
                           "afpai09.CPF AS cpf " &
                           "FROM AFPAI07 " &
                           "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                           "WHERE AFPAI07.codemp = @codemp and AFPAI07.codfirma = @codfirma and AFPAI07.ano = @ano AND AFPAI07.mes = @mes AND AFPAI07.NaoGerarEsocial = 0 and afpai09.cpf is not null"

                ' Positional Dapper arguments: no transaction, buffered so all rows are loaded
                ' into memory, default timeout and command type.
                Dim cpfFolhaSelect = banco.Query(Of S1210Mapping)(sql1, parametrosFolha, Nothing, True, Nothing, Nothing).ToList()

                ' Same filter as sql1 but with name and CHAPA; a CPF with several CHAPAs yields
                ' several rows, ordered by CHAPA descending so FirstOrDefault below takes the name
                ' from the highest CHAPA.
                Dim sql3 = "SELECT DISTINCT " &
                           "afpai09.CPF AS cpf, " &
                           "afpai09.nome, " &
                           "afpai09.CHAPA " &
                           "FROM AFPAI07 " &
                           "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                           "WHERE afpai07.codemp = @codemp and afpai07.codfirma = @codfirma and AFPAI07.ano = @ano AND AFPAI07.mes = @mes AND AFPAI07.NaoGerarEsocial = 0 and afpai09.cpf is not null " &
                           "ORDER BY chapa desc"


                Dim cpfSocial = banco.Query(Of S1210Mapping)(sql3, parametrosFolha, Nothing, True, Nothing, Nothing).ToList()

                For Each folha In cpfFolhaSelect
                    Dim o = New S1210Mapping

                    o.Cpf = folha.Cpf.Trim
                    ' Both sides use the untrimmed CPF from the queries, so they match even with
                    ' padding; if no row matched, FirstOrDefault gives Nothing and .nome throws,
                    ' ending in the empty-list Catch.
                    o.nome = cpfSocial.Where(Function(p) p.Cpf = folha.Cpf).FirstOrDefault.nome.Trim

                    listaFolha.Add(o)

                Next


                ' These queries have no company, firm or period filter, so every CPF in
                ' AFPAI07A/AFPAI09A is considered.
                Dim sqlTRB1 = "SELECT DISTINCT AFPAI09A.cpf FROM AFPAI07A " &
                              "LEFT JOIN AFPAI09A ON AFPAI07A.CODEMP = AFPAI09A.CODEMP and AFPAI09A.CODFIRMA = AFPAI07A.CODFIRMA and AFPAI09A.CHAPA = AFPAI07A.CHAPA"


                Dim cpfFolhaSelectTRB1 = banco.Query(Of S1210Mapping)(sqlTRB1).ToList()

                Dim sqlTRB2 = "SELECT DISTINCT AFPAI09A.cpf, AFPAI09A.Nome as Nome FROM AFPAI07A " &
                              "LEFT JOIN AFPAI09A ON AFPAI07A.CODEMP = AFPAI09A.CODEMP and AFPAI09A.CODFIRMA = AFPAI07A.CODFIRMA and AFPAI09A.CHAPA = AFPAI07A.CHAPA"


                Dim cpfFolhaSelectTRB2 = banco.Query(Of S1210Mapping)(sqlTRB2).ToList()

                For Each folha In cpfFolhaSelectTRB1
                    ' The LEFT JOIN gives a null CPF when no AFPAI09A row matches; such rows are
                    ' skipped.
                    If IsNothing(folha.Cpf) Then Continue For

                    ' Compares trimmed values, so a CPF followed by spaces counts as one already
                    ' in the list and is not added twice.
                    Dim Qtd = listaFolha.Where(Function(p) p.Cpf = folha.Cpf.Trim()).Count

                    If Qtd = 0 Then
                        Dim Novo3 = New S1210Mapping

                        Novo3.Cpf = folha.Cpf.Trim()
                        ' The name lookup compares untrimmed CPFs; sqlTRB2 has no ORDER BY, so a
                        ' CPF with two names takes whichever row the database returns first.
                        Novo3.nome = cpfFolhaSelectTRB2.Where(Function(p) p.Cpf = folha.Cpf).FirstOrDefault.nome.Trim()
                        listaFolha.Add(Novo3)
                    End If

                Next

                Return listaFolha
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return New List(Of S1210Mapping)
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored S1210 event of each CPF for the current month and environment, returning an
    ''' empty list on error with falhaListESocial set so the two cases can be told apart.
    ''' </summary>
    Public Function ListESocial() As List(Of S1210Mapping)

        Try
            Using bancoESocial = New Connection().bancoESocial
                Dim mesCompetencia As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0"c)
                ' The subquery finds the latest dataHora per CPF and period in this environment,
                ' and the join keeps the rows carrying it. The excluido = 0 filter applies after
                ' that choice, so a CPF whose latest row is excluded is left out entirely instead
                ' of falling back to an older row, and two rows sharing the latest dataHora both
                ' come back.
                Dim sqlESocial As String = "SELECT S1210.*" &
                                           " FROM S1210" &
                                           " INNER JOIN(" &
                                           " SELECT" &
                                           " S1210.cpf," &
                                           " perApur," &
                                           " MAX ( datahora) AS datahora" &
                                           " FROM" &
                                           " S1210" &
                                           " WHERE tpAmb = @tpAmb" &
                                           " GROUP BY" &
                                           " cpf," &
                                           " perApur ) AS tb1 ON S1210.cpf = tb1.cpf" &
                                           " AND tb1.perApur = S1210.perApur" &
                                           " AND S1210.dataHora = tb1.datahora" &
                                           " where S1210.perApur = @perApur" &
                                           " and S1210.excluido = 0 "


                ' perApur is bound to the same year-month text RETORNA_DADOS writes into new
                ' events, so stored and new events use one period format.
                Return bancoESocial.Query(Of S1210Mapping)(sqlESocial, New With {.tpAmb = [Shared].TipoAmbiente, .perApur = mesCompetencia}, Nothing, True, Nothing, Nothing).ToList()
            End Using


        Catch ex As Exception
            MsgBox(ex.ToString)
            ' The flag is the only signal of failure, since the empty list returned alongside it
            ' looks the same as a month with nothing stored.
            falhaListESocial = True
            Return New List(Of S1210Mapping)
        End Try

    End Function

End Class
