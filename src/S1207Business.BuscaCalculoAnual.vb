Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.Serialization
Imports BraleLio.Xml
Imports Dapper

Partial Public Class S1207Business


#Region "Obter Dados"

    ''' <summary>
    ''' Builds one record per qualifying worker for the month in [Shared].Ano and [Shared].Mes.
    ''' Statements (ideDmDev) sit under the worker, establishments under each statement, and items
    ''' under each establishment, with absence deductions offset against 1015/1016 items. An empty
    ''' list comes back both when nothing qualifies and when any step fails.
    ''' </summary>
    Public Function BuscaCalculoAnual() As List(Of S1207Mapping)
        ' Every query and the whole nested build sit inside this one Try. An exception at any
        ' depth therefore discards all workers built so far, not just the worker or statement
        ' being processed. That includes a SingleOrDefault over several matches, a CDbl over
        ' non-numeric text, or a failing helper call such as BuscaNome or BuscaMovimento.
        Try
            ' One connection from Connection().banco serves every bulk query below. The Using
            ' disposes it both on the normal Return at the end and when an exception leaves for
            ' the Catch.
            Using conn = New Connection().banco
                ' This accumulates the result: one entry per row of the worker query, in that
                ' query's cpf order.
                Dim Usarioslista1207lista As New List(Of S1207Mapping)()

                ' This is the year and two-digit month as text, so Mes "7" gives Ano followed by
                ' "-07". The queries themselves take Ano and Mes as separate integers through
                ' parametros.
                Dim _data As String = ([Shared].Ano & "-") + ([Shared].Mes).PadLeft(2, "0")

                ' All queries filter on both Ano and Mes, so only that one month is read. CInt
                ' throws on a non-numeric Ano or Mes, and the Catch then returns an empty list.
                Dim parametros = New With {.Ano = CInt([Shared].Ano), .Mes = CInt([Shared].Mes)}

                ' A worker needs a non-deleted TrabalhadorBeneficioPrevidenciario row (inner
                ' join), must not have PensaoJudicial 'S', and must have a calculation-type-21
                ' Movimento in the month. The Movimento filter in WHERE makes that left join act
                ' as an inner join. Only cpf is selected, and later steps match on it; ORDER BY
                ' cpf sets the output order.
                Dim BuscaTrabalhadores As String =
                    "SELECT DISTINCT afpai09.CPF AS cpf FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI07.CODEMP = ItemESocial.CODEMP AND AFPAI07.CODFIRMA = ItemESocial.CODFIRMA AND AFPAI07.ANO = ItemESocial.ANO AND AFPAI07.MES = ItemESocial.MES LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND Movimento.Movto = AFPAI16.MOVTO INNER JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND TrabalhadorBeneficioPrevidenciario.CODFIRMA = AFPAI07.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ano = @Ano AND AFPAI07.mes = @Mes AND AFPAI07.TIPMOVTO IN(6, 7, 9, 17, 18, 19, 21, 23, 24) AND afpai07.NaoGerarEsocial = 0 AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL AND ( AFPAI09.PensaoJudicial IS NULL OR AFPAI09.PensaoJudicial <> 'S') AND Movimento.IDTipoCalculo IN (21) ORDER BY AFPAI09.cpf"

                ' Dapper fills only cpf on these rows, because the query selects nothing else, so
                ' every other S1207Mapping property keeps its default. DISTINCT on cpf gives one
                ' row per person even when that cpf has several CHAPA registrations.
                Dim Usarioslista1207Banco As List(Of S1207Mapping) =
                        conn.Query(Of S1207Mapping)(BuscaTrabalhadores, parametros).ToList

                ' These statements come from the AFPAI16 items. Movimento is reached through
                ' ItemESocial.IDTipoCalculo, so a movement counts only when an ItemESocial row for
                ' the same company, month and CODVENDES carries calculation type 21. The benefit
                ' table is a left join here, and a missing benefit row still satisfies DELETADO IS
                ' NULL, so such a statement is returned with a NULL nrBeneficio.
                Dim DadosDmDev1 As String =
                      "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.cpf as cpf, AFPAI16.CHAPA, Movimento.ID AS ideDmDev, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND ( Movimento.IDTipoCalculo IN (21)) AND AFPAI07.NaoGerarEsocial = 0 and AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24) AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL"

                ' Each row carries IDTrabalhador, cpf, CHAPA, ideDmDev and nrBeneficio. A worker
                ' with two benefit numbers yields two rows with the same ideDmDev, and the
                ' per-worker de-duplication below keeps whichever row comes first in the combined
                ' list.
                Dim Dmdev1Banco As List(Of S1207DmDev) =
                            conn.Query(Of S1207DmDev)(DadosDmDev1, parametros).ToList

                ' This is the same statement query run against AFPAI20 instead of AFPAI16.
                ' Movements present only in that table still produce statements, and movements
                ' present in both appear twice until the de-duplication in the worker loop.
                Dim DadosDmDev2 As String =
                      "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.cpf AS cpf, AFPAI20.CHAPA, Movimento.ID AS ideDmDev, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CodFirma AND AFPAI20.ANO = ItemESocial.Ano AND AFPAI20.MES = ItemESocial.Mes AND AFPAI20.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI20.CODEMP AND Movimento.CodFirma = AFPAI20.CODFIRMA AND Movimento.ANO = AFPAI20.ANO AND Movimento.Mes = AFPAI20.MES AND Movimento.MOVTO = AFPAI20.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND ( Movimento.IDTipoCalculo IN (21)) AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL AND AFPAI07.NaoGerarEsocial = 0 and AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24) AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL"

                Dim Dmdev2Banco As List(Of S1207DmDev) =
                            conn.Query(Of S1207DmDev)(DadosDmDev2, parametros).ToList

                ' Order matters here. The loop keeps the first statement per ideDmDev, so AFPAI16
                ' rows, added first, take precedence over AFPAI20 rows for the same statement.
                Dim DadosDmDev As New List(Of S1207DmDev)
                ' AFPAI16 statements go in first, so their nrBeneficio is the one kept when both
                ' tables report the same ideDmDev for a worker.
                DadosDmDev.AddRange(Dmdev1Banco)
                DadosDmDev.AddRange(Dmdev2Banco)

                ' nrInsc comes from AFPAI02.CGC and tpInsc is the constant 1. Rows without
                ' NumeroBeneficio are excluded here but not in the statement queries.
                Dim DadosRubricasIdeEstab As String =
                    "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.cpf AS cpf, AFPAI09.CHAPA, Movimento.ID AS ideDmDev, 1 AS tpInsc, AFPAI02.CGC AS nrInsc, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES AND Movimento.Movto = AFPAI16.MOVTO LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND( Movimento.IDTipoCalculo IN (21)) AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL AND TrabalhadorBeneficioPrevidenciario.NumeroBeneficio IS NOT NULL AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN (6, 7, 9, 17, 18, 19, 21, 23, 24) AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL ORDER BY AFPAI09.ID"

                ' The rows are ordered by AFPAI09.ID, and Movimento here is joined on MOVTO
                ' without the ItemESocial calculation-type link used by the statement queries. In
                ' the establishment loop, rows for the worker's cpf are tried in this order. The
                ' first row per nrInsc that ends up with items is kept, so when one cpf has
                ' several IDs under the same nrInsc, the lowest ID whose items match is the one
                ' used.
                Dim DadosIdeEstab As List(Of S1207InfoPerApur_IdeEstab) =
                            conn.Query(Of S1207InfoPerApur_IdeEstab)(DadosRubricasIdeEstab, parametros).ToList

                ' qtdRubr and fatorRubr are both read from HVENDES.
                Dim DadosRubricas As String =
                    "SELECT DISTINCT AFPAI09.cpf, AFPAI09.ID AS IDTrabalhador, AFPAI16.CHAPA, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI16.HVENDES AS qtdRubr, AFPAI16.HVENDES AS fatorRubr, AFPAI16.VALVENDES AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS, AFPAI03.INCFGTS, AFPAI03.CODTAB AS codigoTabela, ItemESocial.CodIncIRRF FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA LEFT JOIN AFPAI03 ON ItemESocial.CODEMP = AFPAI03.CODEMP AND ItemESocial.CODFIRMA = AFPAI03.CODFIRMA AND afpai03.ANO = ItemESocial.ano AND ItemESocial.mes = AFPAI03.mes AND AFPAI03.CODVENDES = ItemESocial.CODVENDES WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND( Movimento.IDTipoCalculo IN (21)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN (6, 7, 9, 17, 18, 19, 21, 23, 24) AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL"

                ' These are payroll items from AFPAI16. ideTabRubr is ItemESocial.CodVendes,
                ' codRubr is ItemESocial.CodRubr, codigoTabela is AFPAI03.CODTAB, vrRubr is
                ' VALVENDES and categoria comes from AFPAI07. DISTINCT only collapses rows that
                ' are identical in every selected column, so the same rubric with two different
                ' values stays as two rows.
                Dim RubricasIdeEstab1 As List(Of S1207InfoPerApur_ItensRemun) =
                            conn.Query(Of S1207InfoPerApur_ItensRemun)(DadosRubricas, parametros).ToList

                ' This has the same shape as the AFPAI16 query, but CodIncIRRF is not selected.
                ' These rows therefore carry that property's default.
                Dim DadosRubricas2 As String =
                    "SELECT DISTINCT AFPAI09.cpf, AFPAI09.ID AS IDTrabalhador, AFPAI20.CHAPA, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI20.HVENDES AS qtdRubr, AFPAI20.HVENDES AS fatorRubr, AFPAI20.VALVENDES AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS, AFPAI03.INCFGTS, AFPAI03.CODTAB AS codigoTabela FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CodFirma AND AFPAI20.ANO = ItemESocial.Ano AND AFPAI20.MES = ItemESocial.Mes AND AFPAI20.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI20.CODEMP AND Movimento.CodFirma = AFPAI20.CODFIRMA AND Movimento.ANO = AFPAI20.ANO AND Movimento.Mes = AFPAI20.MES AND Movimento.MOVTO = AFPAI20.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA LEFT JOIN AFPAI03 ON ItemESocial.CODEMP = AFPAI03.CODEMP AND ItemESocial.CODFIRMA = AFPAI03.CODFIRMA AND afpai03.ANO = ItemESocial.ano AND ItemESocial.mes = AFPAI03.mes AND AFPAI03.CODVENDES = ItemESocial.CODVENDES WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND ( Movimento.IDTipoCalculo IN (21)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN (6, 7, 9, 17, 18, 19, 21, 23, 24) AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL"

                ' These AFPAI20 items are mapped the same way and appended after the AFPAI16
                ' items. That order matters for the first-row-wins rule when a statement and
                ' rubric repeat for one worker.
                Dim RubricasIdeEstab2 As List(Of S1207InfoPerApur_ItensRemun) =
                            conn.Query(Of S1207InfoPerApur_ItensRemun)(DadosRubricas2, parametros).ToList

                ' The combined item list has a fixed order: AFPAI16, AFPAI20, then the advance,
                ' 1018 and 1020 rows. Every later lookup scans this whole list. Where repeats are
                ' resolved by taking the first row, this order decides which value survives.
                Dim DadosRubricas_IdeEstab As New List(Of S1207InfoPerApur_ItensRemun)
                DadosRubricas_IdeEstab.AddRange(RubricasIdeEstab1)
                DadosRubricas_IdeEstab.AddRange(RubricasIdeEstab2)

                ' Advance rows take vrRubr from BasesItemIR.Desconto65 when it is above zero, use
                ' item 1016, and leave qtdRubr and fatorRubr NULL. Movimento is tied to
                ' BasesItemIR.IdMovimento, so each row goes to its own statement.
                Dim SqlRubricasAdiantamento13Salario As String =
                    "SELECT DISTINCT AFPAI09.cpf, AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, NULL AS qtdRubr, NULL AS fatorRubr, BasesItemIR.Desconto65 AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN ItemESocial ON BasesItemIR.CODEMP = ItemESocial.CodEmp AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma AND BasesItemIR.ANO = ItemESocial.Ano AND BasesItemIR.MES = ItemESocial.Mes AND ItemESocial.CODVENDES = 1016 LEFT JOIN Movimento ON Movimento.CodEmp = ItemESocial.CODEMP AND Movimento.CodFirma = ItemESocial.CODFIRMA AND Movimento.ANO = ItemESocial.ANO AND Movimento.Mes = ItemESocial.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND BasesItemIR.IdMovimento = Movimento.ID WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND( Movimento.IDTipoCalculo IN (21)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN (6, 7, 9, 17, 18, 19, 21, 23, 24) AND BasesItemIR.Desconto65 > 0 AND ItemESocial.CodVendes = 1016 AND ItemESocial.Deletado IS NULL"

                ' These rows select neither codigoTabela nor CodIncIRRF, so they carry those
                ' properties' defaults instead of a CODTAB value. The 50 and 70/71 tests in the
                ' offset logic therefore look only at the payroll items.
                Dim DadosRubricasAdiantamento13Salario As List(Of S1207InfoPerApur_ItensRemun) =
                            conn.Query(Of S1207InfoPerApur_ItensRemun)(SqlRubricasAdiantamento13Salario, parametros).ToList

                ' These rows join the same combined list, so they go through the same
                ' per-statement matching and duplicate rules as the payroll items.
                DadosRubricas_IdeEstab.AddRange(DadosRubricasAdiantamento13Salario)

                ' Unlike the advance query, Movimento is tied to BasesItemIR.IdMovimento here. The
                ' MolestiaGrave value (item 1018) therefore lands on one statement only.
                Dim DadosRubricasIdeEstab4 As String =
                    "SELECT DISTINCT AFPAI09.cpf, AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, NULL AS qtdRubr, NULL AS fatorRubr, BasesItemIR.MolestiaGrave AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN ItemESocial ON BasesItemIR.CODEMP = ItemESocial.CodEmp AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma AND BasesItemIR.ANO = ItemESocial.Ano AND BasesItemIR.MES = ItemESocial.Mes LEFT JOIN Movimento ON Movimento.CodEmp = ItemESocial.CODEMP AND Movimento.CodFirma = ItemESocial.CODFIRMA AND Movimento.ANO = ItemESocial.ANO AND Movimento.Mes = ItemESocial.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND BasesItemIR.IdMovimento = Movimento.ID WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND( Movimento.IDTipoCalculo IN ( 21)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN (6, 7, 9, 17, 18, 19, 21, 23, 24) AND BasesItemIR.MolestiaGrave > 0 AND ItemESocial.Deletado IS NULL AND ItemESocial.CODVENDES = 1018"

                ' Only rows whose IDTrabalhador and ideDmDev match a kept statement are ever
                ' copied, because the item loop filters on both. Other rows in this result still
                ' sit in the combined list, and they raise Sum for any row sharing their ideDmDev
                ' and codRubr.
                Dim DadosIdeEstab4 As List(Of S1207InfoPerApur_ItensRemun) =
                            conn.Query(Of S1207InfoPerApur_ItensRemun)(DadosRubricasIdeEstab4, parametros).ToList

                ' The 1018 rows follow the advance rows and come before the 1020 rows in the
                ' combined list.
                DadosRubricas_IdeEstab.AddRange(DadosIdeEstab4)

                ' This is the DescontoSimp value as item 1020, tied to one statement through
                ' BasesItemIR.IdMovimento as above.
                Dim DadosRubricasIdeEstab5 As String =
                    "SELECT DISTINCT AFPAI09.cpf, AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, NULL AS qtdRubr, NULL AS fatorRubr, BasesItemIR.DescontoSimp AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN ItemESocial ON BasesItemIR.CODEMP = ItemESocial.CodEmp AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma AND BasesItemIR.ANO = ItemESocial.Ano AND BasesItemIR.MES = ItemESocial.Mes LEFT JOIN Movimento ON Movimento.CodEmp = ItemESocial.CODEMP AND Movimento.CodFirma = ItemESocial.CODFIRMA AND Movimento.ANO = ItemESocial.ANO AND Movimento.Mes = ItemESocial.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND BasesItemIR.IdMovimento = Movimento.ID WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND( Movimento.IDTipoCalculo IN (21)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN (6, 7, 9, 17, 18, 19, 21, 23, 24) AND BasesItemIR.DescontoSimp > 0 AND ItemESocial.Deletado IS NULL AND ItemESocial.CODVENDES = 1020"

                ' With BasesItemIR.IdMovimento in the Movimento join, a 1020 row gets a Movimento
                ' only for its own movement. The WHERE on calculation type 21 then removes rows
                ' whose movement is of another type or is not found.
                Dim DadosIdeEstab5 As List(Of S1207InfoPerApur_ItensRemun) =
                            conn.Query(Of S1207InfoPerApur_ItensRemun)(DadosRubricasIdeEstab5, parametros).ToList

                ' This is the last addition, so the combined list is complete before any worker is
                ' built.
                DadosRubricas_IdeEstab.AddRange(DadosIdeEstab5)

                ' Each nesting level rescans the full combined lists. Work therefore grows with
                ' workers times statements times establishments times items.
                For Each item In Usarioslista1207Banco
                    Dim Usarioslista1207 As New S1207Mapping()
                    ' The worker query selects only cpf, so this copies the default IDTrabalhador.
                    ' The IDs used for matching in the loops come from the statement,
                    ' establishment and item rows.
                    Usarioslista1207.IDTrabalhador = item.IDTrabalhador
                    ' cpf is the key used to pick this worker's statements and establishments in
                    ' the loops below.
                    Usarioslista1207.Cpf = item.Cpf
                    ' BuscaNome runs once per worker, after all the bulk queries.
                    Usarioslista1207.nome = BuscaNome(item.Cpf)
                    ' perApur gets only the year, not the year and month.
                    Usarioslista1207.indApuracao = 2
                    Usarioslista1207.perApur = [Shared].Ano

                    ' This list is created per worker, so the ideDmDev check below only removes
                    ' duplicates within one worker. That is required because ideDmDev is
                    ' Movimento.ID, and the Movimento joins match on company, month and MOVTO but
                    ' not on CHAPA. Several workers in the same movement therefore share one
                    ' ideDmDev, and each of them must still get that statement.
                    Dim ListaDmDevfiltradosFiltrado As New List(Of S1207DmDev)
                    ' This scans every statement row of every worker, AFPAI16 rows first and then
                    ' AFPAI20 rows, and keeps this worker's rows by cpf.
                    For Each item2 In DadosDmDev
                        Dim ListaDmDevfiltrado As S1207DmDev = item2
                        ' Statements are matched to the worker by cpf and kept once per ideDmDev.
                        Dim countSum1 As Integer = ListaDmDevfiltradosFiltrado.Where(Function(x)
                                                                                         Return x.ideDmDev = ListaDmDevfiltrado.ideDmDev
                                                                                     End Function).Count
                        ' And evaluates both sides, but neither side can throw, so this behaves
                        ' like AndAlso. The match is on cpf, so a cpf with two registrations
                        ' collects the statements of both IDTrabalhador values under one worker.
                        If item.Cpf = ListaDmDevfiltrado.cpf And countSum1 = 0 Then
                            ' Only IDTrabalhador, cpf, ideDmDev, dtPgto and nrBeneficio are set on
                            ' the new statement. The CHAPA read by the query is not carried over.
                            Dim DadosDmDevfiltrado As New S1207DmDev
                            DadosDmDevfiltrado.IDTrabalhador = ListaDmDevfiltrado.IDTrabalhador
                            DadosDmDevfiltrado.cpf = ListaDmDevfiltrado.cpf
                            DadosDmDevfiltrado.ideDmDev = ListaDmDevfiltrado.ideDmDev
                            ' BuscaMovimento runs once for each statement kept.
                            DadosDmDevfiltrado.dtPgto = BuscaMovimento(DadosDmDevfiltrado.ideDmDev)
                            ' nrBeneficio comes from the first row for this ideDmDev in the
                            ' combined order.
                            DadosDmDevfiltrado.nrBeneficio = ListaDmDevfiltrado.nrBeneficio

                            ' This list is new for each statement. The nrInsc de-duplication below
                            ' therefore restarts per statement, and the same nrInsc can appear
                            ' under several statements of the worker.
                            Dim listaValoresPorRubricaFiltradosIdeEstab As New List(Of S1207InfoPerApur_IdeEstab)
                            ' Establishment rows are matched to the worker by cpf only, not by
                            ' statement. Every statement of the worker therefore gets each of the
                            ' worker's distinct nrInsc values, with ideDmDev taken from the
                            ' statement.
                            For Each item5 In DadosIdeEstab
                                Dim ListaIdeEstab As S1207InfoPerApur_IdeEstab = item5
                                ' This counts only establishments already added for this
                                ' statement, and those are added only when they end up with items.
                                ' A row that fails the ID check or yields no items does not block
                                ' a later row with the same nrInsc.
                                Dim countSum2 As Integer = listaValoresPorRubricaFiltradosIdeEstab.Where(Function(x)
                                                                                                            Return x.nrInsc = ListaIdeEstab.nrInsc
                                                                                                        End Function).Count
                                ' This uses the same cpf test as the statements, so establishment
                                ' rows from any of the worker's registrations are tried here
                                ' before the ID check narrows them.
                                If ListaIdeEstab.cpf = item.Cpf And countSum2 = 0 Then

                                    Dim DadosListaIdeEstahFiltrado As New S1207InfoPerApur_IdeEstab
                                    DadosListaIdeEstahFiltrado.IDTrabalhador = ListaIdeEstab.IDTrabalhador
                                    DadosListaIdeEstahFiltrado.ideDmDev = ListaDmDevfiltrado.ideDmDev
                                    DadosListaIdeEstahFiltrado.tpInsc = ListaIdeEstab.tpInsc
                                    DadosListaIdeEstahFiltrado.nrInsc = ListaIdeEstab.nrInsc

                                    ' The list is new for each establishment. Items are copied
                                    ' into fresh objects, so the offset edits further down change
                                    ' only this list, not the combined source list or another
                                    ' establishment's copies.
                                    Dim listaValoresPorRubricaFiltradosRubricas As New List(Of S1207InfoPerApur_ItensRemun)

                                    ' When the statement's IDTrabalhador differs from the
                                    ' establishment's, the item list is not assigned here. The
                                    ' establishment is added below only if its item list is
                                    ' non-empty.
                                    If ListaDmDevfiltrado.IDTrabalhador = ListaIdeEstab.IDTrabalhador And item.Cpf = ListaIdeEstab.cpf Then
                                        For Each ItemRubricas In DadosRubricas_IdeEstab

                                            Dim DadosListaValoresPorRubricaFiltradosRubricas As S1207InfoPerApur_ItensRemun = ItemRubricas

                                            ' Items are filtered by worker ID and statement, not
                                            ' by establishment. Each establishment kept for this
                                            ' statement therefore receives the same items.
                                            If DadosListaValoresPorRubricaFiltradosRubricas.IDTrabalhador = ListaDmDevfiltrado.IDTrabalhador And DadosListaValoresPorRubricaFiltradosRubricas.ideDmDev = ListaDmDevfiltrado.ideDmDev Then

                                                ' Sum counts matching rows across the whole combined
                                                ' list for all workers, not just this one. Rows from
                                                ' the AFPAI16, AFPAI20 and BasesItemIR queries for
                                                ' the same statement and rubric all count.
                                                Dim Sum = DadosRubricas_IdeEstab.Where(Function(k)
                                                                                           Return (k.ideDmDev = DadosListaValoresPorRubricaFiltradosRubricas.ideDmDev) AndAlso (k.codRubr = DadosListaValoresPorRubricaFiltradosRubricas.codRubr)
                                                                                       End Function).Count
                                                ' Because ideDmDev is shared across workers in one
                                                ' movement, Sum also counts other workers' rows. For
                                                ' example, if two workers in movement 900 each have
                                                ' one row with the same codRubr, Sum is 2 for both,
                                                ' so each goes to the repeat branch even though it
                                                ' has only one row of its own. Sum = 1 therefore
                                                ' means no other row anywhere has this statement and
                                                ' rubric.
                                                If Sum = 1 Then

                                                    ' Categories 20, 12, 19 and 2 are copied without
                                                    ' CodIncIRRF.
                                                    If DadosListaValoresPorRubricaFiltradosRubricas.categoria = 20 Or DadosListaValoresPorRubricaFiltradosRubricas.categoria = 12 Or DadosListaValoresPorRubricaFiltradosRubricas.categoria = 19 Or DadosListaValoresPorRubricaFiltradosRubricas.categoria = 2 Then

                                                        ' Fields are copied one by one into a new item. cpf,
                                                        ' CHAPA, nrBeneficio, categoria and the FGTS fields
                                                        ' read by the queries are not carried into the
                                                        ' output item.
                                                        Dim ListaDadosRubricas As New S1207InfoPerApur_ItensRemun
                                                        ListaDadosRubricas.IDTrabalhador = DadosListaValoresPorRubricaFiltradosRubricas.IDTrabalhador
                                                        ListaDadosRubricas.ideDmDev = DadosListaValoresPorRubricaFiltradosRubricas.ideDmDev
                                                        ListaDadosRubricas.codRubr = DadosListaValoresPorRubricaFiltradosRubricas.codRubr
                                                        ListaDadosRubricas.ideTabRubr = DadosListaValoresPorRubricaFiltradosRubricas.ideTabRubr
                                                        ' Quantity, factor and value pass through
                                                        ' ExtendedMethods.FormatDecimalPlaces with 2 places.
                                                        ' The offset arithmetic below then works on these
                                                        ' formatted values, not on the raw query values.
                                                        ListaDadosRubricas.qtdRubr = ExtendedMethods.FormatDecimalPlaces(DadosListaValoresPorRubricaFiltradosRubricas.qtdRubr, 2)
                                                        ListaDadosRubricas.fatorRubr = ExtendedMethods.FormatDecimalPlaces(DadosListaValoresPorRubricaFiltradosRubricas.fatorRubr, 2)
                                                        ListaDadosRubricas.vrRubr = ExtendedMethods.FormatDecimalPlaces(DadosListaValoresPorRubricaFiltradosRubricas.vrRubr, 2)
                                                        ' indApurIR is the constant 0 in every item query.
                                                        ListaDadosRubricas.indApurIR = DadosListaValoresPorRubricaFiltradosRubricas.indApurIR
                                                        ' codigoTabela feeds the 50 and 70/71 tests of the
                                                        ' offset logic below, so those items can only be
                                                        ' found if it is copied here.
                                                        ListaDadosRubricas.codigoTabela = DadosListaValoresPorRubricaFiltradosRubricas.codigoTabela
                                                        ' IDTipoCalculo is copied so the offset logic can
                                                        ' read a single calculation type from the
                                                        ' establishment's items.
                                                        ListaDadosRubricas.IDTipoCalculo = DadosListaValoresPorRubricaFiltradosRubricas.IDTipoCalculo
                                                        listaValoresPorRubricaFiltradosRubricas.Add(ListaDadosRubricas)

                                                    ElseIf DadosListaValoresPorRubricaFiltradosRubricas.categoria <> 20 Or DadosListaValoresPorRubricaFiltradosRubricas.categoria <> 12 Or DadosListaValoresPorRubricaFiltradosRubricas.categoria <> 19 Or DadosListaValoresPorRubricaFiltradosRubricas.categoria <> 2 Then

                                                        ' The ElseIf above holds for every categoria, since
                                                        ' no value equals all four. Every other category
                                                        ' lands here, and only this path copies CodIncIRRF.
                                                        Dim ListaDadosRubricas As New S1207InfoPerApur_ItensRemun
                                                        ListaDadosRubricas.IDTrabalhador = DadosListaValoresPorRubricaFiltradosRubricas.IDTrabalhador
                                                        ListaDadosRubricas.ideDmDev = DadosListaValoresPorRubricaFiltradosRubricas.ideDmDev
                                                        ListaDadosRubricas.codRubr = DadosListaValoresPorRubricaFiltradosRubricas.codRubr
                                                        ListaDadosRubricas.ideTabRubr = DadosListaValoresPorRubricaFiltradosRubricas.ideTabRubr
                                                        ListaDadosRubricas.qtdRubr = ExtendedMethods.FormatDecimalPlaces(DadosListaValoresPorRubricaFiltradosRubricas.qtdRubr, 2)
                                                        ListaDadosRubricas.fatorRubr = ExtendedMethods.FormatDecimalPlaces(DadosListaValoresPorRubricaFiltradosRubricas.fatorRubr, 2)
                                                        ListaDadosRubricas.vrRubr = ExtendedMethods.FormatDecimalPlaces(DadosListaValoresPorRubricaFiltradosRubricas.vrRubr, 2)
                                                        ListaDadosRubricas.indApurIR = DadosListaValoresPorRubricaFiltradosRubricas.indApurIR
                                                        ListaDadosRubricas.codigoTabela = DadosListaValoresPorRubricaFiltradosRubricas.codigoTabela
                                                        ListaDadosRubricas.IDTipoCalculo = DadosListaValoresPorRubricaFiltradosRubricas.IDTipoCalculo
                                                        ListaDadosRubricas.CodIncIRRF = DadosListaValoresPorRubricaFiltradosRubricas.CodIncIRRF
                                                        listaValoresPorRubricaFiltradosRubricas.Add(ListaDadosRubricas)

                                                    End If

                                                ElseIf Sum > 1 Then

                                                    ' This narrows the repeats to the current worker by
                                                    ' adding the IDTrabalhador test that Sum lacks. In
                                                    ' the two-worker example with movement 900, each
                                                    ' worker's list holds only its own row.
                                                    Dim listaRubricasRepetidas As List(Of S1207InfoPerApur_ItensRemun) = DadosRubricas_IdeEstab.Where(Function(k)
                                                                                                                                                          Return (k.ideDmDev = DadosListaValoresPorRubricaFiltradosRubricas.ideDmDev) AndAlso (k.codRubr = DadosListaValoresPorRubricaFiltradosRubricas.codRubr) AndAlso k.IDTrabalhador.Equals(DadosListaValoresPorRubricaFiltradosRubricas.IDTrabalhador)
                                                                                                                                                      End Function).ToList
                                                    ' This worker's repeated rows for one statement and
                                                    ' rubric must share a single categoria. If they don't,
                                                    ' Distinct.SingleOrDefault throws and the Catch
                                                    ' returns an empty list for every worker.
                                                    Dim categoriaRubrica As Integer = listaRubricasRepetidas.Select(Function(x) x.categoria).Distinct.SingleOrDefault

                                                    ' Both category branches copy the same fields,
                                                    ' CodIncIRRF included. For repeated rows, the
                                                    ' category therefore changes only the
                                                    ' RubricaRepetida lookup, not the output item.
                                                    If categoriaRubrica = 20 Or categoriaRubrica = 12 Or categoriaRubrica = 19 Or categoriaRubrica = 2 Then

                                                        ' The Where matches by reference, so it returns at
                                                        ' most the current row and this SingleOrDefault
                                                        ' cannot throw.
                                                        Dim RubricaRepetida As S1207InfoPerApur_ItensRemun = listaRubricasRepetidas.Where(Function(k) k Is DadosListaValoresPorRubricaFiltradosRubricas).SingleOrDefault
                                                        ' Only the first row for a given statement and
                                                        ' rubric is kept. Later rows are dropped along with
                                                        ' their values rather than added together.
                                                        Dim countIncluidas As Integer = listaValoresPorRubricaFiltradosRubricas.Where(Function(k) k.ideDmDev = DadosListaValoresPorRubricaFiltradosRubricas.ideDmDev AndAlso k.codRubr = DadosListaValoresPorRubricaFiltradosRubricas.codRubr).Count
                                                        ' For example, a statement with rubric X from
                                                        ' AFPAI16 at 100.00 and from AFPAI20 at 40.00 keeps
                                                        ' only the 100.00 item. The AFPAI16 row is reached
                                                        ' first in the combined list, and the later row then
                                                        ' finds an item with that ideDmDev and codRubr.
                                                        If countIncluidas = 0 Then
                                                            Dim ListaDadosRubricas As New S1207InfoPerApur_ItensRemun
                                                            ListaDadosRubricas.IDTrabalhador = DadosListaValoresPorRubricaFiltradosRubricas.IDTrabalhador
                                                            ListaDadosRubricas.ideDmDev = DadosListaValoresPorRubricaFiltradosRubricas.ideDmDev
                                                            ListaDadosRubricas.codRubr = DadosListaValoresPorRubricaFiltradosRubricas.codRubr
                                                            ListaDadosRubricas.ideTabRubr = DadosListaValoresPorRubricaFiltradosRubricas.ideTabRubr
                                                            ListaDadosRubricas.qtdRubr = ExtendedMethods.FormatDecimalPlaces(DadosListaValoresPorRubricaFiltradosRubricas.qtdRubr, 2)
                                                            ListaDadosRubricas.fatorRubr = ExtendedMethods.FormatDecimalPlaces(DadosListaValoresPorRubricaFiltradosRubricas.fatorRubr, 2)
                                                            ListaDadosRubricas.vrRubr = ExtendedMethods.FormatDecimalPlaces(DadosListaValoresPorRubricaFiltradosRubricas.vrRubr, 2)
                                                            ListaDadosRubricas.indApurIR = DadosListaValoresPorRubricaFiltradosRubricas.indApurIR
                                                            ListaDadosRubricas.codigoTabela = DadosListaValoresPorRubricaFiltradosRubricas.codigoTabela
                                                            ListaDadosRubricas.IDTipoCalculo = DadosListaValoresPorRubricaFiltradosRubricas.IDTipoCalculo
                                                            ListaDadosRubricas.CodIncIRRF = DadosListaValoresPorRubricaFiltradosRubricas.CodIncIRRF
                                                            listaValoresPorRubricaFiltradosRubricas.Add(ListaDadosRubricas)
                                                        End If

                                                    Else

                                                        ' This adds the categoria test to the reference
                                                        ' match, and the result is still at most the current
                                                        ' row.
                                                        Dim RubricaRepetida As S1207InfoPerApur_ItensRemun = listaRubricasRepetidas.Where(Function(k) k.categoria = categoriaRubrica AndAlso k Is DadosListaValoresPorRubricaFiltradosRubricas).SingleOrDefault
                                                        ' This is the same first-row-wins check as in the
                                                        ' other category branch, keyed on ideDmDev and
                                                        ' codRubr within this establishment's list.
                                                        Dim countIncluidas As Integer = listaValoresPorRubricaFiltradosRubricas.Where(Function(k) k.ideDmDev = DadosListaValoresPorRubricaFiltradosRubricas.ideDmDev AndAlso k.codRubr = DadosListaValoresPorRubricaFiltradosRubricas.codRubr).Count
                                                        If countIncluidas = 0 Then
                                                            Dim ListaDadosRubricas As New S1207InfoPerApur_ItensRemun
                                                            ListaDadosRubricas.IDTrabalhador = DadosListaValoresPorRubricaFiltradosRubricas.IDTrabalhador
                                                            ListaDadosRubricas.ideDmDev = DadosListaValoresPorRubricaFiltradosRubricas.ideDmDev
                                                            ListaDadosRubricas.codRubr = DadosListaValoresPorRubricaFiltradosRubricas.codRubr
                                                            ListaDadosRubricas.ideTabRubr = DadosListaValoresPorRubricaFiltradosRubricas.ideTabRubr
                                                            ListaDadosRubricas.qtdRubr = ExtendedMethods.FormatDecimalPlaces(DadosListaValoresPorRubricaFiltradosRubricas.qtdRubr, 2)
                                                            ListaDadosRubricas.fatorRubr = ExtendedMethods.FormatDecimalPlaces(DadosListaValoresPorRubricaFiltradosRubricas.fatorRubr, 2)
                                                            ListaDadosRubricas.vrRubr = ExtendedMethods.FormatDecimalPlaces(DadosListaValoresPorRubricaFiltradosRubricas.vrRubr, 2)
                                                            ListaDadosRubricas.indApurIR = DadosListaValoresPorRubricaFiltradosRubricas.indApurIR
                                                            ListaDadosRubricas.codigoTabela = DadosListaValoresPorRubricaFiltradosRubricas.codigoTabela
                                                            ListaDadosRubricas.IDTipoCalculo = DadosListaValoresPorRubricaFiltradosRubricas.IDTipoCalculo
                                                            ListaDadosRubricas.CodIncIRRF = DadosListaValoresPorRubricaFiltradosRubricas.CodIncIRRF
                                                            listaValoresPorRubricaFiltradosRubricas.Add(ListaDadosRubricas)
                                                        End If

                                                    End If
                                                End If
                                            End If
                                        Next

                                        ' The list was created just before the item loop, so it is
                                        ' not Nothing here. The Count test below decides.
                                        If Not IsNothing(listaValoresPorRubricaFiltradosRubricas) Then
                                            ' An establishment with no items skips all offset
                                            ' handling and is left out further down.
                                            If listaValoresPorRubricaFiltradosRubricas.Count > 0 Then

                                                ' SingleOrDefault throws if the items carry more
                                                ' than one calculation type. The Catch then turns
                                                ' that into an empty result for every worker.
                                                Dim tipoCalculo As Integer = listaValoresPorRubricaFiltradosRubricas.Select(Function(z) z.IDTipoCalculo).Distinct.SingleOrDefault

                                                ' 1015 and 1016 are tested against ideTabRubr, the
                                                ' CodVendes value. The 50 and 70/71 tests below use
                                                ' codigoTabela, the AFPAI03.CODTAB value instead.
                                                Dim countFalta = listaValoresPorRubricaFiltradosRubricas.Where(Function(z) z.ideTabRubr = "1015").Count
                                                Dim countAbonoDE = listaValoresPorRubricaFiltradosRubricas.Where(Function(z) z.ideTabRubr = "1016").Count
                                                Dim countFaltaFA = listaValoresPorRubricaFiltradosRubricas.Where(Function(z) z.codigoTabela = "04").Count
                                                ' The first item with codigoTabela "04", if any.
                                                Dim countVRFaltaFA = listaValoresPorRubricaFiltradosRubricas.Where(Function(z) z.codigoTabela = "04").FirstOrDefault

                                                ' When a statement carries an absence item (1015) or
                                                ' a thirteenth-salary advance (1016), the 70/71
                                                ' deduction is offset against it before the items
                                                ' are returned.
                                                If countFalta > 0 Or countAbonoDE > 0 Then

                                                    ' Types 10, 11, 12 and 40 offset the 70/71 deduction
                                                    ' against the 1015 item. Types 20, 21 and 22 offset
                                                    ' it against the 1016 item. Any other type leaves
                                                    ' the items unchanged at this step.
                                                    If tipoCalculo = 10 Or tipoCalculo = 11 Or tipoCalculo = 12 Or tipoCalculo = 40 Then
                                                        ' This uses the same selection rule as the 20/21/22
                                                        ' branch. It needs exactly one 70/71 item with a
                                                        ' numeric code below 500 here, and exactly one 1015
                                                        ' item on the next line. Without either there is
                                                        ' nothing to offset; several end the run through the
                                                        ' Catch.
                                                        Dim DadosRubricasrubrica130 As S1207InfoPerApur_ItensRemun = listaValoresPorRubricaFiltradosRubricas.Where(Function(z) (z.codigoTabela = "70" Or z.codigoTabela = "71") And CDbl(z.ideTabRubr) < 500).SingleOrDefault
                                                        Dim DadosRubricasrubrica1015 As S1207InfoPerApur_ItensRemun = listaValoresPorRubricaFiltradosRubricas.Where(Function(z) z.ideTabRubr = "1015").SingleOrDefault
                                                        If DadosRubricasrubrica130 IsNot Nothing AndAlso DadosRubricasrubrica1015 IsNot Nothing Then
                                                            ' Worked example: a deduction of 300.00 and an
                                                            ' absence of 120.00 give 180.00, so the 1015 item
                                                            ' becomes 180.00 and the deduction keeps 300.00. A
                                                            ' deduction of 100.00 and an absence of 150.00 give
                                                            ' -50.00, so the 1015 item takes 100.00 and the
                                                            ' deduction item is removed.
                                                            Dim Subtraído As Decimal = DadosRubricasrubrica130.vrRubr - DadosRubricasrubrica1015.vrRubr
                                                            ' The code-50 item is removed before the index
                                                            ' lookups below. The difference was already taken
                                                            ' from item references and is unaffected. The
                                                            ' indexes, however, must be found after this
                                                            ' removal.
                                                            Dim countFaltas = listaValoresPorRubricaFiltradosRubricas.Where(Function(z) z.codigoTabela = "50").Count
                                                            If countFaltas > 0 Then
                                                                Dim DescontoFaltaFSemAbono As S1207InfoPerApur_ItensRemun = listaValoresPorRubricaFiltradosRubricas.Where(Function(z) z.codigoTabela = "50").SingleOrDefault
                                                                ' FindIndex matches on ideTabRubr and returns the
                                                                ' first item with that code. That is the code-50
                                                                ' item as long as no earlier item shares its
                                                                ' ideTabRubr.
                                                                Dim IndexRubrica As Integer = listaValoresPorRubricaFiltradosRubricas.FindIndex(Function(x) x.ideTabRubr = DescontoFaltaFSemAbono.ideTabRubr)
                                                                listaValoresPorRubricaFiltradosRubricas.RemoveAt(IndexRubrica)
                                                            End If
                                                            ' A zero difference goes to the Else branch. For
                                                            ' example, 120.00 against 120.00 sets the 1015 item
                                                            ' to 0.00 and keeps both items in the list.
                                                            If Subtraído < 0 Then
                                                                ' Both indexes are taken after the code-50 removal
                                                                ' and before this removal. Writing through
                                                                ' IndexRubrica1015 before RemoveAt keeps it pointing
                                                                ' at the right item.
                                                                Dim IndexRubrica130 As Integer = listaValoresPorRubricaFiltradosRubricas.FindIndex(Function(x) x.ideTabRubr = DadosRubricasrubrica130.ideTabRubr)
                                                                Dim IndexRubrica1015 As Integer = listaValoresPorRubricaFiltradosRubricas.FindIndex(Function(x) x.ideTabRubr = DadosRubricasrubrica1015.ideTabRubr)
                                                                listaValoresPorRubricaFiltradosRubricas.ElementAt(IndexRubrica1015).vrRubr = DadosRubricasrubrica130.vrRubr
                                                                listaValoresPorRubricaFiltradosRubricas.RemoveAt(IndexRubrica130)
                                                            Else
                                                                Dim IndexRubrica As Integer = listaValoresPorRubricaFiltradosRubricas.FindIndex(Function(x) x.ideTabRubr = DadosRubricasrubrica1015.ideTabRubr)
                                                                listaValoresPorRubricaFiltradosRubricas.ElementAt(IndexRubrica).vrRubr = Subtraído
                                                            End If
                                                        End If

                                                    ElseIf tipoCalculo = 20 Or tipoCalculo = 21 Or tipoCalculo = 22 Then
                                                        ' CDbl runs for every item, not only those coded 70
                                                        ' or 71, because And does not short-circuit. An item
                                                        ' whose ideTabRubr is not numeric text therefore
                                                        ' throws, and the Catch returns an empty list for
                                                        ' the whole run.
                                                        Dim DescontoFaltaF As S1207InfoPerApur_ItensRemun = listaValoresPorRubricaFiltradosRubricas.Where(Function(z) (z.codigoTabela = "70" Or z.codigoTabela = "71") And CDbl(z.ideTabRubr) < 500).SingleOrDefault
                                                        ' At most one 1016 item may be present, since a
                                                        ' second one makes SingleOrDefault throw.
                                                        Dim AbonoFaltaDE As S1207InfoPerApur_ItensRemun = listaValoresPorRubricaFiltradosRubricas.Where(Function(z) z.ideTabRubr = "1016").SingleOrDefault
                                                        If DescontoFaltaF IsNot Nothing AndAlso AbonoFaltaDE IsNot Nothing Then
                                                            ' Worked example: a deduction of 250.00 and an
                                                            ' advance of 200.00 give 50.00, so the deduction
                                                            ' item is cut to 50.00 and the 1016 item keeps
                                                            ' 200.00. A deduction of 80.00 and an advance of
                                                            ' 200.00 give -120.00, so the 1016 item takes 80.00
                                                            ' and the deduction item is removed.
                                                            Dim Subtraídoadiantamento13 As Decimal = DescontoFaltaF.vrRubr - AbonoFaltaDE.vrRubr
                                                            If Subtraídoadiantamento13 < 0 Then
                                                                ' Both indexes are looked up before anything is
                                                                ' removed. The value is written through
                                                                ' IndexRubrica1016 before RemoveAt, because removing
                                                                ' first would shift any item after the deduction
                                                                ' down by one.
                                                                Dim IndexRubrica70 As Integer = listaValoresPorRubricaFiltradosRubricas.FindIndex(Function(x) x.ideTabRubr = DescontoFaltaF.ideTabRubr)
                                                                Dim IndexRubrica1016 As Integer = listaValoresPorRubricaFiltradosRubricas.FindIndex(Function(x) x.ideTabRubr = AbonoFaltaDE.ideTabRubr)
                                                                ' S1207InfoPerApur_ItensRemun is a reference type,
                                                                ' since items are compared with Is above. Setting
                                                                ' vrRubr on the element therefore changes the item
                                                                ' held in the list.
                                                                listaValoresPorRubricaFiltradosRubricas.ElementAt(IndexRubrica1016).vrRubr = DescontoFaltaF.vrRubr
                                                                listaValoresPorRubricaFiltradosRubricas.RemoveAt(IndexRubrica70)
                                                            Else
                                                                ' A zero difference takes this path. For example,
                                                                ' 200.00 against 200.00 leaves the deduction at 0.00
                                                                ' in the list beside the 1016 item.
                                                                Dim IndexRubrica As Integer = listaValoresPorRubricaFiltradosRubricas.FindIndex(Function(x) x.ideTabRubr = DescontoFaltaF.ideTabRubr)
                                                                listaValoresPorRubricaFiltradosRubricas.ElementAt(IndexRubrica).vrRubr = Subtraídoadiantamento13
                                                            End If
                                                        End If
                                                    End If
                                                End If

                                                ' 1017 and 1018 are looked up by ideTabRubr. A 1018
                                                ' item can come from the MolestiaGrave query
                                                ' appended to the combined list.
                                                Dim count1 = listaValoresPorRubricaFiltradosRubricas.Where(Function(z) z.ideTabRubr = "1017").Count
                                                Dim count2 = listaValoresPorRubricaFiltradosRubricas.Where(Function(z) z.ideTabRubr = "1018").Count

                                                ' When a 1017 or 1018 item is present, the code-50
                                                ' item and the 70/71 deduction are removed outright
                                                ' rather than offset. This runs after the offset
                                                ' above, which may already have removed the 70/71
                                                ' deduction; without one, only the code-50 item goes.
                                                If count1 > 0 Or count2 > 0 Then
                                                    ' This count is taken after the offset, which in the
                                                    ' 10/11/12/40 branch may already have removed the
                                                    ' code-50 item. In that case nothing more is removed
                                                    ' here.
                                                    Dim countFaltas = listaValoresPorRubricaFiltradosRubricas.Where(Function(z) z.codigoTabela = "50").Count
                                                    If countFaltas > 0 Then
                                                        ' More than one code-50 item makes SingleOrDefault
                                                        ' throw.
                                                        Dim DescontoFaltaF As S1207InfoPerApur_ItensRemun = listaValoresPorRubricaFiltradosRubricas.Where(Function(z) z.codigoTabela = "50").SingleOrDefault
                                                        ' FindIndex again matches by ideTabRubr, so it
                                                        ' removes the first item carrying the code-50 item's
                                                        ' ideTabRubr.
                                                        Dim IndexRubrica As Integer = listaValoresPorRubricaFiltradosRubricas.FindIndex(Function(x) x.ideTabRubr = DescontoFaltaF.ideTabRubr)
                                                        listaValoresPorRubricaFiltradosRubricas.RemoveAt(IndexRubrica)
                                                    End If
                                                    ' The deduction is found with the same rule as in
                                                    ' the offset: code 70 or 71 and a numeric ideTabRubr
                                                    ' below 500. If the offset already removed it,
                                                    ' SingleOrDefault returns Nothing and nothing
                                                    ' further is removed.
                                                    If tipoCalculo = 10 Or tipoCalculo = 11 Or tipoCalculo = 12 Or tipoCalculo = 40 Then
                                                        Dim DescontoFaltaF As S1207InfoPerApur_ItensRemun = listaValoresPorRubricaFiltradosRubricas.Where(Function(z) (z.codigoTabela = "70" Or z.codigoTabela = "71") And CDbl(z.ideTabRubr) < 500).SingleOrDefault
                                                        If DescontoFaltaF IsNot Nothing Then
                                                            Dim IndexRubrica As Integer = listaValoresPorRubricaFiltradosRubricas.FindIndex(Function(x) x.ideTabRubr = DescontoFaltaF.ideTabRubr)
                                                            listaValoresPorRubricaFiltradosRubricas.RemoveAt(IndexRubrica)
                                                        End If
                                                    ElseIf tipoCalculo = 20 Or tipoCalculo = 21 Or tipoCalculo = 22 Then
                                                        ' Types 20, 21 and 22 get the same removal. Here the
                                                        ' offset may have cut the deduction to its
                                                        ' remainder, and that remainder is dropped as well,
                                                        ' so a deduction reduced from 250.00 to 50.00 above
                                                        ' disappears entirely.
                                                        Dim DescontoFaltaF As S1207InfoPerApur_ItensRemun = listaValoresPorRubricaFiltradosRubricas.Where(Function(z) (z.codigoTabela = "70" Or z.codigoTabela = "71") And CDbl(z.ideTabRubr) < 500).SingleOrDefault
                                                        If DescontoFaltaF IsNot Nothing Then
                                                            Dim IndexRubrica As Integer = listaValoresPorRubricaFiltradosRubricas.FindIndex(Function(x) x.ideTabRubr = DescontoFaltaF.ideTabRubr)
                                                            listaValoresPorRubricaFiltradosRubricas.RemoveAt(IndexRubrica)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If

                                        ' The list is assigned even when empty, and the check
                                        ' below then leaves the establishment out.
                                        DadosListaIdeEstahFiltrado.listaInfoPerApur_ItensRemun = listaValoresPorRubricaFiltradosRubricas
                                    End If

                                    ' An unset list and an empty list both leave the establishment
                                    ' out. Only an added establishment blocks later rows with the
                                    ' same nrInsc for this statement.
                                    If Not IsNothing(DadosListaIdeEstahFiltrado.listaInfoPerApur_ItensRemun) Then
                                        If DadosListaIdeEstahFiltrado.listaInfoPerApur_ItensRemun.Count > 0 Then
                                            listaValoresPorRubricaFiltradosIdeEstab.Add(DadosListaIdeEstahFiltrado)
                                        End If
                                    End If
                                End If

                            Next

                            ' A statement is kept even when no establishment survived for it.
                            DadosDmDevfiltrado.listaInfoPerApur_IdeEstab = listaValoresPorRubricaFiltradosIdeEstab
                            ' This is the list that the ideDmDev check for later statement rows of
                            ' this worker counts against.
                            ListaDmDevfiltradosFiltrado.Add(DadosDmDevfiltrado)
                        End If
                    Next

                    Usarioslista1207.listaDmDev = ListaDmDevfiltradosFiltrado
                    ' A worker is added even when no statement matched.
                    Usarioslista1207lista.Add(Usarioslista1207)
                Next

                ' Workers come back in the cpf order of the worker query, each with its statements
                ' in the combined AFPAI16-then-AFPAI20 order.
                Return Usarioslista1207lista

            End Using

        Catch ex As Exception
            ' The full exception text is shown, then an empty list is returned, which is the same
            ' result as a month with no qualifying workers.
            MsgBox(ex.ToString)

            ' Both exits return a list object, so callers can iterate the result without a Nothing
            ' check.
            Dim f As New List(Of S1207Mapping)
            Return f
        End Try
    End Function

#End Region

End Class
