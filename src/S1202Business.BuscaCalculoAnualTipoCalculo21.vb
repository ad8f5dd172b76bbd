' Builds, for the year in [Shared].Ano, one S1202Mapping per worker CPF that has movements of
' calculation type 21, each holding a nested tree of demonstratives, establishments, remuneration
' periods and remuneration items. Five Dapper queries run first on one connection, and each loads
' a flat list for the whole year: CPFs, demonstratives, establishment data, remuneration periods
' and item rows. Nested loops then rebuild the hierarchy in memory by matching the flat lists on
' cpf, ideDmDev, codCateg and IDTrabalhador, removing duplicates at several levels. Any exception
' is shown in a message box, and the method then returns Nothing instead of a list.
Imports Dapper
Partial Public Class S1202Business

    ''' <summary>
    ''' Returns a new list on each call. The only shared state it reads is [Shared].Ano and
    ''' [Shared].CodigoEstabelecimento, and both are read at query time, so they should hold the
    ''' wanted year and establishment before the call.
    ''' </summary>
    Function BuscaCalculoAnualTipoCalculo21() As List(Of S1202Mapping)
        'Acrescimos de Categoria
        Try
            ' Using disposes the connection on any exit, including when an exception sends control
            ' to the Catch below. All five queries share this connection and run one after
            ' another.
            Using db As SqlClient.SqlConnection = New Connection().banco
                Dim result As New List(Of S1202Mapping)
                ' The distinct CPFs from this query drive the outer loop. Because
                ' Movimento.IDTipoCalculo is tested in WHERE, rows where the left join found no
                ' Movimento are dropped, so only CPFs with a type-21 movement reached through
                ' AFPAI16 and ItemESocial remain. A CPF with type-21 movements in several months
                ' still appears once.
                Dim query As String = "SELECT DISTINCT afpai09.CPF AS cpf FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ANO = @Ano AND AFPAI07.TIPOPREV = 2 AND ( Movimento.IDTipoCalculo IN ( 21 ) ) AND AFpai07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 )"
                ' Only cpf is read from each row. The other fields of these objects stay unset,
                ' and the loop below copies cpf into a fresh S1202Mapping.
                Dim listAjuste = db.Query(Of S1202Mapping)(query, New With {.Ano = [Shared].Ano}).ToList

                ' Uses the same joins as the CPF query but returns one row per CPF, CHAPA,
                ' Movimento.ID and eSocial category. Its WHERE clause tests the year, TIPOPREV,
                ' calculation type 21 and TIPMOVTO.
                Dim queryDmDev As String = "SELECT DISTINCT AFPAI09.cpf, AFPAI16.CHAPA, Movimento.ID AS ideDmDev, AFPAI07.CategoriaEsocial AS codCateg FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ANO = @Ano AND AFPAI07.TIPOPREV = 2 AND ( Movimento.IDTipoCalculo IN (21)) AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 )"
                ' CHAPA is selected, but the code below reads only cpf, ideDmDev and codCateg from
                ' these rows.
                Dim listDmDev = db.Query(Of S1202DmDev)(queryDmDev, New With {.Ano = [Shared].Ano}).ToList

                ' Movimento is joined here only on company, firm, year and month, so each AFPAI07
                ' row pairs with every type-21 movement of its month. AFPAI12, AFPAI16 and AFPAI20
                ' add no selected columns, and DISTINCT collapses the duplicate rows they produce.
                ' tpInsc is 1 when AFPAI02.CGC has 14 characters and NULL otherwise: a
                ' 14-character CGC gives 1, and an 11-character one gives NULL. Rows without
                ' CategoriaEsocial are excluded, so they can never match a demonstrative's
                ' codCateg.
                Dim queryInfoPerApurIdeEstab As String = "SELECT DISTINCT AFPAI09.cpf AS cpf, Movimento.id AS ideDmDev, AFPAI09.ID AS IDTrabalhador, AFPAI07.CategoriaEsocial, CASE WHEN LEN(AFPAI02.CGC) = 14 THEN 1 ELSE NULL END AS tpInsc, AFPAI02.CGC AS nrInsc, afpai02.codfirma AS codLotacao FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CodFirma = AFPAI02.CodFirma AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.Ano = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES LEFT JOIN AFPAI12 ON AFPAI07.CODEMP = AFPAI12.CODEMP AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA AND AFPAI07.ANO = AFPAI12.ANO AND AFPAI07.MES = AFPAI12.MES AND AFPAI07.CHAPA = AFPAI12.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.TIPOPREV = 2 AND( Movimento.IDTipoCalculo IN (21)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) AND AFPAI07.CategoriaEsocial IS NOT NULL"
                Dim listInfoPerApurIdeEstab = db.Query(Of S1202InfoPerApurIdeEstab)(queryInfoPerApurIdeEstab, New With {.Ano = [Shared].Ano}).ToList

                ' matricula is CHAPA, a hyphen, then CodigoEstabelecimento, and ISNULL turns a
                ' null parameter into an empty suffix. CHAPA 123 with code 5 gives "123-5", and
                ' with Nothing gives "123-". Because of the INNER JOIN on Movimento and the ATIVID
                ' <> 1 filter, a worker missing here gets no remuneration period, even when the
                ' earlier queries found that worker.
                Dim queryRemunPerApur As String = "SELECT DISTINCT  AFPAI09.ID as IDTrabalhador, AFPAI09.CPF, afpai07.categoriaEsocial as codCateg, Movimento.ID AS ideDmDev, cast(AFPAI09.CHAPA as nvarchar(255)) + '-' + ISNULL(CAST(@CodigoEstabelecimento AS nvarchar(255)), '') AS matricula FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA INNER JOIN Movimento ON Movimento.CODEMP = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.MES = AFPAI07.MES LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA AND Movimento.Movto = AFPAI16.MOVTO WHERE ( AFPAI07.ANO = @Ano ) AND AFPAI07.NaoGerarEsocial = 0 AND ( Movimento.IDTipoCalculo IN ( 21 ) ) AND AFPAI07.TIPOPREV = 2 and afpai07.ATIVID <> 1"
                ' Rows are read as S1200RemunPerApur and later copied into
                ' S1202InfoPerApurRenumPerApur objects, so only the fields copied below matter.
                Dim listRemunPerApur = db.Query(Of S1200RemunPerApur)(queryRemunPerApur, New With {.CodigoEstabelecimento = [Shared].CodigoEstabelecimento, .Ano = [Shared].Ano}).ToList

                ' Unlike the other queries there is no DISTINCT, so each AFPAI16 line with
                ' VALVENDES > 0 becomes its own row, and several rows can share a worker,
                ' demonstrative and CodRubr. The grouping below depends on that. qtdRubr and
                ' fatorRubr both take HVENDES, and indApurIR is always 0. ORDER BY CHAPA then
                ' CodRubr fixes the order in which items are visited and therefore emitted.
                Dim queryInfoPerApurItensRemun As String = "SELECT AFPAI09.ID as IDTrabalhador, AFPAI09.CPF, AFPAI16.CHAPA, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI16.HVENDES AS qtdRubr, AFPAI16.HVENDES AS fatorRubr, AFPAI16.VALVENDES AS vrRubr, 0  AS indApurIR, afpai07.CATEGORIA as categoria, ItemESocial.CodIncFGTS, ItemESocial.NatRubr AS natRubr FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ANO = @Ano AND AFPAI07.TIPOPREV = 2 AND (Movimento.IDTipoCalculo IN (21))  and AFPAI16.VALVENDES > 0 ORDER BY AFPAI07.CHAPA,ItemESocial.CodRubr"
                Dim listInfoPerApurItensRemun = db.Query(Of S1202InfoPerApurItensRemun)(queryInfoPerApurItensRemun, New With {.Ano = [Shared].Ano}).ToList

                ' Each distinct CPF yields exactly one result entry, even when no demonstrative
                ' matches it.
                For Each ajuste In listAjuste
                    Dim newAjuste As New S1202Mapping
                    newAjuste.cpf = ajuste.cpf
                    ' BuscaNomeFolha runs once per CPF. If it returns Nothing, Trim throws, and
                    ' the whole method ends in the Catch with Nothing.
                    newAjuste.nome = BuscaNomeFolha(ajuste.cpf).Trim

                    ' indApuracao is fixed at 2, and perApur is the bare year from [Shared].Ano,
                    ' for every record.
                    newAjuste.indApuracao = 2
                    newAjuste.perApur = [Shared].Ano
                    ' Collects this CPF's demonstratives. It is also the only list the ideDmDev
                    ' duplicate check below searches.
                    Dim listDmDevLocal As New List(Of S1202DmDev)
                    For Each dev In listDmDev
                        ' The duplicate check compares ideDmDev only. With rows (cpf A, ideDmDev
                        ' 7, codCateg 101) and (A, 7, 103), the first one wins and category 103 is
                        ' never built for demonstrative 7. Each lookup in this method is a linear
                        ' scan over a full list, so the cost grows with the product of the list
                        ' sizes.
                        Dim equalIdeDev = listDmDevLocal.Where(Function(xx) xx.ideDmDev = dev.ideDmDev).Count
                        If dev.cpf = ajuste.cpf And equalIdeDev = 0 Then
                            Dim newDev As New S1202DmDev
                            newDev.cpf = ajuste.cpf
                            newDev.ideDmDev = dev.ideDmDev
                            ' codCateg is the key that ties this demonstrative to its
                            ' establishment and remuneration rows below.
                            newDev.codCateg = dev.codCateg

                            ' Holds the establishments under this demonstrative. The codLotacao
                            ' check searches only this list.
                            Dim listInfoPerApur As New List(Of S1202InfoPerApurIdeEstab)
                            For Each infPerApur In listInfoPerApurIdeEstab
                                ' An establishment row must match the CPF, ideDmDev and category.
                                ' Among matching rows only the first per codLotacao is kept, so
                                ' two rows with the same codLotacao but different nrInsc yield one
                                ' entry carrying the first nrInsc.
                                Dim equalCodLotacao = listInfoPerApur.Where(Function(xx) xx.codLotacao = infPerApur.codLotacao).Count
                                If infPerApur.cpf = ajuste.cpf And dev.ideDmDev = infPerApur.ideDmDev And dev.codCateg = infPerApur.CategoriaEsocial And equalCodLotacao = 0 Then
                                    Dim newInfoPerApur As New S1202InfoPerApurIdeEstab
                                    newInfoPerApur.cpf = ajuste.cpf
                                    newInfoPerApur.ideDmDev = dev.ideDmDev
                                    newInfoPerApur.tpInsc = infPerApur.tpInsc
                                    newInfoPerApur.nrInsc = infPerApur.nrInsc
                                    newInfoPerApur.codLotacao = infPerApur.codLotacao


                                    ' Remuneration periods are matched without any establishment
                                    ' field. Each establishment kept for this demonstrative
                                    ' therefore gets its own rebuilt copy of the same periods and
                                    ' items.
                                    Dim listRemunPerApurLocal As New List(Of S1202InfoPerApurRenumPerApur)
                                    For Each remunpera In listRemunPerApur
                                        ' This level removes no duplicates: each query row
                                        ' matching the category, CPF and ideDmDev becomes a
                                        ' separate period. For example, two matriculas for the
                                        ' same demonstrative give two periods.
                                        If remunpera.codCateg = dev.codCateg And remunpera.cpf = ajuste.cpf And remunpera.ideDmDev = dev.ideDmDev Then
                                            Dim listRemunPerApurLocalItem As New S1202InfoPerApurRenumPerApur
                                            listRemunPerApurLocalItem.IDTrabalhador = remunpera.IDTrabalhador
                                            listRemunPerApurLocalItem.ideDmDev = remunpera.ideDmDev
                                            listRemunPerApurLocalItem.matricula = remunpera.matricula

                                            ' Items are matched on IDTrabalhador and ideDmDev from
                                            ' the period row, not on CPF.
                                            Dim listInfoPerApurItensRemunLocal As New List(Of S1202InfoPerApurItensRemun)
                                            For Each itensRemun In listInfoPerApurItensRemun
                                                If itensRemun.IDTrabalhador = remunpera.IDTrabalhador And itensRemun.ideDmDev = remunpera.ideDmDev Then
                                                    ' This counts rows with the same codRubr for the
                                                    ' current worker and demonstrative. Count 1 emits
                                                    ' the row directly; more than 1 takes the merge branch.
                                                    Dim equalCodRubrCount = listInfoPerApurItensRemun.Where(Function(xx) xx.IDTrabalhador = itensRemun.IDTrabalhador And xx.ideDmDev = itensRemun.ideDmDev And xx.codRubr = itensRemun.codRubr).Count
                                                    ' A rubric code that occurs once for this worker and
                                                    ' demonstrative is emitted from its own row, subject
                                                    ' to the category rules below.
                                                    If equalCodRubrCount = 1 Then
                                                        ' For categories 20, 12, 19 and 2, a single row is
                                                        ' emitted only when CodIncFGTS is "00". Any other
                                                        ' code drops the row.
                                                        If itensRemun.categoria = 20 Or itensRemun.categoria = 12 Or itensRemun.categoria = 19 Or itensRemun.categoria = 2 Then
                                                            'Incluir apenas informacoes fora das folhas
                                                            If itensRemun.CodIncFGTS = "00" Then
                                                                Dim listInfoPerApurItensRemunLocalItem As New S1202InfoPerApurItensRemun
                                                                listInfoPerApurItensRemunLocalItem.IDTrabalhador = itensRemun.IDTrabalhador
                                                                listInfoPerApurItensRemunLocalItem.ideDmDev = itensRemun.ideDmDev
                                                                listInfoPerApurItensRemunLocalItem.codRubr = itensRemun.codRubr
                                                                listInfoPerApurItensRemunLocalItem.ideTabRubr = itensRemun.ideTabRubr
                                                                ' Quantity, factor and value each pass through
                                                                ' FormatDecimalPlaces(2). The other fields are
                                                                ' copied unchanged.
                                                                listInfoPerApurItensRemunLocalItem.qtdRubr = itensRemun.qtdRubr.FormatDecimalPlaces(2)
                                                                listInfoPerApurItensRemunLocalItem.fatorRubr = itensRemun.fatorRubr.FormatDecimalPlaces(2)
                                                                listInfoPerApurItensRemunLocalItem.vrRubr = itensRemun.vrRubr.FormatDecimalPlaces(2)
                                                                listInfoPerApurItensRemunLocalItem.indApurIR = itensRemun.indApurIR
                                                                ' Nature 9253 items get a descFolha with tpDesc 1
                                                                ' and empty instFinanc, nrDoc and observacao. Items
                                                                ' of other natures leave descFolha unset.
                                                                If itensRemun.natRubr = "9253" Then
                                                                    listInfoPerApurItensRemunLocalItem.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                    listInfoPerApurItensRemunLocalItem.descFolha.tpDesc = 1
                                                                    listInfoPerApurItensRemunLocalItem.descFolha.instFinanc = ""
                                                                    listInfoPerApurItensRemunLocalItem.descFolha.nrDoc = ""
                                                                    listInfoPerApurItensRemunLocalItem.descFolha.observacao = ""
                                                                End If
                                                                listInfoPerApurItensRemunLocal.Add(listInfoPerApurItensRemunLocalItem)
                                                            End If
                                                        Else
                                                            ' Single rows of any other category are emitted
                                                            ' without a CodIncFGTS check.
                                                            If itensRemun.categoria <> 20 Or itensRemun.categoria <> 12 Or itensRemun.categoria <> 19 Or itensRemun.categoria <> 2 Then
                                                                Dim listInfoPerApurItensRemunLocalItem As New S1202InfoPerApurItensRemun
                                                                listInfoPerApurItensRemunLocalItem.IDTrabalhador = itensRemun.IDTrabalhador
                                                                listInfoPerApurItensRemunLocalItem.ideDmDev = itensRemun.ideDmDev
                                                                listInfoPerApurItensRemunLocalItem.codRubr = itensRemun.codRubr
                                                                listInfoPerApurItensRemunLocalItem.ideTabRubr = itensRemun.ideTabRubr
                                                                listInfoPerApurItensRemunLocalItem.qtdRubr = itensRemun.qtdRubr.FormatDecimalPlaces(2)
                                                                listInfoPerApurItensRemunLocalItem.fatorRubr = itensRemun.fatorRubr.FormatDecimalPlaces(2)
                                                                listInfoPerApurItensRemunLocalItem.vrRubr = itensRemun.vrRubr.FormatDecimalPlaces(2)
                                                                listInfoPerApurItensRemunLocalItem.indApurIR = itensRemun.indApurIR
                                                                If itensRemun.natRubr = "9253" Then
                                                                    listInfoPerApurItensRemunLocalItem.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                    listInfoPerApurItensRemunLocalItem.descFolha.tpDesc = 1
                                                                    listInfoPerApurItensRemunLocalItem.descFolha.instFinanc = ""
                                                                    listInfoPerApurItensRemunLocalItem.descFolha.nrDoc = ""
                                                                    listInfoPerApurItensRemunLocalItem.descFolha.observacao = ""
                                                                End If
                                                                listInfoPerApurItensRemunLocal.Add(listInfoPerApurItensRemunLocalItem)
                                                            End If
                                                        End If
                                                    ElseIf equalCodRubrCount > 1 Then
                                                        ' This filters by worker, demonstrative and rubric
                                                        ' code. The category and nature lookups below run
                                                        ' over that set.
                                                        Dim itensRemunLocalX = listInfoPerApurItensRemun.Where(Function(xx) xx.IDTrabalhador = itensRemun.IDTrabalhador And xx.ideDmDev = itensRemun.ideDmDev And
                                                                           xx.codRubr = itensRemun.codRubr).ToList
                                                        ' When every row of the group has the same category,
                                                        ' Distinct leaves one value. That value picks the
                                                        ' nature rule for the whole group, not just for the
                                                        ' row being visited.
                                                        Dim categoria As Integer = itensRemunLocalX.Select(Function(x) x.categoria).Distinct.SingleOrDefault

                                                        ' Groups in categories 20, 12, 19 or 2 keep their
                                                        ' nature-9201 row. Groups in all other categories
                                                        ' keep their nature-6039 row.
                                                        If categoria = 20 Or categoria = 12 Or categoria = 19 Or categoria = 2 Then
                                                            ' Takes the first row of nature 9201 among the
                                                            ' matches; with none, nothing is added.
                                                            Dim valor = itensRemunLocalX.Where(Function(xx) xx.natRubr = "9201").FirstOrDefault
                                                            ' Counts the items already emitted with this codRubr
                                                            ' for the same worker and demonstrative. The outer
                                                            ' item loop revisits the group once per member row,
                                                            ' and this count keeps the group to one item. With
                                                            ' rows of natures 9201, 1000 and 9201 in category
                                                            ' 12, the first visit adds the first 9201 row, and
                                                            ' the next two visits find a count of 1 and add
                                                            ' nothing.
                                                            Dim equal9201Count = listInfoPerApurItensRemunLocal.Where(Function(xx) xx.IDTrabalhador = itensRemun.IDTrabalhador And
                                                xx.ideDmDev = itensRemun.ideDmDev And xx.codRubr = itensRemun.codRubr).Count

                                                            If equal9201Count = 0 AndAlso valor IsNot Nothing Then
                                                                Dim listInfoPerApurItensRemunLocalItem As New S1202InfoPerApurItensRemun
                                                                ' Fields come from the chosen row valor, not from
                                                                ' the row being visited. The emitted values are
                                                                ' therefore those of the first 9201 row, whatever
                                                                ' its position in the group.
                                                                listInfoPerApurItensRemunLocalItem.IDTrabalhador = valor.IDTrabalhador
                                                                listInfoPerApurItensRemunLocalItem.ideDmDev = valor.ideDmDev
                                                                listInfoPerApurItensRemunLocalItem.codRubr = valor.codRubr
                                                                listInfoPerApurItensRemunLocalItem.ideTabRubr = valor.ideTabRubr
                                                                listInfoPerApurItensRemunLocalItem.qtdRubr = valor.qtdRubr.FormatDecimalPlaces(2)
                                                                listInfoPerApurItensRemunLocalItem.fatorRubr = valor.fatorRubr.FormatDecimalPlaces(2)
                                                                listInfoPerApurItensRemunLocalItem.vrRubr = valor.vrRubr.FormatDecimalPlaces(2)
                                                                listInfoPerApurItensRemunLocalItem.indApurIR = valor.indApurIR

                                                                If itensRemun.natRubr = "9253" Then
                                                                    listInfoPerApurItensRemunLocalItem.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                    listInfoPerApurItensRemunLocalItem.descFolha.tpDesc = 1
                                                                    listInfoPerApurItensRemunLocalItem.descFolha.instFinanc = ""
                                                                    listInfoPerApurItensRemunLocalItem.descFolha.nrDoc = ""
                                                                    listInfoPerApurItensRemunLocalItem.descFolha.observacao = ""
                                                                End If

                                                                listInfoPerApurItensRemunLocal.Add(listInfoPerApurItensRemunLocalItem)

                                                            End If

                                                        Else

                                                            ' Same rule as the 9201 branch, but for nature 6039.
                                                            Dim valor = itensRemunLocalX.Where(Function(xx) xx.natRubr = "6039").FirstOrDefault
                                                            ' The single-row path only emits groups whose count
                                                            ' is 1, so it never adds this codRubr for this
                                                            ' worker and demonstrative. This count can therefore
                                                            ' see only this branch's own earlier addition for
                                                            ' the group.
                                                            Dim equal6039Count = listInfoPerApurItensRemunLocal.Where(Function(xx) xx.IDTrabalhador = itensRemun.IDTrabalhador And
                                                xx.ideDmDev = itensRemun.ideDmDev And xx.codRubr = itensRemun.codRubr).Count

                                                            If equal6039Count = 0 AndAlso valor IsNot Nothing Then
                                                                Dim listInfoPerApurItensRemunLocalItem As New S1202InfoPerApurItensRemun
                                                                listInfoPerApurItensRemunLocalItem.IDTrabalhador = valor.IDTrabalhador
                                                                listInfoPerApurItensRemunLocalItem.ideDmDev = valor.ideDmDev
                                                                listInfoPerApurItensRemunLocalItem.codRubr = valor.codRubr
                                                                listInfoPerApurItensRemunLocalItem.ideTabRubr = valor.ideTabRubr
                                                                listInfoPerApurItensRemunLocalItem.qtdRubr = valor.qtdRubr.FormatDecimalPlaces(2)
                                                                listInfoPerApurItensRemunLocalItem.fatorRubr = valor.fatorRubr.FormatDecimalPlaces(2)
                                                                listInfoPerApurItensRemunLocalItem.vrRubr = valor.vrRubr.FormatDecimalPlaces(2)
                                                                listInfoPerApurItensRemunLocalItem.indApurIR = valor.indApurIR

                                                                If itensRemun.natRubr = "9253" Then

                                                                    listInfoPerApurItensRemunLocalItem.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                    listInfoPerApurItensRemunLocalItem.descFolha.tpDesc = 1
                                                                    listInfoPerApurItensRemunLocalItem.descFolha.instFinanc = ""
                                                                    listInfoPerApurItensRemunLocalItem.descFolha.nrDoc = ""
                                                                    listInfoPerApurItensRemunLocalItem.descFolha.observacao = ""
                                                                End If
                                                                listInfoPerApurItensRemunLocal.Add(listInfoPerApurItensRemunLocalItem)
                                                            End If

                                                        End If

                                                    End If

                                                End If
                                            Next
                                            ' Assigned after the whole item list has been scanned.
                                            ' A period with no qualifying items keeps an empty
                                            ' list rather than Nothing.
                                            listRemunPerApurLocalItem.listaInfoPerApurItensRemun = listInfoPerApurItensRemunLocal
                                            listRemunPerApurLocal.Add(listRemunPerApurLocalItem)
                                        End If
                                    Next
                                    ' In the same way, an establishment with no matching periods
                                    ' gets an empty list.
                                    newInfoPerApur.listaInfoPerApurRemunPerApur = listRemunPerApurLocal
                                    listInfoPerApur.Add(newInfoPerApur)

                                End If

                            Next
                            ' An empty list here means no establishment row matched this
                            ' demonstrative's CPF, ideDmDev and category.
                            newDev.listaInfoPerApur = listInfoPerApur
                            listDmDevLocal.Add(newDev)
                        End If
                        ' Runs on every pass of the demonstrative loop but always stores the same
                        ' list object, so after the loop it holds every accepted demonstrative.
                        ' When listDmDev is empty, this line never runs.
                        newAjuste.listaDmDev = listDmDevLocal
                    Next

                    ' Added whether or not any demonstrative was found for the CPF.
                    result.Add(newAjuste)
                Next

                ' Entries follow the row order of the CPF query, which has no ORDER BY.
                Return result
            End Using
        Catch ex As Exception
            ' Every failure, including the SingleOrDefault case above, ends here as a
            ' message box. Callers must handle a Nothing result.
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
