' Builds, for the month given by [Shared].Ano and [Shared].Mes, one S1207Mapping per CPF. Each
' entry holds that person's payments (S1207DmDev), at most one establishment entry per payment,
' and the pay items under that entry. BuscaCalculoMensal first runs all of its Dapper queries on
' one connection: the CPF list, payment rows, establishment rows, pay items from the AFPAI12,
' AFPAI16 and AFPAI20 groups, and income-tax items from BasesItemIR. It then walks the CPF list in
' memory, matching rows by cpf, ideDmDev and nrBeneficio and copying the matched items. Last, it
' rewrites each payment's item list by netting and removal rules keyed on item codes. Any
' exception shows a message box and returns an empty list.
Imports Dapper

Partial Public Class S1207Business

    ''' <summary>
    ''' Takes no arguments; the period comes from [Shared].Ano and [Shared].Mes, both strings that
    ''' must parse as integers. All thirteen queries finish before the nested loops start, so the
    ''' loops read only in-memory lists. The exceptions are BuscaNome, called once per CPF, and
    ''' BuscaMovimento, called once per kept payment. The result has one entry per CPF returned by
    ''' the first query, in that query's CPF order.
    ''' </summary>
    Public Function BuscaCalculoMensal() As List(Of S1207Mapping)
        ' The Using block sits inside this Try. An exception from a query, from CInt or from any
        ' SingleOrDefault below therefore disposes the connection first and then lands in the
        ' Catch at the end, which discards all work done so far.
        Try

            ' One connection serves every query in the method and is disposed when the Using block
            ' ends, on both the normal return and the exception path.
            Using conn As SqlClient.SqlConnection = New Connection().banco


                ' Receives one S1207Mapping per CPF of resultado, in the same order, including
                ' CPFs for which no payment later matches.
                Dim calculo As New List(Of S1207Mapping)
                ' Mes is left-padded to two digits and Ano is used as it stands. A Mes of "5"
                ' gives Ano followed by "-05", while "11" stays "11". The same perApur string is
                ' written to every entry.
                Dim perApur As String = [Shared].Ano + "-" + [Shared].Mes.PadLeft(2, "0"c)
                ' Dapper binds these two properties to @Ano and @Mes in every query below. CInt
                ' throws on a non-numeric Ano or Mes, which ends the run in the Catch before any
                ' query is sent.
                Dim parametros = New With {.Ano = CInt([Shared].Ano), .Mes = CInt([Shared].Mes)}


                Dim Sql As String = ""

                ' Returns one row per CPF that meets all of these: a month record with a listed
                ' TIPMOVTO and NaoGerarEsocial = 0, a benefit row with DELETADO null,
                ' PensaoJudicial not 'S', and a Movimento of calc type 10, 11, 12, 20, 22, 30, 31
                ' or 40. Because the WHERE tests Movimento.IDTipoCalculo, rows without a matching
                ' Movimento are dropped despite the LEFT JOIN. Only CPFs found here reach the
                ' output, so these filters also limit what the later queries contribute.
                Sql = "SELECT DISTINCT afpai09.CPF AS cpf FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI12 ON AFPAI07.CODEMP = AFPAI12.CODEMP AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA AND AFPAI07.ANO = AFPAI12.ANO AND AFPAI07.MES = AFPAI12.MES AND AFPAI07.CHAPA = AFPAI12.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN ItemESocial ON AFPAI07.CODEMP = ItemESocial.CODEMP AND AFPAI07.CODFIRMA = ItemESocial.CODFIRMA AND AFPAI07.ANO = ItemESocial.ANO AND AFPAI07.MES = ItemESocial.MES LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo INNER JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND TrabalhadorBeneficioPrevidenciario.CODFIRMA = AFPAI07.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ano = @Ano AND AFPAI07.mes = @Mes AND AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24) AND afpai07.NaoGerarEsocial = 0  AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL AND ( AFPAI09.PensaoJudicial IS NULL OR AFPAI09.PensaoJudicial <> 'S' ) AND Movimento.IDTipoCalculo IN (10,11,12,20,22,30,31,40) ORDER BY AFPAI09.cpf"
                ' Only Cpf is read from these rows. The ORDER BY on cpf fixes the order of the
                ' returned list.
                Dim resultado As List(Of S1207Mapping) = conn.Query(Of S1207Mapping)(Sql, parametros).ToList()


                Dim sqlDmDev As String = ""

                ' Returns payment rows from the AFPAI12 group, calc types 10, 11, 12 and 40. Each
                ' AFPAI12 line is tied to Movimento by MOVTO and to ItemESocial by CodVendes and
                ' IDTipoCalculo, so a payment appears only when at least one of its lines maps to
                ' an ItemESocial entry. The benefit join is LEFT and a missing benefit row also
                ' passes the DELETADO IS NULL test, so a row can carry a null nrBeneficio.
                sqlDmDev = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador,AFPAI09.cpf as cpf, AFPAI12.CHAPA, Movimento.ID AS ideDmDev, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI12 ON AFPAI07.CODEMP = AFPAI12.CODEMP AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA AND AFPAI07.ANO = AFPAI12.ANO AND AFPAI07.MES = AFPAI12.MES AND AFPAI07.CHAPA = AFPAI12.CHAPA LEFT JOIN ItemESocial ON AFPAI12.CODEMP = ItemESocial.CodEmp AND AFPAI12.CODFIRMA = ItemESocial.CodFirma AND AFPAI12.ANO = ItemESocial.Ano AND AFPAI12.MES = ItemESocial.Mes AND AFPAI12.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI12.CODEMP AND Movimento.CodFirma = AFPAI12.CODFIRMA AND Movimento.ANO = AFPAI12.ANO AND Movimento.Mes = AFPAI12.MES AND Movimento.MOVTO = AFPAI12.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND( Movimento.IDTipoCalculo IN ( 10, 11, 12, 40) ) AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL AND AFPAI07.NaoGerarEsocial = 0 and AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24) ORDER BY AFPAI09.ID"
                Dim listDmDev1 As List(Of S1207DmDev) = conn.Query(Of S1207DmDev)(sqlDmDev, parametros).ToList()

                Dim sqlDmDev2 As String = ""

                sqlDmDev2 = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.cpf as cpf, AFPAI16.CHAPA, Movimento.ID AS ideDmDev, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND( Movimento.IDTipoCalculo IN ( 20, 22)) AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL AND AFPAI07.NaoGerarEsocial = 0 and AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24) ORDER BY AFPAI09.ID"
                ' Same shape as the AFPAI12 query, built from the AFPAI16 lines for calc types 20
                ' and 22.
                Dim listDmDev2 As List(Of S1207DmDev) = conn.Query(Of S1207DmDev)(sqlDmDev2, parametros).ToList()

                Dim sqlDmDev3 As String = ""

                sqlDmDev3 = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.cpf AS cpf, AFPAI20.CHAPA, Movimento.ID AS ideDmDev, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CodFirma AND AFPAI20.ANO = ItemESocial.Ano AND AFPAI20.MES = ItemESocial.Mes AND AFPAI20.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI20.CODEMP AND Movimento.CodFirma = AFPAI20.CODFIRMA AND Movimento.ANO = AFPAI20.ANO AND Movimento.Mes = AFPAI20.MES AND Movimento.MOVTO = AFPAI20.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND( Movimento.IDTipoCalculo IN (30, 31)) AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL AND AFPAI07.NaoGerarEsocial = 0 and AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24) ORDER BY AFPAI09.ID"
                ' Same shape again, built from the AFPAI20 lines for calc types 30 and 31.
                Dim listDmDev3 As List(Of S1207DmDev) = conn.Query(Of S1207DmDev)(sqlDmDev3, parametros).ToList()

                ' The order of these appends matters. The payment loop keeps only the first row
                ' per ideDmDev for each person. A payment found in more than one group is
                ' therefore built from its AFPAI12 row first, then AFPAI16, then AFPAI20, and
                ' within a group from the lowest AFPAI09.ID. That kept row's nrBeneficio decides
                ' which establishment and item rows match the payment.
                Dim listFinal As New List(Of S1207DmDev)
                listFinal.AddRange(listDmDev1)
                listFinal.AddRange(listDmDev2)
                listFinal.AddRange(listDmDev3)


                Dim sqlInfoPerApur_IdeEstab As String = ""
                ' Each establishment row has tpInsc fixed at 1 and nrInsc taken from AFPAI02.CGC
                ' for the same company, firm and month. Movimento is joined on company, firm and
                ' month only, so each person's row pairs with every Movimento of the listed calc
                ' types that month; the payment loop narrows this by ideDmDev. Rows need a
                ' non-null NumeroBeneficio, so a payment without a benefit number gets no
                ' establishment entry and hence no items.
                sqlInfoPerApur_IdeEstab = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.cpf AS cpf, AFPAI09.CHAPA, Movimento.ID AS ideDmDev, 1 as tpInsc, AFPAI02.CGC as nrInsc, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CodFirma AND AFPAI20.ANO = ItemESocial.Ano AND AFPAI20.MES = ItemESocial.Mes AND AFPAI20.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND( Movimento.IDTipoCalculo IN ( 10, 11, 12, 20, 22, 30, 31, 40) ) AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL AND TrabalhadorBeneficioPrevidenciario.NumeroBeneficio IS NOT NULL AND AFPAI07.NaoGerarEsocial = 0 and AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24) ORDER BY AFPAI09.ID"
                Dim listInfoPerApur_IdeEstab As List(Of S1207InfoPerApur_IdeEstab) = conn.Query(Of S1207InfoPerApur_IdeEstab)(sqlInfoPerApur_IdeEstab, parametros).ToList()

                Dim sqlInfoPerApur_ItensRemun As String = ""

                ' Returns pay items from the AFPAI12 group. ideTabRubr is the CodVendes, qtdRubr
                ' and fatorRubr both take HVENDES, vrRubr takes VALVENDES, and indApurIR is 0.
                ' codigoTabela and INCFGTS come from AFPAI03 for the same CodVendes and month;
                ' codigoTabela drives the gross and "50" rules in the rewrite. No DELETADO test is
                ' made on the benefit row here, so items reach a payment only through the
                ' nrBeneficio equality test later.
                sqlInfoPerApur_ItensRemun = "SELECT DISTINCT AFPAI09.cpf, AFPAI09.ID as IDTrabalhador, AFPAI12.CHAPA, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio , Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI12.HVENDES AS qtdRubr, AFPAI12.HVENDES AS fatorRubr, AFPAI12.VALVENDES AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS, AFPAI03.INCFGTS, AFPAI03.CODTAB as codigoTabela FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI12 ON AFPAI07.CODEMP = AFPAI12.CODEMP AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA AND AFPAI07.ANO = AFPAI12.ANO AND AFPAI07.MES = AFPAI12.MES AND AFPAI07.CHAPA = AFPAI12.CHAPA LEFT JOIN ItemESocial ON AFPAI12.CODEMP = ItemESocial.CodEmp AND AFPAI12.CODFIRMA = ItemESocial.CodFirma AND AFPAI12.ANO = ItemESocial.Ano AND AFPAI12.MES = ItemESocial.Mes AND AFPAI12.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI12.CODEMP AND Movimento.CodFirma = AFPAI12.CODFIRMA AND Movimento.ANO = AFPAI12.ANO AND Movimento.Mes = AFPAI12.MES AND Movimento.MOVTO = AFPAI12.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA LEFT JOIN AFPAI03 on ItemESocial.CODEMP = AFPAI03.CODEMP and ItemESocial.CODFIRMA = AFPAI03.CODFIRMA and afpai03.ANO = ItemESocial.ano and ItemESocial.mes = AFPAI03.mes and AFPAI03.CODVENDES = ItemESocial.CODVENDES WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND( Movimento.IDTipoCalculo IN ( 10, 11, 12, 40)) AND AFPAI07.NaoGerarEsocial = 0 and AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24) "

                Dim listInfoPerApur_ItensRemun1 As List(Of S1207InfoPerApur_ItensRemun) = conn.Query(Of S1207InfoPerApur_ItensRemun)(sqlInfoPerApur_ItensRemun, parametros).ToList()

                ' Same columns as the AFPAI12 item query, read from the AFPAI16 lines for calc
                ' types 20 and 22.
                sqlInfoPerApur_ItensRemun = "SELECT DISTINCT AFPAI09.cpf, AFPAI09.ID AS IDTrabalhador, AFPAI16.CHAPA, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI16.HVENDES AS qtdRubr, AFPAI16.HVENDES AS fatorRubr, AFPAI16.VALVENDES AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS, AFPAI03.INCFGTS, AFPAI03.CODTAB AS codigoTabela FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA LEFT JOIN AFPAI03 ON ItemESocial.CODEMP = AFPAI03.CODEMP AND ItemESocial.CODFIRMA = AFPAI03.CODFIRMA AND afpai03.ANO = ItemESocial.ano AND ItemESocial.mes = AFPAI03.mes AND AFPAI03.CODVENDES = ItemESocial.CODVENDES WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND( Movimento.IDTipoCalculo IN (20, 22)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN (6, 7, 9, 17, 18, 19, 21, 23, 24)"

                Dim listInfoPerApur_ItensRemun2 As List(Of S1207InfoPerApur_ItensRemun) = conn.Query(Of S1207InfoPerApur_ItensRemun)(sqlInfoPerApur_ItensRemun, parametros).ToList()

                ' Same columns again, read from the AFPAI20 lines for calc types 30 and 31.
                sqlInfoPerApur_ItensRemun = "SELECT DISTINCT AFPAI09.cpf, AFPAI09.ID AS IDTrabalhador, AFPAI20.CHAPA, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI20.HVENDES AS qtdRubr, AFPAI20.HVENDES AS fatorRubr, AFPAI20.VALVENDES AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS, AFPAI03.INCFGTS, AFPAI03.CODTAB as codigoTabela FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CodFirma AND AFPAI20.ANO = ItemESocial.Ano AND AFPAI20.MES = ItemESocial.Mes AND AFPAI20.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI20.CODEMP AND Movimento.CodFirma = AFPAI20.CODFIRMA AND Movimento.ANO = AFPAI20.ANO AND Movimento.Mes = AFPAI20.MES AND Movimento.MOVTO = AFPAI20.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA LEFT JOIN AFPAI03 ON ItemESocial.CODEMP = AFPAI03.CODEMP AND ItemESocial.CODFIRMA = AFPAI03.CODFIRMA AND afpai03.ANO = ItemESocial.ano AND ItemESocial.mes = AFPAI03.mes AND AFPAI03.CODVENDES = ItemESocial.CODVENDES WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND( Movimento.IDTipoCalculo IN ( 30,31)) AND AFPAI07.NaoGerarEsocial = 0 and AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24)"

                Dim listInfoPerApur_ItensRemun3 As List(Of S1207InfoPerApur_ItensRemun) = conn.Query(Of S1207InfoPerApur_ItensRemun)(sqlInfoPerApur_ItensRemun, parametros).ToList()
                ' Items are appended in a fixed order: the three AFPAI groups first, then the IR
                ' rows. That order becomes the order of items in each payment and decides which
                ' row of a repeated code is kept.
                Dim listInfoPerApur_ItensRemunFinal As New List(Of S1207InfoPerApur_ItensRemun)

                listInfoPerApur_ItensRemunFinal.AddRange(listInfoPerApur_ItensRemun1)
                listInfoPerApur_ItensRemunFinal.AddRange(listInfoPerApur_ItensRemun2)
                listInfoPerApur_ItensRemunFinal.AddRange(listInfoPerApur_ItensRemun3)

                'esses abaixos são dos imposto de renda gerados
                sqlInfoPerApur_ItensRemun = "SELECT DISTINCT AFPAI09.cpf, AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, NULL AS qtdRubr, NULL AS fatorRubr, BasesItemIR.Desconto65 AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN ItemESocial ON BasesItemIR.CODEMP = ItemESocial.CodEmp AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma AND BasesItemIR.ANO = ItemESocial.Ano AND BasesItemIR.MES = ItemESocial.Mes LEFT JOIN Movimento ON Movimento.CodEmp = ItemESocial.CODEMP AND Movimento.CodFirma = ItemESocial.CODFIRMA AND Movimento.ANO = ItemESocial.ANO AND Movimento.Mes = ItemESocial.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND BasesItemIR.IdMovimento = Movimento.ID WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND( Movimento.IDTipoCalculo IN (10, 11, 12, 40)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN (6, 7, 9, 17, 18, 19, 21, 23, 24) AND BasesItemIR.Desconto65 > 0 AND (BasesItemIR.MolestiaGrave IS NULL OR BasesItemIR.MolestiaGrave = 0) AND ItemESocial.Deletado IS NULL AND ItemESocial.CODVENDES = 1015"

                ' Rows from the query just above come from BasesItemIR rather than from AFPAI
                ' lines. Each has the fixed CodVendes 1015 and null qtdRubr and fatorRubr. vrRubr
                ' is Desconto65, taken only when it is above 0 and MolestiaGrave is null or 0, for
                ' calc types 10, 11, 12 and 40. No codigoTabela or INCFGTS is selected, so those
                ' properties keep whatever value the mapping class starts them with. Movimento is
                ' matched through BasesItemIR.IdMovimento, which sets ideDmDev.
                Dim listInfoPerApur_ItensRemun As List(Of S1207InfoPerApur_ItensRemun) = conn.Query(Of S1207InfoPerApur_ItensRemun)(sqlInfoPerApur_ItensRemun, parametros).ToList()


                ' The 1015 rows are appended after the three AFPAI groups. Together with the
                ' appends below, the IR part of the list runs 1015, 1017, 1018, 1019, then 1020.
                listInfoPerApur_ItensRemunFinal.AddRange(listInfoPerApur_ItensRemun)

                'esses abaixos também são dos imposto de renda gerados
                sqlInfoPerApur_ItensRemun = "SELECT DISTINCT AFPAI09.cpf, AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, NULL AS qtdRubr, NULL AS fatorRubr, BasesItemIR.MolestiaGrave AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN ItemESocial ON BasesItemIR.CODEMP = ItemESocial.CodEmp AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma AND BasesItemIR.ANO = ItemESocial.Ano AND BasesItemIR.MES = ItemESocial.Mes LEFT JOIN Movimento ON Movimento.CodEmp = ItemESocial.CODEMP AND Movimento.CodFirma = ItemESocial.CODFIRMA AND Movimento.ANO = ItemESocial.ANO AND Movimento.Mes = ItemESocial.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND BasesItemIR.IdMovimento = Movimento.ID WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND( Movimento.IDTipoCalculo IN (10, 11, 12, 40)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN (6, 7, 9, 17, 18, 19, 21, 23, 24) AND BasesItemIR.MolestiaGrave > 0 AND ItemESocial.Deletado IS NULL AND ItemESocial.CODVENDES = 1017"

                ' Returns 1017 items, whose vrRubr is MolestiaGrave when above 0, for calc types
                ' 10, 11, 12 and 40. The 1015 query requires MolestiaGrave to be null or 0, so a
                ' single BasesItemIR row yields at most one of the 1015 and 1017 items.
                listInfoPerApur_ItensRemun = conn.Query(Of S1207InfoPerApur_ItensRemun)(sqlInfoPerApur_ItensRemun, parametros).ToList()
                listInfoPerApur_ItensRemunFinal.AddRange(listInfoPerApur_ItensRemun)

                sqlInfoPerApur_ItensRemun = "SELECT DISTINCT AFPAI09.cpf, AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, NULL AS qtdRubr, NULL AS fatorRubr, BasesItemIR.MolestiaGrave AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN ItemESocial ON BasesItemIR.CODEMP = ItemESocial.CodEmp AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma AND BasesItemIR.ANO = ItemESocial.Ano AND BasesItemIR.MES = ItemESocial.Mes LEFT JOIN Movimento ON Movimento.CodEmp = ItemESocial.CODEMP AND Movimento.CodFirma = ItemESocial.CODFIRMA AND Movimento.ANO = ItemESocial.ANO AND Movimento.Mes = ItemESocial.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND BasesItemIR.IdMovimento = Movimento.ID WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND( Movimento.IDTipoCalculo IN (20, 21, 22)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN (6, 7, 9, 17, 18, 19, 21, 23, 24) AND BasesItemIR.MolestiaGrave > 0 AND ItemESocial.Deletado IS NULL AND ItemESocial.CODVENDES = 1018"

                ' Returns 1018 items from the same MolestiaGrave source, for calc types 20, 21 and
                ' 22. A 1017 or 1018 item in a payment later causes that payment's "50" item and
                ' any remaining gross item to be removed.
                listInfoPerApur_ItensRemun = conn.Query(Of S1207InfoPerApur_ItensRemun)(sqlInfoPerApur_ItensRemun, parametros).ToList()
                listInfoPerApur_ItensRemunFinal.AddRange(listInfoPerApur_ItensRemun)

                'esse abaixo eh pro simplificado
                sqlInfoPerApur_ItensRemun = "SELECT DISTINCT AFPAI09.cpf, AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, NULL AS qtdRubr, NULL AS fatorRubr, BasesItemIR.DescontoSimp AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN ItemESocial ON BasesItemIR.CODEMP = ItemESocial.CodEmp AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma AND BasesItemIR.ANO = ItemESocial.Ano AND BasesItemIR.MES = ItemESocial.Mes LEFT JOIN Movimento ON Movimento.CodEmp = ItemESocial.CODEMP AND Movimento.CodFirma = ItemESocial.CODFIRMA AND Movimento.ANO = ItemESocial.ANO AND Movimento.Mes = ItemESocial.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND BasesItemIR.IdMovimento = Movimento.ID WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND( Movimento.IDTipoCalculo IN (10, 11, 12, 40)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN (6, 7, 9, 17, 18, 19, 21, 23, 24) AND BasesItemIR.DescontoSimp > 0 AND ItemESocial.Deletado IS NULL AND ItemESocial.CODVENDES = 1019"

                ' Returns 1019 items, whose vrRubr is DescontoSimp when above 0, for calc types
                ' 10, 11, 12 and 40. The rewrite below counts only codes 1015 to 1018 and takes no
                ' action keyed on 1019.
                listInfoPerApur_ItensRemun = conn.Query(Of S1207InfoPerApur_ItensRemun)(sqlInfoPerApur_ItensRemun, parametros).ToList()
                listInfoPerApur_ItensRemunFinal.AddRange(listInfoPerApur_ItensRemun)

                sqlInfoPerApur_ItensRemun = "SELECT DISTINCT AFPAI09.cpf, AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, NULL AS qtdRubr, NULL AS fatorRubr, BasesItemIR.DescontoSimp AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI07.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI07.CHAPA LEFT JOIN BasesItemIR ON AFPAI07.CODEMP = BasesItemIR.CODEMP AND AFPAI07.CODFIRMA = BasesItemIR.CODFIRMA AND AFPAI07.ANO = BasesItemIR.ANO AND AFPAI07.MES = BasesItemIR.MES AND AFPAI07.CHAPA = BasesItemIR.CHAPA LEFT JOIN ItemESocial ON BasesItemIR.CODEMP = ItemESocial.CodEmp AND BasesItemIR.CODFIRMA = ItemESocial.CodFirma AND BasesItemIR.ANO = ItemESocial.Ano AND BasesItemIR.MES = ItemESocial.Mes LEFT JOIN Movimento ON Movimento.CodEmp = ItemESocial.CODEMP AND Movimento.CodFirma = ItemESocial.CODFIRMA AND Movimento.ANO = ItemESocial.ANO AND Movimento.Mes = ItemESocial.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo AND BasesItemIR.IdMovimento = Movimento.ID WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND( Movimento.IDTipoCalculo IN (20, 21, 22)) AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN (6, 7, 9, 17, 18, 19, 21, 23, 24) AND BasesItemIR.DescontoSimp > 0 AND ItemESocial.Deletado IS NULL AND ItemESocial.CODVENDES = 1020"

                ' Returns 1020 items from the same DescontoSimp source, for calc types 20, 21 and
                ' 22. Like 1019, code 1020 is not counted by the rewrite.
                listInfoPerApur_ItensRemun = conn.Query(Of S1207InfoPerApur_ItensRemun)(sqlInfoPerApur_ItensRemun, parametros).ToList()
                listInfoPerApur_ItensRemunFinal.AddRange(listInfoPerApur_ItensRemun)

                ' For each CPF, every payment row, establishment row and item row is scanned in
                ' full, and the Count guards rescan the lists being built. Work therefore grows
                ' with the product of these list sizes.
                For Each person In resultado

                    ' An entry is created for every CPF, even one for which no payment row
                    ' matches; its listaDmDev then stays empty.
                    Dim dado As New S1207Mapping
                    dado.Cpf = person.Cpf

                    ' BuscaNome runs once per CPF, inside the open Using block.
                    dado.nome = BuscaNome(person.Cpf)

                    ' indApuracao is 1 for every entry, and perApur is the same string for all of
                    ' them.
                    dado.indApuracao = 1
                    dado.perApur = perApur

                    ' Built fresh for each person, so the ideDmDev guard below only stops repeats
                    ' within one person's payments.
                    Dim listDmDev As New List(Of S1207DmDev)
                    For Each itemFinal In listFinal

                        ' cont is nonzero once a payment with this ideDmDev has been added for
                        ' this person. The same payment can arrive from more than one group or
                        ' once per CHAPA, and only the first row is kept. Example: rows with
                        ' ideDmDev 7 from both the AFPAI12 and the AFPAI16 group give one payment,
                        ' built from the AFPAI12 row.
                        Dim cont As Integer = listDmDev.Where(Function(s) s.ideDmDev = itemFinal.ideDmDev).Count()


                        If person.Cpf = itemFinal.cpf And cont = 0 Then

                            Dim dmDev As New S1207DmDev
                            dmDev.IDTrabalhador = itemFinal.IDTrabalhador
                            dmDev.cpf = itemFinal.cpf
                            dmDev.ideDmDev = itemFinal.ideDmDev
                            dmDev.nrBeneficio = itemFinal.nrBeneficio
                            ' dtPgto comes from BuscaMovimento, called once per kept payment with
                            ' that payment's ideDmDev.
                            dmDev.dtPgto = BuscaMovimento(dmDev.ideDmDev)

                            ' Rebuilt for each payment. Only establishment rows with this person's
                            ' cpf, this ideDmDev and this payment's nrBeneficio are taken.
                            Dim listIdeEstab As New List(Of S1207InfoPerApur_IdeEstab)
                            For Each itemInfoPerApur_IdeEstab In listInfoPerApur_IdeEstab

                                ' Every entry added here carries the payment's ideDmDev, so cont2
                                ' becomes 1 after the first match. All later rows are then
                                ' skipped, such as extra rows from a second AFPAI02 CGC. Each
                                ' payment therefore gets at most one establishment entry, whose
                                ' nrInsc comes from the first matching row in AFPAI09.ID order.
                                Dim cont2 As Integer = listIdeEstab.Where(Function(s) s.ideDmDev = itemInfoPerApur_IdeEstab.ideDmDev).Count()


                                ' All three keys must match. Because cont2 keys on ideDmDev alone,
                                ' a second row for the same payment with another nrInsc is ignored
                                ' rather than becoming a second establishment.
                                If itemInfoPerApur_IdeEstab.cpf = person.Cpf And itemFinal.ideDmDev = itemInfoPerApur_IdeEstab.ideDmDev And itemFinal.nrBeneficio = itemInfoPerApur_IdeEstab.nrBeneficio And cont2 = 0 Then
                                    Dim infoPerApur_IdeEstab As New S1207InfoPerApur_IdeEstab
                                    infoPerApur_IdeEstab.IDTrabalhador = dmDev.IDTrabalhador
                                    infoPerApur_IdeEstab.ideDmDev = itemFinal.ideDmDev
                                    infoPerApur_IdeEstab.tpInsc = itemInfoPerApur_IdeEstab.tpInsc
                                    infoPerApur_IdeEstab.nrInsc = itemInfoPerApur_IdeEstab.nrInsc

                                    ' Collects this payment's copied items. The rewrite further
                                    ' down reads and edits the list in place, and the list then
                                    ' becomes the establishment entry's item list.
                                    Dim listItensRemun As New List(Of S1207InfoPerApur_ItensRemun)
                                    If person.Cpf = itemInfoPerApur_IdeEstab.cpf And itemFinal.ideDmDev = itemInfoPerApur_IdeEstab.ideDmDev And itemFinal.nrBeneficio = itemInfoPerApur_IdeEstab.nrBeneficio Then


                                        For Each itemInfoPerApur_ItensRemun In listInfoPerApur_ItensRemunFinal
                                            ' The item's nrBeneficio is compared with the
                                            ' establishment row's value, which equals the
                                            ' payment's, so items whose benefit number differs
                                            ' from the payment's are left out. The current row is
                                            ' always among those counted next, so cont3 is at
                                            ' least 1 here.
                                            If itemInfoPerApur_ItensRemun.cpf = person.Cpf And itemInfoPerApur_ItensRemun.ideDmDev = itemFinal.ideDmDev And itemInfoPerApur_IdeEstab.nrBeneficio = itemInfoPerApur_ItensRemun.nrBeneficio Then
                                                ' cont3 counts this person's, payment's and benefit's
                                                ' rows with the same ideTabRubr. A code seen only
                                                ' once goes through the first branch. A code seen
                                                ' more than once goes to the second branch, which
                                                ' copies a row only while its code is not yet in the
                                                ' payment.
                                                Dim cont3 As Integer = listInfoPerApur_ItensRemunFinal.Where(Function(s) s.cpf = person.Cpf And s.ideDmDev = itemFinal.ideDmDev And s.nrBeneficio = itemInfoPerApur_IdeEstab.nrBeneficio And s.ideTabRubr = itemInfoPerApur_ItensRemun.ideTabRubr).Count()

                                                If cont3 = 1 Then

                                                    ' For a code seen once in categories 20, 12, 19 and
                                                    ' 2, the row is copied only when CodIncFGTS is "00".
                                                    ' Example: a category-12 row with CodIncFGTS "11" is
                                                    ' dropped, while the same row in category 1 is
                                                    ' copied.
                                                    If itemInfoPerApur_ItensRemun.categoria = 20 Or itemInfoPerApur_ItensRemun.categoria = 12 Or itemInfoPerApur_ItensRemun.categoria = 19 Or itemInfoPerApur_ItensRemun.categoria = 2 Then

                                                        If itemInfoPerApur_ItensRemun.CodIncFGTS = "00" Then
                                                            ' A new object is built instead of adding the query
                                                            ' row itself, so the in-place vrRubr edits below
                                                            ' touch only this payment's list. categoria,
                                                            ' CodIncFGTS and INCFGTS are not carried over to the
                                                            ' copy.
                                                            Dim itemInfoPerApur_ItensRemunFinal2 As New S1207InfoPerApur_ItensRemun
                                                            itemInfoPerApur_ItensRemunFinal2.IDTrabalhador = itemInfoPerApur_ItensRemun.IDTrabalhador
                                                            itemInfoPerApur_ItensRemunFinal2.cpf = itemInfoPerApur_ItensRemun.cpf
                                                            itemInfoPerApur_ItensRemunFinal2.ideDmDev = itemInfoPerApur_ItensRemun.ideDmDev
                                                            itemInfoPerApur_ItensRemunFinal2.nrBeneficio = itemInfoPerApur_ItensRemun.nrBeneficio
                                                            itemInfoPerApur_ItensRemunFinal2.codRubr = itemInfoPerApur_ItensRemun.codRubr
                                                            itemInfoPerApur_ItensRemunFinal2.ideTabRubr = itemInfoPerApur_ItensRemun.ideTabRubr
                                                            ' The three amounts pass through
                                                            ' FormatDecimalPlaces(2). For the BasesItemIR rows,
                                                            ' qtdRubr and fatorRubr arrive from SQL NULL, so
                                                            ' that call receives whatever Dapper maps NULL to
                                                            ' for these properties.
                                                            itemInfoPerApur_ItensRemunFinal2.qtdRubr = itemInfoPerApur_ItensRemun.qtdRubr.FormatDecimalPlaces(2)
                                                            itemInfoPerApur_ItensRemunFinal2.fatorRubr = itemInfoPerApur_ItensRemun.fatorRubr.FormatDecimalPlaces(2)
                                                            itemInfoPerApur_ItensRemunFinal2.vrRubr = itemInfoPerApur_ItensRemun.vrRubr.FormatDecimalPlaces(2)
                                                            itemInfoPerApur_ItensRemunFinal2.indApurIR = itemInfoPerApur_ItensRemun.indApurIR
                                                            itemInfoPerApur_ItensRemunFinal2.codigoTabela = itemInfoPerApur_ItensRemun.codigoTabela
                                                            itemInfoPerApur_ItensRemunFinal2.IDTipoCalculo = itemInfoPerApur_ItensRemun.IDTipoCalculo
                                                            listItensRemun.Add(itemInfoPerApur_ItensRemunFinal2)
                                                        End If

                                                    Else

                                                        ' For any other category, the single-occurrence row
                                                        ' is copied whatever its CodIncFGTS.
                                                        If (itemInfoPerApur_ItensRemun.categoria <> 20 Or itemInfoPerApur_ItensRemun.categoria <> 12 Or itemInfoPerApur_ItensRemun.categoria <> 19 Or itemInfoPerApur_ItensRemun.categoria <> 2) Then
                                                            ' Same field-by-field copy as in the category branch
                                                            ' above.
                                                            Dim itemInfoPerApur_ItensRemunFinal2 As New S1207InfoPerApur_ItensRemun
                                                            itemInfoPerApur_ItensRemunFinal2.IDTrabalhador = itemInfoPerApur_ItensRemun.IDTrabalhador
                                                            itemInfoPerApur_ItensRemunFinal2.cpf = itemInfoPerApur_ItensRemun.cpf
                                                            itemInfoPerApur_ItensRemunFinal2.ideDmDev = itemInfoPerApur_ItensRemun.ideDmDev
                                                            itemInfoPerApur_ItensRemunFinal2.nrBeneficio = itemInfoPerApur_ItensRemun.nrBeneficio
                                                            itemInfoPerApur_ItensRemunFinal2.codRubr = itemInfoPerApur_ItensRemun.codRubr
                                                            itemInfoPerApur_ItensRemunFinal2.ideTabRubr = itemInfoPerApur_ItensRemun.ideTabRubr
                                                            itemInfoPerApur_ItensRemunFinal2.qtdRubr = itemInfoPerApur_ItensRemun.qtdRubr.FormatDecimalPlaces(2)
                                                            itemInfoPerApur_ItensRemunFinal2.fatorRubr = itemInfoPerApur_ItensRemun.fatorRubr.FormatDecimalPlaces(2)
                                                            itemInfoPerApur_ItensRemunFinal2.vrRubr = itemInfoPerApur_ItensRemun.vrRubr.FormatDecimalPlaces(2)
                                                            itemInfoPerApur_ItensRemunFinal2.indApurIR = itemInfoPerApur_ItensRemun.indApurIR
                                                            itemInfoPerApur_ItensRemunFinal2.codigoTabela = itemInfoPerApur_ItensRemun.codigoTabela
                                                            itemInfoPerApur_ItensRemunFinal2.IDTipoCalculo = itemInfoPerApur_ItensRemun.IDTipoCalculo
                                                            listItensRemun.Add(itemInfoPerApur_ItensRemunFinal2)
                                                        End If

                                                    End If
                                                ElseIf cont3 > 1 Then

                                                    ' Holds every row of this person, payment and
                                                    ' benefit, whatever its code. It is used only to
                                                    ' read the category.
                                                    Dim listaFiltrada As List(Of S1207InfoPerApur_ItensRemun) = listInfoPerApur_ItensRemunFinal.Where(Function(x) x.cpf = person.Cpf And x.ideDmDev = itemFinal.ideDmDev And x.nrBeneficio = itemInfoPerApur_IdeEstab.nrBeneficio).ToList()

                                                    ' SingleOrDefault over the distinct categories
                                                    ' throws when these rows carry more than one
                                                    ' category, which ends the whole run in the Catch.
                                                    ' The current row is always in the list, so the 0
                                                    ' default never applies.
                                                    Dim categoria As Integer = listaFiltrada.Select(Function(x) x.categoria).Distinct().SingleOrDefault()

                                                    ' For a repeated code, the category only picks the
                                                    ' branch. Both branches apply the same first-row
                                                    ' guard, and neither tests CodIncFGTS. A repeated
                                                    ' code in category 20, 12, 19 or 2 is therefore kept
                                                    ' even when its CodIncFGTS is not "00". Example: two
                                                    ' rows with ideTabRubr "30" and CodIncFGTS "11" give
                                                    ' one copy.
                                                    If categoria = 20 Or categoria = 12 Or categoria = 19 Or categoria = 2 Then 'ou FGTS simples

                                                        Dim cancodRubr1790 = listaFiltrada.Where(Function(x) x.cpf = person.Cpf And x.ideDmDev = itemFinal.ideDmDev And x.codRubr = "1790").FirstOrDefault()
                                                        ' A copy is added only while listItensRemun holds no
                                                        ' item with the current row's ideTabRubr for this
                                                        ' person and payment, so each repeated code is kept
                                                        ' once, at its first row.
                                                        Dim copia1790Existente = listItensRemun.Where(Function(x) x.cpf = person.Cpf And x.ideDmDev = itemFinal.ideDmDev And x.ideTabRubr = itemInfoPerApur_ItensRemun.ideTabRubr).Count

                                                        If copia1790Existente = 0 Then

                                                            ' Same copy as above, built from the row that
                                                            ' reaches the guard first.
                                                            Dim cancodRubr1790Final2 As New S1207InfoPerApur_ItensRemun
                                                            cancodRubr1790Final2.IDTrabalhador = itemInfoPerApur_ItensRemun.IDTrabalhador
                                                            cancodRubr1790Final2.cpf = itemInfoPerApur_ItensRemun.cpf
                                                            cancodRubr1790Final2.ideDmDev = itemInfoPerApur_ItensRemun.ideDmDev
                                                            cancodRubr1790Final2.nrBeneficio = itemInfoPerApur_ItensRemun.nrBeneficio
                                                            cancodRubr1790Final2.codRubr = itemInfoPerApur_ItensRemun.codRubr
                                                            cancodRubr1790Final2.ideTabRubr = itemInfoPerApur_ItensRemun.ideTabRubr
                                                            cancodRubr1790Final2.qtdRubr = itemInfoPerApur_ItensRemun.qtdRubr.FormatDecimalPlaces(2)
                                                            cancodRubr1790Final2.fatorRubr = itemInfoPerApur_ItensRemun.fatorRubr.FormatDecimalPlaces(2)
                                                            cancodRubr1790Final2.vrRubr = itemInfoPerApur_ItensRemun.vrRubr.FormatDecimalPlaces(2)
                                                            cancodRubr1790Final2.indApurIR = itemInfoPerApur_ItensRemun.indApurIR
                                                            cancodRubr1790Final2.codigoTabela = itemInfoPerApur_ItensRemun.codigoTabela
                                                            cancodRubr1790Final2.IDTipoCalculo = itemInfoPerApur_ItensRemun.IDTipoCalculo

                                                            listItensRemun.Add(cancodRubr1790Final2)

                                                        End If


                                                    Else 'não é FGTS simples, entra aqui
                                                        Dim cancodRubr1790Final = listaFiltrada.Where(Function(x) x.cpf = person.Cpf And x.ideDmDev = itemFinal.ideDmDev And x.ideTabRubr = "65").FirstOrDefault()

                                                        ' This is the same guard for the other categories.
                                                        Dim copia1790Existente2 = listItensRemun.Where(Function(x) x.cpf = person.Cpf And x.ideDmDev = itemFinal.ideDmDev And x.ideTabRubr = itemInfoPerApur_ItensRemun.ideTabRubr).Count

                                                        If copia1790Existente2 = 0 Then

                                                            ' Same copy as in the category branch, built from
                                                            ' the first row with this code.
                                                            Dim cancodRubr1790Final2 As New S1207InfoPerApur_ItensRemun
                                                            cancodRubr1790Final2.IDTrabalhador = itemInfoPerApur_ItensRemun.IDTrabalhador
                                                            cancodRubr1790Final2.cpf = itemInfoPerApur_ItensRemun.cpf
                                                            cancodRubr1790Final2.ideDmDev = itemInfoPerApur_ItensRemun.ideDmDev
                                                            cancodRubr1790Final2.nrBeneficio = itemInfoPerApur_ItensRemun.nrBeneficio
                                                            cancodRubr1790Final2.codRubr = itemInfoPerApur_ItensRemun.codRubr
                                                            cancodRubr1790Final2.ideTabRubr = itemInfoPerApur_ItensRemun.ideTabRubr
                                                            cancodRubr1790Final2.qtdRubr = itemInfoPerApur_ItensRemun.qtdRubr.FormatDecimalPlaces(2)
                                                            cancodRubr1790Final2.fatorRubr = itemInfoPerApur_ItensRemun.fatorRubr.FormatDecimalPlaces(2)
                                                            cancodRubr1790Final2.vrRubr = itemInfoPerApur_ItensRemun.vrRubr.FormatDecimalPlaces(2)
                                                            cancodRubr1790Final2.indApurIR = itemInfoPerApur_ItensRemun.indApurIR
                                                            cancodRubr1790Final2.codigoTabela = itemInfoPerApur_ItensRemun.codigoTabela
                                                            cancodRubr1790Final2.IDTipoCalculo = itemInfoPerApur_ItensRemun.IDTipoCalculo

                                                            listItensRemun.Add(cancodRubr1790Final2)

                                                        End If

                                                    End If

                                                End If
                                            End If
                                        Next

                                        If Not IsNothing(listItensRemun) Then

                                            ' Lists with no items skip the rewrite. tpCalc and the
                                            ' four code counts are taken once, before any item is
                                            ' changed, so every later test uses the counts from
                                            ' before netting.
                                            If listItensRemun.Count > 0 Then
                                                ' tpCalc is the calc type that all the payment's
                                                ' items share; SingleOrDefault throws, ending the
                                                ' run, if they carry more than one. Calc types 30
                                                ' and 31 reach neither netting branch nor the gross
                                                ' removal, and only the "50" removal can apply to
                                                ' them.
                                                Dim tpCalc As Integer = listItensRemun.Select(Function(z) z.IDTipoCalculo).Distinct().SingleOrDefault()


                                                ' The 1015 and 1016 counts decide whether netting
                                                ' runs. The 1017 and 1018 counts decide the removals
                                                ' after it.
                                                Dim Count619lista2 As Integer = listItensRemun.Where(Function(z) z.ideTabRubr = "1015").Count
                                                Dim Count622lista2 As Integer = listItensRemun.Where(Function(z) z.ideTabRubr = "1016").Count
                                                Dim Count663lista2 As Integer = listItensRemun.Where(Function(z) z.ideTabRubr = "1017").Count
                                                Dim conta1018lista2 As Integer = listItensRemun.Where(Function(z) z.ideTabRubr = "1018").Count

                                                ' Netting runs when a 1015 or 1016 item exists and
                                                ' at least one of 1017 and 1018 is absent; it is
                                                ' skipped only when both 1017 and 1018 are present.
                                                ' Example: with 1015 and 1017 present and 1018
                                                ' absent, netting runs.
                                                If (Count619lista2 > 0 Or Count622lista2 > 0) And (Count663lista2 = 0 Or conta1018lista2 = 0) Then

                                                    ' Calc types 10, 11, 12 and 40 net the gross item
                                                    ' against the 1015 item.
                                                    If tpCalc = 10 Or tpCalc = 11 Or tpCalc = 12 Or tpCalc = 40 Then

                                                        ' The gross item is the one whose codigoTabela is
                                                        ' "70", or "71" with ideTabRubr below 500. Without a
                                                        ' gross item or a 1015 item there is nothing to net;
                                                        ' more than one of either ends the whole run through
                                                        ' the outer Catch.
                                                        Dim cancod719 As S1207InfoPerApur_ItensRemun = listItensRemun.Where(Function(z) z.codigoTabela = "70" Or (z.codigoTabela = "71" And z.ideTabRubr < 500)).SingleOrDefault()
                                                        Dim cancod65 As S1207InfoPerApur_ItensRemun = listItensRemun.Where(Function(z) z.ideTabRubr = "1015").SingleOrDefault()
                                                        If cancod719 IsNot Nothing AndAlso cancod65 IsNot Nothing Then
                                                            ' novM is the gross value minus the 1015 value.
                                                            ' Example: gross 1000.00 with 1015 at 300.00 gives
                                                            ' 700.00, which is written to the gross item. Gross
                                                            ' 200.00 with 1015 at 300.00 gives -100.00, so the
                                                            ' 1015 item takes 200.00 and the gross item is
                                                            ' removed.
                                                            Dim novM As Decimal = cancod719.vrRubr - cancod65.vrRubr

                                                            Dim contar1030 As Integer
                                                            ' Any "50" item is removed whenever netting takes
                                                            ' place, whatever the sign of novM. Two "50" items
                                                            ' make the SingleOrDefault below throw.
                                                            contar1030 = listItensRemun.Where(Function(z) z.codigoTabela = "50").Count()

                                                            If contar1030 > 0 Then

                                                                Dim cancod30 As S1207InfoPerApur_ItensRemun = listItensRemun.Where(Function(z) z.codigoTabela = "50").SingleOrDefault()
                                                                ' Items are located by reference (Is) rather than by
                                                                ' value, so exactly the object that SingleOrDefault
                                                                ' returned is removed.
                                                                Dim posicao30 = listItensRemun.FindIndex(Function(z) z Is cancod30)

                                                                listItensRemun.RemoveAt(posicao30)

                                                            End If

                                                            If novM < 0 Then

                                                                Dim posicao719 = listItensRemun.FindIndex(Function(z) z Is cancod719)

                                                                Dim posicao65 = listItensRemun.FindIndex(Function(z) z Is cancod65)

                                                                ' The item type is compared with Is and so is a
                                                                ' reference type. ElementAt therefore returns the
                                                                ' list's own object, and setting vrRubr changes it
                                                                ' in place. The update moves nothing, so posicao719,
                                                                ' taken before it, is still valid for the removal
                                                                ' that follows.
                                                                listItensRemun.ElementAt(posicao65).vrRubr = cancod719.vrRubr

                                                                listItensRemun.RemoveAt(posicao719)

                                                            Else

                                                                Dim posicao719 = listItensRemun.FindIndex(Function(z) z Is cancod719)

                                                                ' The 1015 item keeps its own value, so the payment
                                                                ' lists both the reduced gross amount and the
                                                                ' deduction.
                                                                listItensRemun.ElementAt(posicao719).vrRubr = novM

                                                            End If
                                                        End If


                                                    ElseIf tpCalc = 20 Or tpCalc = 21 Or tpCalc = 22 Then

                                                        ' Calc types 20, 21 and 22 net the gross item
                                                        ' against the 1016 item in the same way, but this
                                                        ' branch removes no "50" item. Example: gross 500.00
                                                        ' with 1016 at 120.00 leaves gross at 380.00. Gross
                                                        ' 100.00 with 1016 at 120.00 sets the 1016 item to
                                                        ' 100.00 and drops the gross item.
                                                        Dim cancod7197182111 As S1207InfoPerApur_ItensRemun = listItensRemun.Where(Function(z) z.codigoTabela = "70" Or (z.codigoTabela = "71" And z.ideTabRubr < 500)).SingleOrDefault()
                                                        Dim cancod622 As S1207InfoPerApur_ItensRemun = listItensRemun.Where(Function(z) z.ideTabRubr = "1016").SingleOrDefault()
                                                        If cancod7197182111 IsNot Nothing AndAlso cancod622 IsNot Nothing Then
                                                            Dim novM21 As Decimal = cancod7197182111.vrRubr - cancod622.vrRubr

                                                            If novM21 < 0 Then

                                                                Dim posicao719111 = listItensRemun.FindIndex(Function(z) z Is cancod7197182111)

                                                                Dim posicao622 = listItensRemun.FindIndex(Function(z) z Is cancod622)

                                                                ' Only the value is set here. The 1016 item stays in
                                                                ' its position while the gross item is removed after
                                                                ' it.
                                                                listItensRemun.ElementAt(posicao622).vrRubr = cancod7197182111.vrRubr

                                                                listItensRemun.RemoveAt(posicao719111)

                                                            Else

                                                                Dim posicao719111 = listItensRemun.FindIndex(Function(z) z Is cancod7197182111)

                                                                listItensRemun.ElementAt(posicao719111).vrRubr = novM21

                                                            End If
                                                        End If

                                                    End If

                                                End If

                                                ' This check runs after the netting block, on the
                                                ' list as that block left it. When a 1017 or 1018
                                                ' item is present, the "50" item and the gross item,
                                                ' where the netting left one, are removed, and every
                                                ' other item, including the 1017 or 1018 one, stays.
                                                If Count663lista2 > 0 Or conta1018lista2 > 0 Then

                                                    ' The netting may already have removed the "50"
                                                    ' item, in which case this count is 0.
                                                    ' SingleOrDefault still needs at most one such item.
                                                    Dim cancontar1030 As Integer = listItensRemun.Where(Function(z) z.codigoTabela = "50").Count()

                                                    If cancontar1030 > 0 Then

                                                        Dim cancod1030 As S1207InfoPerApur_ItensRemun = listItensRemun.Where(Function(z) z.codigoTabela = "50").SingleOrDefault()

                                                        Dim posicao30 = listItensRemun.FindIndex(Function(z) z Is cancod1030)

                                                        listItensRemun.RemoveAt(posicao30)
                                                    End If

                                                    If tpCalc = 10 Or tpCalc = 11 Or tpCalc = 12 Or tpCalc = 40 Then

                                                        ' Whatever the netting left, the gross item goes.
                                                        ' Example: gross 1000.00, 1015 at 300.00 and 1017 at
                                                        ' 50.00 first net the gross to 700.00, then the
                                                        ' gross item is dropped, leaving 1015 at 300.00 and
                                                        ' 1017 at 50.00. If netting already removed the
                                                        ' gross item, nothing is found here.
                                                        Dim cancod30Rubr3 As S1207InfoPerApur_ItensRemun = listItensRemun.Where(Function(z) z.codigoTabela = "70" Or (z.codigoTabela = "71" And z.ideTabRubr < 500)).SingleOrDefault()

                                                        If cancod30Rubr3 IsNot Nothing Then
                                                            Dim posicao30Rubr3 = listItensRemun.FindIndex(Function(z) z Is cancod30Rubr3)

                                                            listItensRemun.RemoveAt(posicao30Rubr3)
                                                        End If

                                                    ElseIf tpCalc = 20 Or tpCalc = 21 Or tpCalc = 22 Then

                                                        ' Same gross removal for calc types 20, 21 and 22.
                                                        ' Calc types 30 and 31 keep their gross item even
                                                        ' when 1017 or 1018 is present.
                                                        Dim cancod30Rubr32 As S1207InfoPerApur_ItensRemun = listItensRemun.Where(Function(z) z.codigoTabela = "70" Or (z.codigoTabela = "71" And z.ideTabRubr < 500)).SingleOrDefault()

                                                        If cancod30Rubr32 IsNot Nothing Then
                                                            Dim posicao30Rubr32 = listItensRemun.FindIndex(Function(z) z Is cancod30Rubr32)

                                                            listItensRemun.RemoveAt(posicao30Rubr32)
                                                        End If

                                                    End If

                                                End If

                                            End If

                                        End If

                                        ' The list is attached even when it is empty, either
                                        ' because no item matched or because every item was
                                        ' filtered out.
                                        infoPerApur_IdeEstab.listaInfoPerApur_ItensRemun = listItensRemun
                                    End If

                                    ' The establishment entry is added once per payment, whether
                                    ' or not it has items.
                                    listIdeEstab.Add(infoPerApur_IdeEstab)

                                End If
                            Next

                            ' A payment with no matching establishment row keeps an empty
                            ' listaInfoPerApur_IdeEstab and is still added to the person.
                            dmDev.listaInfoPerApur_IdeEstab = listIdeEstab
                            listDmDev.Add(dmDev)

                        End If

                    Next

                    ' listDmDev is empty for a CPF none of whose payment rows matched. The entry
                    ' is still added with that empty list.
                    dado.listaDmDev = listDmDev
                    calculo.Add(dado)

                    ' Writes each finished CPF to the console before moving to the next person.
                    Console.WriteLine(dado.Cpf)

                Next


                ' Returning from inside Using disposes the connection on the way out.
                Return calculo
            End Using

        Catch ex As Exception
            ' Any failure is shown in a modal message box with only its Message text. The method
            ' then returns an empty list, so a caller gets no partial results and sees the same
            ' shape as a month with no data.
            MsgBox(ex.Message.ToString)
            Dim myList As New List(Of S1207Mapping)
            Return myList
        End Try

    End Function


End Class
