' Builds one S1200Mapping per self-employed worker row (category codes 701, 711, 712, 741, 751,
' 781, 903, 904) for the period in [Shared].Ano and [Shared].Mes. BuscaCalculoAutonomo first runs
' eight queries on a single connection. Each query returns flat rows keyed by cpf and, for most of
' them, by ideDmDev, which is Movimento.ID. The method then builds a tree in memory by matching
' those keys: worker, then other-employer pay, then dmDev, establishment, remunPerApur and finally
' items. For each worker it also calls RetornaIndMvAutonomo, which opens its own connection and
' derives indMV from the period's INSS parameters in AFPAI01 and the worker's TbINSSEmp rows. Both
' methods catch every exception, show it in a message box and return a fallback instead of
' rethrowing.
Imports System.Data.SqlClient
Imports Dapper


Partial Public Class S1200Business

    ''' <summary>
    ''' Returns the assembled workers, or an empty list when any step throws. An empty result can
    ''' therefore mean no workers or a failure.
    ''' </summary>
    Public Function BuscaCalculoAutonomo() As List(Of S1200Mapping)

        Try

            ' Every query below runs on this connection, which the Using block disposes on both
            ' the return path and the exception path.
            Using dbConn = New Connection().banco
                Dim listaMapping As New List(Of S1200Mapping)

                ' Mes is left-padded to two characters, so a Mes of "3" gives the suffix "-03".
                ' Every mapping in this call gets the same perApur.
                Dim perApur As String = [Shared].Ano + "-" + [Shared].Mes.PadLeft(2, "0"c)

                ' Empresa and Firma limit the driving query to the current firm. Firma is also
                ' returned as codLotacao in the establishment query.
                Dim parametros = New With {Key .Empresa = [Shared].Empresa, Key .Ano = [Shared].Ano, Key .Mes = [Shared].Mes, Key .Firma = [Shared].Firma}

                ' Driving query: the loop adds one worker for each row returned here. A CPF that
                ' appears in two qualifying AFPAI07A rows therefore yields two mappings. The WHERE
                ' test on AFPAI09A.NaoGerarEsocial drops AFPAI07A rows that have no matching
                ' AFPAI09A row, because NULL fails the comparison.
                Dim sqlCpf As String = "SELECT AFPAI09A.CPF AS cpf FROM AFPAI07A LEFT JOIN AFPAI09A ON AFPAI07A.CODEMP = AFPAI09A.CODEMP AND AFPAI07A.CODFIRMA = AFPAI09A.CODFIRMA AND AFPAI09A.CHAPA = AFPAI07A.CHAPA WHERE AFPAI07A.ANO = @Ano AND AFPAI07A.MES = @Mes AND AFPAI07A.codCateg IN (701,711,712,741,751,781,903,904) AND AFPAI09A.NaoGerarEsocial = 0 AND AFPAI07A.CODEMP = @Empresa AND AFPAI07A.CODFIRMA = @Firma"
                Dim listaAFPAI09A As List(Of S1200Mapping) = dbConn.Query(Of S1200Mapping)(sqlCpf, parametros).ToList

                ' Lookup list for name and birth date. It is read only by CPF match inside the
                ' loop, so rows for CPFs outside the driving query are ignored.
                Dim sqlNmTrab As String = "SELECT AFPAI09A.CPF AS cpf, AFPAI09A.NOME AS nmTrab, AFPAI09A.DTNASC as dtNascto FROM AFPAI07A LEFT JOIN AFPAI09A ON AFPAI07A.CODEMP = AFPAI09A.CODEMP AND AFPAI07A.CODFIRMA = AFPAI09A.CODFIRMA AND AFPAI09A.CHAPA = AFPAI07A.CHAPA WHERE AFPAI07A.ANO = @Ano AND AFPAI07A.MES = @Mes" + _
                                         " and AFPAI07A.codCateg IN (701,711,712,741,751,781,903,904) "
                Dim listaNmTrab As List(Of S1200Mapping) = dbConn.Query(Of S1200Mapping)(sqlNmTrab, parametros).ToList

                ' Other-employer INSS rows (TipoTrabalhador = 2). tpInsc comes from the length of
                ' the registration number: 14 characters give 1, 11 give 2, any other length gives
                ' NULL.
                Dim sqlRemunOutrEmpr As String = "SELECT AFPAI09A.cpf, CASE WHEN LEN( tbinssemp.CNPJ) = 14 THEN 1 WHEN LEN( tbinssemp.CNPJ ) = 11 THEN 2 ELSE NULL END AS tpInsc, tbinssemp.CNPJ AS nrInsc, tbinssemp.CATEGORIA AS codCateg, tbinssemp.baseinss AS vlrRemunOE FROM AFPAI07A" + _
                                 " LEFT JOIN AFPAI09A on AFPAI07A.CODEMP = AFPAI09A.CODEMP and AFPAI07A.CODFIRMA = AFPAI09A.CODFIRMA and AFPAI09A.CHAPA = AFPAI07A.CHAPA" + _
                                 " LEFT JOIN TbINSSEmp on AFPAI07A.CODEMP = TbINSSEmp.codemp and AFPAI07A.CODFIRMA = TbINSSEmp.codfirma and AFPAI07A.ano = TbINSSEmp.ano and AFPAI07A.mes = TbINSSEmp.mes and AFPAI07A.CHAPA = TbINSSEmp.chapa" + _
                                 " WHERE TbINSSEmp.ano = @Ano and TbINSSEmp.mes = @Mes and TbINSSEmp.TipoTrabalhador = 2"
                Dim listaRemunOutrEmpr As List(Of S1200RemunOutrEmpr) = dbConn.Query(Of S1200RemunOutrEmpr)(sqlRemunOutrEmpr, parametros).ToList

                ' One row for each qualifying AFPAI07A row and each Movimento of calculation type
                ' 10 in the same period. The Movimento test sits in the WHERE clause, so workers
                ' without such a Movimento get no dmDev rows.
                Dim sqlDmDev As String = "SELECT AFPAI09A.CPF AS cpf, Movimento.ID AS ideDmDev, AFPAI07A.codCateg" + _
                                         " FROM AFPAI07A" + _
                                         " LEFT JOIN AFPAI09A ON AFPAI07A.CODEMP = AFPAI09A.CODEMP AND AFPAI07A.CODFIRMA = AFPAI09A.CODFIRMA AND AFPAI09A.CHAPA = AFPAI07A.CHAPA" + _
                                         " LEFT JOIN Movimento ON AFPAI07A.CODEMP = Movimento.CODEMP AND AFPAI07A.CODFIRMA = Movimento.CODFIRMA AND AFPAI07A.ANO = Movimento.ANO AND AFPAI07A.MES = Movimento.MES" + _
                                         " WHERE AFPAI07A.ANO = @Ano AND AFPAI07A.MES = @Mes AND AFPAI07A.codCateg IN( 701, 711, 712, 741, 751, 781, 903, 904) and Movimento.IDTipoCalculo = 10"
                Dim listaDmDev As List(Of S1200Dmdev) = dbConn.Query(Of S1200Dmdev)(sqlDmDev, parametros).ToList

                ' tpInsc is 1 only for a 14-character CGC and NULL otherwise. codLotacao returns
                ' the @Firma parameter unchanged. Here the Movimento filter is in the ON clause,
                ' so a row without a Movimento still comes back, with a NULL ideDmDev.
                Dim sqlInfoPerApurideEstabLot As String = "SELECT AFPAI09A.CPF AS cpf, Movimento.ID AS ideDmDev, CASE WHEN LEN( AFPAI02.CGC) = 14 THEN 1 ELSE NULL END AS tpInsc, AFPAI02.CGC AS nrInsc, @Firma AS codLotacao" + _
                                      " FROM AFPAI07A" + _
                                      " LEFT JOIN AFPAI09A ON AFPAI07A.CODEMP = AFPAI09A.CODEMP AND AFPAI07A.CODFIRMA = AFPAI09A.CODFIRMA AND AFPAI09A.CHAPA = AFPAI07A.CHAPA" + _
                                      " LEFT JOIN AFPAI02 ON AFPAI07A.codemp = AFPAI02.CODEMP AND AFPAI07A.CODFIRMA = AFPAI02.CODFIRMA AND AFPAI07A.ANO = AFPAI02.ANO AND AFPAI07A.MES = AFPAI02.MES" + _
                                      " LEFT JOIN Movimento ON AFPAI07A.CODEMP = Movimento.CodEmp AND AFPAI07A.CODFIRMA = Movimento.CodFirma AND AFPAI07A.ANO = Movimento.Ano AND AFPAI07A.MES = Movimento.Mes AND Movimento.IDTipoCalculo = 10" + _
                                      " WHERE AFPAI07A.ANO = @Ano AND AFPAI07A.MES = @Mes AND AFPAI07A.codCateg IN ( 701, 711, 712, 741, 751, 781, 903, 904 )"
                Dim listaInfoPerApurIdeEstabLot As List(Of S1200InfoPerApurIdeEstabLot) = dbConn.Query(Of S1200InfoPerApurIdeEstabLot)(sqlInfoPerApurideEstabLot, parametros).ToList

                ' Supplies the cpf, ideDmDev and nrInsc triple. Items are later matched against
                ' this triple, so it decides which rubrics attach to which remunPerApur.
                Dim sqlRemunPerApur As String = "SELECT AFPAI09A.CPF AS cpf, Movimento.ID AS ideDmDev, AFPAI02.CGC AS nrInsc" + _
                                                " FROM AFPAI07A" + _
                                                " LEFT JOIN AFPAI09A ON AFPAI07A.CODEMP = AFPAI09A.CODEMP AND AFPAI07A.CODFIRMA = AFPAI09A.CODFIRMA AND AFPAI09A.CHAPA = AFPAI07A.CHAPA" + _
                                                " LEFT JOIN AFPAI02 ON AFPAI07A.codemp = AFPAI02.CODEMP AND AFPAI07A.CODFIRMA = AFPAI02.CODFIRMA AND AFPAI07A.ANO = AFPAI02.ANO AND AFPAI07A.MES = AFPAI02.MES" + _
                                                " LEFT JOIN Movimento ON AFPAI07A.CODEMP = Movimento.CodEmp AND AFPAI07A.CODFIRMA = Movimento.CodFirma AND AFPAI07A.ANO = Movimento.Ano AND AFPAI07A.MES = Movimento.Mes AND Movimento.IDTipoCalculo = 10 " + _
                                                " WHERE AFPAI07A.ANO = @Ano AND AFPAI07A.MES = @Mes AND AFPAI07A.codCateg IN ( 701, 711, 712, 741, 751, 781, 903, 904 )"
                Dim listaRemunPerApur As List(Of S1200RemunPerApur) = dbConn.Query(Of S1200RemunPerApur)(sqlRemunPerApur, parametros).ToList

                ' Item rows. vrRubr comes from CalculoAutonomo.valor and indApurIR is fixed at 0.
                ' The WHERE test on CalculoAutonomo keeps only rows where a calculation row joined
                ' for the period.
                Dim sqlInfoPerApurItensRemun As String = "SELECT AFPAI09A.CPF AS cpf, Movimento.ID AS ideDmDev, AFPAI02.CGC AS nrInsc, ItemESocial.codRubr, ItemESocial.codvendes AS ideTabRubr, CalculoAutonomo.valor AS vrRubr, 0 AS indApurIR" + _
                                                 " FROM AFPAI07A" + _
                                                 " LEFT JOIN AFPAI09A ON AFPAI07A.CODEMP = AFPAI09A.CODEMP AND AFPAI07A.CODFIRMA = AFPAI09A.CODFIRMA AND AFPAI09A.CHAPA = AFPAI07A.CHAPA" + _
                                                 " LEFT JOIN AFPAI02 ON AFPAI07A.codemp = AFPAI02.CODEMP AND AFPAI07A.CODFIRMA = AFPAI02.CODFIRMA AND AFPAI07A.ANO = AFPAI02.ANO AND AFPAI07A.MES = AFPAI02.MES" + _
                                                 " LEFT JOIN ItemESocial ON AFPAI07A.CODEMP = ItemESocial.CodEmp AND AFPAI07A.CODFIRMA = ItemESocial.CodFirma AND AFPAI07A.ANO = ItemESocial.Ano AND AFPAI07A.MES = ItemESocial.Mes" + _
                                                 " LEFT JOIN Movimento ON AFPAI07A.CODEMP = Movimento.CodEmp AND AFPAI07A.CODFIRMA = Movimento.CodFirma AND AFPAI07A.ANO = Movimento.Ano AND AFPAI07A.MES = Movimento.MES AND Movimento.IDTipoCalculo = 10 " + _
                                                 " LEFT JOIN CalculoAutonomo ON AFPAI07A.CODEMP = CalculoAutonomo.CodEmp AND AFPAI07A.CODFIRMA = CalculoAutonomo.Codfirma AND AFPAI07A.ano = CalculoAutonomo.ano AND AFPAI07A.mes = CalculoAutonomo.mes AND ItemESocial.CodVendes = CalculoAutonomo.CodVendes AND CalculoAutonomo.CodAut = AFPAI09A.CHAPA AND ItemESocial.IDTipoCalculo = 0" + _
                                                 " WHERE CalculoAutonomo.ANO = @Ano AND CalculoAutonomo.MES = @Mes AND AFPAI07A.codCateg IN( 701, 711, 712, 741, 751, 781, 903, 904)" + _
                                                 " ORDER BY AFPAI09A.CPF"
                Dim listaInfoPerApurItensRemun As List(Of S1200InfoPerApurItensRemun) = dbConn.Query(Of S1200InfoPerApurItensRemun)(sqlInfoPerApurItensRemun, parametros).ToList

                ' Source of codCBO, looked up later by the cpf and ideDmDev pair.
                Dim sqlAFPAI09ACPF As String = "SELECT AFPAI09A.CPF AS cpf, Movimento.Id AS ideDmDev, AFPAI09A.CBO AS codCBO" + _
                                                   " FROM AFPAI07A" + _
                                                   " LEFT JOIN AFPAI09A ON AFPAI07A.CODEMP = AFPAI09A.CODEMP AND AFPAI07A.CODFIRMA = AFPAI09A.CODFIRMA AND AFPAI09A.CHAPA = AFPAI07A.CHAPA" + _
                                                   " LEFT JOIN Movimento ON AFPAI07A.CODEMP = Movimento.CodEmp AND AFPAI07A.CODFIRMA = Movimento.CodFirma AND AFPAI07A.ANO = Movimento.ANO AND AFPAI07A.MES = Movimento.MES AND Movimento.IDTipoCalculo = 10" + _
                                                   " WHERE AFPAI07A.ANO = @Ano AND AFPAI07A.MES = @Mes AND AFPAI07A.codCateg IN( 701, 711, 712, 741, 751, 781, 903, 904)"
                Dim listaAFPAI09ACPF As List(Of S1200Dmdev) = dbConn.Query(Of S1200Dmdev)(sqlAFPAI09ACPF, parametros).ToList

                ' Everything below filters the lists loaded above in memory, using linear scans
                ' per worker, so no further SQL runs here except inside the helper calls.
                For Each infAFPAI09A As S1200Mapping In listaAFPAI09A

                    Dim mapping As New S1200Mapping

                    mapping.cpf = infAFPAI09A.cpf
                    ' Every mapping built here gets indApuracao 1.
                    mapping.indApuracao = 1
                    mapping.nome = BuscaNomeFolhaCpfAutonomo(infAFPAI09A.cpf)
                    mapping.perApur = perApur

                    ' Runs once per worker. Each call opens a new connection and repeats its four
                    ' queries.
                    mapping.indMV = RetornaIndMvAutonomo(mapping.cpf)

                    ' Other-employer rows are attached only when indMV, converted with
                    ' IntegerToString, is not empty. Otherwise listaRemunOutrEmpr stays unset on
                    ' this mapping.
                    If String.IsNullOrEmpty(mapping.indMV.IntegerToString) = False Then

                        Dim listaTemp As New List(Of S1200RemunOutrEmpr)

                        For Each remune As S1200RemunOutrEmpr In listaRemunOutrEmpr
                            ' Every other-employer row whose CPF matches is copied, so a worker
                            ' with two employers elsewhere gets two entries.
                            If remune.cpf = infAFPAI09A.cpf Then
                                Dim maps As New S1200RemunOutrEmpr

                                maps.tpInsc = remune.tpInsc
                                maps.nrInsc = remune.nrInsc
                                maps.codCateg = remune.codCateg
                                maps.vlrRemunOE = remune.vlrRemunOE.FormatDecimalPlaces(2)

                                listaTemp.Add(maps)
                            End If
                        Next

                        mapping.listaRemunOutrEmpr = listaTemp

                    End If

                    ' FirstOrDefault takes the first row when the CPF has more than one row in
                    ' listaNmTrab, for example when it appears in several AFPAI07A rows.
                    ' DefaultIfEmpty covers the no-row case, which
                    ' leaves nmTrab as Nothing.
                    mapping.nmTrab = listaNmTrab.Where(Function(x) x.cpf = infAFPAI09A.cpf).DefaultIfEmpty(New S1200Mapping).FirstOrDefault.nmTrab
                    mapping.dtNascto = listaNmTrab.Where(Function(x) x.cpf = infAFPAI09A.cpf).DefaultIfEmpty(New S1200Mapping).FirstOrDefault.dtNascto

                    Dim listaDmDevTmp As New List(Of S1200Dmdev)

                    ' Each dmDev row for this CPF becomes one entry, so a worker with several
                    ' type-10 Movimento IDs gets several dmDev entries.
                    For Each dmDev As S1200Dmdev In listaDmDev
                        If infAFPAI09A.cpf = dmDev.cpf Then

                            Dim mapdmDev As New S1200Dmdev

                            mapdmDev.cpf = infAFPAI09A.cpf
                            mapdmDev.ideDmDev = dmDev.ideDmDev
                            mapdmDev.codCateg = dmDev.codCateg

                            ' dtPgto comes from BuscaMovimento, called with this dmDev's Movimento
                            ' ID.
                            mapdmDev.dtPgto = BuscaMovimento(mapdmDev.ideDmDev)

                            Dim listaInfoPerApurIdeEstabLotTemp As New List(Of S1200InfoPerApurIdeEstabLot)

                            For Each InfoPerApurIdeEstabLot As S1200InfoPerApurIdeEstabLot In listaInfoPerApurIdeEstabLot

                                ' An establishment row attaches only when both cpf and ideDmDev
                                ' match. Rows with a NULL ideDmDev from the LEFT JOIN do not
                                ' attach to any dmDev.
                                If InfoPerApurIdeEstabLot.cpf = mapdmDev.cpf And mapdmDev.ideDmDev = InfoPerApurIdeEstabLot.ideDmDev Then

                                    Dim mapInfoPerApurIdeEstabLot As New S1200InfoPerApurIdeEstabLot()

                                    mapInfoPerApurIdeEstabLot.cpf = mapdmDev.cpf
                                    mapInfoPerApurIdeEstabLot.ideDmDev = InfoPerApurIdeEstabLot.ideDmDev
                                    mapInfoPerApurIdeEstabLot.tpInsc = InfoPerApurIdeEstabLot.tpInsc
                                    mapInfoPerApurIdeEstabLot.nrInsc = InfoPerApurIdeEstabLot.nrInsc
                                    mapInfoPerApurIdeEstabLot.codLotacao = InfoPerApurIdeEstabLot.codLotacao

                                    Dim listaRemunPerApurTemp As New List(Of S1200RemunPerApur)

                                    For Each remunPerApur As S1200RemunPerApur In listaRemunPerApur
                                        Dim listaInfoPerApurItensRemunTemp As New List(Of S1200InfoPerApurItensRemun)

                                        ' The first condition stops adding once
                                        ' listaRemunPerApurTemp holds a row for this CPF. Every
                                        ' added row has this CPF, so each establishment entry gets
                                        ' at most one remunPerApur: the first matching row in
                                        ' listaRemunPerApur.
                                        If listaRemunPerApurTemp.Where(Function(x) x.cpf = InfoPerApurIdeEstabLot.cpf).Count = 0 And remunPerApur.cpf = mapping.cpf And remunPerApur.ideDmDev = mapInfoPerApurIdeEstabLot.ideDmDev Then

                                            For Each itensRemun As S1200InfoPerApurItensRemun In listaInfoPerApurItensRemun
                                                ' Items must match on all three keys, so an item row
                                                ' with a different CGC than the remunPerApur row
                                                ' does not attach.
                                                If itensRemun.cpf = remunPerApur.cpf And itensRemun.ideDmDev = remunPerApur.ideDmDev And itensRemun.nrInsc = remunPerApur.nrInsc Then

                                                    Dim mapInfoPerApurItensRemun As New S1200InfoPerApurItensRemun
                                                    mapInfoPerApurItensRemun.cpf = itensRemun.cpf
                                                    mapInfoPerApurItensRemun.ideDmDev = itensRemun.ideDmDev
                                                    mapInfoPerApurItensRemun.nrInsc = itensRemun.nrInsc
                                                    mapInfoPerApurItensRemun.codRubr = itensRemun.codRubr
                                                    mapInfoPerApurItensRemun.ideTabRubr = itensRemun.ideTabRubr
                                                    mapInfoPerApurItensRemun.vrRubr = itensRemun.vrRubr.FormatDecimalPlaces(2)
                                                    mapInfoPerApurItensRemun.indApurIR = itensRemun.indApurIR

                                                    ' Items whose formatted value is zero or negative
                                                    ' are left out. A remunPerApur can therefore carry
                                                    ' an empty item list.
                                                    If mapInfoPerApurItensRemun.vrRubr > 0 Then
                                                        listaInfoPerApurItensRemunTemp.Add(mapInfoPerApurItensRemun)
                                                    End If

                                                End If
                                            Next

                                            ' The item list is set on the remunPerApur row taken
                                            ' from listaRemunPerApur, and that row is then added
                                            ' to the establishment.
                                            remunPerApur.listaInfoPerApurItensRemun = listaInfoPerApurItensRemunTemp

                                            listaRemunPerApurTemp.Add(remunPerApur)
                                        End If
                                    Next

                                    ' Can be empty when no remunPerApur row matches this dmDev,
                                    ' and the establishment is still added.
                                    mapInfoPerApurIdeEstabLot.listaRemunPerApur = listaRemunPerApurTemp

                                    listaInfoPerApurIdeEstabLotTemp.Add(mapInfoPerApurIdeEstabLot)

                                End If
                            Next

                            ' Establishments are attached per dmDev. A dmDev with no matching
                            ' establishment row keeps an empty list.
                            mapdmDev.listaInfoPerApurIdeEstabLot = listaInfoPerApurIdeEstabLotTemp

                            ' Same rule as the name lookup. Two rows with the same CPF and
                            ' ideDmDev give the first one. No row gives a
                            ' blank S1200Dmdev, so codCBO is Nothing.
                            mapdmDev.codCBO = listaAFPAI09ACPF.Where(Function(x) x.cpf = infAFPAI09A.cpf And x.ideDmDev = dmDev.ideDmDev).DefaultIfEmpty(New S1200Dmdev).FirstOrDefault.codCBO

                            listaDmDevTmp.Add(mapdmDev)
                        End If
                    Next

                    ' Workers with no type-10 Movimento get an empty dmDev list but are still
                    ' returned.
                    mapping.listaDmDev = listaDmDevTmp

                    listaMapping.Add(mapping)
                Next

                ' Order follows the driving query, which has no ORDER BY.
                Return listaMapping

            End Using

        Catch ex As Exception
            ' Shows the full exception text to the user and then returns an empty list.
            MsgBox(ex.ToString)
            Return New List(Of S1200Mapping)
        End Try

    End Function

    ''' <summary>
    ''' Returns 3 when the worker's summed INSS base reaches the period ceiling. Below the ceiling
    ''' it returns 1 when its own computed contribution is within 5 of the INSS already recorded,
    ''' and 2 otherwise. It returns Nothing when the base sum is not positive, and 0 on any
    ''' exception.
    ''' </summary>
    Public Function RetornaIndMvAutonomo(ByVal cpf As String) As Integer?
        Try

            Using dbConn = New Connection().banco

                ' Only Empresa, Ano and Mes are passed. The values query below filters on period
                ' and TipoTrabalhador alone, so its sums cover every matching row of that period
                ' for the CPF.
                Dim parametros = New With {Key .Empresa = [Shared].Empresa, Key .Ano = [Shared].Ano, Key .Mes = [Shared].Mes}

                Dim sqlValorMaximoInss As String = "SELECT AFPAI01.SMTAB_04 as valorMaximoInss from AFPAI01 where AFPAI01.CODEMP = @Empresa and AFPAI01.ANO = @Ano and AFPAI01.mes = @Mes"
                ' The ceiling, deduction and rate are read from the same AFPAI01 row, one column
                ' per query.
                Dim valorMaximoInss As Decimal = dbConn.Query(Of Decimal)(sqlValorMaximoInss, parametros).SingleOrDefault

                Dim sqlValorDeducaoInss As String = "SELECT AFPAI01.DeduINSS_04 as valorDeducaoInss from AFPAI01 where AFPAI01.CODEMP = @Empresa and AFPAI01.ANO = @Ano and AFPAI01.mes = @Mes"
                Dim valorDeducaoInss As Decimal = dbConn.Query(Of Decimal)(sqlValorDeducaoInss, parametros).SingleOrDefault

                Dim sqlValorAliquota As String = "SELECT AFPAI01.ALIQTAB_04 AS valorAliquota FROM AFPAI01 WHERE AFPAI01.CODEMP = @Empresa AND AFPAI01.ANO = @Ano AND AFPAI01.mes = @Mes"
                Dim valorAliquota As Decimal = dbConn.Query(Of Decimal)(sqlValorAliquota, parametros).SingleOrDefault

                ' The INNER JOIN keeps only AFPAI07A rows that have a TbINSSEmp entry for the
                ' period and the same CHAPA.
                Dim listaValores As String = "SELECT AFPAI09A.cpf AS cpf, AFPAI09A.CHAPA, tbinssemp.baseinss AS valorBaseInss, tbinssemp.valorinss FROM AFPAI07A LEFT JOIN AFPAI09A ON AFPAI07A.CODEMP = AFPAI09A.CODEMP AND AFPAI07A.CODFIRMA = AFPAI09A.CODFIRMA AND AFPAI07A.CHAPA = AFPAI09A.CHAPA INNER JOIN tbinssemp ON AFPAI07A.CODEMP = tbinssemp.codemp AND AFPAI07A.CODFIRMA = tbinssemp.codfirma AND AFPAI07A.ANO = tbinssemp.ANO AND AFPAI07A.MES = tbinssemp.MES AND AFPAI07A.CHAPA = tbinssemp.chapa WHERE AFPAI07A.ANO = @Ano AND AFPAI07A.MES = @Mes AND tbinssemp.TipoTrabalhador = 2 "
                Dim listaValoresAutonomo As List(Of S2299RetornaIndMv) = dbConn.Query(Of S2299RetornaIndMv)(listaValores, parametros).ToList
                ' Sum over nullable decimals skips NULLs and returns 0 for an empty sequence. A
                ' CPF with no rows therefore sums to 0, and .Value does not fail.
                Dim pegaValorInssAutonomo As Decimal = listaValoresAutonomo.Where(Function(dados) dados.cpf = cpf).Sum(Function(dados) dados.valorBaseInss).Value
                Dim pegaValorDeduzidoInssAutonomo As Decimal = listaValoresAutonomo.Where(Function(dados) dados.cpf = cpf).Sum(Function(dados) dados.valorinss).Value
                Dim valorTotalCalculado As Decimal

                ' Equality counts as reaching the ceiling. With no AFPAI01 row for the period,
                ' SingleOrDefault yields 0 for the ceiling, so any positive base returns 3.
                ' More than one row throws, and the catch returns 0.
                If pegaValorInssAutonomo > 0 And pegaValorInssAutonomo >= valorMaximoInss Then
                    Return 3
                ElseIf pegaValorInssAutonomo > 0 And pegaValorInssAutonomo < valorMaximoInss Then
                    ' Worked example: with base 1000, rate 11, deduction 10 and recorded INSS 98,
                    ' the steps give 110, then 100, then 2. That result lies inside the band, so
                    ' the method returns 1.
                    Dim calculoAliquota As Decimal = pegaValorInssAutonomo * (valorAliquota / 100)
                    Dim calucloDeducaoInss As Decimal = calculoAliquota - valorDeducaoInss
                    valorTotalCalculado = calucloDeducaoInss - pegaValorDeduzidoInssAutonomo
                    ' The band is open, so a difference of exactly 5 or exactly -5 returns 2.
                    If valorTotalCalculado > -5 And valorTotalCalculado < 5 Then
                        Return 1
                    Else
                        Return 2
                    End If
                End If
            End Using


            ' Reached when the summed base is zero or negative. This is the no-status case, kept
            ' apart from the 0 returned on error.
            Return Nothing

        Catch ex As Exception
            ' Errors show a message box and return 0, which differs from the Nothing returned for
            ' a non-positive base.
            MsgBox(ex.ToString)
            Return 0
        End Try

    End Function


End Class
