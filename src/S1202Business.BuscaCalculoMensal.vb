Imports System.Data.SqlClient
Imports Dapper
Partial Public Class S1202Business
    ''' <summary>
    ''' Builds one S1202Mapping per worker CPF for the month given by [Shared].Ano and [Shared].Mes.
    ''' Each entry nests statements, then at most one establishment per statement, then renum
    ''' entries, then their items. Every table is read first into in-memory lists through buffered
    ''' queries on one connection. The nested loops below then join those lists by CPF, worker ID,
    ''' statement id and category. The result is either the built list or, after any exception, a
    ''' new empty list, so it is never Nothing.
    ''' </summary>
    Function BuscaCalculoMensal() As List(Of S1202Mapping)

        ' The Try also covers opening the connection, so a failure in New Connection().banco goes
        ' to the same Catch as a failing query.
        Try

            ' Using closes the connection on every exit, including the Return inside it and any
            ' exception.
            Using banco As SqlConnection = New Connection().banco

                ' Only workers that end with at least one statement are added here, in the order
                ' of the driver list.
                Dim outLista As New List(Of S1202Mapping)
                ' The month is left-padded to two digits: Mes "3" gives "<Ano>-03". A two-digit
                ' Mes is left unchanged.
                Dim perApur As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")

                Dim lista As New List(Of S1202Mapping)
                ' CInt throws on a non-numeric Ano or Mes, and that reaches the outer Catch.
                ' CodigoEstabelecimento is referenced only by the renum queries.
                Dim parametros = New With {.Ano = CInt([Shared].Ano), .Mes = CInt([Shared].Mes), .CodigoEstabelecimento = [Shared].CodigoEstabelecimento}
                ' Driver list: one row per distinct CPF with TIPOPREV 2 in the month. The test on
                ' Movimento.IDTipoCalculo in WHERE drops rows with no Movimento match, so that
                ' LEFT JOIN acts as an inner join. Rows are ordered by CPF, and the returned list
                ' keeps that order.
                Dim sql As String = "SELECT DISTINCT afpai09.CPF AS cpf FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA INNER JOIN ItemESocial ON AFPAI07.CODEMP = ItemESocial.CodEmp AND AFPAI07.CODFIRMA = ItemESocial.CodFirma AND AFPAI07.ANO = ItemESocial.ANO AND AFPAI07.MES = ItemESocial.Mes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.Ano = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES LEFT JOIN AFPAI12 ON AFPAI07.CODEMP = AFPAI12.CODEMP AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA AND AFPAI07.ANO = AFPAI12.ANO AND AFPAI07.MES = AFPAI12.MES AND AFPAI07.CHAPA = AFPAI12.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.TIPOPREV = 2 AND( Movimento.IDTipoCalculo IN ( 10, 11, 12, 20, 22, 30, 31, 40) ) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 ) and AFPAI07.categoriaEsocial is not null order by afpai09.cpf"
                ' Buffered (True) reads every row before returning, which lets the next query run
                ' on the same open connection.
                lista = banco.Query(Of S1202Mapping)(sql, parametros, , True).ToList()

                ' Statements come from three sources by calculation type: AFPAI12 for 10, 11, 12
                ' and 40; AFPAI16 for 20 and 22; AFPAI20 for 30 and 31.
                Dim listaSalario As List(Of S1202DmDev) = banco.Query(Of S1202DmDev)("SELECT DISTINCT AFPAI09.cpf AS cpf, AFPAI12.CHAPA, Movimento.ID AS ideDmDev, AFPAI07.CategoriaEsocial AS codCateg FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI12 ON AFPAI07.CODEMP = AFPAI12.CODEMP AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA AND AFPAI07.ANO = AFPAI12.ANO AND AFPAI07.MES = AFPAI12.MES AND AFPAI07.CHAPA = AFPAI12.CHAPA LEFT JOIN ItemESocial ON AFPAI12.CODEMP = ItemESocial.CodEmp AND AFPAI12.CODFIRMA = ItemESocial.CodFirma AND AFPAI12.ANO = ItemESocial.Ano AND AFPAI12.MES = ItemESocial.Mes AND AFPAI12.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI12.CODEMP AND Movimento.CodFirma = AFPAI12.CODFIRMA AND Movimento.ANO = AFPAI12.ANO AND Movimento.Mes = AFPAI12.MES AND Movimento.MOVTO = AFPAI12.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes  AND AFPAI07.TIPOPREV = 2 AND ( Movimento.IDTipoCalculo IN ( 10, 11, 12, 40 )) and AFPAI07.NaoGerarEsocial = 0 and AFPAI07.categoriaEsocial is not null AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 )", parametros, , True).ToList()
                ' Holiday statements link to a worker in the same way as salary ones. There must
                ' be an AFPAI16 line whose MOVTO matches Movimento.MOVTO, and its CODVENDES must
                ' have an ItemESocial row with the same IDTipoCalculo. The WHERE test on
                ' Movimento.IDTipoCalculo drops any AFPAI07 row that has no such chain, even
                ' though every join is written as LEFT JOIN.
                Dim listaFerias As List(Of S1202DmDev) = banco.Query(Of S1202DmDev)("SELECT DISTINCT AFPAI09.cpf AS cpf, AFPAI16.CHAPA, Movimento.ID AS ideDmDev, AFPAI07.CategoriaEsocial AS codCateg FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.TIPOPREV = 2 AND ( Movimento.IDTipoCalculo IN (20,22)) and AFPAI07.NaoGerarEsocial = 0 and AFPAI07.categoriaEsocial is not null and AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 )", parametros, , True).ToList()
                ' This query starts FROM AFPAI09 and joins AFPAI07, but its WHERE tests on AFPAI07
                ' columns keep only workers that have an AFPAI07 row in the month. The AFPAI06
                ' join adds no selected column, and DISTINCT collapses any rows it repeats. Unlike
                ' the other two sources, it returns IDTrabalhador and no CHAPA.
                Dim listaRescisao As List(Of S1202DmDev) = banco.Query(Of S1202DmDev)("SELECT DISTINCT AFPAI09.CPF AS CPF, Movimento.ID AS ideDmDev, AFPAI09.ID AS IDTrabalhador, AFPAI07.CategoriaEsocial AS codCateg FROM AFPAI09 LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.CHAPA LEFT JOIN AFPAI06 ON AFPAI07.CODEMP = AFPAI06.CODEMP AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA AND AFPAI07.ANO = AFPAI06.ANO AND AFPAI07.MES = AFPAI06.MES AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CodFirma AND AFPAI20.ANO = ItemESocial.Ano AND AFPAI20.MES = ItemESocial.Mes AND AFPAI20.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI20.CODEMP AND Movimento.CodFirma = AFPAI20.CODFIRMA AND Movimento.ANO = AFPAI20.ANO AND Movimento.Mes = AFPAI20.MES AND Movimento.MOVTO = AFPAI20.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ano = @Ano AND AFPAI07.mes = @Mes AND AFPAI07.TIPOPREV = 2 AND AFPAI07.NaoGerarEsocial = 0 AND Movimento.IDTipoCalculo IN( 30, 31) and AFPAI07.categoriaEsocial is not null AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 )", parametros, , True).ToList()

                ' The append order here decides which statement wins for a worker with several,
                ' since the loop below keeps only the first match. Within one source the order is
                ' whatever the server returns, as those queries have no ORDER BY.
                Dim DM = New List(Of S1202DmDev)
                ' Salary statements are appended first, so a salary row wins over a holiday or
                ' termination row with the same CPF and statement id.
                DM.AddRange(listaSalario)
                DM.AddRange(listaFerias)
                DM.AddRange(listaRescisao)

                'inserido
                Dim IdEstab64 As List(Of S1202InfoPerApurIdeEstab) = banco.Query(Of S1202InfoPerApurIdeEstab)("SELECT DISTINCT AFPAI09.cpf AS cpf, Movimento.id AS ideDmDev, AFPAI07.CategoriaEsocial, CASE WHEN LEN(AFPAI02.CGC) = 14 THEN 1 ELSE NULL END AS tpInsc, AFPAI02.CGC AS nrInsc, afpai02.codfirma AS codLotacao FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CodFirma = AFPAI02.CodFirma AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES LEFT JOIN Movimento ON Movimento.CODEMP = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.MES = AFPAI07.MES INNER JOIN AFPAI12 ON AFPAI07.CODEMP = AFPAI12.CODEMP AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA AND AFPAI07.ANO = AFPAI12.ANO AND AFPAI07.MES = AFPAI12.MES AND AFPAI07.CHAPA = AFPAI12.CHAPA AND Movimento.Movto = AFPAI12.MOVTO WHERE( AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes) AND AFPAI07.NaoGerarEsocial = 0 AND ( Movimento.IDTipoCalculo IN (10, 11, 12) ) AND AFPAI07.TIPOPREV = 2 AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) ", parametros, , True).ToList()
                ' Movimento is joined to AFPAI07 by month only. The INNER JOIN on AFPAI16 with
                ' Movimento.Movto = AFPAI16.MOVTO then keeps only statements for which this worker
                ' has a line in AFPAI16. The same pattern holds for AFPAI12 and AFPAI20 in the
                ' sibling queries. tpInsc, nrInsc and codLotacao come from the AFPAI02 row of the
                ' same company, firm and month.
                Dim IdEstab65 As List(Of S1202InfoPerApurIdeEstab) = banco.Query(Of S1202InfoPerApurIdeEstab)("SELECT DISTINCT AFPAI09.cpf AS cpf, Movimento.id AS ideDmDev, AFPAI07.CategoriaEsocial, CASE WHEN LEN(AFPAI02.CGC) = 14 THEN 1 ELSE NULL END AS tpInsc, AFPAI02.CGC AS nrInsc, afpai02.codfirma AS codLotacao FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CodFirma = AFPAI02.CodFirma AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES LEFT JOIN Movimento ON Movimento.CODEMP = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.MES = AFPAI07.MES INNER JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA AND Movimento.Movto = AFPAI16.MOVTO WHERE( AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes) AND AFPAI07.NaoGerarEsocial = 0 AND ( Movimento.IDTipoCalculo IN (40, 20, 22) ) AND AFPAI07.TIPOPREV = 2 AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22)", parametros, , True).ToList()
                ' The AFPAI06 join contributes no selected column. Any row it repeats is removed
                ' by DISTINCT.
                Dim IDestab66 As List(Of S1202InfoPerApurIdeEstab) = banco.Query(Of S1202InfoPerApurIdeEstab)("SELECT DISTINCT AFPAI09.cpf AS cpf, Movimento.id AS ideDmDev, AFPAI07.CategoriaEsocial, CASE WHEN LEN(AFPAI02.CGC) = 14 THEN 1 ELSE NULL END AS tpInsc, AFPAI02.CGC AS nrInsc, afpai02.codfirma AS codLotacao FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CodFirma = AFPAI02.CodFirma AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES LEFT JOIN AFPAI06 ON AFPAI07.CODEMP = AFPAI06.CODEMP AND AFPAI07.codfirma = AFPAI06.codfirma AND AFPAI07.ANO = AFPAI06.ano AND AFPAI07.MES = AFPAI06.mes AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN LEFT JOIN Movimento ON Movimento.CODEMP = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.MES = AFPAI07.MES INNER JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA AND Movimento.Movto = AFPAI20.MOVTO WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.NaoGerarEsocial = 0 AND Movimento.IDTipoCalculo IN (30, 31) AND AFPAI07.TIPOPREV = 2 AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22)", parametros, , True).ToList()
                ' The establishment and renum sets group calculation types differently from DM and
                ' the items: type 40 goes with AFPAI16 here but with AFPAI12 there. Matching below
                ' uses only CPF or worker ID, statement id and category, so a row from one source
                ' can pair with a row from another.
                Dim IdEstab = New List(Of S1202InfoPerApurIdeEstab)
                ' IdEstab is scanned in full for every kept statement. Its order decides which
                ' establishment row is kept when several match, because only the first match per
                ' statement is used.
                IdEstab.AddRange(IdEstab64)
                IdEstab.AddRange(IdEstab65)
                IdEstab.AddRange(IDestab66)

                'inserido
                Dim renum64 As List(Of S1202InfoPerApurRenumPerApur)
                Dim renum65 As List(Of S1202InfoPerApurRenumPerApur)
                Dim renum66 As List(Of S1202InfoPerApurRenumPerApur)
                ' renum gathers the three renum query results in the order AFPAI12, AFPAI16,
                ' AFPAI20. Each group is sorted by worker ID and statement id, but the combined
                ' list is not re-sorted.
                Dim renum = New List(Of S1202InfoPerApurRenumPerApur)

                ' matricula is CHAPA, a hyphen and CodigoEstabelecimento: CHAPA 123 with code 5
                ' gives "123-5", and a NULL code gives "123-". Rows are ordered by worker ID, then
                ' statement id.
                renum64 = banco.Query(Of S1202InfoPerApurRenumPerApur)("SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.cpf AS cpf, Movimento.ID AS ideDmDev, afpai07.categoriaEsocial AS codCateg, AFPAI02.cgc AS nrInsc, CAST( AFPAI09.CHAPA AS nvarchar) + '-' + ISNULL(CAST(@CodigoEstabelecimento AS nvarchar), '') AS matricula FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CodFirma = AFPAI02.CodFirma AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES LEFT JOIN Movimento ON Movimento.CODEMP = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.MES = AFPAI07.MES INNER JOIN AFPAI12 ON AFPAI07.CODEMP = AFPAI12.CODEMP AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA AND AFPAI07.ANO = AFPAI12.ANO AND AFPAI07.MES = AFPAI12.MES AND AFPAI07.CHAPA = AFPAI12.CHAPA AND Movimento.Movto = AFPAI12.MOVTO WHERE( AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes ) AND AFPAI07.NaoGerarEsocial = 0 AND ( Movimento.IDTipoCalculo IN ( 10, 11, 12 ) ) AND AFPAI07.TIPOPREV = 2 AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 ) order by AFPAI09.ID, movimento.id", parametros, , True).ToList()
                ' This renum query uses the same joins and filters as the AFPAI16 establishment
                ' query. Only the selected columns differ: the worker ID and the built matricula
                ' are returned instead of tpInsc and codLotacao.
                renum65 = banco.Query(Of S1202InfoPerApurRenumPerApur)("SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.cpf AS cpf, Movimento.ID AS ideDmDev, afpai07.categoriaEsocial AS codCateg, AFPAI02.cgc AS nrInsc, CAST( AFPAI09.CHAPA AS nvarchar) + '-' + ISNULL(CAST(@CodigoEstabelecimento AS nvarchar), '') AS matricula FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CodFirma = AFPAI02.CodFirma AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES LEFT JOIN Movimento ON Movimento.CODEMP = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.MES = AFPAI07.MES INNER JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA AND Movimento.Movto = AFPAI16.MOVTO WHERE( AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes) AND AFPAI07.NaoGerarEsocial = 0 AND ( Movimento.IDTipoCalculo IN (40, 20, 22) ) AND AFPAI07.TIPOPREV = 2 AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) order by AFPAI09.ID, movimento.id", parametros, , True).ToList()
                ' Every row of one worker gets the same matricula suffix, because
                ' @CodigoEstabelecimento is one parameter value for the whole run and is not a
                ' per-row column.
                renum66 = banco.Query(Of S1202InfoPerApurRenumPerApur)("SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.cpf AS cpf, Movimento.ID AS ideDmDev, afpai07.categoriaEsocial AS codCateg, AFPAI02.cgc AS nrInsc, CAST( AFPAI09.CHAPA AS nvarchar) + '-' + ISNULL(CAST(@CodigoEstabelecimento AS nvarchar), '') AS matricula FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CodFirma = AFPAI02.CodFirma AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES LEFT JOIN AFPAI06 ON AFPAI07.CODEMP = AFPAI06.CODEMP AND AFPAI07.codfirma = AFPAI06.codfirma AND AFPAI07.ANO = AFPAI06.ano AND AFPAI07.MES = AFPAI06.mes AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN LEFT JOIN Movimento ON Movimento.CODEMP = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.MES = AFPAI07.MES INNER JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA AND Movimento.Movto = AFPAI20.MOVTO WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.NaoGerarEsocial = 0 AND Movimento.IDTipoCalculo IN ( 30, 31 ) AND AFPAI07.TIPOPREV = 2 AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 ) order by AFPAI09.ID, movimento.id", parametros, , True).ToList()

                ' An entry is created under the establishment for every renum row that matches.
                ' Appending the three groups therefore means a statement present in more than one
                ' group yields one entry per group.
                renum.AddRange(renum64)
                renum.AddRange(renum65)
                renum.AddRange(renum66)

                'inserido
                Dim rub64 As List(Of S1202InfoPerApurItensRemun) = banco.Query(Of S1202InfoPerApurItensRemun)("SELECT AFPAI09.ID AS IDTrabalhador, afpai07.categoriaEsocial, AFPAI12.CHAPA, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI12.HVENDES AS qtdRubr, AFPAI12.HVENDES AS fatorRubr, AFPAI12.VALVENDES AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS, ItemESocial.NatRubr AS natRubr FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI12 ON AFPAI07.CODEMP = AFPAI12.CODEMP AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA AND AFPAI07.ANO = AFPAI12.ANO AND AFPAI07.MES = AFPAI12.MES AND AFPAI07.CHAPA = AFPAI12.CHAPA LEFT JOIN ItemESocial ON AFPAI12.CODEMP = ItemESocial.CodEmp AND AFPAI12.CODFIRMA = ItemESocial.CodFirma AND AFPAI12.ANO = ItemESocial.Ano AND AFPAI12.MES = ItemESocial.Mes AND AFPAI12.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI12.CODEMP AND Movimento.CodFirma = AFPAI12.CODFIRMA AND Movimento.ANO = AFPAI12.ANO AND Movimento.Mes = AFPAI12.MES AND Movimento.MOVTO = AFPAI12.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.TIPOPREV = 2 AND( Movimento.IDTipoCalculo IN ( 10, 11, 12, 40)) AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 ) AND AFPAI12.VALVENDES > 0 AND ItemESocial.Deletado IS NULL ORDER BY AFPAI09.ID, ItemESocial.CodRubr", parametros, , True).ToList()
                ' Item rows need VALVENDES above zero and an ItemESocial row not marked Deletado.
                ' qtdRubr and fatorRubr both take HVENDES.
                Dim rub65 As List(Of S1202InfoPerApurItensRemun) = banco.Query(Of S1202InfoPerApurItensRemun)("SELECT AFPAI09.ID AS IDTrabalhador, afpai07.categoriaEsocial, AFPAI16.CHAPA, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI16.HVENDES AS qtdRubr, AFPAI16.HVENDES AS fatorRubr, AFPAI16.VALVENDES AS vrRubr, 0  AS indApurIR, afpai07.CATEGORIA as categoria, ItemESocial.CodIncFGTS, ItemESocial.NatRubr AS natRubr FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.TIPOPREV = 2 AND (Movimento.IDTipoCalculo IN (20,22)) and  AFPAI16.VALVENDES > 0 AND ItemESocial.Deletado IS NULL ORDER BY AFPAI09.ID, ItemESocial.CodRubr", parametros, , True).ToList()
                ' The three direct item queries do not apply the same filters. This one tests
                ' NaoGerarEsocial but not TIPMOVTO, the AFPAI16 query tests neither, and the
                ' AFPAI12 query tests TIPMOVTO but not NaoGerarEsocial. None of them use DISTINCT,
                ' so a join that repeats a line yields the same item twice. The grouped path below
                ' then collapses the duplicates.
                Dim rub66 As List(Of S1202InfoPerApurItensRemun) = banco.Query(Of S1202InfoPerApurItensRemun)("SELECT AFPAI09.ID AS IDTrabalhador, afpai07.categoriaEsocial, AFPAI20.CHAPA, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI20.HVENDES AS qtdRubr, AFPAI20.HVENDES AS fatorRubr, AFPAI20.VALVENDES AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS, ItemESocial.NatRubr AS natRubr FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CodFirma AND AFPAI20.ANO = ItemESocial.Ano AND AFPAI20.MES = ItemESocial.Mes AND AFPAI20.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI20.CODEMP AND Movimento.CodFirma = AFPAI20.CODFIRMA AND Movimento.ANO = AFPAI20.ANO AND Movimento.Mes = AFPAI20.MES AND Movimento.MOVTO = AFPAI20.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.TIPOPREV = 2 AND(Movimento.IDTipoCalculo IN ( 30, 31)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI20.VALVENDES > 0 AND ItemESocial.Deletado IS NULL ORDER BY AFPAI09.ID, ItemESocial.CodRubr", parametros, , True).ToList()

                'inserido
                Dim rub64_650_1 As List(Of S1202InfoPerApurItensRemun) = banco.Query(Of S1202InfoPerApurItensRemun)("SELECT AFPAI09.ID AS IDTrabalhador, afpai07.categoriaEsocial, AFPAI09.CHAPA, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, NULL AS qtdRubr, NULL AS fatorRubr, BasesItemIR.Desconto65 AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS, ItemESocial.NatRubr AS natRubr FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN ItemESocial ON BasesItemIR.CODEMP = ItemESocial.CodEmp AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma AND BasesItemIR.ANO = ItemESocial.Ano AND BasesItemIR.MES = ItemESocial.Mes LEFT JOIN Movimento ON Movimento.CodEmp = BasesItemIR.CODEMP AND Movimento.CodFirma = BasesItemIR.CODFIRMA AND Movimento.ANO = BasesItemIR.ANO AND Movimento.Mes = BasesItemIR.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND BasesItemIR.IdMovimento = Movimento.ID WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.TIPOPREV = 2 AND( Movimento.IDTipoCalculo IN (10, 11, 12)) AND AFPAI07.NaoGerarEsocial = 0 AND BasesItemIR.Desconto65 > 0 AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) AND ItemESocial.Deletado IS NULL AND ItemESocial.CodVendes = 1015 ORDER BY AFPAI09.ID, ItemESocial.CodRubr", parametros, , True).ToList()
                ' BasesItemIR rows come from one query per column (Desconto65, MolestiaGrave,
                ' DescontoSimp) and per calculation type group, each tied to one fixed CodVendes.
                ' These rows have no quantity or factor, so qtdRubr and fatorRubr are NULL.
                Dim rub65_650_2 As List(Of S1202InfoPerApurItensRemun) = banco.Query(Of S1202InfoPerApurItensRemun)("SELECT AFPAI09.ID AS IDTrabalhador, afpai07.categoriaEsocial, AFPAI09.CHAPA, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, NULL AS qtdRubr, NULL AS fatorRubr, BasesItemIR.Desconto65 AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS, ItemESocial.NatRubr AS natRubr FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN ItemESocial ON BasesItemIR.CODEMP = ItemESocial.CodEmp AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma AND BasesItemIR.ANO = ItemESocial.Ano AND BasesItemIR.MES = ItemESocial.Mes LEFT JOIN Movimento ON Movimento.CodEmp = BasesItemIR.CODEMP AND Movimento.CodFirma = BasesItemIR.CODFIRMA AND Movimento.ANO = BasesItemIR.ANO AND Movimento.Mes = BasesItemIR.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND BasesItemIR.IdMovimento = Movimento.ID WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.TIPOPREV = 2 AND( Movimento.IDTipoCalculo IN (20, 21, 22)) AND AFPAI07.NaoGerarEsocial = 0 AND BasesItemIR.Desconto65 > 0 AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) AND ItemESocial.Deletado IS NULL AND ItemESocial.CodVendes = 1016 ORDER BY AFPAI09.ID, ItemESocial.CodRubr", parametros, , True).ToList()

                'inserido
                Dim rub64_651_1 As List(Of S1202InfoPerApurItensRemun) = banco.Query(Of S1202InfoPerApurItensRemun)("SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, afpai07.categoriaEsocial, AFPAI09.CHAPA, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, NULL AS qtdRubr, NULL AS fatorRubr, BasesItemIR.MolestiaGrave AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS, ItemESocial.NatRubr AS natRubr FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN ItemESocial ON BasesItemIR.CODEMP = ItemESocial.CodEmp AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma AND BasesItemIR.ANO = ItemESocial.Ano AND BasesItemIR.MES = ItemESocial.Mes LEFT JOIN Movimento ON Movimento.CodEmp = BasesItemIR.CODEMP AND Movimento.CodFirma = BasesItemIR.CODFIRMA AND Movimento.ANO = BasesItemIR.ANO AND Movimento.Mes = BasesItemIR.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND BasesItemIR.IdMovimento = Movimento.ID WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.TIPOPREV = 2 AND ( Movimento.IDTipoCalculo IN (10, 11, 12)) AND AFPAI07.NaoGerarEsocial = 0 AND BasesItemIR.MolestiaGrave > 0 AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) AND ItemESocial.Deletado IS NULL AND ItemESocial.CodVendes = 1017 ORDER BY AFPAI09.ID, ItemESocial.CodRubr", parametros, , True).ToList()
                ' The second query of each BasesItemIR pair covers calculation types 20, 21 and
                ' 22. Type 21 is not in any DM query, so its rows attach only when their
                ' Movimento.ID equals a statement id that DM already supplied.
                Dim rub65_651_2 As List(Of S1202InfoPerApurItensRemun) = banco.Query(Of S1202InfoPerApurItensRemun)("SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, afpai07.categoriaEsocial, AFPAI09.CHAPA, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, NULL AS qtdRubr, NULL AS fatorRubr, BasesItemIR.MolestiaGrave AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS, ItemESocial.NatRubr AS natRubr FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN ItemESocial ON BasesItemIR.CODEMP = ItemESocial.CodEmp AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma AND BasesItemIR.ANO = ItemESocial.Ano AND BasesItemIR.MES = ItemESocial.Mes LEFT JOIN Movimento ON Movimento.CodEmp = BasesItemIR.CODEMP AND Movimento.CodFirma = BasesItemIR.CODFIRMA AND Movimento.ANO = BasesItemIR.ANO AND Movimento.Mes = BasesItemIR.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND BasesItemIR.IdMovimento = Movimento.ID WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.TIPOPREV = 2 AND ( Movimento.IDTipoCalculo IN (20, 21, 22)) AND AFPAI07.NaoGerarEsocial = 0 AND BasesItemIR.MolestiaGrave > 0 AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) AND ItemESocial.Deletado IS NULL AND ItemESocial.CodVendes = 1018 ORDER BY AFPAI09.ID, ItemESocial.CodRubr", parametros, , True).ToList()

                'inserido
                Dim rub64_653_1 As List(Of S1202InfoPerApurItensRemun) = banco.Query(Of S1202InfoPerApurItensRemun)("SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, afpai07.categoriaEsocial, AFPAI09.CHAPA, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, NULL AS qtdRubr, NULL AS fatorRubr, BasesItemIR.DescontoSimp AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS, ItemESocial.NatRubr AS natRubr FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN ItemESocial ON BasesItemIR.CODEMP = ItemESocial.CodEmp AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma AND BasesItemIR.ANO = ItemESocial.Ano AND BasesItemIR.MES = ItemESocial.Mes LEFT JOIN Movimento ON Movimento.CodEmp = BasesItemIR.CODEMP AND Movimento.CodFirma = BasesItemIR.CODFIRMA AND Movimento.ANO = BasesItemIR.ANO AND Movimento.Mes = BasesItemIR.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND BasesItemIR.IdMovimento = Movimento.ID WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.TIPOPREV = 2 AND ( Movimento.IDTipoCalculo IN (10,11,12,40)) AND AFPAI07.NaoGerarEsocial = 0 AND BasesItemIR.DescontoSimp > 0 AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) AND ItemESocial.Deletado IS NULL AND ItemESocial.CodVendes = 1019 ORDER BY AFPAI09.ID, ItemESocial.CodRubr", parametros, , True).ToList()
                ' The DescontoSimp pair differs from the Desconto65 and MolestiaGrave pairs: its
                ' first query also takes type 40. Each of the six BasesItemIR queries fixes its
                ' own CodVendes, so a worker can get up to one such item per query and statement.
                Dim rub65_653_2 As List(Of S1202InfoPerApurItensRemun) = banco.Query(Of S1202InfoPerApurItensRemun)("SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, afpai07.categoriaEsocial, AFPAI09.CHAPA, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, NULL AS qtdRubr, NULL AS fatorRubr, BasesItemIR.DescontoSimp AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS, ItemESocial.NatRubr AS natRubr FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN ItemESocial ON BasesItemIR.CODEMP = ItemESocial.CodEmp AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma AND BasesItemIR.ANO = ItemESocial.Ano AND BasesItemIR.MES = ItemESocial.Mes LEFT JOIN Movimento ON Movimento.CodEmp = BasesItemIR.CODEMP AND Movimento.CodFirma = BasesItemIR.CODFIRMA AND Movimento.ANO = BasesItemIR.ANO AND Movimento.Mes = BasesItemIR.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND BasesItemIR.IdMovimento = Movimento.ID WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.TIPOPREV = 2 AND( Movimento.IDTipoCalculo IN (20, 21, 22)) AND AFPAI07.NaoGerarEsocial = 0 AND BasesItemIR.DescontoSimp > 0 AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) AND ItemESocial.Deletado IS NULL AND ItemESocial.CodVendes = 1020 ORDER BY AFPAI09.ID, ItemESocial.CodRubr", parametros, , True).ToList()

                ' Order is AFPAI12, AFPAI16 and AFPAI20 items, then the BasesItemIR ones. Each
                ' lstItens keeps items in this order.
                Dim rub64_By_65_By_66 As List(Of S1202InfoPerApurItensRemun)
                ' This list is the single pool that every item lookup below scans, both the
                ' per-row match and the grouping counts.
                rub64_By_65_By_66 = New List(Of S1202InfoPerApurItensRemun)
                rub64_By_65_By_66.AddRange(rub64)
                rub64_By_65_By_66.AddRange(rub65)
                rub64_By_65_By_66.AddRange(rub66)
                ' The BasesItemIR rows select AFPAI09.CHAPA rather than a source table's CHAPA.
                ' They match a renum entry like every other item: by worker ID, statement id and
                ' category.
                rub64_By_65_By_66.AddRange(rub64_650_1)
                rub64_By_65_By_66.AddRange(rub65_650_2)
                rub64_By_65_By_66.AddRange(rub64_651_1)
                rub64_By_65_By_66.AddRange(rub65_651_2)
                rub64_By_65_By_66.AddRange(rub64_653_1)
                rub64_By_65_By_66.AddRange(rub65_653_2)

                ' Each worker rescans DM, IdEstab, renum and the item list, so run time grows with
                ' the product of their sizes.
                For Each item In lista

                    ' A new mapping is built for every driver row, but it reaches outLista only if
                    ' the statement loop keeps at least one statement.
                    Dim novo As New S1202Mapping

                    ' VB string = treats Nothing and "" as equal. A driver row whose AFPAI09 join
                    ' found nothing therefore matches every DM row whose CPF is also NULL or
                    ' empty.
                    novo.cpf = item.cpf
                    ' BuscaNomeFolha runs for every CPF, including workers later dropped for
                    ' having no statement.
                    novo.nome = BuscaNomeFolha(item.cpf)
                    ' indApuracao is 1 for every worker.
                    novo.indApuracao = 1
                    ' perApur is computed once before the loop and shared by every worker. For Ano
                    ' 2023 and Mes "7" it reads "2023-07".
                    novo.perApur = perApur

                    ' Diag has two roles. It holds the statements kept for this worker, and
                    ' recuperaza checks it so the same statement id is not added twice.
                    Dim Diag = New List(Of S1202DmDev)

                    ' DM holds rows for every worker, so each pass of the outer loop walks all of
                    ' it and skips rows whose CPF differs.
                    For Each d In DM

                        ' This count is taken for every DM row, before the CPF test.
                        Dim recuperaza = (From c In Diag Where c.cpf = d.cpf And c.ideDmDev = d.ideDmDev Select c).Count

                        ' A new establishment list is created for each DM row. It fills only when
                        ' that row passes the CPF and first-occurrence test, and it becomes the
                        ' statement's listaInfoPerApur.
                        Dim listaIdEstab = New List(Of S1202InfoPerApurIdeEstab)

                        ' Only the first DM row of each statement of a CPF is used, because
                        ' recuperaza counts what Diag already holds for that CPF and statement.
                        If item.cpf = d.cpf And recuperaza = 0 Then
                            ' The category stored on the statement is the one from the first DM
                            ' row for that CPF and statement id. A later row with the same id but
                            ' another category is skipped. Its establishments and items are never
                            ' reached, because the later matches require the category to be equal.
                            Dim instance = New S1202DmDev()

                            instance.cpf = item.cpf
                            instance.ideDmDev = d.ideDmDev
                            instance.codCateg = d.codCateg
                            ' dtPgto comes from BuscaMovimento with the statement id, one call per
                            ' kept statement.
                            instance.dtPgto = BuscaMovimento(d.ideDmDev)

                            ' Info is created once per kept statement, before the establishment
                            ' loop. Since at most one establishment is kept, all renum entries end
                            ' up under that single establishment.
                            Dim Info As New List(Of S1202InfoPerApurRenumPerApur)

                            ' For example, if the worker with CPF X has statement 500 in category
                            ' 101 and IdEstab holds two rows (X, 500, 101) with different CGC
                            ' values, only the first in list order is used.
                            For Each t In IdEstab

                                ' Everything in listaIdEstab already has this worker's CPF and
                                ' statement id, so after the first match this is 1. At most one
                                ' establishment is kept per statement.
                                Dim recuperaza2 = (From c In listaIdEstab Where c.cpf = t.cpf And c.ideDmDev = d.ideDmDev Select c).Count

                                ' All four conditions must hold. A row for the right CPF and
                                ' statement but another category is ignored, even when no other
                                ' row matches, and the statement is then kept with an empty
                                ' establishment list.
                                If t.cpf = item.cpf And d.ideDmDev = t.ideDmDev And d.codCateg = t.CategoriaEsocial And recuperaza2 = 0 Then

                                    Dim instance1 = New S1202InfoPerApurIdeEstab()

                                    instance1.cpf = item.cpf
                                    instance1.ideDmDev = d.ideDmDev
                                    ' tpInsc is 1 only when the CGC has 14 characters; for any
                                    ' other length the query gives NULL.
                                    instance1.tpInsc = t.tpInsc
                                    ' nrInsc is the raw CGC value from AFPAI02, copied without any
                                    ' formatting or length check. tpInsc alone records whether its
                                    ' length was 14.
                                    instance1.nrInsc = t.nrInsc
                                    instance1.CategoriaEsocial = t.CategoriaEsocial

                                    ' Informações de pagamento
                                    For Each r In renum
                                        ' Every matching renum row becomes its own entry under
                                        ' this establishment.
                                        If r.cpf = item.cpf And r.ideDmDev = d.ideDmDev And r.codCateg = t.CategoriaEsocial Then
                                            ' A renum entry is created only after a statement and
                                            ' an establishment have matched. Its fields come from
                                            ' the renum row, not from the establishment.
                                            Dim info2 = New S1202InfoPerApurRenumPerApur

                                            ' The worker ID copied here is the key used to find
                                            ' items, so a renum row with a NULL AFPAI09.ID matches
                                            ' only items whose worker ID is also NULL.
                                            info2.IDTrabalhador = r.IDTrabalhador
                                            info2.ideDmDev = r.ideDmDev
                                            ' matricula is passed on exactly as the renum query
                                            ' built it.
                                            info2.matricula = r.matricula
                                            info2.codCateg = r.codCateg

                                            ' lstItens belongs to this renum entry only. The
                                            ' duplicate checks in the grouped path see only items
                                            ' already added for this entry.
                                            Dim lstItens As New List(Of S1202InfoPerApurItensRemun)

                                            ' Every item row for this worker, statement and
                                            ' category is visited. A code that repeats is
                                            ' therefore visited once per row, and the grouping
                                            ' count below decides how each visit is handled.
                                            For Each rubrica In rub64_By_65_By_66
                                                ' Items are matched by worker ID rather than CPF,
                                                ' together with statement id and category.
                                                If rubrica.IDTrabalhador = r.IDTrabalhador And rubrica.ideDmDev = r.ideDmDev And rubrica.categoriaEsocial = r.codCateg Then
                                                    ' This count covers the current worker's rows for the
                                                    ' statement id, category and item code. Exactly
                                                    ' one row takes the direct path below; more than one
                                                    ' takes the grouped path.
                                                    Dim recuperaRubricas = (From c In rub64_By_65_By_66 Where c.ideDmDev = r.ideDmDev And c.IDTrabalhador = r.IDTrabalhador And c.categoriaEsocial = r.codCateg And c.codRubr = rubrica.codRubr).Count

                                                    ' For example, suppose worker 7 has statement 500 in
                                                    ' category 101, with code A on one row and code B on
                                                    ' two rows. Code A takes the direct path once. Code
                                                    ' B is visited twice and goes to the grouped path on
                                                    ' both visits.
                                                    If recuperaRubricas = 1 Then

                                                        ' Categories 20, 12, 19 and 2 emit the item only
                                                        ' when CodIncFGTS is "00"; otherwise the row is
                                                        ' dropped.
                                                        Dim EhRubrica = (rubrica.categoria = 20 Or rubrica.categoria = 12 Or rubrica.categoria = 19 Or rubrica.categoria = 2)

                                                        ' In the direct path the category test uses the
                                                        ' row's own AFPAI07.CATEGORIA, not categoriaEsocial.
                                                        If EhRubrica Then

                                                            ' The test is an exact string comparison with "00",
                                                            ' so a value such as "0" or NULL drops the item.
                                                            If rubrica.CodIncFGTS = "00" Then
                                                                ' Only these fields reach the output item.
                                                                ' categoria, categoriaEsocial, CHAPA, CodIncFGTS and
                                                                ' natRubr stay on the source row.
                                                                Dim outR = New S1202InfoPerApurItensRemun
                                                                outR.IDTrabalhador = rubrica.IDTrabalhador
                                                                outR.ideDmDev = rubrica.ideDmDev
                                                                outR.codRubr = rubrica.codRubr
                                                                outR.ideTabRubr = rubrica.ideTabRubr
                                                                ' qtdRubr, fatorRubr and vrRubr all pass through
                                                                ' FormatDecimalPlaces(2). For the BasesItemIR rows,
                                                                ' qtdRubr and fatorRubr come from the query as NULL.
                                                                outR.qtdRubr = rubrica.qtdRubr.FormatDecimalPlaces(2)
                                                                outR.fatorRubr = rubrica.fatorRubr.FormatDecimalPlaces(2)
                                                                outR.vrRubr = rubrica.vrRubr.FormatDecimalPlaces(2)
                                                                ' All nine item queries select 0 for indApurIR, so
                                                                ' every output item carries 0 here.
                                                                outR.indApurIR = rubrica.indApurIR

                                                                ' Nature "9253" items carry a descFolha block with
                                                                ' tpDesc 1 and empty instFinanc, nrDoc and
                                                                ' observacao.
                                                                If rubrica.natRubr = "9253" Then
                                                                    outR.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                    outR.descFolha.tpDesc = 1
                                                                    outR.descFolha.instFinanc = ""
                                                                    outR.descFolha.nrDoc = ""
                                                                    outR.descFolha.observacao = ""
                                                                End If

                                                                ' No duplicate check is needed here. A count of 1
                                                                ' means this code occurs once for the worker,
                                                                ' statement and category, so it cannot already be in
                                                                ' lstItens.
                                                                lstItens.Add(outR)
                                                            End If
                                                        Else
                                                            ' Items of any other category are emitted without
                                                            ' the CodIncFGTS check.
                                                            Dim eRubrica_AgrupaR = (rubrica.categoria <> 20 Or rubrica.categoria <> 12 Or rubrica.categoria <> 19 Or rubrica.categoria <> 2)
                                                            ' eRubrica_AgrupaR is True for any categoria,
                                                            ' because no value can equal all four codes at once.
                                                            ' Every item that reaches this Else is added.
                                                            If eRubrica_AgrupaR Then
                                                                ' This copy uses the same fields and formatting as
                                                                ' the CodIncFGTS "00" branch above, so a change to
                                                                ' one branch should be made in both.
                                                                Dim outR = New S1202InfoPerApurItensRemun
                                                                outR.IDTrabalhador = rubrica.IDTrabalhador
                                                                outR.ideDmDev = rubrica.ideDmDev
                                                                outR.codRubr = rubrica.codRubr
                                                                outR.ideTabRubr = rubrica.ideTabRubr
                                                                outR.qtdRubr = rubrica.qtdRubr.FormatDecimalPlaces(2)
                                                                outR.fatorRubr = rubrica.fatorRubr.FormatDecimalPlaces(2)
                                                                outR.vrRubr = rubrica.vrRubr.FormatDecimalPlaces(2)
                                                                outR.indApurIR = rubrica.indApurIR

                                                                ' The nature test here reads the current row's
                                                                ' natRubr, as in the branch above.
                                                                If rubrica.natRubr = "9253" Then
                                                                    outR.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                    outR.descFolha.tpDesc = 1
                                                                    outR.descFolha.instFinanc = ""
                                                                    outR.descFolha.nrDoc = ""
                                                                    outR.descFolha.observacao = ""
                                                                End If

                                                                ' As in the direct branch, at most one item is added
                                                                ' per visit. The count of 1 keeps the code unique
                                                                ' within this entry.
                                                                lstItens.Add(outR)
                                                            End If
                                                        End If
                                                    ElseIf recuperaRubricas > 1 Then

                                                        ' Distinct.SingleOrDefault throws when the worker's rows with
                                                        ' this statement id carry more than one category.
                                                        ' That exception is outside the inner Try, so it
                                                        ' reaches the outer Catch and the whole run returns
                                                        ' an empty list.
                                                        Dim valorCategoria As Integer = (From c In rub64_By_65_By_66 Where c.ideDmDev = rubrica.ideDmDev And c.IDTrabalhador = rubrica.IDTrabalhador And c.categoriaEsocial = rubrica.categoriaEsocial Select c.categoria).Distinct.SingleOrDefault()

                                                        ' This path tests only the category. Unlike the
                                                        ' direct path, it never checks CodIncFGTS, so a
                                                        ' repeated code in categories 20, 12, 19 or 2 is
                                                        ' emitted whatever its CodIncFGTS value.
                                                        If valorCategoria = 20 Or valorCategoria = 12 Or valorCategoria = 19 Or valorCategoria = 2 Then

                                                            ' The worker's row for this item code is taken
                                                            ' here; when it repeats, the first one is used.
                                                            Dim outR = (From c In rub64_By_65_By_66 Where c.ideDmDev = r.ideDmDev And c.IDTrabalhador = rubrica.IDTrabalhador And c.codRubr = rubrica.codRubr And c.categoria = valorCategoria Select c).FirstOrDefault

                                                            ' Every item carries indApurIR 0, so this counts
                                                            ' items already added for this statement and code.
                                                            ' For example, code B with vrRubr 100 on one row and
                                                            ' 40 on another gives one item of 100 from the first
                                                            ' row. The second visit finds a count of 1 and adds
                                                            ' nothing, so the values are not summed.
                                                            Dim recuperaEmInfoPerApurItensRemun = (From c In lstItens Where c.ideDmDev = r.ideDmDev And c.codRubr = rubrica.codRubr And c.indApurIR = 0).Count
                                                            If recuperaEmInfoPerApurItensRemun = 0 Then
                                                                ' This output item is built from outR, the first row
                                                                ' for the code, not from the row being visited.
                                                                ' Every visit to the code therefore yields the same
                                                                ' values.
                                                                Dim outItem2 = New S1202InfoPerApurItensRemun
                                                                outItem2.IDTrabalhador = outR.IDTrabalhador
                                                                outItem2.ideDmDev = outR.ideDmDev
                                                                outItem2.codRubr = outR.codRubr
                                                                outItem2.ideTabRubr = outR.ideTabRubr
                                                                outItem2.qtdRubr = outR.qtdRubr.FormatDecimalPlaces(2)
                                                                outItem2.fatorRubr = outR.fatorRubr.FormatDecimalPlaces(2)
                                                                outItem2.vrRubr = outR.vrRubr.FormatDecimalPlaces(2)
                                                                outItem2.indApurIR = outR.indApurIR

                                                                ' The nature test here reads the first row's
                                                                ' natRubr. The branch below reads the visited row's
                                                                ' natRubr instead.
                                                                If outR.natRubr = "9253" Then
                                                                    outItem2.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                    outItem2.descFolha.tpDesc = 1
                                                                    outItem2.descFolha.instFinanc = ""
                                                                    outItem2.descFolha.nrDoc = ""
                                                                    outItem2.descFolha.observacao = ""
                                                                End If
                                                                ' After this add, later visits to the same code
                                                                ' under this renum entry find it in lstItens and are
                                                                ' skipped.
                                                                lstItens.Add(outItem2)
                                                            End If
                                                        Else
                                                            ' Any exception raised in this branch is caught
                                                            ' here. Only this row is left out, and the loop goes
                                                            ' on.
                                                            Try
                                                                ' Rubrica pulada
                                                                Dim outR As S1202InfoPerApurItensRemun = (From c In rub64_By_65_By_66 Where c.ideDmDev = r.ideDmDev And c.categoria = valorCategoria And c.IDTrabalhador = rubrica.IDTrabalhador And c.codRubr = rubrica.codRubr Select c).FirstOrDefault
                                                                ' The same duplicate rule as in the branch above
                                                                ' applies: one item per statement and code within
                                                                ' this renum entry.
                                                                Dim recuperaEmInfoPerApurItensRemun = (From c In lstItens Where c.ideDmDev = r.ideDmDev And c.codRubr = rubrica.codRubr And c.indApurIR = 0).Count
                                                                If recuperaEmInfoPerApurItensRemun = 0 Then
                                                                    ' Apart from the nature test, this copy matches the
                                                                    ' one in the category 20, 12, 19 and 2 branch.
                                                                    Dim outItem1 = New S1202InfoPerApurItensRemun
                                                                    outItem1.IDTrabalhador = outR.IDTrabalhador
                                                                    outItem1.ideDmDev = outR.ideDmDev
                                                                    outItem1.codRubr = outR.codRubr
                                                                    outItem1.ideTabRubr = outR.ideTabRubr
                                                                    outItem1.qtdRubr = outR.qtdRubr.FormatDecimalPlaces(2)
                                                                    outItem1.fatorRubr = outR.fatorRubr.FormatDecimalPlaces(2)
                                                                    outItem1.vrRubr = outR.vrRubr.FormatDecimalPlaces(2)
                                                                    outItem1.indApurIR = outR.indApurIR

                                                                    ' The test uses the row being visited, while the
                                                                    ' values above come from outR. Both rows share the
                                                                    ' statement, worker and code, but their natRubr can
                                                                    ' differ.
                                                                    If rubrica.natRubr = "9253" Then
                                                                        outItem1.descFolha = New S1202InfoPerApurItensRemunDescFolha
                                                                        outItem1.descFolha.tpDesc = 1
                                                                        outItem1.descFolha.instFinanc = ""
                                                                        outItem1.descFolha.nrDoc = ""
                                                                        outItem1.descFolha.observacao = ""
                                                                    End If

                                                                    ' Once this item is added, any further repeats of
                                                                    ' the code for this renum entry are skipped by the
                                                                    ' count above.
                                                                    lstItens.Add(outItem1)
                                                                End If
                                                            Catch ex As Exception

                                                            End Try

                                                        End If
                                                    End If

                                                End If
                                            Next
                                            ' A renum entry with no items is left out, so Info
                                            ' holds only entries that have something to report.
                                            If lstItens.Count > 0 Then
                                                ' Items stay in pool order: the AFPAI12, AFPAI16 and
                                                ' AFPAI20 rows first, then the BasesItemIR rows.
                                                info2.listaInfoPerApurItensRemun = lstItens
                                                Info.Add(info2)
                                            End If
                                        End If

                                    Next

                                    ' The establishment is assigned Info even when Info is empty,
                                    ' so an establishment can be reported with no renum entries.
                                    instance1.listaInfoPerApurRemunPerApur = Info

                                    ' listaIdEstab gains one entry here. Its count is what makes
                                    ' recuperaza2 block later rows for the same statement.
                                    listaIdEstab.Add(instance1)

                                End If

                            Next

                            ' A statement is kept even when no establishment matched, in which
                            ' case its list is empty.
                            instance.listaInfoPerApur = listaIdEstab
                            ' Adding the statement to Diag makes later DM rows with the same CPF
                            ' and statement id fail the recuperaza test.
                            Diag.Add(instance)

                        End If

                    Next

                    ' Statements stay in DM order: salary ones first, then holiday, then
                    ' termination.
                    novo.listaDmDev = Diag

                    ' Evento zerado
                    If novo.listaDmDev.Count >= 1 Then
                        ' A worker with one statement is kept even if that statement has no
                        ' establishment or items. Only a worker with no statement at all is
                        ' dropped.
                        outLista.Add(novo)
                    End If

                Next

                ' The built list is returned before the Using block ends, and the connection is
                ' closed on the way out.
                Return outLista

            End Using

        Catch ex As Exception

            ' Any failure in the queries or the grouping shows the full exception text and returns
            ' an empty list. To the caller, an error then looks the same as a month with nothing
            ' to report. MsgBox blocks until the user closes it.
            MsgBox(ex.ToString)
            ' A new empty list is returned rather than Nothing, so a caller can loop over the
            ' result without a null test.
            Return New List(Of S1202Mapping)

        End Try

    End Function

End Class
