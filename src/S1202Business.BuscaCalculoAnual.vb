Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S1202Business

    ''' <summary>
    ''' Builds the annual payroll events for the month in Shared.Ano and Shared.Mes. It runs five
    ''' queries up front, each limited to calculation type 21 and TIPOPREV 2. It then nests their
    ''' rows in memory in five levels: CPF, payment statement, establishment, remuneration group and
    ''' rubric items. Levels are matched on cpf, ideDmDev, category and worker ID by nested loops,
    ''' so each inner loop scans its whole list again for every outer row.
    ''' </summary>
    Public Function BuscaCalculoAnual() As List(Of S1202Mapping)
        Try
            ' The connection comes from Connection().banco and is disposed when the Using block
            ' ends, including when an exception leaves it. Dapper's Query opens a closed
            ' connection for each call and closes it afterwards.
            Using conn As SqlConnection = New Connection().banco
                ' Holds one S1202Mapping per CPF and is the list returned on success.
                Dim perApurList As New List(Of S1202Mapping)
                ' The anonymous object supplies @Ano and @Mes to every query below. Dapper binds
                ' parameters by property name, so the names Ano and Mes here must match the SQL
                ' placeholders.
                Dim parametros = New With {.Ano = [Shared].Ano, .Mes = [Shared].Mes}

                ' Filtering Movimento.IDTipoCalculo IN (21) in the WHERE clause drops every row
                ' where the LEFT JOIN to Movimento found nothing, because NULL never satisfies IN.
                ' The LEFT JOINs to Movimento in the later queries behave the same way.
                Dim descSQL = "SELECT DISTINCT afpai09.CPF AS cpf FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.TIPOPREV = 2 AND ( Movimento.IDTipoCalculo IN ( 21 ) ) AND AFpai07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 )"

                ' One row per distinct CPF. If the month has no matching calculation, this list is
                ' empty and the method returns an empty list.
                Dim cpfList = conn.Query(Of S1202Mapping)(descSQL, parametros).ToList
                ' This query does not filter on NaoGerarEsocial. Its rows are only used for CPFs
                ' already in cpfList, so that flag still applies.
                Dim strDmDev = "SELECT DISTINCT AFPAI09.cpf, AFPAI16.CHAPA, Movimento.ID AS ideDmDev, AFPAI07.CategoriaEsocial AS codCateg FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.TIPOPREV = 2 AND ( Movimento.IDTipoCalculo IN (21)) AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 )"
                ' DISTINCT covers CPF, CHAPA, statement id and category together. One statement
                ' can therefore appear on several rows, for example once per category, which is
                ' why the loop below removes duplicates by CPF and statement.
                Dim dmDevList = conn.Query(Of S1202DmDev)(strDmDev, parametros).ToList
                ' tpInsc is 1 only when AFPAI02.CGC has exactly 14 characters; otherwise it is
                ' NULL. Rows with no CategoriaEsocial are excluded, so they can never match a
                ' statement's codCateg.
                Dim perApurIdeEstabList = conn.Query(Of S1202InfoPerApurIdeEstab)("SELECT DISTINCT AFPAI09.cpf AS cpf, Movimento.id AS ideDmDev, AFPAI09.ID AS IDTrabalhador, AFPAI07.CategoriaEsocial, CASE WHEN LEN(AFPAI02.CGC) = 14 THEN 1 ELSE NULL END AS tpInsc, AFPAI02.CGC AS nrInsc, afpai02.codfirma AS codLotacao FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CodFirma = AFPAI02.CodFirma AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.Ano = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES LEFT JOIN AFPAI12 ON AFPAI07.CODEMP = AFPAI12.CODEMP AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA AND AFPAI07.ANO = AFPAI12.ANO AND AFPAI07.MES = AFPAI12.MES AND AFPAI07.CHAPA = AFPAI12.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.TIPOPREV = 2 AND( Movimento.IDTipoCalculo IN (21)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) AND AFPAI07.CategoriaEsocial IS NOT NULL", parametros).ToList
                ' The matricula joins the CHAPA and the establishment code with a hyphen. For
                ' example, CHAPA 150 with establishment code 7 gives "150-7". Workers with ATIVID
                ' = 1 get no remuneration group.
                Dim perApurRemunPerApurList = conn.Query(Of S1200RemunPerApur)("SELECT DISTINCT  AFPAI09.ID as IDTrabalhador, afpai07.categoriaEsocial as codCateg, AFPAI09.CPF, Movimento.ID AS ideDmDev, cast(AFPAI09.CHAPA as nvarchar(255)) + '-" & [Shared].CodigoEstabelecimento & "' AS matricula FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA INNER JOIN Movimento ON Movimento.CODEMP = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.MES = AFPAI07.MES LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA AND Movimento.Movto = AFPAI16.MOVTO WHERE ( AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes ) AND AFPAI07.NaoGerarEsocial = 0 AND ( Movimento.IDTipoCalculo IN ( 21 ) ) AND AFPAI07.TIPOPREV = 2 and afpai07.ATIVID <> 1", parametros).ToList
                ' qtdRubr and fatorRubr both come from HVENDES, and indApurIR is always 0. Items
                ' with VALVENDES of zero or less are excluded. The ORDER BY sets the order in
                ' which items are added to each worker's list.
                Dim perApurItensRemunList = conn.Query(Of S1202InfoPerApurItensRemun)("SELECT AFPAI09.ID as IDTrabalhador, AFPAI09.CPF, AFPAI16.CHAPA, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI16.HVENDES AS qtdRubr, AFPAI16.HVENDES AS fatorRubr, AFPAI16.VALVENDES AS vrRubr, 0  AS indApurIR, afpai07.CATEGORIA as categoria, ItemESocial.CodIncFGTS, ItemESocial.NatRubr AS natRubr FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo " &
"WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.TIPOPREV = 2 AND (Movimento.IDTipoCalculo IN (21))  and AFPAI16.VALVENDES > 0 ORDER BY AFPAI07.CHAPA,ItemESocial.CodRubr", parametros).ToList

                ' The result has one entry per CPF, built from the five in-memory lists above. The
                ' only further database calls are BuscaNomeFolha and BuscaMovimento.
                For Each headerElement In cpfList
                    ' Each CPF gets a fresh event object. Nothing is carried from one CPF to the
                    ' next apart from the shared query lists.
                    Dim perApurItem As New S1202Mapping
                    perApurItem.cpf = headerElement.cpf
                    ' The name is fetched with a separate call per CPF, so a month with 300
                    ' workers makes 300 extra lookups.
                    perApurItem.nome = BuscaNomeFolha(headerElement.cpf)
                    ' The period is the year alone, with indApuracao fixed at 2.
                    perApurItem.indApuracao = 2
                    perApurItem.perApur = [Shared].Ano
                    ' dmDevItem holds the statements already accepted for this CPF. The duplicate
                    ' check in the loop reads it, so each statement must be added before the next
                    ' dmDevList row is examined.
                    Dim dmDevItem As New List(Of S1202DmDev)
                    ' Every statement row of the month is scanned once for each CPF, and the first
                    ' condition below keeps only this CPF's rows.
                    For Each itemElement In dmDevList
                        ' The second condition keeps one entry per payment statement of the CPF.
                        ' Later rows of the same statement are skipped, even with another category.
                        If itemElement.cpf = headerElement.cpf And dmDevItem.Where(Function(c) c.cpf = itemElement.cpf And c.ideDmDev = itemElement.ideDmDev).Count = 0 Then
                            ' A new statement object is built instead of reusing the query row.
                            ' Only cpf, ideDmDev, codCateg, dtPgto and the establishment list are
                            ' set on it.
                            Dim item As New S1202DmDev
                            item.cpf = headerElement.cpf
                            item.ideDmDev = itemElement.ideDmDev
                            ' The kept category is that of the first row met for the statement. It
                            ' is also the category the establishment lookup below must match.
                            item.codCateg = itemElement.codCateg
                            ' This is called once for each statement that is kept.
                            item.dtPgto = BuscaMovimento(item.ideDmDev)

                            ' Holds the establishment built for this statement. The cpf check in
                            ' the condition below reads this list, which limits it to one entry.
                            Dim infoPerApur As New List(Of S1202InfoPerApurIdeEstab)
                            ' All establishment rows of the month are scanned. The first one in
                            ' query order that passes every condition is the one attached.
                            For Each infoPerApurElement In perApurIdeEstabList
                                ' At most one establishment per CPF is attached to a statement. It
                                ' must match both the statement id and the eSocial category.
                                If (infoPerApur.Where(Function(c) c.cpf = infoPerApurElement.cpf).Count = 0 And infoPerApurElement.cpf = headerElement.cpf And itemElement.ideDmDev = infoPerApurElement.ideDmDev And infoPerApurElement.CategoriaEsocial = itemElement.codCateg) Then
                                    ' cpf and ideDmDev come from the outer loops. They equal the
                                    ' row's own values because the condition just checked them.
                                    Dim infoPerApurIdeEstab As New S1202InfoPerApurIdeEstab
                                    infoPerApurIdeEstab.cpf = headerElement.cpf
                                    infoPerApurIdeEstab.ideDmDev = itemElement.ideDmDev
                                    ' tpInsc is 1 or Nothing, depending on the CGC length as the
                                    ' query computes it, and nrInsc is the CGC itself.
                                    infoPerApurIdeEstab.tpInsc = infoPerApurElement.tpInsc
                                    infoPerApurIdeEstab.nrInsc = infoPerApurElement.nrInsc
                                    Dim infoPerApurRemunPerApurList As New List(Of S1202InfoPerApurRenumPerApur)
                                    ' Every row of the month-wide remuneration list is tested
                                    ' against this statement, and each matching row becomes its
                                    ' own group. For example, one CPF with CHAPA 150 and CHAPA 151
                                    ' in the same statement and category gives two groups, "150-7"
                                    ' and "151-7", when the establishment code is 7.
                                    For Each infoPerApurRemunPerApurElement In perApurRemunPerApurList
                                        ' A remuneration group must match the CPF, the statement
                                        ' and the establishment row's category.
                                        If infoPerApurRemunPerApurElement.cpf = headerElement.cpf And infoPerApurRemunPerApurElement.ideDmDev = itemElement.ideDmDev And infoPerApurRemunPerApurElement.codCateg = infoPerApurElement.CategoriaEsocial Then
                                            Dim infoPerApurRemunPerApur As New S1202InfoPerApurRenumPerApur
                                            ' The worker ID copied here is what the item loop
                                            ' below matches on. Each group therefore collects only
                                            ' the items of its own AFPAI09 row.
                                            infoPerApurRemunPerApur.IDTrabalhador = infoPerApurRemunPerApurElement.IDTrabalhador
                                            infoPerApurRemunPerApur.ideDmDev = infoPerApurRemunPerApurElement.ideDmDev
                                            infoPerApurRemunPerApur.matricula = infoPerApurRemunPerApurElement.matricula
                                            ' Each group gets a fresh item list. The duplicate
                                            ' checks in the branch for repeated rubric codes look
                                            ' only at this list.
                                            Dim infoPerApurItensRemunList As New List(Of S1202InfoPerApurItensRemun)
                                            ' Items are visited in the query's CHAPA, CodRubr
                                            ' order. That order is kept in the output list and
                                            ' decides which duplicate row is met first.
                                            For Each infoPerApurItensRemunElement In perApurItensRemunList
                                                ' Items are matched by worker ID and statement only,
                                                ' not by category. So every item of this worker in
                                                ' this statement goes under the group.
                                                If infoPerApurItensRemunElement.IDTrabalhador = infoPerApurRemunPerApurElement.IDTrabalhador And infoPerApurItensRemunElement.ideDmDev = infoPerApurRemunPerApurElement.ideDmDev Then
                                                    ' This count runs over the whole month's item list
                                                    ' and keys on worker, statement and rubric code. A
                                                    ' code that appears for several workers under the
                                                    ' same statement is counted per worker.
                                                    Dim rubricasCount = perApurItensRemunList.Where(Function(c) c.IDTrabalhador = infoPerApurItensRemunElement.IDTrabalhador And c.ideDmDev = infoPerApurItensRemunElement.ideDmDev And c.CodRubr = infoPerApurItensRemunElement.CodRubr).Count
                                                    ' A count of 1 means the code appears on a single
                                                    ' row for this worker and statement. Example: worker
                                                    ' 5, statement 900, code "1000" on one row gives 1.
                                                    ' A second row with code "1000" gives 2, and both
                                                    ' rows take the ElseIf branch.
                                                    If rubricasCount = 1 Then
                                                        ' For categories 20, 12, 19 and 2, an item that
                                                        ' appears once is sent only when CodIncFGTS is "00".
                                                        ' Any other FGTS code drops it.
                                                        If infoPerApurItensRemunElement.categoria = 20 Or infoPerApurItensRemunElement.categoria = 12 Or infoPerApurItensRemunElement.categoria = 19 Or infoPerApurItensRemunElement.categoria = 2 Then
                                                            ' The test compares with the two-character string
                                                            ' "00", so a value such as "0" does not match and
                                                            ' the item is dropped.
                                                            If infoPerApurItensRemunElement.CodIncFGTS = "00" Then
                                                                ' Each output item is a new object and only the
                                                                ' fields set below reach the event. categoria,
                                                                ' CodIncFGTS and natRubr are not carried over.
                                                                Dim item99 As New S1202InfoPerApurItensRemun
                                                                item99.IDTrabalhador = infoPerApurItensRemunElement.IDTrabalhador
                                                                item99.ideDmDev = infoPerApurItensRemunElement.ideDmDev
                                                                item99.codRubr = infoPerApurItensRemunElement.codRubr
                                                                ' ideTabRubr holds ItemESocial.CodVendes, as aliased
                                                                ' in the query.
                                                                item99.ideTabRubr = infoPerApurItensRemunElement.ideTabRubr
                                                                ' Quantity, factor and value are all passed through
                                                                ' FormatDecimalPlaces with 2 decimal places before
                                                                ' being sent.
                                                                item99.qtdRubr = ExtendedMethods.FormatDecimalPlaces(infoPerApurItensRemunElement.qtdRubr, 2)
                                                                item99.fatorRubr = ExtendedMethods.FormatDecimalPlaces(infoPerApurItensRemunElement.fatorRubr, 2)
                                                                item99.vrRubr = ExtendedMethods.FormatDecimalPlaces(infoPerApurItensRemunElement.vrRubr, 2)
                                                                ' indApurIR is copied unchanged, and the query
                                                                ' returns 0 for it on every row.
                                                                item99.indApurIR = infoPerApurItensRemunElement.indApurIR
                                                                ' Nature 9253 marks union dues. These are sent as a
                                                                ' payroll deduction with tpDesc 1 and empty
                                                                ' institution, document and observation fields.
                                                                If infoPerApurItensRemunElement.natRubr = "9253" Then 'SINDICAL
                                                                    ' descFolha is created only for nature 9253. For any
                                                                    ' other nature it is left unset on the item.
                                                                    item99.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                    item99.descFolha.tpDesc = 1
                                                                    item99.descFolha.instFinanc = ""
                                                                    item99.descFolha.nrDoc = ""
                                                                    item99.descFolha.observacao = ""
                                                                End If
                                                                infoPerApurItensRemunList.Add(item99)
                                                            End If
                                                        Else
                                                            If infoPerApurItensRemunElement.categoria <> 20 Or infoPerApurItensRemunElement.categoria <> 12 Or infoPerApurItensRemunElement.categoria <> 19 Or infoPerApurItensRemunElement.categoria <> 2 Then
                                                                ' Items of categories other than 20, 12, 19 and 2
                                                                ' are copied the same way, with no CodIncFGTS check.
                                                                Dim item99 As New S1202InfoPerApurItensRemun
                                                                item99.IDTrabalhador = infoPerApurItensRemunElement.IDTrabalhador
                                                                item99.ideDmDev = infoPerApurItensRemunElement.ideDmDev
                                                                item99.codRubr = infoPerApurItensRemunElement.codRubr
                                                                item99.ideTabRubr = infoPerApurItensRemunElement.ideTabRubr
                                                                item99.qtdRubr = ExtendedMethods.FormatDecimalPlaces(infoPerApurItensRemunElement.qtdRubr, 2)
                                                                item99.fatorRubr = ExtendedMethods.FormatDecimalPlaces(infoPerApurItensRemunElement.fatorRubr, 2)
                                                                item99.vrRubr = ExtendedMethods.FormatDecimalPlaces(infoPerApurItensRemunElement.vrRubr, 2)
                                                                item99.indApurIR = infoPerApurItensRemunElement.indApurIR
                                                                If infoPerApurItensRemunElement.natRubr = "9253" Then 'SINDICAL
                                                                    item99.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                    item99.descFolha.tpDesc = 1
                                                                    item99.descFolha.instFinanc = ""
                                                                    item99.descFolha.nrDoc = ""
                                                                    item99.descFolha.observacao = ""
                                                                End If
                                                                infoPerApurItensRemunList.Add(item99)
                                                            End If
                                                        End If
                                                    ElseIf rubricasCount > 1 Then
                                                        ' This collects every row with this rubric code
                                                        ' across all workers and statements in the month,
                                                        ' not just the current worker's rows.
                                                        Dim rubricaPrincipalList As List(Of S1202InfoPerApurItensRemun) = perApurItensRemunList.Where(Function(c) c.CodRubr = infoPerApurItensRemunElement.CodRubr).ToList
                                                        ' The category is read into a plain Integer. It
                                                        ' picks the branch, and in the second branch it also
                                                        ' filters the lookup.
                                                        Dim categoria As Integer = infoPerApurItensRemunElement.categoria
                                                        ' The same four categories as in the single-row
                                                        ' branch choose between a lookup without and with a
                                                        ' category filter. Neither branch for repeated codes
                                                        ' checks CodIncFGTS.
                                                        If categoria = 20 Or categoria = 12 Or categoria = 19 Or categoria = 2 Then
                                                            ' The lookup narrows the month-wide rows back to
                                                            ' this worker, statement and code. FirstOrDefault
                                                            ' takes the earliest of them in list order, and that
                                                            ' row's values are the ones sent.
                                                            Dim infoPerApurItensRemunElementRubricaAjuste = rubricaPrincipalList.Where(Function(c) infoPerApurItensRemunElement.CodRubr = c.CodRubr And c.IDTrabalhador = infoPerApurItensRemunElement.IDTrabalhador And c.ideDmDev = infoPerApurItensRemunElement.ideDmDev).FirstOrDefault
                                                            ' The duplicate check looks only at codes already in
                                                            ' this group's list. The first row of a repeated
                                                            ' code adds it, and every later row with that code
                                                            ' finds it there and is skipped. Example: code
                                                            ' "1000" on rows of 100.00 and 50.00 for one worker
                                                            ' and statement sends a single item with the first
                                                            ' row's values, not 150.00.
                                                            If infoPerApurItensRemunList.Where(Function(c) c.codRubr = infoPerApurItensRemunElement.CodRubr).Count = 0 Then
                                                                Dim item99 As New S1202InfoPerApurItensRemun
                                                                item99.IDTrabalhador = infoPerApurItensRemunElementRubricaAjuste.IDTrabalhador
                                                                item99.ideDmDev = infoPerApurItensRemunElementRubricaAjuste.ideDmDev
                                                                item99.codRubr = infoPerApurItensRemunElementRubricaAjuste.codRubr
                                                                item99.ideTabRubr = infoPerApurItensRemunElementRubricaAjuste.ideTabRubr
                                                                item99.qtdRubr = ExtendedMethods.FormatDecimalPlaces(infoPerApurItensRemunElementRubricaAjuste.qtdRubr, 2)
                                                                item99.fatorRubr = ExtendedMethods.FormatDecimalPlaces(infoPerApurItensRemunElementRubricaAjuste.fatorRubr, 2)
                                                                item99.vrRubr = ExtendedMethods.FormatDecimalPlaces(infoPerApurItensRemunElementRubricaAjuste.vrRubr, 2)
                                                                item99.indApurIR = infoPerApurItensRemunElementRubricaAjuste.indApurIR
                                                                ' The union-dues test reads natRubr from the row
                                                                ' being iterated, while the other fields come from
                                                                ' the row the lookup chose.
                                                                If infoPerApurItensRemunElement.natRubr = "9253" Then 'SINDICAL
                                                                    item99.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                    item99.descFolha.tpDesc = 1
                                                                    item99.descFolha.instFinanc = ""
                                                                    item99.descFolha.nrDoc = ""
                                                                    item99.descFolha.observacao = ""
                                                                End If
                                                                infoPerApurItensRemunList.Add(item99)
                                                            End If
                                                        Else
                                                            ' In this branch the lookup also requires the row's
                                                            ' category to equal the current row's category.
                                                            Dim infoPerApurItensRemunElementRubricaAjuste = rubricaPrincipalList.Where(Function(c) infoPerApurItensRemunElement.CodRubr = c.CodRubr And c.categoria = categoria And c.IDTrabalhador = infoPerApurItensRemunElement.IDTrabalhador And c.ideDmDev = infoPerApurItensRemunElement.ideDmDev).FirstOrDefault
                                                            ' As in the other branch, the check is by code
                                                            ' alone. Once a code is in the group's list, a later
                                                            ' row with that code under a different category is
                                                            ' skipped too.
                                                            If infoPerApurItensRemunList.Where(Function(c) c.codRubr = infoPerApurItensRemunElement.CodRubr).Count = 0 Then
                                                                Dim item99 As New S1202InfoPerApurItensRemun
                                                                item99.IDTrabalhador = infoPerApurItensRemunElementRubricaAjuste.IDTrabalhador
                                                                item99.ideDmDev = infoPerApurItensRemunElementRubricaAjuste.ideDmDev
                                                                item99.codRubr = infoPerApurItensRemunElementRubricaAjuste.codRubr
                                                                item99.ideTabRubr = infoPerApurItensRemunElementRubricaAjuste.ideTabRubr
                                                                item99.qtdRubr = ExtendedMethods.FormatDecimalPlaces(infoPerApurItensRemunElementRubricaAjuste.qtdRubr, 2)
                                                                item99.fatorRubr = ExtendedMethods.FormatDecimalPlaces(infoPerApurItensRemunElementRubricaAjuste.fatorRubr, 2)
                                                                item99.vrRubr = ExtendedMethods.FormatDecimalPlaces(infoPerApurItensRemunElementRubricaAjuste.vrRubr, 2)
                                                                item99.indApurIR = infoPerApurItensRemunElementRubricaAjuste.indApurIR
                                                                If infoPerApurItensRemunElement.natRubr = "9253" Then 'SINDICAL
                                                                    item99.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                    item99.descFolha.tpDesc = 1
                                                                    item99.descFolha.instFinanc = ""
                                                                    item99.descFolha.nrDoc = ""
                                                                    item99.descFolha.observacao = ""
                                                                End If
                                                                infoPerApurItensRemunList.Add(item99)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                            ' The group receives the finished item list, which may
                                            ' be empty if none of the worker's items passed the
                                            ' filters.
                                            infoPerApurRemunPerApur.listaInfoPerApurItensRemun = infoPerApurItensRemunList
                                            ' The group is added even when its item list is empty.
                                            infoPerApurRemunPerApurList.Add(infoPerApurRemunPerApur)
                                        End If
                                    Next
                                    ' Only groups matching this establishment's category are
                                    ' attached.
                                    infoPerApurIdeEstab.listaInfoPerApurRemunPerApur = infoPerApurRemunPerApurList
                                    ' Once this establishment is added, the cpf check in the
                                    ' enclosing condition fails for every remaining row. The loop
                                    ' then adds nothing more for this statement.
                                    infoPerApur.Add(infoPerApurIdeEstab)
                                End If
                            Next

                            ' The statement receives its establishment list, which may be empty if
                            ' no establishment row matched.
                            item.listaInfoPerApur = infoPerApur
                            ' Adding the statement here makes later rows of the same statement
                            ' fail the duplicate check above.
                            dmDevItem.Add(item)
                        End If

                        ' The same dmDevItem list object is assigned on each pass, so statements
                        ' added on later passes still appear. listaDmDev stays Nothing only when
                        ' dmDevList has no rows at all.
                        perApurItem.listaDmDev = dmDevItem
                    Next

                    ' A CPF is added even when no statement row matched it. Its listaDmDev is then
                    ' an empty list, or Nothing if dmDevList was empty.
                    perApurList.Add(perApurItem)
                Next
                ' On success the list has one entry per distinct CPF from the first query, in the
                ' order that query returned them.
                Return perApurList
            End Using
        Catch ex As Exception
            ' Any failure in any query or in the assembly shows the full exception text. The
            ' method then returns Nothing rather than an empty list, so callers must handle
            ' Nothing.
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

End Class
