' Builds the annual list of S1200Mapping records for workers with movements of calculation type 21
' in the year held in Shared.Ano. Seven parameterised queries run over one connection, each loaded
' fully into memory. Nested loops then assemble a tree for each CPF: statements (ideDmDev),
' establishment entries, remuneration entries and rubric items, matched on CPF, worker ID,
' statement ID, category and registration number. A level that ends up empty is dropped, so a CPF
' is returned only when it has at least one statement carrying items. Any exception shows a
' message box and yields an empty list.
Imports BraleLio.XmlManager
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Dapper
Partial Public Class S1200Business
    ''' <summary>
    ''' Returns one S1200Mapping for each qualifying CPF. BuscaNomeFolhaCpf and
    ''' RetornaIndMvFuncionario are called once for each CPF found by the first query.
    ''' </summary>
    Public Function BuscaCalculoAnualTipoCalculo21() As List(Of S1200Mapping)
        Try
            ' The connection comes from the banco member of a new Connection and is disposed at
            ' End Using, whether the method returns normally or throws into the Catch below.
            Using db As SqlConnection = New Connection().banco
                Dim listaS1200 As New List(Of S1200Mapping)
                ' Dapper binds the anonymous object's ano property to @ano. The same object is
                ' reused by every query, so all seven read the same year.
                Dim parametros = New With {.ano = [Shared].Ano}
                ' The WHERE test on Movimento.IDTipoCalculo drops rows where the LEFT JOIN found
                ' no Movimento, so in effect only CPFs with a type 21 movement survive. TIPOPREV,
                ' NaoGerarEsocial, ATIVID and TIPMOVTO narrow the set further, and DISTINCT leaves
                ' one row per CPF.
                Dim query As String = "SELECT DISTINCT afpai09.CPF AS cpf " & _
"FROM AFPAI07 " & _
"LEFT JOIN AFPAI09 " & _
"ON AFPAI07.CODEMP = AFPAI09.CODEMP " & _
"AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA " & _
"AND AFPAI07.CHAPA = AFPAI09.CHAPA " & _
"LEFT JOIN AFPAI16 " & _
"ON AFPAI07.CODEMP = AFPAI16.CODEMP " & _
"AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA " & _
"AND AFPAI07.ANO = AFPAI16.ANO " & _
"AND AFPAI07.MES = AFPAI16.MES " & _
"AND AFPAI07.CHAPA = AFPAI16.CHAPA " & _
"LEFT JOIN ItemESocial " & _
"ON AFPAI16.CODEMP = ItemESocial.CodEmp " & _
"AND AFPAI16.CODFIRMA = ItemESocial.CodFirma " & _
"AND AFPAI16.ANO = ItemESocial.Ano " & _
"AND AFPAI16.MES = ItemESocial.Mes " & _
"AND AFPAI16.CODVENDES = ItemESocial.CodVendes " & _
"LEFT JOIN Movimento " & _
"ON Movimento.CodEmp = AFPAI16.CODEMP " & _
"AND Movimento.CodFirma = AFPAI16.CODFIRMA " & _
"AND Movimento.ANO = AFPAI16.ANO " & _
"AND Movimento.Mes = AFPAI16.MES " & _
"AND Movimento.MOVTO = AFPAI16.MOVTO " & _
"AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo " & _
"WHERE AFPAI07.ANO = @ano AND AFPAI07.TIPOPREV = 1 " & _
"AND ( Movimento.IDTipoCalculo IN ( 21 ) )  AND AFpai07.NaoGerarEsocial = 0 AND afpai07.ATIVID <> 1 AND AFPAI07.TIPMOVTO IN( 1, 2, 8, 13, 20, 22)"
                ' Only the cpf column is selected, so every other S1200Mapping property of these
                ' rows keeps its default. They serve only as the driving CPF list for the loop
                ' below.
                Dim listaCpf As List(Of S1200Mapping) = db.Query(Of S1200Mapping)(query, parametros).ToList()

                ' Remuneration from other employers. tpInsc is 1 for a 14-character CNPJ, 2 for an
                ' 11-character one, and NULL otherwise. The INNER JOIN keeps only months with a
                ' tbinssemp row, and this query has no calculation-type filter.
                Dim queryRemunEmpregoAnterior As String = "SELECT AFPAI09.CPF, AFPAI09.CHAPA, " & _
