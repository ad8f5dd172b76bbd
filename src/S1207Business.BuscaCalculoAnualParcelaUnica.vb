' Builds the annual S-1207 data for the year in [Shared].Ano: one S1207Mapping per qualifying CPF,
' each holding its demonstratives, establishment data and remuneration items. Several Dapper
' queries run on one connection and are fully loaded into lists first. Nested loops then match
' those lists in memory by cpf, IDTrabalhador and ideDmDev, so every query must return those three
' keys in the same form. BuscaNome and BuscaMovimento add the name per CPF and the payment date
' per demonstrative. Any exception is shown in a message box, and the method returns Nothing
' instead of a list.
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S1207Business

    ''' <summary>
    ''' Returns entries in the ascending CPF order of the first query. The list is empty when no CPF
    ''' qualifies, and the result is Nothing after any failure, so callers must handle both cases.
    ''' </summary>
    Public Function BuscaCalculoAnualParcelaUnica() As List(Of S1207Mapping)
        Try
            ' Using disposes the connection when the block exits, whether through Return or an
            ' exception, so it is already closed when the Catch runs.
            Using db As SqlConnection = New Connection().banco
                Dim retorno As New List(Of S1207Mapping)
                Dim competencia As String = [Shared].Ano + "-" + [Shared].Mes.PadLeft(2, "0"c)
                ' Dapper binds @Ano and @Mes from these properties by name. Queries whose text
                ' omits @Mes are filtered by year only.
                Dim parametros = New With {.Ano = [Shared].Ano, .Mes = [Shared].Mes}

                ' Chooses the CPFs to report. Each AFPAI07 row must be in @Ano/@Mes, have a listed
                ' TIPMOVTO and NaoGerarEsocial = 0, and be inner-joined to a
                ' TrabalhadorBeneficioPrevidenciario row that is not deleted. It must also have no
                ' PensaoJudicial 'S' and have a Movimento with IDTipoCalculo 20, 21 or 22. Testing
                ' Movimento in WHERE makes its left join act as an inner join. DISTINCT and ORDER
                ' BY yield each CPF once, in ascending order.
                Dim sql As String = "SELECT DISTINCT afpai09.CPF AS cpf " &
                "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                "LEFT JOIN AFPAI12 ON AFPAI07.CODEMP = AFPAI12.CODEMP AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA " &
                "AND AFPAI07.ANO = AFPAI12.ANO AND AFPAI07.MES = AFPAI12.MES AND AFPAI07.CHAPA = AFPAI12.CHAPA " &
                "LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA " &
                "AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA " &
                "LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA " &
                "AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA " &
                "LEFT JOIN ItemESocial ON AFPAI07.CODEMP = ItemESocial.CODEMP AND AFPAI07.CODFIRMA = ItemESocial.CODFIRMA " &
                "AND AFPAI07.ANO = ItemESocial.ANO AND AFPAI07.MES = ItemESocial.MES " &
                "LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA " &
                "AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo " &
                "INNER JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND TrabalhadorBeneficioPrevidenciario.CODFIRMA = AFPAI07.CODFIRMA " &
                "AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA " &
                "WHERE AFPAI07.ano = @Ano " &
                "AND AFPAI07.mes = @Mes " &
                "AND AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24) AND afpai07.NaoGerarEsocial = 0  AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL " &
                "AND ( AFPAI09.PensaoJudicial IS NULL OR AFPAI09.PensaoJudicial <> 'S' ) AND Movimento.IDTipoCalculo IN (20,21,22) " &
                "ORDER BY AFPAI09.cpf"

                ' Only cpf is selected, so Dapper leaves every other S1207Mapping member,
                ' IDTrabalhador included, at its constructed value.
                Dim result = db.Query(Of S1207Mapping)(sql, parametros, buffered:=True).ToList()

                Dim sqlTrab As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador,AFPAI09.cpf as cpf, AFPAI12.CHAPA, Movimento.ID AS ideDmDev, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio " &
                "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP" &
                " AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI12 ON AFPAI07.CODEMP = AFPAI12.CODEMP AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA AND AFPAI07.ANO = AFPAI12.ANO AND AFPAI07.MES = AFPAI12.MES AND AFPAI07.CHAPA = AFPAI12.CHAPA " &
                "LEFT JOIN ItemESocial ON AFPAI12.CODEMP = ItemESocial.CodEmp AND AFPAI12.CODFIRMA = ItemESocial.CodFirma AND AFPAI12.ANO = ItemESocial.Ano AND AFPAI12.MES = ItemESocial.Mes AND AFPAI12.CODVENDES = ItemESocial.CodVendes " &
                "LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI12.CODEMP AND Movimento.CodFirma = AFPAI12.CODFIRMA AND Movimento.ANO = AFPAI12.ANO AND Movimento.Mes = AFPAI12.MES AND Movimento.MOVTO = AFPAI12.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo " &
                "LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA " &
                "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND ( Movimento.IDTipoCalculo IN (20, 21,22) ) AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL AND AFPAI07.NaoGerarEsocial = 0 and AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24)"

                Dim resSql As List(Of S1207DmDev) = db.Query(Of S1207DmDev)(sqlTrab, parametros, buffered:=True).ToList()

                ' Demonstrative candidates for the year, since @Mes is not used here. Each row
                ' pairs a worker with a month-12 Movimento whose MOVTO matches an AFPAI16 row. The
                ' ItemESocial join is restricted to month 12 and IDTipoCalculo 21, but Movimento
                ' itself only needs IDTipoCalculo 20, 21 or 22. Unlike the first query, this one
                ' applies no DELETADO test.
                Dim sqlTrabParcelaUnica As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.cpf AS cpf, AFPAI16.CHAPA, Movimento.ID AS ideDmDev, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio " &
                "FROM AFPAI07 " &
                "LEFT JOIN AFPAI09 ON " &
                "AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                "LEFT JOIN AFPAI16 ON " &
                "AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA " &
                "LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.CODVENDES = ItemESocial.CodVendes AND ItemESocial.Mes = 12 AND ItemESocial.IDTipoCalculo = 21 " &
                "LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.Mes = 12 " &
                "LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA " &
                "WHERE AFPAI07.ANO = @Ano AND( Movimento.IDTipoCalculo IN (20, 21, 22)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN (6, 7, 9, 17, 18, 19, 21, 23, 24)"

                ' There is no ORDER BY, so the order in which rows for one worker arrive decides
                ' which ideDmDev the loop keeps.
                Dim resSqlTrabParcelaUnica = db.Query(Of S1207DmDev)(sqlTrabParcelaUnica, parametros, buffered:=True).ToList()

                Dim sqlCategoriaEVantagem As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.cpf AS cpf, AFPAI20.CHAPA, Movimento.ID AS ideDmDev, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio " &
                "FROM AFPAI07 " &
                "LEFT JOIN AFPAI09 ON " &
                "AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                "LEFT JOIN AFPAI20 ON " &
                "AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA " &
                "LEFT JOIN ItemESocial ON " &
                "AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CodFirma AND AFPAI20.ANO = ItemESocial.Ano AND AFPAI20.MES = ItemESocial.Mes AND AFPAI20.CODVENDES = ItemESocial.CodVendes " &
                "LEFT JOIN Movimento ON " &
                "Movimento.CodEmp = AFPAI20.CODEMP AND Movimento.CodFirma = AFPAI20.CODFIRMA AND Movimento.ANO = AFPAI20.ANO AND Movimento.Mes = AFPAI20.MES AND Movimento.MOVTO = AFPAI20.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo " &
                "LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA " &
                "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND ( Movimento.IDTipoCalculo IN (20,21,22)) AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL AND AFPAI07.NaoGerarEsocial = 0 and AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24)"

                Dim resSqlCategoriaEVantagem As List(Of S1207DmDev) = db.Query(Of S1207DmDev)(sqlCategoriaEVantagem, parametros, buffered:=True).ToList()

                Dim resSqlCategoriaEVantagemTodos = New List(Of S1207DmDev)
                ' This copy of the year's demonstrative rows is the list the per-CPF loop walks.
                resSqlCategoriaEVantagemTodos.AddRange(resSqlTrabParcelaUnica)

                ' Establishment rows come only from month 12 of @Ano. tpInsc is the constant 1 and
                ' nrInsc is AFPAI02.CGC for that company and month. Movimento is joined by company
                ' and period without MOVTO, so a worker yields one row per month-12 Movimento of
                ' type 20 to 22. Rows need a non-deleted benefit with a NumeroBeneficio and are
                ' ordered by AFPAI09.ID only.
                Dim sqlInfoPerApur_IdeEstab As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.cpf AS cpf, AFPAI09.CHAPA, Movimento.ID AS ideDmDev, 1 AS tpInsc, AFPAI02.CGC AS nrInsc, " &
                "TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio " &
                "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                "LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA " &
                "LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes AND ItemESocial.Mes = 12 AND AFPAI16.CODVENDES = ItemESocial.CodVendes AND ItemESocial.IDTipoCalculo =21 " &
                "LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES " &
                "LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES " &
                "LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA " & _
                "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = 12 AND( Movimento.IDTipoCalculo IN ( 20, 21, 22)) AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL AND TrabalhadorBeneficioPrevidenciario.NumeroBeneficio IS NOT NULL AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN (6, 7, 9, 17, 18, 19, 21, 23, 24) ORDER BY AFPAI09.ID"

                ' Mapped to S1207InfoPerApur_IdeEstab by column alias: IDTrabalhador, cpf,
                ' ideDmDev, tpInsc, nrInsc and nrBeneficio.
                Dim resInfoPerApur_IdeEstab = db.Query(Of S1207InfoPerApur_IdeEstab)(sqlInfoPerApur_IdeEstab, parametros, buffered:=True).ToList()

                ' Remuneration items for the year come from AFPAI16 through a month-12 Movimento
                ' with the same MOVTO. HVENDES feeds both qtdRubr and fatorRubr, VALVENDES feeds
                ' vrRubr, indApurIR is the constant 0, and categoria and CodIncFGTS are read for
                ' the filters in the loop. DISTINCT still keeps two rows with the same codRubr
                ' when any other selected column differs.
                Dim sqlInfoPerApur_ItensRemun As String = "SELECT DISTINCT AFPAI09.cpf, AFPAI09.ID AS IDTrabalhador, AFPAI16.CHAPA, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, " &
                "Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, " &
                "AFPAI16.HVENDES AS qtdRubr, AFPAI16.HVENDES AS fatorRubr, AFPAI16.VALVENDES AS vrRubr, " &
                "0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS " &
                "FROM AFPAI07 " &
                "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                "LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA " &
                "LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND ItemESocial.Mes = 12 AND AFPAI16.CODVENDES = ItemESocial.CodVendes AND ItemESocial.IDTipoCalculo = 21 " &
                "LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = 12 AND Movimento.MOVTO = AFPAI16.MOVTO " &
                "LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA " &
                "WHERE AFPAI07.ANO = @Ano AND( Movimento.IDTipoCalculo IN (20, 21, 22)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN (6, 7, 9, 17, 18, 19, 21, 23, 24)"

                Dim resInfoPerApur_ItensRemun As List(Of S1207InfoPerApur_ItensRemun) = db.Query(Of S1207InfoPerApur_ItensRemun)(sqlInfoPerApur_ItensRemun, parametros, buffered:=True).ToList()

                Dim resInfoPerApur_ItensRemunTodos = New List(Of S1207InfoPerApur_ItensRemun)
                ' Every count and category lookup below runs against this full-year list, not
                ' against the items of a single demonstrative.
                resInfoPerApur_ItensRemunTodos.AddRange(resInfoPerApur_ItensRemun)

                ' The loop builds one S1207Mapping per CPF, even when no demonstrative matches it;
                ' in that case listaDmDev stays an empty list.
                For Each row In result
                    Dim itm As New S1207Mapping

                    itm.IDTrabalhador = row.IDTrabalhador
                    itm.Cpf = row.Cpf
                    ' BuscaNome runs once per CPF, so it adds one lookup per reported worker.
                    itm.nome = BuscaNome(row.Cpf)
                    ' The value 2 is set for every entry, and perApur carries the year alone, for
                    ' example "2024" rather than a year-month.
                    itm.indApuracao = 2
                    itm.perApur = [Shared].Ano

                    Dim lDmDevMap = New List(Of S1207DmDev)
                    ' Each candidate row whose cpf matches can become a demonstrative, subject to
                    ' the one-per-worker rule below.
                    For Each dmdev In resSqlCategoriaEVantagemTodos

                        ' Counts demonstratives already kept for this IDTrabalhador. For example,
                        ' if rows with ideDmDev 100 and then 101 both belong to worker 5, only 100
                        ' is kept, because the count is 1 when 101 arrives.
                        Dim ObjexistsDmDev = lDmDevMap.Where(Function(exists) exists.IDTrabalhador = dmdev.IDTrabalhador).Count

                        ' VB And evaluates both sides, which is harmless here because both are
                        ' plain comparisons. A CPF with several IDTrabalhador values gets one
                        ' demonstrative per ID.
                        If row.Cpf = dmdev.cpf And ObjexistsDmDev = 0 Then
                            Dim o As New S1207DmDev

                            o.IDTrabalhador = dmdev.IDTrabalhador
                            o.cpf = dmdev.cpf
                            o.ideDmDev = dmdev.ideDmDev
                            ' BuscaMovimento gets the ideDmDev, which is the Movimento.ID selected
                            ' as ideDmDev.
                            o.dtPgto = BuscaMovimento(o.ideDmDev)
                            o.nrBeneficio = dmdev.nrBeneficio

                            ' Establishment entries for this demonstrative are rebuilt from
                            ' scratch for each kept dmdev, so nothing is shared between
                            ' demonstratives.
                            Dim instInfoEstab = New List(Of S1207InfoPerApur_IdeEstab)
                            For Each dmdevInfoEstab In resInfoPerApur_IdeEstab

                                ' Holds at most one establishment entry per worker in each
                                ' demonstrative. The first matching row in the AFPAI09.ID order
                                ' wins.
                                Dim ObjexistsIdeEstab = instInfoEstab.Where(Function(exists) exists.IDTrabalhador = dmdevInfoEstab.IDTrabalhador).Count

                                ' A row matches only when cpf, ideDmDev and IDTrabalhador all
                                ' agree with the current CPF and demonstrative. Demonstratives
                                ' with no month-12 establishment row end up with an empty
                                ' listaInfoPerApur_IdeEstab.
                                If dmdevInfoEstab.cpf = row.Cpf And o.ideDmDev = dmdevInfoEstab.ideDmDev And dmdevInfoEstab.IDTrabalhador = dmdev.IDTrabalhador And ObjexistsIdeEstab = 0 Then

                                    Dim objIdeEstab = New S1207InfoPerApur_IdeEstab
                                    objIdeEstab.IDTrabalhador = dmdevInfoEstab.IDTrabalhador
                                    ' ideDmDev is taken from dmdev, which equals the row's value
                                    ' because the test above required it.
                                    objIdeEstab.ideDmDev = dmdev.ideDmDev
                                    objIdeEstab.tpInsc = dmdevInfoEstab.tpInsc
                                    objIdeEstab.nrInsc = dmdevInfoEstab.nrInsc

                                    Dim instInfoApurItensRemun = New List(Of S1207InfoPerApur_ItensRemun)
                                    ' This condition repeats what the enclosing test and the
                                    ' assignments just above already established, so it holds
                                    ' whenever it is reached, and the item list is always
                                    ' attached.
                                    If row.Cpf = dmdevInfoEstab.cpf And o.IDTrabalhador = dmdevInfoEstab.IDTrabalhador And objIdeEstab.ideDmDev = dmdev.ideDmDev Then

                                        ' Walks every remuneration item of the year and keeps
                                        ' those that belong to this worker, this demonstrative and
                                        ' this CPF.
                                        For Each itensRemun In resInfoPerApur_ItensRemunTodos

                                            If itensRemun.IDTrabalhador = dmdev.IDTrabalhador And itensRemun.ideDmDev = dmdev.ideDmDev And itensRemun.cpf = row.Cpf Then

                                                ' Counts all of the worker's items across every
                                                ' ideDmDev, not only this demonstrative. A worker
                                                ' with one item in demonstrative 100 and one in 200
                                                ' gets 2 and takes the multi-item branch, even
                                                ' though each demonstrative has a single item.
                                                Dim existsRubr = resInfoPerApur_ItensRemunTodos.Where(Function(exists) exists.IDTrabalhador = itensRemun.IDTrabalhador).Count

                                                ' With exactly one item for the worker in the whole
                                                ' year, that item is the only candidate, so no
                                                ' duplicate check on codRubr is needed.
                                                If existsRubr = 1 Then

                                                    ' The category decides whether the CodIncFGTS filter
                                                    ' applies. Categories 20, 12, 19 and 2 take the
                                                    ' filtered path.
                                                    Dim tipoCategoria = itensRemun.categoria = 20 Or itensRemun.categoria = 12 Or itensRemun.categoria = 19 Or itensRemun.categoria = 2

                                                    If tipoCategoria Then

                                                        ' For these categories the single item is added only
                                                        ' when CodIncFGTS is exactly the string "00". Any
                                                        ' other code, or a null, leaves the demonstrative
                                                        ' without items.
                                                        If itensRemun.CodIncFGTS = "00" Then

                                                            Dim objInfoVantagens As New S1207InfoPerApur_ItensRemun
                                                            objInfoVantagens.IDTrabalhador = itensRemun.IDTrabalhador
                                                            objInfoVantagens.ideDmDev = itensRemun.ideDmDev
                                                            objInfoVantagens.codRubr = itensRemun.codRubr
                                                            objInfoVantagens.ideTabRubr = itensRemun.ideTabRubr
                                                            ' qtdRubr, fatorRubr and vrRubr are each passed to
                                                            ' FormatDecimalPlaces with 2. qtdRubr and fatorRubr
                                                            ' both come from HVENDES, so they match.
                                                            objInfoVantagens.qtdRubr = FormatDecimalPlaces(itensRemun.qtdRubr, 2)
                                                            objInfoVantagens.fatorRubr = FormatDecimalPlaces(itensRemun.fatorRubr, 2)
                                                            objInfoVantagens.vrRubr = FormatDecimalPlaces(itensRemun.vrRubr, 2)
                                                            objInfoVantagens.indApurIR = itensRemun.indApurIR

                                                            instInfoApurItensRemun.Add(objInfoVantagens)

                                                        End If
                                                    Else

                                                        ' Reached for any category outside 20, 12, 19 and 2.
                                                        ' Here the item is added with no CodIncFGTS test.
                                                        If itensRemun.categoria <> 20 Or itensRemun.categoria <> 12 Or itensRemun.categoria <> 19 Or itensRemun.categoria <> 2 Then

                                                            Dim objInfoVantagens As New S1207InfoPerApur_ItensRemun
                                                            objInfoVantagens.IDTrabalhador = itensRemun.IDTrabalhador
                                                            objInfoVantagens.ideDmDev = itensRemun.ideDmDev
                                                            objInfoVantagens.codRubr = itensRemun.codRubr
                                                            objInfoVantagens.ideTabRubr = itensRemun.ideTabRubr
                                                            objInfoVantagens.qtdRubr = FormatDecimalPlaces(itensRemun.qtdRubr, 2)
                                                            objInfoVantagens.fatorRubr = FormatDecimalPlaces(itensRemun.fatorRubr, 2)
                                                            objInfoVantagens.vrRubr = FormatDecimalPlaces(itensRemun.vrRubr, 2)
                                                            objInfoVantagens.indApurIR = itensRemun.indApurIR

                                                            instInfoApurItensRemun.Add(objInfoVantagens)

                                                        End If

                                                    End If
                                                ElseIf existsRubr > 1 Then

                                                    ' Takes this worker's items sharing this ideDmDev
                                                    ' to find the worker's category.
                                                    Dim lCategoria = resInfoPerApur_ItensRemunTodos.Where(Function(x) x.ideDmDev = itensRemun.ideDmDev And x.IDTrabalhador = itensRemun.IDTrabalhador).ToList

                                                    ' SingleOrDefault throws InvalidOperationException
                                                    ' when this worker's items sharing this ideDmDev
                                                    ' carry more than one distinct category. The Catch
                                                    ' below then discards the whole result.
                                                    Dim categoria As Integer = lCategoria.Select(Function(x) x.categoria).Distinct.SingleOrDefault

                                                    ' In this multi-item branch neither category path
                                                    ' checks CodIncFGTS. Both paths add the item only
                                                    ' when its codRubr is not yet in this
                                                    ' demonstrative's list.
                                                    If categoria = 20 Or categoria = 12 Or categoria = 19 Or categoria = 2 Then

                                                        Dim codRubrParcela = lCategoria.Where(Function(x) x.codRubr = itensRemun.codRubr).FirstOrDefault

                                                        ' This deduplicates by codRubr within the current
                                                        ' item list. For example, items A, A and B for one
                                                        ' demonstrative produce A once and B once, and the
                                                        ' first A in query order supplies the values.
                                                        Dim existsRubrParc = instInfoApurItensRemun.Where(Function(exists) exists.codRubr = itensRemun.codRubr).Count

                                                        If existsRubrParc = 0 Then

                                                            Dim objInfoVantagensParcela As New S1207InfoPerApur_ItensRemun
                                                            objInfoVantagensParcela.IDTrabalhador = itensRemun.IDTrabalhador
                                                            objInfoVantagensParcela.ideDmDev = itensRemun.ideDmDev
                                                            objInfoVantagensParcela.codRubr = itensRemun.codRubr
                                                            objInfoVantagensParcela.ideTabRubr = itensRemun.ideTabRubr
                                                            objInfoVantagensParcela.qtdRubr = FormatDecimalPlaces(itensRemun.qtdRubr, 2)
                                                            objInfoVantagensParcela.fatorRubr = FormatDecimalPlaces(itensRemun.fatorRubr, 2)
                                                            objInfoVantagensParcela.vrRubr = FormatDecimalPlaces(itensRemun.vrRubr, 2)
                                                            objInfoVantagensParcela.indApurIR = itensRemun.indApurIR

                                                            instInfoApurItensRemun.Add(objInfoVantagensParcela)

                                                        End If

                                                    Else

                                                        Dim codRubrFerias = lCategoria.Where(Function(x) x.codRubr = itensRemun.codRubr And x.categoria = categoria).FirstOrDefault

                                                        ' This is the same codRubr check as the category
                                                        ' path above. The two paths build identical items,
                                                        ' so the category does not change the outcome here.
                                                        Dim existsRubrFer = instInfoApurItensRemun.Where(Function(exists) exists.codRubr = itensRemun.codRubr).Count

                                                        If existsRubrFer = 0 Then
                                                            Dim objInfoVantagensFeria As New S1207InfoPerApur_ItensRemun
                                                            objInfoVantagensFeria.IDTrabalhador = itensRemun.IDTrabalhador
                                                            objInfoVantagensFeria.ideDmDev = itensRemun.ideDmDev
                                                            objInfoVantagensFeria.codRubr = itensRemun.codRubr
                                                            objInfoVantagensFeria.ideTabRubr = itensRemun.ideTabRubr
                                                            objInfoVantagensFeria.qtdRubr = FormatDecimalPlaces(itensRemun.qtdRubr, 2)
                                                            objInfoVantagensFeria.fatorRubr = FormatDecimalPlaces(itensRemun.fatorRubr, 2)
                                                            objInfoVantagensFeria.vrRubr = FormatDecimalPlaces(itensRemun.vrRubr, 2)
                                                            objInfoVantagensFeria.indApurIR = itensRemun.indApurIR

                                                            instInfoApurItensRemun.Add(objInfoVantagensFeria)
                                                        End If

                                                    End If

                                                End If

                                            End If

                                        Next

                                        ' This list may be empty when every item was filtered out.
                                        ' It is still attached, never left unset.
                                        objIdeEstab.listaInfoPerApur_ItensRemun = instInfoApurItensRemun
                                    End If

                                    ' Added even when the item list is empty, so an establishment
                                    ' entry exists for every matching establishment row.
                                    instInfoEstab.Add(objIdeEstab)

                                End If

                            Next


                            ' The establishment list is attached after the loop over all
                            ' establishment rows, so it holds at most one entry for this worker.
                            o.listaInfoPerApur_IdeEstab = instInfoEstab

                            ' Adding the demonstrative here is what makes the count at the top of
                            ' the loop reject later rows for the same IDTrabalhador.
                            lDmDevMap.Add(o)
                        End If
                    Next

                    ' Attaches the demonstratives gathered for this CPF across all candidate rows,
                    ' one per IDTrabalhador.
                    itm.listaDmDev = lDmDevMap

                    ' Each CPF from the first query is appended exactly once, in ascending CPF
                    ' order.
                    retorno.Add(itm)
                Next

                ' The list is complete only after every CPF has been processed. An exception
                ' anywhere, including in BuscaNome or BuscaMovimento, discards all of it.
                Return retorno

            End Using
        Catch ex As Exception
            ' The full exception text, stack trace included, is shown in a modal message box, so
            ' this path needs a UI thread.
            MsgBox(ex.ToString)
            ' Callers receive Nothing, not an empty list, after any exception caught here.
            Return Nothing
        End Try

    End Function
End Class
