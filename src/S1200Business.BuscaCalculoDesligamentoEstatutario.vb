Imports System.Data.SqlClient
Imports System.Security
Imports BraleLio.S1200Business
Imports System.IO.Compression
Imports BraleLio.My.Resources
Imports BraleLio.EsocialBusiness
Imports System.Security.Cryptography
Imports DevExpress.XtraGrid.Columns
Imports System.ServiceModel
Imports System.IO.StringReader
Imports System.Xml.Serialization
Imports BraleLio.ExtendedMethods
Imports Dapper

Partial Public Class S1200Business

    ''' <summary>
    ''' Builds one record per CPF returned by the first query below, for the period in [Shared].Ano
    ''' and [Shared].Mes. Each record nests payslips (ideDmDev), then workplace, then remuneration,
    ''' then pay items. Any exception is shown in a message box and an empty list is returned.
    ''' </summary>
    Public Function BuscaCalculoDesligamentoEstatutario(listaCpf As List(Of S1200Mapping)) As List(Of S1200Mapping)
        ' The Try covers the connection, all six queries and the in-memory assembly. A failure at
        ' any step throws away every record built so far, and control jumps to the Catch below.
        Try

            ' Using disposes the connection when the block ends, including on the Return inside it
            ' and when an exception leaves for the Catch. All queries run on this one connection,
            ' one after another.
            Using cn = New Connection().banco

                ' This gets one entry per CPF from the first query, in the order that query
                ' returns them. The query has no ORDER BY, so that order is not fixed.
                Dim retorno As New List(Of S1200Mapping)

                ' The filters on Regime, NaoGerarEsocial, IDTipoCalculo, TIPMOVTO and TIPOPREV are
                ' repeated in every query below. The loops join the result sets in memory, so
                ' changing a filter in one query alone silently drops or orphans rows.
                Dim listaCpfNoESocial = "SELECT DISTINCT AFPAI09.CPF FROM AFPAI09 INNER JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.CHAPA INNER JOIN AFPAI06 ON AFPAI07.CODEMP = AFPAI06.CODEMP AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA AND AFPAI07.ANO = AFPAI06.ANO AND AFPAI07.MES = AFPAI06.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO INNER JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.CHAPA = AFPAI20.CHAPA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES INNER JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CodFirma AND AFPAI20.ANO = ItemESocial.Ano AND AFPAI20.MES = ItemESocial.Mes AND AFPAI20.CODVENDES = ItemESocial.CodVendes INNER JOIN Movimento ON Movimento.CodEmp = AFPAI20.CODEMP AND Movimento.CodFirma = AFPAI20.CODFIRMA AND Movimento.ANO = AFPAI20.ANO AND Movimento.Mes = AFPAI20.MES AND Movimento.MOVTO = AFPAI20.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ano = @Ano AND AFPAI07.mes = @Mes AND AFPAI06.Regime = 2 AND AFPAI07.NaoGerarEsocial = 0 AND Movimento.IDTipoCalculo IN(30,31) AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22) AND AFPAI07.TIPOPREV = 1"
                ' Dapper fills the @Ano and @Mes parameters from the anonymous object's properties
                ' of the same names. It maps the CPF column onto the cpf property by name, so only
                ' cpf is set on each mapped record.
                Dim listaCpfNoESocialMapeada = cn.Query(Of S1200Mapping)(listaCpfNoESocial, New With {.Ano = [Shared].Ano, .Mes = [Shared].Mes}).ToList
                ' A CPF from the first query with no row here gets a blank record, so its nome
                ' keeps its default.
                Dim listaCpfBasePrincipal As String = "SELECT DISTINCT CPF, NOME FROM AFPAI09 WHERE codemp = @Empresa AND codfirma = @Firma"
                ' This name lookup is limited to [Shared].Empresa and [Shared].Firma, while the
                ' period queries filter only on Ano and Mes. DISTINCT over CPF and NOME can still
                ' return several rows for one CPF when its names differ.
                Dim listaCpfBasePrincipalMapeada = cn.Query(Of S1200Mapping)(listaCpfBasePrincipal, New With {.Empresa = [Shared].Empresa, .Firma = [Shared].Firma}).ToList

                ' Movimento.ID becomes ideDmDev. It is the key the later result sets use to tie
                ' workplaces, remunerations, items and exposure back to a payslip.
                Dim listaDmDev =
                     "SELECT DISTINCT AFPAI09.CPF AS CPF, Movimento.ID AS ideDmDev, AFPAI09.ID AS IDTrabalhador, AFPAI07.CategoriaEsocial AS codCateg " &
                    "FROM AFPAI09 " &
                    "LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.CHAPA " &
                    "INNER JOIN AFPAI06 ON AFPAI07.CODEMP = AFPAI06.CODEMP AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA AND AFPAI07.ANO = AFPAI06.ANO AND AFPAI07.MES = AFPAI06.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO " &
                    "LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA " &
                    "INNER JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CodFirma AND AFPAI20.ANO = ItemESocial.Ano AND AFPAI20.MES = ItemESocial.Mes AND AFPAI20.CODVENDES = ItemESocial.CodVendes " &
                    "LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI20.CODEMP AND Movimento.CodFirma = AFPAI20.CODFIRMA AND Movimento.ANO = AFPAI20.ANO AND Movimento.Mes = AFPAI20.MES AND Movimento.MOVTO = AFPAI20.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo " &
                    "WHERE AFPAI07.ano = @Ano AND AFPAI07.mes = @Mes " &
                    "AND AFPAI06.Regime = 2 " &
                    "AND AFPAI07.NaoGerarEsocial = 0 " &
                    "AND Movimento.IDTipoCalculo IN( 30, 31) " &
                    "AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 ) " &
                    "AND AFPAI07.TIPOPREV = 1"
                ' The WHERE conditions on AFPAI06, AFPAI20 and Movimento discard rows where those
                ' left joins found nothing, so they act as inner joins. The result has one row per
                ' worker, payslip and category.
                Dim listaDmDevPRINCIPALMapeada = cn.Query(Of S1200Dmdev)(listaDmDev, New With {.Ano = [Shared].Ano, .Mes = [Shared].Mes}).ToList
                Dim listaDeDmDevParaAdicionarLotacao = New List(Of S1200Dmdev)
                listaDeDmDevParaAdicionarLotacao.AddRange(listaDmDevPRINCIPALMapeada)

                ' Firma is written into the SQL text as a constant column, so every row carries
                ' the same codLotacao. tpInsc is 1 only when CGC is 14 characters long; any other
                ' length gives NULL.
                Dim listaInfoPerApurIdeEstabLot As String = "SELECT DISTINCT AFPAI09.cpf AS cpf, Movimento.id AS ideDmDev, AFPAI09.ID AS IDTrabalhador, AFPAI07.CategoriaEsocial, CASE WHEN LEN( AFPAI02.CGC) = 14 THEN 1 ELSE NULL END AS tpInsc, AFPAI02.CGC AS nrInsc, " & [Shared].Firma & " AS codLotacao " &
                    "FROM AFPAI07 " &
                    "INNER JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                    "INNER JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CodFirma = AFPAI02.CodFirma AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES " &
                    "INNER JOIN Movimento ON Movimento.CODEMP = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.MES = AFPAI07.MES " &
                    "INNER JOIN AFPAI06 on AFPAI07.CODEMP = AFPAI06.CODEMP AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA AND AFPAI07.Ano = AFPAI06.ANO AND AFPAI07.MES = AFPAI06.MES AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN " &
                    "INNER JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA AND Movimento.Movto = AFPAI20.MOVTO " &
                    "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes " &
                    "AND AFPAI07.NaoGerarEsocial = 0 " &
                    "AND ( Movimento.IDTipoCalculo IN ( 30,31 ) ) " &
                    "AND AFPAI07.TIPOPREV = 1 " &
                    "AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 ) " &
                    "AND AFPAI06.Regime = 2"
                ' AFPAI02 is joined on company, firm, year and month only, not on the worker. Each
                ' distinct CGC row for that period therefore produces its own workplace row, and
                ' so its own workplace entry under every matching payslip.
                Dim listaInfoPerApurIdeEstabLotMapeada = cn.Query(Of S1200InfoPerApurIdeEstabLot)(listaInfoPerApurIdeEstabLot, New With {.Ano = [Shared].Ano, .Mes = [Shared].Mes}).ToList
                ' The loops below read from this copy. It holds the same rows, in the same order,
                ' as the mapped result.
                Dim listaDasInfoPerApurIdeEstabLot = New List(Of S1200InfoPerApurIdeEstabLot)
                listaDasInfoPerApurIdeEstabLot.AddRange(listaInfoPerApurIdeEstabLotMapeada)
                ' matricula is CHAPA, a hyphen and CodigoEstabelecimento. For example, CHAPA 123
                ' with CodigoEstabelecimento "7" gives "123-7".
                Dim listaRemunPerApurRegimePrincipal As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.cpf AS cpf, Movimento.ID AS ideDmDev, afpai07.categoriaEsocial AS codCateg, CAST( AFPAI09.CHAPA AS nvarchar) + '-" & [Shared].CodigoEstabelecimento & "' AS matricula " &
                    "FROM AFPAI07 " &
                    "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                    "INNER JOIN AFPAI06 on AFPAI07.CODEMP = AFPAI06.CODEMP AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA AND AFPAI07.Ano = AFPAI06.ANO AND AFPAI07.MES = AFPAI06.MES AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN " &
                    "INNER JOIN Movimento ON Movimento.CODEMP = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.MES = AFPAI07.MES " &
                    "INNER JOIN AFPAI20 ON AFPAI07.codemp = AFPAI20.codemp AND AFPAI07.codfirma = AFPAI20.codfirma AND AFPAI07.ano = AFPAI20.ano AND AFPAI07.mes = AFPAI20.mes AND AFPAI07.chapa = AFPAI20.chapa AND Movimento.Movto = AFPAI20.MOVTO " &
                    "WHERE( AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes) " &
                    "AND AFPAI07.NaoGerarEsocial = 0 " &
                    "AND( Movimento.IDTipoCalculo IN( 30, 31) ) " &
                    "AND AFPAI07.TIPOPREV = 1 " &
                    "AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 ) " &
                    "AND AFPAI06.Regime = 2"
                ' Each row carries IDTrabalhador, cpf, ideDmDev, codCateg and matricula. Below,
                ' the row is matched to a workplace by category, CPF and payslip, and its items
                ' are matched by IDTrabalhador and payslip.
                Dim listaRemunPerApurRegimePrincipalMapeada = cn.Query(Of S1200RemunPerApur)(listaRemunPerApurRegimePrincipal, New With {.Ano = [Shared].Ano, .Mes = [Shared].Mes}).ToList
                ' The remuneration loop iterates this copy rather than the mapped result.
                Dim listaDeRemunPerApur = New List(Of S1200RemunPerApur)
                listaDeRemunPerApur.AddRange(listaRemunPerApurRegimePrincipalMapeada)

                ' qtdRubr and fatorRubr both come from HVENDES, and indApurIR is always 0. Only
                ' items with VALVENDES above zero are returned, and there is no DISTINCT, so
                ' repeated items stay as separate rows.
                Dim listaInfoPerApurItensRemunDevPrincipal As String = "SELECT AFPAI09.ID AS IDTrabalhador, afpai07.categoriaEsocial, AFPAI20.CHAPA, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI20.HVENDES AS qtdRubr, AFPAI20.HVENDES AS fatorRubr, AFPAI20.VALVENDES AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS " &
                    "FROM AFPAI07 " &
                        "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                        "LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CodEmp AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.Ano AND AFPAI06.mes = AFPAI07.mes AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO " &
                        "LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA " &
                        "LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CodFirma AND AFPAI20.ANO = ItemESocial.Ano AND AFPAI20.MES = ItemESocial.Mes AND AFPAI20.CODVENDES = ItemESocial.CodVendes " &
                        "LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI20.CODEMP AND Movimento.CodFirma = AFPAI20.CODFIRMA AND Movimento.ANO = AFPAI20.ANO AND Movimento.Mes = AFPAI20.MES AND Movimento.MOVTO = AFPAI20.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo " &
                    "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes " &
                            "AND AFPAI07.TIPOPREV = 1 " &
                            "AND( Movimento.IDTipoCalculo IN ( 30, 31) ) " &
                            "AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 ) " &
                            "AND AFPAI20.VALVENDES > 0 " &
                            "AND AFPAI06.Regime = 2 " &
                    "ORDER BY AFPAI09.ID, ItemESocial.CodRubr"
                ' Because of the ORDER BY on worker ID and CodRubr, every FirstOrDefault over this
                ' list below picks the lowest CodRubr among that worker's matching items. The
                ' order between rows with equal CodRubr is not fixed.
                Dim listaInfoPerApurItensRemunDevPrincipalMapeada = cn.Query(Of S1200InfoPerApurItensRemun)(listaInfoPerApurItensRemunDevPrincipal, New With {.Ano = [Shared].Ano, .Mes = [Shared].Mes}).ToList
                ' The item loop, the duplicate count and the event filters all read this one list,
                ' so they all see the same rows.
                Dim listaDeInfoPerApurItensRemun = New List(Of S1200InfoPerApurItensRemun)
                listaDeInfoPerApurItensRemun.AddRange(listaInfoPerApurItensRemunDevPrincipalMapeada)

                ' OCORRENCIA maps to grauExp in groups: '00', '01' and '05' give 1; '02' and '06'
                ' give 2; '03' and '07' give 3; '04' and '08' give 4. Anything else gives NULL, so
                ' '06' yields 2 and '09' yields NULL.
                Dim listaRemunPerApurComCategEExposicao As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, Movimento.id AS ideDmDev, CASE WHEN AFPAI07.OCORRENCIA = '00' OR AFPAI07.OCORRENCIA = '01' OR AFPAI07.OCORRENCIA = '05' THEN 1 WHEN AFPAI07.OCORRENCIA = '02' OR AFPAI07.OCORRENCIA = '06' THEN 2 WHEN AFPAI07.OCORRENCIA = '03' OR AFPAI07.OCORRENCIA = '07' THEN 3 WHEN AFPAI07.OCORRENCIA = '04' OR AFPAI07.OCORRENCIA = '08' THEN 4 ELSE NULL END AS grauExp " &
                    "FROM AFPAI07 " &
                        "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                        "INNER JOIN AFPAI06 on AFPAI07.CODEMP = AFPAI06.CODEMP AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA AND AFPAI07.Ano = AFPAI06.ANO AND AFPAI07.MES = AFPAI06.MES AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN " &
                        "INNER JOIN Movimento ON Movimento.CODEMP = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.MES = AFPAI07.MES " &
                        "INNER JOIN AFPAI20 ON AFPAI07.codemp = AFPAI20.codemp AND AFPAI07.codfirma = AFPAI20.codfirma AND AFPAI07.ano = AFPAI20.ano AND AFPAI07.mes = AFPAI20.mes AND AFPAI07.chapa = AFPAI20.chapa AND Movimento.Movto = AFPAI20.MOVTO " &
                    "WHERE( AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes) " &
                        "AND AFPAI07.NaoGerarEsocial = 0 " &
                        "AND ( Movimento.IDTipoCalculo IN ( 30, 31 ) ) " &
                        "AND AFPAI07.TIPOPREV = 1 " &
                        "AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 ) " &
                        "AND AFPAI06.Regime = 2"
                ' These rows are mapped into S1200RemunPerApur only to look up grauExp later.
                ' DISTINCT includes grauExp, so a worker whose payslip rows carry OCORRENCIA codes
                ' from different groups gets more than one row here.
                Dim listaRemunPerApurComCategEExposicaoMapeada = cn.Query(Of S1200RemunPerApur)(listaRemunPerApurComCategEExposicao, New With {.Ano = [Shared].Ano, .Mes = [Shared].Mes}).ToList

                ' A record is added for every CPF here, even when no payslip below matches it.
                For Each principal As S1200Mapping In listaCpfNoESocialMapeada
                    ' One record is built per CPF. Its nested lists are filled only from rows
                    ' whose keys match this CPF.
                    Dim infoStat As New S1200Mapping
                    infoStat.cpf = principal.cpf
                    ' When a CPF has several name rows, FirstOrDefault takes whichever row the
                    ' name query returns first.
                    infoStat.nome = listaCpfBasePrincipalMapeada.Where(Function(x) x.cpf = principal.cpf).DefaultIfEmpty(New S1200Mapping).FirstOrDefault.nome
                    ' indApuracao is set to 1 for every record, and observacao to the same fixed
                    ' text.
                    infoStat.indApuracao = 1
                    infoStat.observacao = "Desligamento para trabalhadores Estatutarios"
                    ' Mes is padded to two digits, so Mes "3" produces perApur Ano & "-03".
                    Dim perApurMensal = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0"c)
                    infoStat.perApur = perApurMensal

                    ' This collects the payslips for this CPF. It is assigned to the record only
                    ' when it ends up non-empty.
                    Dim listaDeDmDevs As New List(Of S1200Dmdev)
                    ' The payslip query is DISTINCT over CPF, payslip, worker ID and category. So
                    ' one payslip id can appear twice for a CPF, for example under two categories,
                    ' and then it yields two separate payslip entries.
                    For Each lk In listaDmDevPRINCIPALMapeada
                        If principal.cpf = lk.cpf Then
                            ' Only the payslip id and category are copied. The worker ID and CPF
                            ' stay on lk and are used as match keys below.
                            Dim dmDev As New S1200Dmdev
                            dmDev.ideDmDev = lk.ideDmDev
                            dmDev.codCateg = lk.codCateg
                            ' This holds the workplaces for this payslip.
                            Dim listaIsePerApurIdeEstabLot As New List(Of S1200InfoPerApurIdeEstabLot)
                            For Each ide In listaDasInfoPerApurIdeEstabLot
                                ' A workplace belongs to a payslip only when category, CPF and
                                ' payslip id all match.
                                If ide.categoriaEsocial = dmDev.codCateg AndAlso ide.cpf = lk.cpf AndAlso ide.ideDmDev = lk.ideDmDev Then
                                    ' Only tpInsc, nrInsc and codLotacao are copied into the
                                    ' output. The CPF, payslip and category on ide are used only
                                    ' for matching.
                                    Dim iseide As New S1200InfoPerApurIdeEstabLot
                                    iseide.tpInsc = ide.tpInsc
                                    iseide.nrInsc = ide.nrInsc
                                    iseide.codLotacao = ide.codLotacao

                                    ' This holds the remunerations for this workplace.
                                    Dim listaRemuneracoesPorPeriodo As New List(Of S1200RemunPerApur)
                                    For Each rpap In listaDeRemunPerApur
                                        ' The payslip is compared through ide.ideDmDev, which
                                        ' already equals lk.ideDmDev from the workplace match. So
                                        ' remuneration rows are effectively keyed on the same
                                        ' category, CPF and payslip.
                                        If ide.categoriaEsocial = rpap.codCateg AndAlso rpap.cpf = principal.cpf AndAlso rpap.ideDmDev = ide.ideDmDev Then
                                            ' Only matricula is copied here. The item list and
                                            ' grauExp are set after the item loop.
                                            Dim remun As New S1200RemunPerApur
                                            remun.matricula = rpap.matricula
                                            ' This collects the items for this remuneration. The
                                            ' duplicate checks below read it, so its contents at
                                            ' each step affect what gets added next.
                                            Dim listainfoRemun As New List(Of S1200InfoPerApurItensRemun)

                                            ' The loop scans the whole item list for every
                                            ' remuneration and takes the rows whose worker ID and
                                            ' payslip match.
                                            For Each irp In listaDeInfoPerApurItensRemun
                                                ' Items are matched to the worker by IDTrabalhador
                                                ' and to the payslip by ideDmDev.
                                                If rpap.IDTrabalhador = irp.IDTrabalhador AndAlso rpap.ideDmDev = irp.ideDmDev Then
                                                    ' The count runs over the items of this worker's
                                                    ' payslip only.
                                                    Dim quantRubr = listaDeInfoPerApurItensRemun.Where(Function(x) x.ideTabRubr = irp.ideTabRubr AndAlso x.IDTrabalhador = irp.IDTrabalhador AndAlso x.ideDmDev = irp.ideDmDev).Count
                                                    ' An ideTabRubr that appears once on this worker's
                                                    ' payslip is copied as is. For example, two rows
                                                    ' with ideTabRubr 10 give a count of 2 and go to the
                                                    ' ElseIf instead.
                                                    If quantRubr = 1 Then
                                                        ' Only the output fields are copied. CHAPA,
                                                        ' categoria, CodIncFGTS and IDTipoCalculo are left
                                                        ' out.
                                                        Dim inforem As New S1200InfoPerApurItensRemun
                                                        inforem.IDTrabalhador = irp.IDTrabalhador
                                                        inforem.ideDmDev = irp.ideDmDev
                                                        inforem.codRubr = irp.codRubr
                                                        inforem.ideTabRubr = irp.ideTabRubr
                                                        ' The quantity, factor and value pass through
                                                        ' FormatDecimalPlaces from ExtendedMethods with 2.
                                                        ' Both qtdRubr and fatorRubr start from the same
                                                        ' HVENDES column.
                                                        inforem.qtdRubr = irp.qtdRubr.FormatDecimalPlaces(2)
                                                        inforem.fatorRubr = irp.fatorRubr.FormatDecimalPlaces(2)
                                                        inforem.vrRubr = irp.vrRubr.FormatDecimalPlaces(2)
                                                        inforem.indApurIR = irp.indApurIR
                                                        listainfoRemun.Add(inforem)
                                                    ElseIf quantRubr > 1 Then
                                                        ' Filtering by irp.categoria leaves a single
                                                        ' distinct value, so tipCateg is irp.categoria as an
                                                        ' Integer.
                                                        Dim listaEventos = listaDeInfoPerApurItensRemun.Where(Function(x) x.categoria = irp.categoria AndAlso x.IDTrabalhador = irp.IDTrabalhador AndAlso x.ideDmDev = irp.ideDmDev).ToList
                                                        ' SingleOrDefault would throw if more than one
                                                        ' distinct value were left. The Catch would then
                                                        ' turn the whole result into an empty list.
                                                        Dim tipCateg As Integer = listaEventos.Select(Function(x) x.categoria).Distinct.SingleOrDefault
                                                        ' For these categories, one entry is kept per
                                                        ' codRubr.
                                                        If tipCateg = 20 Or tipCateg = 12 Or tipCateg = 19 Or tipCateg = 2 Or tipCateg = 21 Then
                                                            ' irp itself matches, so this is never Nothing.
                                                            ' When the payslip has the same codRubr more than
                                                            ' once, the first item is taken.
                                                            Dim eventoPriioritario = listaEventos.Where(Function(x) x.codRubr = irp.codRubr).FirstOrDefault
                                                            ' This check stops the same codRubr from being added
                                                            ' twice to this remuneration.
                                                            Dim contador = listainfoRemun.Where(Function(x) x.codRubr = irp.codRubr).Count
                                                            ' For example, if this payslip has two category 12
                                                            ' rows that share a CodRubr, the first pass through
                                                            ' the loop adds one entry. On the second pass
                                                            ' contador is 1, so nothing more is added.
                                                            If contador = 0 Then
                                                                Dim inforem As New S1200InfoPerApurItensRemun
                                                                ' The fields come from eventoPriioritario, the first
                                                                ' row with this codRubr in query order. That row may
                                                                ' be a different one from irp.
                                                                inforem.IDTrabalhador = eventoPriioritario.IDTrabalhador
                                                                inforem.ideDmDev = eventoPriioritario.ideDmDev
                                                                inforem.codRubr = eventoPriioritario.codRubr
                                                                inforem.ideTabRubr = eventoPriioritario.ideTabRubr
                                                                inforem.qtdRubr = eventoPriioritario.qtdRubr.FormatDecimalPlaces(2)
                                                                inforem.fatorRubr = eventoPriioritario.fatorRubr.FormatDecimalPlaces(2)
                                                                inforem.vrRubr = eventoPriioritario.vrRubr.FormatDecimalPlaces(2)
                                                                inforem.indApurIR = eventoPriioritario.indApurIR
                                                                listainfoRemun.Add(inforem)
                                                            End If
                                                        Else
                                                            ' For other categories, the item kept is the first
                                                            ' one in the category with CodIncFGTS = 0. If there
                                                            ' are none, nothing is added.
                                                            Dim eventoPriioritario = listaEventos.Where(Function(x) x.CodIncFGTS = 0).FirstOrDefault
                                                            ' Every item carries indApurIR 0 from the query, so
                                                            ' this count is zero only while listainfoRemun is
                                                            ' empty. After any item is added, this branch adds
                                                            ' nothing more.
                                                            Dim contador = listainfoRemun.Where(Function(x) x.indApurIR = 0).Count
                                                            ' For example, a payslip in category 5 whose only
                                                            ' items are two rows of ideTabRubr 10 adds the
                                                            ' lowest-CodRubr row with CodIncFGTS 0 on the first
                                                            ' pass. On the second pass contador is already 1. If
                                                            ' no row in the category has CodIncFGTS 0, the
                                                            ' remuneration gets no items.
                                                            If contador = 0 AndAlso eventoPriioritario IsNot Nothing Then
                                                                Dim inforem As New S1200InfoPerApurItensRemun
                                                                ' The item added here may belong to a different
                                                                ' ideTabRubr than irp. It is any item in the same
                                                                ' category of this payslip.
                                                                inforem.IDTrabalhador = eventoPriioritario.IDTrabalhador
                                                                inforem.ideDmDev = eventoPriioritario.ideDmDev
                                                                inforem.codRubr = eventoPriioritario.codRubr
                                                                inforem.ideTabRubr = eventoPriioritario.ideTabRubr
                                                                inforem.qtdRubr = eventoPriioritario.qtdRubr.FormatDecimalPlaces(2)
                                                                inforem.fatorRubr = eventoPriioritario.fatorRubr.FormatDecimalPlaces(2)
                                                                inforem.vrRubr = eventoPriioritario.vrRubr.FormatDecimalPlaces(2)
                                                                inforem.indApurIR = eventoPriioritario.indApurIR
                                                                listainfoRemun.Add(inforem)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                            ' The list may still be empty here. That empty case
                                            ' decides below whether this remuneration is kept.
                                            remun.listaInfoPerApurItensRemun = listainfoRemun
                                            ' At most one exposure row may exist per worker and
                                            ' payslip. With no row, DefaultIfEmpty supplies a
                                            ' blank record, so grauExp keeps its default.
                                            remun.grauExp = listaRemunPerApurComCategEExposicaoMapeada.Where(Function(x) x.IDTrabalhador = rpap.IDTrabalhador AndAlso x.ideDmDev = rpap.ideDmDev).DefaultIfEmpty(New S1200RemunPerApur).SingleOrDefault.grauExp
                                            ' A remuneration entry is kept only if it has at least
                                            ' one item. The workplace and payslip above it are
                                            ' still added when this leaves their lists empty.
                                            If listainfoRemun.Count > 0 Then
                                                listaRemuneracoesPorPeriodo.Add(remun)
                                            End If
                                        End If
                                    Next
                                    ' Each workplace owns its own remuneration list. A new list is
                                    ' made for every workplace, so no list is shared between
                                    ' workplaces.
                                    iseide.listaRemunPerApur = listaRemuneracoesPorPeriodo
                                    ' The workplace is added here whether or not any remuneration
                                    ' survived the filter above.
                                    listaIsePerApurIdeEstabLot.Add(iseide)
                                End If
                            Next
                            ' The list may be empty if no workplace row matched this payslip's
                            ' category, CPF and id. The payslip is still added.
                            dmDev.listaInfoPerApurIdeEstabLot = listaIsePerApurIdeEstabLot
                            listaDeDmDevs.Add(dmDev)
                        End If
                    Next
                    ' listaDmDev is left unassigned when the CPF has no matching payslip.
                    If listaDeDmDevs.Count > 0 Then
                        ' When no payslip matched, listaDmDev keeps whatever value S1200Mapping
                        ' gives it by default.
                        infoStat.listaDmDev = listaDeDmDevs
                    End If

                    ' Records with no payslips are added too, so the count of retorno always
                    ' equals the number of CPFs from the first query.
                    retorno.Add(infoStat)
                Next
                ' Returning inside the Using still disposes the connection before the caller gets
                ' the list.
                Return retorno
            End Using
        Catch ex As Exception
            ' ex.ToString shows the exception type, message and stack trace to the user in a modal
            ' dialog. This blocks the call until the dialog is closed.
            MsgBox(ex.ToString)
            ' An empty list comes back both when the first query finds no CPF and after any
            ' failure that was reported above.
            Return New List(Of S1200Mapping)
        End Try
    End Function

End Class
