Imports System.Data.SqlClient
Imports BraleLio.File
Imports Dapper

Partial Public Class S1202Business

    ''' <summary>
    ''' Builds one S1202Mapping per CPF. It nests statement, then establishment, then remuneration,
    ''' then items. All queries run once up front and all matching is done in memory by nested
    ''' loops, so time grows with the product of the result sizes. Returns Nothing on any failure.
    ''' </summary>
    Function BuscaCalculoAnualTipoCalculo20() As List(Of S1202Mapping)
#Region "Com Base Afpai07,Movimento e AFPAI16"
#Region "Variáveis"

#End Region
        ' Everything below, the five queries and all the nesting, sits in one Try. A failure at
        ' any depth discards the records already built for earlier CPFs as well.
        Try
            ' The connection is disposed when the Using block ends, on the normal return or when
            ' an exception goes to the Catch.
            Using objConnection = New Connection().banco

                ' lista gets one record per row of resultadoCPF, in query order, and is returned
                ' only after every CPF has been fully nested.
                Dim lista As New List(Of S1202Mapping)

                ' Rows with no matching Movimento, or with another IDTipoCalculo, are dropped by
                ' the WHERE filter on Movimento.IDTipoCalculo, so that LEFT JOIN acts as an inner
                ' join. Only CPFs with calculation type 20 in the year come back.
                Dim buscaCPF As String = "SELECT DISTINCT afpai09.CPF AS cpf FROM AFPAI07 " +
                     "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " +
                     "LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA " +
                     "LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes " +
                     "LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo " +
                     "WHERE AFPAI07.ANO = @Ano AND AFPAI07.TIPOPREV = 2 AND ( Movimento.IDTipoCalculo IN ( 20 ) ) AND AFpai07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 )"
                ' Ano is bound as @Ano here and in the four queries below, so all five result sets
                ' cover the same year. Dapper fills only the cpf column of each S1202Mapping. The
                ' other members stay at their defaults until the loop builds a new record.
                Dim resultadoCPF = objConnection.Query(Of S1202Mapping)(buscaCPF, New With {.Ano = Ano}).ToList

                ' Unlike buscaideEstab, this query does not filter out a null CategoriaEsocial, so
                ' codCateg can be null.
                Dim buscaDmDev As String = "SELECT DISTINCT AFPAI09.cpf, AFPAI16.CHAPA, Movimento.ID AS ideDmDev, AFPAI07.CategoriaEsocial AS codCateg FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " +
                    "LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND " +
                    "AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE " +
                    "AFPAI07.ANO = @Ano AND AFPAI07.TIPOPREV = 2 AND ( Movimento.IDTipoCalculo IN (20)) AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 )"
                ' Each row is a distinct mix of CPF, CHAPA, statement ID and category, so one
                ' statement can come back on several rows, for example once per CHAPA. The check
                ' in the statement loop keeps only one of them.
                Dim resultadoDmDev = objConnection.Query(Of S1202DmDev)(buscaDmDev, New With {.Ano = Ano}).ToList

                ' tpInsc is 1 only when CGC has 14 characters and NULL otherwise. Rows with a null
                ' CategoriaEsocial are excluded, so a statement without one gets no establishment.
                Dim buscaideEstab As String = "SELECT DISTINCT AFPAI09.cpf AS cpf, Movimento.id AS ideDmDev, AFPAI09.ID AS IDTrabalhador, " +
                    "AFPAI07.CategoriaEsocial, CASE WHEN LEN(AFPAI02.CGC) = 14 THEN 1 ELSE NULL " +
                    "END AS tpInsc, AFPAI02.CGC AS nrInsc, afpai02.codfirma AS codLotacao FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN " +
                    "AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CodFirma = AFPAI02.CodFirma AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA " +
                    "AND Movimento.Ano = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES LEFT JOIN AFPAI12 ON AFPAI07.CODEMP = AFPAI12.CODEMP AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA AND AFPAI07.ANO = AFPAI12.ANO AND AFPAI07.MES = AFPAI12.MES AND AFPAI07.CHAPA = AFPAI12.CHAPA LEFT JOIN AFPAI16 " +
                    "ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA " +
                    "AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.TIPOPREV = 2 " +
                    "AND( Movimento.IDTipoCalculo IN (20)) AND AFPAI07.NaoGerarEsocial = 0 AND " +
                    "AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) AND AFPAI07.CategoriaEsocial IS NOT NULL"
                ' Movimento is joined here by company, firm, year and month only, without MOVTO,
                ' so each type 20 movement of that month pairs with the employee row. AFPAI12,
                ' AFPAI16 and AFPAI20 are joined but none of their columns are selected, so any
                ' extra rows they produce are collapsed by DISTINCT.
                Dim resultadoideEstab = objConnection.Query(Of S1202InfoPerApurIdeEstab)(buscaideEstab, New With {.Ano = Ano}).ToList

                ' The value of CodigoEstabelecimento is written into the SQL text itself, so
                ' matricula is CHAPA, a dash and that value: CHAPA 123 with value 5 gives "123-5".
                ' Here Movimento is an INNER JOIN, and there is no CategoriaEsocial or TIPMOVTO
                ' filter. Rows with ATIVID = 1 are left out.
                Dim buscaRemunPerApur As String = "SELECT DISTINCT  AFPAI09.ID as IDTrabalhador, AFPAI09.CPF, Movimento.ID AS ideDmDev, " &
                            "cast(AFPAI09.CHAPA as nvarchar(255)) + '-" & CodigoEstabelecimento & "' AS matricula " &
                            "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA INNER JOIN Movimento ON Movimento.CODEMP = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND " &
                            "Movimento.ANO = AFPAI07.ANO AND Movimento.MES = AFPAI07.MES LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA AND " &
                            "Movimento.Movto = AFPAI16.MOVTO WHERE ( AFPAI07.ANO = @Ano ) AND AFPAI07.NaoGerarEsocial = 0 AND ( Movimento.IDTipoCalculo IN ( 20 ) ) AND AFPAI07.TIPOPREV = 2 and afpai07.ATIVID <> 1"
                ' Rows carry IDTrabalhador, cpf, ideDmDev and matricula. The loops attach them by
                ' CPF and statement, and then use their IDTrabalhador to pick items.
                Dim resultadoRemunPerApur = objConnection.Query(Of S1200RemunPerApur)(buscaRemunPerApur, New With {.Ano = Ano}).ToList

                ' Only rows with VALVENDES > 0 are read, so items with zero or negative values
                ' never reach the output. qtdRubr and fatorRubr both come from HVENDES, and
                ' indApurIR is always 0. Unlike buscaCPF, this query has no NaoGerarEsocial
                ' filter. Rows reach the output only through CPFs and statements matched in the
                ' loops.
                Dim buscaItensRemun As String = "SELECT AFPAI09.ID as IDTrabalhador, AFPAI09.CPF, AFPAI16.CHAPA, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI16.HVENDES AS qtdRubr, " +
                    "AFPAI16.HVENDES AS fatorRubr, AFPAI16.VALVENDES AS vrRubr, 0  AS indApurIR, afpai07.CATEGORIA as categoria, ItemESocial.CodIncFGTS, ItemESocial.NatRubr AS natRubr FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND " +
                    "AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN " +
                    "ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND " +
                    "Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ANO = @Ano AND " +
                    "AFPAI07.TIPOPREV = 2 AND (Movimento.IDTipoCalculo IN (20))  and AFPAI16.VALVENDES > 0 ORDER BY AFPAI07.CHAPA,ItemESocial.CodRubr"
                ' The ORDER BY on CHAPA then CodRubr sets the order in which items are appended to
                ' each listaInfoIten.
                Dim resultadoItensRemum = objConnection.Query(Of S1202InfoPerApurItensRemun)(buscaItensRemun, New With {.Ano = Ano}).ToList

                ' The loop variable is declared ahead of the For Each, so its scope is the whole
                ' Using block rather than only the loop.
                Dim loop1_s1200CPF As S1202Mapping

                ' Each pass scans the full statement, establishment, remuneration and item lists
                ' again. All filtering for a CPF happens here in memory against the lists loaded
                ' above.
                For Each loop1_s1200CPF In resultadoCPF

                    ' A fresh S1202Mapping is built rather than reusing the query row, so only the
                    ' members set below and listaDmDev are filled.
                    Dim adicionaCPF As New S1202Mapping

                    adicionaCPF.cpf = loop1_s1200CPF.cpf
                    ' The name is looked up once per CPF. If BuscaNomeFolha gave back Nothing, the
                    ' Trim call would throw, and the Catch would end the method with Nothing.
                    adicionaCPF.nome = BuscaNomeFolha(loop1_s1200CPF.cpf).Trim
                    ' indApuracao 2 with perApur set to Ano marks the record as yearly, matching
                    ' the year filter on every query.
                    adicionaCPF.indApuracao = 2
                    adicionaCPF.perApur = Ano

                    ' Statements are appended in the order of resultadoDmDev, which buscaDmDev
                    ' leaves unsorted.
                    Dim listaDmDev As New List(Of S1202DmDev)

                    ' Every CPF walks the whole of resultadoDmDev. Rows of other CPFs are rejected
                    ' by the test below.
                    For Each loop2_DmDev In resultadoDmDev
                        ' listaDmDev is new for each CPF, so only the first row of each statement
                        ' of that CPF is kept.
                        Dim verificaCPFDmDev = (From x In listaDmDev Where x.cpf = loop2_DmDev.cpf And x.ideDmDev = loop2_DmDev.ideDmDev).ToList.Count

                        ' The duplicate check compares ideDmDev only, so a statement returned with
                        ' two categories keeps the row that comes first, and its codCateg comes
                        ' from that row. For example, rows (A, 7, category 101) and then (A, 7,
                        ' null) keep 101.
                        If loop2_DmDev.cpf = loop1_s1200CPF.cpf And verificaCPFDmDev = 0 Then

                            ' Only cpf, ideDmDev and codCateg are copied. The CHAPA column read by
                            ' buscaDmDev is not carried into the new statement.
                            Dim adicionaDmDev As New S1202DmDev

                            ' The CPF is taken from the outer row. It equals loop2_DmDev.cpf,
                            ' which the test above has just compared.
                            adicionaDmDev.cpf = loop1_s1200CPF.cpf
                            adicionaDmDev.ideDmDev = loop2_DmDev.ideDmDev
                            adicionaDmDev.codCateg = loop2_DmDev.codCateg

                            ' This list starts empty for each statement, so the establishment
                            ' check below can accept one row again for the next statement of the
                            ' same CPF.
                            Dim listaInfoPerApur As New List(Of S1202InfoPerApurIdeEstab)

                            For Each loop2_ideEstab In resultadoideEstab
                                ' Same rule as for statements: each statement gets at most one
                                ' establishment for this CPF, the first matching row in query
                                ' order.
                                Dim verificaCPFInfoPerApur = (From x In listaInfoPerApur Where x.cpf = loop2_ideEstab.cpf).ToList.Count

                                ' Matching is by CPF and statement ID. tpInsc and nrInsc come from
                                ' the first such row in the order resultadoideEstab was read.
                                If loop2_ideEstab.cpf = loop1_s1200CPF.cpf And loop2_DmDev.ideDmDev = loop2_ideEstab.ideDmDev And verificaCPFInfoPerApur = 0 Then

                                    Dim adicionaInfoPerApur As New S1202InfoPerApurIdeEstab

                                    adicionaInfoPerApur.cpf = loop1_s1200CPF.cpf
                                    adicionaInfoPerApur.ideDmDev = loop2_DmDev.ideDmDev
                                    adicionaInfoPerApur.tpInsc = loop2_ideEstab.tpInsc
                                    ' Only tpInsc and nrInsc are copied. codLotacao and
                                    ' CategoriaEsocial from the query row stay at their defaults
                                    ' in the output.
                                    adicionaInfoPerApur.nrInsc = loop2_ideEstab.nrInsc

                                    Dim listaInfoPerApurRemPerApur As New List(Of S1202InfoPerApurRenumPerApur)

                                    ' Remuneration rows are searched only inside a matched
                                    ' establishment. A statement with no establishment row
                                    ' therefore ends up with an empty listaInfoPerApur and none of
                                    ' its remuneration or items.
                                    For Each loop3_S1200 In resultadoRemunPerApur

                                        ' Every remuneration row matching the CPF and statement is
                                        ' added, with no duplicate check here. Any duplicates are
                                        ' removed only by the DISTINCT in buscaRemunPerApur.
                                        If loop3_S1200.cpf = loop1_s1200CPF.cpf And loop3_S1200.ideDmDev = loop2_DmDev.ideDmDev Then
                                            Dim adicionaInfoPerApurRemPerApur As New S1202InfoPerApurRenumPerApur

                                            ' The IDTrabalhador kept here is what the item loop
                                            ' matches on, so it decides which items are nested
                                            ' under this remuneration.
                                            adicionaInfoPerApurRemPerApur.IDTrabalhador = loop3_S1200.IDTrabalhador
                                            adicionaInfoPerApurRemPerApur.ideDmDev = loop3_S1200.ideDmDev
                                            adicionaInfoPerApurRemPerApur.matricula = loop3_S1200.matricula

                                            ' listaInfoIten is new for each remuneration row. The
                                            ' duplicate checks in the Case Is > 1 branch therefore
                                            ' only see items already added under this same row.
                                            Dim listaInfoIten As New List(Of S1202InfoPerApurItensRemun)

                                            ' The whole item list is scanned for each remuneration
                                            ' row, so this work repeats for every CPF, statement
                                            ' and remuneration that reaches this point.
                                            For Each loop4_S1200 In resultadoItensRemum

                                                ' Items are matched by AFPAI09.ID and statement, not
                                                ' by CPF. A CPF with several IDs only gets the items
                                                ' of the ID on each remuneration row.
                                                If loop4_S1200.IDTrabalhador = loop3_S1200.IDTrabalhador And loop4_S1200.ideDmDev = loop3_S1200.ideDmDev Then

                                                    ' The count runs over every item row of the year,
                                                    ' not only this statement. A worker with the same
                                                    ' CodRubr and ideTabRubr in two statements counts 2
                                                    ' and goes to Case Is > 1, even if this statement
                                                    ' holds that item only once.
                                                    Dim verificaItensRemum = ((From x In resultadoItensRemum Where x.IDTrabalhador = loop4_S1200.IDTrabalhador And x.codRubr = loop4_S1200.codRubr And x.ideTabRubr = loop4_S1200.ideTabRubr)).ToList.Count

                                                    ' The count includes the current row itself, so it
                                                    ' is at least 1 and there is no Case 0. A count of 1
                                                    ' means this rubric and table code appear only once
                                                    ' for the worker in the whole year.
                                                    Select Case verificaItensRemum
                                                        ' Here the outcome depends only on categoria and
                                                        ' CodIncFGTS. The row's own values are copied as
                                                        ' read.
                                                        Case 1
                                                            ' Workers in categories 20, 12, 19 and 2 keep a
                                                            ' single-row item only when CodIncFGTS is exactly
                                                            ' the string "00". A value such as "0" or " 00"
                                                            ' drops the item.
                                                            If loop4_S1200.categoria = 20 Or loop4_S1200.categoria = 12 Or loop4_S1200.categoria = 19 Or loop4_S1200.categoria = 2 Then
                                                                If loop4_S1200.CodIncFGTS = "00" Then
                                                                    Dim adicionaItensRemum As New S1202InfoPerApurItensRemun
                                                                    adicionaItensRemum.IDTrabalhador = loop4_S1200.IDTrabalhador
                                                                    adicionaItensRemum.ideDmDev = loop4_S1200.ideDmDev
                                                                    adicionaItensRemum.codRubr = loop4_S1200.codRubr
                                                                    adicionaItensRemum.ideTabRubr = loop4_S1200.ideTabRubr
                                                                    ' qtdRubr and fatorRubr both hold the same HVENDES
                                                                    ' value, so FormatDecimalPlaces gets the same input
                                                                    ' for both.
                                                                    adicionaItensRemum.qtdRubr = FormatDecimalPlaces(loop4_S1200.qtdRubr, 2)
                                                                    adicionaItensRemum.fatorRubr = FormatDecimalPlaces(loop4_S1200.fatorRubr, 2)
                                                                    adicionaItensRemum.vrRubr = FormatDecimalPlaces(loop4_S1200.vrRubr, 2)
                                                                    adicionaItensRemum.indApurIR = loop4_S1200.indApurIR
                                                                    ' Items whose natRubr is "9253" get a descFolha
                                                                    ' block with tpDesc 1 and empty instFinanc, nrDoc
                                                                    ' and observacao. Any other natRubr leaves descFolha
                                                                    ' unset.
                                                                    If loop4_S1200.natRubr = "9253" Then
                                                                        adicionaItensRemum.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                        adicionaItensRemum.descFolha.tpDesc = 1
                                                                        adicionaItensRemum.descFolha.instFinanc = ""
                                                                        adicionaItensRemum.descFolha.nrDoc = ""
                                                                        adicionaItensRemum.descFolha.observacao = ""
                                                                    End If
                                                                    listaInfoIten.Add(adicionaItensRemum)
                                                                End If
                                                            Else
                                                                ' This branch is reached only for categories other
                                                                ' than 20, 12, 19 and 2. Any single value differs
                                                                ' from at least one of those four, so this test is
                                                                ' true for every row that gets here and the item is
                                                                ' added.
                                                                If loop4_S1200.categoria <> 20 Or loop4_S1200.categoria <> 12 Or loop4_S1200.categoria <> 19 Or loop4_S1200.categoria <> 2 Then
                                                                    ' This builds the same record as the branch above,
                                                                    ' but makes no CodIncFGTS test.
                                                                    Dim adicionaItensRemum As New S1202InfoPerApurItensRemun
                                                                    adicionaItensRemum.IDTrabalhador = loop4_S1200.IDTrabalhador
                                                                    adicionaItensRemum.ideDmDev = loop4_S1200.ideDmDev
                                                                    adicionaItensRemum.codRubr = loop4_S1200.codRubr
                                                                    adicionaItensRemum.ideTabRubr = loop4_S1200.ideTabRubr
                                                                    adicionaItensRemum.qtdRubr = FormatDecimalPlaces(loop4_S1200.qtdRubr, 2)
                                                                    adicionaItensRemum.fatorRubr = FormatDecimalPlaces(loop4_S1200.fatorRubr, 2)
                                                                    adicionaItensRemum.vrRubr = FormatDecimalPlaces(loop4_S1200.vrRubr, 2)
                                                                    adicionaItensRemum.indApurIR = loop4_S1200.indApurIR
                                                                    If loop4_S1200.natRubr = "9253" Then
                                                                        adicionaItensRemum.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                        adicionaItensRemum.descFolha.tpDesc = 1
                                                                        adicionaItensRemum.descFolha.instFinanc = ""
                                                                        adicionaItensRemum.descFolha.nrDoc = ""
                                                                        adicionaItensRemum.descFolha.observacao = ""
                                                                    End If
                                                                    listaInfoIten.Add(adicionaItensRemum)
                                                                End If
                                                            End If
                                                        ' A count above 1 can come from other statements of
                                                        ' the year. The rows gathered next are limited to
                                                        ' this statement again.
                                                        Case Is > 1
                                                            ' varitens is narrowed to the worker, this statement
                                                            ' and codRubr, but not ideTabRubr. Rows of the same
                                                            ' rubric with different table codes are therefore
                                                            ' handled together.
                                                            Dim varitens = (From x In resultadoItensRemum Where x.IDTrabalhador = loop4_S1200.IDTrabalhador And x.ideDmDev = loop4_S1200.ideDmDev And x.codRubr = loop4_S1200.codRubr).ToList
                                                            ' If one worker's rows for this item carry more than
                                                            ' one category, SingleOrDefault throws. The Catch
                                                            ' below then ends the whole method with Nothing.
                                                            Dim categoria As Integer = (From x In varitens Select cat = x.categoria).Distinct.SingleOrDefault
                                                            ' This branch makes no CodIncFGTS test, so for these
                                                            ' four categories a repeated rubric is added
                                                            ' whatever its CodIncFGTS is.
                                                            If categoria = 20 Or categoria = 12 Or categoria = 19 Or categoria = 2 Then
                                                                ' Both conditions compare IDTrabalhador, which
                                                                ' varitens already fixes, so this takes the first
                                                                ' row of varitens. With rows of 100 and 50 for the
                                                                ' same codRubr in this statement, only the first in
                                                                ' query order is emitted, and the values are not
                                                                ' summed.
                                                                Dim varItensCat = (From x In varitens Where x.IDTrabalhador = loop4_S1200.IDTrabalhador And x.IDTrabalhador = loop4_S1200.IDTrabalhador).FirstOrDefault
                                                                ' This counts what listaInfoIten already holds for
                                                                ' the worker and codRubr, so later rows of the same
                                                                ' rubric in this statement add nothing. Three such
                                                                ' rows produce one item.
                                                                Dim verificaListaItens = (From x In listaInfoIten Where x.IDTrabalhador = loop4_S1200.IDTrabalhador And x.codRubr = loop4_S1200.codRubr).ToList.Count

                                                                If verificaListaItens = 0 Then
                                                                    Dim adicionaItensRemum As New S1202InfoPerApurItensRemun
                                                                    ' Values come from varItensCat, not from
                                                                    ' loop4_S1200, so every row of the rubric would
                                                                    ' build the same record. Only the first pass adds
                                                                    ' it.
                                                                    adicionaItensRemum.IDTrabalhador = varItensCat.IDTrabalhador
                                                                    adicionaItensRemum.ideDmDev = varItensCat.ideDmDev
                                                                    adicionaItensRemum.codRubr = varItensCat.codRubr
                                                                    adicionaItensRemum.ideTabRubr = varItensCat.ideTabRubr
                                                                    adicionaItensRemum.qtdRubr = FormatDecimalPlaces(varItensCat.qtdRubr, 2)
                                                                    adicionaItensRemum.fatorRubr = FormatDecimalPlaces(varItensCat.fatorRubr, 2)
                                                                    adicionaItensRemum.vrRubr = FormatDecimalPlaces(varItensCat.vrRubr, 2)
                                                                    adicionaItensRemum.indApurIR = varItensCat.indApurIR
                                                                    ' The natRubr test reads the current row, while the
                                                                    ' other values come from varItensCat. descFolha is
                                                                    ' set only if the first row to reach this point for
                                                                    ' the rubric has natRubr 9253.
                                                                    If loop4_S1200.natRubr = "9253" Then
                                                                        adicionaItensRemum.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                        adicionaItensRemum.descFolha.tpDesc = 1
                                                                        adicionaItensRemum.descFolha.instFinanc = ""
                                                                        adicionaItensRemum.descFolha.nrDoc = ""
                                                                        adicionaItensRemum.descFolha.observacao = ""
                                                                    End If
                                                                    listaInfoIten.Add(adicionaItensRemum)
                                                                End If
                                                            Else
                                                                ' categoria is the single category shared by
                                                                ' varitens, so filtering on it keeps every row of
                                                                ' varitens, and this too picks the first row in
                                                                ' query order.
                                                                Dim varItensSemCat = (From x In varitens Where x.IDTrabalhador = loop4_S1200.IDTrabalhador And x.categoria = categoria).FirstOrDefault
                                                                ' As in the branch above, only the first row of the
                                                                ' rubric for this worker is added to listaInfoIten.
                                                                Dim verificaListaItens_SemCat = (From x In listaInfoIten Where x.IDTrabalhador = loop4_S1200.IDTrabalhador And x.codRubr = loop4_S1200.codRubr).ToList.Count

                                                                If verificaListaItens_SemCat = 0 Then
                                                                    Dim adicionaItensRemum As New S1202InfoPerApurItensRemun
                                                                    adicionaItensRemum.IDTrabalhador = varItensSemCat.IDTrabalhador
                                                                    adicionaItensRemum.ideDmDev = varItensSemCat.ideDmDev
                                                                    adicionaItensRemum.codRubr = varItensSemCat.codRubr
                                                                    adicionaItensRemum.ideTabRubr = varItensSemCat.ideTabRubr
                                                                    adicionaItensRemum.qtdRubr = FormatDecimalPlaces(varItensSemCat.qtdRubr, 2)
                                                                    adicionaItensRemum.fatorRubr = FormatDecimalPlaces(varItensSemCat.fatorRubr, 2)
                                                                    adicionaItensRemum.vrRubr = FormatDecimalPlaces(varItensSemCat.vrRubr, 2)
                                                                    adicionaItensRemum.indApurIR = varItensSemCat.indApurIR
                                                                    If loop4_S1200.natRubr = "9253" Then
                                                                        adicionaItensRemum.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                        adicionaItensRemum.descFolha.tpDesc = 1
                                                                        adicionaItensRemum.descFolha.instFinanc = ""
                                                                        adicionaItensRemum.descFolha.nrDoc = ""
                                                                        adicionaItensRemum.descFolha.observacao = ""
                                                                    End If
                                                                    listaInfoIten.Add(adicionaItensRemum)
                                                                End If
                                                            End If
                                                    End Select


                                                End If
                                            Next
                                            ' The item list is attached even when empty. A
                                            ' remuneration entry can thus appear with no items,
                                            ' for example when the CodIncFGTS test drops every
                                            ' item.
                                            adicionaInfoPerApurRemPerApur.listaInfoPerApurItensRemun = listaInfoIten
                                            listaInfoPerApurRemPerApur.Add(adicionaInfoPerApurRemPerApur)
                                        End If
                                    Next
                                    ' An establishment is kept even when no remuneration row
                                    ' matched; its listaInfoPerApurRemunPerApur is then empty.
                                    adicionaInfoPerApur.listaInfoPerApurRemunPerApur = listaInfoPerApurRemPerApur
                                    listaInfoPerApur.Add(adicionaInfoPerApur)
                                End If
                            Next
                            ' The statement is added whether or not an establishment matched. With
                            ' none, its listaInfoPerApur is an empty list.
                            adicionaDmDev.listaInfoPerApur = listaInfoPerApur
                            listaDmDev.Add(adicionaDmDev)
                        End If
                        ' This runs on every pass, so it always holds the same list. If
                        ' resultadoDmDev is empty, listaDmDev is never set here.
                        adicionaCPF.listaDmDev = listaDmDev
                    Next
                    ' Every CPF from buscaCPF produces a record, even one whose statements were
                    ' all filtered out, since nothing checks listaDmDev before adding.
                    lista.Add(adicionaCPF)
                Next

                ' Returning inside Using still disposes the connection before the caller receives
                ' lista.
                Return lista

            End Using
        Catch ex As Exception
            ' Any failure in a query or in the loops shows the full exception text and returns
            ' Nothing, never a partial list. Callers must check for Nothing.
            MsgBox(ex.ToString) : Return Nothing
        End Try
#End Region

    End Function

End Class
