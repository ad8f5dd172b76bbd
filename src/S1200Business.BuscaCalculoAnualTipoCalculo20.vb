' Builds the annual payroll structure for movement type 20 for the year in [Shared].Ano, one
' S1200Mapping per worker CPF. Seven year-filtered queries are loaded in full first, then nested
' loops join them in memory by matching keys (CPF, ideDmDev, IDTrabalhador, category, nrInsc) into
' a tree: worker, other-employer earnings, demonstratives, establishment block, payroll periods
' per matricula, rubric items. Each level is kept only when the level beneath it came out
' non-empty. Duplicates collapse to the first match in query order. Any exception is shown in a
' message box and yields an empty list.
Imports System.Data.SqlClient
Imports Stimulsoft.Report
Imports Dapper

Partial Public Class S1200Business

    Public Function BuscaCalculoAnualTipoCalculo20() As List(Of S1200Mapping)

        Try

            ' The Using block disposes the connection even when an exception escapes to the Catch
            ' below. Dapper opens a closed connection for each query and closes it again
            ' afterwards.
            Using db As SqlConnection = (New Connection).banco

                Dim lista As New List(Of S1200Mapping)

                ' The one shared parameter object. Every query filters on AFPAI07.ANO = @Ano, so
                ' all seven result sets cover the same year.
                Dim parametros = New With {.Ano = [Shared].Ano}

                ' Returns the distinct CPFs that drive the outer loop. Movimento is LEFT JOINed,
                ' but the WHERE test on Movimento.IDTipoCalculo drops rows with no matching
                ' movement, because NULL fails IN (20). In effect the join works as an inner join.
                Dim query As String = "SELECT DISTINCT afpai09.CPF AS cpf FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ANO = @Ano AND AFPAI07.TIPOPREV = 1 AND ( Movimento.IDTipoCalculo IN ( 20 ) )  AND AFpai07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN( 1, 2, 8, 13, 20, 22)"

                ' Returns one row per AFPAI07/tbinssemp match, with no DISTINCT, so a worker gets
                ' one entry per stored month row. tpInsc comes from the length of the CNPJ: 14
                ' characters give 1, 11 give 2, anything else gives NULL. Unlike the other queries
                ' it does not filter on movement type or TIPOPREV.
                Dim queryBaseOutrasEmpresas As String = "SELECT AFPAI09.CPF, AFPAI09.CHAPA, CASE WHEN LEN( tbinssemp.CNPJ) = 14 THEN 1 WHEN LEN( tbinssemp.CNPJ ) = 11 THEN 2 ELSE NULL END AS tpInsc, tbinssemp.CNPJ AS nrInsc, tbinssemp.CATEGORIA AS codCateg, tbinssemp.baseinss AS vlrRemunOE FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA INNER JOIN tbinssemp ON AFPAI07.CODEMP = tbinssemp.codemp AND AFPAI07.CODFIRMA = tbinssemp.codfirma AND AFPAI07.ANO = tbinssemp.ANO AND AFPAI07.MES = tbinssemp.MES AND AFPAI07.CHAPA = tbinssemp.chapa WHERE( AFPAI07.ANO = @Ano) AND AFPAI07.CategoriaEsocial NOT IN (301,303,305,307)"
                ' Returns the demonstratives (ideDmDev) per CPF. Because IDTrabalhador and
                ' codCateg are part of the DISTINCT, the same ideDmDev can appear on several rows.
                ' The loop below deduplicates them.
                Dim queryList As String = "SELECT DISTINCT AFPAI09.CPF AS CPF, Movimento.ID AS ideDmDev, AFPAI09.ID as IDTrabalhador, AFPAI07.CategoriaEsocial AS codCateg FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ANO = @Ano AND AFPAI07.TIPOPREV = 1 AND AFPAI07.NaoGerarEsocial = 0 AND ( Movimento.IDTipoCalculo IN (20)) AND  AFPAI07.CategoriaEsocial is not null"
                ' Movimento is joined here by company, firm, year and month only. As a result,
                ' every type-20 movement of a month pairs with every worker row of that month.
                ' tpInsc is 1 for a 14-character CGC and NULL otherwise. codLotacao is the
                ' constant 1.
                Dim queryIdeEstab As String = "SELECT DISTINCT AFPAI09.cpf AS cpf, AFPAI09.ID as IDTrabalhador, Movimento.id AS ideDmDev, AFPAI07.CategoriaEsocial, CASE WHEN LEN(AFPAI02.CGC) = 14 THEN 1 ELSE NULL END AS tpInsc, AFPAI02.CGC AS nrInsc, 1 AS codLotacao FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.Ano = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI02.codfirma = AFPAI07.CODFIRMA AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES WHERE AFPAI07.ANO = @Ano AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPOPREV = 1 AND AFPAI07.TIPMOVTO IN(1, 2, 8, 13, 20, 22) AND AFPAI07.CategoriaEsocial IS NOT NULL AND Movimento.IDTipoCalculo IN (20)"
                ' matricula is built in SQL as CHAPA, a hyphen, then
                ' [Shared].CodigoEstabelecimento, which is concatenated into the statement text
                ' rather than passed as a parameter. For example, chapa 57 becomes "57-" followed
                ' by that code. Rows with ativid = 1 are excluded.
                Dim queryIdePerApur As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.CPF, Movimento.ID AS ideDmDev, afpai07.categoriaEsocial AS codCateg, CAST(AFPAI09.CHAPA AS nvarchar) + '-" & [Shared].CodigoEstabelecimento & "' AS matricula, AFPAI02.CGC AS nrInsc FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES INNER JOIN Movimento ON Movimento.CODEMP = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.MES = AFPAI07.MES LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA AND Movimento.Movto = AFPAI16.MOVTO WHERE ( AFPAI07.ANO = @Ano) AND AFPAI07.NaoGerarEsocial = 0 AND ( Movimento.IDTipoCalculo IN (20) ) AND AFPAI07.TIPOPREV = 1 AND afpai07.ativid <> 1"
                ' Both qtdRubr and fatorRubr come from HVENDES, and vrRubr comes from VALVENDES.
                ' Only rows with a positive value are returned. indApurIR is the constant 0. The
                ' ORDER BY on worker ID and rubric decides which duplicate row counts as "first"
                ' further down.
                Dim queryItens As String = "SELECT AFPAI09.cpf, AFPAI09.ID AS IDTrabalhador, afpai07.categoriaEsocial, AFPAI16.CHAPA, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI16.HVENDES AS qtdRubr, AFPAI16.HVENDES AS fatorRubr, AFPAI16.VALVENDES AS vrRubr, 0  AS indApurIR, afpai07.CATEGORIA as categoria, ItemESocial.CodIncFGTS FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ANO = @Ano AND AFPAI07.TIPOPREV = 1 AND (Movimento.IDTipoCalculo IN (20))  and AFPAI16.VALVENDES > 0 ORDER BY AFPAI09.ID, ItemESocial.CodRubr"
                ' Maps OCORRENCIA to grauExp: '00', '01' and '05' give 1; '02' and '06' give 2;
                ' '03' and '07' give 3; '04' and '08' give 4; anything else gives NULL. For
                ' example, '06' yields 2.
                Dim queryListAdi As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, Movimento.id AS ideDmDev, CASE WHEN AFPAI07.OCORRENCIA = '00' OR AFPAI07.OCORRENCIA = '01' OR AFPAI07.OCORRENCIA = '05' THEN 1 WHEN AFPAI07.OCORRENCIA = '02' OR AFPAI07.OCORRENCIA = '06' THEN 2 WHEN AFPAI07.OCORRENCIA = '03' OR AFPAI07.OCORRENCIA = '07' THEN 3 WHEN AFPAI07.OCORRENCIA = '04' OR AFPAI07.OCORRENCIA = '08' THEN 4 ELSE NULL END AS grauExp FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA INNER JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes INNER JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES WHERE( AFPAI07.ANO = @Ano) AND AFPAI07.TIPOPREV = 1 ORDER BY AFPAI09.ID"


                ' Passing True for buffered loads each result set completely before ToList. The
                ' loops below therefore work only on in-memory lists, and their cost grows with
                ' the product of the list sizes.
                Dim listCalculoAnualAtivos As List(Of S1200Mapping) = db.Query(Of S1200Mapping)(query, parametros, Nothing, True).ToList()

                Dim listCalculoAnualOutrasEmpresas As List(Of S1200RemunOutrEmpr) = db.Query(Of S1200RemunOutrEmpr)(queryBaseOutrasEmpresas, parametros, Nothing, True).ToList()

                Dim listCalculoAnualDmDev1 As List(Of S1200Dmdev) = db.Query(Of S1200Dmdev)(queryList, parametros, Nothing, True).ToList()

                ' The demonstrative loop reads from this separate list. The query result itself is
                ' not read again after this point.
                Dim listAux As New List(Of S1200Dmdev)

                listAux.AddRange(listCalculoAnualDmDev1)

                Dim listCalculoAnualIdeEstabLot As List(Of S1200InfoPerApurIdeEstabLot) = db.Query(Of S1200InfoPerApurIdeEstabLot)(queryIdeEstab, parametros, Nothing, True).ToList()

                Dim listCalculoAnualPerApur As List(Of S1200RemunPerApur) = db.Query(Of S1200RemunPerApur)(queryIdePerApur, parametros, Nothing, True).ToList()

                Dim listCalculoAnualItensRemun As List(Of S1200InfoPerApurItensRemun) = db.Query(Of S1200InfoPerApurItensRemun)(queryItens, parametros, Nothing, True).ToList()

                Dim listCalculoAnualAdi As List(Of S1200RemunPerApur) = db.Query(Of S1200RemunPerApur)(queryListAdi, parametros, Nothing, True).ToList()


                ' Each iteration is one distinct CPF of the year. The CPF is added to the result
                ' only if at least one demonstrative survives the pruning below.
                For Each perApur As S1200Mapping In listCalculoAnualAtivos

                    Dim ideperApur As New S1200Mapping

                    ideperApur.cpf = perApur.cpf
                    ' Calls BuscaNomeFolhaCpf and RetornaIndMvFuncionario of this same class once
                    ' per CPF. These are separate lookups outside the seven preloaded queries.
                    ideperApur.nome = BuscaNomeFolhaCpf(perApur.cpf).Trim
                    ideperApur.indApuracao = 2
                    ' perApur holds the year alone, matching the annual filter of every query.
                    ideperApur.perApur = [Shared].Ano
                    ideperApur.indMV = RetornaIndMvFuncionario(perApur.cpf)

                    ' The other-employer block is attached only when indMV converts to a non-empty
                    ' string. Otherwise listaRemunOutrEmpr is left unassigned on this worker.
                    If Not String.IsNullOrEmpty(ideperApur.indMV.IntegerToString) Then

                        Dim listaRemunOe As New List(Of S1200RemunOutrEmpr)

                        For Each remunOe In listCalculoAnualOutrasEmpresas

                            ' Matches rows by CPF only. Every month row of every other employer
                            ' for this worker is copied, with vlrRemunOE passed through
                            ' FormatDecimalPlaces(2).
                            If remunOe.cpf = perApur.cpf Then
                                Dim ideRemunOe As New S1200RemunOutrEmpr
                                ideRemunOe.tpInsc = remunOe.tpInsc
                                ideRemunOe.nrInsc = remunOe.nrInsc
                                ideRemunOe.codCateg = remunOe.codCateg
                                ideRemunOe.vlrRemunOE = remunOe.vlrRemunOE.FormatDecimalPlaces(2)
                                listaRemunOe.Add(ideRemunOe)
                            End If

                        Next

                        ideperApur.listaRemunOutrEmpr = listaRemunOe
                    End If

                    Dim listaDmDev As New List(Of S1200Dmdev)

                    For Each dmDev In listAux

                        ' Counts entries already accepted for this CPF and ideDmDev. listaDmDev
                        ' only grows when a demonstrative produced an establishment block. So if a
                        ' repeated ideDmDev row (different codCateg) comes first and yields
                        ' nothing, a later row can still be accepted. Once one row is accepted,
                        ' later rows are skipped.
                        Dim queryDmDev = listaDmDev.Where(Function(l) l.cpf = perApur.cpf AndAlso l.ideDmDev = dmDev.ideDmDev).Count

                        If perApur.cpf = dmDev.cpf And queryDmDev = 0 Then

                            Dim ideDmDev As New S1200Dmdev
                            ideDmDev.cpf = perApur.cpf
                            ideDmDev.ideDmDev = dmDev.ideDmDev
                            ideDmDev.codCateg = dmDev.codCateg

                            Dim listaInfoPerApurIdeEstabLot As New List(Of S1200InfoPerApurIdeEstabLot)

                            For Each ideEstabLot In listCalculoAnualIdeEstabLot

                                ' The category must match as well, so a demonstrative row only
                                ' collects establishment rows of its own codCateg.
                                If ideEstabLot.cpf = ideperApur.cpf And ideDmDev.ideDmDev = ideEstabLot.ideDmDev And ideDmDev.codCateg = ideEstabLot.categoriaEsocial Then

                                    Dim novoEstabLot As New S1200InfoPerApurIdeEstabLot
                                    novoEstabLot.cpf = perApur.cpf
                                    novoEstabLot.IDTrabalhador = ideEstabLot.IDTrabalhador
                                    novoEstabLot.categoriaEsocial = ideEstabLot.categoriaEsocial
                                    novoEstabLot.ideDmDev = dmDev.ideDmDev
                                    novoEstabLot.tpInsc = ideEstabLot.tpInsc
                                    novoEstabLot.nrInsc = ideEstabLot.nrInsc
                                    novoEstabLot.codLotacao = ideEstabLot.codLotacao
                                    ' qtdDiasAv is copied from the establishment row as received.
                                    ' queryIdeEstab selects no column by that name.
                                    novoEstabLot.qtdDiasAv = ideEstabLot.qtdDiasAv

                                    Dim listaRemunPerApur As New List(Of S1200RemunPerApur)

                                    For Each remunPerApur In listCalculoAnualPerApur

                                        ' Deduplicates payroll periods inside this establishment
                                        ' block by ideDmDev and matricula. Two period rows with
                                        ' the same chapa therefore yield one entry.
                                        Dim query2 = listaRemunPerApur.Where(Function(f) f.ideDmDev = remunPerApur.ideDmDev AndAlso f.matricula = remunPerApur.matricula).Count

                                        ' The nrInsc comparison ties a payroll period to this
                                        ' establishment. Both come from AFPAI02.CGC in their
                                        ' respective queries, so period rows from another
                                        ' establishment of the same month are ignored.
                                        If perApur.cpf = remunPerApur.cpf And ideDmDev.ideDmDev = remunPerApur.ideDmDev And remunPerApur.nrInsc = novoEstabLot.nrInsc And query2 = 0 Then

                                            Dim ideremunPerApur As New S1200RemunPerApur
                                            ideremunPerApur.IDTrabalhador = remunPerApur.IDTrabalhador
                                            ideremunPerApur.ideDmDev = remunPerApur.ideDmDev
                                            ideremunPerApur.matricula = remunPerApur.matricula


                                            Dim listaInfoPerApurItensRemun As New List(Of S1200InfoPerApurItensRemun)


                                            For Each ItensRemunerac In listCalculoAnualItensRemun

                                                ' Picks the item rows belonging to this worker,
                                                ' demonstrative and category. IDTrabalhador is
                                                ' compared against the period being built, not
                                                ' against the CPF alone.
                                                If ItensRemunerac.cpf = perApur.cpf And ItensRemunerac.IDTrabalhador = ideremunPerApur.IDTrabalhador And ItensRemunerac.ideDmDev = ideremunPerApur.ideDmDev And ideDmDev.codCateg = ItensRemunerac.categoriaEsocial Then
                                                    ' Counts how many item rows share the full key of
                                                    ' the current row: CPF, demonstrative, rubric,
                                                    ' categoria, table, ideEstabLot and indApurIR. A
                                                    ' count of 1 means the row is unique and is copied
                                                    ' directly. Above 1, exact duplicates exist and are
                                                    ' collapsed to one entry.
                                                    Dim tabrub = (From ic In listCalculoAnualItensRemun
                                                                  Where ic.cpf = ItensRemunerac.cpf AndAlso
                                                                ic.ideDmDev = ItensRemunerac.ideDmDev AndAlso
                                                                ic.codRubr = ItensRemunerac.codRubr AndAlso
                                                                ic.categoria = ItensRemunerac.categoria AndAlso
                                                                ic.ideTabRubr = ItensRemunerac.ideTabRubr AndAlso
                                                                ic.ideEstabLot = ItensRemunerac.ideEstabLot AndAlso
                                                                ic.indApurIR = ItensRemunerac.indApurIR).Count

                                                    ' This branch does no check against
                                                    ' listaInfoPerApurItensRemun. That is enough here
                                                    ' because a row unique on the full key is visited
                                                    ' only once per period.
                                                    If tabrub = 1 Then

                                                        Dim ideinfAp As New S1200InfoPerApurItensRemun
                                                        ideinfAp.IDTrabalhador = ItensRemunerac.IDTrabalhador
                                                        ideinfAp.ideDmDev = ItensRemunerac.ideDmDev
                                                        ideinfAp.codRubr = ItensRemunerac.codRubr
                                                        ideinfAp.ideTabRubr = ItensRemunerac.ideTabRubr
                                                        ideinfAp.qtdRubr = ItensRemunerac.qtdRubr.FormatDecimalPlaces(2)
                                                        ideinfAp.fatorRubr = ItensRemunerac.fatorRubr.FormatDecimalPlaces(2)
                                                        ideinfAp.vrRubr = ItensRemunerac.vrRubr.FormatDecimalPlaces(2)
                                                        ideinfAp.indApurIR = ItensRemunerac.indApurIR
                                                        ' Only rows whose natRubr is "9253" get a descFolha
                                                        ' block, with tpDesc 1 and blank instFinanc and
                                                        ' nrDoc. Reading descFolha.observacao requires the
                                                        ' source row to carry a descFolha object; a Nothing
                                                        ' there raises an exception that ends in the Catch.
                                                        If ItensRemunerac.natRubr = "9253" Then
                                                            ideinfAp.descFolha = New S1200InfoPerApurItensRemunDescFolha
                                                            ideinfAp.descFolha.tpDesc = 1
                                                            ideinfAp.descFolha.instFinanc = ""
                                                            ideinfAp.descFolha.nrDoc = ""
                                                            If Not String.IsNullOrEmpty(ItensRemunerac.descFolha.observacao) Then
                                                                ideinfAp.descFolha.observacao = ""
                                                            End If
                                                        End If
                                                        listaInfoPerApurItensRemun.Add(ideinfAp)

                                                    ElseIf tabrub > 1 Then

                                                        ' Widens the selection to every row of this CPF,
                                                        ' demonstrative and rubric, ignoring categoria and
                                                        ' table, so the category can be checked across all
                                                        ' of them.
                                                        Dim listaItensRubrica As List(Of S1200InfoPerApurItensRemun) = listCalculoAnualItensRemun.Where(Function(f) f.cpf = ItensRemunerac.cpf AndAlso f.ideDmDev = ItensRemunerac.ideDmDev AndAlso f.codRubr = ItensRemunerac.codRubr).ToList

                                                        ' SingleOrDefault throws when these rows carry more
                                                        ' than one distinct categoria. .Value throws when
                                                        ' the only categoria is Nothing. Either way the
                                                        ' Catch discards the whole result.
                                                        Dim categoria As Integer = listaItensRubrica.Select(Function(x) x.categoria).Distinct.SingleOrDefault.Value

                                                        ' For these five categories, the first row with the
                                                        ' current table is used, whatever its categoria. The
                                                        ' Else branch additionally requires the row's
                                                        ' categoria to equal the single categoria found
                                                        ' above.
                                                        If categoria = 20 Or categoria = 12 Or categoria = 19 Or categoria = 2 Or categoria = 21 Then

                                                            ' The rows of this rubric that share the current
                                                            ' table repeat it, so the first one is taken.
                                                            Dim itemRubrica As S1200InfoPerApurItensRemun = listaItensRubrica.Where(Function(f) f.ideTabRubr = ItensRemunerac.ideTabRubr).FirstOrDefault

                                                            ' Allows one entry per rubric and demonstrative in
                                                            ' this period. Example: rubric 100 appears on three
                                                            ' identical rows with categoria 12, so tabrub is 3.
                                                            ' The first visit adds the first row's values; the
                                                            ' next two find qtdIncluidos = 1 and add nothing.
                                                            ' Values are taken from one row, not summed.
                                                            Dim qtdIncluidos = listaInfoPerApurItensRemun.Where(Function(f) f.codRubr = ItensRemunerac.codRubr AndAlso f.ideDmDev = ItensRemunerac.ideDmDev).Count

                                                            If qtdIncluidos = 0 Then
                                                                Dim ideinfApCateg As New S1200InfoPerApurItensRemun
                                                                ideinfApCateg.IDTrabalhador = itemRubrica.IDTrabalhador
                                                                ideinfApCateg.ideDmDev = itemRubrica.ideDmDev
                                                                ideinfApCateg.codRubr = itemRubrica.codRubr
                                                                ideinfApCateg.ideTabRubr = itemRubrica.ideTabRubr
                                                                ideinfApCateg.qtdRubr = itemRubrica.qtdRubr.FormatDecimalPlaces(2)
                                                                ideinfApCateg.fatorRubr = itemRubrica.fatorRubr.FormatDecimalPlaces(2)
                                                                ideinfApCateg.vrRubr = itemRubrica.vrRubr.FormatDecimalPlaces(2)
                                                                ideinfApCateg.indApurIR = itemRubrica.indApurIR
                                                                ' The natRubr test uses the row being iterated,
                                                                ' while the copied values come from itemRubrica.
                                                                ' Both share the same CPF, demonstrative and rubric.
                                                                If ItensRemunerac.natRubr = "9253" Then
                                                                    ideinfApCateg.descFolha = New S1200InfoPerApurItensRemunDescFolha
                                                                    ideinfApCateg.descFolha.tpDesc = 1
                                                                    ideinfApCateg.descFolha.instFinanc = ""
                                                                    ideinfApCateg.descFolha.nrDoc = ""
                                                                    If Not String.IsNullOrEmpty(ItensRemunerac.descFolha.observacao) Then
                                                                        ideinfApCateg.descFolha.observacao = ""
                                                                    End If
                                                                End If
                                                                listaInfoPerApurItensRemun.Add(ideinfApCateg)
                                                            End If

                                                        Else

                                                            Dim itemRubricaCateg As S1200InfoPerApurItensRemun = listaItensRubrica.Where(Function(f) f.ideTabRubr = ItensRemunerac.ideTabRubr AndAlso f.categoria = categoria).FirstOrDefault

                                                            ' Same once-per-rubric rule as in the five-category
                                                            ' branch above.
                                                            Dim qtdIncluidosCateg = listaInfoPerApurItensRemun.Where(Function(f) f.codRubr = ItensRemunerac.codRubr AndAlso f.ideDmDev = ItensRemunerac.ideDmDev).Count

                                                            If qtdIncluidosCateg = 0 Then
                                                                Dim ideinfApDemais As New S1200InfoPerApurItensRemun
                                                                ideinfApDemais.IDTrabalhador = itemRubricaCateg.IDTrabalhador
                                                                ideinfApDemais.ideDmDev = itemRubricaCateg.ideDmDev
                                                                ideinfApDemais.codRubr = itemRubricaCateg.codRubr
                                                                ideinfApDemais.ideTabRubr = itemRubricaCateg.ideTabRubr
                                                                ideinfApDemais.qtdRubr = itemRubricaCateg.qtdRubr.FormatDecimalPlaces(2)
                                                                ideinfApDemais.fatorRubr = itemRubricaCateg.fatorRubr.FormatDecimalPlaces(2)
                                                                ideinfApDemais.vrRubr = itemRubricaCateg.vrRubr.FormatDecimalPlaces(2)
                                                                ideinfApDemais.indApurIR = itemRubricaCateg.indApurIR
                                                                If ItensRemunerac.natRubr = "9253" Then
                                                                    ideinfApDemais.descFolha = New S1200InfoPerApurItensRemunDescFolha
                                                                    ideinfApDemais.descFolha.tpDesc = 1
                                                                    ideinfApDemais.descFolha.instFinanc = ""
                                                                    ideinfApDemais.descFolha.nrDoc = ""
                                                                    If Not String.IsNullOrEmpty(ItensRemunerac.descFolha.observacao) Then
                                                                        ideinfApDemais.descFolha.observacao = ""
                                                                    End If
                                                                End If
                                                                listaInfoPerApurItensRemun.Add(ideinfApDemais)
                                                            End If

                                                        End If

                                                    End If

                                                End If

                                            Next

                                            ' The item list is assigned even when empty. Whether
                                            ' the period is kept is decided after grauExp is
                                            ' filled.
                                            ideremunPerApur.listaInfoPerApurItensRemun = listaInfoPerApurItensRemun

                                            ' Looks up grauExp by worker ID and demonstrative.
                                            ' DefaultIfEmpty supplies a blank S1200RemunPerApur
                                            ' when nothing matches, so grauExp keeps that type's
                                            ' default. More than one matching row makes
                                            ' SingleOrDefault throw into the Catch.
                                            ideremunPerApur.grauExp = (From g In listCalculoAnualAdi
                                                                       Where g.IDTrabalhador = remunPerApur.IDTrabalhador _
                                                                And g.ideDmDev = remunPerApur.ideDmDev).DefaultIfEmpty(New S1200RemunPerApur).SingleOrDefault.grauExp

                                            ' Periods without any rubric items are dropped. This
                                            ' can leave the establishment block empty.
                                            If listaInfoPerApurItensRemun.Count > 0 Then
                                                listaRemunPerApur.Add(ideremunPerApur)
                                            End If

                                        End If

                                    Next

                                    novoEstabLot.listaRemunPerApur = listaRemunPerApur

                                    ' An establishment block is kept only if it has periods. At
                                    ' most one block is kept per CPF and demonstrative: the first
                                    ' establishment row that produced data wins.
                                    If listaRemunPerApur.Count > 0 Then
                                        Dim qr = listaInfoPerApurIdeEstabLot.Where(Function(f) f.cpf = perApur.cpf AndAlso f.ideDmDev = dmDev.ideDmDev).Count
                                        If qr = 0 Then
                                            listaInfoPerApurIdeEstabLot.Add(novoEstabLot)
                                        End If
                                    End If

                                End If

                            Next

                            ideDmDev.listaInfoPerApurIdeEstabLot = listaInfoPerApurIdeEstabLot

                            ' A demonstrative with no establishment block is not added. Because of
                            ' this, a later duplicate row of the same ideDmDev can still be tried
                            ' (see the dedupe count above).
                            If listaInfoPerApurIdeEstabLot.Count > 0 Then
                                listaDmDev.Add(ideDmDev)
                            End If

                        End If

                    Next

                    ideperApur.listaDmDev = listaDmDev

                    ' Workers whose demonstratives were all pruned are left out of the returned
                    ' list.
                    If ideperApur.listaDmDev.Count >= 1 Then
                        lista.Add(ideperApur)
                    End If

                Next


                Return lista

            End Using

        Catch ex As Exception
            ' The failure is only displayed. The caller receives an empty list and cannot tell it
            ' apart from a year with no type-20 data.
            MsgBox(ex.ToString)
            Dim lista As New List(Of S1200Mapping)
            Return lista
        End Try


    End Function

End Class