"CASE WHEN LEN( tbinssemp.CNPJ) = 14 THEN 1 WHEN LEN( tbinssemp.CNPJ ) = 11 THEN 2 ELSE NULL END AS tpInsc, " & _
"tbinssemp.CNPJ AS nrInsc, tbinssemp.CATEGORIA AS codCateg, tbinssemp.baseinss AS vlrRemunOE " & _
"FROM AFPAI07 " & _
"LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " & _
"INNER JOIN tbinssemp ON AFPAI07.CODEMP = tbinssemp.codemp AND AFPAI07.CODFIRMA = tbinssemp.codfirma AND AFPAI07.ANO = tbinssemp.ANO AND AFPAI07.MES = tbinssemp.MES AND AFPAI07.CHAPA = tbinssemp.chapa " & _
"WHERE( AFPAI07.ANO = @ano) AND AFPAI07.CategoriaEsocial NOT IN (301,303,305,307)"

                ' Rows are later picked by cpf, so the CPF column must map onto that property by
                ' name.
                Dim listaRemunOutrasEmpresas As List(Of S1200RemunOutrEmpr) = db.Query(Of S1200RemunOutrEmpr)(queryRemunEmpregoAnterior, parametros).ToList

                ' Candidate statements, one row per distinct combination of CPF, Movimento ID
                ' (used as ideDmDev), worker ID and eSocial category. Rows with a NULL category
                ' are excluded.
                Dim queryDmDev As String = "SELECT DISTINCT AFPAI09.CPF AS CPF, " & _
"Movimento.ID AS ideDmDev, AFPAI09.ID as IDTrabalhador, AFPAI07.CategoriaEsocial AS codCateg " & _
"FROM AFPAI07 " & _
"LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA " & _
"AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA " & _
"AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp " & _
"AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes " & _
"LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo " & _
"WHERE AFPAI07.ANO = @ano AND AFPAI07.TIPOPREV = 1 AND AFPAI07.NaoGerarEsocial = 0 AND ( Movimento.IDTipoCalculo IN (21)) AND  AFPAI07.CategoriaEsocial is not null"
                ' A worker with several type 21 movements, or several categories, produces several
                ' rows here. The loop below turns each distinct CPF and ideDmDev pair into at most
                ' one statement.
                Dim listaDMDEV As List(Of S1200Dmdev) = db.Query(Of S1200Dmdev)(queryDmDev, parametros).ToList
                Dim listaDMDEVOriginal As New List(Of S1200Dmdev)
                listaDMDEVOriginal.AddRange(listaDMDEV)

                ' Establishment data. tpInsc is 1 only for a 14-character CGC, and codLotacao is
                ' the constant 1. Movimento is joined on company, firm, year and month only,
                ' without the worker key, so any type 21 movement of that month pairs with the
                ' worker.
                Dim queryInfoPerApur As String = "SELECT DISTINCT AFPAI09.cpf AS cpf, AFPAI09.ID as IDTrabalhador, " & _
"Movimento.id AS ideDmDev, AFPAI07.CategoriaEsocial, CASE WHEN LEN(AFPAI02.CGC) = 14 THEN 1 ELSE NULL END AS tpInsc, AFPAI02.CGC AS nrInsc, 1 AS codLotacao " & _
"FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.Ano = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI02.codfirma = AFPAI07.CODFIRMA AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES WHERE AFPAI07.ANO = @ano AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPOPREV = 1 AND AFPAI07.TIPMOVTO IN(1, 2, 8, 13, 20, 22) AND AFPAI07.CategoriaEsocial IS NOT NULL AND Movimento.IDTipoCalculo IN (21)"
                ' Entries are matched later on CPF, ideDmDev and categoriaEsocial. That is why
                ' CategoriaEsocial is selected without an alias.
                Dim listaInfoPerApurIdeEstabLot As List(Of S1200InfoPerApurIdeEstabLot) = db.Query(Of S1200InfoPerApurIdeEstabLot)(queryInfoPerApur, parametros).ToList

                ' matricula is the worker's CHAPA, a hyphen and Shared.CodigoEstabelecimento. The
                ' establishment code is inserted into the SQL text when the string is built, for
                ' example CHAPA 123 with code 5 gives 123-5.
                Dim queryRemunPerApur As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, " & _
