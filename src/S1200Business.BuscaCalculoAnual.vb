' Builds the annual S-1200 payload for the year and month in [Shared].Ano and [Shared].Mes by
' reading payroll tables through Dapper over one SqlConnection. Paired queries load flat lists,
' one for TIPOPREV 1 workers whose AFPAI16 lines reach a Movimento of IDTipoCalculo 21, and one
' for VALORES_13 rows with TIPOPREV 2, positive BASEFGTS and AFPAI06.Regime 1. Each pair is
' appended into one list, RPPS rows first. A loop over the distinct CPFs then nests these lists by
' string equality on cpf, ideDmDev key, category, nrInsc and worker id, in the order ideDmDev,
' establishment lot, remunPerApur, items. At every level an empty group is dropped, so a CPF
' reaches the result only when it ends with at least one item. Any exception is shown in a message
' box and turns into an empty list.
Imports BraleLio.S1200Mapping
Imports System.ServiceModel
Imports VelreRio3.EnvioEventos.WsEnvioLote
Imports DevExpress.XtraEditors
Imports System.Web.Services.Protocols
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Dapper

Partial Public Class S1200Business

    ''' <summary>
    ''' Returns one S1200Mapping for each CPF that keeps at least one ideDmDev group. All matching
    ''' after the queries is done in memory with nested linear scans over the preloaded lists, so
    ''' the running time grows with their combined sizes rather than with the number of CPFs alone.
    ''' </summary>
    Function BuscaCalculoAnual() As List(Of S1200Mapping)

        ' The CInt conversions, every query and every SingleOrDefault in the loop all sit inside
        ' this Try. A failure at any point discards everything built so far, and the caller
        ' receives an empty list instead of an exception.
        Try
            ' The connection comes from New Connection().banco and the Using block disposes it
            ' both on the normal return and when an exception leaves for the Catch; every Query
            ' below runs on this one connection.
            Using resultado As SqlClient.SqlConnection = New Connection().banco
                ' Result list; entries are appended in the order of cpfs, at most one per CPF.
                Dim mapping As New List(Of S1200Mapping)

                ' This empty list is only a placeholder; it is replaced by the deduplicated CPF
                ' list before the loop reads it.
                Dim cpfs As List(Of S1200Mapping) = New List(Of S1200Mapping)

                ' One anonymous object supplies @Ano and @Mes to every query, and each query
                ' filters AFPAI07 on this year and month, so all lists below describe a single
                ' payroll month. When [Shared].Ano or [Shared].Mes can't be converted, CInt throws
                ' before any query runs and the Catch returns an empty list.
                Dim parametros = New With {.Ano = CInt([Shared].Ano), .Mes = CInt([Shared].Mes)}

                '// Busca CPFs de trabalhadores regiem RPPS
                Dim sql As String = "SELECT DISTINCT afpai09.CPF AS cpf" +
                    " FROM AFPAI07" +
                    " LEFT JOIN AFPAI09" +
                    " ON AFPAI07.CODEMP = AFPAI09.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA" +
                    " AND AFPAI07.CHAPA = AFPAI09.CHAPA" +
                    " LEFT JOIN AFPAI16" +
                    " ON AFPAI07.CODEMP = AFPAI16.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA" +
                    " AND AFPAI07.ANO = AFPAI16.ANO" +
                    " AND AFPAI07.MES = AFPAI16.MES" +
                    " AND AFPAI07.CHAPA = AFPAI16.CHAPA" +
                    " LEFT JOIN ItemESocial" +
                    " ON AFPAI16.CODEMP = ItemESocial.CodEmp" +
                    " AND AFPAI16.CODFIRMA = ItemESocial.CodFirma" +
                    " AND AFPAI16.ANO = ItemESocial.Ano" +
                    " AND AFPAI16.MES = ItemESocial.Mes" +
                    " AND AFPAI16.CODVENDES = ItemESocial.CodVendes" +
                    " LEFT JOIN Movimento" +
                    " ON Movimento.CodEmp = AFPAI16.CODEMP" +
                    " AND Movimento.CodFirma = AFPAI16.CODFIRMA" +
                    " AND Movimento.ANO = AFPAI16.ANO" +
                    " AND Movimento.Mes = AFPAI16.MES" +
                    " AND Movimento.MOVTO = AFPAI16.MOVTO" +
                    " AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo" +
                    " WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes" +
                    " AND AFPAI07.TIPOPREV = 1" + '<------- RPPS
                    " AND ( Movimento.IDTipoCalculo IN (21)) " + '<------- 21
                    " AND AFpai07.NaoGerarEsocial = 0" +
                    " AND  AFPAI07.TIPMOVTO IN( 1, 2, 8, 13, 20, 22)" +
                    " AND  AFPAI07.CategoriaEsocial is not null"

                ' Movimento is LEFT JOINed, but the WHERE test on Movimento.IDTipoCalculo discards
                ' rows without a matching movement. A CPF is therefore listed only when one of its
                ' AFPAI16 lines leads through ItemESocial to a calculation of type 21, with
                ' TIPOPREV 1, NaoGerarEsocial 0, a TIPMOVTO in the listed set and a non-null
                ' CategoriaEsocial. With buffered:=True all rows are read before ToList.
                Dim cpfsRPPS As List(Of S1200Mapping) = resultado.Query(Of S1200Mapping)(sql, parametros, buffered:=True).ToList()

                '// Busca CPFs de trabalhadores regiem RGPS e CAGED
                sql = "SELECT DISTINCT AFPAI09.CPF AS cpf" +
                    " FROM AFPAI07" +
                    " LEFT JOIN AFPAI09" +
                    " ON AFPAI09.CODEMP = AFPAI07.CODEMP" +
                    " AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA" +
                    " AND AFPAI09.CHAPA = AFPAI07.CHAPA" +
                    " LEFT JOIN AFPAI06" +
                    " ON AFPAI07.CODEMP = AFPAI06.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA" +
                    " AND AFPAI07.ANO = AFPAI06.ANO" +
                    " AND AFPAI07.MES = AFPAI06.MES" +
                    " AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN" +
                    " INNER JOIN VALORES_13" +
                    " ON AFPAI07.CODEMP = VALORES_13.CODEMP" +
                    " AND AFPAI07.CODFIRMA = VALORES_13.CODFIRMA" +
                    " AND AFPAI07.ANO = VALORES_13.ANO" +
                    " AND AFPAI07.MES = VALORES_13.MES" +
                    " AND AFPAI07.CHAPA = VALORES_13.CHAPA" +
                    " LEFT JOIN Movimento" +
                    " ON VALORES_13.CODEMP = Movimento.CodEmp" +
                    " AND VALORES_13.CODFIRMA = Movimento.CODFIRMA" +
                    " AND VALORES_13.ANO = Movimento.ANO" +
                    " AND VALORES_13.MES = Movimento.Mes" +
                    " AND VALORES_13.MOVTO = Movimento.MOVTO" +
                    " WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes" +
                    " AND VALORES_13.TIPOPREV = 2" +
                    " AND VALORES_13.BASEFGTS > 0" +
                    " AND AFPAI07.NaoGerarEsocial = 0" +
                    " AND AFPAI06.Regime = 1" +
                    " AND AFPAI07.TIPMOVTO IN(1, 2, 8, 13, 20, 22)" +
                    " AND AFPAI07.CategoriaEsocial IN ( 301, 302, 303, 304, 306, 307, 309, 310, 312, 401, 410)"

                ' Here VALORES_13 is an INNER JOIN and the WHERE on AFPAI06.Regime makes AFPAI06
                ' required too, while Movimento takes no part in the filter. A worker is listed
                ' without any type-21 movement, provided CategoriaEsocial is one of the eleven
                ' listed codes and the other AFPAI07 filters hold. The GroupBy that follows keeps
                ' the first row for each cpf, so a CPF found by both queries appears once.
                Dim cpfsRGPSeCAGED As List(Of S1200Mapping) = resultado.Query(Of S1200Mapping)(sql, parametros, buffered:=True).ToList()

                '// Concatena Lista de trabalhadores RGPSeCAGED e RPPS
                Dim cpfsConcat = cpfsRPPS.Concat(cpfsRGPSeCAGED)

                '// Elimina CPFs duplicados
                cpfs = cpfsConcat.GroupBy(Function(x) x.cpf) _
                    .Select(Function(g) g.First()) _
                    .ToList()

                '//Busca informações do declarante RPPS
                sql = "SELECT AFPAI09.CPF, AFPAI09.CHAPA," +
                    " CASE WHEN LEN( tbinssemp.CNPJ) = 14 THEN 1 WHEN LEN( tbinssemp.CNPJ ) = 11 THEN 2 ELSE NULL END AS tpInsc," +
                    " tbinssemp.CNPJ AS nrInsc," +
                    " tbinssemp.CATEGORIA AS codCateg," +
                    " tbinssemp.baseinss AS vlrRemunOE" +
                    " FROM AFPAI07" +
                    " LEFT JOIN AFPAI09 ON" +
                    " AFPAI07.CODEMP = AFPAI09.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA" +
                    " AND AFPAI07.CHAPA = AFPAI09.CHAPA" +
                    " INNER JOIN tbinssemp ON" +
                    " AFPAI07.CODEMP = tbinssemp.codemp" +
                    " AND AFPAI07.CODFIRMA = tbinssemp.codfirma" +
                    " AND AFPAI07.ANO = tbinssemp.ANO" +
                    " AND AFPAI07.MES = tbinssemp.MES" +
                    " AND AFPAI07.CHAPA = tbinssemp.chapa" +
                    " WHERE( AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes)" +
                    " AND AFPAI07.NaoGerarEsocial = 0"

                ' tpInsc is 1 when the tbinssemp CNPJ has 14 characters, 2 when it has 11, and
                ' NULL for any other length. There is no DISTINCT and no TIPOPREV or movement
                ' filter, so rows for workers outside both groups load too. The loop keeps only
                ' rows whose cpf matches the current CPF, and repeated rows stay repeated in
                ' listaRemunOutrEmpr.
                Dim remunOutrasEmpresas As List(Of S1200RemunOutrEmpr) = resultado.Query(Of S1200RemunOutrEmpr)(sql, parametros, buffered:=True).ToList()

                'Preenchimento do S1200 RPPS
                '// Busca informações do declarante RPPS para preenchimento do S-1200 - GRUPO IdeDmDev RPPS - Dados relativos ao pagamento do Décimo Terceiro pelo regime RPPS.
                sql = "SELECT DISTINCT AFPAI09.CPF AS CPF, Movimento.ID AS ideDmDev," +
                    " AFPAI09.ID as IDTrabalhador," +
                    " AFPAI07.CategoriaEsocial AS codCateg" +
                    " FROM AFPAI07" +
                    " LEFT JOIN AFPAI09" +
                    " ON AFPAI07.CODEMP = AFPAI09.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA" +
                    " AND AFPAI07.CHAPA = AFPAI09.CHAPA" +
                    " LEFT JOIN AFPAI16" +
                    " ON AFPAI07.CODEMP = AFPAI16.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA" +
                    " AND AFPAI07.ANO = AFPAI16.ANO" +
                    " AND AFPAI07.MES = AFPAI16.MES" +
                    " AND AFPAI07.CHAPA = AFPAI16.CHAPA" +
                    " LEFT JOIN ItemESocial" +
                    " ON AFPAI16.CODEMP = ItemESocial.CodEmp" +
                    " AND AFPAI16.CODFIRMA = ItemESocial.CodFirma" +
                    " AND AFPAI16.ANO = ItemESocial.Ano" +
                    " AND AFPAI16.MES = ItemESocial.Mes" +
                    " AND AFPAI16.CODVENDES = ItemESocial.CodVendes" +
                    " LEFT JOIN Movimento" +
                    " ON Movimento.CodEmp = AFPAI16.CODEMP" +
                    " AND Movimento.CodFirma = AFPAI16.CODFIRMA" +
                    " AND Movimento.ANO = AFPAI16.ANO" +
                    " AND Movimento.Mes = AFPAI16.MES" +
                    " AND Movimento.MOVTO = AFPAI16.MOVTO" +
                    " AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo" +
                    " WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes" +
                    " AND AFPAI07.TIPOPREV = 1" +
                    " AND AFPAI07.NaoGerarEsocial = 0" +
                    " AND ( Movimento.IDTipoCalculo IN (21))" +
                    " AND  AFPAI07.CategoriaEsocial is not null"

                ' Candidate ideDmDev keys for the RPPS group are the plain Movimento.ID values,
                ' under the same join chain and type-21 filter as the RPPS CPF query but without
                ' its TIPMOVTO test. Rows for CPFs that aren't in cpfs are loaded but never read,
                ' because the loop walks only cpfs.
                Dim cpfsRPPSS1200 As List(Of S1200Dmdev) = resultado.Query(Of S1200Dmdev)(sql, parametros, buffered:=True).ToList()

                '// Busca informações do declarante CAGED/RGPS para IdeDmDev do S-1200 - Dados relativos ao pagamento do Décimo Terceiro pelo regime RGPS (inclui CAGED)
                sql = "SELECT DISTINCT AFPAI09.CPF AS CPF," +
                    " CAST(Movimento.id as nvarchar(255)) + '|13FGTS' as ideDmDev," +
                    " AFPAI09.ID AS IDTrabalhador," +
                    " AFPAI07.CategoriaEsocial AS codCateg" +
                    " FROM AFPAI07" +
                    " LEFT JOIN AFPAI09" +
                    " ON AFPAI09.CODEMP = AFPAI07.CODEMP" +
                    " AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA" +
                    " AND AFPAI09.CHAPA = AFPAI07.CHAPA" +
                    " LEFT JOIN AFPAI06" +
                    " ON AFPAI07.CODEMP = AFPAI06.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA" +
                    " AND AFPAI07.ANO = AFPAI06.ANO" +
                    " AND AFPAI07.MES = AFPAI06.MES" +
                    " AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN" +
                    " INNER JOIN VALORES_13" +
                    " ON AFPAI07.CODEMP = VALORES_13.CODEMP" +
                    " AND AFPAI07.CODFIRMA = VALORES_13.CODFIRMA" +
                    " AND AFPAI07.ANO = VALORES_13.ANO" +
                    " AND AFPAI07.MES = VALORES_13.MES" +
                    " AND AFPAI07.CHAPA = VALORES_13.CHAPA" +
                    " LEFT JOIN Movimento" +
                    " ON VALORES_13.CODEMP = Movimento.CodEmp" +
                    " AND VALORES_13.CODFIRMA = Movimento.CODFIRMA" +
                    " AND VALORES_13.ANO = Movimento.ANO" +
                    " AND VALORES_13.MES = Movimento.Mes" +
                    " AND VALORES_13.MOVTO = Movimento.MOVTO" +
                    " AND Movimento.IDTipoCalculo IN (21)" +
                    " WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes" +
                    " AND VALORES_13.TIPOPREV = 2" +
                    " AND VALORES_13.BASEFGTS > 0" +
                    " AND AFPAI07.NaoGerarEsocial = 0" +
                    " AND AFPAI06.Regime = 1" +
                    " AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22)" +
                    " AND AFPAI07.CategoriaEsocial IN ( 301, 302, 303, 304, 306, 307, 309, 310, 312, 401, 410)"

                ' RGPS keys are CAST(Movimento.id) followed by '|13FGTS'. For movement id 57 the
                ' RPPS query yields 57 and this one yields '57|13FGTS', so keys from the two
                ' groups never collide. The same suffix is built in the IdeEstabLot, remunPerApur,
                ' itensRemun and grauExp queries, and the loop matches keys by string equality, so
                ' all five expressions must stay identical. IDTipoCalculo 21 sits in the Movimento
                ' ON clause, so a VALORES_13 row without such a movement still returns, with a
                ' NULL key under SQL Server's default null concatenation.
                Dim cpfsRGPSeCAGEDS1200 As List(Of S1200Dmdev) = resultado.Query(Of S1200Dmdev)(sql, parametros, buffered:=True).ToList()

                '// Concatena lista IdeDmDev RPPS e RGPSeCAGED
                Dim cpfsConcatDmdev1200 = New List(Of S1200Dmdev)()
                ' RPPS candidates go first. For a CPF present in both groups, its RPPS keys are
                ' tried before its RGPS keys, and the first key that builds a lot is the only
                ' keyed group kept.
                cpfsConcatDmdev1200.AddRange(cpfsRPPSS1200)
                cpfsConcatDmdev1200.AddRange(cpfsRGPSeCAGEDS1200)

                '// Busca informações do declarante RPPS para InfoPerApur - IdeEstabLot - Grupo infoPerApur - Informações relativas aos impostos descontados do trabalhador durante o ano e rendimento tributáveis recebidos
                sql = "SELECT DISTINCT AFPAI09.cpf AS cpf," +
                    " AFPAI09.ID AS IDTrabalhador," +
                    " AFPAI09.CHAPA," +
                    " Movimento.id AS ideDmDev," +
                    " AFPAI07.CategoriaEsocial," +
                    " CASE WHEN LEN(AFPAI02.CGC) = 14 THEN 1 ELSE NULL END AS tpInsc," +
                    " AFPAI02.CGC AS nrInsc," +
                    " afpai02.codfirma AS codLotacao" +
                    " FROM AFPAI07" +
                    " LEFT JOIN AFPAI09" +
                    " ON AFPAI07.CODEMP = AFPAI09.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA" +
                    " AND AFPAI07.CHAPA = AFPAI09.CHAPA" +
                    " LEFT JOIN AFPAI16" +
                    " ON AFPAI07.CODEMP = AFPAI16.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA" +
                    " AND AFPAI07.ANO = AFPAI16.ANO" +
                    " AND AFPAI07.MES = AFPAI16.MES" +
                    " AND AFPAI07.CHAPA = AFPAI16.CHAPA" +
                    " LEFT JOIN ItemESocial" +
                    " ON AFPAI16.CODEMP = ItemESocial.CodEmp" +
                    " AND AFPAI16.CODFIRMA = ItemESocial.CodFirma" +
                    " AND AFPAI16.ANO = ItemESocial.Ano" +
                    " AND AFPAI16.MES = ItemESocial.Mes" +
                    " AND AFPAI16.CODVENDES = ItemESocial.CodVendes" +
                    " LEFT JOIN Movimento" +
                    " ON Movimento.CodEmp = AFPAI16.CODEMP" +
                    " AND Movimento.CodFirma = AFPAI16.CODFIRMA" +
                    " AND Movimento.ANO = AFPAI16.ANO" +
                    " AND Movimento.Mes = AFPAI16.MES" +
                    " AND Movimento.MOVTO = AFPAI16.MOVTO" +
                    " AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo" +
                    " LEFT JOIN AFPAI02" +
                    " ON AFPAI07.CODEMP = AFPAI02.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA" +
                    " AND AFPAI07.ANO = AFPAI02.ANO" +
                    " AND AFPAI07.MES = AFPAI02.MES" +
                    " WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes" +
                    " AND AFPAI07.TIPOPREV = 1" +
                    " AND( Movimento.IDTipoCalculo IN (21))" +
                    " AND AFpai07.NaoGerarEsocial = 0" +
                    " AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22)" +
                    " AND  AFPAI07.CategoriaEsocial is not null" +
                    " ORDER BY AFPAI09.CHAPA"

                ' RPPS establishment rows. tpInsc is 1 only when AFPAI02.CGC has 14 characters and
                ' NULL otherwise; nrInsc is that CGC and codLotacao the firm code. AFPAI02 is
                ' joined on company, firm, year and month, so an AFPAI07 row yields one row for
                ' each AFPAI02 row of that firm and month. ORDER BY CHAPA fixes the order in which
                ' the loop meets them.
                Dim idEStabLotsS1200 As List(Of S1200InfoPerApurIdeEstabLot) = resultado.Query(Of S1200InfoPerApurIdeEstabLot)(sql, parametros, buffered:=True).ToList()

                '// Busca informações do declarante RGS e CAGED para InfoPerApur - IdeEstabLot - Grupo infoPerApur - Informações relativas aos impostos descontados do trabalhador durante o ano e rendimento tributáveis recebidos
                sql = "SELECT DISTINCT AFPAI09.cpf AS cpf," +
                    " AFPAI09.ID AS IDTrabalhador," +
                    " AFPAI09.CHAPA," +
                    " CAST(Movimento.id as nvarchar(255)) + '|13FGTS' as ideDmDev," +
                    " AFPAI07.CategoriaEsocial," +
                    " CASE WHEN LEN(AFPAI02.CGC) = 14 THEN 1 ELSE NULL END AS tpInsc," +
                    " AFPAI02.CGC AS nrInsc," +
                    " afpai02.codfirma AS codLotacao" +
                    " FROM AFPAI07" +
                    " LEFT JOIN AFPAI09" +
                    " ON AFPAI09.CODEMP = AFPAI07.CODEMP" +
                    " AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA" +
                    " AND AFPAI09.CHAPA = AFPAI07.CHAPA" +
                    " LEFT JOIN AFPAI02" +
                    " ON AFPAI07.CODEMP = AFPAI02.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA" +
                    " AND AFPAI07.ANO = AFPAI02.ANO" +
                    " AND AFPAI07.MES = AFPAI02.MES" +
                    " LEFT JOIN AFPAI06" +
                    " ON AFPAI07.CODEMP = AFPAI06.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA" +
                    " AND AFPAI07.ANO = AFPAI06.ANO" +
                    " AND AFPAI07.MES = AFPAI06.MES" +
                    " AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN" +
                    " INNER JOIN VALORES_13" +
                    " ON AFPAI07.CODEMP = VALORES_13.CODEMP" +
                    " AND AFPAI07.CODFIRMA = VALORES_13.CODFIRMA" +
                    " AND AFPAI07.ANO = VALORES_13.ANO" +
                    " AND AFPAI07.MES = VALORES_13.MES" +
                    " AND AFPAI07.CHAPA = VALORES_13.CHAPA" +
                    " LEFT JOIN Movimento" +
                    " ON VALORES_13.CODEMP = Movimento.CodEmp" +
                    " AND VALORES_13.CODFIRMA = Movimento.CODFIRMA" +
                    " AND VALORES_13.ANO = Movimento.ANO" +
                    " AND VALORES_13.MES = Movimento.Mes" +
                    " AND VALORES_13.MOVTO = Movimento.MOVTO" +
                    " AND Movimento.IDTipoCalculo IN(21)" +
                    " WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes" +
                    " AND VALORES_13.TIPOPREV = 2" +
                    " AND VALORES_13.BASEFGTS > 0" +
                    " AND AFPAI07.NaoGerarEsocial = 0" +
                    " AND AFPAI06.Regime = 1" +
                    " AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22)" +
                    " AND AFPAI07.CategoriaEsocial IN ( 301, 302, 303, 304, 306, 307, 309, 310, 312, 401, 410)"

                ' The same fields for the RGPS group, keyed with the '|13FGTS' suffix. This query
                ' has no ORDER BY, so these rows follow whatever order the server returns.
                Dim idEStabLotsRGPSeCAGED1200 As List(Of S1200InfoPerApurIdeEstabLot) = resultado.Query(Of S1200InfoPerApurIdeEstabLot)(sql, parametros, buffered:=True).ToList()

                '// Concatena lista IdeEstabLot RPS e RGPSeCAGED
                Dim idEStabLotsConcat = New List(Of S1200InfoPerApurIdeEstabLot)()
                ' Lots are searched in this order, RPPS rows before RGPS rows, when the loop looks
                ' for the first lot that builds a remunPerApur.
                idEStabLotsConcat.AddRange(idEStabLotsS1200)
                idEStabLotsConcat.AddRange(idEStabLotsRGPSeCAGED1200)

                '// Busca infomarções do declarante RPPS para remunPerApur
                sql = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador," +
                    " AFPAI09.CPF," +
                    " Movimento.ID AS ideDmDev," +
                    " afpai07.categoriaEsocial AS codCateg," +
                    " CAST(AFPAI09.CHAPA AS nvarchar) + '-" & [Shared].CodigoEstabelecimento & "' AS matricula," +
                    " AFPAI02.CGC AS nrInsc" +
                    " FROM AFPAI07" +
                    " LEFT JOIN AFPAI09" +
                    " ON AFPAI07.CODEMP = AFPAI09.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA" +
                    " AND AFPAI07.CHAPA = AFPAI09.CHAPA" +
                    " LEFT JOIN AFPAI02" +
                    " ON AFPAI07.CODEMP = AFPAI02.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA" +
                    " AND AFPAI07.ANO = AFPAI02.ANO" +
                    " AND AFPAI07.MES = AFPAI02.MES" +
                    " INNER JOIN Movimento" +
                    " ON Movimento.CODEMP = AFPAI07.CODEMP" +
                    " AND Movimento.CodFirma = AFPAI07.CODFIRMA" +
                    " AND Movimento.ANO = AFPAI07.ANO" +
                    " AND Movimento.MES = AFPAI07.MES" +
                    " LEFT JOIN AFPAI16" +
                    " ON AFPAI07.CODEMP = AFPAI16.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA" +
                    " AND AFPAI07.ANO = AFPAI16.ANO" +
                    " AND AFPAI07.MES = AFPAI16.MES" +
                    " AND AFPAI07.CHAPA = AFPAI16.CHAPA" +
                    " AND Movimento.Movto = AFPAI16.MOVTO" +
                    " WHERE ( AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes)" +
                    " AND AFPAI07.NaoGerarEsocial = 0" +
                    " AND ( Movimento.IDTipoCalculo IN (21) )" +
                    " AND AFPAI07.TIPOPREV = 1" +
                    " AND AFPAI07.CategoriaEsocial is not null"

                ' matricula is CHAPA cast to text, a hyphen and [Shared].CodigoEstabelecimento
                ' spliced into the SQL text as a literal, so CHAPA 123 with code 7 gives '123-7'.
                ' Movimento is INNER JOINed on company, firm, year and month only, so each worker
                ' row pairs with every type-21 movement of the month and gives one row per such
                ' key. AFPAI16 is left-joined afterwards and neither adds selected columns nor
                ' narrows the DISTINCT rows.
                Dim remunPerApursS1200 As List(Of S1200RemunPerApur) = resultado.Query(Of S1200RemunPerApur)(sql, parametros, buffered:=True).ToList()

                ' RGPS remunPerApur rows use the same matricula format and the '|13FGTS' key.
                ' nrInsc from AFPAI02 is what lets the loop tie each row to an establishment lot
                ' with the same CGC.
                sql = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador," +
                    " AFPAI09.CPF," +
                    " CAST(Movimento.id as nvarchar(255)) + '|13FGTS' as ideDmDev," +
                    " afpai07.categoriaEsocial AS codCateg," +
                    " CAST(AFPAI09.CHAPA AS nvarchar) + '-" & [Shared].CodigoEstabelecimento & "' AS matricula," +
                    " AFPAI02.CGC AS nrInsc" +
                    " FROM AFPAI07" +
                    " LEFT JOIN AFPAI09" +
                    " ON AFPAI09.CODEMP = AFPAI07.CODEMP" +
                    " AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA" +
                    " AND AFPAI09.CHAPA = AFPAI07.CHAPA" +
                    " LEFT JOIN AFPAI06" +
                    " ON AFPAI07.CODEMP = AFPAI06.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA" +
                    " AND AFPAI07.ANO = AFPAI06.ANO" +
                    " AND AFPAI07.MES = AFPAI06.MES" +
                    " AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN" +
                    " INNER JOIN VALORES_13" +
                    " ON AFPAI07.CODEMP = VALORES_13.CODEMP" +
                    " AND AFPAI07.CODFIRMA = VALORES_13.CODFIRMA" +
                    " AND AFPAI07.ANO = VALORES_13.ANO" +
                    " AND AFPAI07.MES = VALORES_13.MES" +
                    " AND AFPAI07.CHAPA = VALORES_13.CHAPA" +
                    " LEFT JOIN AFPAI02" +
                    " ON AFPAI02.CODEMP = AFPAI07.CODEMP" +
                    " AND AFPAI02.CODFIRMA = AFPAI07.CODFIRMA" +
                    " AND AFPAI02.ANO = AFPAI07.ANO" +
                    " AND AFPAI02.MES = AFPAI07.MES" +
                    " LEFT JOIN Movimento" +
                    " ON VALORES_13.CODEMP = Movimento.CodEmp" +
                    " AND VALORES_13.CODFIRMA = Movimento.CODFIRMA" +
                    " AND VALORES_13.ANO = Movimento.ANO" +
                    " AND VALORES_13.MES = Movimento.Mes" +
                    " AND VALORES_13.MOVTO = Movimento.MOVTO" +
                    " AND Movimento.IDTipoCalculo IN (21)" +
                    " WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes" +
                    " AND VALORES_13.TIPOPREV = 2" +
                    " AND VALORES_13.BASEFGTS > 0" +
                    " AND AFPAI07.NaoGerarEsocial = 0" +
                    " AND AFPAI06.Regime = 1" +
                    " AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22)" +
                    " AND AFPAI07.CategoriaEsocial IN ( 301, 302, 303, 304, 306, 307, 309, 310, 312, 401, 410)"

                Dim remunPerApursRGPS As List(Of S1200RemunPerApur) = resultado.Query(Of S1200RemunPerApur)(sql, parametros, buffered:=True).ToList()

                ' The loop matches a remunPerApur row to a lot by cpf, key and nrInsc, scanning
                ' this list from the start each time.
                Dim remunPerApurs As List(Of S1200RemunPerApur) = New List(Of S1200RemunPerApur)
                remunPerApurs.AddRange(remunPerApursS1200)
                remunPerApurs.AddRange(remunPerApursRGPS)

                '// Busca informações do declarante RPPS para itensRemun - remunPerApur -  Informações relativas aos impostos descontados do trabalhador durante o ano e rendimento tributáveis recebidos
                sql = "SELECT AFPAI09.cpf," +
                    " AFPAI09.ID AS IDTrabalhador," +
                    " afpai07.categoriaEsocial," +
                    " AFPAI16.CHAPA," +
                    " Movimento.ID AS ideDmDev," +
                    " Movimento.IDTipoCalculo," +
                    " ItemESocial.CodRubr," +
                    " ItemESocial.CodVendes AS ideTabRubr," +
                    " AFPAI16.HVENDES AS qtdRubr," +
                    " AFPAI16.HVENDES AS fatorRubr," +
                    " AFPAI16.VALVENDES AS vrRubr," +
                    " 0  AS indApurIR," +
                    " afpai07.CATEGORIA as categoria," +
                    " ItemESocial.CodIncFGTS" +
                    " FROM AFPAI07" +
                    " LEFT JOIN AFPAI09" +
                    " ON AFPAI07.CODEMP = AFPAI09.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA" +
                    " AND AFPAI07.CHAPA = AFPAI09.CHAPA" +
                    " LEFT JOIN AFPAI16" +
                    " ON AFPAI07.CODEMP = AFPAI16.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA" +
                    " AND AFPAI07.ANO = AFPAI16.ANO" +
                    " AND AFPAI07.MES = AFPAI16.MES" +
                    " AND AFPAI07.CHAPA = AFPAI16.CHAPA" +
                    " LEFT JOIN ItemESocial" +
                    " ON AFPAI16.CODEMP = ItemESocial.CodEmp" +
                    " AND AFPAI16.CODFIRMA = ItemESocial.CodFirma" +
                    " AND AFPAI16.ANO = ItemESocial.Ano" +
                    " AND AFPAI16.MES = ItemESocial.Mes" +
                    " AND AFPAI16.CODVENDES = ItemESocial.CodVendes" +
                    " LEFT JOIN Movimento" +
                    " ON Movimento.CodEmp = AFPAI16.CODEMP" +
                    " AND Movimento.CodFirma = AFPAI16.CODFIRMA" +
                    " AND Movimento.ANO = AFPAI16.ANO" +
                    " AND Movimento.Mes = AFPAI16.MES" +
                    " AND Movimento.MOVTO = AFPAI16.MOVTO" +
                    " AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo" +
                    " WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes" +
                    " AND AFPAI07.TIPOPREV = 1" +
                    " AND (Movimento.IDTipoCalculo IN (21)) " +
                    " and AFPAI16.VALVENDES > 0" +
                    " AND ItemESocial.Deletado IS NULL" +
                    " ORDER BY AFPAI09.ID, ItemESocial.CodRubr"

                ' RPPS items have no DISTINCT, so there is one row per AFPAI16 line with VALVENDES
                ' above zero whose ItemESocial has no Deletado mark. qtdRubr and fatorRubr both
                ' take HVENDES, indApurIR is fixed at 0, and categoria carries AFPAI07.CATEGORIA,
                ' which the loop reads when a worker has more than one item. A row is only used
                ' when worker id, cpf, key and category line up with a kept remunPerApur.
                Dim itensRemunRPPS As List(Of S1200InfoPerApurItensRemun) = resultado.Query(Of S1200InfoPerApurItensRemun)(sql, parametros, buffered:=True).ToList()

                '// Busca infomarções do declarante RGPS e CAGED para itensRemun - remunPerApur - Informações relativas as verbas de décimo terceiro
                sql = "SELECT DISTINCT AFPAI09.cpf," +
                    " AFPAI09.ID AS IDTrabalhador," +
                    " afpai07.categoriaEsocial," +
                    " VALORES_13.CHAPA AS CHAPA," +
                    " CAST(Movimento.id as nvarchar(255)) + '|13FGTS' as ideDmDev," +
                    " Movimento.IDTipoCalculo," +
                    " ItemESocial.CodRubr," +
                    " ItemESocial.CodVendes AS ideTabRubr," +
                    " 8 AS qtdRubr," +
                    " 8 AS fatorRubr," +
                    " CAST(VALORES_13.BASEFGTS AS DECIMAL(18,2)) AS vrRubr," +
                    " 0 AS indApurIR," +
                    " afpai07.CATEGORIA AS categoria," +
                    " ItemESocial.CodIncFGTS" +
                    " FROM AFPAI07" +
                    " LEFT JOIN AFPAI09" +
                    " ON AFPAI09.CODEMP = AFPAI07.CODEMP" +
                    " AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA" +
                    " AND AFPAI09.CHAPA = AFPAI07.CHAPA" +
                    " LEFT JOIN AFPAI06" +
                    " ON AFPAI07.CODEMP = AFPAI06.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA" +
                    " AND AFPAI07.ANO = AFPAI06.ANO" +
                    " AND AFPAI07.MES = AFPAI06.MES" +
                    " AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN" +
                    " INNER JOIN VALORES_13" +
                    " ON AFPAI07.CODEMP = VALORES_13.CODEMP" +
                    " AND AFPAI07.CODFIRMA = VALORES_13.CODFIRMA" +
                    " AND AFPAI07.ANO = VALORES_13.ANO" +
                    " AND AFPAI07.MES = VALORES_13.MES" +
                    " AND AFPAI07.CHAPA = VALORES_13.CHAPA" +
                    " LEFT JOIN AFPAI02" +
                    " ON AFPAI02.CODEMP = AFPAI07.CODEMP" +
                    " AND AFPAI02.CODFIRMA = AFPAI07.CODFIRMA" +
                    " AND AFPAI02.ANO = AFPAI07.ANO" +
                    " AND AFPAI02.MES = AFPAI07.MES" +
                    " LEFT JOIN Movimento" +
                    " ON VALORES_13.CODEMP = Movimento.CodEmp" +
                    " AND VALORES_13.CODFIRMA = Movimento.CODFIRMA" +
                    " AND VALORES_13.ANO = Movimento.ANO" +
                    " AND VALORES_13.MES = Movimento.Mes" +
                    " AND VALORES_13.MOVTO = Movimento.MOVTO" +
                    " AND Movimento.IDTipoCalculo IN(21)" +
                    " LEFT JOIN ItemESocial" +
                    " ON ItemESocial.CodEmp = Movimento.CodEmp" +
                    " AND ItemESocial.CodFirma = Movimento.CodFirma" +
                    " AND ItemESocial.Ano = Movimento.Ano" +
                    " AND ItemESocial.Mes = Movimento.Mes" +
                    " AND ItemESocial.IDTipoCalculo = Movimento.IDTipoCalculo" +
                    " AND ItemESocial.CodVendes IN (1014)" +
                    " WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes" +
                    " AND VALORES_13.TIPOPREV = 2" +
                    " AND VALORES_13.BASEFGTS > 0" +
                    " AND AFPAI07.NaoGerarEsocial = 0" +
                    " AND AFPAI06.Regime = 1" +
                    " AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22)" +
                    " AND AFPAI07.CategoriaEsocial IN ( 301, 302, 303, 304, 306, 307, 309, 310, 312, 401, 410)"

                ' In RGPS items, qtdRubr and fatorRubr are the constant 8 and vrRubr is BASEFGTS
                ' cast to DECIMAL(18,2). ItemESocial is restricted to CodVendes 1014 inside its ON
                ' clause, so CodRubr, ideTabRubr and CodIncFGTS come back NULL when the month has
                ' no such item. The constant 8 is the value the qtdRubr check in the loop's last
                ' branch compares against.
                Dim itensRemunRGPSCAGED As List(Of S1200InfoPerApurItensRemun) = resultado.Query(Of S1200InfoPerApurItensRemun)(sql, parametros, buffered:=True).ToList()

                ' The loop's count per worker runs over this whole combined list. A worker with
                ' one RPPS item and one RGPS item therefore counts 2, even under different keys.
                Dim itensRemunLista As List(Of S1200InfoPerApurItensRemun) = New List(Of S1200InfoPerApurItensRemun)
                itensRemunLista.AddRange(itensRemunRPPS)
                itensRemunLista.AddRange(itensRemunRGPSCAGED)

                ' Busca infomarções do declarante RPPS para grauExp - remunPerApur
                sql = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador," +
                    " AFPAI09.CHAPA," +
                    " Movimento.id AS ideDmDev," +
                    " CASE WHEN AFPAI07.OCORRENCIA = '00' OR AFPAI07.OCORRENCIA = '01' OR AFPAI07.OCORRENCIA = '05' THEN 1 WHEN AFPAI07.OCORRENCIA = '02' OR AFPAI07.OCORRENCIA = '06' THEN 2" +
                    " WHEN AFPAI07.OCORRENCIA = '03' OR AFPAI07.OCORRENCIA = '07' THEN 3 WHEN AFPAI07.OCORRENCIA = '04' OR AFPAI07.OCORRENCIA = '08' THEN 4 ELSE NULL END AS grauExp" +
                    " FROM AFPAI07" +
                    " LEFT JOIN AFPAI09" +
                    " ON AFPAI07.CODEMP = AFPAI09.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA" +
                    " AND AFPAI07.CHAPA = AFPAI09.CHAPA" +
                    " LEFT JOIN AFPAI02" +
                    " ON AFPAI07.CODEMP = AFPAI02.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA" +
                    " AND AFPAI07.ANO = AFPAI02.ANO" +
                    " AND AFPAI07.MES = AFPAI02.MES" +
                    " LEFT JOIN AFPAI16" +
                    " ON AFPAI07.CODEMP = AFPAI16.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA" +
                    " AND AFPAI07.ANO = AFPAI16.ANO" +
                    " AND AFPAI07.MES = AFPAI16.MES" +
                    " AND AFPAI07.CHAPA = AFPAI16.CHAPA" +
                    " INNER JOIN ItemESocial" +
                    " ON AFPAI16.CODEMP = ItemESocial.CodEmp" +
                    " AND AFPAI16.CODFIRMA = ItemESocial.CodFirma" +
                    " AND AFPAI16.ANO = ItemESocial.Ano" +
                    " AND AFPAI16.MES = ItemESocial.Mes" +
                    " AND AFPAI16.CODVENDES = ItemESocial.CodVendes" +
                    " INNER JOIN Movimento" +
                    " ON Movimento.CodEmp = AFPAI07.CODEMP" +
                    " AND Movimento.CodFirma = AFPAI07.CODFIRMA" +
                    " AND Movimento.ANO = AFPAI07.ANO" +
                    " AND Movimento.Mes = AFPAI07.MES" +
                    " WHERE( AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes)" +
                    " AND AFPAI07.TIPOPREV = 1" +
                    " ORDER BY AFPAI09.ID"

                ' grauExp maps OCORRENCIA '00', '01' and '05' to 1, '02' and '06' to 2, '03' and
                ' '07' to 3, '04' and '08' to 4, and anything else to NULL; for example '06' gives
                ' 2. Movimento is INNER JOINed on company, firm, year and month only. The INNER
                ' JOIN on ItemESocial needs at least one AFPAI16 line of the worker with an
                ' ItemESocial row.
                Dim grauExpRPPS As List(Of S1200RemunPerApur) = resultado.Query(Of S1200RemunPerApur)(sql, parametros, buffered:=True).ToList()

                '// Busca infomarções do declarante RGPS e CAGED para grauExp - remunPerApur
                sql = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador," +
                    " AFPAI09.CHAPA," +
                    " CAST( Movimento.id AS nvarchar (255)) + '|13FGTS' AS ideDmDev," +
                    " CASE WHEN AFPAI07.OCORRENCIA = '00' OR AFPAI07.OCORRENCIA = '01' OR AFPAI07.OCORRENCIA = '05' THEN 1 WHEN AFPAI07.OCORRENCIA = '02' OR AFPAI07.OCORRENCIA = '06' THEN 2" +
                    " WHEN AFPAI07.OCORRENCIA = '03' OR AFPAI07.OCORRENCIA = '07' THEN 3 WHEN AFPAI07.OCORRENCIA = '04' OR AFPAI07.OCORRENCIA = '08' THEN 4 ELSE NULL END AS grauExp" +
                    " FROM AFPAI07" +
                    " LEFT JOIN AFPAI09" +
                    " ON AFPAI09.CODEMP = AFPAI07.CODEMP" +
                    " AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA" +
                    " AND AFPAI09.CHAPA = AFPAI07.CHAPA" +
                    " LEFT JOIN AFPAI06" +
                    " ON AFPAI07.CODEMP = AFPAI06.CODEMP" +
                    " AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA" +
                    " AND AFPAI07.ANO = AFPAI06.ANO" +
                    " AND AFPAI07.MES = AFPAI06.MES" +
                    " AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN" +
                    " INNER JOIN VALORES_13" +
                    " ON AFPAI07.CODEMP = VALORES_13.CODEMP" +
                    " AND AFPAI07.CODFIRMA = VALORES_13.CODFIRMA" +
                    " AND AFPAI07.ANO = VALORES_13.ANO" +
                    " AND AFPAI07.MES = VALORES_13.MES" +
                    " AND AFPAI07.CHAPA = VALORES_13.CHAPA" +
                    " LEFT JOIN Movimento" +
                    " ON VALORES_13.CODEMP = Movimento.CodEmp" +
                    " AND VALORES_13.CODFIRMA = Movimento.CODFIRMA" +
                    " AND VALORES_13.ANO = Movimento.ANO" +
                    " AND VALORES_13.MES = Movimento.Mes" +
                    " AND VALORES_13.MOVTO = Movimento.MOVTO" +
                    " AND Movimento.IDTipoCalculo IN (21)" +
                    " LEFT JOIN ItemESocial" +
                    " ON AFPAI07.CODEMP = ItemESocial.CodEmp" +
                    " AND AFPAI07.CODFIRMA = ItemESocial.CODFIRMA" +
                    " AND AFPAI07.ANO = ItemESocial.ANO" +
                    " AND AFPAI07.MES = ItemESocial.MES" +
                    " AND ItemESocial.CodVendes IN (1014)" +
                    " WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes" +
                    " AND VALORES_13.TIPOPREV = 2" +
                    " AND VALORES_13.BASEFGTS > 0" +
                    " AND AFPAI07.NaoGerarEsocial = 0" +
                    " AND AFPAI06.Regime = 1" +
                    " AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22)" +
                    " AND AFPAI07.CategoriaEsocial IN ( 301, 302, 303, 304, 306, 307, 309, 310, 312, 401, 410 )"

                ' The RGPS grauExp rows use the same OCORRENCIA mapping with '|13FGTS' keys.
                ' ItemESocial is left-joined with CodVendes 1014 and adds no selected column, so
                ' under DISTINCT it doesn't change which rows come back.
                Dim grauExpRGPSCAGED As List(Of S1200RemunPerApur) = resultado.Query(Of S1200RemunPerApur)(sql, parametros, buffered:=True).ToList()

                ' Each remunPerApur looks up its grauExp here by key and worker id.
                Dim grauExpList = New List(Of S1200RemunPerApur)()
                grauExpList.AddRange(grauExpRPPS)
                grauExpList.AddRange(grauExpRGPSCAGED)

                ' Each distinct CPF is built independently from the preloaded lists and yields at
                ' most one S1200Mapping.
                For Each item In cpfs

                    Dim s1200 As S1200Mapping = New S1200Mapping

                    s1200.cpf = item.cpf
                    ' The name comes from BuscaNomeFolhaCpf, called once per CPF, including CPFs
                    ' that are later dropped for lack of groups.
                    s1200.nome = BuscaNomeFolhaCpf(item.cpf)

                    ' perApur holds only the year, with no month, next to the fixed indApuracao of
                    ' 2.
                    s1200.indApuracao = 2
                    s1200.perApur = [Shared].Ano

                    ' The other-employer group is filled only when the IntegerToString form of
                    ' indMV is non-empty. Otherwise listaRemunOutrEmpr keeps whatever a new
                    ' S1200Mapping holds.
                    s1200.indMV = RetornaIndMvFuncionario(item.cpf)

                    If Not String.IsNullOrEmpty(s1200.indMV.IntegerToString()) Then

                        Dim remunOutrasEmpresaLista As New List(Of S1200RemunOutrEmpr)

                        ' Each tbinssemp row with this CPF becomes a new DTO with vlrRemunOE
                        ' passed through FormatDecimalPlaces(2); rows are neither merged nor
                        ' deduplicated.
                        For Each remunOutrasEmpresa In remunOutrasEmpresas
                            If remunOutrasEmpresa.cpf = item.cpf Then

                                Dim S1200RemunOutrasEmpresasDTO As New S1200RemunOutrEmpr
                                S1200RemunOutrasEmpresasDTO.tpInsc = remunOutrasEmpresa.tpInsc
                                S1200RemunOutrasEmpresasDTO.nrInsc = remunOutrasEmpresa.nrInsc
                                S1200RemunOutrasEmpresasDTO.codCateg = remunOutrasEmpresa.codCateg
                                S1200RemunOutrasEmpresasDTO.vlrRemunOE = remunOutrasEmpresa.vlrRemunOE.FormatDecimalPlaces(2)

                                remunOutrasEmpresaLista.Add(S1200RemunOutrasEmpresasDTO)

                            End If
                        Next

                        s1200.listaRemunOutrEmpr = remunOutrasEmpresaLista

                    End If


                    ' Holds the ideDmDev groups kept for this CPF; by the test below, at most one
                    ' of them has a non-empty key.
                    Dim ideDmDevLista As New List(Of S1200Dmdev)

                    For Each ideDmDevs In cpfsConcatDmdev1200
                        ' Counts groups already kept for this CPF with a non-empty key. The test
                        ' below compares the count with Nothing, which for an Integer is 0. Once a
                        ' keyed group is kept, every later candidate row for the CPF is skipped. A
                        ' kept group with an empty key doesn't count, so candidates are still
                        ' tried after it.
                        Dim ideDmDevsContador As Integer = ideDmDevLista.AsEnumerable().Count(
                            Function(x) x.cpf = item.cpf AndAlso Not String.IsNullOrEmpty(x.ideDmDev))

                        ' VB's And evaluates both sides; the row has to belong to this CPF, and no
                        ' keyed group may have been kept yet.
                        If s1200.cpf = ideDmDevs.cpf And ideDmDevsContador = Nothing Then

                            Dim ideDmDev As New S1200Dmdev

                            ideDmDev.cpf = item.cpf
                            ideDmDev.ideDmDev = ideDmDevs.ideDmDev
                            ideDmDev.codCateg = ideDmDevs.codCateg

                            ' dtPgto comes from BuscaMovimento called with the key as it stands,
                            ' so an RGPS key is passed with its '|13FGTS' suffix.
                            ideDmDev.dtPgto = BuscaMovimento(ideDmDev.ideDmDev)

                            Dim estabLots As New List(Of S1200InfoPerApurIdeEstabLot)

                            ' Each establishment row is tested against the candidate key, so a key
                            ' with no lot rows builds nothing and the next candidate is tried.
                            For Each idEStabLots In idEStabLotsConcat

                                ' A lot row must match the CPF, the candidate's codCateg against
                                ' its categoriaEsocial, and the key. Rows from the two groups line
                                ' up only when their queries returned the same
                                ' AFPAI07.CategoriaEsocial for the worker.
                                If item.cpf = idEStabLots.cpf And ideDmDev.codCateg = idEStabLots.categoriaEsocial _
                                    And ideDmDev.ideDmDev = idEStabLots.ideDmDev Then

                                    Dim estabLot As New S1200InfoPerApurIdeEstabLot

                                    estabLot.cpf = item.cpf
                                    estabLot.IDTrabalhador = idEStabLots.IDTrabalhador
                                    estabLot.categoriaEsocial = idEStabLots.categoriaEsocial
                                    estabLot.ideDmDev = ideDmDevs.ideDmDev
                                    estabLot.tpInsc = idEStabLots.tpInsc
                                    estabLot.nrInsc = idEStabLots.nrInsc
                                    estabLot.codLotacao = idEStabLots.codLotacao
                                    estabLot.qtdDiasAv = idEStabLots.qtdDiasAv

                                    ' Collects the remunPerApur groups for this lot. It becomes
                                    ' estabLot.listaRemunPerApur, and the lot is kept only when it
                                    ' isn't empty.
                                    Dim remunPerApurs_temp As New List(Of S1200RemunPerApur)

                                    For Each remunPerApur In remunPerApurs

                                        ' artifício para resolver bug que não lista IDTrabalhador e naoversaoo subselect para departamento
                                        Dim remunPerApurContador As Integer = remunPerApurs_temp.AsEnumerable().Count(
                                        Function(x) x.nrInsc = remunPerApur.nrInsc)

                                        ' A remuneration row joins this lot when cpf, key and
                                        ' nrInsc all equal those of the lot. It also needs the
                                        ' count just above to be 0, that is, no entry already
                                        ' collected for the lot compares equal on nrInsc.
                                        If item.cpf = remunPerApur.cpf And ideDmDev.ideDmDev = remunPerApur.ideDmDev _
                                            And remunPerApur.nrInsc = estabLot.nrInsc And remunPerApurContador = Nothing Then

                                            Dim remunPerApurDTO As New S1200RemunPerApur

                                            ' Only worker id, key and matricula go into the DTO;
                                            ' the row's nrInsc and codCateg serve for matching but
                                            ' are not copied.
                                            remunPerApurDTO.IDTrabalhador = remunPerApur.IDTrabalhador
                                            remunPerApurDTO.ideDmDev = remunPerApur.ideDmDev
                                            remunPerApurDTO.matricula = remunPerApur.matricula

                                            ' Items for this remunPerApur; if the list stays
                                            ' empty, the DTO is dropped further down.
                                            Dim infoPerApurItensRemunLista As New List(Of S1200InfoPerApurItensRemun)

                                            For Each itensRemun In itensRemunLista

                                                ' An item belongs here when worker id, cpf and key
                                                ' equal the DTO's and its categoriaEsocial equals
                                                ' the group's codCateg.
                                                If itensRemun.IDTrabalhador = remunPerApurDTO.IDTrabalhador And itensRemun.cpf = s1200.cpf _
                                                And itensRemun.ideDmDev = remunPerApurDTO.ideDmDev _
                                                And ideDmDev.codCateg = itensRemun.categoriaEsocial Then

                                                    ' Counts every row of the worker in the combined
                                                    ' item list, across all keys and both groups, not
                                                    ' only the rows matching here. A count of exactly 1
                                                    ' copies the row as it is; a larger count picks a
                                                    ' single row by category and CodIncFGTS.
                                                    Dim contadorinfoRemun As Integer = itensRemunLista.AsEnumerable().Count(Function(x) x.IDTrabalhador = itensRemun.IDTrabalhador)

                                                    ' Single-item path: qtdRubr, fatorRubr and vrRubr go
                                                    ' through FormatDecimalPlaces(2), and the other
                                                    ' fields are copied unchanged.
                                                    If contadorinfoRemun = 1 Then

                                                        Dim infoPerApurItensRemunDTO As New S1200InfoPerApurItensRemun
                                                        infoPerApurItensRemunDTO.IDTrabalhador = itensRemun.IDTrabalhador
                                                        infoPerApurItensRemunDTO.ideDmDev = itensRemun.ideDmDev
                                                        infoPerApurItensRemunDTO.codRubr = itensRemun.codRubr
                                                        infoPerApurItensRemunDTO.ideTabRubr = itensRemun.ideTabRubr
                                                        infoPerApurItensRemunDTO.qtdRubr = itensRemun.qtdRubr.FormatDecimalPlaces(2)

                                                        infoPerApurItensRemunDTO.fatorRubr = itensRemun.fatorRubr.FormatDecimalPlaces(2)

                                                        infoPerApurItensRemunDTO.vrRubr = itensRemun.vrRubr.FormatDecimalPlaces(2)
                                                        infoPerApurItensRemunDTO.indApurIR = itensRemun.indApurIR
                                                        infoPerApurItensRemunLista.Add(infoPerApurItensRemunDTO)


                                                    ElseIf contadorinfoRemun > 1 Then

                                                        ' The worker's rows whose categoria isn't 9; the
                                                        ' branch is chosen by the category these rows share.
                                                        Dim ContadorInfoRemunDescontosRPPS As List(Of S1200InfoPerApurItensRemun) = itensRemunLista.Where(
                                                            Function(x) x.IDTrabalhador = itensRemun.IDTrabalhador AndAlso x.categoria <> 9).ToList()
                                                        ' Distinct().SingleOrDefault() gives the shared
                                                        ' categoria, or 0 when every row has categoria 9. It
                                                        ' throws when two distinct values remain, say 12 and
                                                        ' 20, and that ends the whole run in the Catch. With
                                                        ' 0 the else branch searches an empty list and adds
                                                        ' nothing.
                                                        Dim categoriaDescontoRPPS As Integer = ContadorInfoRemunDescontosRPPS.Select(Function(x) x.categoria).Distinct().SingleOrDefault()

                                                        ' Categories 20, 12, 19, 2 and 21 take the row with
                                                        ' CodIncFGTS 11. Every other value, 0 included,
                                                        ' takes the row with CodIncFGTS 13.
                                                        If categoriaDescontoRPPS = 20 Or categoriaDescontoRPPS = 12 Or categoriaDescontoRPPS = 19 _
                                                            Or categoriaDescontoRPPS = 02 Or categoriaDescontoRPPS = 21 Then

                                                            ' Exactly one item with CodIncFGTS 11 is expected
                                                            ' here. Two of them make SingleOrDefault throw. None
                                                            ' leaves Nothing, and then no item is built from
                                                            ' it.
                                                            Dim ContadorInfoRemunDescontosItensRemunRPPS As S1200InfoPerApurItensRemun = ContadorInfoRemunDescontosRPPS.Where(Function(x) x.CodIncFGTS = 11).SingleOrDefault()
                                                            ' Counts items already in this list for the worker,
                                                            ' so the chosen row is added only on the first pass.
                                                            ' With three matching rows of categoria 12, the
                                                            ' first pass adds the CodIncFGTS 11 row and the next
                                                            ' two see a count of 1 and skip.
                                                            Dim ContadorInfoRemunItensRemun As Integer = infoPerApurItensRemunLista.Where(Function(x) x.IDTrabalhador = itensRemun.IDTrabalhador).Count()

                                                            If ContadorInfoRemunItensRemun = 0 AndAlso ContadorInfoRemunDescontosItensRemunRPPS IsNot Nothing Then

                                                                ' Fields come from the chosen CodIncFGTS 11 row, not
                                                                ' from itensRemun, so key and amounts are that row's
                                                                ' even when the loop got here through another row of
                                                                ' the worker.
                                                                Dim infoPerApurItensRemunDTO As New S1200InfoPerApurItensRemun
                                                                infoPerApurItensRemunDTO.IDTrabalhador = ContadorInfoRemunDescontosItensRemunRPPS.IDTrabalhador
                                                                infoPerApurItensRemunDTO.ideDmDev = ContadorInfoRemunDescontosItensRemunRPPS.ideDmDev
                                                                infoPerApurItensRemunDTO.codRubr = ContadorInfoRemunDescontosItensRemunRPPS.codRubr
                                                                infoPerApurItensRemunDTO.ideTabRubr = ContadorInfoRemunDescontosItensRemunRPPS.ideTabRubr
                                                                infoPerApurItensRemunDTO.qtdRubr = ContadorInfoRemunDescontosItensRemunRPPS.qtdRubr.FormatDecimalPlaces(2)

                                                                infoPerApurItensRemunDTO.fatorRubr = ContadorInfoRemunDescontosItensRemunRPPS.fatorRubr.FormatDecimalPlaces(2)

                                                                infoPerApurItensRemunDTO.vrRubr = ContadorInfoRemunDescontosItensRemunRPPS.vrRubr.FormatDecimalPlaces(2)
                                                                infoPerApurItensRemunDTO.indApurIR = ContadorInfoRemunDescontosItensRemunRPPS.indApurIR

                                                                ' descFolha is decided by the current loop row's
                                                                ' natRubr, not by the chosen row. For "9253" it gets
                                                                ' tpDesc 1 with empty instFinanc and nrDoc, and
                                                                ' observacao is set to an empty string only when the
                                                                ' loop row's own descFolha observacao has text,
                                                                ' which needs that row to carry a descFolha object.
                                                                If itensRemun.natRubr = "9253" Then
                                                                    infoPerApurItensRemunDTO.descFolha = New S1200InfoPerApurItensRemunDescFolha()
                                                                    infoPerApurItensRemunDTO.descFolha.tpDesc = 1
                                                                    infoPerApurItensRemunDTO.descFolha.instFinanc = ""
                                                                    infoPerApurItensRemunDTO.descFolha.nrDoc = ""
                                                                    If Not String.IsNullOrEmpty(itensRemun.descFolha.observacao) Then
                                                                        infoPerApurItensRemunDTO.descFolha.observacao = ""
                                                                    End If
                                                                End If

                                                                infoPerApurItensRemunLista.Add(infoPerApurItensRemunDTO)

                                                            End If

                                                        Else

                                                            ' The same rule as the RPPS branch applies, with
                                                            ' CodIncFGTS 13: two matches throw, and none leaves
                                                            ' Nothing, and then no item is added below.
                                                            Dim ContadorInfoRemunDescontosItensRemunRGPS_CAGED As S1200InfoPerApurItensRemun = ContadorInfoRemunDescontosRPPS.Where(Function(x) x.CodIncFGTS = 13).SingleOrDefault()
                                                            ' Only items already in the list whose qtdRubr
                                                            ' differs from 8 are counted, where the RPPS branch
                                                            ' counts every item of the worker. The RGPS item
                                                            ' query sets qtdRubr to 8 on each of its rows.
                                                            Dim ContadorInfoRemunItensRemunRGPS_CAGED As Integer = infoPerApurItensRemunLista.Where(Function(x) x.IDTrabalhador = itensRemun.IDTrabalhador AndAlso x.qtdRubr <> 8).Count()

                                                            If ContadorInfoRemunItensRemunRGPS_CAGED = 0 AndAlso ContadorInfoRemunDescontosItensRemunRGPS_CAGED IsNot Nothing Then

                                                                ' Like the RPPS branch, the values come from the
                                                                ' chosen CodIncFGTS 13 row rather than from
                                                                ' itensRemun, and no descFolha group is built here.
                                                                Dim infoPerApurItensRemunDTO As New S1200InfoPerApurItensRemun
                                                                infoPerApurItensRemunDTO.IDTrabalhador = ContadorInfoRemunDescontosItensRemunRGPS_CAGED.IDTrabalhador
                                                                infoPerApurItensRemunDTO.ideDmDev = ContadorInfoRemunDescontosItensRemunRGPS_CAGED.ideDmDev
                                                                infoPerApurItensRemunDTO.codRubr = ContadorInfoRemunDescontosItensRemunRGPS_CAGED.codRubr
                                                                infoPerApurItensRemunDTO.ideTabRubr = ContadorInfoRemunDescontosItensRemunRGPS_CAGED.ideTabRubr
                                                                infoPerApurItensRemunDTO.qtdRubr = ContadorInfoRemunDescontosItensRemunRGPS_CAGED.qtdRubr.FormatDecimalPlaces(2)

                                                                infoPerApurItensRemunDTO.fatorRubr = ContadorInfoRemunDescontosItensRemunRGPS_CAGED.fatorRubr.FormatDecimalPlaces(2)

                                                                infoPerApurItensRemunDTO.vrRubr = ContadorInfoRemunDescontosItensRemunRGPS_CAGED.vrRubr.FormatDecimalPlaces(2)
                                                                infoPerApurItensRemunDTO.indApurIR = ContadorInfoRemunDescontosItensRemunRGPS_CAGED.indApurIR
                                                                infoPerApurItensRemunLista.Add(infoPerApurItensRemunDTO)

                                                            End If

                                                        End If

                                                    End If
                                                End If

                                            Next

                                            remunPerApurDTO.listaInfoPerApurItensRemun = infoPerApurItensRemunLista

                                            ' The grauExp row is found by ideDmDev and worker id. No
                                            ' match gives the default grauExp of a new
                                            ' S1200RemunPerApur. More than one row with the same
                                            ' ideDmDev and worker id makes SingleOrDefault throw and
                                            ' ends the run in the Catch.
                                            remunPerApurDTO.grauExp = (From x In grauExpList Where x.ideDmDev = remunPerApur.ideDmDev AndAlso x.IDTrabalhador = remunPerApur.IDTrabalhador Select x).DefaultIfEmpty(New S1200RemunPerApur).SingleOrDefault.grauExp

                                            ' A remunPerApur with no items is dropped. This can
                                            ' leave the lot empty, and an empty lot is dropped in
                                            ' turn.
                                            If infoPerApurItensRemunLista.Count > 0 Then
                                                remunPerApurs_temp.Add(remunPerApurDTO)
                                            End If

                                        End If

                                    Next

                                    ' The list is attached before the emptiness check, so a lot
                                    ' that is not kept still has it, though such a lot is
                                    ' discarded.
                                    estabLot.listaRemunPerApur = remunPerApurs_temp

                                    If remunPerApurs_temp.Count > 0 Then
                                        ' Counts lots already kept with this lot's non-empty cpf.
                                        ' Every lot built here carries item.cpf, so only the first
                                        ' lot with remuneration is kept for a key. With an empty
                                        ' cpf the count stays 0 and every such lot would be kept.
                                        Dim IdEstabLotContador As Integer = estabLots.AsEnumerable().Count(
                                            Function(x) Not String.IsNullOrEmpty(x.cpf) AndAlso x.cpf = estabLot.cpf)

                                        If IdEstabLotContador = Nothing Then
                                            estabLots.Add(estabLot)
                                        End If
                                    End If

                                End If

                            Next

                            ' An unkept group leaves the count at 633 at 0, so the next candidate
                            ' row for this CPF is still tried.
                            ideDmDev.listaInfoPerApurIdeEstabLot = estabLots

                            If estabLots.Count > 0 Then

                                ideDmDevLista.Add(ideDmDev)

                            End If

                        End If
                    Next

                    ' The list is attached even when empty; the test below decides whether the CPF
                    ' enters the result.
                    s1200.listaDmDev = ideDmDevLista

                    ' A CPF with no surviving group is left out entirely, even though its name and
                    ' other-employer rows were already built.
                    If s1200.listaDmDev.Count >= 1 Then

                        mapping.Add(s1200)

                    End If

                Next

                ' The Using block disposes the connection as this return leaves it.
                Return mapping

            End Using
        Catch ex As Exception
            ' The full exception text appears in a modal message box. The empty list returned next
            ' looks the same to the caller as a month with no qualifying workers.
            MsgBox(ex.ToString)
            Return New List(Of S1200Mapping)
        End Try

    End Function

End Class
