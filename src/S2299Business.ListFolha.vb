Imports MySql.Data.MySqlClient
Imports Dapper
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Partial Public Class S2299Business

    ''' <summary>
    ''' Builds one S2299Mapping per dismissed worker for [Shared].Ano and [Shared].Mes, with DmDev,
    ''' establishment, pay-item, loan and other-employer data attached. Every list is loaded once up
    ''' front, then joined in memory by IDTrabalhador and ideDmDev.
    ''' </summary>
    Public Function ListFolha() As List(Of S2299Mapping)
        ' The Using block sits inside this Try, so a failure while creating the connection is
        ' caught as well. When a query throws, the Using disposes the connection before the Catch
        ' runs.
        Try
            ' The connection is closed when the Using block ends, including when a query throws.
            Using Conexao As SqlConnection = New Connection().banco
                ' Gets one entry for each row of ListSomenteMovViewer, added in that list's order
                ' at the end of each loop pass. It is returned as it stands, so a month with no
                ' qualifying workers gives an empty list.
                Dim ListaFinal As List(Of S2299Mapping) = New List(Of S2299Mapping)
                ' The lists declared here receive whole-month result sets. None is filtered per
                ' worker in SQL, so every match to a worker or ideDmDev happens in the loops
                ' further down.
                Dim ListSomenteMovViewer As List(Of S2299Mapping)
                Dim ListDadosIniciais As List(Of S2299Mapping)
                ' Receives one row for each worker, Movimento and categoriaEsocial. The loop
                ' copies only IDTrabalhador, ideDmDev and categoriaEsocial from it into the DmDev
                ' entries.
                Dim ListMovReal As List(Of S2299DmDev)
                Dim ListParaExtrair As List(Of S2299InfoPerApur_IdeEstabLot)
                ' Has no query of its own. It is filled by appending the seven pay-item lists once
                ' they have all been loaded.
                Dim ListItensEsocialRendimentos As List(Of S2299InfoPerApur_DetVerbas)
                Dim ListItensEsocialNormal As List(Of S2299InfoPerApur_DetVerbas)
                Dim ListItensEsocialEnfermidade As List(Of S2299InfoPerApur_DetVerbas)
                Dim ListItensEsocialMolestia As List(Of S2299InfoPerApur_DetVerbas)
                Dim ListItensEsocialMolestiaSimplificado As List(Of S2299InfoPerApur_DetVerbas)

                ' Dapper maps these properties to @Ano and @Mes, and each query casts them to INT.
                Dim Parametros = New With {.Ano = [Shared].Ano, .Mes = [Shared].Mes}

                ' This query decides the output: one S2299Mapping per row, in IDTrabalhador order.
                ' matricula is CHAPA, a hyphen, then [Shared].CodigoEstabelecimento; for example,
                ' CHAPA 123 with code 5 gives "123-5". Rows with no AFPAI09 match are dropped by
                ' the ID IS NOT NULL test.
                Dim Consulta As String = "SELECT AFPAI09.ID AS IDTrabalhador, afpai09.CPF AS Cpf, cast(AFPAI09.chapa as nvarchar) + '-" & [Shared].CodigoEstabelecimento & "' as matricula, AFPAI09.NOME AS nmTrab FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA WHERE( AFPAI07.ANO = CAST(@Ano AS INT) AND AFPAI07.MES = CAST(@Mes AS INT) AND afpai07.ATIVID = 1 and AFPAI07.DTDEMISSAO IS not NULL) AND (afpai07.CategoriaEsocial in (101,102,103,104,105,106,301,302,303,306,307,308,309)) " & " and AFPAI07.NaoGerarEsocial = 0 and AFPAI07.TIPMOVTO IN(1,2,8,13,20,22) " & " and (AFPAI09.ID is not null) " & " ORDER BY AFPAI09.ID"
                ' Dapper fills the properties by column name without regard to case, so the alias
                ' Cpf reaches the cpf property. There is no DISTINCT here, so a worker with two
                ' qualifying AFPAI07 rows in the month comes back twice and gets two entries in
                ' the result.
                ListSomenteMovViewer = Conexao.Query(Of S2299Mapping)(Consulta, Parametros).ToList

                ' This query has no NaoGerarEsocial or TIPMOVTO filter, so it can hold workers the
                ' first query left out; it is only read by IDTrabalhador. indPagtoAPI is 'S' only
                ' when TipoAvisoPrevio equals the full text '2 - Indenizado pelo Empregador', and
                ' any other text gives 'N'. pensAlim is fixed at '0'. dtAvPrv, percAliment and
                ' vrAlim are not selected, so they keep the S2299Mapping defaults.
                Consulta = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, AFPAI07.MotivoDesligamentoEsocial as mtvDeslig, AFPAI07.DTDEMISSAO as dtDeslig, CASE WHEN AFPAI07.TipoAvisoPrevio = '2 - Indenizado pelo Empregador' THEN 'S' ELSE 'N' END as indPagtoAPI, afpai07.DataAvisoPrevio AS dtProjFimApi, AFPAI06.Regime as tpRegtrab, " & " AFPAI07.TIPOPREV AS tpRegPrev, '0' as pensAlim" & " FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI06 ON AFPAI07.CODEMP= AFPAI06.CODEMP AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA AND AFPAI07.ANO = AFPAI06.ANO AND AFPAI07.MES = AFPAI06.MES AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN WHERE( AFPAI07.ANO = CAST(@Ano AS INT) AND AFPAI07.MES = CAST(@Mes AS INT) AND ( AFPAI07.DTDEMISSAO IS not NULL) AND afpai07.ATIVID = 1 ) AND ( afpai07.CategoriaEsocial in (101,102,103,104,105,106,301,302,303,306,307,308,309 )) " & " and (AFPAI09.ID is not null) " & " ORDER BY AFPAI09.ID"
                ' ListDadosIniciais is only read through the per-field lookups in the loop, so a
                ' worker who is here but not in ListSomenteMovViewer is never used. AFPAI06 is
                ' joined on CGFUNCAO, and tpRegtrab comes back NULL when the worker's function has
                ' no AFPAI06 row for the month.
                ListDadosIniciais = Conexao.Query(Of S2299Mapping)(Consulta, Parametros).ToList

                ' Movimento is joined on company, firm, year, month, calculation type and movto,
                ' but not on CHAPA, so one ideDmDev can belong to several workers. That is why
                ' most matches below pair ideDmDev with IDTrabalhador. The test on
                ' Movimento.IDTipoCalculo drops rows where the LEFT JOIN found no Movimento, since
                ' NULL is never IN (30, 31). Compared with the first query, this category list
                ' adds 107, 108, 111, 310 and 312 and leaves out 308.
                Consulta = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.cpf AS CPF, AFPAI09.CHAPA, Movimento.ID AS ideDmDev, AFPAI07.CategoriaEsocial AS categoriaEsocial FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CODFIRMA AND AFPAI20.ANO = ItemESocial.ANO AND AFPAI20.MES = ItemESocial.MES AND AFPAI20.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND Movimento.movto = AFPAI20.MOVTO WHERE AFPAI07.ANO = CAST(@Ano AS INT) AND afpai07.mes = CAST(@Mes AS INT) AND AFPAI07.DTDEMISSAO IS NOT NULL AND afpai07.ATIVID = 1 AND Movimento.IDTipoCalculo IN( 30, 31) AND afpai07.CategoriaEsocial IN (101, 102, 103, 104, 105, 106, 107, 108, 111, 301, 302, 303, 306, 307, 309, 310, 312) AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 ) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI06.Regime = 1 ORDER BY AFPAI09.ID"
                ' This query also requires AFPAI06.Regime = 1, and its category list differs from
                ' the first query's. For example, a worker with CategoriaEsocial 308, or with
                ' Regime 2, still gets an output entry, but his listaDmDev is empty. Rows for
                ' categories 107, 108, 111, 310 and 312 are loaded but no loop pass ever reaches
                ' them, because the loop is driven by the first query.
                ListMovReal = Conexao.Query(Of S2299DmDev)(Consulta, Parametros).ToList()

                ' tpInsc is 1 for a 14-character CGC and NULL otherwise. AFPAI02 is joined by
                ' company, firm, year and month only, so one ideDmDev can come back with several
                ' establishment rows. The loop below keeps the first one per worker and ideDmDev.
                Consulta = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.cpf AS CPF, AFPAI09.CHAPA, Movimento.ID AS ideDmDev, CASE WHEN LEN( AFPAI02.CGC) = 14 THEN 1 ELSE NULL END AS tpInsc, AFPAI02.CGC AS nrInsc, AFPAI02.CodFirma AS CodLotacao FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN AFPAI06 ON AFPAI07.CODEMP = AFPAI06.CODEMP AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA AND AFPAI07.ANO = AFPAI06.ANO AND AFPAI07.MES = AFPAI06.MES AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN LEFT JOIN AFpai02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA AND AFPAI07.ANO = AFPAI02.ano AND AFPAI07.mes = AFPAI02.mes LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CODFIRMA AND AFPAI20.ANO = ItemESocial.ANO AND AFPAI20.MES = ItemESocial.MES AND AFPAI20.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND Movimento.movto = AFPAI20.MOVTO WHERE AFPAI07.ANO = CAST(@Ano AS INT) AND afpai07.mes = CAST(@Mes AS INT) AND AFPAI07.DTDEMISSAO IS NOT NULL AND afpai07.ATIVID = 1 AND Movimento.IDTipoCalculo IN ( 30, 31 ) AND afpai07.CategoriaEsocial IN (101, 102, 103, 104, 105, 106, 107, 108, 111, 301, 302, 303, 306, 307, 309, 310, 312) AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 )  AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI06.Regime = 1 ORDER BY AFPAI09.ID"
                ' DISTINCT covers the whole select list, so one worker and ideDmDev yields several
                ' rows when AFPAI02 has more than one CGC or CodFirma for the month. As with
                ' ListMovReal, rows where the LEFT JOIN found no Movimento fail the IDTipoCalculo
                ' test and are not returned.
                ListParaExtrair = Conexao.Query(Of S2299InfoPerApur_IdeEstabLot)(Consulta, Parametros).ToList()

                ' Created empty here and filled only after all seven item queries have run. The
                ' AddRange calls below fix both its contents and its order.
                ListItensEsocialRendimentos = New List(Of S2299InfoPerApur_DetVerbas)

                ' Base list of pay items for the month. Unlike the queries below it has no
                ' DISTINCT, so repeated AFPAI20 rows stay repeated. qtdRubr and fatorRubr both
                ' come from HVENDES, and indApurIR is fixed at 0. Items with Deletado set are left
                ' out.
                Consulta = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, AFPAI09.cpf, Movimento.ID AS ideDmDev, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI20.HVENDES AS qtdRubr, AFPAI20.HVENDES AS fatorRubr, AFPAI20.VALVENDES AS vrRubr, 0 AS indApurIR, afpai07.categoria AS categoria, itemEsocial.CodIncFGTS, itemEsocial.NatRubr as NatRubr FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CODFIRMA AND AFPAI20.ANO = ItemESocial.ANO AND AFPAI20.MES = ItemESocial.MES AND AFPAI20.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND Movimento.movto = AFPAI20.MOVTO WHERE AFPAI07.ANO = CAST(@Ano AS INT) AND afpai07.mes = CAST(@Mes AS INT) AND AFPAI07.DTDEMISSAO IS NOT NULL AND afpai07.ATIVID = 1 AND Movimento.IDTipoCalculo IN( 30, 31) AND afpai07.CategoriaEsocial IN (101, 102, 103, 104, 105, 106, 107, 108, 111, 301, 302, 303, 306, 307, 309, 310, 312) AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 ) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI06.Regime = 1 " & " AND ItemESocial.Deletado IS NULL ORDER BY AFPAI09.ID, Movimento.ID, 	ItemESocial.CodRubr"
                ' ideTabRubr is ItemESocial.CodVendes, the same column the 1015 to 1020 queries
                ' filter on. A normal row and a special row for the same item therefore share
                ' codRubr, ideTabRubr and categoria, and they differ in vrRubr.
                ListItensEsocialNormal = Conexao.Query(Of S2299InfoPerApur_DetVerbas)(Consulta, Parametros).ToList()

                ' This query returns rows for CodVendes 1015 where BasesItemIR.Desconto65 is above
                ' zero. They are valued from Desconto65 instead of AFPAI20.VALVENDES. The normal
                ' query also returns the same item with its AFPAI20 value.
                Consulta = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, AFPAI09.cpf, Movimento.ID AS ideDmDev, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI20.HVENDES AS qtdRubr, AFPAI20.HVENDES AS fatorRubr, BasesItemIR.Desconto65 AS vrRubr, 0 AS indApurIR, afpai07.categoria AS categoria, itemEsocial.CodIncFGTS, itemEsocial.NatRubr AS NatRubr FROM AFPAI07 LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CODFIRMA AND AFPAI20.ANO = ItemESocial.ANO AND AFPAI20.MES = ItemESocial.MES AND AFPAI20.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND Movimento.movto = AFPAI20.MOVTO WHERE AFPAI07.ANO = CAST(@Ano AS INT) AND afpai07.mes = CAST(@Mes AS INT) AND AFPAI07.DTDEMISSAO IS NOT NULL AND afpai07.ATIVID = 1 AND Movimento.IDTipoCalculo IN(30, 31) AND afpai07.CategoriaEsocial IN ( 101, 102, 103, 104, 105, 106, 107, 108, 111, 301, 302, 303, 306, 307, 309, 310, 312) AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI06.Regime = 1 AND ItemESocial.Deletado IS NULL AND BasesItemIR.Desconto65 > 0 AND ItemESocial.CodVendes = 1015 ORDER BY AFPAI09.ID, Movimento.ID, ItemESocial.CodRubr"
                ' ListItensEsocialEnfermidade receives these CodVendes 1015 rows. The BasesItemIR
                ' join can match several rows per worker. DISTINCT folds them into one unless
                ' their Desconto65 values differ.
                ListItensEsocialEnfermidade = Conexao.Query(Of S2299InfoPerApur_DetVerbas)(Consulta, Parametros).ToList()

                ' Same as the query above, but for CodVendes 1016, also valued from Desconto65.
                Consulta = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, AFPAI09.cpf, Movimento.ID AS ideDmDev, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI20.HVENDES AS qtdRubr, AFPAI20.HVENDES AS fatorRubr, BasesItemIR.Desconto65 AS vrRubr, 0 AS indApurIR, afpai07.categoria AS categoria, itemEsocial.CodIncFGTS, itemEsocial.NatRubr AS NatRubr FROM AFPAI07 LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CODFIRMA AND AFPAI20.ANO = ItemESocial.ANO AND AFPAI20.MES = ItemESocial.MES AND AFPAI20.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND Movimento.movto = AFPAI20.MOVTO WHERE AFPAI07.ANO = CAST(@Ano AS INT) AND afpai07.mes = CAST(@Mes AS INT) AND AFPAI07.DTDEMISSAO IS NOT NULL AND afpai07.ATIVID = 1 AND Movimento.IDTipoCalculo IN(30, 31) AND afpai07.CategoriaEsocial IN ( 101, 102, 103, 104, 105, 106, 107, 108, 111, 301, 302, 303, 306, 307, 309, 310, 312) AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI06.Regime = 1 AND ItemESocial.Deletado IS NULL AND BasesItemIR.Desconto65 > 0 AND ItemESocial.CodVendes = 1016 ORDER BY AFPAI09.ID, Movimento.ID, ItemESocial.CodRubr"
                ' ListItensEsocialMolestia receives these CodVendes 1016 rows. Apart from the
                ' CodVendes value, the text matches the 1015 query, so a change to the shared
                ' joins or filters has to be repeated in each of the item queries to keep them in
                ' step.
                ListItensEsocialMolestia = Conexao.Query(Of S2299InfoPerApur_DetVerbas)(Consulta, Parametros).ToList()

                ' This query covers CodVendes 1017. It is valued from BasesItemIR.MolestiaGrave
                ' and kept only when that value is above zero.
                Consulta = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, AFPAI09.cpf, Movimento.ID AS ideDmDev, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI20.HVENDES AS qtdRubr, AFPAI20.HVENDES AS fatorRubr, BasesItemIR.MolestiaGrave AS vrRubr, 0 AS indApurIR, afpai07.categoria AS categoria, itemEsocial.CodIncFGTS, itemEsocial.NatRubr AS NatRubr FROM AFPAI07 LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CODFIRMA AND AFPAI20.ANO = ItemESocial.ANO AND AFPAI20.MES = ItemESocial.MES AND AFPAI20.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND Movimento.movto = AFPAI20.MOVTO WHERE AFPAI07.ANO = CAST(@Ano AS INT) AND afpai07.mes = CAST(@Mes AS INT) AND AFPAI07.DTDEMISSAO IS NOT NULL AND afpai07.ATIVID = 1 AND Movimento.IDTipoCalculo IN(30, 31) AND afpai07.CategoriaEsocial IN ( 101, 102, 103, 104, 105, 106, 107, 108, 111, 301, 302, 303, 306, 307, 309, 310, 312) AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI06.Regime = 1 AND ItemESocial.Deletado IS NULL AND BasesItemIR.MolestiaGrave > 0 AND ItemESocial.CodVendes = 1017 ORDER BY AFPAI09.ID, Movimento.ID, ItemESocial.CodRubr"
                ' ListItensEsocialMolestiaSimplificado receives these CodVendes 1017 rows. When a
                ' worker has no BasesItemIR row for the month, the LEFT JOIN leaves MolestiaGrave
                ' NULL and the > 0 test drops the row, so that worker gets no 1017 row.
                ListItensEsocialMolestiaSimplificado = Conexao.Query(Of S2299InfoPerApur_DetVerbas)(Consulta, Parametros).ToList()

                ' This query covers CodVendes 1018 and is also valued from MolestiaGrave.
                Consulta = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, AFPAI09.cpf, Movimento.ID AS ideDmDev, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI20.HVENDES AS qtdRubr, AFPAI20.HVENDES AS fatorRubr, BasesItemIR.MolestiaGrave AS vrRubr, 0 AS indApurIR, afpai07.categoria AS categoria, itemEsocial.CodIncFGTS, itemEsocial.NatRubr AS NatRubr FROM AFPAI07 LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CODFIRMA AND AFPAI20.ANO = ItemESocial.ANO AND AFPAI20.MES = ItemESocial.MES AND AFPAI20.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND Movimento.movto = AFPAI20.MOVTO WHERE AFPAI07.ANO = CAST(@Ano AS INT) AND afpai07.mes = CAST(@Mes AS INT) AND AFPAI07.DTDEMISSAO IS NOT NULL AND afpai07.ATIVID = 1 AND Movimento.IDTipoCalculo IN(30, 31) AND afpai07.CategoriaEsocial IN ( 101, 102, 103, 104, 105, 106, 107, 108, 111, 301, 302, 303, 306, 307, 309, 310, 312) AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI06.Regime = 1 AND ItemESocial.Deletado IS NULL AND BasesItemIR.MolestiaGrave > 0 AND ItemESocial.CodVendes = 1018 ORDER BY AFPAI09.ID, Movimento.ID, ItemESocial.CodRubr"
                ' ListItensEsocialMolestiaCompleto is declared where it is assigned, not with the
                ' lists above. It holds the CodVendes 1018 rows.
                Dim ListItensEsocialMolestiaCompleto As List(Of S2299InfoPerApur_DetVerbas) = Conexao.Query(Of S2299InfoPerApur_DetVerbas)(Consulta, Parametros).ToList()

                ' This query covers CodVendes 1019. It is valued from BasesItemIR.DescontoSimp and
                ' kept only when that value is above zero.
                Consulta = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, AFPAI09.cpf, Movimento.ID AS ideDmDev, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI20.HVENDES AS qtdRubr, AFPAI20.HVENDES AS fatorRubr, BasesItemIR.DescontoSimp AS vrRubr, 0 AS indApurIR, afpai07.categoria AS categoria, itemEsocial.CodIncFGTS, itemEsocial.NatRubr AS NatRubr FROM AFPAI07 LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CODFIRMA AND AFPAI20.ANO = ItemESocial.ANO AND AFPAI20.MES = ItemESocial.MES AND AFPAI20.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND Movimento.movto = AFPAI20.MOVTO WHERE AFPAI07.ANO = CAST(@Ano AS INT) AND afpai07.mes = CAST(@Mes AS INT) AND AFPAI07.DTDEMISSAO IS NOT NULL AND afpai07.ATIVID = 1 AND Movimento.IDTipoCalculo IN (30, 31) AND afpai07.CategoriaEsocial IN ( 101, 102, 103, 104, 105, 106, 107, 108, 111, 301, 302, 303, 306, 307, 309, 310, 312) AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI06.Regime = 1 AND ItemESocial.Deletado IS NULL AND BasesItemIR.DescontoSimp > 0 AND ItemESocial.CodVendes = 1019 ORDER BY AFPAI09.ID, Movimento.ID, ItemESocial.CodRubr"
                ' ListItensEsocialSimp65 holds the CodVendes 1019 rows. A DescontoSimp of zero or
                ' NULL leaves the worker out of both this list and the 1020 list.
                Dim ListItensEsocialSimp65 As List(Of S2299InfoPerApur_DetVerbas) = Conexao.Query(Of S2299InfoPerApur_DetVerbas)(Consulta, Parametros).ToList()

                ' This query covers CodVendes 1020 and is also valued from DescontoSimp.
                Consulta = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, AFPAI09.cpf, Movimento.ID AS ideDmDev, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI20.HVENDES AS qtdRubr, AFPAI20.HVENDES AS fatorRubr, BasesItemIR.DescontoSimp AS vrRubr, 0 AS indApurIR, afpai07.categoria AS categoria, itemEsocial.CodIncFGTS, itemEsocial.NatRubr AS NatRubr FROM AFPAI07 LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CODFIRMA AND AFPAI20.ANO = ItemESocial.ANO AND AFPAI20.MES = ItemESocial.MES AND AFPAI20.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND Movimento.movto = AFPAI20.MOVTO WHERE AFPAI07.ANO = CAST(@Ano AS INT) AND afpai07.mes = CAST(@Mes AS INT) AND AFPAI07.DTDEMISSAO IS NOT NULL AND afpai07.ATIVID = 1 AND Movimento.IDTipoCalculo IN(30, 31) AND afpai07.CategoriaEsocial IN ( 101, 102, 103, 104, 105, 106, 107, 108, 111, 301, 302, 303, 306, 307, 309, 310, 312) AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI06.Regime = 1 AND ItemESocial.Deletado IS NULL AND BasesItemIR.DescontoSimp > 0 AND ItemESocial.CodVendes = 1020 ORDER BY AFPAI09.ID, Movimento.ID, ItemESocial.CodRubr"
                ' ListItensEsocialSimpCompleto holds the CodVendes 1020 rows. Like the other
                ' special lists, it is only read through the combined list.
                Dim ListItensEsocialSimpCompleto As List(Of S2299InfoPerApur_DetVerbas) = Conexao.Query(Of S2299InfoPerApur_DetVerbas)(Consulta, Parametros).ToList()

                ' The append order sets the order in which items reach ListaEsoc for each
                ' ideDmDev: normal items first, then the rows for 1015 to 1020.
                ListItensEsocialRendimentos.AddRange(ListItensEsocialNormal)
                ' From here on, one worker's rows are no longer next to each other in the combined
                ' list, because each appended list starts again at the lowest IDTrabalhador. The
                ' loops below filter by worker and ideDmDev and do not rely on position.
                ListItensEsocialRendimentos.AddRange(ListItensEsocialEnfermidade)
                ListItensEsocialRendimentos.AddRange(ListItensEsocialMolestia)
                ListItensEsocialRendimentos.AddRange(ListItensEsocialMolestiaSimplificado)
                ListItensEsocialRendimentos.AddRange(ListItensEsocialMolestiaCompleto)
                ListItensEsocialRendimentos.AddRange(ListItensEsocialSimp65)
                ' AddRange copies rows with no duplicate check, so a row appears once for every
                ' list it came from. The IDEsoc counts below depend on that.
                ListItensEsocialRendimentos.AddRange(ListItensEsocialSimpCompleto)

                ' Only IDTrabalhador, ideDmDev and grauExp of these rows are read below, to set
                ' grauExp on each establishment entry.
                Dim ListMolestia13Anterior As List(Of S2299InfoPerAnt_IdeEstabLot)
                ' grauExp mapping: OCORRENCIA '00', '01' or '05' gives 1; '02' or '06' gives 2;
                ' '03' or '07' gives 3; '04' or '08' gives 4; anything else gives NULL. For
                ' example, '06' maps to 2.
                Consulta = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, Movimento.id AS ideDmDev, CASE WHEN AFPAI07.OCORRENCIA = '00' OR AFPAI07.OCORRENCIA = '01' OR AFPAI07.OCORRENCIA = '05' THEN 1 WHEN AFPAI07.OCORRENCIA = '02' OR AFPAI07.OCORRENCIA = '06' THEN 2 WHEN AFPAI07.OCORRENCIA = '03' OR AFPAI07.OCORRENCIA = '07' THEN 3 WHEN AFPAI07.OCORRENCIA = '04' OR AFPAI07.OCORRENCIA = '08' THEN 4 ELSE NULL END AS grauExp FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CODFIRMA AND AFPAI20.ANO = ItemESocial.ANO AND AFPAI20.MES = ItemESocial.MES AND AFPAI20.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND Movimento.movto = AFPAI20.MOVTO WHERE AFPAI07.ANO = CAST(@Ano AS INT) AND afpai07.mes = CAST(@Mes AS INT) AND AFPAI07.DTDEMISSAO IS NOT NULL AND afpai07.ATIVID = 1 AND Movimento.IDTipoCalculo IN( 30, 31) AND afpai07.CategoriaEsocial IN ( 101, 102, 103, 104, 105, 106, 107, 108, 111, 301, 302, 303, 306, 307, 309, 310, 312 ) AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 ) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI06.Regime = 1 ORDER BY AFPAI09.ID"
                ' DISTINCT includes grauExp. A worker with two AFPAI07 rows in the month whose
                ' OCORRENCIA values map to different grauExp therefore gets two rows for the same
                ' ideDmDev.
                ListMolestia13Anterior = Conexao.Query(Of S2299InfoPerAnt_IdeEstabLot)(Consulta, Parametros).ToList

                ' Holds the other-employer rows. The loop copies tpInsc, nrInsc, codCateg and
                ' vlrRemunOE from them.
                Dim ListRemunOutrasEmpresas As List(Of S2299RemunOutrEmpr)
                ' The INNER JOIN keeps only workers with rows in tbinssemp. tpInsc is 1 for a
                ' 14-character CNPJ, 2 for an 11-character one, and NULL otherwise. This query
                ' skips the NaoGerarEsocial and TIPMOVTO filters, and its category list leaves out
                ' 106. Rows are used only where IDTrabalhador matches a worker from the first
                ' query.
                Consulta = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, CASE WHEN LEN(tbinssemp.CNPJ) = 14 THEN 1 WHEN LEN(tbinssemp.CNPJ) = 11 THEN 2 ELSE NULL END AS tpInsc, tbinssemp.CNPJ as nrInsc, tbinssemp.CATEGORIA as codCateg, tbinssemp.baseinss as vlrRemunOE FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA INNER JOIN tbinssemp ON AFPAI07.CODEMP = tbinssemp.codemp AND AFPAI07.CODFIRMA = tbinssemp.codfirma AND AFPAI07.ANO = tbinssemp.ANO AND AFPAI07.MES = tbinssemp.MES AND AFPAI07.CHAPA = tbinssemp.chapa" & " " & "WHERE( AFPAI07.ANO = CAST(@Ano AS INT) AND AFPAI07.MES = CAST(@Mes AS INT) AND ( AFPAI07.DTDEMISSAO IS NOT NULL) AND afpai07.ATIVID = 1 ) AND ( afpai07.CategoriaEsocial in (101,102,103,104,105,301,302,303,306,307,308,309 ))" & " " & "ORDER BY AFPAI09.ID"
                ' For example, a worker with CategoriaEsocial 106 is in the first query's list but
                ' has no rows here. A worker with three tbinssemp rows for the month gets three
                ' listaRemunOutrEmpr items, in query order.
                ListRemunOutrasEmpresas = Conexao.Query(Of S2299RemunOutrEmpr)(Consulta, Parametros).ToList


                ' Payroll-loan rows: items with natRubr 9253 whose ContratoConsignado is neither
                ' NULL nor empty. AFPAI03 is joined without CHAPA; CHAPA comes in only through
                ' AFWAI07.
                Consulta = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI03.CODVENDES AS ideTabRubr, AFPAI03.natRubr, AFPAI03.eConsignadoBanco AS instFinanc, AFWAI07.ContratoConsignado AS nrDoc " & _
        "FROM AFPAI07 " & _
        "LEFT JOIN AFPAI09 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.CHAPA " & _
        "LEFT JOIN AFPAI03 ON AFPAI07.CODEMP = AFPAI03.CODEMP AND AFPAI07.CODFIRMA = AFPAI03.CODFIRMA AND AFPAI07.ANO = AFPAI03.ANO AND AFPAI07.MES = AFPAI03.MES " & _
        "LEFT JOIN AFWAI07 ON AFWAI07.CODEMP = AFPAI07.CODEMP AND AFWAI07.CODFIRMA = AFPAI07.CODFIRMA AND AFWAI07.ANO = AFPAI07.ANO AND AFWAI07.MES = AFPAI07.MES " & _
        "AND AFWAI07.CHAPA = AFPAI07.CHAPA AND AFWAI07.CODVENDES = AFPAI03.CODVENDES " & _
        "WHERE AFPAI07.ANO = CAST(@Ano AS INT) AND AFPAI07.MES = CAST(@Mes AS INT) " & _
        "AND(afpai07.CategoriaEsocial in (101,102,103,104,105,106,301,302,303,306,307,308,309)) " & _
        "AND AFPAI03.natRubr = 9253 AND ISNULL( AFWAI07.ContratoConsignado, '') <> ''"
                ' This query has no DTDEMISSAO, ATIVID, NaoGerarEsocial or TIPMOVTO filter and no
                ' Movimento join, so it also returns workers who were not dismissed. Those rows
                ' are never looked at, because every lookup below goes through a worker from the
                ' first query.
                Dim ListInfPerAnt_DetVerbasDescFolha As List(Of S2299InfoPerApur_DetVerbasDescFolha) = Conexao.Query(Of S2299InfoPerApur_DetVerbasDescFolha)(Consulta, Parametros).ToList()


                ' One pass per worker from the first query. The inner loops scan the whole month's
                ' lists on every pass, so the work grows with the number of workers times the
                ' number of rows.
                For Each linha As S2299Mapping In ListSomenteMovViewer

                    ' A fresh S2299Mapping is built instead of reusing linha, so only the fields
                    ' set during this pass reach the output.
                    Dim lin As New S2299Mapping

                    ' These four fields come straight from the first query, and matricula already
                    ' carries the establishment suffix.
                    lin.IDTrabalhador = linha.IDTrabalhador
                    lin.cpf = linha.cpf
                    lin.matricula = linha.matricula
                    lin.nmTrab = linha.nmTrab

                    ' Each field below repeats this same lookup. DefaultIfEmpty supplies a blank
                    ' S2299Mapping when the worker is missing from ListDadosIniciais. Two rows
                    ' with the same IDTrabalhador make SingleOrDefault throw, and the Catch then
                    ' returns an empty list for the whole month.
                    lin.tpRegTrab = (From a In ListDadosIniciais
                                    Where a.IDTrabalhador = linha.IDTrabalhador).DefaultIfEmpty(New S2299Mapping).SingleOrDefault().tpRegTrab
                    ' tpRegPrev is AFPAI07.TIPOPREV for a worker found in ListDadosIniciais. A
                    ' worker who is not found gets the value of a new S2299Mapping.
                    lin.tpRegPrev = (From a In ListDadosIniciais
                                    Where a.IDTrabalhador = linha.IDTrabalhador).DefaultIfEmpty(New S2299Mapping).SingleOrDefault().tpRegPrev
                    lin.mtvDeslig = (From a In ListDadosIniciais
                                    Where a.IDTrabalhador = linha.IDTrabalhador).DefaultIfEmpty(New S2299Mapping).SingleOrDefault().mtvDeslig
                    ' Both queries require DTDEMISSAO to be non-NULL, so dtDeslig is filled for
                    ' any worker found in ListDadosIniciais.
                    lin.dtDeslig = (From a In ListDadosIniciais
                                    Where a.IDTrabalhador = linha.IDTrabalhador).DefaultIfEmpty(New S2299Mapping).SingleOrDefault().dtDeslig
                    ' No column maps to dtAvPrv, so it carries the value of a new S2299Mapping
                    ' whether or not the worker is found.
                    lin.dtAvPrv = (From a In ListDadosIniciais
                                    Where a.IDTrabalhador = linha.IDTrabalhador).DefaultIfEmpty(New S2299Mapping).SingleOrDefault().dtAvPrv
                    ' A found worker gets 'S' or 'N'. Only a worker missing from ListDadosIniciais
                    ' gets the default instead.
                    lin.indPagtoAPI = (From a In ListDadosIniciais
                                    Where a.IDTrabalhador = linha.IDTrabalhador).DefaultIfEmpty(New S2299Mapping).SingleOrDefault().indPagtoAPI
                    ' dtProjFimAPI takes DataAvisoPrevio, selected as dtProjFimApi. Dapper's
                    ' case-insensitive matching links the two spellings.
                    lin.dtProjFimAPI = (From a In ListDadosIniciais
                                    Where a.IDTrabalhador = linha.IDTrabalhador).DefaultIfEmpty(New S2299Mapping).SingleOrDefault().dtProjFimAPI
                    lin.pensAlim = (From a In ListDadosIniciais
                                    Where a.IDTrabalhador = linha.IDTrabalhador).DefaultIfEmpty(New S2299Mapping).SingleOrDefault().pensAlim
                    lin.percAliment = (From a In ListDadosIniciais
                                    Where a.IDTrabalhador = linha.IDTrabalhador).DefaultIfEmpty(New S2299Mapping).SingleOrDefault().percAliment
                    lin.vrAlim = (From a In ListDadosIniciais
                                    Where a.IDTrabalhador = linha.IDTrabalhador).DefaultIfEmpty(New S2299Mapping).SingleOrDefault().vrAlim

                    ' ListaMov is new for each worker, so the duplicate count below only sees
                    ' DmDev entries already added for the current worker.
                    Dim ListaMov As List(Of S2299DmDev) = New List(Of S2299DmDev)

                    ' Every DmDev row of the month is visited for every worker. Rows of other
                    ' workers fail the IDTrabalhador test and add nothing.
                    For Each linhaMovReal As S2299DmDev In ListMovReal

                        ' A new object is made on each pass, even when the row is then skipped. It
                        ' reaches ListaMov only through the Add near the end of this block.
                        Dim LinhaMovCalculo As New S2299DmDev

                        ' This keeps one DmDev per worker and ideDmDev. If ListMovReal repeats a
                        ' pair, the first row's categoriaEsocial is the one kept.
                        Dim IDMovTotal As Integer = (From a In ListaMov Where a.IDTrabalhador = linha.IDTrabalhador And a.ideDmDev = linhaMovReal.ideDmDev).Count

                        ' For example, rows (worker 7, ideDmDev 40, category 101) and (7, 40, 102)
                        ' give one entry carrying the category of whichever row comes first. That
                        ' holds only if the first row got an establishment entry and was added to
                        ' ListaMov.
                        If IDMovTotal = 0 AndAlso linha.IDTrabalhador = linhaMovReal.IDTrabalhador Then
                            LinhaMovCalculo.IDTrabalhador = linhaMovReal.IDTrabalhador
                            LinhaMovCalculo.ideDmDev = linhaMovReal.ideDmDev
                            LinhaMovCalculo.categoriaEsocial = linhaMovReal.categoriaEsocial
                            ' dtPgto is fetched through BuscaMovimento with the Movimento ID. It
                            ' is fetched for every pair that passes the test, before it is known
                            ' whether the entry will be kept.
                            LinhaMovCalculo.dtPgto = BuscaMovimento(LinhaMovCalculo.ideDmDev)

                            If Not IsNothing(ListParaExtrair) Then
                                ' This list becomes the Movimento's listaInfoPerApur_IdeEstabLot
                                ' once the scan over ListParaExtrair ends.
                                Dim listaEstabelecimento As List(Of S2299InfoPerApur_IdeEstabLot) = New List(Of S2299InfoPerApur_IdeEstabLot)

                                ' The scan covers the whole month's establishment rows. Only rows
                                ' with this worker and this ideDmDev can contribute.
                                For Each LinhaRetornoTabela As S2299InfoPerApur_IdeEstabLot In ListParaExtrair
                                    ' listaEstabelecimento is new for each Movimento and only
                                    ' takes rows with that Movimento's ideDmDev, so it ends up
                                    ' with at most one entry.
                                    Dim IDMovEstabelecimento As Integer = (From a In listaEstabelecimento Where a.ideDmDev = LinhaRetornoTabela.ideDmDev).Count

                                    ' The tests are chained with AndAlso, so the ideDmDev and
                                    ' worker comparisons run only while this Movimento still has
                                    ' no entry. After the first match, every later row is rejected
                                    ' by the count alone.
                                    If IDMovEstabelecimento = 0 AndAlso linhaMovReal.ideDmDev = LinhaRetornoTabela.ideDmDev AndAlso LinhaRetornoTabela.IDTrabalhador = linha.IDTrabalhador Then
                                        Dim LinhaListaCalculo As New S2299InfoPerApur_IdeEstabLot
                                        ' The If has already shown that these two values equal the
                                        ' current row's IDTrabalhador and ideDmDev.
                                        LinhaListaCalculo.IDTrabalhador = linha.IDTrabalhador
                                        LinhaListaCalculo.ideDmDev = LinhaMovCalculo.ideDmDev
                                        LinhaListaCalculo.tpInsc = LinhaRetornoTabela.tpInsc
                                        LinhaListaCalculo.nrInsc = LinhaRetornoTabela.nrInsc
                                        ' codLotacao is AFPAI02.CodFirma, selected as CodLotacao
                                        ' and matched by name without regard to case.
                                        LinhaListaCalculo.codLotacao = LinhaRetornoTabela.codLotacao
                                        ' ListaEsoc is new for each establishment entry, so the
                                        ' duplicate checks in the base and value paths only
                                        ' compare items for this worker and ideDmDev.
                                        Dim ListaEsoc As List(Of S2299InfoPerApur_DetVerbas) = New List(Of S2299InfoPerApur_DetVerbas)

                                        ' Only items for this worker and this ideDmDev are used.
                                        For Each Linha7 In ListItensEsocialRendimentos
                                            ' Each establishment entry walks the whole combined
                                            ' list and keeps the rows for its own worker and
                                            ' ideDmDev. Items are visited in the list's append
                                            ' order: normal rows first, then 1015 to 1020.
                                            If Linha7.IDTrabalhador = LinhaMovCalculo.IDTrabalhador And Linha7.ideDmDev = LinhaMovCalculo.ideDmDev Then
                                                ' This count runs over the whole month's list, every
                                                ' worker included, and is keyed only by codRubr and
                                                ' categoria. An item returned by one of the
                                                ' CodVendes 1015 to 1020 queries also comes back
                                                ' from the normal query with the same codRubr and
                                                ' categoria, so it always counts at least 2 and
                                                ' takes the branch below.
                                                Dim IDEsoc As Integer = (From a In ListItensEsocialRendimentos Where a.codRubr = Linha7.codRubr And a.categoria = CType(Linha7.categoria, Integer)).Count

                                                ' Linha7 is in the list itself and matches its own
                                                ' codRubr and categoria, so with a set categoria the
                                                ' count is at least 1. A count of 1 means no other
                                                ' row in the month, for any worker, shares this
                                                ' codRubr and categoria. For example, if two workers
                                                ' each have one row of the same codRubr and
                                                ' categoria, the count is 2, and each row goes
                                                ' through the ElseIf branch.
                                                If IDEsoc = 1 Then
                                                    ' Values are copied from Linha7 itself. No lookup is
                                                    ' needed, because Linha7 is the only row for this
                                                    ' rubric and categoria.
                                                    Dim LinhaVerba As New S2299InfoPerApur_DetVerbas
                                                    LinhaVerba.IDTrabalhador = linha.IDTrabalhador
                                                    LinhaVerba.ideDmDev = LinhaMovCalculo.ideDmDev
                                                    LinhaVerba.codRubr = Linha7.codRubr
                                                    LinhaVerba.ideTabRubr = Linha7.ideTabRubr
                                                    ' qtdRubr, fatorRubr and vrRubr pass through
                                                    ' FormatDecimalPlaces with 2 before they are stored.
                                                    ' The same call is made in the base and value paths.
                                                    LinhaVerba.qtdRubr = FormatDecimalPlaces(Linha7.qtdRubr, 2)
                                                    LinhaVerba.fatorRubr = FormatDecimalPlaces(Linha7.fatorRubr, 2)
                                                    LinhaVerba.vrRubr = FormatDecimalPlaces(Linha7.vrRubr, 2)
                                                    LinhaVerba.indApurIR = Linha7.indApurIR
                                                    LinhaVerba.natRubr = Linha7.natRubr
                                                    ' Only 9253 items get a descFolha, and only when the
                                                    ' worker has a loan row. The data comes from his
                                                    ' first loan row with natRubr 9253; tpDesc is fixed
                                                    ' at 1 and observacao is left empty.
                                                    If Linha7.natRubr = "9253" Then
                                                        ' Loan rows are matched only by natRubr and worker,
                                                        ' not by ideTabRubr or ideDmDev. All 9253 items of
                                                        ' one worker, in every DmDev, therefore get the same
                                                        ' loan data.
                                                        Dim countDescFolha As Integer = (From a In ListInfPerAnt_DetVerbasDescFolha _
                                                                                         Where a.natRubr = LinhaVerba.natRubr And a.IDTrabalhador = LinhaVerba.IDTrabalhador).Count
                                                        ' The count guard ensures that the FirstOrDefault
                                                        ' below finds a row, so instFinanc and nrDoc are
                                                        ' read from a real loan row.
                                                        If countDescFolha > 0 Then
                                                            Dim linhaInfPerAnt_DetVerbasDescFolha = (From a In ListInfPerAnt_DetVerbasDescFolha _
                                                                                                     Where a.natRubr = LinhaVerba.natRubr And a.IDTrabalhador = LinhaVerba.IDTrabalhador).FirstOrDefault

                                                            ' descFolha is assigned only here. Items without a
                                                            ' loan row keep whatever descFolha a new
                                                            ' S2299InfoPerApur_DetVerbas starts with.
                                                            LinhaVerba.descFolha = New S2299InfoPerApur_DetVerbasDescFolha

                                                            LinhaVerba.descFolha.natRubr = Linha7.natRubr
                                                            LinhaVerba.descFolha.tpDesc = 1
                                                            LinhaVerba.descFolha.instFinanc = linhaInfPerAnt_DetVerbasDescFolha.instFinanc
                                                            LinhaVerba.descFolha.nrDoc = linhaInfPerAnt_DetVerbasDescFolha.nrDoc
                                                            LinhaVerba.descFolha.observacao = ""

                                                        End If

                                                    End If
                                                    ' In the single-count path the item is added with no
                                                    ' duplicate check against ListaEsoc.
                                                    ListaEsoc.Add(LinhaVerba)
                                                ElseIf IDEsoc > 1 Then
                                                    ' VERIFICAR SE É BASE OU VALOR
                                                    Dim ListaDetalheVerba As List(Of S2299InfoPerApur_DetVerbas) = (From a In ListItensEsocialRendimentos
                                                                                                                    Where a.codRubr = Linha7.codRubr And a.categoria = CType(Linha7.categoria, Integer)).ToList

                                                    ' Every row in ListaDetalheVerba already has
                                                    ' Linha7's categoria, so Distinct leaves a single
                                                    ' value and TipoVerba equals that categoria. .Value
                                                    ' needs a categoria that is not Nothing.
                                                    Dim TipoVerba As Integer = ListaDetalheVerba.Select(Function(x) x.categoria).Distinct().SingleOrDefault().Value

                                                    ' A categoria of 20, 12, 19, 2 or 21 takes the base
                                                    ' path, which skips the rubric once it is in
                                                    ' ListaEsoc. Any other categoria takes the value
                                                    ' path. Both take this worker's row of the rubric.
                                                    If TipoVerba = 20 Or TipoVerba = 12 Or TipoVerba = 19 Or TipoVerba = 2 Or TipoVerba = 21 Then
                                                        ' BASE
                                                        Dim LinhaBase As S2299InfoPerApur_DetVerbas = (From a In ListaDetalheVerba Where a.IDTrabalhador = Linha7.IDTrabalhador And a.ideDmDev = Linha7.ideDmDev).FirstOrDefault
                                                        ' One entry per codRubr within this ideDmDev. When
                                                        ' the same rubric comes round again in the loop, the
                                                        ' count is above zero and nothing is added.
                                                        Dim IDEsoc20 As Integer = (From a In ListaEsoc Where a.codRubr = LinhaBase.codRubr).Count
                                                        ' For example, if codRubr X at categoria 20 is in
                                                        ' both the normal list and the 1015 list for one
                                                        ' worker and ideDmDev, the first pass adds an item
                                                        ' built from LinhaBase. The second pass finds X
                                                        ' already in ListaEsoc and adds nothing.
                                                        If IDEsoc20 = 0 Then
                                                            ' LinhaBase is the first row for this worker and
                                                            ' ideDmDev in the combined list's order, and it need
                                                            ' not be Linha7. Its values are the ones copied, not
                                                            ' Linha7's.
                                                            Dim LinhaVerba As New S2299InfoPerApur_DetVerbas
                                                            LinhaVerba.IDTrabalhador = LinhaBase.IDTrabalhador
                                                            LinhaVerba.ideDmDev = LinhaBase.ideDmDev
                                                            LinhaVerba.codRubr = LinhaBase.codRubr
                                                            LinhaVerba.ideTabRubr = LinhaBase.ideTabRubr
                                                            LinhaVerba.qtdRubr = FormatDecimalPlaces(LinhaBase.qtdRubr, 2)
                                                            LinhaVerba.fatorRubr = FormatDecimalPlaces(LinhaBase.fatorRubr, 2)
                                                            LinhaVerba.vrRubr = FormatDecimalPlaces(LinhaBase.vrRubr, 2)
                                                            LinhaVerba.indApurIR = LinhaBase.indApurIR
                                                            ' natRubr, and the 9253 test that follows, come from
                                                            ' the row being visited, Linha7, while the other
                                                            ' fields come from LinhaBase.
                                                            LinhaVerba.natRubr = Linha7.natRubr
                                                            If Linha7.natRubr = "9253" Then
                                                                Dim countDescFolha As Integer = (From a In ListInfPerAnt_DetVerbasDescFolha _
                                                                                                 Where a.natRubr = LinhaVerba.natRubr And a.IDTrabalhador = LinhaVerba.IDTrabalhador).Count
                                                                If countDescFolha > 0 Then
                                                                    Dim linhaInfPerAnt_DetVerbasDescFolha = (From a In ListInfPerAnt_DetVerbasDescFolha _
                                                                                                             Where a.natRubr = LinhaVerba.natRubr And a.IDTrabalhador = LinhaVerba.IDTrabalhador).FirstOrDefault

                                                                    LinhaVerba.descFolha = New S2299InfoPerApur_DetVerbasDescFolha

                                                                    LinhaVerba.descFolha.natRubr = Linha7.natRubr
                                                                    LinhaVerba.descFolha.tpDesc = 1
                                                                    LinhaVerba.descFolha.instFinanc = linhaInfPerAnt_DetVerbasDescFolha.instFinanc
                                                                    LinhaVerba.descFolha.nrDoc = linhaInfPerAnt_DetVerbasDescFolha.nrDoc
                                                                    LinhaVerba.descFolha.observacao = ""

                                                                End If

                                                            End If

                                                            ' This is reached only when codRubr was not yet in
                                                            ' ListaEsoc, so in the base path each codRubr
                                                            ' appears at most once per establishment entry.
                                                            ListaEsoc.Add(LinhaVerba)

                                                        End If
                                                    Else
                                                        ' VALOR
                                                        Dim linhaValor As S2299InfoPerApur_DetVerbas = (From a In ListaDetalheVerba Where a.IDTrabalhador = Linha7.IDTrabalhador And a.ideDmDev = Linha7.ideDmDev).FirstOrDefault
                                                        ' In this path, duplicates are checked by
                                                        ' ideTabRubr, not by codRubr as in the base path.
                                                        Dim IDEsoc2 As Integer = (From a In ListaEsoc Where a.ideTabRubr = linhaValor.ideTabRubr).Count
                                                        ' For example, a normal row and a 1019 row for the
                                                        ' same item share ideTabRubr 1019. The first pass
                                                        ' adds an item built from linhaValor, and the second
                                                        ' finds 1019 already present and adds nothing.
                                                        If IDEsoc2 = 0 Then
                                                            ' linhaValor is the first row for this worker and
                                                            ' ideDmDev in the combined list's order. Its values
                                                            ' are used even when Linha7 is a later row of the
                                                            ' same rubric.
                                                            Dim LinhaVerba As New S2299InfoPerApur_DetVerbas
                                                            LinhaVerba.IDTrabalhador = linhaValor.IDTrabalhador
                                                            LinhaVerba.ideDmDev = linhaValor.ideDmDev
                                                            LinhaVerba.codRubr = linhaValor.codRubr
                                                            LinhaVerba.ideTabRubr = linhaValor.ideTabRubr
                                                            LinhaVerba.qtdRubr = FormatDecimalPlaces(linhaValor.qtdRubr, 2)
                                                            LinhaVerba.fatorRubr = FormatDecimalPlaces(linhaValor.fatorRubr, 2)
                                                            LinhaVerba.vrRubr = FormatDecimalPlaces(linhaValor.vrRubr, 2)
                                                            LinhaVerba.indApurIR = linhaValor.indApurIR
                                                            LinhaVerba.natRubr = Linha7.natRubr

                                                            ' 9253 items get the same worker-and-natRubr loan
                                                            ' lookup as in the other two paths, so they share
                                                            ' its first matching row.
                                                            If Linha7.natRubr = "9253" Then
                                                                Dim countDescFolha As Integer = (From a In ListInfPerAnt_DetVerbasDescFolha _
                                                                                                 Where a.natRubr = LinhaVerba.natRubr And a.IDTrabalhador = LinhaVerba.IDTrabalhador).Count
                                                                If countDescFolha > 0 Then
                                                                    Dim linhaInfPerAnt_DetVerbasDescFolha = (From a In ListInfPerAnt_DetVerbasDescFolha _
                                                                                                             Where a.natRubr = LinhaVerba.natRubr And a.IDTrabalhador = LinhaVerba.IDTrabalhador).FirstOrDefault

                                                                    LinhaVerba.descFolha = New S2299InfoPerApur_DetVerbasDescFolha

                                                                    LinhaVerba.descFolha.natRubr = Linha7.natRubr
                                                                    LinhaVerba.descFolha.tpDesc = 1
                                                                    LinhaVerba.descFolha.instFinanc = linhaInfPerAnt_DetVerbasDescFolha.instFinanc
                                                                    LinhaVerba.descFolha.nrDoc = linhaInfPerAnt_DetVerbasDescFolha.nrDoc
                                                                    LinhaVerba.descFolha.observacao = ""

                                                                End If

                                                            End If
                                                            ' This is reached only when no item with this
                                                            ' ideTabRubr was in ListaEsoc yet.
                                                            ListaEsoc.Add(LinhaVerba)

                                                        End If
                                                    End If

                                                End If
                                            End If
                                        Next

                                        ' listaDetVerbas may be empty when no item matched, and
                                        ' the entry is still added to listaEstabelecimento. The
                                        ' grauExp lookup that follows uses SingleOrDefault, so two
                                        ' distinct grauExp rows for one worker and ideDmDev throw
                                        ' and send the whole call to the Catch.
                                        LinhaListaCalculo.listaDetVerbas = ListaEsoc

                                        ' Matched by worker and ideDmDev, since one ideDmDev can
                                        ' be shared by several workers. With no match, grauExp
                                        ' keeps the S2299InfoPerAnt_IdeEstabLot default.
                                        LinhaListaCalculo.grauExp = (From a In ListMolestia13Anterior _
                                                                     Where a.ideDmDev = LinhaRetornoTabela.ideDmDev And a.IDTrabalhador = LinhaRetornoTabela.IDTrabalhador).DefaultIfEmpty(New S2299InfoPerAnt_IdeEstabLot).SingleOrDefault().grauExp

                                        listaEstabelecimento.Add(LinhaListaCalculo)

                                    End If

                                Next

                                ' This is assigned even when empty, and the Count test below then
                                ' decides whether the Movimento is kept.
                                LinhaMovCalculo.listaInfoPerApur_IdeEstabLot = listaEstabelecimento

                            End If

                            ' A Movimento with no establishment row is left out of listaDmDev.
                            If LinhaMovCalculo.listaInfoPerApur_IdeEstabLot.Count > 0 Then
                                ' Only kept Movimentos are seen by the duplicate count above. A
                                ' pair that produced no establishment entry is tried again if
                                ' ListMovReal repeats it, for example with another
                                ' categoriaEsocial.
                                ListaMov.Add(LinhaMovCalculo)
                            End If

                        End If

                    Next

                    ' This is set for every worker. It is an empty list when none of his
                    ' Movimentos had an establishment row.
                    lin.listaDmDev = ListaMov

                    ' When the worker has no other-employer rows, indMV and listaRemunOutrEmpr are
                    ' not set.
                    If (From a In ListRemunOutrasEmpresas Where a.IDTrabalhador = linha.IDTrabalhador).Count > 0 Then

                        ' indMV comes from RetornaIndMv with the worker's ID. It is fetched once
                        ' per worker, and only for workers with other-employer rows.
                        lin.indMV = RetornaIndMv(linha.IDTrabalhador)

                        Dim listaRemunOutrasEmpresas2 As New List(Of S2299RemunOutrEmpr)

                        ' The worker's rows are copied in ListRemunOutrasEmpresas order. The CHAPA
                        ' selected by the query is not carried over.
                        For Each linhaRemunOutrasEmpresas In ListRemunOutrasEmpresas
                            If linha.IDTrabalhador = linhaRemunOutrasEmpresas.IDTrabalhador Then
                                Dim l As New S2299RemunOutrEmpr

                                l.IDTrabalhador = linha.IDTrabalhador
                                l.tpInsc = linhaRemunOutrasEmpresas.tpInsc
                                l.nrInsc = linhaRemunOutrasEmpresas.nrInsc
                                l.codCateg = linhaRemunOutrasEmpresas.codCateg
                                l.vlrRemunOE = linhaRemunOutrasEmpresas.vlrRemunOE

                                listaRemunOutrasEmpresas2.Add(l)
                            End If
                        Next
                        ' This is set only inside this If, together with indMV.
                        lin.listaRemunOutrEmpr = listaRemunOutrasEmpresas2
                    End If

                    ' Every worker from the first query is added, whether or not he ends up with
                    ' any DmDev or other-employer data.
                    ListaFinal.Add(lin)
                Next

                ' The Return sits inside the Using, so the connection is disposed after ListaFinal
                ' is taken as the result and before the caller receives it.
                Return ListaFinal
            End Using

        Catch ex As Exception
            ' Any failure shows the full exception text in a message box, which blocks until it is
            ' closed. The method then returns an empty list, so callers see the same result as a
            ' month with no dismissals.
            MsgBox(ex.ToString)
            ' Entries already gathered in ListaFinal before the failure are dropped, because a new
            ' list is returned instead.
            Return New List(Of S2299Mapping)

        End Try
    End Function

End Class
