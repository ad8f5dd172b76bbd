' Builds, for the year held in [Shared].Ano, one record per CPF that nests statements,
' establishments, remunerations and remuneration items. All data is read up front by seven Dapper
' queries on one connection, each filtered by the same @Ano parameter. The rows are then joined in
' memory by nested loops keyed on CPF, worker ID and statement ID. Statements, establishments and
' rubrics on the multi-item path are deduplicated by key, so query row order decides which row
' survives. Any exception ends in a message box and an empty list.
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S1200Business


    ''' <summary>
    ''' Takes no arguments and reads its filters from [Shared]. The result is a new tree; the query
    ''' lists are only read, never changed.
    ''' </summary>
    Function BuscaCalculoAnualParcelaUnica() As List(Of S1200Mapping)
        Try
            ' The Using block disposes the connection once the tree is built or an exception
            ' leaves the block. All seven queries share this one connection.
            Using cn As SqlConnection = New Connection().banco
                Dim Retorno As New List(Of S1200Mapping)
                ' An anonymous object becomes the @Ano parameter for every query. Only the
                ' matricula text below takes another [Shared] value, and it is spliced into the
                ' SQL string.
                Dim parametros = New With {.Ano = [Shared].Ano}
                ' Returns the distinct CPFs that drive the outer loop. The WHERE test on
                ' Movimento.IDTipoCalculo discards rows where the LEFT JOIN found no month-12
                ' Movimento, so that join acts as an inner join here. NaoGerarEsocial, TIPMOVTO
                ' and TIPOPREV narrow the AFPAI07 rows further.
                Dim sql As String = "SELECT DISTINCT AFPAI09.CPF AS cpf FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND ItemESocial.Mes = 12 AND AFPAI16.CODVENDES = ItemESocial.CodVendes AND ItemESocial.IDTipoCalculo = 21 LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = 12 AND Movimento.MOVTO = AFPAI16.MOVTO WHERE AFPAI07.ANO = @Ano AND( Movimento.IDTipoCalculo IN (20, 21, 22)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22, 11) AND AFPAI07.TIPOPREV = 1"
                ' The Dapper arguments are the SQL, the parameters, no transaction and buffered =
                ' True. Buffering reads all rows before ToList copies them.
                Dim cpfList As List(Of S1200Mapping) = cn.Query(Of S1200Mapping)(sql, parametros, Nothing, True).ToList

                ' Other-employer rows come from tbinssemp through an INNER JOIN, so AFPAI07 rows
                ' without a match are dropped. tpInsc follows the CNPJ length: 14 characters gives
                ' 1, 11 gives 2, and any other length gives NULL.
                Dim sqlDdo As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, CASE WHEN LEN( tbinssemp.CNPJ) = 14 THEN 1 WHEN LEN( tbinssemp.CNPJ ) = 11 THEN 2 ELSE NULL END AS tpInsc, tbinssemp.CNPJ AS nrInsc, tbinssemp.CATEGORIA AS codCateg, tbinssemp.baseinss AS vlrRemunOE FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA INNER JOIN tbinssemp ON AFPAI07.CODEMP = tbinssemp.codemp AND AFPAI07.CODFIRMA = tbinssemp.codfirma AND AFPAI07.ANO = tbinssemp.ANO AND AFPAI07.MES = tbinssemp.MES AND AFPAI07.CHAPA = tbinssemp.chapa WHERE( AFPAI07.ANO = @Ano) AND AFPAI07.TIPOPREV = 1 ORDER BY AFPAI09.ID"
                Dim listaRemunOE As List(Of S1200RemunOutrEmpr) = cn.Query(Of S1200RemunOutrEmpr)(sqlDdo, parametros, Nothing, True).ToList

                ' Statement rows per CPF, worker, CHAPA, Movimento ID and category. Unlike the CPF
                ' query, this one does not filter on NaoGerarEsocial or TIPMOVTO. It joins
                ' Movimento on AFPAI07's company, firm and year instead of AFPAI16's.
                Dim sqlInf As String = "SELECT DISTINCT afpai09.CPF AS cpf, AFPAI09.ID AS IDTrabalhador, AFPAI16.CHAPA, Movimento.ID AS ideDmDev, AFPAI07.CategoriaEsocial AS codCateg FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND ItemESocial.Mes = 12 AND AFPAI16.CODVENDES = ItemESocial.CodVendes AND ItemESocial.IDTipoCalculo = 21 LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = 12 AND Movimento.MOVTO = AFPAI16.MOVTO WHERE AFPAI07.ANO = @Ano AND( Movimento.IDTipoCalculo IN (20, 21, 22)) AND AFPAI07.TIPOPREV = 1 ORDER BY AFPAI09.ID"
                Dim dmdevList As List(Of S1200Dmdev) = cn.Query(Of S1200Dmdev)(sqlInf, parametros, Nothing, True).ToList

                ' Establishment rows per CPF and statement. tpInsc is 1 only for a 14-character
                ' CGC and NULL otherwise. codLotacao takes the firm code. AFPAI02 is matched on
                ' company, firm, year and month, and there is no ORDER BY, so the row order is not
                ' fixed.
                Dim sqlInfoPerApur As String = "SELECT DISTINCT AFPAI09.cpf AS cpf, Movimento.id AS ideDmDev, afpai09.CHAPA, CASE WHEN LEN(AFPAI02.CGC) = 14 THEN 1 ELSE NULL END AS tpInsc, AFPAI02.CGC AS nrInsc, AFPAI02.CODFIRMA AS codLotacao FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND ItemESocial.Mes = 12 AND AFPAI16.CODVENDES = ItemESocial.CodVendes AND ItemESocial.IDTipoCalculo = 21 LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = 12 AND Movimento.MOVTO = AFPAI16.MOVTO LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI02.codfirma = AFPAI07.CODFIRMA AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES WHERE AFPAI07.ANO = @Ano AND( Movimento.IDTipoCalculo IN (20, 21, 22)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22, 11) AND AFPAI07.TIPOPREV = 1"
                Dim lista As List(Of S1200InfoPerApurIdeEstabLot) = cn.Query(Of S1200InfoPerApurIdeEstabLot)(sqlInfoPerApur, parametros, Nothing, True).ToList

                ' matricula appends "-" and the establishment code to CHAPA; for example, CHAPA
                ' 123 with code "01" gives "123-01". VALVENDES > 0 keeps only statements with at
                ' least one nonzero value, so a statement with only zero values gets no
                ' remuneration entries.
                Dim sqlRemunPerApur As String = "SELECT DISTINCT AFPAI09.cpf as cpf, AFPAI09.ID AS IDTrabalhador, Movimento.ID AS ideDmDev, CAST(AFPAI09.CHAPA AS nvarchar) + '-" & [Shared].CodigoEstabelecimento & "' AS matricula FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND ItemESocial.Mes = 12 AND AFPAI16.CODVENDES = ItemESocial.CodVendes AND ItemESocial.IDTipoCalculo = 21 LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = 12 AND Movimento.MOVTO = AFPAI16.MOVTO WHERE AFPAI07.ANO = @Ano AND ( Movimento.IDTipoCalculo IN (20, 21, 22)) AND AFPAI07.TIPOPREV = 1 AND AFPAI16.VALVENDES > 0 ORDER BY AFPAI09.ID"

                ' Remuneration rows differ by IDTrabalhador and matricula. One CPF with two worker
                ' IDs on the same statement therefore gives two rows.
                Dim listaRemunPerApur As List(Of S1200RemunPerApur) = cn.Query(Of S1200RemunPerApur)(sqlRemunPerApur, parametros, Nothing, True).ToList
                ' qtdRubr and fatorRubr both read AFPAI16.HVENDES, and indApurIR is a constant 0.
                ' ItemESocial.Deletado IS NULL is also true when the LEFT JOIN found no
                ' ItemESocial row, so such rows pass with NULL CodRubr and CodIncFGTS.
                Dim sqlInfoPerApurItensRemun As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI16.CHAPA, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI16.HVENDES AS qtdRubr, AFPAI16.HVENDES AS fatorRubr, AFPAI16.VALVENDES AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria,  ItemESocial.CodIncFGTS FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND ItemESocial.Mes = 12 AND AFPAI16.CODVENDES = ItemESocial.CodVendes AND ItemESocial.IDTipoCalculo = 21 LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = 12 AND Movimento.MOVTO = AFPAI16.MOVTO  WHERE AFPAI07.ANO = @Ano AND( Movimento.IDTipoCalculo IN (20, 21, 22)) AND AFPAI07.TIPOPREV = 1 AND AFPAI16.VALVENDES > 0 AND ItemESocial.Deletado IS NULL ORDER BY AFPAI09.ID"
                Dim listaItensRemuneracao As List(Of S1200InfoPerApurItensRemun) = cn.Query(Of S1200InfoPerApurItensRemun)(sqlInfoPerApurItensRemun, parametros, Nothing, True).ToList
                ' grauExp maps OCORRENCIA codes in pairs: '00', '01' and '05' give 1; '02' or '06'
                ' give 2; '03' or '07' give 3; '04' or '08' give 4; any other code gives NULL. For
                ' example, '06' yields 2.
                Dim sqlRemunPerAp As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, Movimento.id AS ideDmDev, CASE WHEN AFPAI07.OCORRENCIA = '00' OR AFPAI07.OCORRENCIA = '01' OR AFPAI07.OCORRENCIA = '05' THEN 1 WHEN AFPAI07.OCORRENCIA = '02' OR AFPAI07.OCORRENCIA = '06' THEN 2 WHEN AFPAI07.OCORRENCIA = '03' OR AFPAI07.OCORRENCIA = '07' THEN 3 WHEN AFPAI07.OCORRENCIA = '04' OR AFPAI07.OCORRENCIA = '08' THEN 4 ELSE NULL END AS grauExp FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND ItemESocial.Mes = 12 AND AFPAI16.CODVENDES = ItemESocial.CodVendes AND ItemESocial.IDTipoCalculo = 21 LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = 12 AND Movimento.MOVTO = AFPAI16.MOVTO  WHERE AFPAI07.ANO = @Ano AND( Movimento.IDTipoCalculo IN (20, 21, 22)) AND AFPAI07.TIPOPREV = 1 ORDER BY AFPAI09.ID"
                Dim listaRemPerApurGrauExp As List(Of S1200RemunPerApur) = cn.Query(Of S1200RemunPerApur)(sqlRemunPerAp, parametros, Nothing, True).ToList

                ' DMDEV

                For Each c As S1200Mapping In cpfList
                    ' Each CPF gets a fresh record, and nothing from the query row is reused
                    ' except the CPF itself.
                    Dim cpfListItem As New S1200Mapping
                    cpfListItem.cpf = c.cpf
                    cpfListItem.nome = BuscaNomeFolhaCpf(c.cpf)
                    ' indApuracao is fixed at 2, and perApur is the bare year from [Shared].Ano.
                    cpfListItem.indApuracao = 2
                    cpfListItem.perApur = [Shared].Ano
                    Dim listaDmDevCpf As New List(Of S1200Dmdev)

                    ' Every level scans its whole source list for each parent, so the work grows
                    ' with the product of the list sizes.
                    For Each d In dmdevList

                        Dim DmDevListItem As New S1200Dmdev

                        ' Only the first dmdev row for each statement ID is kept per CPF. A second
                        ' row for the same statement with another codCateg is dropped, so codCateg
                        ' comes from the first row in AFPAI09.ID order.
                        If d.cpf = c.cpf And listaDmDevCpf.Where(Function(ddlist) ddlist.ideDmDev = d.ideDmDev).Count() = 0 Then

                            DmDevListItem.cpf = c.cpf
                            DmDevListItem.ideDmDev = d.ideDmDev
                            DmDevListItem.codCateg = d.codCateg
                            ' BuscaMovimento runs once for each statement kept, not once for each
                            ' row read.
                            DmDevListItem.dtPgto = BuscaMovimento(d.ideDmDev)

                            Dim lotList As New List(Of S1200InfoPerApurIdeEstabLot)

                            For Each lot In lista


                                Dim InfoPerApurIdeEstabLotListItem As New S1200InfoPerApurIdeEstabLot

                                ' Only the first establishment row per statement is kept. Because
                                ' that query has no ORDER BY, which row is first is up to the
                                ' database when several AFPAI02 rows match.
                                If lot.cpf = c.cpf And d.ideDmDev = lot.ideDmDev And lotList.Where(Function(ptx) ptx.ideDmDev = lot.ideDmDev).Count() = 0 Then

                                    InfoPerApurIdeEstabLotListItem.cpf = c.cpf
                                    InfoPerApurIdeEstabLotListItem.ideDmDev = d.ideDmDev
                                    InfoPerApurIdeEstabLotListItem.tpInsc = lot.tpInsc
                                    InfoPerApurIdeEstabLotListItem.nrInsc = lot.nrInsc
                                    InfoPerApurIdeEstabLotListItem.codLotacao = lot.codLotacao

                                    Dim remunList As New List(Of S1200RemunPerApur)

                                    For Each rmn In listaRemunPerApur

                                        Dim remunListItem As New S1200RemunPerApur

                                        ' Remuneration rows are matched by CPF and statement but
                                        ' are not deduplicated. Every matching row adds its own
                                        ' entry under this establishment.
                                        If rmn.cpf = c.cpf And rmn.ideDmDev = d.ideDmDev Then

                                            remunListItem.IDTrabalhador = rmn.IDTrabalhador
                                            remunListItem.ideDmDev = rmn.ideDmDev
                                            remunListItem.matricula = rmn.matricula

                                            Dim itensRemuneracao As New List(Of S1200InfoPerApurItensRemun)


                                            For Each irm In listaItensRemuneracao

                                                Dim itensRemuneracaoItem As New S1200InfoPerApurItensRemun

                                                ' Items are matched by worker ID and statement, not
                                                ' by CPF. This links them to the remuneration row
                                                ' through IDTrabalhador.
                                                If irm.IDTrabalhador = rmn.IDTrabalhador And irm.ideDmDev = rmn.ideDmDev Then
                                                    ' The count covers this worker's rows with this
                                                    ' statement ID in the whole list, and picks the
                                                    ' single-item or multi-item path.
                                                    Dim contItensD As Integer = listaItensRemuneracao.Where(Function(remunList2) remunList2.ideDmDev = irm.ideDmDev And remunList2.IDTrabalhador = irm.IDTrabalhador).Count()
                                                    ' A single item takes the simple path. Items for
                                                    ' categories 20, 12, 19 and 2 are added only when
                                                    ' CodIncFGTS is "00"; otherwise that worker's
                                                    ' statement ends with no items.
                                                    If contItensD = 1 Then
                                                        If irm.categoria = 20 Or irm.categoria = 12 Or irm.categoria = 19 Or irm.categoria = 2 Then

                                                            If irm.CodIncFGTS = "00" Then
                                                                itensRemuneracaoItem.IDTrabalhador = irm.IDTrabalhador
                                                                itensRemuneracaoItem.ideDmDev = irm.ideDmDev
                                                                itensRemuneracaoItem.codRubr = irm.codRubr
                                                                itensRemuneracaoItem.ideTabRubr = irm.ideTabRubr
                                                                ' FormatDecimalPlaces is applied with 2 to quantity,
                                                                ' factor and value alike.
                                                                itensRemuneracaoItem.qtdRubr = FormatDecimalPlaces(irm.qtdRubr, 2)
                                                                itensRemuneracaoItem.fatorRubr = FormatDecimalPlaces(irm.fatorRubr, 2)
                                                                itensRemuneracaoItem.vrRubr = FormatDecimalPlaces(irm.vrRubr, 2)
                                                                itensRemuneracaoItem.indApurIR = irm.indApurIR

                                                                itensRemuneracao.Add(itensRemuneracaoItem)
                                                            End If

                                                        Else


                                                            If irm.categoria <> 20 Or irm.categoria <> 12 Or irm.categoria <> 19 Or irm.categoria <> 2 Then
                                                                itensRemuneracaoItem.IDTrabalhador = irm.IDTrabalhador
                                                                itensRemuneracaoItem.ideDmDev = irm.ideDmDev
                                                                itensRemuneracaoItem.codRubr = irm.codRubr
                                                                itensRemuneracaoItem.ideTabRubr = irm.ideTabRubr
                                                                itensRemuneracaoItem.qtdRubr = FormatDecimalPlaces(irm.qtdRubr, 2)
                                                                itensRemuneracaoItem.fatorRubr = FormatDecimalPlaces(irm.fatorRubr, 2)
                                                                itensRemuneracaoItem.vrRubr = FormatDecimalPlaces(irm.vrRubr, 2)
                                                                itensRemuneracaoItem.indApurIR = irm.indApurIR

                                                                itensRemuneracao.Add(itensRemuneracaoItem)
                                                            End If

                                                        End If


                                                    ElseIf contItensD > 1 Then


                                                        ' On the multi-item path, the worker's full item set
                                                        ' for this statement is gathered again for each item
                                                        ' visited.
                                                        Dim itensRemuneracaoMaiorQUm1 As List(Of S1200InfoPerApurItensRemun) = listaItensRemuneracao.Where(Function(remunList2) remunList2.ideDmDev = irm.ideDmDev And remunList2.IDTrabalhador = irm.IDTrabalhador).ToList
                                                        ' The items must share one category. Two distinct
                                                        ' categories make SingleOrDefault throw, and the
                                                        ' whole call returns an empty list after the message
                                                        ' box.
                                                        Dim categoria As Integer = itensRemuneracaoMaiorQUm1.Select(Function(x) x.categoria).Distinct().SingleOrDefault()
                                                        If categoria = 20 Or categoria = 12 Or categoria = 19 Or categoria = 2 Then
                                                            ' The current item is looked up again by codRubr
                                                            ' within its set. Two items with the same codRubr
                                                            ' but different values survive DISTINCT and make
                                                            ' SingleOrDefault throw.
                                                            Dim codRubrAComparar As S1200InfoPerApurItensRemun = itensRemuneracaoMaiorQUm1.Where(Function(PrimeiraRubricaComparar) PrimeiraRubricaComparar.codRubr = irm.codRubr).SingleOrDefault()

                                                            ' This count checks the items already collected for
                                                            ' this remuneration. Each codRubr is therefore added
                                                            ' once, when it is first visited.
                                                            Dim contItensD2__ As Integer = itensRemuneracao.Where(Function(ptx) ptx.codRubr = irm.codRubr).Count()
                                                            If contItensD2__ = 0 Then

                                                                itensRemuneracaoItem.IDTrabalhador = codRubrAComparar.IDTrabalhador
                                                                itensRemuneracaoItem.ideDmDev = codRubrAComparar.ideDmDev
                                                                itensRemuneracaoItem.codRubr = codRubrAComparar.codRubr
                                                                itensRemuneracaoItem.ideTabRubr = codRubrAComparar.ideTabRubr
                                                                itensRemuneracaoItem.qtdRubr = FormatDecimalPlaces(codRubrAComparar.qtdRubr, 2)
                                                                itensRemuneracaoItem.fatorRubr = FormatDecimalPlaces(codRubrAComparar.fatorRubr, 2)
                                                                itensRemuneracaoItem.vrRubr = FormatDecimalPlaces(codRubrAComparar.vrRubr, 2)
                                                                itensRemuneracaoItem.indApurIR = codRubrAComparar.indApurIR


                                                                itensRemuneracao.Add(itensRemuneracaoItem)
                                                            End If

                                                        Else

                                                            ' Other categories follow the same lookup and
                                                            ' codRubr check. On this path CodIncFGTS is never
                                                            ' tested for any category.
                                                            Dim codRubrAComparar As S1200InfoPerApurItensRemun = itensRemuneracaoMaiorQUm1.Where(Function(SegundaRubricaComparar) SegundaRubricaComparar.codRubr = irm.codRubr).SingleOrDefault()
                                                            Dim contItensD2__ As Integer = itensRemuneracao.Where(Function(ptx) ptx.codRubr = irm.codRubr).Count()
                                                            If contItensD2__ = 0 Then

                                                                itensRemuneracaoItem.IDTrabalhador = codRubrAComparar.IDTrabalhador
                                                                itensRemuneracaoItem.ideDmDev = codRubrAComparar.ideDmDev
                                                                itensRemuneracaoItem.codRubr = codRubrAComparar.codRubr
                                                                itensRemuneracaoItem.ideTabRubr = codRubrAComparar.ideTabRubr
                                                                itensRemuneracaoItem.qtdRubr = FormatDecimalPlaces(codRubrAComparar.qtdRubr, 2)
                                                                itensRemuneracaoItem.fatorRubr = FormatDecimalPlaces(codRubrAComparar.fatorRubr, 2)
                                                                itensRemuneracaoItem.vrRubr = FormatDecimalPlaces(codRubrAComparar.vrRubr, 2)
                                                                itensRemuneracaoItem.indApurIR = codRubrAComparar.indApurIR


                                                                itensRemuneracao.Add(itensRemuneracaoItem)

                                                            End If
                                                        End If
                                                    End If
                                                End If

                                            Next

                                            ' The grade is looked up by worker and statement. No
                                            ' row leaves the grade at its default through the
                                            ' blank record, and more than one row for the worker
                                            ' and statement makes SingleOrDefault throw, so the
                                            ' whole call returns an empty list.
                                            remunListItem.grauExp = listaRemPerApurGrauExp.Where(Function(ptx) ptx.IDTrabalhador = rmn.IDTrabalhador And ptx.ideDmDev = rmn.ideDmDev).DefaultIfEmpty(New S1200RemunPerApur).SingleOrDefault.grauExp


                                            ' The item list belongs to this remuneration entry
                                            ' alone, and a new list is built for each matching
                                            ' remuneration row.
                                            remunListItem.listaInfoPerApurItensRemun = itensRemuneracao

                                            remunList.Add(remunListItem)
                                        End If

                                    Next

                                    ' An establishment is added even when no remuneration row
                                    ' matched, and then carries an empty list.
                                    InfoPerApurIdeEstabLotListItem.listaRemunPerApur = remunList

                                    lotList.Add(InfoPerApurIdeEstabLotListItem)

                                End If

                            Next

                            ' A statement is added even when no establishment row matched, and
                            ' then carries an empty list.
                            DmDevListItem.listaInfoPerApurIdeEstabLot = lotList

                            listaDmDevCpf.Add(DmDevListItem)

                        End If
                        ' This is assigned on every pass over dmdevList, so a CPF with no
                        ' statements still gets an empty list. If dmdevList itself is empty, the
                        ' assignment never runs and the property keeps its default.
                        cpfListItem.listaDmDev = listaDmDevCpf

                    Next

                    ' Every CPF from the first query is returned, whether or not any statement
                    ' matched it.
                    Retorno.Add(cpfListItem)

                Next
                ' The return leaves the Using block, which disposes the connection first.
                Return Retorno
            End Using

        Catch ex As Exception
            ' Any failure, whether in a query, a lookup or a SingleOrDefault, shows the full
            ' exception text in a modal message box.
            MsgBox(ex.ToString())
            ' Callers get an empty list here, which looks the same as a year with no matching
            ' CPFs.
            Return New List(Of S1200Mapping)
        End Try

    End Function

End Class