"AFPAI09.CPF, Movimento.ID AS ideDmDev, afpai07.categoriaEsocial AS codCateg, " & _
"CAST(AFPAI09.CHAPA AS nvarchar) + '-" & [Shared].CodigoEstabelecimento & "' AS matricula, AFPAI02.CGC AS nrInsc " & _
"FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES INNER JOIN Movimento ON Movimento.CODEMP = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.MES = AFPAI07.MES LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA AND Movimento.Movto = AFPAI16.MOVTO " & _
"WHERE ( AFPAI07.ANO = @ano) AND AFPAI07.NaoGerarEsocial = 0 AND ( Movimento.IDTipoCalculo IN (21) ) AND AFPAI07.TIPOPREV = 1 AND afpai07.ativid <> 1"
                Dim listaRemunPerApur As List(Of S1200RemunPerApur) = db.Query(Of S1200RemunPerApur)(queryRemunPerApur, parametros).ToList

                Dim queryInfoPerApurItensRemun As String = "SELECT AFPAI09.cpf, AFPAI09.ID AS IDTrabalhador, afpai07.categoriaEsocial, AFPAI16.CHAPA, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, " & _
"AFPAI16.HVENDES AS qtdRubr, AFPAI16.HVENDES AS fatorRubr, AFPAI16.VALVENDES AS vrRubr, 0  AS indApurIR, afpai07.CATEGORIA as categoria, ItemESocial.CodIncFGTS " & _
"FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo " & _
"WHERE AFPAI07.ANO = @ano AND AFPAI07.TIPOPREV = 1 AND (Movimento.IDTipoCalculo IN (21))  and AFPAI16.VALVENDES > 0 " & _
"ORDER BY AFPAI09.ID, ItemESocial.CodRubr"
                Dim listaInfoPerApurItensRemun As List(Of S1200InfoPerApurItensRemun) = db.Query(Of S1200InfoPerApurItensRemun)(queryInfoPerApurItensRemun, parametros).ToList

                ' grauExp maps OCORRENCIA codes to levels: 00, 01 and 05 give 1; 02 and 06 give 2;
                ' 03 and 07 give 3; 04 and 08 give 4. Any other code gives NULL. This query has no
                ' calculation-type filter.
                Dim queryRemunPerApurTipo15 As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, Movimento.id AS ideDmDev, " & _
