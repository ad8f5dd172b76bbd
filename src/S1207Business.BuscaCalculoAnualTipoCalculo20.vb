' Builds one S1207Mapping per CPF for the year in [Shared].Ano from four Dapper queries over the
' payroll tables, each limited to Movimento rows whose IDTipoCalculo is 20, 21 or 22. The first
' query yields the CPFs; the other three return flat rows of statements, establishments and item
' lines, all loaded into memory before any nesting starts. Nested loops then group these rows:
' each CPF gets its statements (dmDev), each statement its establishment, and each establishment
' its item list, matched on cpf, ideDmDev and IDTrabalhador. BuscaNome is called once per CPF and
' BuscaMovimento once per statement. Any exception is shown in a message box and makes the result
' Nothing.
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports BraleLio.S1207
Imports Dapper

Partial Public Class S1207Business

    ''' <summary>
    ''' Returns mappings in the order of listaCpf, which the first query sorts by cpf. A CPF with no
    ''' statement rows still yields a mapping, with an empty listaDmDev. When any query or lookup
    ''' throws, the result is Nothing rather than an empty list.
    ''' </summary>
    Public Function BuscaCalculoAnualTipoCalculo20() As List(Of S1207Mapping)

        Try
            ' The Using block disposes the connection on every exit: the normal Return inside it,
            ' and a jump to Catch.
            Using conx = (New Connection).banco

                ' Collects one mapping per CPF and is the value returned at the end of the Using
                ' block.
                Dim lista As List(Of S1207Mapping) = New List(Of S1207Mapping)

                Dim V_ANO_MES As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")

                ' The distinct CPFs of workers with an AFPAI07 row in the year, a TIPMOVTO in the
                ' listed set and NaoGerarEsocial = 0. The INNER JOIN requires a
                ' TrabalhadorBeneficioPrevidenciario row whose DELETADO is NULL. A PensaoJudicial
                ' of NULL passes, and only 'S' excludes a worker. Movimento is a LEFT JOIN, but
                ' the IDTipoCalculo test in WHERE drops rows without a matching Movimento, because
                ' NULL IN (20,21,22) is not true.
                Dim SQL = "SELECT DISTINCT afpai09.CPF AS cpf" &
                            " FROM AFPAI07" &
                            " LEFT JOIN AFPAI09" &
                            " ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA" &
                            " LEFT JOIN AFPAI12" &
                            " ON AFPAI07.CODEMP = AFPAI12.CODEMP AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA AND AFPAI07.ANO = AFPAI12.ANO AND AFPAI07.MES = AFPAI12.MES AND AFPAI07.CHAPA = AFPAI12.CHAPA" &
                            " LEFT JOIN AFPAI16" &
                            " ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA" &
                            " LEFT JOIN AFPAI20" &
                            " ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA" &
                            " LEFT JOIN ItemESocial" &
                            " ON AFPAI07.CODEMP = ItemESocial.CODEMP AND AFPAI07.CODFIRMA = ItemESocial.CODFIRMA AND AFPAI07.ANO = ItemESocial.ANO AND AFPAI07.MES = ItemESocial.MES" &
                            " LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo" &
                            " INNER JOIN TrabalhadorBeneficioPrevidenciario" &
                            " ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND TrabalhadorBeneficioPrevidenciario.CODFIRMA = AFPAI07.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA" &
                            " WHERE AFPAI07.ano = @Ano" &
                            " AND AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24)" &
                            " AND afpai07.NaoGerarEsocial = 0 " &
                            " AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL" &
                            " AND ( AFPAI09.PensaoJudicial IS NULL OR AFPAI09.PensaoJudicial <> 'S' )" &
                            " AND Movimento.IDTipoCalculo IN (20,21,22)" &
                            " ORDER BY AFPAI09.cpf"

                ' The query selects only the cpf column. The anonymous object binds [Shared].Ano
                ' to @Ano, and ToList runs the query at once.
                Dim listaCpf As List(Of S1207Mapping) = conx.Query(Of S1207Mapping)(SQL, New With {.Ano = [Shared].Ano}).ToList

                '/// Copia a lista grande de eventos para as listas pequenas
                Dim ListaDetalheDmDev As String = "SELECT DISTINCT AFPAI09.cpf, AFPAI09.ID AS IDTrabalhador, AFPAI16.CHAPA, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI16.HVENDES AS qtdRubr, AFPAI16.HVENDES AS fatorRubr, AFPAI16.VALVENDES AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS, AFPAI03.INCFGTS" &
                                                 " FROM AFPAI07" &
                                                 " LEFT JOIN AFPAI09" &
                                                 " ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA" &
                                                 " LEFT JOIN AFPAI16" &
                                                 " ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA" &
                                                 " LEFT JOIN ItemESocial" &
                                                 " ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes" &
                                                 " LEFT JOIN Movimento" &
                                                 " ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo" &
                                                 " LEFT JOIN TrabalhadorBeneficioPrevidenciario" &
                                                 " ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA" &
                                                 " LEFT JOIN AFPAI03 ON ItemESocial.CODEMP = AFPAI03.CODEMP AND ItemESocial.CODFIRMA = AFPAI03.CODFIRMA AND afpai03.ANO = ItemESocial.ano AND ItemESocial.mes = AFPAI03.mes AND AFPAI03.CODVENDES = ItemESocial.CODVENDES" &
                                                 " WHERE AFPAI07.ANO = @Ano AND( Movimento.IDTipoCalculo IN (20, 21, 22))" &
                                                 " AND AFPAI07.NaoGerarEsocial = 0" &
                                                 " AND AFPAI07.TIPMOVTO IN (6, 7, 9, 17, 18, 19, 21, 23, 24)"

                ' This query yields one row per AFPAI16 line, because ItemESocial is joined on
                ' CODVENDES and Movimento on MOVTO and IDTipoCalculo. The loop below keeps only
                ' the first row per cpf and ideDmDev. The query does not test DELETADO or
                ' PensaoJudicial, so it can return CPFs that the first query left out. Those rows
                ' are never visited, because the outer loop runs only over listaCpf.
                Dim ListaDetalheDmDev_Aux As List(Of S1207DmDev) = conx.Query(Of S1207DmDev)(ListaDetalheDmDev, New With {.Ano = [Shared].Ano}).ToList

                Dim ListaDetalheDmDevCompleta As List(Of S1207DmDev) = New List(Of S1207DmDev)

                ' AddRange copies references, so this list and ListaDetalheDmDev_Aux hold the same
                ' row objects. Only this list is read below.
                ListaDetalheDmDevCompleta.AddRange(ListaDetalheDmDev_Aux)


                '/// Copia a lista grande de eventos para as listas pequenas
                Dim SQLInfoPerApur_IdeEstab As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.cpf AS cpf, AFPAI09.CHAPA, Movimento.ID AS ideDmDev, 1 AS tpInsc, AFPAI02.CGC AS nrInsc, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio" &
                                                      " FROM AFPAI07" &
                                                      " LEFT JOIN AFPAI09" &
                                                      " ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA" &
                                                      " LEFT JOIN AFPAI16" &
                                                      " ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA" &
                                                      " LEFT JOIN ItemESocial" &
                                                      " ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes AND ItemESocial.Mes = 12 AND AFPAI16.CODVENDES = ItemESocial.CodVendes AND ItemESocial.IDTipoCalculo =21" &
                                                      " LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES" &
                                                      " LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES" &
                                                      " LEFT JOIN TrabalhadorBeneficioPrevidenciario" &
                                                      " ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA" &
                                                      " WHERE AFPAI07.ANO = @Ano AND ( Movimento.IDTipoCalculo IN ( 20, 21, 22))" &
                                                      " AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL" &
                                                      " AND TrabalhadorBeneficioPrevidenciario.NumeroBeneficio IS NOT NULL" &
                                                      " AND AFPAI07.NaoGerarEsocial = 0" &
                                                      " AND AFPAI07.TIPMOVTO IN (6, 7, 9, 17, 18, 19, 21, 23, 24)" &
                                                      " ORDER BY AFPAI09.ID"

                ' tpInsc is the literal 1 and nrInsc is AFPAI02.CGC for the same company, firm,
                ' year and month. This query also requires a non-deleted benefit with a
                ' NumeroBeneficio. Movimento is joined without MOVTO, so every type 20–22
                ' Movimento of that month pairs with the worker. ORDER BY AFPAI09.ID orders rows
                ' only across workers. Among rows of one worker, the query does not fix which
                ' nrInsc comes first, and the first one is the establishment the loop keeps.
                Dim ListaInfoPerApur_IdeEstab_Aux As List(Of S1207InfoPerApur_IdeEstab) = conx.Query(Of S1207InfoPerApur_IdeEstab)(SQLInfoPerApur_IdeEstab, New With {.Ano = [Shared].Ano}).ToList

                '/// Copia a lista grande de eventos para as listas pequenas
                Dim SQLInfoPerApur_ItensRemun As String = "SELECT DISTINCT AFPAI09.cpf, AFPAI09.ID AS IDTrabalhador, AFPAI16.CHAPA, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI16.HVENDES AS qtdRubr, AFPAI16.HVENDES AS fatorRubr, AFPAI16.VALVENDES AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS" &
                                                      " FROM AFPAI07" &
                                                      " LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA" &
                                                      " LEFT JOIN AFPAI16" &
                                                      " ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA" &
                                                      " LEFT JOIN ItemESocial" &
                                                      " ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND ItemESocial.Mes = AFPAI16.MES AND AFPAI16.CODVENDES = ItemESocial.CodVendes" &
                                                      " LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND ItemESocial.IDTipoCalculo = Movimento.IDTipoCalculo" &
                                                      " LEFT JOIN TrabalhadorBeneficioPrevidenciario" &
                                                      " ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA" &
                                                      " WHERE AFPAI07.ANO = @Ano AND( Movimento.IDTipoCalculo IN (20, 21, 22))" &
                                                      " AND AFPAI07.NaoGerarEsocial = 0" &
                                                      " AND AFPAI07.TIPMOVTO IN (6, 7, 9, 17, 18, 19, 21, 23, 24)"

                ' This query has the same joins as the statement query but lacks AFPAI03.INCFGTS.
                ' DISTINCT runs over all selected columns, so two AFPAI16 lines with the same
                ' code, hours and value collapse into one row. qtdRubr and fatorRubr both come
                ' from HVENDES.
                Dim ListaInfoPerApur_ItensRemun_Aux As List(Of S1207InfoPerApur_ItensRemun) = conx.Query(Of S1207InfoPerApur_ItensRemun)(SQLInfoPerApur_ItensRemun, New With {.Ano = [Shared].Ano}).ToList

                Dim ListaInfoPerApur_ItensRemunCompleta As List(Of S1207InfoPerApur_ItensRemun) = New List(Of S1207InfoPerApur_ItensRemun)

                ' As above, the Completa list shares its row objects with the _Aux list and is the
                ' one scanned by the item loop.
                ListaInfoPerApur_ItensRemunCompleta.AddRange(ListaInfoPerApur_ItensRemun_Aux)

                ' Each CPF scans the full flat lists at every nesting level. The work therefore
                ' grows with the product of CPFs, statement rows, establishment rows and item
                ' rows.
                For Each mapping In listaCpf

                    Dim S1207Mapping As New S1207Mapping

                    S1207Mapping.IDTrabalhador = mapping.IDTrabalhador
                    S1207Mapping.Cpf = mapping.Cpf
                    ' BuscaNome runs once per CPF, for example 500 CPFs mean 500 calls inside this
                    ' open connection block.
                    S1207Mapping.nome = BuscaNome(mapping.Cpf)
                    ' indApuracao is fixed at 2 and perApur holds only the year, matching queries
                    ' that filter on ANO alone with no month.
                    S1207Mapping.indApuracao = 2
                    S1207Mapping.perApur = [Shared].Ano

                    ' This list is created per CPF, so the duplicate count at the statement level
                    ' looks only at this CPF's statements.
                    Dim listaDmDev As New List(Of S1207DmDev)

                    ' The loop visits every statement row of the year. Rows of other CPFs fail the
                    ' cpf test below and are skipped.
                    For Each ItemDmDev In ListaDetalheDmDevCompleta

                        ' Only the first detail row per cpf and ideDmDev becomes a statement, so
                        ' each calculation statement of the beneficiary is emitted once.
                        Dim countDmDev As Integer = listaDmDev.Where(Function(x) If(x.cpf = ItemDmDev.cpf And x.ideDmDev = ItemDmDev.ideDmDev, True, False)).Count
                        ' VB And evaluates both sides, so the count above runs for every row, even
                        ' rows of other CPFs. For example, rows (A,7), (A,7) and (A,8) for CPF A
                        ' give two statements, 7 and 8.
                        If mapping.Cpf = ItemDmDev.cpf And countDmDev = 0 Then

                            '/// Monta um objeto dmDev com seu cpf
                            Dim S1207DmDev As New S1207DmDev

                            S1207DmDev.IDTrabalhador = ItemDmDev.IDTrabalhador
                            S1207DmDev.cpf = ItemDmDev.cpf
                            S1207DmDev.ideDmDev = ItemDmDev.ideDmDev
                            ' dtPgto comes from BuscaMovimento with the Movimento ID stored as
                            ' ideDmDev, so there is one lookup per kept statement.
                            S1207DmDev.dtPgto = BuscaMovimento(S1207DmDev.ideDmDev)
                            S1207DmDev.nrBeneficio = ItemDmDev.nrBeneficio


                            ' The establishments of one statement. Because this list is new per
                            ' statement, the cpf-only count below resets for each statement.
                            Dim ListaInfoPerApur_IdeEstab As New List(Of S1207InfoPerApur_IdeEstab)

                            For Each ItemInfoPerApur_IdeEstab In ListaInfoPerApur_IdeEstab_Aux

                                ' Likewise, only one establishment per cpf is kept inside a
                                ' statement: the first row whose ideDmDev and worker ID match.
                                Dim countInfoPerApur_IdeEstab As Integer = ListaInfoPerApur_IdeEstab.Where(Function(x) If(x.cpf = ItemInfoPerApur_IdeEstab.cpf, True, False)).Count
                                ' An establishment row must agree with the statement row on
                                ' ideDmDev and IDTrabalhador, not only on cpf. A worker's
                                ' establishment rows for other statements of the month are passed
                                ' over here.
                                If ItemInfoPerApur_IdeEstab.cpf = mapping.Cpf And ItemDmDev.ideDmDev = ItemInfoPerApur_IdeEstab.ideDmDev And ItemDmDev.IDTrabalhador = ItemInfoPerApur_IdeEstab.IDTrabalhador And countInfoPerApur_IdeEstab = 0 Then

                                    Dim S1207InfoPerApur_IdeEstab As New S1207InfoPerApur_IdeEstab

                                    S1207InfoPerApur_IdeEstab.IDTrabalhador = ItemInfoPerApur_IdeEstab.IDTrabalhador
                                    S1207InfoPerApur_IdeEstab.cpf = ItemInfoPerApur_IdeEstab.cpf

                                    ' This value is the statement row's ideDmDev, which equals the
                                    ' establishment row's value by the test above.
                                    S1207InfoPerApur_IdeEstab.ideDmDev = ItemDmDev.ideDmDev
                                    S1207InfoPerApur_IdeEstab.tpInsc = ItemInfoPerApur_IdeEstab.tpInsc
                                    S1207InfoPerApur_IdeEstab.nrInsc = ItemInfoPerApur_IdeEstab.nrInsc
                                    ' The item lines are collected per establishment. The
                                    ' duplicate checks in the Case > 1 branches look only inside
                                    ' this list.
                                    Dim ListaInfoPerApur_ItensRemun As New List(Of S1207InfoPerApur_ItensRemun)

                                    ' The establishment was chosen by worker ID, so this test holds
                                    ' and its item list is assigned.
                                    If ItemDmDev.IDTrabalhador = ItemInfoPerApur_IdeEstab.IDTrabalhador And mapping.Cpf = ItemInfoPerApur_IdeEstab.cpf Then

                                        ' Every item row of the year is scanned for each
                                        ' establishment.
                                        For Each ItemInfoPerApur_ItensRemun In ListaInfoPerApur_ItensRemunCompleta

                                            ' Item rows are matched on worker ID and statement,
                                            ' not on cpf.
                                            If ItemInfoPerApur_ItensRemun.IDTrabalhador = ItemDmDev.IDTrabalhador And ItemInfoPerApur_ItensRemun.ideDmDev = ItemDmDev.ideDmDev Then

                                                ' This counts the worker's rows of this item code in
                                                ' this statement only. Zero cannot occur, since the
                                                ' current row already matches.
                                                Dim countInfoPerApur_ItensRemun As Integer = ListaInfoPerApur_ItensRemunCompleta.Where(Function(x) If(x.IDTrabalhador = ItemDmDev.IDTrabalhador And x.ideDmDev = ItemDmDev.ideDmDev And x.codRubr = ItemInfoPerApur_ItensRemun.codRubr, True, False)).Count
                                                ' A count of 1 means the code appears once for this
                                                ' worker and statement. For example, if code X
                                                ' appears once and code Y twice, X takes Case 1 and
                                                ' both Y rows take Case > 1, where the duplicate
                                                ' test keeps only the first Y.
                                                Select Case CInt(countInfoPerApur_ItensRemun)
                                                    Case Is = 1

                                                        ' For categories 20, 12, 19 and 2, a
                                                        ' single-occurrence code is added only when its
                                                        ' CodIncFGTS is "00". Otherwise it is left out.
                                                        If ItemInfoPerApur_ItensRemun.categoria = 20 Or ItemInfoPerApur_ItensRemun.categoria = 12 Or ItemInfoPerApur_ItensRemun.categoria = 19 Or ItemInfoPerApur_ItensRemun.categoria = 2 Then

                                                            If ItemInfoPerApur_ItensRemun.CodIncFGTS = "00" Then

                                                                Dim S1207InfoPerApur_ItensRemun As New S1207InfoPerApur_ItensRemun

                                                                S1207InfoPerApur_ItensRemun.IDTrabalhador = ItemInfoPerApur_ItensRemun.IDTrabalhador
                                                                S1207InfoPerApur_ItensRemun.ideDmDev = ItemInfoPerApur_ItensRemun.ideDmDev
                                                                S1207InfoPerApur_ItensRemun.codRubr = ItemInfoPerApur_ItensRemun.codRubr
                                                                S1207InfoPerApur_ItensRemun.ideTabRubr = ItemInfoPerApur_ItensRemun.ideTabRubr
                                                                ' Each numeric value passes through
                                                                ' FormatDecimalPlaces(2) before it is stored.
                                                                ' qtdRubr and fatorRubr receive the same source
                                                                ' value.
                                                                S1207InfoPerApur_ItensRemun.qtdRubr = ItemInfoPerApur_ItensRemun.qtdRubr.FormatDecimalPlaces(2)
                                                                S1207InfoPerApur_ItensRemun.fatorRubr = ItemInfoPerApur_ItensRemun.fatorRubr.FormatDecimalPlaces(2)
                                                                S1207InfoPerApur_ItensRemun.vrRubr = ItemInfoPerApur_ItensRemun.vrRubr.FormatDecimalPlaces(2)
                                                                ' indApurIR is always 0 here, because every query
                                                                ' selects it as the literal 0.
                                                                S1207InfoPerApur_ItensRemun.indApurIR = ItemInfoPerApur_ItensRemun.indApurIR

                                                                ListaInfoPerApur_ItensRemun.Add(S1207InfoPerApur_ItensRemun)

                                                            End If

                                                        Else

                                                            ' Any categoria differs from at least one of 20, 12,
                                                            ' 19 and 2, so this test passes for every row that
                                                            ' reaches it. In this branch every single-occurrence
                                                            ' code is added, whatever its CodIncFGTS.
                                                            If ItemInfoPerApur_ItensRemun.categoria <> 20 Or ItemInfoPerApur_ItensRemun.categoria <> 12 Or ItemInfoPerApur_ItensRemun.categoria <> 19 Or ItemInfoPerApur_ItensRemun.categoria <> 2 Then

                                                                Dim S1207InfoPerApur_ItensRemun As New S1207InfoPerApur_ItensRemun

                                                                S1207InfoPerApur_ItensRemun.IDTrabalhador = ItemInfoPerApur_ItensRemun.IDTrabalhador
                                                                S1207InfoPerApur_ItensRemun.ideDmDev = ItemInfoPerApur_ItensRemun.ideDmDev
                                                                S1207InfoPerApur_ItensRemun.codRubr = ItemInfoPerApur_ItensRemun.codRubr
                                                                S1207InfoPerApur_ItensRemun.ideTabRubr = ItemInfoPerApur_ItensRemun.ideTabRubr
                                                                S1207InfoPerApur_ItensRemun.qtdRubr = ItemInfoPerApur_ItensRemun.qtdRubr.FormatDecimalPlaces(2)
                                                                S1207InfoPerApur_ItensRemun.fatorRubr = ItemInfoPerApur_ItensRemun.fatorRubr.FormatDecimalPlaces(2)
                                                                S1207InfoPerApur_ItensRemun.vrRubr = ItemInfoPerApur_ItensRemun.vrRubr.FormatDecimalPlaces(2)
                                                                S1207InfoPerApur_ItensRemun.indApurIR = ItemInfoPerApur_ItensRemun.indApurIR

                                                                ListaInfoPerApur_ItensRemun.Add(S1207InfoPerApur_ItensRemun)

                                                            End If
                                                        End If

                                                    ' Reached when the worker's statement holds the same
                                                    ' codRubr on two or more item rows.
                                                    Case Is > 1

                                                        ' ListaCategoria filters the item rows of the whole
                                                        ' year by categoria alone. It is not limited by
                                                        ' worker or statement.
                                                        Dim ListaCategoria As List(Of S1207InfoPerApur_ItensRemun) = ListaInfoPerApur_ItensRemunCompleta.Where(Function(x) x.categoria = ItemInfoPerApur_ItensRemun.categoria).ToList
                                                        ' Every row in ListaCategoria shares one categoria,
                                                        ' so Distinct leaves a single value and
                                                        ' SingleOrDefault returns it. The list always
                                                        ' contains the current row, so it is never empty.
                                                        Dim categoria As Integer = ListaCategoria.Select(Function(x) x.categoria).Distinct.SingleOrDefault
                                                        ' Unlike the single-occurrence case, CodIncFGTS is
                                                        ' not tested here. For these categories, a repeated
                                                        ' code is kept whatever its CodIncFGTS value.
                                                        If categoria = 20 Or categoria = 12 Or categoria = 19 Or categoria = 2 Then


                                                            ' FirstOrDefault takes the first row of ListaCategoria
                                                            ' sharing this codRubr. ListaCategoria spans every
                                                            ' worker of the year.
                                                            Dim S1207InfoPerApur_ItensRemun As S1207InfoPerApur_ItensRemun = ListaCategoria.Where(Function(x) If(ItemInfoPerApur_ItensRemun.codRubr = x.codRubr, True, False)).FirstOrDefault

                                                            ' The count covers codRubr, statement and worker
                                                            ' within this establishment's list. For example, the
                                                            ' second Y row finds the first already added, gets
                                                            ' 1, and is skipped.
                                                            Dim countDuplic_ItensRemun As Integer = ListaInfoPerApur_ItensRemun.Where(Function(x) If(x.codRubr = ItemInfoPerApur_ItensRemun.codRubr And x.ideDmDev = ItemDmDev.ideDmDev And x.IDTrabalhador = ItemDmDev.IDTrabalhador, True, False)).Count

                                                            '/// Não duplica o itensremun
                                                            If countDuplic_ItensRemun = 0 Then
                                                                ' Linha copies the current row, not the row found by
                                                                ' FirstOrDefault. The kept line therefore carries
                                                                ' the first occurrence's quantity and value, not a
                                                                ' sum of the repeats.
                                                                Dim Linha As New S1207InfoPerApur_ItensRemun

                                                                Linha.IDTrabalhador = ItemInfoPerApur_ItensRemun.IDTrabalhador
                                                                Linha.ideDmDev = ItemInfoPerApur_ItensRemun.ideDmDev
                                                                Linha.codRubr = ItemInfoPerApur_ItensRemun.codRubr
                                                                Linha.ideTabRubr = ItemInfoPerApur_ItensRemun.ideTabRubr
                                                                Linha.qtdRubr = ItemInfoPerApur_ItensRemun.qtdRubr.FormatDecimalPlaces(2)
                                                                Linha.fatorRubr = ItemInfoPerApur_ItensRemun.fatorRubr.FormatDecimalPlaces(2)
                                                                Linha.vrRubr = ItemInfoPerApur_ItensRemun.vrRubr.FormatDecimalPlaces(2)
                                                                Linha.indApurIR = ItemInfoPerApur_ItensRemun.indApurIR

                                                                ListaInfoPerApur_ItensRemun.Add(Linha)

                                                            End If
                                                        Else

                                                            ' The same lookup on a shared codRubr applies as in
                                                            ' the branch above. The categoria test repeats the
                                                            ' filter that built ListaCategoria.
                                                            Dim S1207InfoPerApur_ItensRemun As S1207InfoPerApur_ItensRemun = ListaCategoria.Where(Function(x) If(ItemInfoPerApur_ItensRemun.codRubr = x.codRubr And x.categoria = categoria, True, False)).FirstOrDefault

                                                            ' This branch counts on codRubr alone. The list
                                                            ' belongs to one statement of one worker, so in
                                                            ' practice it finds the same duplicates as the test
                                                            ' in the other branch.
                                                            Dim countDuplic_ItensRemun As Integer = ListaInfoPerApur_ItensRemun.Where(Function(x) If(x.codRubr = ItemInfoPerApur_ItensRemun.codRubr, True, False)).Count

                                                            '/// Não duplica o itensremun
                                                            If countDuplic_ItensRemun = 0 Then

                                                                ' As above, Linha copies the current row's fields,
                                                                ' so the first occurrence of the code wins.
                                                                Dim Linha As New S1207InfoPerApur_ItensRemun

                                                                Linha.IDTrabalhador = ItemInfoPerApur_ItensRemun.IDTrabalhador
                                                                Linha.ideDmDev = ItemInfoPerApur_ItensRemun.ideDmDev
                                                                Linha.codRubr = ItemInfoPerApur_ItensRemun.codRubr
                                                                Linha.ideTabRubr = ItemInfoPerApur_ItensRemun.ideTabRubr
                                                                Linha.qtdRubr = ItemInfoPerApur_ItensRemun.qtdRubr.FormatDecimalPlaces(2)
                                                                Linha.fatorRubr = ItemInfoPerApur_ItensRemun.fatorRubr.FormatDecimalPlaces(2)
                                                                Linha.vrRubr = ItemInfoPerApur_ItensRemun.vrRubr.FormatDecimalPlaces(2)
                                                                Linha.indApurIR = ItemInfoPerApur_ItensRemun.indApurIR

                                                                ListaInfoPerApur_ItensRemun.Add(Linha)

                                                            End If
                                                        End If
                                                End Select

                                            End If

                                        Next

                                        ' This assignment happens only inside the If that matches
                                        ' worker ID and cpf, and per the note above that If always
                                        ' holds.
                                        S1207InfoPerApur_IdeEstab.listaInfoPerApur_ItensRemun = ListaInfoPerApur_ItensRemun

                                    End If

                                    ' The establishment is added once per statement, because the
                                    ' cpf count above turns zero into one after this line.
                                    ListaInfoPerApur_IdeEstab.Add(S1207InfoPerApur_IdeEstab)

                                End If

                            Next

                            ' A statement with no matching establishment row still keeps an empty
                            ' establishment list.
                            S1207DmDev.listaInfoPerApur_IdeEstab = ListaInfoPerApur_IdeEstab

                            ' Adding the statement here makes the count at the top of the
                            ' statement loop skip later rows with the same cpf and ideDmDev.
                            listaDmDev.Add(S1207DmDev)

                        End If

                    Next

                    ' listaDmDev can be empty when the statement query returned no rows for this
                    ' CPF.
                    S1207Mapping.listaDmDev = listaDmDev

                    lista.Add(S1207Mapping)

                Next

                ' Returning inside Using still disposes the connection.
                Return lista

            End Using

        Catch ex As Exception
            ' MsgBox blocks until the user dismisses it, so a failure stops the calling thread at
            ' this point.
            MsgBox(ex.ToString)
            ' Callers receive Nothing on any failure and must test for it before iterating the
            ' result.
            Return Nothing
        End Try

    End Function

End Class
