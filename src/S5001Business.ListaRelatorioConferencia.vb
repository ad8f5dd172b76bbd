' Builds a reconciliation report that compares each worker's payroll contribution values with the
' values reported in S5001 eSocial events for the current period. One connection reads the S5001
' rows; the second reads the payroll and the calculation types actually run in the period. Those
' calculation types decide which payroll queries run, and all their rows are merged and sorted by
' matricula. Each payroll row is then matched to its eSocial rows by matricula plus establishment
' code, giving eSocial figures for the contribution base, the employee contribution and the
' deduction, each with its difference. Period, company and environment come from [Shared], so it
' must be set before the call.
Imports Dapper


Partial Public Class S5001Business

    ''' <summary>
    ''' Takes the calculation type IDs to include and returns one conference row per payroll row
    ''' found. The IDs are spliced into two IN lists as literal text. An empty list yields "in ()",
    ''' the query fails, and the outer Catch returns an empty list.
    ''' </summary>
    Public Function ListaRelatorioConferencia(tipoCalculo As List(Of Integer)) As List(Of S5001RelatorioConferencia)
        Try

            ' conn reads the eSocial S5001/S2200/S2300 tables, and connSql reads the payroll
            ' tables. Both stay open for the whole loop, because the deduction lookups query
            ' connSql once per row.
            Using conn = New Connection().bancoESocial
                Using connSql = New Connection().banco
                    Dim RelatorioConferencia = New List(Of S5001RelatorioConferencia)
                    ' Each flag is set to "S" when a matching calculation type is found below, and
                    ' each one turns on its own payroll query block. Several can be on at once.
                    Dim posAdm = ""
                    Dim ofuscada = ""
                    Dim Rescisao = ""
                    Dim ferias = ""

                    Dim valorEsocialM As New List(Of S5001RelatorioEsocial)
                    ' Mes is a string, hence CInt here and PadLeft below. A month of "3" becomes
                    ' "03", so perApur is matched as Ano & "-03".
                    If CInt([Shared].Mes) <> 12 Then
                        Dim AnoMes = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                        ' Outside December, only the monthly perApur is read. A row is kept only
                        ' if a non-excluded S2200 or S2300 exists for the same CPF, matricula and
                        ' environment. tpRegTrab comes straight from the joined S2200 and is null
                        ' for S2300-only workers.
                        Dim sql3 = "SELECT DISTINCT S5001.idESocial, S5001.cpf, s5001.perApur, s5001.idEvento, S5001IdeEstabLot.nrInsc, S5001IdeEstabLot.codLotacao, S5001InfoCategIncid.matricula, S5001InfoCategIncid.codCateg, S5001InfoCategIncid.indSimples, S5001InfoBaseCS.ind13, S5001InfoBaseCS.tpValor, S5001InfoBaseCS.valor AS ValorEsocial, S2200.tpRegTrab FROM S5001 INNER JOIN S5001IdeEstabLot ON S5001.idESocial = S5001IdeEstabLot.IDEsocial INNER JOIN S5001InfoCategIncid ON S5001.idESocial = S5001InfoCategIncid.IDEsocial INNER JOIN S5001InfoBaseCS ON S5001.idESocial = S5001InfoBaseCS.IDEsocial AND S5001InfoCategIncid.matricula = S5001InfoBaseCS.matricula LEFT JOIN S2200 ON S5001.cpf = S2200.Cpf AND S5001InfoCategIncid.matricula = S2200.matricula AND S5001.tpAmb = S2200.tpAmb LEFT JOIN S2300 on s5001.Cpf = S2300.Cpf AND S5001InfoCategIncid.matricula = S2300.matricula AND S5001.tpAmb = S2300.tpAmb WHERE s5001.tpAmb = @TipoAmbiente AND s5001.excluido = 0 AND s5001.perApur = @AnoMes AND(S2200.excluido = 0 or s2300.excluido = 0) ORDER BY S5001InfoCategIncid.matricula"
                        valorEsocialM.AddRange(conn.Query(Of S5001RelatorioEsocial)(sql3, New With {.TipoAmbiente = [Shared].TipoAmbiente, .AnoMes = AnoMes}).ToList())
                    Else
                        Dim AnoMes = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                        ' In December, rows whose perApur is the bare year are also read alongside
                        ' the month. tpRegTrab comes from a MAX subquery over non-excluded S2200
                        ' rows, so it is null when none exist. The ORDER BY casts the matricula to
                        ' int with its hyphens removed, so every matricula must be numeric once
                        ' the hyphens are stripped.
                        Dim sql3 = "SELECT S5001.idESocial, S5001.cpf, s5001.perApur, s5001.idEvento, S5001IdeEstabLot.nrInsc, S5001IdeEstabLot.codLotacao, S5001InfoCategIncid.matricula, S5001InfoCategIncid.codCateg, S5001InfoCategIncid.indSimples, S5001InfoBaseCS.ind13, S5001InfoBaseCS.tpValor, S5001InfoBaseCS.valor as ValorEsocial, (SELECT MAX(S2200.tpRegTrab) FROM S2200 WHERE S2200.Cpf = S5001.cpf AND S2200.matricula = S5001InfoCategIncid.matricula AND S2200.tpAmb = S5001.tpAmb AND S2200.excluido = 0) AS tpRegTrab FROM S5001 INNER JOIN S5001IdeEstabLot ON S5001.idESocial = S5001IdeEstabLot.IDEsocial INNER JOIN S5001InfoCategIncid ON S5001.idESocial = S5001InfoCategIncid.IDEsocial INNER JOIN S5001InfoBaseCS ON S5001.idESocial = S5001InfoBaseCS.IDEsocial AND S5001InfoCategIncid.matricula = S5001InfoBaseCS.matricula  WHERE s5001.tpAmb = @TipoAmbiente and s5001.excluido = 0 and (s5001.perApur = @Ano or s5001.perApur = @AnoMes)  ORDER BY cast(REPLACE(S5001InfoCategIncid.matricula, '-', '')  as int)"
                        valorEsocialM.AddRange(conn.Query(Of S5001RelatorioEsocial)(sql3, New With {.TipoAmbiente = [Shared].TipoAmbiente, .Ano = [Shared].Ano, .AnoMes = AnoMes}).ToList())
                    End If
                    Dim tpClac = ""
                    ' Joins the IDs with commas and no trailing comma, so {10, 20} gives "10,20".
                    For i = 0 To tipoCalculo.Count - 1
                        If tipoCalculo.Count - 1 <> i Then
                            tpClac = tpClac & tipoCalculo(i) & ","
                        Else
                            tpClac = tpClac & tipoCalculo(i)
                        End If
                    Next

                    ' Shared by the Movimento query and every payroll block query below. The
                    ' deduction lookups build their own parameters because they also need
                    ' matricula and CPF.
                    Dim parametros = New With {.Empresa = [Shared].Empresa, .Firma = [Shared].Firma, .Ano = [Shared].Ano, .Mes = [Shared].Mes}

                    ' Returns the calculation types that have Movimento rows for this company,
                    ' firm and period and are among the requested ones. A requested type with no
                    ' Movimento row raises no flag.
                    Dim sqlT01 = "SELECT M.IDTipoCalculo, T.Descricao FROM Movimento M INNER JOIN TipoCalculo T ON T.ID = M.IDTipoCalculo WHERE CodEmp = @Empresa AND CodFirma = @Firma AND Ano = @Ano AND Mes = @Mes and m.IDTipoCalculo in (" & tpClac & ") ORDER BY M.IDTipoCalculo"
                    Dim tiopCalculoFolha = connSql.Query(Of S5001TipoCalculoFolha)(sqlT01, parametros).ToList
                    For Each Item In tiopCalculoFolha
                        ' Groups are 10/11/12/13/40 for posAdm, 20/21/22 for ofuscada, 30/31 for
                        ' Rescisao and 99 for ferias. A repeated ID just sets the same flag again.
                        If Item.IDTipoCalculo = 10 Or Item.IDTipoCalculo = 11 Or Item.IDTipoCalculo = 12 Or Item.IDTipoCalculo = 13 Or Item.IDTipoCalculo = 40 Then
                            posAdm = "S"
                        End If
                        If Item.IDTipoCalculo = 20 Or Item.IDTipoCalculo = 21 Or Item.IDTipoCalculo = 22 Then
                            ofuscada = "S"
                        End If
                        If Item.IDTipoCalculo = 30 Or Item.IDTipoCalculo = 31 Then
                            Rescisao = "S"
                        End If
                        If Item.IDTipoCalculo = 99 Then
                            ferias = "S"
                        End If
                    Next


                    ' All blocks append to this list. The same worker can therefore appear several
                    ' times, once per block and tipo.
                    Dim valorFolhaTotal = New List(Of S5001RelatorioFolha)
                    If posAdm = "S" Then
                        ' Monthly payroll rows, tipo 0. Only non-rescission VALORES rows with
                        ' TIPOPREV 1 and a nonzero base are kept, and only when their Movimento
                        ' belongs to one of the requested calculation types. A DEDUCAO of zero or
                        ' less becomes NULL.
                        Dim sql = "SELECT DISTINCT V.CHAPA AS matricula, a9.cpf, A9.NOME, V.BASEPREV AS BasePrevidencia, V.BASEPREVFUNC AS BasePrevidenciaFunc, V.VALOR_PATRO AS ValorPatronal, V.VALOR_FUNC AS ValorFuncional, V.Rescisao, V.TIPOPREV AS TipoPrevidencia, CASE WHEN V.DEDUCAO > 0 THEN v.DEDUCAO ELSE NULL END AS DEDUCAO, 0 AS tipo, 'Folha Mensal' AS nomeTipo, a7.categoriaEsocial FROM VALORES V INNER JOIN AFPAI09 A9 ON A9.CODEMP = V.CODEMP AND A9.CODFIRMA = V.CODFIRMA AND A9.CHAPA = V.CHAPA INNER JOIN AFPAI07 A7 ON A7.CODEMP = V.CODEMP AND A7.CODFIRMA = V.CODFIRMA AND A7.ANO = V.ANO AND A7.MES = V.MES AND A7.CHAPA = V.CHAPA INNER JOIN CATEGORIA C ON C.CODIGO = A7.CATEGORIA LEFT JOIN OCORRENCIA O ON O.CODIGO = A7.OCORRENCIA INNER JOIN AFPAI35 A35 ON A35.CODEMP = A7.CODEMP AND A35.CODFIRMA = A7.CODFIRMA AND A35.ANO = A7.ANO AND A35.MES = A7.MES AND A35.SECAO = A7.SECAO LEFT JOIN TrabalhadorAdmissao TA ON TA.CODEMP = A7.CODEMP AND TA.CODFIRMA = A7.CODFIRMA AND TA.CHAPA = A7.CHAPA LEFT JOIN VINCULO VR ON VR.CODIGO = A7.VINCRAIS LEFT JOIN AFPAI06 A6 ON A6.CODEMP = A7.CODEMP AND A6.CODFIRMA = A7.CODFIRMA AND A6.ANO = A7.ANO AND A6.MES = A7.MES AND A6.CODFUN = A7.CGFUNCAO INNER JOIN AFPAI02 A2 ON A2.CODEMP = A7.CODEMP AND A2.CODFIRMA = A7.CODFIRMA AND A2.ANO = A7.ANO AND A2.MES = A7.MES LEFT JOIN Movimento on A7.CODEMP = Movimento.CodEmp AND A7.CODFIRMA = Movimento.CODFIRMA AND A7.ANO = Movimento.ANO AND A7.MES = Movimento.MES AND Movimento.Movto = v.MOVTO WHERE( V.BASEPREV <> 0 OR V.BASEPREVFUNC <> 0 OR V.BASEPREV13 <> 0) AND V.CODEMP = @Empresa AND V.CODFIRMA = @Firma AND V.ANO = @Ano AND V.MES = @Mes AND A7.TIPOPREV = 1 AND (V.Rescisao = 'Não') AND Movimento.IDTipoCalculo IN (" & tpClac & ")"
                        Dim valor = connSql.Query(Of S5001RelatorioFolha)(sql, parametros).ToList()
                        valorFolhaTotal.AddRange(valor)
                    End If
                    If ofuscada = "S" Then

                        ' Reads the VALORES_13 table as tipo 1. Unlike the monthly block, it has
                        ' no rescission filter and no Movimento or calculation type filter.
                        Dim sqlT03 = "SELECT DISTINCT V.CHAPA AS matricula, A9.cpf, A9.NOME, CASE WHEN V.DEDUCAO > 0 THEN v.DEDUCAO ELSE NULL END AS DEDUCAO, V.BASEPREV AS BasePrevidencia, V.BASEPREVFUNC AS BasePrevidenciaFunc, V.VALOR_PATRO AS ValorPatronal, V.VALOR_FUNC AS ValorFuncional, V.TIPOPREV AS TipoPrevidencia, V.TaxaAtuarial, V.VALOR_TXADM, A7.VINCRAIS, 1 as tipo, '13º - Salario' as nomeTipo, a7.categoriaEsocial FROM VALORES_13 V INNER JOIN AFPAI09 A9 ON A9.CODEMP = V.CODEMP AND A9.CODFIRMA = V.CODFIRMA AND A9.CHAPA = V.CHAPA INNER JOIN AFPAI07 A7 ON A7.CODEMP = V.CODEMP AND A7.CODFIRMA = V.CODFIRMA AND A7.ANO = V.ANO AND A7.MES = V.MES AND A7.CHAPA = V.CHAPA INNER JOIN CATEGORIA C ON C.CODIGO = A7.CATEGORIA LEFT JOIN OCORRENCIA O ON O.CODIGO = A7.OCORRENCIA INNER JOIN AFPAI35 A35 ON A35.CODEMP = A7.CODEMP AND A35.CODFIRMA = A7.CODFIRMA AND A35.ANO = A7.ANO AND A35.MES = A7.MES AND A35.SECAO = A7.SECAO LEFT JOIN TrabalhadorAdmissao TA ON TA.CODEMP = A7.CODEMP AND TA.CODFIRMA = A7.CODFIRMA AND TA.CHAPA = A7.CHAPA LEFT JOIN VINCULO VR ON VR.CODIGO = A7.VINCRAIS LEFT JOIN AFPAI06 A6 ON A6.CODEMP = A7.CODEMP AND A6.CODFIRMA = A7.CODFIRMA AND A6.ANO = A7.ANO AND A6.MES = A7.MES AND A6.CODFUN = A7.CGFUNCAO INNER JOIN AFPAI02 A2 ON A2.CODEMP = A7.CODEMP AND A2.CODFIRMA = A7.CODFIRMA AND A2.ANO = A7.ANO AND A2.MES = A7.MES WHERE( V.BASEPREV <> 0 OR V.BASEPREVFUNC <> 0) AND V.CODEMP = @Empresa AND V.CODFIRMA = @Firma AND V.ANO = @Ano AND V.MES = @Mes AND A7.TIPOPREV = 1"

                        Dim valor = connSql.Query(Of S5001RelatorioFolha)(sqlT03, parametros).ToList()
                        valorFolhaTotal.AddRange(valor)
                    End If


                    If Rescisao = "S" Then
                        ' Rescission rows (Rescisao = 'Sim') from VALORES, tipo 0, using the
                        ' regular base and contribution columns.
                        Dim sql = "SELECT V.CHAPA AS matricula, a9.cpf, A9.NOME, V.BASEPREV AS BasePrevidencia, V.BASEPREVFUNC AS BasePrevidenciaFunc, V.VALOR_PATRO AS ValorPatronal, V.VALOR_FUNC AS ValorFuncional, V.Rescisao, V.TIPOPREV AS TipoPrevidencia, CASE WHEN V.DEDUCAO > 0 THEN v.DEDUCAO ELSE NULL END AS DEDUCAO, 0 as tipo, 'Rescisório' as nomeTipo, a7.categoriaEsocial FROM VALORES V INNER JOIN AFPAI09 A9 ON A9.CODEMP = V.CODEMP AND A9.CODFIRMA = V.CODFIRMA AND A9.CHAPA = V.CHAPA INNER JOIN AFPAI07 A7 ON A7.CODEMP = V.CODEMP AND A7.CODFIRMA = V.CODFIRMA AND A7.ANO = V.ANO AND A7.MES = V.MES AND A7.CHAPA = V.CHAPA INNER JOIN CATEGORIA C ON C.CODIGO = A7.CATEGORIA LEFT JOIN OCORRENCIA O ON O.CODIGO = A7.OCORRENCIA INNER JOIN AFPAI35 A35 ON A35.CODEMP = A7.CODEMP AND A35.CODFIRMA = A7.CODFIRMA AND A35.ANO = A7.ANO AND A35.MES = A7.MES AND A35.SECAO = A7.SECAO LEFT JOIN TrabalhadorAdmissao TA ON TA.CODEMP = A7.CODEMP AND TA.CODFIRMA = A7.CODFIRMA AND TA.CHAPA = A7.CHAPA LEFT JOIN VINCULO VR ON VR.CODIGO = A7.VINCRAIS LEFT JOIN AFPAI06 A6 ON A6.CODEMP = A7.CODEMP AND A6.CODFIRMA = A7.CODFIRMA AND A6.ANO = A7.ANO AND A6.MES = A7.MES AND A6.CODFUN = A7.CGFUNCAO INNER JOIN AFPAI02 A2 ON A2.CODEMP = A7.CODEMP AND A2.CODFIRMA = A7.CODFIRMA AND A2.ANO = A7.ANO AND A2.MES = A7.MES WHERE( V.BASEPREV <> 0 OR V.BASEPREVFUNC <> 0 OR V.BASEPREV13 <> 0) AND V.CODEMP = @Empresa AND V.CODFIRMA = @Firma AND V.ANO = @Ano AND V.MES = @Mes AND ( V.Rescisao = 'Sim' ) AND A7.TIPOPREV = 1"
                        Dim valor = connSql.Query(Of S5001RelatorioFolha)(sql, parametros).ToList()
                        valorFolhaTotal.AddRange(valor)

                        ' Reads the same rescission rows again, but maps the
                        ' BASEPREV13/VALOR_PATRO13/VALOR_FUNC13 columns as tipo 1. Each terminated
                        ' worker can thus yield two report rows. BasePrevidenciaFunc is not
                        ' selected here, so that property is not filled from this query.
                        Dim sqlT03 = "SELECT V.CHAPA AS matricula, a9.cpf, A9.NOME, V.BASEPREV13 AS BasePrevidencia, V.VALOR_PATRO13 AS ValorPatronal, V.VALOR_FUNC13 AS ValorFuncional, V.Rescisao, V.TIPOPREV AS TipoPrevidencia, CASE WHEN V.DEDUCAO > 0 THEN v.DEDUCAO ELSE NULL END AS DEDUCAO, 1 as tipo, '13º - Rescisório' as nomeTipo, a7.categoriaEsocial FROM VALORES V INNER JOIN AFPAI09 A9 ON A9.CODEMP = V.CODEMP AND A9.CODFIRMA = V.CODFIRMA AND A9.CHAPA = V.CHAPA INNER JOIN AFPAI07 A7 ON A7.CODEMP = V.CODEMP AND A7.CODFIRMA = V.CODFIRMA AND A7.ANO = V.ANO AND A7.MES = V.MES AND A7.CHAPA = V.CHAPA INNER JOIN CATEGORIA C ON C.CODIGO = A7.CATEGORIA LEFT JOIN OCORRENCIA O ON O.CODIGO = A7.OCORRENCIA INNER JOIN AFPAI35 A35 ON A35.CODEMP = A7.CODEMP AND A35.CODFIRMA = A7.CODFIRMA AND A35.ANO = A7.ANO AND A35.MES = A7.MES AND A35.SECAO = A7.SECAO LEFT JOIN TrabalhadorAdmissao TA ON TA.CODEMP = A7.CODEMP AND TA.CODFIRMA = A7.CODFIRMA AND TA.CHAPA = A7.CHAPA LEFT JOIN VINCULO VR ON VR.CODIGO = A7.VINCRAIS LEFT JOIN AFPAI06 A6 ON A6.CODEMP = A7.CODEMP AND A6.CODFIRMA = A7.CODFIRMA AND A6.ANO = A7.ANO AND A6.MES = A7.MES AND A6.CODFUN = A7.CGFUNCAO INNER JOIN AFPAI02 A2 ON A2.CODEMP = A7.CODEMP AND A2.CODFIRMA = A7.CODFIRMA AND A2.ANO = A7.ANO AND A2.MES = A7.MES WHERE( V.BASEPREV <> 0 OR V.BASEPREVFUNC <> 0 OR V.BASEPREV13 <> 0) AND V.CODEMP = @Empresa AND V.CODFIRMA = @Firma AND V.ANO = @Ano AND V.MES = @Mes AND ( V.Rescisao = 'Sim' ) AND A7.TIPOPREV = 1"
                        Dim valor2 = connSql.Query(Of S5001RelatorioFolha)(sqlT03, parametros).ToList()
                        valorFolhaTotal.AddRange(valor2)
                    End If

                    If ferias = "S" Then
                        ' Non-rescission VALORES rows with a nonzero BASEPREV13, tagged tipo 1.
                        ' Unlike the other VALORES queries, only AFPAI09 and AFPAI07 are joined.
                        Dim sqlT04 = "SELECT V.CHAPA AS matricula, a9.cpf, A9.NOME, V.BASEPREV AS BasePrevidencia, V.BASEPREVFUNC AS BasePrevidenciaFunc, V.BASEPREV13 AS BasePrevidenciaFunc, V.VALOR_PATRO AS ValorPatronal, V.VALOR_PATRO13 AS ValorPatronal, V.VALOR_FUNC AS ValorFuncional, V.VALOR_FUNC13 AS ValorFuncional, V.Rescisao, V.TIPOPREV AS TipoPrevidencia, CASE WHEN V.DEDUCAO > 0 THEN v.DEDUCAO ELSE NULL END AS DEDUCAO, 1 as tipo, '13º - Folha Mensal' as nomeTipo, a7.categoriaEsocial FROM VALORES V INNER JOIN AFPAI09 A9 ON A9.CODEMP = V.CODEMP AND A9.CODFIRMA = V.CODFIRMA AND A9.CHAPA = V.CHAPA INNER JOIN AFPAI07 A7 ON A7.CODEMP = V.CODEMP AND A7.CODFIRMA = V.CODFIRMA AND A7.ANO = V.ANO AND A7.MES = V.MES AND A7.CHAPA = V.CHAPA where ( V.BASEPREV <> 0 OR V.BASEPREVFUNC <> 0 OR V.BASEPREV13 <> 0 ) AND V.CODEMP = @Empresa AND V.CODFIRMA = @Firma AND V.ANO = @Ano AND V.MES = @Mes AND V.BASEPREV13 <> 0 AND V.Rescisao = 'Não' AND A7.TIPOPREV = 1"

                        Dim valor = connSql.Query(Of S5001RelatorioFolha)(sqlT04, parametros).ToList()
                        valorFolhaTotal.AddRange(valor)
                    End If

                    ' CInt requires every payroll matricula to be numeric, or the outer Catch ends
                    ' the report. OrderBy is stable, so a worker's rows keep the block order:
                    ' monthly, 13th, rescission, then ferias.
                    valorFolhaTotal = valorFolhaTotal.OrderBy(Function(x) CInt(x.matricula)).ToList()

                    For Each item In valorFolhaTotal
                        Dim confDTO = New S5001RelatorioConferencia
                        confDTO.matricula = item.matricula
                        confDTO.nome = item.nome
                        confDTO.cpf = item.cpf
                        confDTO.tipo = item.tipo
                        confDTO.nomeTipo = item.nomeTipo

                        ' eSocial matriculas carry the establishment code as a suffix, so chapa
                        ' "123" with CodigoEstabelecimento 2 is looked up as "123-2".
                        Dim matricula = item.matricula & "-" & [Shared].CodigoEstabelecimento.ToString()

                        ' Every eSocial row of the worker is taken, whatever its tipo. A worker's
                        ' monthly and 13th report rows are therefore compared with the same
                        ' eSocial set.
                        Dim valorEsocial = valorEsocialM.Where(Function(x) x.matricula = matricula).ToList()
                        confDTO.baseCalculoFolha = item.BasePrevidencia

                        ' Uses tpValor 11 rows only when the payroll base is nonzero; otherwise,
                        ' or with no tpValor 11 row, the eSocial base is 0. With exactly one row,
                        ' its value is used.
                        If Not (IsNothing(item.BasePrevidencia)) AndAlso item.BasePrevidencia <> 0 Then
                            Dim count = valorEsocial.Where(Function(x) x.tpValor = 11).Count()
                            If count = 0 Then
                                confDTO.baseCalculoEsocial = 0
                            Else
                                ' With several tpValor 11 rows, the first row's tpRegTrab (the
                                ' regime of the worker's S2200) chooses whether tpValor 4 or
                                ' tpValor 12 rows are summed instead.
                                Dim valor = valorEsocial.Where(Function(x) x.tpValor = 11).ToList
                                If valor.Count = 1 Then
                                    confDTO.baseCalculoEsocial = valorEsocial.Where(Function(x) x.tpValor = 11).Sum(Function(z) z.ValorEsocial)
                                Else
                                    If valor(0).tpRegTrab = 1 Then
                                        confDTO.baseCalculoEsocial = valorEsocial.Where(Function(x) x.tpValor = 4).Sum(Function(z) z.ValorEsocial)
                                    Else
                                        confDTO.baseCalculoEsocial = valorEsocial.Where(Function(x) x.tpValor = 12).Sum(Function(z) z.ValorEsocial)
                                    End If
                                End If
                            End If
                        Else
                            confDTO.baseCalculoEsocial = 0
                        End If

                        ' Computed as eSocial minus payroll, the reverse of the other two
                        ' differences. eSocial 3000 against payroll 2800 gives 200.
                        confDTO.diferencaBase = confDTO.baseCalculoEsocial - confDTO.baseCalculoFolha

                        confDTO.funcionalFolha = item.ValorFuncional
                        ' The employee contribution uses tpValor 14 and follows the same zero
                        ' rules as the base. With several tpValor 14 rows, tpRegTrab 1 keeps
                        ' tpValor 14, and any other regime switches to tpValor 16. If that tpValor
                        ' has no row or more than one, SingleOrDefault or the member access
                        ' throws. The empty Catch swallows it, and funcionalEsocial keeps its
                        ' initial value.
                        If Not (IsNothing(item.ValorFuncional)) AndAlso item.ValorFuncional <> 0 Then
                            Dim count = valorEsocial.Where(Function(x) x.tpValor = 14).Count()
                            If count <> 0 Then
                                Dim valor = valorEsocial.Where(Function(x) x.tpValor = 14).ToList
                                If valor.Count = 1 Then
                                    confDTO.funcionalEsocial = valorEsocial.Where(Function(x) x.tpValor = 14).SingleOrDefault.ValorEsocial
                                Else
                                    Try
                                        If valor(0).tpRegTrab = 1 Then
                                            confDTO.funcionalEsocial = valorEsocial.Where(Function(x) x.tpValor = 14).SingleOrDefault.ValorEsocial
                                        Else
                                            confDTO.funcionalEsocial = valorEsocial.Where(Function(x) x.tpValor = 16).SingleOrDefault.ValorEsocial
                                        End If

                                    Catch ex As Exception
                                    End Try

                                End If
                            Else
                                confDTO.funcionalEsocial = 0
                            End If
                        Else
                            confDTO.funcionalEsocial = 0
                        End If

                        ' Computed as payroll minus eSocial.
                        confDTO.diferencaFuncional = confDTO.funcionalFolha - confDTO.funcionalEsocial

                        Dim deducao = ""
                        ' For company 20, the codTab 08 amount from AFPAI12 for this worker and
                        ' period is subtracted from the payroll deduction. With deducao 500 and a
                        ' codTab 08 amount of 120, the result is 380. More than one matching row
                        ' makes SingleOrDefault throw into the outer Catch.
                        If [Shared].Empresa = 20 Then
                            deducao = "SELECT AFPAI12.VALVENDES as valorDeucao FROM AFPAI09 INNER JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.CHAPA INNER JOIN AFPAI12 ON AFPAI07.CODEMP = AFPAI12.CODEMP AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA AND AFPAI07.ANO = AFPAI12.ANO AND AFPAI07.MES = AFPAI12.MES AND AFPAI07.CHAPA = AFPAI12.CHAPA WHERE AFPAI07.CODEMP = @Empresa AND AFPAI07.CODFIRMA = @Firma AND AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.CHAPA = @Matricula AND AFPAI09.CPF = @Cpf AND AFPAI12.codTab = 08"
                            Dim deducaoAtivo = connSql.Query(Of Decimal?)(deducao, New With {.Empresa = [Shared].Empresa, .Firma = [Shared].Firma, .Ano = [Shared].Ano, .Mes = [Shared].Mes, .Matricula = item.matricula, .Cpf = item.cpf}).SingleOrDefault
                            If Not (IsNothing(deducaoAtivo)) Then
                                confDTO.deducaoFolha = item.deducao - deducaoAtivo
                            Else
                                confDTO.deducaoFolha = item.deducao
                            End If

                        Else
                            confDTO.deducaoFolha = item.deducao
                        End If

                        ' For category 771, the codTab 97 amount for the same year, month,
                        ' matricula and CPF is subtracted from the payroll deduction. If no row
                        ' exists, the payroll deduction is kept. More than one row makes
                        ' SingleOrDefault throw, ending the report. Other categories keep the
                        ' deduction set above, company 20's net of its codTab 08 amount.
                        If item.categoriaEsocial = 771 Then
                            deducao = "SELECT AFPAI12.VALVENDES as valorDeucao FROM AFPAI09 INNER JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.CHAPA INNER JOIN AFPAI12 ON AFPAI07.CODEMP = AFPAI12.CODEMP AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA AND AFPAI07.ANO = AFPAI12.ANO AND AFPAI07.MES = AFPAI12.MES AND AFPAI07.CHAPA = AFPAI12.CHAPA WHERE AFPAI07.CODEMP = @Empresa AND AFPAI07.CODFIRMA = @Firma AND AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.CHAPA = @Matricula AND AFPAI09.CPF = @Cpf AND AFPAI07.CategoriaEsocial = 771 AND AFPAI12.codTab = 97"
                            Dim deducaoAtivo = connSql.Query(Of Decimal?)(deducao, New With {.Empresa = [Shared].Empresa, .Firma = [Shared].Firma, .Ano = [Shared].Ano, .Mes = [Shared].Mes, .Matricula = item.matricula, .Cpf = item.cpf}).SingleOrDefault
                            If Not (IsNothing(deducaoAtivo)) Then
                                ' Starts again from item.deducao, not from the company 20 result,
                                ' so for category 771 the codTab 97 subtraction replaces the
                                ' codTab 08 one.
                                confDTO.deducaoFolha = item.deducao - deducaoAtivo
                            Else
                                confDTO.deducaoFolha = item.deducao
                            End If
                        ElseIf [Shared].Empresa <> 20 Then
                            confDTO.deducaoFolha = item.deducao
                        End If

                        ' The eSocial deduction is compared only when the payroll deduction is
                        ' nonzero and the category is not 771. Otherwise it is 0, so the
                        ' difference equals the payroll deduction.
                        If Not (IsNothing(item.deducao)) AndAlso item.deducao <> 0 AndAlso item.categoriaEsocial <> 771 Then
                            Dim count = valorEsocial.Where(Function(x) x.tpValor = 96).Count()
                            If count >= 2 Then
                                ' With two or more tpValor 96 rows, they are summed; rows of 40
                                ' and 60 give 100. Sum over nullable decimals skips nulls and
                                ' returns a value even when all are null, so .Value does not fail.
                                Dim valor As Decimal? = valorEsocial.Where(Function(x) x.tpValor = 96).Sum(Function(z) z.ValorEsocial).Value
                                If valor <> 0 Then
                                    confDTO.deducaoEsocial = valor
                                Else
                                    ' A missing or repeated tpValor 95 row lands in the Catch
                                    ' and counts as 0, as in the branch below.
                                    Try
                                        confDTO.deducaoEsocial = valorEsocial.Where(Function(x) x.tpValor = 95).SingleOrDefault(Function(z) z.ValorEsocial).ValorEsocial
                                    Catch ex As Exception
                                        confDTO.deducaoEsocial = 0
                                    End Try
                                End If
                            Else
                                ' With fewer than two tpValor 96 rows, the single tpValor 95 row
                                ' supplies the value, and no such row or several of them give 0.
                                Try
                                    confDTO.deducaoEsocial = valorEsocial.Where(Function(x) x.tpValor = 95).SingleOrDefault(Function(z) z.ValorEsocial).ValorEsocial
                                Catch ex As Exception
                                    confDTO.deducaoEsocial = 0
                                End Try
                            End If
                        Else
                            confDTO.deducaoEsocial = 0
                        End If

                        ' Computed as payroll minus eSocial, like the employee contribution
                        ' difference.
                        confDTO.diferencaDeducao = confDTO.deducaoFolha - confDTO.deducaoEsocial

                        ' One row is added per payroll row, in the sorted order. No rows are
                        ' merged across tipo.
                        RelatorioConferencia.Add(confDTO)
                    Next

                    Return RelatorioConferencia

                End Using
            End Using

        Catch ex As Exception
            ' Any failure in the queries or the loop shows the full exception in a message box and
            ' returns an empty list. A caller cannot tell this apart from a period with no data.
            MsgBox(ex.ToString())
            Return New List(Of S5001RelatorioConferencia)
        End Try
    End Function



End Class