"CASE WHEN AFPAI07.OCORRENCIA = '00' OR AFPAI07.OCORRENCIA = '01' OR AFPAI07.OCORRENCIA = '05' THEN 1 " & _
"WHEN AFPAI07.OCORRENCIA = '02' OR AFPAI07.OCORRENCIA = '06' THEN 2 " & _
"WHEN AFPAI07.OCORRENCIA = '03' OR AFPAI07.OCORRENCIA = '07' THEN 3 " & _
"WHEN AFPAI07.OCORRENCIA = '04' OR AFPAI07.OCORRENCIA = '08' THEN 4 " & _
"ELSE NULL END AS grauExp " & _
"FROM AFPAI07 " & _
"LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " & _
"LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES " & _
"LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA " & _
"INNER JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes " & _
"INNER JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES " & _
"WHERE( AFPAI07.ANO = @ano) AND AFPAI07.TIPOPREV = 1 ORDER BY AFPAI09.ID"
                Dim listaRemunPerApurTipo15 As List(Of S1200RemunPerApur) = db.Query(Of S1200RemunPerApur)(queryRemunPerApurTipo15, parametros).ToList
                For Each itemCpf In listaCpf
                    Dim cpf As New S1200Mapping
                    cpf.cpf = itemCpf.cpf
                    ' Trim is called on the returned name, so the name lookup must not return
                    ' Nothing or the outer Catch ends the whole run.
                    cpf.nome = BuscaNomeFolhaCpf(itemCpf.cpf).Trim
                    ' indApuracao 2 marks the record as annual, and perApur carries the year
                    ' alone.
                    cpf.indApuracao = 2
                    cpf.perApur = [Shared].Ano
                    cpf.indMV = RetornaIndMvFuncionario(itemCpf.cpf)
                    ' Other-employer rows are attached only when indMV, converted by
                    ' IntegerToString, is non-empty. Otherwise listaRemunOutrEmpr is left unset.
                    If Not String.IsNullOrEmpty(cpf.indMV.IntegerToString) Then
                        Dim lista As New List(Of S1200RemunOutrEmpr)
                        For Each itemRemunOutrEmpresa In listaRemunOutrasEmpresas
                            If itemRemunOutrEmpresa.cpf = itemCpf.cpf Then
                                Dim novoItem As New S1200RemunOutrEmpr
                                novoItem.tpInsc = itemRemunOutrEmpresa.tpInsc
                                novoItem.nrInsc = itemRemunOutrEmpresa.nrInsc
                                novoItem.codCateg = itemRemunOutrEmpresa.codCateg
                                ' The remuneration value is rounded to two decimal places by
                                ' FormatDecimalPlaces. The other copied fields are taken
                                ' unchanged.
                                novoItem.vlrRemunOE = itemRemunOutrEmpresa.vlrRemunOE.FormatDecimalPlaces(2)
                                lista.Add(novoItem)
                            End If
                        Next
                        cpf.listaRemunOutrEmpr = lista
                    End If


                    Dim listaDmDevDoCPF As New List(Of S1200Dmdev)

                    For Each itemDMDEV In listaDMDEVOriginal
                        ' Counts how many statements with the same CPF and ideDmDev were already
                        ' accepted. A second row for the same pair, for example with another
                        ' category, is therefore skipped once the first has been added.
                        Dim totalDmDev = listaDmDevDoCPF.Where(Function(x) (x.cpf = itemDMDEV.cpf) And (x.ideDmDev = itemDMDEV.ideDmDev)).Count

                        ' Both conditions are needed: the row must belong to this CPF, and its
                        ' statement must not be accepted yet.
                        If (cpf.cpf = itemDMDEV.cpf) And totalDmDev = 0 Then
                            Dim dmDev As New S1200Dmdev

                            dmDev.cpf = itemCpf.cpf
                            dmDev.ideDmDev = itemDMDEV.ideDmDev
                            dmDev.codCateg = itemDMDEV.codCateg


                            ' Establishment entries for this statement only. A new list is created
                            ' for each statement.
                            Dim infoestablot As New List(Of S1200InfoPerApurIdeEstabLot)

                            For Each itemEstabLot In listaInfoPerApurIdeEstabLot
                                Dim totalPerApurIdeEstabLot = infoestablot.Where(Function(x) (x.cpf = itemCpf.cpf)).Count
                                ' An establishment row attaches only when CPF, statement ID and
                                ' eSocial category all equal the statement's values.
                                If itemEstabLot.cpf = cpf.cpf And dmDev.ideDmDev = itemEstabLot.ideDmDev And (dmDev.codCateg = itemEstabLot.categoriaEsocial) Then
                                    Dim novoitem As New S1200InfoPerApurIdeEstabLot

                                    novoitem.cpf = itemCpf.cpf
                                    novoitem.IDTrabalhador = itemEstabLot.IDTrabalhador
                                    novoitem.categoriaEsocial = itemEstabLot.categoriaEsocial
                                    novoitem.ideDmDev = itemDMDEV.ideDmDev
                                    novoitem.tpInsc = itemEstabLot.tpInsc
                                    novoitem.nrInsc = itemEstabLot.nrInsc
                                    novoitem.codLotacao = itemEstabLot.codLotacao
                                    novoitem.qtdDiasAv = itemEstabLot.qtdDiasAv

                                    Dim remunPerApurList As New List(Of S1200RemunPerApur)
                                    For Each itmRemunPerApur In listaRemunPerApur
                                        Dim totalRemunPerApur = remunPerApurList.Where(Function(x) (x.cpf = itemCpf.cpf)).Count
                                        ' Matching also requires the row's nrInsc to equal the
                                        ' establishment's, so a row from another establishment of
                                        ' the same worker is not attached here.
                                        If cpf.cpf = itmRemunPerApur.cpf And dmDev.ideDmDev = itmRemunPerApur.ideDmDev And itmRemunPerApur.nrInsc = novoitem.nrInsc And totalRemunPerApur = 0 Then
                                            Dim novoitemRemunPerApur As New S1200RemunPerApur
                                            novoitemRemunPerApur.IDTrabalhador = itmRemunPerApur.IDTrabalhador
                                            novoitemRemunPerApur.ideDmDev = itmRemunPerApur.ideDmDev
                                            novoitemRemunPerApur.matricula = itmRemunPerApur.matricula

                                            ' Rubric items collected for this remuneration entry.
                                            ' The summary branches below check this list so that
                                            ' they add a rubric only once.
                                            Dim infoPerApurItemRemun2 As New List(Of S1200InfoPerApurItensRemun)
                                            For Each itemInfoPerApur In listaInfoPerApurItensRemun
                                                ' Items are filtered by worker ID and ideDmDev from
                                                ' the remuneration entry and by the statement's
                                                ' category, not only by CPF.
                                                If itemInfoPerApur.cpf = cpf.cpf And itemInfoPerApur.IDTrabalhador = novoitemRemunPerApur.IDTrabalhador And itemInfoPerApur.ideDmDev = novoitemRemunPerApur.ideDmDev And dmDev.codCateg = itemInfoPerApur.categoriaEsocial Then

                                                    ' Counts all items of this CPF, worker and statement
                                                    ' across the full item list, ignoring category. This
                                                    ' count chooses between copying a single item and
                                                    ' keeping only one summary rubric.
                                                    Dim qtdRubricasEmFallha = listaInfoPerApurItensRemun.Where(Function(x) (x.cpf = itemInfoPerApur.cpf) And (x.IDTrabalhador = itemInfoPerApur.IDTrabalhador) And (x.ideDmDev = itemInfoPerApur.ideDmDev)).Count
                                                    ' With exactly one item, it is copied as is, with
                                                    ' quantity, factor and value rounded to two
                                                    ' decimals.
                                                    If qtdRubricasEmFallha = 1 Then
                                                        Dim novoItemInfoPerApurIten As New S1200InfoPerApurItensRemun
                                                        novoItemInfoPerApurIten.IDTrabalhador = itemInfoPerApur.IDTrabalhador
                                                        novoItemInfoPerApurIten.ideDmDev = itemInfoPerApur.ideDmDev
                                                        novoItemInfoPerApurIten.codRubr = itemInfoPerApur.codRubr
                                                        novoItemInfoPerApurIten.ideTabRubr = itemInfoPerApur.ideTabRubr
                                                        novoItemInfoPerApurIten.qtdRubr = itemInfoPerApur.qtdRubr.FormatDecimalPlaces(2)
                                                        novoItemInfoPerApurIten.fatorRubr = itemInfoPerApur.fatorRubr.FormatDecimalPlaces(2)
                                                        novoItemInfoPerApurIten.vrRubr = itemInfoPerApur.vrRubr.FormatDecimalPlaces(2)
                                                        novoItemInfoPerApurIten.indApurIR = itemInfoPerApur.indApurIR
                                                        ' For natRubr 9253, a descFolha block is added with
                                                        ' tpDesc 1 and empty instFinanc and nrDoc.
                                                        ' observacao is set to an empty string only when the
                                                        ' source row has a non-empty one.
                                                        If itemInfoPerApur.natRubr = "9253" Then
                                                            novoItemInfoPerApurIten.descFolha = New S1200InfoPerApurItensRemunDescFolha
                                                            novoItemInfoPerApurIten.descFolha.tpDesc = 1
                                                            novoItemInfoPerApurIten.descFolha.instFinanc = ""
                                                            novoItemInfoPerApurIten.descFolha.nrDoc = ""
                                                            If Not String.IsNullOrEmpty(itemInfoPerApur.descFolha.observacao) Then
                                                                novoItemInfoPerApurIten.descFolha.observacao = ""
                                                            End If
                                                        End If
                                                        infoPerApurItemRemun2.Add(novoItemInfoPerApurIten)
                                                    ElseIf qtdRubricasEmFallha > 1 Then
                                                        ' With several items, the whole group is gathered so
                                                        ' that one summary rubric can be chosen from it.
                                                        Dim itensInfoPerApur = listaInfoPerApurItensRemun.Where(Function(x) (x.cpf = itemInfoPerApur.cpf) And (x.IDTrabalhador = itemInfoPerApur.IDTrabalhador) And (x.ideDmDev = itemInfoPerApur.ideDmDev)).ToList
                                                        ' Distinct plus SingleOrDefault expects a single
                                                        ' CATEGORIA value in the group. Two different values
                                                        ' throw InvalidOperationException, which the outer
                                                        ' Catch turns into an empty result.
                                                        Dim categoria As Integer = (From x In itensInfoPerApur
                                                                         Select cat = x.categoria
                                                                         ).Distinct.SingleOrDefault
                                                        ' Categories 20, 12, 19, 2 and 21 keep only rubric
                                                        ' 9101. Every other category keeps only rubric 9104.
                                                        ' For example, items 9101 and 9201 under category 12
                                                        ' leave just the 9101 copy.
                                                        If categoria = 20 Or categoria = 12 Or categoria = 19 Or categoria = 2 Or categoria = 21 Then
                                                            ' SingleOrDefault expects at most one "9101" item
                                                            ' per worker and statement. A second one throws
                                                            ' InvalidOperationException. If there is none, item1
                                                            ' is Nothing and no summary item is added. A throw
                                                            ' makes the outer Catch end the whole run with
                                                            ' an empty list.
                                                            Dim item1 = itensInfoPerApur.Where(Function(x) (x.cpf = itemInfoPerApur.cpf) And (x.IDTrabalhador = itemInfoPerApur.IDTrabalhador) And (x.ideDmDev = itemInfoPerApur.ideDmDev) And (x.codRubr = "9101")).SingleOrDefault
                                                            Dim itemJaAdicionado = infoPerApurItemRemun2.Where(Function(x) (x.cpf = itemInfoPerApur.cpf) And (x.IDTrabalhador = itemInfoPerApur.IDTrabalhador) And (x.ideDmDev = itemInfoPerApur.ideDmDev) And (x.codRubr = "9101")).Count()
                                                            If itemJaAdicionado = 0 AndAlso item1 IsNot Nothing Then
                                                                Dim novoItemInfoPerApurIten As New S1200InfoPerApurItensRemun
                                                                novoItemInfoPerApurIten.cpf = item1.cpf
                                                                novoItemInfoPerApurIten.IDTrabalhador = item1.IDTrabalhador
                                                                novoItemInfoPerApurIten.ideDmDev = item1.ideDmDev
                                                                novoItemInfoPerApurIten.codRubr = item1.codRubr
                                                                novoItemInfoPerApurIten.ideTabRubr = item1.ideTabRubr
                                                                novoItemInfoPerApurIten.qtdRubr = item1.qtdRubr.FormatDecimalPlaces(2)
                                                                novoItemInfoPerApurIten.fatorRubr = item1.fatorRubr.FormatDecimalPlaces(2)
                                                                novoItemInfoPerApurIten.vrRubr = item1.vrRubr.FormatDecimalPlaces(2)
                                                                novoItemInfoPerApurIten.indApurIR = item1.indApurIR
                                                                ' The natRubr test reads the row currently being
                                                                ' iterated, not item1. So descFolha depends on which
                                                                ' row of the group triggers the addition.
                                                                If itemInfoPerApur.natRubr = "9253" Then
                                                                    novoItemInfoPerApurIten.descFolha = New S1200InfoPerApurItensRemunDescFolha
                                                                    novoItemInfoPerApurIten.descFolha.tpDesc = 1
                                                                    novoItemInfoPerApurIten.descFolha.instFinanc = ""
                                                                    novoItemInfoPerApurIten.descFolha.nrDoc = ""
                                                                    If Not String.IsNullOrEmpty(itemInfoPerApur.descFolha.observacao) Then
                                                                        novoItemInfoPerApurIten.descFolha.observacao = ""
                                                                    End If
                                                                End If
                                                                infoPerApurItemRemun2.Add(novoItemInfoPerApurIten)
                                                            End If
                                                        Else
                                                            Dim item1 = itensInfoPerApur.Where(Function(x) (x.cpf = itemInfoPerApur.cpf) And (x.IDTrabalhador = itemInfoPerApur.IDTrabalhador) And (x.ideDmDev = itemInfoPerApur.ideDmDev) And (x.codRubr = "9104")).SingleOrDefault
                                                            ' Prevents a second 9104 copy when later items of
                                                            ' the same group are iterated.
                                                            Dim itemJaAdicionado = infoPerApurItemRemun2.Where(Function(x) (x.cpf = itemInfoPerApur.cpf) And (x.IDTrabalhador = itemInfoPerApur.IDTrabalhador) And (x.ideDmDev = itemInfoPerApur.ideDmDev) And (x.codRubr = "9104")).Count()
                                                            If itemJaAdicionado = 0 AndAlso item1 IsNot Nothing Then
                                                                Dim novoItemInfoPerApurIten As New S1200InfoPerApurItensRemun
                                                                novoItemInfoPerApurIten.cpf = item1.cpf
                                                                novoItemInfoPerApurIten.IDTrabalhador = item1.IDTrabalhador
                                                                novoItemInfoPerApurIten.ideDmDev = item1.ideDmDev
                                                                novoItemInfoPerApurIten.codRubr = item1.codRubr
                                                                novoItemInfoPerApurIten.ideTabRubr = item1.ideTabRubr
                                                                novoItemInfoPerApurIten.qtdRubr = item1.qtdRubr.FormatDecimalPlaces(2)
                                                                novoItemInfoPerApurIten.fatorRubr = item1.fatorRubr.FormatDecimalPlaces(2)
                                                                novoItemInfoPerApurIten.vrRubr = item1.vrRubr.FormatDecimalPlaces(2)
                                                                novoItemInfoPerApurIten.indApurIR = item1.indApurIR
                                                                If itemInfoPerApur.natRubr = "9253" Then
                                                                    novoItemInfoPerApurIten.descFolha = New S1200InfoPerApurItensRemunDescFolha
                                                                    novoItemInfoPerApurIten.descFolha.tpDesc = 1
                                                                    novoItemInfoPerApurIten.descFolha.instFinanc = ""
                                                                    novoItemInfoPerApurIten.descFolha.nrDoc = ""
                                                                    If Not String.IsNullOrEmpty(itemInfoPerApur.descFolha.observacao) Then
                                                                        novoItemInfoPerApurIten.descFolha.observacao = ""
                                                                    End If
                                                                End If
                                                                infoPerApurItemRemun2.Add(novoItemInfoPerApurIten)
                                                            End If

                                                        End If
                                                    End If
                                                End If
                                            Next
                                            novoitemRemunPerApur.listaInfoPerApurItensRemun = infoPerApurItemRemun2
                                            ' DefaultIfEmpty supplies a blank entry, so a worker
                                            ' and statement with no grauExp row gets the blank
                                            ' entry's default value. Two or more matching rows
                                            ' make SingleOrDefault throw, which is caught by the
                                            ' outer Catch.
                                            novoitemRemunPerApur.grauExp = (From x In listaRemunPerApurTipo15
                                                                            Where (x.IDTrabalhador = itmRemunPerApur.IDTrabalhador) And (x.ideDmDev = itmRemunPerApur.ideDmDev)
                                                                            Select x).DefaultIfEmpty(New S1200RemunPerApur).SingleOrDefault.grauExp
                                            ' A remuneration entry with no rubric items is
                                            ' discarded. For example, a category 30 group without
                                            ' rubric 9104 is dropped here.
                                            If infoPerApurItemRemun2.Count > 0 Then
                                                remunPerApurList.Add(novoitemRemunPerApur)

                                            End If
                                        End If

                                    Next
                                    novoitem.listaRemunPerApur = remunPerApurList
                                    If remunPerApurList.Count > 0 Then
                                        ' Counts entries already present for this CPF, so only the
                                        ' first establishment entry with remuneration is kept for
                                        ' each statement.
                                        Dim totalItemPerApur As Integer = infoestablot.Where(Function(x) (x.cpf = itemCpf.cpf) And (x.IDTrabalhador = x.IDTrabalhador)).Count
                                        If totalItemPerApur = 0 Then
                                            infoestablot.Add(novoitem)
                                        End If
                                    End If
                                End If

                            Next

                            ' A statement is added to the CPF's list only when it has at least one
                            ' establishment entry.
                            dmDev.listaInfoPerApurIdeEstabLot = infoestablot
                            If infoestablot.Count > 0 Then
                                listaDmDevDoCPF.Add(dmDev)
                            End If
                        End If

                    Next

                    cpf.listaDmDev = listaDmDevDoCPF

                    ' A CPF whose statements were all dropped is left out of the result entirely.
                    If cpf.listaDmDev.Count >= 1 Then
                        listaS1200.Add(cpf)
                    End If

                Next
                ' Returning inside Using disposes the connection before the caller receives the
                ' list.
                Return listaS1200
            End Using
        Catch ex As Exception
            ' MsgBox shows the full exception text and blocks until dismissed. The empty list that
            ' follows cannot be told apart from a year with no qualifying data.
            MsgBox(ex.ToString)
            Return New List(Of S1200Mapping)
        End Try
    End Function
End Class
