Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Web.Security.AntiXss
Imports Dapper
Partial Public Class S1200Business

#Region "GET DATA"

    ''' <summary>
    ''' Builds, for the period held in Ano and Mes, one S1200Mapping per worker CPF, each carrying a
    ''' tree of demonstrations, establishment rows, remuneration rows and rubric items. All Dapper
    ''' queries run first, one after another on a single connection, and each returns a flat list.
    ''' Related lists are then merged in a fixed group order: the groups labelled DEV, FERIAS,
    ''' RESCISOES, FGTS and IRRF. One loop over the distinct CPFs links these lists by cpf,
    ''' ideDmDev, category and worker ID, and creates a parent only when it ends up with at least
    ''' one child. Workers without a surviving demonstration are left out, and any exception
    ''' produces an empty list.
    ''' </summary>
    Public Function BuscaCalculoMensal() As List(Of S1200Mapping)

        ' The Try covers connection creation, every query and the whole assembly loop. A failure
        ' anywhere discards everything built so far and ends in the Catch at the bottom. That
        ' includes a throw from SingleOrDefault while the tree is being assembled.
        Try
            ' Holds one S1200Mapping per CPF that finishes with at least one demonstration. Only
            ' the final loop adds to it, and it is returned unchanged once the Using block has
            ' closed the connection.
            Dim listaCalculoMensal As New List(Of S1200Mapping)

            ' One connection serves every query in sequence. Each Query call is materialised with
            ' ToList before the next SQL string is built, so no reader is still open when the next
            ' command runs. The Using block disposes the connection before the method returns,
            ' whether it leaves through the normal Return or through the Catch.
            Using conn = New Connection().banco

                ' perApur is Ano, a hyphen, and Mes left-padded with "0" to two characters. Mes
                ' "5" becomes "05"; Mes "11" stays "11". Mes is put into every SQL string
                ' unpadded, so the padding only affects the value copied into each S1200Mapping.
                Dim perApur = Ano & "-" & Mes.PadLeft(2, "0")
                ' Called once, before any SQL is built. Nothing it might return is kept by this
                ' method.
                GetTipoMovimento()
                ' Starts empty and is replaced by a copy of the merged CPF list once both CPF
                ' queries have run. That copy drives the assembly loop at the end.
                Dim listaDistinctCpfIrrfSalario As New List(Of S1200Mapping)
                'IRRF SALARIO

                Dim strSql = "SELECT DISTINCT afpai09.CPF AS cpf " &
                         "FROM AFPAI07 " &
                         "LEFT JOIN AFPAI09 " &
                            "ON AFPAI07.CODEMP = AFPAI09.CODEMP " &
                            "AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA " &
                            "AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                         "INNER JOIN ItemESocial " &
                            "ON AFPAI07.CODEMP = ItemESocial.CodEmp " &
                            "AND AFPAI07.CODFIRMA = ItemESocial.CodFirma " &
                            "AND AFPAI07.ANO = ItemESocial.ANO " &
                            "AND AFPAI07.Mes = ItemESocial.Mes " &
                         "LEFT JOIN Movimento " &
                            "ON Movimento.CodEmp = AFPAI07.CODEMP " &
                            "AND Movimento.CodFirma = AFPAI07.CODFIRMA " &
                            "AND Movimento.Ano = AFPAI07.ANO " &
                            "AND Movimento.Mes = AFPAI07.MES " &
                         "LEFT JOIN AFPAI12 " &
                            "ON AFPAI07.CODEMP = AFPAI12.CODEMP " &
                            "AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA " &
                            "AND AFPAI07.ANO = AFPAI12.ANO " &
                            "AND AFPAI07.MES = AFPAI12.MES " &
                            "AND AFPAI07.CHAPA = AFPAI12.CHAPA " &
                         "LEFT JOIN AFPAI16 " &
                            "ON AFPAI07.CODEMP = AFPAI16.CODEMP " &
                            "AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA " &
                            "AND AFPAI07.ANO = AFPAI16.ANO " &
                            "AND AFPAI07.MES = AFPAI16.MES " &
                            "AND AFPAI07.CHAPA = AFPAI16.CHAPA " &
                         "LEFT JOIN AFPAI20 " &
                            "ON AFPAI07.CODEMP = AFPAI20.CODEMP " &
                            "AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA " &
                            "AND AFPAI07.ANO = AFPAI20.ANO " &
                            "AND AFPAI07.MES = AFPAI20.MES " &
                            "AND AFPAI07.CHAPA = AFPAI20.CHAPA " &
                         "WHERE AFPAI07.ANO = " & Ano & "   " &
                            "AND AFPAI07.MES = " & Mes & " " &
                            "AND AFPAI07.TIPOPREV = 1 " &
                            "AND (   " &
                            "       Movimento.IDTipoCalculo " &
                                    "IN  " &
                                     "( 10, 11, 12, 20, 22, 30, 31, 40) " &
                            ") " &
                          "AND AFPAI07.NaoGerarEsocial = 0 " &
                          "AND AFPAI07.TIPMOVTO in ( 1, 2, 8, 13, 20, 22 ) " &
                           "AND AFPAI07.CategoriaEsocial IS NOT NULL " &
                           "order by afpai09.cpf "

                ' Distinct CPFs from the IRRF SALARIO query, ordered by cpf. Its IDTipoCalculo set
                ' is the union of the sets used further down for salary (10, 11, 12, 40), vacation
                ' (20, 22) and termination (30, 31). The WHERE clause tests
                ' Movimento.IDTipoCalculo, so rows whose LEFT JOIN to Movimento matched nothing
                ' are filtered out. The joins to AFPAI12, AFPAI16 and AFPAI20 add no condition,
                ' and DISTINCT removes the repeated rows they create.
                Dim lista As List(Of S1200Mapping) = conn.Query(Of S1200Mapping)(
                                strSql).ToList

                'FGTS
                strSql = "SELECT DISTINCT AFPAI09.CPF AS cpf
                         FROM AFPAI07
                         LEFT JOIN AFPAI09 
                           ON AFPAI09.CODEMP = AFPAI07.CODEMP
                           AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA
                           AND AFPAI09.CHAPA = AFPAI07.CHAPA
                         LEFT JOIN AFPAI06
                        on    AFPAI07.CODEMP = AFPAI06.CODEMP
                        and    AFPAI07.CODFIRMA = AFPAI06.CODFIRMA
                        and    AFPAI07.ANO = AFPAI06.ANO
                        and    AFPAI07.MES = AFPAI06.MES
                        and     AFPAI07.CGFUNCAO = AFPAI06.CODFUN
                      INNER JOIN VALORES 
                          ON AFPAI07.CODEMP = VALORES.CODEMP
                         AND AFPAI07.CODFIRMA = VALORES.CODFIRMA
                         AND AFPAI07.ANO = VALORES.ANO
                         AND AFPAI07.MES = VALORES.MES
                         AND AFPAI07.CHAPA = VALORES.CHAPA
                       LEFT JOIN Movimento
                         ON VALORES.CODEMP = Movimento.CodEmp
                         AND VALORES.CODFIRMA = Movimento.CODFIRMA
                         AND VALORES.ANO = Movimento.ANO
                         AND VALORES.MES = Movimento.Mes
                         AND VALORES.MOVTO = Movimento.MOVTO
                         and Movimento.IDTipoCalculo not in (21)
                       WHERE AFPAI07.ANO = " & Ano & "
                         AND AFPAI07.MES =  " & Mes & "
                         AND VALORES.TIPOPREV = 2
                         AND VALORES.BASEFGTS > 0
                         AND AFPAI07.NaoGerarEsocial = 0
                         and AFPAI06.Regime = 1 " &
                        "AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22) " &
                         "AND AFPAI07.CategoriaEsocial " &
                              "IN (301,302,303,304,306,307,309,310,312,401,410) "

                ' Distinct CPFs that meet the FGTS criteria: a VALORES row with TIPOPREV 2 and
                ' BASEFGTS above zero, an AFPAI06 row with Regime 1, and a CategoriaEsocial in the
                ' listed set. The exclusion of IDTipoCalculo 21 sits in a LEFT JOIN ON clause, so
                ' it only blanks the Movimento columns and removes no CPF. There is no ORDER BY,
                ' so these rows arrive in whatever order the server returns them.
                Dim listaFGTS As List(Of S1200Mapping) = conn.Query(Of S1200Mapping)(
                                 strSql).ToList

                ' Concatenates the two CPF lists and keeps one entry per cpf. GroupBy keeps keys
                ' in first-seen order, and First takes the earliest object of each group. So CPFs
                ' from lista come first in cpf order, followed by CPFs that appear only in
                ' listaFGTS. For example, {A, B} and {B, C} give {A, B, C}. A null cpf from either
                ' list forms one group of its own.
                Dim listaDistinctCpfRemun = lista.Concat(listaFGTS).GroupBy(Function(x) x.cpf).Select(Function(g) g.First).ToList

                ' ToList creates a new list, so later changes to either list do not affect the
                ' other. This copy is the exact set of workers the assembly loop visits, in the
                ' order computed above.
                listaDistinctCpfIrrfSalario = listaDistinctCpfRemun.ToList

                ' For workers paid by other employers, tpInsc is 1 when tbinssemp.CNPJ has 14
                ' characters, 2 when it has 11, and NULL otherwise; an 11-character value gives 2.
                ' Only tbinssemp rows with TipoTrabalhador 1 are taken, for AFPAI07 rows whose
                ' ATIVID is not 1. Results are ordered by AFPAI09.ID.
                strSql = "SELECT AFPAI09.cpf, " &
                            "CASE  " &
                                "WHEN LEN( tbinssemp.CNPJ ) = 14  " &
                            "THEN 1  " &
                                "WHEN LEN( tbinssemp.CNPJ  ) = 11  " &
                            "THEN 2  " &
                                "ELSE NULL " &
                                "END AS tpInsc, " &
                            "tbinssemp.CNPJ AS nrInsc, " &
                            "tbinssemp.CATEGORIA AS codCateg, " &
                            "tbinssemp.baseinss AS vlrRemunOE " &
                               "FROM AFPAI07  " &
                               "LEFT JOIN AFPAI09  " &
                                    "ON AFPAI07.CODEMP = AFPAI09.CODEMP  " &
                                    "AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA  " &
                                    "AND AFPAI07.CHAPA = AFPAI09.CHAPA  " &
                              "INNER JOIN tbinssemp " &
                                "ON AFPAI07.CODEMP = tbinssemp.codemp " &
                                "AND AFPAI07.CODFIRMA = tbinssemp.codfirma " &
                                "AND AFPAI07.ANO = tbinssemp.ANO " &
                                "AND AFPAI07.MES = tbinssemp.MES " &
                                "AND AFPAI07.CHAPA = tbinssemp.chapa " &
                               "WHERE( AFPAI07.ANO = " & Ano & "  " &
                                  "AND AFPAI07.MES = " & Mes & "  " &
                                  "AND afpai07.ATIVID <> 1 " &
                                 ") " &
                                 "and tbinssemp.TipoTrabalhador = 1 " &
                         "ORDER BY AFPAI09.ID"

                ' There is no DISTINCT, so each joined tbinssemp row becomes one
                ' S1200RemunOutrEmpr. A worker with several rows gets several entries. They are
                ' later matched to workers by cpf alone.
                Dim listaRemunOutrEmpr As List(Of S1200RemunOutrEmpr) = conn.Query(Of S1200RemunOutrEmpr)(
                                strSql).ToList

                'DEV
                strSql = "SELECT DISTINCT AFPAI09.CPF AS CPF, Movimento.ID AS ideDmDev, AFPAI07.CategoriaEsocial AS codCateg
            FROM AFPAI07
            LEFT JOIN AFPAI09
              ON AFPAI07.CODEMP = AFPAI09.CODEMP
             AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA
             AND AFPAI07.CHAPA = AFPAI09.CHAPA
            LEFT JOIN AFPAI12
              ON AFPAI07.CODEMP = AFPAI12.CODEMP
             AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA
             AND AFPAI07.ANO = AFPAI12.ANO
             AND AFPAI07.MES = AFPAI12.MES
             AND AFPAI07.CHAPA = AFPAI12.CHAPA
            LEFT JOIN ItemESocial
              ON AFPAI12.CODEMP = ItemESocial.CodEmp
             AND AFPAI12.CODFIRMA = ItemESocial.CodFirma
             AND AFPAI12.ANO = ItemESocial.Ano
             AND AFPAI12.MES = ItemESocial.Mes
             AND AFPAI12.CODVENDES = ItemESocial.CodVendes
            LEFT JOIN Movimento
              ON Movimento.CodEmp = AFPAI12.CODEMP
             AND Movimento.CodFirma = AFPAI12.CODFIRMA
             AND Movimento.ANO = AFPAI12.ANO
             AND Movimento.Mes = AFPAI12.MES
             AND Movimento.MOVTO = AFPAI12.MOVTO
             AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo
           WHERE AFPAI07.ANO = " & Ano & "
             AND AFPAI07.MES =  " & Mes & " 
             AND AFPAI07.TIPOPREV = 1
             AND AFPAI07.NaoGerarEsocial = 0
             AND ( Movimento.IDTipoCalculo IN ( 10, 11, 12, 40 ))
             AND AFPAI07.CategoriaEsocial is not null"

                ' Demonstration keys for IDTipoCalculo 10, 11, 12 and 40, as distinct (CPF,
                ' Movimento.ID, CategoriaEsocial) rows. Movimento is reached through AFPAI12.MOVTO
                ' and must share IDTipoCalculo with the ItemESocial row joined by CODVENDES. So a
                ' movement appears only when one of the worker's AFPAI12 entries has an
                ' ItemESocial row of the same calculation type. TIPMOVTO is not filtered here,
                ' unlike the establishment and remuneration queries that must later match these
                ' keys.
                Dim listaSalario As List(Of S1200Dmdev) = conn.Query(Of S1200Dmdev)(
                                strSql).ToList

                'FERIAS  
                strSql = "SELECT DISTINCT AFPAI09.CPF AS CPF, Movimento.ID AS ideDmDev, AFPAI07.CategoriaEsocial AS codCateg
                          FROM AFPAI07
                          LEFT JOIN AFPAI09
                            ON AFPAI07.CODEMP = AFPAI09.CODEMP
                           AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA
                           AND AFPAI07.CHAPA = AFPAI09.CHAPA
                          LEFT JOIN AFPAI16
                            ON AFPAI07.CODEMP = AFPAI16.CODEMP
                           AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA
                           AND AFPAI07.ANO = AFPAI16.ANO
                           AND AFPAI07.MES = AFPAI16.MES
                           AND AFPAI07.CHAPA = AFPAI16.CHAPA
                          LEFT JOIN ItemESocial
                            ON AFPAI16.CODEMP = ItemESocial.CodEmp
                           AND AFPAI16.CODFIRMA = ItemESocial.CodFirma
                           AND AFPAI16.ANO = ItemESocial.Ano
                           AND AFPAI16.MES = ItemESocial.Mes
                           AND AFPAI16.CODVENDES = ItemESocial.CodVendes
                          LEFT JOIN Movimento 
                            ON Movimento.CodEmp = AFPAI16.CODEMP
                           AND Movimento.CodFirma = AFPAI16.CODFIRMA
                           AND Movimento.ANO = AFPAI16.ANO
                           AND Movimento.Mes = AFPAI16.MES
                           AND Movimento.MOVTO = AFPAI16.MOVTO
                           AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo
                         WHERE AFPAI07.ANO =  " & Ano & "
                           AND AFPAI07.MES = " & Mes & "
                           AND AFPAI07.TIPOPREV = 1
                           AND AFPAI07.NaoGerarEsocial = 0
                            AND ( Movimento.IDTipoCalculo IN (20,22))
                           AND  AFPAI07.CategoriaEsocial is not null"

                ' Same shape as the salary keys, but reached through AFPAI16 and limited to
                ' IDTipoCalculo 20 or 22. Each Movimento.ID has one IDTipoCalculo, so a given
                ' movement lands in only one of the salary, vacation or termination lists.
                Dim listaFerias As List(Of S1200Dmdev) = conn.Query(Of S1200Dmdev)(
                                 strSql).ToList

                'RESCISOES
                strSql = "SELECT DISTINCT AFPAI09.CPF AS CPF, Movimento.ID AS ideDmDev, AFPAI07.CategoriaEsocial AS codCateg
                           FROM AFPAI09
                           LEFT JOIN AFPAI07 
                             ON AFPAI09.CODEMP = AFPAI07.CODEMP
                            AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA
                            AND AFPAI09.CHAPA = AFPAI07.CHAPA
                           LEFT JOIN AFPAI06 
                             ON AFPAI07.CODEMP = AFPAI06.CODEMP
                            AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA
                            AND AFPAI07.ANO = AFPAI06.ANO
                            AND AFPAI07.MES = AFPAI06.MES
                            AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN
                           LEFT JOIN AFPAI20 
                             ON AFPAI07.CODEMP = AFPAI20.CODEMP
                            AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA
                            AND AFPAI07.ANO = AFPAI20.ANO
                            AND AFPAI07.MES = AFPAI20.MES
                            AND AFPAI07.CHAPA = AFPAI20.CHAPA
                           LEFT JOIN ItemESocial 
                             ON AFPAI20.CODEMP = ItemESocial.CodEmp
                            AND AFPAI20.CODFIRMA = ItemESocial.CodFirma
                            AND AFPAI20.ANO = ItemESocial.Ano
                            AND AFPAI20.MES = ItemESocial.Mes
                            AND AFPAI20.CODVENDES = ItemESocial.CodVendes
                           LEFT JOIN Movimento 
                             ON Movimento.CodEmp = AFPAI20.CODEMP 
                            AND Movimento.CodFirma = AFPAI20.CODFIRMA
                            AND Movimento.ANO = AFPAI20.ANO
                            AND Movimento.Mes = AFPAI20.MES
                            AND Movimento.MOVTO = AFPAI20.MOVTO
                            AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo                     
                          WHERE AFPAI07.ano =  " & Ano & "
                            AND AFPAI07.mes =  " & Mes & "
                            And AFPAI07.TIPOPREV = 1
                            and AFPAI07.NaoGerarEsocial = 0
                            AND Movimento.IDTipoCalculo IN( 30, 31)
                            and AFPAI07.CategoriaEsocial is not null"

                ' Termination keys through AFPAI20 with IDTipoCalculo 30 or 31. The FROM starts at
                ' AFPAI09 and LEFT JOINs AFPAI07, but the WHERE tests on AFPAI07 columns drop any
                ' AFPAI09 row without an AFPAI07 match for the period. The AFPAI06 join adds no
                ' condition; DISTINCT collapses any rows it repeats.
                Dim listaRescisao As List(Of S1200Dmdev) = conn.Query(Of S1200Dmdev)(
                                strSql).ToList

                'FGTS
                strSql = "SELECT DISTINCT AFPAI09.CPF AS CPF, CAST(Movimento.id as nvarchar(255)) + '|FGTS' as ideDmDev, AFPAI07.CategoriaEsocial AS codCateg
                           FROM AFPAI07
                           LEFT JOIN AFPAI09 
                             ON AFPAI09.CODEMP = AFPAI07.CODEMP
                            AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA
                            AND AFPAI09.CHAPA = AFPAI07.CHAPA
                           LEFT JOIN AFPAI06
                             ON AFPAI07.CODEMP = AFPAI06.CODEMP
                            AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA
                            AND AFPAI07.ANO = AFPAI06.ANO
                            AND AFPAI07.MES = AFPAI06.MES
                            AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN
                          INNER JOIN VALORES
                             ON AFPAI07.CODEMP = VALORES.CODEMP
                            AND AFPAI07.CODFIRMA = VALORES.CODFIRMA
                            AND AFPAI07.ANO = VALORES.ANO
                            AND AFPAI07.MES = VALORES.MES
                            AND AFPAI07.CHAPA = VALORES.CHAPA
                          LEFT JOIN Movimento
                             ON VALORES.CODEMP = Movimento.CodEmp
                            AND VALORES.CODFIRMA = Movimento.CODFIRMA
                            AND VALORES.ANO = Movimento.ANO
                            AND VALORES.MES = Movimento.Mes
                            AND VALORES.MOVTO = Movimento.MOVTO
                            and Movimento.IDTipoCalculo not in (21,30)
                          LEFT JOIN ItemESocial
                            ON AFPAI07.CODEMP = ItemESocial.CodEmp 
                           AND AFPAI07.CODFIRMA = ItemESocial.CODFIRMA
                           AND AFPAI07.ANO = ItemESocial.ANO
                           AND AFPAI07.MES = ItemESocial.MES
                           AND ItemESocial.CodVendes IN (1013)
                         WHERE AFPAI07.ANO = " & Ano & "
                           AND AFPAI07.MES = " & Mes & "
                           AND VALORES.TIPOPREV = 2
                           AND VALORES.BASEFGTS > 0
                           AND AFPAI07.NaoGerarEsocial = 0
                           AND AFPAI06.Regime = 1
                           AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22)
                           AND AFPAI07.CategoriaEsocial IN
                               ( 301, 302, 303, 304, 306, 307, 309, 310, 312, 401, 410)"

                ' FGTS demonstration keys. Movimento.ID is cast to text and suffixed with '|FGTS',
                ' so movement 57 yields "57|FGTS", which is distinct from the key 57 the same
                ' movement may produce in another list. The type exclusion and the ItemESocial
                ' 1013 filter are in LEFT JOIN ON clauses, so they blank columns instead of
                ' dropping rows. Under SQL Server's default NULL concatenation, a blanked id makes
                ' ideDmDev NULL.
                Dim listaFgtsDev As List(Of S1200Dmdev) = conn.Query(Of S1200Dmdev)(
                                strSql).ToList

                ' All demonstration keys in a fixed order: salary, vacation, termination, FGTS.
                ' Duplicates are not removed here. The loop later skips a repeated cpf and
                ' ideDmDev pair, so the first occurrence in this order survives, and its codCateg
                ' is the one used.
                Dim listaDistinctDev As New List(Of S1200Dmdev)
                listaDistinctDev.AddRange(listaSalario)
                listaDistinctDev.AddRange(listaFerias)
                listaDistinctDev.AddRange(listaRescisao)
                listaDistinctDev.AddRange(listaFgtsDev)

                ' Establishment rows for the salary set. tpInsc is 1 when AFPAI02.CGC has 14
                ' characters and NULL otherwise; nrInsc is the CGC itself; codLotacao is
                ' AFPAI02.codfirma. The INNER JOIN to AFPAI12 requires Movimento.Movto to equal
                ' AFPAI12.MOVTO, which ties each movement to the worker. CategoriaEsocial keeps
                ' its own column name, and Dapper's case-insensitive mapping puts it into
                ' categoriaEsocial.
                strSql = "SELECT " &
                        "DISTINCT AFPAI09.cpf AS cpf, " &
                        "Movimento.id AS ideDmDev, " &
                        "AFPAI07.CategoriaEsocial, " &
                    "CASE " &
                            "WHEN LEN(AFPAI02.CGC) = 14 " &
                            "THEN 1 " &
                            "ELSE NULL " &
                    "END AS tpInsc, " &
                    "AFPAI02.CGC AS nrInsc, " &
                    "afpai02.codfirma AS codLotacao " &
                    "FROM AFPAI07 " &
                    "LEFT JOIN AFPAI09 " &
                    "ON AFPAI07.CODEMP = AFPAI09.CODEMP " &
                    "AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA " &
                    "AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                    "LEFT JOIN AFPAI02 " &
                    "ON AFPAI07.CODEMP = AFPAI02.CODEMP " &
                    "AND AFPAI07.CodFirma = AFPAI02.CodFirma " &
                    "AND AFPAI07.ANO = AFPAI02.ANO  " &
                    "AND AFPAI07.MES = AFPAI02.MES " &
                    "LEFT JOIN Movimento  " &
                    "ON Movimento.CODEMP = AFPAI07.CODEMP " &
                    "AND Movimento.CodFirma = AFPAI07.CODFIRMA  " &
                    "AND Movimento.ANO = AFPAI07.ANO  " &
                    "AND Movimento.MES = AFPAI07.MES  " &
                    "INNER JOIN AFPAI12  " &
                    "ON AFPAI07.CODEMP = AFPAI12.CODEMP  " &
                    "AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA  " &
                    "AND AFPAI07.ANO = AFPAI12.ANO   " &
                    "AND AFPAI07.MES = AFPAI12.MES  " &
                    "AND AFPAI07.CHAPA = AFPAI12.CHAPA " &
                    "AND Movimento.Movto = AFPAI12.MOVTO   " &
                    "WHERE( " &
                    "AFPAI07.ANO = " & Ano & " " &
                    "AND AFPAI07.MES =  " & Mes & ") " &
                    "AND AFPAI07.NaoGerarEsocial = 0 " &
                    "AND ( Movimento.IDTipoCalculo IN (10, 11, 12, 40) )  " &
                    "AND AFPAI07.TIPOPREV = 1 " &
                    "AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) "

                ' Each row carries the three values the loop uses to pair it with a demonstration
                ' key: cpf, ideDmDev and categoriaEsocial.
                Dim listaInfoPerApurIdeEstabLot_InfoTrabSalario As List(Of S1200InfoPerApurIdeEstabLot) = conn.Query(Of S1200InfoPerApurIdeEstabLot)(
                                strSql).ToList

                ' Same establishment query for vacation, with AFPAI16 in place of AFPAI12 and
                ' IDTipoCalculo 20 or 22. The tpInsc, nrInsc and codLotacao rules are unchanged.
                strSql = "SELECT " &
                        "DISTINCT AFPAI09.cpf AS cpf, " &
                        "Movimento.id AS ideDmDev, " &
                        "AFPAI07.CategoriaEsocial, " &
                    "CASE " &
                            "WHEN LEN(AFPAI02.CGC) = 14 " &
                            "THEN 1 " &
                            "ELSE NULL " &
                    "END AS tpInsc, " &
                    "AFPAI02.CGC AS nrInsc, " &
                    "afpai02.codfirma AS codLotacao " &
                    "FROM AFPAI07 " &
                    "LEFT JOIN AFPAI09 " &
                    "ON AFPAI07.CODEMP = AFPAI09.CODEMP " &
                    "AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA " &
                    "AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                    "LEFT JOIN AFPAI02 " &
                    "ON AFPAI07.CODEMP = AFPAI02.CODEMP " &
                    "AND AFPAI07.CodFirma = AFPAI02.CodFirma " &
                    "AND AFPAI07.ANO = AFPAI02.ANO  " &
                    "AND AFPAI07.MES = AFPAI02.MES " &
                    "LEFT JOIN Movimento  " &
                    "ON Movimento.CODEMP = AFPAI07.CODEMP " &
                    "AND Movimento.CodFirma = AFPAI07.CODFIRMA  " &
                    "AND Movimento.ANO = AFPAI07.ANO  " &
                    "AND Movimento.MES = AFPAI07.MES  " &
                    "INNER JOIN AFPAI16  " &
                    "ON AFPAI07.CODEMP = AFPAI16.CODEMP  " &
                    "AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA  " &
                    "AND AFPAI07.ANO = AFPAI16.ANO  " &
                    "AND AFPAI07.MES = AFPAI16.MES  " &
                    "AND AFPAI07.CHAPA = AFPAI16.CHAPA " &
                    "AND Movimento.Movto = AFPAI16.MOVTO   " &
                    "WHERE( " &
                    "AFPAI07.ANO = " & Ano & " " &
                    "AND AFPAI07.MES =  " & Mes & ") " &
                    "AND AFPAI07.NaoGerarEsocial = 0 " &
                    "AND ( Movimento.IDTipoCalculo IN (20, 22) )  " &
                    "AND AFPAI07.TIPOPREV = 1 " &
                    "AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22)"

                ' Kept separate until the combined list is built, so the vacation rows follow the
                ' salary rows in the order the loop scans them.
                Dim listaInfoPerApurIdeEstabLot_InfoTrabFerias As List(Of S1200InfoPerApurIdeEstabLot) = conn.Query(Of S1200InfoPerApurIdeEstabLot)(
                                strSql).ToList

                ' Termination establishment rows go through AFPAI20. They also require, by INNER
                ' JOIN, an ItemESocial row of the movement's calculation type whose Deletado is
                ' NULL or 0. The item queries further down accept only NULL. The AFPAI06 join adds
                ' no condition.
                strSql = "SELECT " &
                        "DISTINCT AFPAI09.cpf AS cpf, " &
                        "Movimento.id AS ideDmDev, " &
                        "AFPAI07.CategoriaEsocial, " &
                    "CASE " &
                            "WHEN LEN(AFPAI02.CGC) = 14 " &
                            "THEN 1 " &
                            "ELSE NULL " &
                    "END AS tpInsc, " &
                    "AFPAI02.CGC AS nrInsc, " &
                     "afpai02.codfirma AS codLotacao " &
                    "FROM AFPAI07 " &
                    "LEFT JOIN AFPAI09 " &
                    "ON AFPAI07.CODEMP = AFPAI09.CODEMP " &
                    "AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA " &
                    "AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                    "LEFT JOIN AFPAI02 " &
                    "ON AFPAI07.CODEMP = AFPAI02.CODEMP " &
                    "AND AFPAI07.CodFirma = AFPAI02.CodFirma " &
                    "AND AFPAI07.ANO = AFPAI02.ANO  " &
                    "AND AFPAI07.MES = AFPAI02.MES " &
                    "LEFT JOIN AFPAI06 " &
                    "ON AFPAI07.CODEMP = AFPAI06.CODEMP " &
                    "AND AFPAI07.codfirma = AFPAI06.codfirma " &
                    "AND AFPAI07.ANO = AFPAI06.ano " &
                    "AND AFPAI07.MES = AFPAI06.mes " &
                    "AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN " &
                    "LEFT JOIN Movimento  " &
                    "ON Movimento.CODEMP = AFPAI07.CODEMP " &
                    "AND Movimento.CodFirma = AFPAI07.CODFIRMA  " &
                    "AND Movimento.ANO = AFPAI07.ANO  " &
                    "AND Movimento.MES = AFPAI07.MES  " &
                    "INNER JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP " &
                    "AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA " &
                    "AND AFPAI07.ANO = AFPAI20.ANO " &
                    "AND AFPAI07.MES = AFPAI20.MES " &
                    "AND AFPAI07.CHAPA = AFPAI20.CHAPA " &
                    "AND Movimento.Movto = AFPAI20.MOVTO " &
                    "INNER JOIN ItemESocial ON " &
                    "   Movimento.CodEmp = ItemESocial.CodEmp " &
                    "   AND Movimento.CodFirma = ItemESocial.CodFirma " &
                    "   AND Movimento.ANO = ItemESocial.ANO " &
                    "   AND Movimento.MES = ItemESocial.MES " &
                    "   AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo " &
                    "WHERE AFPAI07.ANO =  " & Ano & " " &
                    "AND AFPAI07.MES =  " & Mes & " " &
                    "AND AFPAI07.NaoGerarEsocial = 0 " &
                    "AND Movimento.IDTipoCalculo IN(30, 31) " &
                    "AND AFPAI07.TIPOPREV = 1 " &
                    "AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 ) " &
                    "AND (ItemESocial.Deletado IS NULL OR ItemESocial.Deletado = 0)"

                ' A termination movement with no matching ItemESocial row produces no
                ' establishment row here. Its demonstration key is therefore discarded later, even
                ' if it exists in listaRescisao.
                Dim listaInfoPerApurIdeEstabLot_InfoTrabRescisao As List(Of S1200InfoPerApurIdeEstabLot) = conn.Query(Of S1200InfoPerApurIdeEstabLot)(
                                strSql).ToList

                ' FGTS establishment rows use the same movement-ID-plus-'|FGTS' key as the FGTS
                ' demonstration keys, so the two meet by plain string equality. They are qualified
                ' through VALORES with TIPOPREV 2 and BASEFGTS above zero, plus Regime 1 and the
                ' listed categories, rather than through a calculation-type list in the WHERE.
                strSql = "SELECT " &
                        "DISTINCT AFPAI09.cpf AS cpf, " &
                        "CAST(Movimento.id as nvarchar(255)) + '|FGTS' AS ideDmDev, " &
                        "AFPAI07.CategoriaEsocial, " &
                         "CASE " &
                         "   WHEN LEN( AFPAI02.CGC ) = 14 " &
                         "       THEN 1 " &
                         "       ELSE NULL " &
                         "END AS tpInsc, " &
                         "AFPAI02.CGC AS nrInsc, " &
                         "afpai02.codfirma AS codLotacao " &
                    "FROM AFPAI07 " &
                    "LEFT JOIN AFPAI09 " &
                    "    ON AFPAI09.CODEMP = AFPAI07.CODEMP " &
                    "AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA " &
                    "AND AFPAI09.CHAPA = AFPAI07.CHAPA " &
                    "LEFT JOIN AFPAI06 " &
                    "    ON AFPAI07.CODEMP = AFPAI06.CODEMP " &
                    "AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA " &
                    "AND AFPAI07.ANO = AFPAI06.ANO " &
                    "AND AFPAI07.MES = AFPAI06.MES " &
                    "AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN " &
                    "INNER JOIN VALORES " &
                        "ON AFPAI07.CODEMP = VALORES.CODEMP " &
                        "AND AFPAI07.CODFIRMA = VALORES.CODFIRMA " &
                        "AND AFPAI07.ANO = VALORES.ANO " &
                        "AND AFPAI07.MES = VALORES.MES " &
                        "AND AFPAI07.CHAPA = VALORES.CHAPA " &
                    "left JOIN Movimento " &
                          "ON VALORES.CODEMP = Movimento.CodEmp " &
                          "AND VALORES.CODFIRMA = Movimento.CODFIRMA " &
                          "AND VALORES.ANO = Movimento.ANO " &
                          "AND VALORES.MES = Movimento.Mes " &
                          "AND VALORES.MOVTO = Movimento.MOVTO " &
                          "AND Movimento.IDTipoCalculo not in (21) " &
                     "left join AFPAI02 " &
                     "    ON AFPAI07.CODEMP = AFPAI02.CODEMP " &
                     "AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA " &
                     "AND AFPAI07.ANO = AFPAI02.ANO  " &
                     "AND AFPAI07.MES = AFPAI02.MES " &
                     "LEFT JOIN ItemESocial " &
                        "ON AFPAI07.CODEMP = ItemESocial.CodEmp  " &
                        "AND AFPAI07.CODFIRMA = ItemESocial.CODFIRMA " &
                        "AND AFPAI07.ANO = ItemESocial.ANO " &
                        "AND AFPAI07.MES = ItemESocial.MES " &
                        "AND ItemESocial.CodVendes IN (1013)  " &
                      "WHERE AFPAI07.ANO = " & Ano & " " &
                        "AND AFPAI07.MES =  " & Mes & "  " &
                        "AND VALORES.TIPOPREV = 2 " &
                        "AND VALORES.BASEFGTS > 0 " &
                        "AND AFPAI07.NaoGerarEsocial = 0 " &
                        "AND AFPAI06.Regime = 1 " &
                        "AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) " &
                         "AND AFPAI07.CategoriaEsocial " &
                              "IN ( 301, 302, 303, 304, 306, 307, 309, 310, 312, 401, 410)"

                ' The ItemESocial 1013 filter sits in a LEFT JOIN ON clause and selects no column.
                ' It does not limit which FGTS establishment rows are returned.
                Dim listaInfoPerApurIdeEstabLot_InfoTrabFgtsDev As List(Of S1200InfoPerApurIdeEstabLot) = conn.Query(Of S1200InfoPerApurIdeEstabLot)(
                                strSql).ToList

                ' Combined establishment rows in the same group order as the demonstration keys.
                ' The loop scans this whole list for each key and keeps only the first matching
                ' row that has remuneration.
                Dim listaInfoPerApurIdeEstabLot_InfoTrab As New List(Of S1200InfoPerApurIdeEstabLot)
                listaInfoPerApurIdeEstabLot_InfoTrab.AddRange(listaInfoPerApurIdeEstabLot_InfoTrabSalario)
                listaInfoPerApurIdeEstabLot_InfoTrab.AddRange(listaInfoPerApurIdeEstabLot_InfoTrabFerias)
                listaInfoPerApurIdeEstabLot_InfoTrab.AddRange(listaInfoPerApurIdeEstabLot_InfoTrabRescisao)
                listaInfoPerApurIdeEstabLot_InfoTrab.AddRange(listaInfoPerApurIdeEstabLot_InfoTrabFgtsDev)

                'REMUN PER APUR
                strSql = "SELECT " &
                        "DISTINCT AFPAI09.ID AS IDTrabalhador, " &
                        "AFPAI09.cpf AS cpf, " &
                        "Movimento.ID AS ideDmDev, " &
                        "afpai07.categoriaEsocial AS codCateg, " &
                        "AFPAI02.cgc AS nrInsc, " &
                        "CAST(AFPAI09.CHAPA AS nvarchar) " &
                             "+ " &
                        "'-" & CodigoEstabelecimento & "' AS matricula " &
                        "FROM AFPAI07 " &
                        "LEFT JOIN AFPAI09 " &
                            "ON AFPAI07.CODEMP = AFPAI09.CODEMP " &
                            "AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA " &
                            "AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                        "LEFT JOIN AFPAI02 " &
                            "ON AFPAI07.CODEMP = AFPAI02.CODEMP " &
                            "AND AFPAI07.CodFirma = AFPAI02.CodFirma " &
                            "AND AFPAI07.ANO = AFPAI02.ANO  " &
                            "AND AFPAI07.MES = AFPAI02.MES " &
                        "LEFT JOIN AFPAI12 " &
                            "ON AFPAI07.CODEMP = AFPAI12.CODEMP " &
                            "AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA " &
                            "AND AFPAI07.ANO = AFPAI12.ANO  " &
                            "AND AFPAI07.MES = AFPAI12.MES " &
                            "AND AFPAI07.CHAPA = AFPAI12.CHAPA " &
                        "LEFT JOIN Movimento " &
                            "ON Movimento.CODEMP = AFPAI07.CODEMP " &
                            "AND Movimento.CodFirma = AFPAI07.CODFIRMA " &
                            "AND Movimento.ANO = AFPAI07.ANO " &
                            "AND Movimento.MES = AFPAI07.MES " &
                            "AND AFPAI12.MOVTO = Movimento.Movto " &
                        "WHERE ( " &
                            "AFPAI07.ANO = " & Ano & " " &
                            "AND AFPAI07.MES = " & Mes & ") " &
                        "AND AFPAI07.NaoGerarEsocial = 0 " &
                        "AND ( Movimento.IDTipoCalculo IN (10, 11, 12, 40) )  " &
                        "AND AFPAI07.TIPOPREV = 1 " &
                        "AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) " &
                        "AND AFPAI07.CategoriaEsocial IS NOT NULL " &
                          "ORDER BY AFPAI09.ID, movimento.id"

                ' Remuneration rows for the salary set: one per distinct worker ID, cpf, movement
                ' and category. matricula is AFPAI09.CHAPA as text, a hyphen, then
                ' CodigoEstabelecimento pasted into the SQL as a literal. With CHAPA 123 and
                ' CodigoEstabelecimento "7" it reads "123-7". Ordering by worker ID and movement
                ' fixes the order in which the loop meets these rows.
                Dim listaRemunPerApur_InfoTrabSalario As List(Of S1200RemunPerApur) = conn.Query(Of S1200RemunPerApur)(
                                strSql).ToList


                'FERIAS
                strSql = "SELECT " &
                        "DISTINCT AFPAI09.ID AS IDTrabalhador, " &
                        "AFPAI09.cpf AS cpf, " &
                        "Movimento.ID AS ideDmDev, " &
                        "afpai07.categoriaEsocial AS codCateg, " &
                        "AFPAI02.cgc AS nrInsc, " &
                        "CAST( AFPAI09.CHAPA AS nvarchar) " &
                            "+ " &
                        "'-" & CodigoEstabelecimento & "' AS matricula " &
                        "FROM AFPAI07 " &
                        "LEFT JOIN AFPAI09 " &
                            "ON AFPAI07.CODEMP = AFPAI09.CODEMP " &
                            "AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA " &
                            "AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                        "LEFT JOIN AFPAI02 " &
                            "ON AFPAI07.CODEMP = AFPAI02.CODEMP " &
                            "AND AFPAI07.CodFirma = AFPAI02.CodFirma " &
                            "AND AFPAI07.ANO = AFPAI02.ANO  " &
                            "AND AFPAI07.MES = AFPAI02.MES " &
                        "LEFT JOIN Movimento " &
                            "ON Movimento.CODEMP = AFPAI07.CODEMP " &
                            "AND Movimento.CodFirma = AFPAI07.CODFIRMA " &
                            "AND Movimento.ANO = AFPAI07.ANO " &
                            "AND Movimento.MES = AFPAI07.MES " &
                        "INNER JOIN AFPAI16 " &
                            "ON AFPAI07.CODEMP = AFPAI16.CODEMP " &
                            "AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA " &
                            "AND AFPAI07.ANO = AFPAI16.ANO " &
                            "AND AFPAI07.MES = AFPAI16.MES " &
                            "AND AFPAI07.CHAPA = AFPAI16.CHAPA " &
                            "AND Movimento.Movto = AFPAI16.MOVTO " &
                        "WHERE( " &
                            "AFPAI07.ANO = " & Ano & " " &
                            "AND AFPAI07.MES =  " & Mes & ") " &
                        "AND AFPAI07.NaoGerarEsocial = 0 " &
                        "AND ( Movimento.IDTipoCalculo IN (20, 22) )  " &
                        "AND AFPAI07.TIPOPREV = 1 " &
                        "AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) order by AFPAI09.ID, movimento.id"

                ' Vacation remuneration rows. AFPAI16 is joined by INNER JOIN on the worker and
                ' movement number, with IDTipoCalculo 20 or 22 in the WHERE. matricula is built as
                ' in the salary query.
                Dim listaRemunPerApur_InfoTrabFerias As List(Of S1200RemunPerApur) = conn.Query(Of S1200RemunPerApur)(
                                strSql).ToList

                'RESCISAO
                strSql = "SELECT " &
                        "DISTINCT AFPAI09.ID AS IDTrabalhador, " &
                        "AFPAI09.cpf AS cpf, " &
                        "Movimento.ID AS ideDmDev, " &
                        "afpai07.categoriaEsocial AS codCateg, " &
                        "AFPAI02.cgc AS nrInsc, " &
                        "CAST( AFPAI09.CHAPA AS nvarchar) " &
                        "+ " &
                        "'-" & CodigoEstabelecimento & "' AS matricula " &
                        "FROM AFPAI07 " &
                        "LEFT JOIN AFPAI09 " &
                            "ON AFPAI07.CODEMP = AFPAI09.CODEMP " &
                            "AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA " &
                            "AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                        "LEFT JOIN AFPAI02 " &
                            "ON AFPAI07.CODEMP = AFPAI02.CODEMP " &
                            "AND AFPAI07.CodFirma = AFPAI02.CodFirma " &
                            "AND AFPAI07.ANO = AFPAI02.ANO  " &
                            "AND AFPAI07.MES = AFPAI02.MES " &
                        "LEFT JOIN AFPAI06 " &
                            "ON AFPAI07.CODEMP = AFPAI06.CODEMP " &
                            "AND AFPAI07.codfirma = AFPAI06.codfirma " &
                            "AND AFPAI07.ANO = AFPAI06.ano " &
                            "AND AFPAI07.MES = AFPAI06.mes " &
                            "AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN " &
                        "LEFT JOIN Movimento " &
                            "ON Movimento.CODEMP = AFPAI07.CODEMP " &
                            "AND Movimento.CodFirma = AFPAI07.CODFIRMA " &
                            "AND Movimento.ANO = AFPAI07.ANO " &
                            "AND Movimento.MES = AFPAI07.MES " &
                        "INNER JOIN AFPAI20 " &
                            "ON AFPAI07.CODEMP = AFPAI20.CODEMP " &
                            "AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA " &
                            "AND AFPAI07.ANO = AFPAI20.ANO " &
                            "AND AFPAI07.MES = AFPAI20.MES " &
                            "AND AFPAI07.CHAPA = AFPAI20.CHAPA " &
                            "AND Movimento.Movto = AFPAI20.MOVTO " &
                        "WHERE AFPAI07.ANO = " & Ano & " " &
                            "AND AFPAI07.MES =  " & Mes & " " &
                            "AND AFPAI07.NaoGerarEsocial = 0 " &
                            "AND Movimento.IDTipoCalculo IN ( 30, 31 ) " &
                            "AND AFPAI07.TIPOPREV = 1 " &
                            "AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 ) order by AFPAI09.ID, movimento.id"

                ' Termination remuneration rows through AFPAI20 with IDTipoCalculo 30 or 31. The
                ' AFPAI06 join adds no condition, and CategoriaEsocial is not required to be
                ' non-null here.
                Dim listaRemunPerApur_InfoTrabRescisao As List(Of S1200RemunPerApur) = conn.Query(Of S1200RemunPerApur)(
                                strSql).ToList

                'fgts rescisao
                strSql = "SELECT " &
                        "DISTINCT AFPAI09.ID AS IDTrabalhador, " &
                        "AFPAI09.cpf AS cpf, " &
                        "CAST( Movimento.id AS nvarchar (255)) + '|FGTS' AS ideDmDev, " &
                        "afpai07.categoriaEsocial AS codCateg, " &
                        "AFPAI02.cgc AS nrInsc, " &
                         "CAST (AFPAI09.CHAPA AS nvarchar) " &
                            "+ " &
                        "'-" & CodigoEstabelecimento & "' AS matricula " &
                        "FROM AFPAI07 " &
                        "LEFT JOIN AFPAI09 " &
                            "ON AFPAI09.CODEMP = AFPAI07.CODEMP " &
                            "AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA " &
                            "AND AFPAI09.CHAPA = AFPAI07.CHAPA " &
                        "LEFT JOIN AFPAI06 " &
                            "ON AFPAI07.CODEMP = AFPAI06.CODEMP " &
                            "AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA " &
                            "AND AFPAI07.ANO = AFPAI06.ANO " &
                            "AND AFPAI07.MES = AFPAI06.MES " &
                            "AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN " &
                        "INNER JOIN VALORES " &
                            "ON AFPAI07.CODEMP = VALORES.CODEMP " &
                            "AND AFPAI07.CODFIRMA = VALORES.CODFIRMA " &
                            "AND AFPAI07.ANO = VALORES.ANO " &
                            "AND AFPAI07.MES = VALORES.MES " &
                            "AND AFPAI07.CHAPA = VALORES.CHAPA " &
                        "LEFT JOIN Movimento " &
                            "ON VALORES.CODEMP = Movimento.CodEmp " &
                            "AND VALORES.CODFIRMA = Movimento.CODFIRMA " &
                            "AND VALORES.ANO = Movimento.ANO " &
                            "AND VALORES.MES = Movimento.Mes " &
                            "AND VALORES.MOVTO = Movimento.MOVTO" &
                            " AND Movimento.IDTipoCalculo IN (10,11,12,30,31,40) " &
                        "LEFT JOIN AFPAI02 " &
                          "    ON AFPAI07.CODEMP = AFPAI02.CODEMP  " &
                          "   AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA  " &
                          "   AND AFPAI07.ANO = AFPAI02.ANO  " &
                          "   AND AFPAI07.MES = AFPAI02.MES " &
                        "LEFT JOIN ItemESocial " &
                            "ON AFPAI07.CODEMP = ItemESocial.CodEmp " &
                            "AND AFPAI07.CODFIRMA = ItemESocial.CODFIRMA " &
                            "AND AFPAI07.ANO = ItemESocial.ANO " &
                            "AND AFPAI07.MES = ItemESocial.MES " &
                            "AND ItemESocial.CodVendes IN (1013) " &
                        "WHERE AFPAI07.ANO = " & Ano & " " &
                            "AND AFPAI07.MES = " & Mes & " " &
                            "AND VALORES.TIPOPREV = 2 " &
                            "AND VALORES.BASEFGTS > 0 " &
                            "AND AFPAI07.NaoGerarEsocial = 0 " &
                            "AND AFPAI06.Regime = 1 " &
                            "AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) " &
                            "AND AFPAI07.CategoriaEsocial " &
                              "IN ( 301, 302, 303, 304, 306, 307, 309, 310, 312, 401, 410 )"

                ' FGTS remuneration rows keyed as movement ID plus '|FGTS'. The type list 10, 11,
                ' 12, 30, 31, 40 is in the LEFT JOIN ON clause. A VALORES row whose movement has
                ' another type still produces a row, but with NULL Movimento columns. Under SQL
                ' Server's default NULL concatenation that gives a NULL ideDmDev, which matches no
                ' demonstration key in the loop.
                Dim listaRemunPerApur_InfoTrabFgtsResc As List(Of S1200RemunPerApur) = conn.Query(Of S1200RemunPerApur)(
                                strSql).ToList

                ' Declared ahead of its query and assigned from the VALORES_13 query that follows.
                Dim listaInfoTrab13msalario As List(Of S1200RemunPerApur)
                strSql = "SELECT " &
                        "DISTINCT AFPAI09.ID AS IDTrabalhador, " &
                        "AFPAI09.cpf AS cpf, " &
                        "CAST( Movimento.id AS nvarchar (255)) + '|FGTS' AS ideDmDev, " &
                        "afpai07.categoriaEsocial AS codCateg, " &
                        "AFPAI02.cgc AS nrInsc, " &
                         "CAST (AFPAI09.CHAPA AS nvarchar) " &
                            "+ " &
                        "'-" & CodigoEstabelecimento & "' AS matricula " &
                        "FROM AFPAI07 " &
                        "LEFT JOIN AFPAI09 " &
                            "ON AFPAI09.CODEMP = AFPAI07.CODEMP " &
                            "AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA " &
                            "AND AFPAI09.CHAPA = AFPAI07.CHAPA " &
                        "LEFT JOIN AFPAI06 " &
                            "ON AFPAI07.CODEMP = AFPAI06.CODEMP " &
                            "AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA " &
                            "AND AFPAI07.ANO = AFPAI06.ANO " &
                            "AND AFPAI07.MES = AFPAI06.MES " &
                            "AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN " &
                        "INNER JOIN VALORES_13 " &
                            "ON AFPAI07.CODEMP = VALORES_13.CODEMP " &
                            "AND AFPAI07.CODFIRMA = VALORES_13.CODFIRMA " &
                            "AND AFPAI07.ANO = VALORES_13.ANO " &
                            "AND AFPAI07.MES = VALORES_13.MES " &
                            "AND AFPAI07.CHAPA = VALORES_13.CHAPA " &
                        "LEFT JOIN Movimento " &
                            "ON VALORES_13.CODEMP = Movimento.CodEmp " &
                            "AND VALORES_13.CODFIRMA = Movimento.CODFIRMA " &
                            "AND VALORES_13.ANO = Movimento.ANO " &
                            "AND VALORES_13.MES = Movimento.Mes " &
                            "AND VALORES_13.MOVTO = Movimento.MOVTO" &
                            " AND Movimento.IDTipoCalculo IN (20,21) " &
                        "LEFT JOIN AFPAI02 " &
                          "    ON AFPAI07.CODEMP = AFPAI02.CODEMP  " &
                          "   AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA  " &
                          "   AND AFPAI07.ANO = AFPAI02.ANO  " &
                          "   AND AFPAI07.MES = AFPAI02.MES " &
                        "LEFT JOIN ItemESocial " &
                            "ON AFPAI07.CODEMP = ItemESocial.CodEmp " &
                            "AND AFPAI07.CODFIRMA = ItemESocial.CODFIRMA " &
                            "AND AFPAI07.ANO = ItemESocial.ANO " &
                            "AND AFPAI07.MES = ItemESocial.MES " &
                            "AND ItemESocial.CodVendes IN (1014) " &
                        "WHERE AFPAI07.ANO = " & Ano & " " &
                            "AND AFPAI07.MES = " & Mes & " " &
                            "AND VALORES_13.TIPOPREV = 2 " &
                            "AND VALORES_13.BASEFGTS > 0 " &
                            "AND AFPAI07.NaoGerarEsocial = 0 " &
                            "AND AFPAI06.Regime = 1 " &
                            "AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) " &
                            "AND AFPAI07.CategoriaEsocial " &
                              "IN ( 301, 302, 303, 304, 306, 307, 309, 310, 312, 401, 410 )"

                ' Same FGTS row shape taken from VALORES_13 instead of VALORES. Movement types 20
                ' and 21 and ItemESocial code 1014 are in the ON clauses. Its keys also end in
                ' '|FGTS', so they are distinguished from VALORES-based FGTS keys only by the
                ' movement ID.
                listaInfoTrab13msalario = conn.Query(Of S1200RemunPerApur)(
                                strSql).ToList

                ' Combined remuneration rows in the order salary, vacation, termination, VALORES
                ' FGTS, VALORES_13 FGTS. A demonstration keeps at most one remuneration per cpf,
                ' ideDmDev and category. The earliest matching row in this order therefore
                ' supplies IDTrabalhador and matricula.
                Dim listaRemunPerApur_InfoTrab As New List(Of S1200RemunPerApur)
                listaRemunPerApur_InfoTrab.AddRange(listaRemunPerApur_InfoTrabSalario)
                listaRemunPerApur_InfoTrab.AddRange(listaRemunPerApur_InfoTrabFerias)
                listaRemunPerApur_InfoTrab.AddRange(listaRemunPerApur_InfoTrabRescisao)
                listaRemunPerApur_InfoTrab.AddRange(listaRemunPerApur_InfoTrabFgtsResc)
                listaRemunPerApur_InfoTrab.AddRange(listaInfoTrab13msalario)

                'ITENS
                strSql = "SELECT " &
                    "AFPAI09.CPF, " &
                    "AFPAI09.ID AS IDTrabalhador," &
                    "afpai07.categoriaEsocial, " &
                    "AFPAI12.CHAPA, " &
                    "Movimento.ID AS ideDmDev, " &
                    "Movimento.IDTipoCalculo, " &
                    "ItemESocial.CodRubr, " &
                    "ItemESocial.CodVendes AS ideTabRubr, " &
                    "AFPAI12.HVENDES AS qtdRubr, " &
                    "AFPAI12.HVENDES AS fatorRubr, " &
                    "AFPAI12.VALVENDES AS vrRubr, " &
                    "0 AS indApurIR, " &
                    " afpai07.CATEGORIA as categoria, " &
                    "ItemESocial.CodIncFGTS," &
                    "ItemESocial.NatRubr " &
                " FROM AFPAI07 " &
                    "LEFT JOIN AFPAI09 " &
                    "    ON AFPAI07.CODEMP = AFPAI09.CODEMP " &
                    "   AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA " &
                    "   AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                    "LEFT JOIN AFPAI12 " &
                    "    ON AFPAI07.CODEMP = AFPAI12.CODEMP " &
                    "   AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA " &
                    "   AND AFPAI07.ANO = AFPAI12.ANO " &
                    "   AND AFPAI07.MES = AFPAI12.MES " &
                    "   AND AFPAI07.CHAPA = AFPAI12.CHAPA " &
                    "LEFT JOIN ItemESocial " &
                    "    ON AFPAI12.CODEMP = ItemESocial.CodEmp " &
                    "   AND AFPAI12.CODFIRMA = ItemESocial.CodFirma " &
                    "   AND AFPAI12.ANO = ItemESocial.Ano " &
                    "   AND AFPAI12.MES = ItemESocial.Mes " &
                    "   AND AFPAI12.CODVENDES = ItemESocial.CodVendes " &
                    "LEFT JOIN Movimento " &
                    "    ON Movimento.CodEmp = AFPAI12.CODEMP " &
                    "   AND Movimento.CodFirma = AFPAI12.CODFIRMA " &
                    "   AND Movimento.ANO = AFPAI12.ANO " &
                    "   AND Movimento.Mes = AFPAI12.MES " &
                    "   AND Movimento.MOVTO = AFPAI12.MOVTO " &
                    "   AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo " &
                    "WHERE " &
                        "AFPAI07.ANO = " & Ano & " AND AFPAI07.MES = " & Mes & " " &
                        "AND AFPAI07.TIPOPREV = 1 " &
                        "AND (Movimento.IDTipoCalculo IN (10,11,12,40)) " &
                        "and AFPAI07.TIPMOVTO IN(1,2,8,13,20,22) " &
                        "and AFPAI12.VALVENDES > 0 " &
                        "AND AFPAI07.NaoGerarEsocial = 0 " &
                        "AND ItemESocial.Deletado IS NULL " &
                        "ORDER BY AFPAI09.ID, movimento.id, ItemESocial.CodRubr"

                ' Rubric items for the salary set: one row per AFPAI12 entry with VALVENDES above
                ' zero and an ItemESocial row whose Deletado is NULL. qtdRubr and fatorRubr both
                ' come from AFPAI12.HVENDES; indApurIR is the constant 0. There is no DISTINCT, so
                ' two AFPAI12 entries with the same rubric for one movement give two rows, and the
                ' loop treats that as a repeated rubric.
                Dim listaInfoPerApurItensRemun_InfoTrabSalario As List(Of S1200InfoPerApurItensRemun) = conn.Query(Of S1200InfoPerApurItensRemun)(
                                strSql).ToList

                strSql = "SELECT " &
                    "AFPAI09.CPF, " &
                    "AFPAI09.ID AS IDTrabalhador," &
                    "afpai07.categoriaEsocial, " &
                    "AFPAI16.CHAPA, " &
                    "Movimento.ID AS ideDmDev, " &
                    "Movimento.IDTipoCalculo, " &
                    "ItemESocial.CodRubr, " &
                    "ItemESocial.CodVendes AS ideTabRubr, " &
                    "AFPAI16.HVENDES AS qtdRubr, " &
                    "AFPAI16.HVENDES AS fatorRubr, " &
                    "AFPAI16.VALVENDES AS vrRubr, " &
                    "0  AS indApurIR, " &
                    " afpai07.CATEGORIA as categoria, " &
                    "ItemESocial.CodIncFGTS," &
                    "ItemESocial.NatRubr " &
                " FROM AFPAI07 " &
                    "LEFT JOIN AFPAI09 " &
                    "    ON AFPAI07.CODEMP = AFPAI09.CODEMP " &
                    "   AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA " &
                    "   AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                    "LEFT JOIN AFPAI16 " &
                    "    ON AFPAI07.CODEMP = AFPAI16.CODEMP " &
                    "   AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA " &
                    "   AND AFPAI07.ANO = AFPAI16.ANO " &
                    "   AND AFPAI07.MES = AFPAI16.MES " &
                    "   AND AFPAI07.CHAPA = AFPAI16.CHAPA " &
                    "LEFT JOIN ItemESocial " &
                    "    ON AFPAI16.CODEMP = ItemESocial.CodEmp " &
                    "   AND AFPAI16.CODFIRMA = ItemESocial.CodFirma " &
                    "   AND AFPAI16.ANO = ItemESocial.Ano " &
                    "   AND AFPAI16.MES = ItemESocial.Mes " &
                    "   AND AFPAI16.CODVENDES = ItemESocial.CodVendes " &
                    "LEFT JOIN Movimento " &
                    "    ON Movimento.CodEmp = AFPAI16.CODEMP " &
                    "   AND Movimento.CodFirma = AFPAI16.CODFIRMA " &
                    "   AND Movimento.ANO = AFPAI16.ANO " &
                    "   AND Movimento.Mes = AFPAI16.MES " &
                    "   AND Movimento.MOVTO = AFPAI16.MOVTO " &
                    "   AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo " &
                    "WHERE " &
                        "AFPAI07.ANO = " & Ano & " AND AFPAI07.MES = " & Mes & " " &
                        "AND AFPAI07.TIPOPREV = 1 " &
                        "AND (Movimento.IDTipoCalculo IN (20,22)) " &
                        "and AFPAI07.TIPMOVTO IN(1,2,8,13,20,22) " &
                        "and AFPAI16.VALVENDES > 0  " &
                        "AND AFPAI07.NaoGerarEsocial = 0 " &
                        "AND ItemESocial.Deletado IS NULL " &
                        "ORDER BY AFPAI09.ID, movimento.id, ItemESocial.CodRubr"

                ' Same item query for vacation, reading HVENDES and VALVENDES from AFPAI16, with
                ' IDTipoCalculo 20 or 22 and the same Deletado rule.
                Dim listaInfoPerApurItensRemun_InfoTrabFerias As List(Of S1200InfoPerApurItensRemun) = conn.Query(Of S1200InfoPerApurItensRemun)(
                                strSql).ToList

                strSql = "SELECT " &
                        "AFPAI09.CPF, " &
                        "AFPAI09.ID AS IDTrabalhador," &
                        "afpai07.categoriaEsocial, " &
                        "AFPAI20.CHAPA, " &
                        "Movimento.ID AS ideDmDev, " &
                        "Movimento.IDTipoCalculo, " &
                        "ItemESocial.CodRubr, " &
                        "ItemESocial.CodVendes AS ideTabRubr, " &
                        "AFPAI20.HVENDES AS qtdRubr, " &
                        "AFPAI20.HVENDES AS fatorRubr, " &
                        "AFPAI20.VALVENDES AS vrRubr, " &
                        "0 AS indApurIR, " &
                        "afpai07.CATEGORIA AS categoria, " &
                        "ItemESocial.CodIncFGTS," &
                        "ItemESocial.NatRubr" &
                        " FROM AFPAI07 " &
                        "LEFT JOIN AFPAI09 " &
                        "    ON AFPAI07.CODEMP = AFPAI09.CODEMP " &
                        "   AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA " &
                        "   AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                        "LEFT JOIN AFPAI06 " &
                        "    ON AFPAI07.CODEMP = AFPAI06.CODEMP " &
                        "   AND AFPAI07.CodFirma = AFPAI06.CodFirma " &
                        "   AND AFPAI07.Ano = AFPAI06.ANO " &
                        "   AND AFPAI07.MES = AFPAI06.MES " &
                        "   AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN " &
                        "LEFT JOIN AFPAI20 " &
                        "    ON AFPAI07.CODEMP = AFPAI20.CODEMP " &
                        "   AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA " &
                        "   AND AFPAI07.ANO = AFPAI20.ANO " &
                        "   AND AFPAI07.MES = AFPAI20.MES " &
                        "   AND AFPAI07.CHAPA = AFPAI20.CHAPA " &
                        "LEFT JOIN ItemESocial " &
                        "    ON AFPAI20.CODEMP = ItemESocial.CodEmp " &
                        "   AND AFPAI20.CODFIRMA = ItemESocial.CodFirma " &
                        "   AND AFPAI20.ANO = ItemESocial.Ano " &
                        "   AND AFPAI20.MES = ItemESocial.Mes " &
                        "   AND AFPAI20.CODVENDES = ItemESocial.CodVendes " &
                        "LEFT JOIN Movimento " &
                        "    ON Movimento.CodEmp = AFPAI20.CODEMP " &
                        "   AND Movimento.CodFirma = AFPAI20.CODFIRMA " &
                        "   AND Movimento.ANO = AFPAI20.ANO " &
                        "   AND Movimento.Mes = AFPAI20.MES " &
                        "   AND Movimento.MOVTO = AFPAI20.MOVTO " &
                        "   AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo " &
                        "WHERE " &
                        "AFPAI07.ANO = " & Ano & " AND AFPAI07.MES = " & Mes & " " &
                        "AND AFPAI07.TIPOPREV = 1 " &
                        "AND Movimento.IDTipoCalculo IN( 30, 31) " &
                        "AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 ) " &
                        "AND AFPAI20.VALVENDES > 0 " &
                        "AND AFPAI07.NaoGerarEsocial = 0 " &
                        "AND ItemESocial.Deletado IS NULL " &
                        "ORDER BY AFPAI09.ID, movimento.id, ItemESocial.CodRubr"

                ' Termination items from AFPAI20 with IDTipoCalculo 30 or 31 and VALVENDES above
                ' zero. The AFPAI06 join adds no condition.
                Dim listaInfoPerApurItensRemun_InfoTrabRescisao As List(Of S1200InfoPerApurItensRemun) = conn.Query(Of S1200InfoPerApurItensRemun)(
                                strSql).ToList

                strSql = "SELECT " &
                    "DISTINCT AFPAI09.CPF AS cpf, " &
                    "AFPAI09.ID AS IDTrabalhador," &
                    "AFPAI07.CategoriaEsocial AS categoriaEsocial, " &
                    "VALORES.CHAPA, " &
                    "CAST( Movimento.id AS nvarchar (255)) + '|FGTS' AS ideDmDev, " &
                    "Movimento.IDTipoCalculo, " &
                    "afpai07.CATEGORIA AS categoria, " &
                    "8 AS qtdRubr, " &
                    "8 AS fatorRubr, " &
                    "ItemESocial.CodRubr, " &
                    "ItemESocial.CodVendes AS ideTabRubr, " &
                    "CAST ( VALORES.baseFgts AS DECIMAL (18, 2) ) AS vrRubr, " &
                    "0 AS indApurIR " &
                "FROM AFPAI07 " &
                    "LEFT JOIN AFPAI09 " &
                    "    ON AFPAI09.CODEMP = AFPAI07.CODEMP " &
                    "   AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA " &
                    "   AND AFPAI09.CHAPA = AFPAI07.CHAPA " &
                    "LEFT JOIN AFPAI06 " &
                    "    ON AFPAI07.CODEMP = AFPAI06.CODEMP " &
                    "   AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA " &
                    "   AND AFPAI07.ANO = AFPAI06.ANO " &
                    "   AND AFPAI07.MES = AFPAI06.MES " &
                    "   AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN " &
                    "INNER JOIN VALORES " &
                    "    ON AFPAI07.CODEMP = VALORES.CODEMP " &
                    "   AND AFPAI07.CODFIRMA = VALORES.CODFIRMA " &
                    "   AND AFPAI07.ANO = VALORES.ANO " &
                    "   AND AFPAI07.MES = VALORES.MES " &
                    "   AND AFPAI07.CHAPA = VALORES.CHAPA " &
                    "LEFT JOIN Movimento " &
                    "    ON VALORES.CODEMP = Movimento.CodEmp " &
                    "   AND VALORES.CODFIRMA = Movimento.CODFIRMA " &
                    "   AND VALORES.ANO = Movimento.ANO " &
                    "   AND VALORES.MES = Movimento.Mes " &
                    "   AND VALORES.MOVTO = Movimento.MOVTO " &
                    "   AND Movimento.IDTipoCalculo IN (10,11,12,30,31,40) " &
                    "LEFT JOIN ItemESocial " &
                    "    ON AFPAI07.CODEMP = ItemESocial.CodEmp " &
                    "   AND AFPAI07.CODFIRMA = ItemESocial.CODFIRMA " &
                    "   AND AFPAI07.ANO = ItemESocial.ANO " &
                    "   AND AFPAI07.MES = ItemESocial.MES " &
                    "   AND ItemESocial.CodVendes IN (1013) " &
                    "WHERE AFPAI07.ANO = " & Ano & " " &
                        "AND AFPAI07.MES = " & Mes & " " &
                        "AND VALORES.TIPOPREV = 2 " &
                        "AND VALORES.BASEFGTS > 0 " &
                        "AND AFPAI07.NaoGerarEsocial = 0 " &
                        "AND AFPAI06.Regime = 1 " &
                        "AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) " &
                         "AND AFPAI07.CategoriaEsocial " &
                          "IN ( 301, 302, 303, 304, 306, 307, 309, 310, 312, 401, 410 )"

                ' FGTS items: one per distinct worker, movement and ItemESocial 1013 row, with
                ' ideDmDev suffixed by '|FGTS' to match the FGTS demonstrations. qtdRubr and
                ' fatorRubr are the constant 8. vrRubr is VALORES.baseFgts cast to DECIMAL(18, 2),
                ' so 1234.567 becomes 1234.57 under SQL Server's rounding. CodIncFGTS and NatRubr
                ' are not selected in this query.
                Dim listaInfoPerApurItensRemun_InfoTrabFgts As List(Of S1200InfoPerApurItensRemun) = conn.Query(Of S1200InfoPerApurItensRemun)(
                                strSql).ToList

                strSql = "SELECT DISTINCT " &
                    "AFPAI09.CPF AS cpf, " &
                    "AFPAI09.ID AS IDTrabalhador," &
                    "AFPAI07.CategoriaEsocial AS categoriaEsocial, " &
                    "VALORES_13.CHAPA, " &
                    "CAST( Movimento.id AS nvarchar (255)) + '|FGTS' AS ideDmDev, " &
                    "Movimento.IDTipoCalculo, " &
                     "afpai07.CATEGORIA AS categoria, " &
                     "8 AS qtdRubr, " &
                     "8 AS fatorRubr, " &
                    "ItemESocial.CodRubr, " &
                    "ItemESocial.CodVendes AS ideTabRubr, " &
                    "CAST ( VALORES_13.baseFgts AS DECIMAL (18, 2) ) AS vrRubr, " &
                    "0 AS indApurIR " &
                    "FROM AFPAI07 " &
                    "LEFT JOIN AFPAI09 " &
                    "    ON AFPAI09.CODEMP = AFPAI07.CODEMP " &
                    "   AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA " &
                    "   AND AFPAI09.CHAPA = AFPAI07.CHAPA " &
                    "LEFT JOIN AFPAI06 " &
                    "    ON AFPAI07.CODEMP = AFPAI06.CODEMP " &
                    "   AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA " &
                    "   AND AFPAI07.ANO = AFPAI06.ANO " &
                    "   AND AFPAI07.MES = AFPAI06.MES " &
                    "   AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN " &
                    "INNER JOIN VALORES_13 " &
                    "    ON AFPAI07.CODEMP = VALORES_13.CODEMP " &
                    "   AND AFPAI07.CODFIRMA = VALORES_13.CODFIRMA " &
                    "   AND AFPAI07.ANO = VALORES_13.ANO " &
                    "   AND AFPAI07.MES = VALORES_13.MES " &
                    "   AND AFPAI07.CHAPA = VALORES_13.CHAPA " &
                    "LEFT JOIN Movimento " &
                    "    ON VALORES_13.CODEMP = Movimento.CodEmp " &
                    "   AND VALORES_13.CODFIRMA = Movimento.CODFIRMA " &
                    "   AND VALORES_13.ANO = Movimento.ANO " &
                    "   AND VALORES_13.MES = Movimento.Mes " &
                    "   AND VALORES_13.MOVTO = Movimento.MOVTO " &
                    "   AND Movimento.IDTipoCalculo IN (20) " &
                    "LEFT JOIN ItemESocial" &
                    "    ON AFPAI07.CODEMP = ItemESocial.CodEmp " &
                    "   AND AFPAI07.CODFIRMA = ItemESocial.CODFIRMA " &
                    "   AND AFPAI07.ANO = ItemESocial.ANO " &
                    "   AND AFPAI07.MES = ItemESocial.MES " &
                       "AND ItemESocial.CodVendes IN (1014) " &
                    "WHERE AFPAI07.ANO = " & Ano & " " &
                        "AND AFPAI07.MES = " & Mes & " " &
                        "AND VALORES_13.TIPOPREV = 2 " &
                        "AND VALORES_13.BASEFGTS > 0 " &
                        "AND AFPAI07.NaoGerarEsocial = 0 " &
                        "AND AFPAI06.Regime = 1 " &
                        "AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) " &
                         "AND AFPAI07.CategoriaEsocial " &
                          "IN ( 301, 302, 303, 304, 306, 307, 309, 310, 312, 401, 410 )"

                ' The same for VALORES_13, with movement type 20 and ItemESocial 1014. Both
                ' filters are in LEFT JOIN ON clauses, so a qualifying VALORES_13 row still yields
                ' a row when either lookup finds nothing, with NULL in the unmatched columns.
                Dim listaInfoPerApurItensRemun_InfoTrabFgts13S As List(Of S1200InfoPerApurItensRemun) = conn.Query(Of S1200InfoPerApurItensRemun)(
                                strSql).ToList


                'IRRF
                strSql = "SELECT DISTINCT  
                        AFPAI09.CPF, 
                        AFPAI09.ID AS IDTrabalhador, 
                        afpai07.categoriaEsocial,
                        AFPAI09.CHAPA, 
                        Movimento.ID AS ideDmDev, 
                        Movimento.IDTipoCalculo, 
                        ItemESocial.CodRubr, 
                        ItemESocial.CodVendes AS ideTabRubr, 
                        NULL AS qtdRubr, 
                        NULL AS fatorRubr,                      
                        BasesItemIR.Desconto65 AS vrRubr,
                        0 AS indApurIR,
                        afpai07.CATEGORIA as categoria,
                         ItemESocial.CodIncFGTS,
                        ItemESocial.NatRubr
                    FROM AFPAI07
                    LEFT JOIN AFPAI09 
                        ON AFPAI07.CODEMP = AFPAI09.CODEMP
                       AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA
                       AND AFPAI07.CHAPA = AFPAI09.CHAPA
                    LEFT JOIN BasesItemIR 
                        ON AFPAI07.CODEMP = BasesItemIR.CODEMP
                       AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA
                       AND AFPAI07.ANO = BasesItemIR.ANO
                       AND AFPAI07.MES = BasesItemIR.MES
                       AND AFPAI07.CHAPA = BasesItemIR.CHAPA
                    LEFT JOIN ItemESocial 
                        ON BasesItemIR.CODEMP = ItemESocial.CodEmp
                       AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma
                       AND BasesItemIR.ANO = ItemESocial.Ano
                       AND BasesItemIR.MES = ItemESocial.Mes
                    LEFT JOIN Movimento 
                        ON Movimento.CodEmp = BasesItemIR.CODEMP
                       AND Movimento.CodFirma = BasesItemIR.CODFIRMA
                       AND Movimento.ANO = BasesItemIR.ANO
                       AND Movimento.Mes = BasesItemIR.MES
                       AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo
                       AND BasesItemIR.IdMovimento = Movimento.ID
                    WHERE AFPAI07.ANO = " & Ano & "
                        AND AFPAI07.MES = " & Mes & "
                        AND AFPAI07.TIPOPREV = 1
                        AND( Movimento.IDTipoCalculo IN (10, 11, 12, 40))
                        AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22)
                        AND BasesItemIR.Desconto65 > 0
                        AND AFPAI07.NaoGerarEsocial = 0
                        AND ItemESocial.Deletado IS NULL
                        AND ItemESocial.CodVendes = 1015
                     ORDER BY AFPAI09.ID, movimento.id, ItemESocial.CodRubr"

                ' IRRF items with code 1015. vrRubr is BasesItemIR.Desconto65 for each BasesItemIR
                ' row above zero whose IdMovimento names a movement of type 10, 11, 12 or 40.
                ' ItemESocial joins only on company, firm, year and month, so the WHERE on
                ' CodVendes pins the rubric, and the movement must share its IDTipoCalculo.
                ' qtdRubr and fatorRubr are NULL.
                Dim listaInfoPerApurItensRemun_Irrf1 As List(Of S1200InfoPerApurItensRemun) = conn.Query(Of S1200InfoPerApurItensRemun)(
                                strSql).ToList

                strSql = "SELECT DISTINCT  
                        AFPAI09.CPF, 
                        AFPAI09.ID AS IDTrabalhador, 
                        afpai07.categoriaEsocial,
                        AFPAI09.CHAPA, 
                        Movimento.ID AS ideDmDev, 
                        Movimento.IDTipoCalculo, 
                        ItemESocial.CodRubr, 
                        ItemESocial.CodVendes AS ideTabRubr, 
                        NULL AS qtdRubr, 
                        NULL AS fatorRubr,                      
                        BasesItemIR.Desconto65 AS vrRubr,
                        0 AS indApurIR,
                        afpai07.CATEGORIA as categoria,
                         ItemESocial.CodIncFGTS,
                        ItemESocial.NatRubr
                    FROM AFPAI07
                    LEFT JOIN AFPAI09 
                        ON AFPAI07.CODEMP = AFPAI09.CODEMP
                       AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA
                       AND AFPAI07.CHAPA = AFPAI09.CHAPA
                    LEFT JOIN BasesItemIR 
                        ON AFPAI07.CODEMP = BasesItemIR.CODEMP
                       AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA
                       AND AFPAI07.ANO = BasesItemIR.ANO
                       AND AFPAI07.MES = BasesItemIR.MES
                       AND AFPAI07.CHAPA = BasesItemIR.CHAPA
                    LEFT JOIN ItemESocial 
                        ON BasesItemIR.CODEMP = ItemESocial.CodEmp
                       AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma
                       AND BasesItemIR.ANO = ItemESocial.Ano
                       AND BasesItemIR.MES = ItemESocial.Mes
                    LEFT JOIN Movimento 
                        ON Movimento.CodEmp = BasesItemIR.CODEMP
                       AND Movimento.CodFirma = BasesItemIR.CODFIRMA
                       AND Movimento.ANO = BasesItemIR.ANO
                       AND Movimento.Mes = BasesItemIR.MES
                       AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo
                       AND BasesItemIR.IdMovimento = Movimento.ID
                    WHERE AFPAI07.ANO = " & Ano & "
                        AND AFPAI07.MES = " & Mes & "
                        AND AFPAI07.TIPOPREV = 1
                        AND( Movimento.IDTipoCalculo IN (10, 11, 12, 40))
                        AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22)
                        AND BasesItemIR.Desconto65 > 0
                        AND AFPAI07.NaoGerarEsocial = 0
                        AND ItemESocial.Deletado IS NULL
                        AND ItemESocial.CodVendes = 1016
                     ORDER BY AFPAI09.ID, movimento.id, ItemESocial.CodRubr"

                ' Code 1016 rows: the same Desconto65 amount and the same movement types 10, 11,
                ' 12 and 40, selected by CodVendes 1016.
                Dim listaInfoPerApurItensRemun_Irrf1_5 As List(Of S1200InfoPerApurItensRemun) = conn.Query(Of S1200InfoPerApurItensRemun)(
                                strSql).ToList

                strSql = "SELECT DISTINCT  
                        AFPAI09.CPF, 
                        AFPAI09.ID AS IDTrabalhador, 
                        afpai07.categoriaEsocial,
                        AFPAI09.CHAPA, 
                        Movimento.ID AS ideDmDev, 
                        Movimento.IDTipoCalculo, 
                        ItemESocial.CodRubr, 
                        ItemESocial.CodVendes AS ideTabRubr, 
                        NULL AS qtdRubr, 
                        NULL AS fatorRubr,                      
                        BasesItemIR.MolestiaGrave AS vrRubr,
                        0 AS indApurIR,
                        afpai07.CATEGORIA as categoria,
                         ItemESocial.CodIncFGTS,
                        ItemESocial.NatRubr
                    FROM AFPAI07
                    LEFT JOIN AFPAI09 
                        ON AFPAI07.CODEMP = AFPAI09.CODEMP
                       AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA
                       AND AFPAI07.CHAPA = AFPAI09.CHAPA
                    LEFT JOIN BasesItemIR 
                        ON AFPAI07.CODEMP = BasesItemIR.CODEMP
                       AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA
                       AND AFPAI07.ANO = BasesItemIR.ANO
                       AND AFPAI07.MES = BasesItemIR.MES
                       AND AFPAI07.CHAPA = BasesItemIR.CHAPA
                    LEFT JOIN ItemESocial 
                        ON BasesItemIR.CODEMP = ItemESocial.CodEmp
                       AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma
                       AND BasesItemIR.ANO = ItemESocial.Ano
                       AND BasesItemIR.MES = ItemESocial.Mes
                    LEFT JOIN Movimento 
                        ON Movimento.CodEmp = BasesItemIR.CODEMP
                       AND Movimento.CodFirma = BasesItemIR.CODFIRMA
                       AND Movimento.ANO = BasesItemIR.ANO
                       AND Movimento.Mes = BasesItemIR.MES
                       AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo
                       AND BasesItemIR.IdMovimento = Movimento.ID
                    WHERE AFPAI07.ANO = " & Ano & "
                        AND AFPAI07.MES = " & Mes & "
                        AND AFPAI07.TIPOPREV = 1
                        AND( Movimento.IDTipoCalculo IN (10, 11, 12, 40))
                        AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22)
                        AND BasesItemIR.MolestiaGrave > 0
                        AND AFPAI07.NaoGerarEsocial = 0
                        AND ItemESocial.Deletado IS NULL
                        AND ItemESocial.CodVendes = 1017
                     ORDER BY AFPAI09.ID, movimento.id, ItemESocial.CodRubr"

                ' Code 1017 rows take vrRubr from BasesItemIR.MolestiaGrave, when above zero, for
                ' movement types 10, 11, 12 and 40.
                Dim listaInfoPerApurItensRemun_Irrf2 As List(Of S1200InfoPerApurItensRemun) = conn.Query(Of S1200InfoPerApurItensRemun)(
                                strSql).ToList

                strSql = "SELECT DISTINCT  
                        AFPAI09.CPF, 
                        AFPAI09.ID AS IDTrabalhador, 
                        afpai07.categoriaEsocial,
                        AFPAI09.CHAPA, 
                        Movimento.ID AS ideDmDev, 
                        Movimento.IDTipoCalculo, 
                        ItemESocial.CodRubr, 
                        ItemESocial.CodVendes AS ideTabRubr, 
                        NULL AS qtdRubr, 
                        NULL AS fatorRubr,                      
                        BasesItemIR.MolestiaGrave AS vrRubr,
                        0 AS indApurIR,
                        afpai07.CATEGORIA as categoria,
                         ItemESocial.CodIncFGTS,
                        ItemESocial.NatRubr
                    FROM AFPAI07
                    LEFT JOIN AFPAI09 
                        ON AFPAI07.CODEMP = AFPAI09.CODEMP
                       AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA
                       AND AFPAI07.CHAPA = AFPAI09.CHAPA
                    LEFT JOIN BasesItemIR 
                        ON AFPAI07.CODEMP = BasesItemIR.CODEMP
                       AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA
                       AND AFPAI07.ANO = BasesItemIR.ANO
                       AND AFPAI07.MES = BasesItemIR.MES
                       AND AFPAI07.CHAPA = BasesItemIR.CHAPA
                    LEFT JOIN ItemESocial 
                        ON BasesItemIR.CODEMP = ItemESocial.CodEmp
                       AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma
                       AND BasesItemIR.ANO = ItemESocial.Ano
                       AND BasesItemIR.MES = ItemESocial.Mes
                    LEFT JOIN Movimento 
                        ON Movimento.CodEmp = BasesItemIR.CODEMP
                       AND Movimento.CodFirma = BasesItemIR.CODFIRMA
                       AND Movimento.ANO = BasesItemIR.ANO
                       AND Movimento.Mes = BasesItemIR.MES
                       AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo
                       AND BasesItemIR.IdMovimento = Movimento.ID
                    WHERE AFPAI07.ANO = " & Ano & "
                        AND AFPAI07.MES = " & Mes & "
                        AND AFPAI07.TIPOPREV = 1
                        AND ( Movimento.IDTipoCalculo IN (20,21,22))
                        AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22)
                        AND BasesItemIR.MolestiaGrave > 0
                        AND AFPAI07.NaoGerarEsocial = 0
                        AND ItemESocial.Deletado IS NULL
                        AND ItemESocial.CodVendes = 1018
                     ORDER BY AFPAI09.ID, movimento.id, ItemESocial.CodRubr"

                ' Code 1018 rows use the same MolestiaGrave column for movement types 20, 21 and
                ' 22.
                Dim listaInfoPerApurItensRemun_Irrf2_13 As List(Of S1200InfoPerApurItensRemun) = conn.Query(Of S1200InfoPerApurItensRemun)(
                                strSql).ToList

                strSql = "SELECT DISTINCT  
                        AFPAI09.CPF, 
                        AFPAI09.ID AS IDTrabalhador, 
                        afpai07.categoriaEsocial,
                        AFPAI09.CHAPA, 
                        Movimento.ID AS ideDmDev, 
                        Movimento.IDTipoCalculo, 
                        ItemESocial.CodRubr, 
                        ItemESocial.CodVendes AS ideTabRubr, 
                        NULL AS qtdRubr, 
                        NULL AS fatorRubr,                      
                        BasesItemIR.DescontoSimp AS vrRubr,
                        0 AS indApurIR,
                        afpai07.CATEGORIA as categoria,                 
                        ItemESocial.CodIncFGTS,
                        ItemESocial.NatRubr
                    FROM AFPAI07
                    LEFT JOIN AFPAI09 
                        ON AFPAI07.CODEMP = AFPAI09.CODEMP
                       AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA
                       AND AFPAI07.CHAPA = AFPAI09.CHAPA
                    LEFT JOIN BasesItemIR 
                        ON AFPAI07.CODEMP = BasesItemIR.CODEMP
                       AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA
                       AND AFPAI07.ANO = BasesItemIR.ANO
                       AND AFPAI07.MES = BasesItemIR.MES
                       AND AFPAI07.CHAPA = BasesItemIR.CHAPA
                    LEFT JOIN ItemESocial 
                        ON BasesItemIR.CODEMP = ItemESocial.CodEmp
                       AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma
                       AND BasesItemIR.ANO = ItemESocial.Ano
                       AND BasesItemIR.MES = ItemESocial.Mes
                    LEFT JOIN Movimento 
                        ON Movimento.CodEmp = BasesItemIR.CODEMP
                       AND Movimento.CodFirma = BasesItemIR.CODFIRMA
                       AND Movimento.ANO = BasesItemIR.ANO
                       AND Movimento.Mes = BasesItemIR.MES
                       AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo
                       AND BasesItemIR.IdMovimento = Movimento.ID
                    WHERE AFPAI07.ANO = " & Ano & "
                        AND AFPAI07.MES = " & Mes & "
                        AND AFPAI07.TIPOPREV = 1
                        AND( Movimento.IDTipoCalculo IN (10, 11, 12, 40))
                        AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22)
                        AND BasesItemIR.DescontoSimp > 0
                        AND AFPAI07.NaoGerarEsocial = 0
                        AND ItemESocial.Deletado IS NULL
                        AND ItemESocial.CodVendes = 1019
                     ORDER BY AFPAI09.ID, movimento.id, ItemESocial.CodRubr"

                ' Code 1019 rows take vrRubr from BasesItemIR.DescontoSimp, when above zero, for
                ' movement types 10, 11, 12 and 40.
                Dim listaInfoPerApurItensRemun_Irrf3 As List(Of S1200InfoPerApurItensRemun) = conn.Query(Of S1200InfoPerApurItensRemun)(
                                strSql).ToList

                strSql = "SELECT DISTINCT  
                        AFPAI09.CPF, 
                        AFPAI09.ID AS IDTrabalhador, 
                        afpai07.categoriaEsocial,
                        AFPAI09.CHAPA, 
                        Movimento.ID AS ideDmDev, 
                        Movimento.IDTipoCalculo, 
                        ItemESocial.CodRubr, 
                        ItemESocial.CodVendes AS ideTabRubr, 
                        NULL AS qtdRubr, 
                        NULL AS fatorRubr,                      
                        BasesItemIR.DescontoSimp AS vrRubr,
                        0 AS indApurIR,
                        afpai07.CATEGORIA as categoria, 
                        ItemESocial.CodIncFGTS,
                       ItemESocial.NatRubr
                    FROM AFPAI07
                    LEFT JOIN AFPAI09 
                        ON AFPAI07.CODEMP = AFPAI09.CODEMP
                       AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA
                       AND AFPAI07.CHAPA = AFPAI09.CHAPA
                    LEFT JOIN BasesItemIR 
                        ON AFPAI07.CODEMP = BasesItemIR.CODEMP
                       AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA
                       AND AFPAI07.ANO = BasesItemIR.ANO
                       AND AFPAI07.MES = BasesItemIR.MES
                       AND AFPAI07.CHAPA = BasesItemIR.CHAPA
                    LEFT JOIN ItemESocial 
                        ON BasesItemIR.CODEMP = ItemESocial.CodEmp
                       AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma
                       AND BasesItemIR.ANO = ItemESocial.Ano
                       AND BasesItemIR.MES = ItemESocial.Mes
                    LEFT JOIN Movimento 
                        ON Movimento.CodEmp = BasesItemIR.CODEMP
                       AND Movimento.CodFirma = BasesItemIR.CODFIRMA
                       AND Movimento.ANO = BasesItemIR.ANO
                       AND Movimento.Mes = BasesItemIR.MES
                       AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo
                       AND BasesItemIR.IdMovimento = Movimento.ID
                    WHERE AFPAI07.ANO = " & Ano & "
                        AND AFPAI07.MES = " & Mes & "
                        AND AFPAI07.TIPOPREV = 1
                        AND ( Movimento.IDTipoCalculo IN (20,21,22))
                        AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22)
                        AND BasesItemIR.DescontoSimp > 0
                        AND AFPAI07.NaoGerarEsocial = 0
                        AND ItemESocial.Deletado IS NULL
                        AND ItemESocial.CodVendes = 1020
                     ORDER BY AFPAI09.ID, movimento.id, ItemESocial.CodRubr"

                ' Code 1020 rows take DescontoSimp for movement types 20, 21 and 22. This is the
                ' last of the six IRRF item sets.
                Dim listaInfoPerApurItensRemun_Irrf3_13 As List(Of S1200InfoPerApurItensRemun) = conn.Query(Of S1200InfoPerApurItensRemun)(
                                strSql).ToList


                ' All item rows in one list: salary, vacation, termination, both FGTS sets, then
                ' the six IRRF sets in code order. The loop filters this list by worker ID, cpf,
                ' ideDmDev and category. It also counts codRubr across the whole list, so an IRRF
                ' row sharing a codRubr with a salary row of the same movement counts as a repeat.
                Dim listaInfoPerApurItensRemun_InfoTrab As New List(Of S1200InfoPerApurItensRemun)
                listaInfoPerApurItensRemun_InfoTrab.AddRange(listaInfoPerApurItensRemun_InfoTrabSalario)
                listaInfoPerApurItensRemun_InfoTrab.AddRange(listaInfoPerApurItensRemun_InfoTrabFerias)
                listaInfoPerApurItensRemun_InfoTrab.AddRange(listaInfoPerApurItensRemun_InfoTrabRescisao)
                listaInfoPerApurItensRemun_InfoTrab.AddRange(listaInfoPerApurItensRemun_InfoTrabFgts)
                listaInfoPerApurItensRemun_InfoTrab.AddRange(listaInfoPerApurItensRemun_InfoTrabFgts13S)
                listaInfoPerApurItensRemun_InfoTrab.AddRange(listaInfoPerApurItensRemun_Irrf1)
                listaInfoPerApurItensRemun_InfoTrab.AddRange(listaInfoPerApurItensRemun_Irrf1_5)
                listaInfoPerApurItensRemun_InfoTrab.AddRange(listaInfoPerApurItensRemun_Irrf2)
                listaInfoPerApurItensRemun_InfoTrab.AddRange(listaInfoPerApurItensRemun_Irrf2_13)
                listaInfoPerApurItensRemun_InfoTrab.AddRange(listaInfoPerApurItensRemun_Irrf3)
                listaInfoPerApurItensRemun_InfoTrab.AddRange(listaInfoPerApurItensRemun_Irrf3_13)

                'GRAU DE EXPOSICAO 
                strSql = "SELECT  
                        DISTINCT AFPAI09.ID AS IDTrabalhador, 
                        AFPAI09.CHAPA, 
                        Movimento.id AS ideDmDev,
                    CASE
                        WHEN AFPAI07.OCORRENCIA = '00' OR AFPAI07.OCORRENCIA = '01' OR AFPAI07.OCORRENCIA = '05' THEN 1
                        WHEN AFPAI07.OCORRENCIA = '02' OR AFPAI07.OCORRENCIA = '06' THEN 2
                        WHEN AFPAI07.OCORRENCIA = '03' OR AFPAI07.OCORRENCIA = '07' THEN 3
                        WHEN AFPAI07.OCORRENCIA = '04' OR AFPAI07.OCORRENCIA = '08' THEN 4
                        ELSE NULL
                        END AS grauExp
                    FROM AFPAI07  
                    LEFT JOIN AFPAI09   
                      ON AFPAI07.CODEMP = AFPAI09.CODEMP   
                     AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA   
                     AND AFPAI07.CHAPA = AFPAI09.CHAPA   
                    LEFT JOIN AFPAI02   
                      ON AFPAI07.CODEMP = AFPAI02.CODEMP   
                     AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA   
                     AND AFPAI07.ANO = AFPAI02.ANO   
                     AND AFPAI07.MES = AFPAI02.MES   
                    LEFT JOIN AFPAI12   
                      ON AFPAI07.CODEMP = AFPAI12.CODEMP   
                     AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA   
                     AND AFPAI07.ANO = AFPAI12.ANO   
                     AND AFPAI07.MES = AFPAI12.MES   
                     AND AFPAI07.CHAPA = AFPAI12.CHAPA   
                    LEFT JOIN AFPAI16   
                      ON AFPAI07.CODEMP = AFPAI16.CODEMP   
                     AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA   
                     AND AFPAI07.ANO = AFPAI16.ANO   
                     AND AFPAI07.MES = AFPAI16.MES   
                     AND AFPAI07.CHAPA = AFPAI16.CHAPA   
                    left JOIN ItemESocial   
                      ON AFPAI12.CODEMP = ItemESocial.CodEmp   
                     AND AFPAI12.CODFIRMA = ItemESocial.CodFirma   
                     AND AFPAI12.ANO = ItemESocial.Ano   
                     AND AFPAI12.MES = ItemESocial.Mes   
                     AND AFPAI12.CODVENDES = ItemESocial.CodVendes   
                     AND AFPAI16.CODEMP = ItemESocial.CodEmp   
                     AND AFPAI16.CODFIRMA = ItemESocial.CodFirma   
                     AND AFPAI16.ANO = ItemESocial.Ano   
                     AND AFPAI16.MES = ItemESocial.Mes   
                     AND AFPAI16.CODVENDES = ItemESocial.CodVendes   
                    INNER JOIN Movimento   
                      ON Movimento.CodEmp = AFPAI07.CODEMP   
                     AND Movimento.CodFirma = AFPAI07.CODFIRMA   
                     AND Movimento.ANO = AFPAI07.ANO   
                     AND Movimento.Mes = AFPAI07.MES   
                    WHERE( AFPAI07.ANO = " & Ano & "   
                     AND AFPAI07.MES = " & Mes & ") 
                     AND AFPAI07.TIPOPREV = 1   
                     AND AFPAI09.ID  is not NULL
                    ORDER BY AFPAI09.ID, movimento.id"

                ' Exposure degree per worker and movement. OCORRENCIA '00', '01' or '05' gives 1;
                ' '02' or '06' gives 2; '03' or '07' gives 3; '04' or '08' gives 4; anything else
                ' gives NULL. So '06' yields 2. Movimento is INNER JOINed on company, firm, year
                ' and month only, which pairs every movement of the month with the worker's
                ' OCORRENCIA. Rows without AFPAI09.ID are dropped.
                Dim listaGrauExp As List(Of S1200RemunPerApur) = conn.Query(Of S1200RemunPerApur)(
                                strSql).ToList

                'FGTS 
                strSql = "SELECT 
                      DISTINCT AFPAI09.ID AS IDTrabalhador, 
                      AFPAI09.CHAPA, 
                      CAST(Movimento.id as nvarchar(255)) + '|FGTS' AS ideDmDev,
                    CASE
                    WHEN AFPAI07.OCORRENCIA = '00' OR AFPAI07.OCORRENCIA = '01' OR AFPAI07.OCORRENCIA = '05' THEN 1
                    WHEN AFPAI07.OCORRENCIA = '02' OR AFPAI07.OCORRENCIA = '06' THEN 2
                    WHEN AFPAI07.OCORRENCIA = '03' OR AFPAI07.OCORRENCIA = '07' THEN 3
                    WHEN AFPAI07.OCORRENCIA = '04' OR AFPAI07.OCORRENCIA = '08' THEN 4
                    ELSE NULL
                    END AS grauExp
                  FROM AFPAI07
                  LEFT JOIN AFPAI09 
                     ON AFPAI09.CODEMP = AFPAI07.CODEMP
                    AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA
                    AND AFPAI09.CHAPA = AFPAI07.CHAPA
                  LEFT JOIN AFPAI06
                     ON AFPAI07.CODEMP = AFPAI06.CODEMP
                    AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA
                    AND AFPAI07.ANO = AFPAI06.ANO
                    AND AFPAI07.MES = AFPAI06.MES
                    AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN
                  INNER JOIN VALORES 
                     ON AFPAI07.CODEMP = VALORES.CODEMP
                    AND AFPAI07.CODFIRMA = VALORES.CODFIRMA
                    AND AFPAI07.ANO = VALORES.ANO
                    AND AFPAI07.MES = VALORES.MES
                    AND AFPAI07.CHAPA = VALORES.CHAPA
                  LEFT JOIN Movimento
                     ON VALORES.CODEMP = Movimento.CodEmp
                    AND VALORES.CODFIRMA = Movimento.CODFIRMA
                    AND VALORES.ANO = Movimento.ANO
                    AND VALORES.MES = Movimento.Mes
                    AND VALORES.MOVTO = Movimento.MOVTO
                  LEFT JOIN ItemESocial
                    ON AFPAI07.CODEMP = ItemESocial.CodEmp
                   AND AFPAI07.CODFIRMA = ItemESocial.CODFIRMA
                   AND AFPAI07.ANO = ItemESocial.ANO
                   AND AFPAI07.MES = ItemESocial.MES
                   AND ItemESocial.CodVendes IN (1013) 
                   AND Movimento.IDTipoCalculo NOT IN (21)
                 WHERE AFPAI07.ANO = " & Ano & "
                   AND AFPAI07.MES = " & Mes & "
                   AND VALORES.TIPOPREV = 2
                   AND VALORES.BASEFGTS > 0
                   AND AFPAI07.NaoGerarEsocial = 0
                   AND AFPAI06.Regime = 1
                   AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22)
                   AND AFPAI07.CategoriaEsocial " &
                              "IN ( 301, 302, 303, 304, 306, 307, 309, 310, 312, 401, 410)"

                ' FGTS exposure rows use the '|FGTS' key so they line up with FGTS remuneration
                ' keys. The ItemESocial join, including its IDTipoCalculo test, is a LEFT join
                ' with no matching WHERE condition, so it does not restrict which rows appear.
                Dim listaGrauExp_Fgts As List(Of S1200RemunPerApur) = conn.Query(Of S1200RemunPerApur)(
                             strSql).ToList

                strSql = "SELECT DISTINCT
                            AFPAI09.ID as IDTrabalhador,
                            AFPAI03.CODVENDES as ideTabRubr,
                            AFPAI03.natRubr,
                       AFPAI03.eConsignadoBanco as instFinanc, 
                       AFWAI07.ContratoConsignado as nrDoc 
                        FROM AFPAI07 
                        LEFT JOIN AFPAI09 
                            ON AFPAI09.CODEMP = AFPAI07.CODEMP 
                            AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA 
                            AND AFPAI09.CHAPA = AFPAI07.CHAPA 
                        LEFT JOIN AFPAI03 
                            ON AFPAI07.CODEMP = AFPAI03.CODEMP 
                            AND AFPAI07.CODFIRMA = AFPAI03.CODFIRMA 
                            AND AFPAI07.ANO = AFPAI03.ANO 
                            AND AFPAI07.MES = AFPAI03.MES 
                        LEFT JOIN AFWAI07 
                            on AFWAI07.CODEMP = AFPAI07.CODEMP 
                            AND AFWAI07.CODFIRMA = AFPAI07.CODFIRMA 
                            AND AFWAI07.ANO = AFPAI07.ANO  
                            AND AFWAI07.MES = AFPAI07.MES 
                            AND AFWAI07.CHAPA = AFPAI07.CHAPA 
                            AND AFWAI07.CODVENDES = AFPAI03.CODVENDES 
                        WHERE AFPAI07.ANO = " & Ano & " 
                        and AFPAI07.MES = " & Mes & " 
                        and AFPAI03.natRubr = 9253 " &
                        "AND ISNULL(AFWAI07.ContratoConsignado,'') <> ''"

                ' Consigned-deduction data: worker ID, AFPAI03 code, natRubr, bank and contract
                ' number for codes with natRubr 9253. Rows are kept only when ContratoConsignado
                ' is neither NULL nor empty; ISNULL turns NULL into '' before the comparison.
                ' AFWAI07 must match on worker and code for a row to pass that test.
                Dim listaConsignado = conn.Query(Of S1200InfoPerApurItensRemunDescFolha)(
                             strSql).ToList

                ' Exposure rows from both sources in one list. The loop reads exactly one grauExp
                ' from it per worker ID and ideDmDev.
                Dim listaGrauExpDistinct As New List(Of S1200RemunPerApur)
                listaGrauExpDistinct.AddRange(listaGrauExp)
                listaGrauExpDistinct.AddRange(listaGrauExp_Fgts)

                'ITENS LOOP
                For Each itemLista In listaDistinctCpfIrrfSalario

                    ' A new root object per merged CPF. It is added to the result only if it ends
                    ' with at least one demonstration. indApuracao is set to 1 for every worker,
                    ' and perApur is the padded period computed before the queries.
                    Dim obj1200 As New S1200Mapping
                    obj1200.cpf = itemLista.cpf
                    ' BuscaNomeFolhaCpf here, and RetornaIndMvFuncionario just after, are called
                    ' once per CPF in the loop. Both run after all the bulk queries have finished.
                    obj1200.nome = BuscaNomeFolhaCpf(itemLista.cpf)
                    obj1200.indApuracao = 1
                    obj1200.perApur = perApur

                    obj1200.indMV = RetornaIndMvFuncionario(itemLista.cpf)

                    ' Other-employer rows are attached only when indMV, passed through
                    ' IntegerToString, yields a non-empty string. Otherwise listaRemunOutrEmpr is
                    ' never assigned for this worker.
                    If Not String.IsNullOrEmpty(obj1200.indMV.IntegerToString) Then

                        'OUTRAS EMPRESAS
                        Dim listaRemunOutrEmprResp As New List(Of S1200RemunOutrEmpr)

                        ' Scans the full other-employer list and copies each row whose cpf equals
                        ' this worker's, in query order. Only tpInsc, nrInsc, codCateg and
                        ' vlrRemunOE are carried into the new objects.
                        For Each itemRemOutrEmp In listaRemunOutrEmpr

                            'PK
                            If itemRemOutrEmp.cpf = itemLista.cpf Then

                                Dim objRemunOutrEmp As New S1200RemunOutrEmpr

                                objRemunOutrEmp.tpInsc = itemRemOutrEmp.tpInsc
                                objRemunOutrEmp.nrInsc = itemRemOutrEmp.nrInsc
                                objRemunOutrEmp.codCateg = itemRemOutrEmp.codCateg
                                objRemunOutrEmp.vlrRemunOE = itemRemOutrEmp.vlrRemunOE

                                listaRemunOutrEmprResp.Add(objRemunOutrEmp)

                            End If
                        Next

                        ' Assigned even when no row matched. A worker with a non-empty indMV and
                        ' no tbinssemp rows therefore gets an empty list.
                        obj1200.listaRemunOutrEmpr = listaRemunOutrEmprResp

                    End If

                    'DEV
                    Dim listaDmDev As New List(Of S1200Dmdev)

                    ' Visits only this CPF's demonstration keys, in the combined order salary,
                    ' vacation, termination, FGTS. listaDmDev, created just before, gathers the
                    ' demonstrations kept for this worker.
                    For Each itemDev In listaDistinctDev.Where(Function(x) x.cpf = itemLista.cpf).ToList

                        If obj1200.cpf = itemDev.cpf Then

                            ' Skips a key already kept for this worker. The test compares cpf and
                            ' ideDmDev joined into one string, so 57 and "57|FGTS" remain
                            ' distinct. A second 57 coming from another group, or with another
                            ' codCateg, is dropped, and the first one's codCateg stays.
                            If listaDmDev.Where(Function(x) x.cpf + x.ideDmDev = itemDev.cpf + itemDev.ideDmDev).Count = 0 Then


                                'INFO PER APUR IDE ESTAB LOT
                                Dim listaInfoPerApurIdeEstabLot As New List(Of S1200InfoPerApurIdeEstabLot)

                                ' The establishment list created just before and the remuneration
                                ' list created just after are both new for each kept key. Nothing
                                ' carries over from one demonstration to the next.
                                Dim objDmDev As New S1200Dmdev
                                objDmDev.cpf = itemLista.cpf
                                objDmDev.ideDmDev = itemDev.ideDmDev
                                objDmDev.codCateg = itemDev.codCateg
                                ' dtPgto comes from BuscaMovimento called with ideDmDev itself.
                                ' For FGTS keys the argument includes the '|FGTS' suffix.
                                objDmDev.dtPgto = BuscaMovimento(objDmDev.ideDmDev)

                                ' Created once per demonstration and shared by every establishment
                                ' object built for it. Entries added while matching one
                                ' establishment row remain in place for the rest of this
                                ' demonstration.
                                Dim listaRemunPerApur As New List(Of S1200RemunPerApur)

                                If obj1200.cpf = itemLista.cpf And objDmDev.ideDmDev = itemDev.ideDmDev And
                                  listaInfoPerApurIdeEstabLot.Where(Function(x) x.cpf = objDmDev.cpf And x.ideDmDev = objDmDev.ideDmDev).Count = 0 Then

                                    ' Walks every combined establishment row, not only this
                                    ' worker's rows. The If below does the filtering.
                                    For Each itemInfoTrab In listaInfoPerApurIdeEstabLot_InfoTrab

                                        ' An establishment row belongs to this demonstration when
                                        ' cpf, ideDmDev and category all match. The extra check on
                                        ' a concatenated cpf, ideDmDev and category string stops
                                        ' further matching rows once one has been kept. An FGTS
                                        ' key can only meet '|FGTS' rows, because both sides come
                                        ' from the same key form.
                                        If itemInfoTrab.cpf = objDmDev.cpf And
                                            objDmDev.ideDmDev = itemInfoTrab.ideDmDev And
                                            objDmDev.codCateg = itemInfoTrab.categoriaEsocial And
                                            listaInfoPerApurIdeEstabLot.Where(Function(x) x.cpf & x.ideDmDev & x.categoriaEsocial =
                                                                                          objDmDev.cpf & objDmDev.ideDmDev & objDmDev.codCateg).Count = 0 Then

                                            'PK
                                            Dim objInfoTrab As New S1200InfoPerApurIdeEstabLot
                                            ' cpf comes from the loop's worker and ideDmDev from
                                            ' the demonstration key. IDTrabalhador, category,
                                            ' inscription, lotação and qtdDiasAv are copied from
                                            ' the matched establishment row.
                                            objInfoTrab.cpf = itemLista.cpf
                                            objInfoTrab.IDTrabalhador = itemInfoTrab.IDTrabalhador
                                            objInfoTrab.categoriaEsocial = itemInfoTrab.categoriaEsocial
                                            objInfoTrab.ideDmDev = itemDev.ideDmDev
                                            objInfoTrab.tpInsc = itemInfoTrab.tpInsc
                                            objInfoTrab.nrInsc = itemInfoTrab.nrInsc
                                            objInfoTrab.codLotacao = itemInfoTrab.codLotacao
                                            objInfoTrab.qtdDiasAv = itemInfoTrab.qtdDiasAv

                                            'itens de remun
                                            For Each itemRemun In listaRemunPerApur_InfoTrab

                                                ' Remuneration rows attach by category, cpf and
                                                ' ideDmDev. IDTrabalhador is not compared, so when
                                                ' one CPF has two worker IDs, the first row met in
                                                ' the combined order supplies the worker ID used
                                                ' afterwards.
                                                If objInfoTrab.categoriaEsocial = itemRemun.codCateg And
                                                itemRemun.cpf = objInfoTrab.cpf And
                                                itemRemun.ideDmDev = objInfoTrab.ideDmDev Then

                                                    ' At most one remuneration per cpf, ideDmDev and
                                                    ' category goes into the shared list. Later matching
                                                    ' rows, such as the same movement returned by more
                                                    ' than one remuneration query, are ignored.
                                                    If obj1200.cpf = itemRemun.cpf And objDmDev.ideDmDev = itemRemun.ideDmDev And
                                                       itemRemun.codCateg = objInfoTrab.categoriaEsocial And
                                                       listaRemunPerApur.Where(Function(x) x.cpf = itemLista.cpf And x.ideDmDev = objDmDev.ideDmDev And x.codCateg = itemRemun.codCateg).Count = 0 Then
                                                        'PK

                                                        Dim objRemunPerApur As New S1200RemunPerApur
                                                        ' This IDTrabalhador decides which item rows and
                                                        ' which exposure degree are attached, because both
                                                        ' lookups below filter on it.
                                                        objRemunPerApur.IDTrabalhador = itemRemun.IDTrabalhador
                                                        objRemunPerApur.ideDmDev = itemRemun.ideDmDev
                                                        objRemunPerApur.matricula = itemRemun.matricula

                                                        ' Collects the items for this one remuneration. It
                                                        ' becomes the remuneration's item list even if it
                                                        ' stays empty.
                                                        Dim listaInfoPerApurItensRemunFiltro As New List(Of S1200InfoPerApurItensRemun)

                                                        ' Scans the full item list for rows with this worker
                                                        ' ID, cpf, ideDmDev and the demonstration's
                                                        ' category. IRRF and FGTS item rows take part
                                                        ' alongside the regular rubric rows.
                                                        For Each it In listaInfoPerApurItensRemun_InfoTrab

                                                            If it.IDTrabalhador = objRemunPerApur.IDTrabalhador And it.cpf = obj1200.cpf And it.ideDmDev = objRemunPerApur.ideDmDev And
                                                            objDmDev.codCateg = it.categoriaEsocial Then

                                                                ' qtdRubrica counts rows across the whole item list
                                                                ' with this cpf, ideDmDev and codRubr, ignoring
                                                                ' worker ID and category. A count of exactly 1
                                                                ' copies the row directly; a higher count switches
                                                                ' to the repeated-rubric handling further down.
                                                                Dim qtdRubrica = listaInfoPerApurItensRemun_InfoTrab.Where(Function(x) x.cpf = objDmDev.cpf And x.ideDmDev = objDmDev.ideDmDev And x.codRubr = it.codRubr).Count

                                                                If qtdRubrica = 1 Then

                                                                    ' A new object is built rather than adding the row
                                                                    ' itself, so the list it came from keeps its
                                                                    ' original values.
                                                                    Dim objInfoPerApurItensRemun As New S1200InfoPerApurItensRemun
                                                                    objInfoPerApurItensRemun.IDTrabalhador = it.IDTrabalhador
                                                                    objInfoPerApurItensRemun.ideDmDev = it.ideDmDev
                                                                    objInfoPerApurItensRemun.codRubr = it.codRubr
                                                                    objInfoPerApurItensRemun.ideTabRubr = it.ideTabRubr
                                                                    ' qtdRubr, fatorRubr and vrRubr go through
                                                                    ' FormatDecimalPlaces(2) on every path that copies
                                                                    ' an item: here, and when a 5001 or 5002 row is
                                                                    ' chosen for a repeated rubric.
                                                                    objInfoPerApurItensRemun.qtdRubr = it.qtdRubr.FormatDecimalPlaces(2)
                                                                    objInfoPerApurItensRemun.fatorRubr = it.fatorRubr.FormatDecimalPlaces(2)
                                                                    objInfoPerApurItensRemun.vrRubr = it.vrRubr.FormatDecimalPlaces(2)
                                                                    objInfoPerApurItensRemun.indApurIR = it.indApurIR
                                                                    objInfoPerApurItensRemun.natRubr = it.natRubr
                                                                    'Primeira Insercao

                                                                    If it.natRubr = "9253" Then
                                                                        ' For natRubr "9253", consigned data is looked up by
                                                                        ' worker ID and ideTabRubr. The Count and the
                                                                        ' FirstOrDefault use the same predicate, so
                                                                        ' existeFolha2 holds a row whenever the count is
                                                                        ' positive.
                                                                        Dim existeFolha = listaConsignado.Where(Function(x)
                                                                                                                    Return x.IDTrabalhador = it.IDTrabalhador AndAlso x.ideTabRubr = it.ideTabRubr
                                                                                                                End Function).Count

                                                                        If existeFolha > 0 Then

                                                                            Dim existeFolha2 = listaConsignado.Where(Function(x)
                                                                                                                         Return x.IDTrabalhador = it.IDTrabalhador AndAlso x.ideTabRubr = it.ideTabRubr
                                                                                                                     End Function).FirstOrDefault

                                                                            ' The deduction detail always gets tpDesc 1 and an
                                                                            ' empty observacao; instFinanc and nrDoc come from
                                                                            ' the first consigned row found.
                                                                            objInfoPerApurItensRemun.descFolha = New S1200InfoPerApurItensRemunDescFolha()
                                                                            objInfoPerApurItensRemun.descFolha.tpDesc = 1
                                                                            objInfoPerApurItensRemun.descFolha.instFinanc = existeFolha2.instFinanc
                                                                            objInfoPerApurItensRemun.descFolha.nrDoc = existeFolha2.nrDoc
                                                                            objInfoPerApurItensRemun.descFolha.observacao = ""
                                                                        End If
                                                                    End If


                                                                    ' Added whether or not consigned data was found.
                                                                    ' Without a match, descFolha is not assigned on this
                                                                    ' object.
                                                                    listaInfoPerApurItensRemunFiltro.Add(objInfoPerApurItensRemun)

                                                                ElseIf qtdRubrica > 1 Then

                                                                    Dim objInfoPerApurItensRemun As S1200InfoPerApurItensRemun
                                                                    ' Repeated rubric. itemRubrica gathers every item
                                                                    ' row for this cpf and ideDmDev, from all groups and
                                                                    ' with any codRubr.
                                                                    Dim itemRubrica = (From rubric In listaInfoPerApurItensRemun_InfoTrab
                                                                                       Where rubric.cpf = itemLista.cpf And rubric.ideDmDev = objDmDev.ideDmDev).ToList

                                                                    ' The categoria values of those rows must reduce to
                                                                    ' one distinct value. SingleOrDefault throws on two
                                                                    ' or more, which sends the whole method to the Catch
                                                                    ' with an empty result. For example, categoria 12
                                                                    ' and 12 give 12, while 12 and 20 throw.
                                                                    Dim categoriaEsocial As Integer =
                                                                            itemRubrica.Select(Function(x)
                                                                                                   Return x.categoria
                                                                                               End Function).Distinct.
                                                                                                    SingleOrDefault

                                                                    ' Categories 20, 12, 19, 2 and 21 take this
                                                                    ' demonstration's codRubr "5001" row; every other
                                                                    ' category takes a "5002" row. The row added is the
                                                                    ' 5001 or 5002 one, not the repeated row. Example:
                                                                    ' codRubr 1000 appears twice in demonstration 57
                                                                    ' with category 12. The first 5001 row of 57 is
                                                                    ' added once, and both 1000 rows are left out.
                                                                    If categoriaEsocial = 20 Or
                                                                       categoriaEsocial = 12 Or
                                                                       categoriaEsocial = 19 Or
                                                                       categoriaEsocial = 2 Or
                                                                       categoriaEsocial = 21 Then

                                                                        objInfoPerApurItensRemun =
                                                                        itemRubrica.Where(Function(x) x.cpf = itemLista.cpf And x.ideDmDev = objDmDev.ideDmDev And
                                                                                                      x.codRubr = "5001").FirstOrDefault

                                                                        ' existe counts 5001 rows already added for this
                                                                        ' ideDmDev. However many repeated rubrics reach this
                                                                        ' branch, the 5001 row enters the filtered list at
                                                                        ' most once per demonstration. If the demonstration
                                                                        ' has no 5001 row, nothing is added.
                                                                        Dim existe = listaInfoPerApurItensRemunFiltro.Where(Function(x) x.ideDmDev = it.ideDmDev And
                                                                                                                 x.codRubr = "5001").Count

                                                                        If existe = 0 AndAlso objInfoPerApurItensRemun IsNot Nothing Then
                                                                            ' The copy takes every value from the chosen 5001
                                                                            ' row except natRubr, which comes from the repeated
                                                                            ' row that triggered this branch.
                                                                            Dim objInfoPerApurItensRemun1 As New S1200InfoPerApurItensRemun
                                                                            objInfoPerApurItensRemun1.IDTrabalhador = objInfoPerApurItensRemun.IDTrabalhador
                                                                            objInfoPerApurItensRemun1.ideDmDev = objInfoPerApurItensRemun.ideDmDev
                                                                            objInfoPerApurItensRemun1.codRubr = objInfoPerApurItensRemun.codRubr
                                                                            objInfoPerApurItensRemun1.ideTabRubr = objInfoPerApurItensRemun.ideTabRubr
                                                                            objInfoPerApurItensRemun1.qtdRubr = objInfoPerApurItensRemun.qtdRubr.FormatDecimalPlaces(2)
                                                                            objInfoPerApurItensRemun1.fatorRubr = objInfoPerApurItensRemun.fatorRubr.FormatDecimalPlaces(2)
                                                                            objInfoPerApurItensRemun1.vrRubr = objInfoPerApurItensRemun.vrRubr.FormatDecimalPlaces(2)
                                                                            objInfoPerApurItensRemun1.indApurIR = objInfoPerApurItensRemun.indApurIR
                                                                            objInfoPerApurItensRemun1.natRubr = it.natRubr

                                                                            ' On this path the consigned lookup matches on
                                                                            ' worker ID only. The worker's first consigned row
                                                                            ' is used whatever its ideTabRubr.
                                                                            If it.natRubr = "9253" Then
                                                                                Dim existeFolha = listaConsignado.Where(Function(x)
                                                                                                                            Return x.IDTrabalhador = it.IDTrabalhador
                                                                                                                        End Function).Count

                                                                                If existeFolha > 0 Then

                                                                                    Dim existeFolha2 = listaConsignado.Where(Function(x)
                                                                                                                                 Return x.IDTrabalhador = it.IDTrabalhador
                                                                                                                             End Function).FirstOrDefault

                                                                                    ' Filled the same way as for a single rubric: tpDesc
                                                                                    ' 1, the bank and contract number from the consigned
                                                                                    ' row, and an empty observacao.
                                                                                    objInfoPerApurItensRemun1.descFolha = New S1200InfoPerApurItensRemunDescFolha()
                                                                                    objInfoPerApurItensRemun1.descFolha.tpDesc = 1
                                                                                    objInfoPerApurItensRemun1.descFolha.instFinanc = existeFolha2.instFinanc
                                                                                    objInfoPerApurItensRemun1.descFolha.nrDoc = existeFolha2.nrDoc
                                                                                    objInfoPerApurItensRemun1.descFolha.observacao = ""
                                                                                End If
                                                                            End If

                                                                            ' Adds the 5001 copy. Further repeated rubrics of
                                                                            ' the same demonstration then find it through existe
                                                                            ' and add nothing.
                                                                            listaInfoPerApurItensRemunFiltro.Add(objInfoPerApurItensRemun1)

                                                                        End If

                                                                    Else

                                                                        ' itemRubrica already holds only this cpf and
                                                                        ' ideDmDev, so filtering on cpf and "5002" picks the
                                                                        ' first 5002 row of this demonstration, in combined
                                                                        ' item order.
                                                                        objInfoPerApurItensRemun =
                                                                        itemRubrica.Where(Function(x) x.cpf = itemLista.cpf And
                                                                                                      x.codRubr = "5002").FirstOrDefault

                                                                        ' Same guard as for 5001: at most one 5002 row per
                                                                        ' ideDmDev, and none when the demonstration has no
                                                                        ' 5002 row.
                                                                        Dim existeObj = listaInfoPerApurItensRemunFiltro.Where(Function(x) it.ideDmDev = x.ideDmDev And
                                                                                                                    x.codRubr = "5002").Count

                                                                        If existeObj = 0 AndAlso objInfoPerApurItensRemun IsNot Nothing Then


                                                                            ' Built like the 5001 copy, with formatted values
                                                                            ' from the 5002 row and natRubr taken from the
                                                                            ' repeated row.
                                                                            Dim objInfoPerApurItensRemun1 As New S1200InfoPerApurItensRemun
                                                                            objInfoPerApurItensRemun1.IDTrabalhador = objInfoPerApurItensRemun.IDTrabalhador
                                                                            objInfoPerApurItensRemun1.ideDmDev = objInfoPerApurItensRemun.ideDmDev
                                                                            objInfoPerApurItensRemun1.codRubr = objInfoPerApurItensRemun.codRubr
                                                                            objInfoPerApurItensRemun1.ideTabRubr = objInfoPerApurItensRemun.ideTabRubr
                                                                            objInfoPerApurItensRemun1.qtdRubr = objInfoPerApurItensRemun.qtdRubr.FormatDecimalPlaces(2)
                                                                            objInfoPerApurItensRemun1.fatorRubr = objInfoPerApurItensRemun.fatorRubr.FormatDecimalPlaces(2)
                                                                            objInfoPerApurItensRemun1.vrRubr = objInfoPerApurItensRemun.vrRubr.FormatDecimalPlaces(2)
                                                                            objInfoPerApurItensRemun1.indApurIR = objInfoPerApurItensRemun.indApurIR
                                                                            objInfoPerApurItensRemun1.natRubr = it.natRubr

                                                                            ' The consigned lookup matches on worker ID only,
                                                                            ' exactly as in the 5001 branch.
                                                                            If it.natRubr = "9253" Then
                                                                                Dim existeFolha = listaConsignado.Where(Function(x)
                                                                                                                            Return x.IDTrabalhador = it.IDTrabalhador
                                                                                                                        End Function).Count

                                                                                If existeFolha > 0 Then

                                                                                    Dim existeFolha2 = listaConsignado.Where(Function(x)
                                                                                                                                 Return x.IDTrabalhador = it.IDTrabalhador
                                                                                                                             End Function).FirstOrDefault

                                                                                    ' Same deduction detail as the other paths: tpDesc
                                                                                    ' 1, an empty observacao, and the bank and contract
                                                                                    ' number of the worker's first consigned row.
                                                                                    objInfoPerApurItensRemun1.descFolha = New S1200InfoPerApurItensRemunDescFolha()
                                                                                    objInfoPerApurItensRemun1.descFolha.tpDesc = 1
                                                                                    objInfoPerApurItensRemun1.descFolha.instFinanc = existeFolha2.instFinanc
                                                                                    objInfoPerApurItensRemun1.descFolha.nrDoc = existeFolha2.nrDoc
                                                                                    objInfoPerApurItensRemun1.descFolha.observacao = ""
                                                                                End If
                                                                            End If

                                                                            ' Adds the 5002 copy. Later repeated rubrics of this
                                                                            ' demonstration then find it through existeObj.
                                                                            listaInfoPerApurItensRemunFiltro.Add(objInfoPerApurItensRemun1)

                                                                        End If

                                                                    End If

                                                                End If

                                                            End If
                                                        Next

                                                        'GRAU DE EXPOSICAO
                                                        objRemunPerApur.grauExp = listaGrauExpDistinct.Where(Function(x) x.IDTrabalhador.Equals(itemRemun.IDTrabalhador) AndAlso x.ideDmDev = itemRemun.ideDmDev).DefaultIfEmpty(New S1200RemunPerApur).SingleOrDefault.grauExp

                                                        ' grauExp, set just before, is the single
                                                        ' listaGrauExpDistinct row for this worker ID and
                                                        ' ideDmDev. When there is none, DefaultIfEmpty
                                                        ' supplies a fresh S1200RemunPerApur, and its
                                                        ' grauExp is used. Two rows with different grades
                                                        ' for the same pair make SingleOrDefault throw,
                                                        ' ending in the Catch.
                                                        objRemunPerApur.listaInfoPerApurItensRemun = listaInfoPerApurItensRemunFiltro
                                                        ' Goes into the shared list for this demonstration.
                                                        ' The guard on cpf, ideDmDev and category keeps any
                                                        ' later matching remuneration row out.
                                                        listaRemunPerApur.Add(objRemunPerApur)

                                                    End If

                                                End If

                                            Next

                                            ' Assigned before the emptiness check. Every
                                            ' establishment row reaching this point has the same
                                            ' cpf, ideDmDev and category, so the remuneration step
                                            ' gives the same outcome for each, and in effect the
                                            ' first matching row is the one kept.
                                            objInfoTrab.listaRemunPerApur = listaRemunPerApur

                                            ' An establishment is kept only when its remuneration
                                            ' list has at least one entry, which in turn needs a
                                            ' matching remuneration row. Item rows are not
                                            ' required.
                                            If listaRemunPerApur.Count > 0 Then

                                                If listaInfoPerApurIdeEstabLot.Where(Function(x) x.cpf = itemDev.cpf And x.ideDmDev = itemDev.ideDmDev And
                                                                             x.categoriaEsocial = itemDev.codCateg).Count = 0 Then
                                                    ' Once this is added, the concatenated-key check in
                                                    ' the matching condition rejects every later
                                                    ' establishment row. Each demonstration therefore
                                                    ' ends with at most one establishment object.
                                                    listaInfoPerApurIdeEstabLot.Add(objInfoTrab)
                                                End If

                                            End If

                                        End If

                                    Next

                                End If

                                ' A demonstration enters the worker's list only if it kept an
                                ' establishment. Keys present in the dev lists but absent from the
                                ' establishment or remuneration results are dropped here. One
                                ' example is keys excluded by the TIPMOVTO filter those queries
                                ' apply.
                                If listaInfoPerApurIdeEstabLot.Count > 0 Then

                                    objDmDev.listaInfoPerApurIdeEstabLot = listaInfoPerApurIdeEstabLot

                                    ' listaDmDev is the list the duplicate-key test checks, so a
                                    ' later key with the same cpf and ideDmDev is skipped only
                                    ' after this one has been kept.
                                    listaDmDev.Add(objDmDev)

                                End If

                            End If

                        End If

                    Next

                    ' Assigned even when empty. The count test that follows decides whether the
                    ' worker appears in the result at all.
                    obj1200.listaDmDev = listaDmDev

                    If obj1200.listaDmDev.Count >= 1 Then
                        ' Only workers with at least one demonstration are returned. CPFs from the
                        ' two initial queries whose keys never link to establishment and
                        ' remuneration rows are dropped without any message.
                        listaCalculoMensal.Add(obj1200)
                    End If


                Next


            End Using
            ' Returned after the Using block has disposed the connection. The list may be empty
            ' when no worker qualified for the period.
            Return listaCalculoMensal
        Catch ex As Exception
            ' Any exception is shown to the user with its full text in a modal MsgBox, which
            ' blocks until it is closed. The method then returns an empty list, the same result as
            ' a period with no qualifying workers.
            MsgBox(ex.ToString)
            Return New List(Of S1200Mapping)
        End Try

    End Function


#End Region

End Class
