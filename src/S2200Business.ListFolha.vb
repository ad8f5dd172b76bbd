' Assembles, for the year and month held in [Shared], one S2200Mapping per worker row of the
' payroll period and returns them as a list. The single method opens one connection and runs
' twenty-eight independent Dapper queries, each keyed by AFPAI09.ID aliased as IDTrabalhador.
' Every result is materialised into memory before assembly starts. It then walks the main worker
' list and copies fields from the other lists by matching IDTrabalhador, picking branches from the
' work regime, the environment type and which auxiliary lists hold rows for that worker. Any
' exception ends the whole run with a message box and an empty list.
Imports System.Collections.Generic
Imports Dapper
Imports System.Data.SqlClient


Partial Public Class S2200Business

#Region "Read"
    ''' <summary>
    ''' Returns one entry per row of the main query, in its order, so a worker with two qualifying
    ''' AFPAI07 rows in the period is added twice. Returns an empty list when no rows qualify and
    ''' also after any failure, so the count alone does not tell the two apart. The [Shared] year,
    ''' month, company, firm, establishment code, phase-2 date, environment type and employer CNPJ
    ''' must be set before the call, because every query and branch reads them.
    ''' </summary>
    Public Function ListFolha() As List(Of S2200Mapping)
        ' The Try encloses the Using block, so the connection is already disposed when the Catch
        ' runs.
        Try
            ' The connection object obtained from Connection is disposed when the block exits,
            ' whether through the Return below or an exception. All queries run one after another
            ' on it; nothing is read from the database once the assembly loop starts.
            Using banco = (New Connection).banco

                Dim lista As New List(Of S2200Mapping)

                ' Dapper binds these properties by name to @Ano, @Mes, @Empresa and @Firma. Only
                ' the company address query filters on Empresa and Firma. Every other query
                ' filters on year and month alone, so it returns rows for every company and firm
                ' in that period, and the in-memory IDTrabalhador lookups pick out the right ones.
                Dim parametros = New With {Key .Ano = [Shared].Ano, Key .Mes = [Shared].Mes, Key .Empresa = [Shared].Empresa, Key .Firma = [Shared].Firma}

                ' Driving query: it decides which workers appear in the result. A row qualifies
                ' when it is in the period, ATIVID is not 1, the eSocial category is in the listed
                ' set, NaoGerarEsocial is 0, TIPMOVTO is in the listed set and PensaoJudicial is
                ' NULL or empty. COR is remapped as 2→1, 4→2, 8→3, 6→4 and 0→5. ESTCIVIL letters
                ' S, C, I, D and V become 1 to 5. Any other COR or ESTCIVIL value gives NULL. For
                ' example, COR 8 yields racaCor 3.
                Dim con = "SELECT Cast(AFPAI09.ID as int) AS IDTrabalhador, " &
                          "afpai09.CPF AS Cpf, " &
                          "AFPAI09.NOME AS nmTrab, " &
                          "AFPAI09.SEXO AS sexo, " &
                          "CASE WHEN AFPAI09.COR = 2 THEN 1 WHEN AFPAI09.COR = 4 THEN 2 WHEN AFPAI09.COR = 8 THEN 3 WHEN AFPAI09.COR = 6 THEN 4 WHEN AFPAI09.COR = 0 THEN 5 END AS racaCor, " &
                          "CASE WHEN AFPAI09.ESTCIVIL = 'S' THEN 1 WHEN AFPAI09.ESTCIVIL = 'C' THEN 2 WHEN AFPAI09.ESTCIVIL = 'I' THEN 3 WHEN AFPAI09.ESTCIVIL = 'D' THEN 4 WHEN AFPAI09.ESTCIVIL = 'V' THEN 5 END AS estCiv, " &
                          "AFPAI09.INSTRAIS AS grauInstr, " &
                          "CASE WHEN AFPAI07.TIPOADM = 1 THEN 'S' ELSE 'N' END AS iniPriEmpr, " &
                          "AFPAI09.NomeSocial AS nmSoc " &
                          "FROM AFPAI07 " &
                          "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                          "WHERE (AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes And afpai07.ATIVID <> 1)  And (afpai07.CategoriaEsocial in (101, 102, 103, 104, 105, 106, 107, 108, 111, 301, 302, 303, 306, 307, 309, 310, 312)) and AFPAI07.NaoGerarEsocial = 0 and AFPAI07.TIPMOVTO IN(1,2,8,13,20,22,11) and ( AFPAI09.PensaoJudicial IS NULL OR AFPAI09.PensaoJudicial = '' )  ORDER BY AFPAI09.ID"

                ' Rows come back ordered by AFPAI09.ID, and the loop at the end builds its output
                ' in that same order.
                Dim s = banco.Query(Of S2200Mapping)(con, parametros).ToList()

                ' Rebuilds grauInstr with the same filters as the driving query. Codes 01 to 09
                ' pass through unchanged, 14→10, 10→11, 11→12 and 12→07. Any other code, including
                ' NULL, becomes NULL. For example, INSTRAIS '14' yields '10'. The loop takes
                ' grauInstr from this list and never from the driving query's raw INSTRAIS column.
                Dim conGrauInstr = "SELECT CAST( AFPAI09.ID AS INT) AS IDTrabalhador, " &
                                    "CASE WHEN AFPAI09.INSTRAIS = '01' THEN '01' WHEN AFPAI09.INSTRAIS = '02' THEN '02' WHEN AFPAI09.INSTRAIS = '03' THEN '03' WHEN AFPAI09.INSTRAIS = '04' THEN '04' WHEN AFPAI09.INSTRAIS = '05' THEN '05' WHEN AFPAI09.INSTRAIS = '06' THEN '06' WHEN AFPAI09.INSTRAIS = '07' THEN '07' WHEN AFPAI09.INSTRAIS = '08' THEN '08' WHEN AFPAI09.INSTRAIS = '09' THEN '09' WHEN AFPAI09.INSTRAIS = '14' THEN '10' WHEN AFPAI09.INSTRAIS = '10' THEN '11' WHEN AFPAI09.INSTRAIS = '11' THEN '12' WHEN AFPAI09.INSTRAIS = '12' THEN '07' ELSE NULL END AS grauInstr " &
                                    "FROM AFPAI07 " &
                                    "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                    "WHERE ( AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND afpai07.ATIVID <> 1 ) AND " &
                                    "( afpai07.CategoriaEsocial IN ( 101, 102, 103, 104, 105, 106, 107, 108, 111, 301, 302, 303, 306, 307, 309, 310, 312 )) " &
                                    "AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22, 11) AND ( AFPAI09.PensaoJudicial IS NULL OR AFPAI09.PensaoJudicial = '' ) " &
                                    "ORDER BY AFPAI09.ID"
                Dim sGrauInstr = banco.Query(Of S2200Mapping)(conGrauInstr, parametros).ToList()

                ' Birth data. Both CASE expressions yield 105 on either branch, and a NULL column
                ' also falls to ELSE, so every row carries 105 for both country fields. The filter
                ' is period plus a non-null ID, which is broader than the driving query, so the
                ' list can hold workers that are never looked up.
                Dim conNasc = "SELECT AFPAI09.ID as IDTrabalhador, cast(AFPAI09.DTNASC as datetime) AS dtNascto_Trab, " &
                              "CASE WHEN AFPAI09.CodigoPais = '' THEN 105 ELSE 105 END AS paisNascto_Trab, " &
                              "CASE WHEN AFPAI09.NACRAIS = '' THEN 105 ELSE 105 END AS paisNac_Trab " &
                              "FROM AFPAI07 " &
                              "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                              "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"
                Dim sconNasc = banco.Query(Of S2200Mapping)(conNasc, parametros).ToList()

                ' Residential address. An empty TipoLogradouro becomes NULL, and Numero '0'
                ' becomes 'S/N'. The CEP is built by concatenating the CEP and EXT_CEP text, so
                ' CEP 12345 with EXT_CEP 678 gives '12345678'. Under SQL Server's default null
                ' concatenation, a NULL in either part makes the whole CEP NULL. The IBGE city
                ' code is cast to int.
                Dim conEndere = "SELECT AFPAI09.ID AS IDTrabalhador, " &
                                "CASE WHEN AFPAI09.TipoLogradouro = '' THEN NULL ELSE AFPAI09.TipoLogradouro END AS tpLograd_brasil, " &
                                "AFPAI09.ENDERECO AS dscLograd_brasil, " &
                                "CASE WHEN AFPAI09.Numero = '0' THEN 'S/N' ELSE AFPAI09.Numero END AS nrLograd_brasil, " &
                                "AFPAI09.Complemento AS complemento_brasil, " &
                                "AFPAI09.BAIRRO AS bairro_brasil, " &
                                "cast(cast(AFPAI09.CEP as nvarchar(255)) + cast(AFPAI09.EXT_CEP as nvarchar(255)) as nvarchar(255))  AS cep_brasil, " &
                                "cast(AFPAI09.CodigoCidadeIBGE as int) AS codMunic_brasil, " &
                                "AFPAI09.UF AS uf_brasil " &
                                "FROM AFPAI07 " &
                                "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"
                Dim sconEndere = banco.Query(Of S2200Mapping)(conEndere, parametros).ToList()


                ' Disability flags. DEFICIENTE '1' gives defFisica 'S', and any other value gives
                ' 'N'. TIPODEFICIENCIA 3, 2, 4 and 6 set defVisual, defAuditiva, defMental and
                ' reabReadap respectively, and defIntelectual is 'N' in every row. infoCota is 'N'
                ' for type '0' and 'S' for types '1' to '7' when CotaDeficiencia is 1. Otherwise
                ' it is NULL; for example, type '3' with CotaDeficiencia 0 gives NULL.
                Dim conDef = "SELECT AFPAI09.ID AS IDTrabalhador, " &
                             "CASE WHEN AFPAI09.DEFICIENTE = '1' THEN 'S' WHEN AFPAI09.DEFICIENTE = '2' THEN 'N' ELSE 'N' END AS defFisica, " &
                             "CASE WHEN AFPAI09.TIPODEFICIENCIA = '3' THEN 'S' ELSE 'N' END AS defVisual, " &
                             "CASE WHEN AFPAI09.TIPODEFICIENCIA = '2' THEN 'S' ELSE 'N' END AS defAuditiva, " &
                             "CASE WHEN AFPAI09.TIPODEFICIENCIA = '4' THEN 'S' ELSE 'N' END AS defMental, " &
                             "'N' AS defIntelectual, " &
                             "CASE WHEN AFPAI09.TIPODEFICIENCIA = '6' THEN 'S' ELSE 'N' END AS reabReadap, " &
                             "CASE WHEN AFPAI09.TIPODEFICIENCIA = '0' THEN 'N' WHEN AFPAI09.TIPODEFICIENCIA = '1' AND AFPAI09.CotaDeficiencia = 1 THEN 'S' WHEN AFPAI09.TIPODEFICIENCIA = '2' AND AFPAI09.CotaDeficiencia = 1 THEN 'S' WHEN AFPAI09.TIPODEFICIENCIA = '3' AND AFPAI09.CotaDeficiencia = 1 THEN 'S' WHEN AFPAI09.TIPODEFICIENCIA = '4' AND AFPAI09.CotaDeficiencia = 1 THEN 'S' WHEN AFPAI09.TIPODEFICIENCIA = '5' AND AFPAI09.CotaDeficiencia = 1 THEN 'S' WHEN AFPAI09.TIPODEFICIENCIA = '6' AND AFPAI09.CotaDeficiencia = 1 THEN 'S' WHEN AFPAI09.TIPODEFICIENCIA = '7' AND AFPAI09.CotaDeficiencia = 1 THEN 'S' ELSE NULL END AS infoCota, " &
                             "AFPAI09.ObsDeficiencia AS observacao " &
                             "FROM AFPAI07 " &
                             "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                             "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI09.ID IS NOT NULL " &
                             "ORDER BY AFPAI09.ID"
                Dim sconDef = banco.Query(Of S2200Mapping)(conDef, parametros).ToList()

                ' Dependents of each worker for the period, joined to AFPAI07 on the same year and
                ' month and restricted to NaoGerarEsocial = 0. Both joins are inner, so a worker
                ' without AFPAI08 rows contributes nothing. A one-character TipoDependente is
                ' left-padded with a zero, so 3 becomes '03'. For DEPENIR and DEPENSF, P or S
                ' gives 'S' and N gives 'N'. Empty CPF and unknown SEXO become NULL. DISTINCT
                ' collapses duplicates produced by repeated AFPAI07 rows.
                Dim conDependentes = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, " &
                                      "AFPAI08.CODIGO AS IDDependente, " &
                                      "CASE WHEN lEN(AFPAI08.TipoDependente) = 1 THEN CONVERT( NVARCHAR, ( '0' + CONVERT ( NVARCHAR, AFPAI08.TipoDependente) ) ) " &
                                            "WHEN LEN(AFPAI08.TipoDependente) > 1 THEN CONVERT ( VARCHAR, AFPAI08.TipoDependente ) END AS tpDep, " &
                                      "AFPAI08.NomDep AS nmDep, " &
                                      "AFPAI08.DTNASC AS dtNascto, " &
                                      "CASE WHEN AFPAI08.CPF = '' THEN NULL ELSE AFPAI08.CPF END AS cpfDep, " &
                                      "CASE WHEN AFPAI08.SEXO = 'F' THEN 'F' WHEN AFPAI08.SEXO = 'M' THEN 'M' ELSE NULL END AS sexoDep, " &
                                      "CASE WHEN AFPAI08.DEPENIR = 'P' OR AFPAI08.DEPENIR = 'S' THEN 'S' WHEN AFPAI08.DEPENIR = 'N' THEN 'N' END AS depIRRF, " &
                                      "CASE WHEN AFPAI08.DEPENSF = 'P' OR AFPAI08.DEPENSF = 'S' THEN 'S' WHEN AFPAI08.DEPENSF = 'N' THEN 'N' END AS depSF, " &
                                      "AFPAI08.DEPDEFFIS AS incTrab " &
                                      "FROM AFPAI09 " &
                                      "INNER JOIN AFPAI08 ON AFPAI09.CODEMP = AFPAI08.CODEMP AND AFPAI09.CODFIRMA = AFPAI08.CODFIRMA AND AFPAI09.CHAPA = AFPAI08.CHAPA " &
                                      "INNER JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.CHAPA AND AFPAI08.ANO = AFPAI07.ANO AND AFPAI08.MES = AFPAI07.MES " &
                                      "WHERE AFPAI08.ANO = @Ano AND AFPAI08.MES = @Mes AND AFPAI07.NaoGerarEsocial = 0 AND afpai09.ID IS NOT NULL"

                ' Dependents map to S2200Dependente rather than S2200Mapping, because the loop
                ' attaches them as a list under each worker.
                Dim sconDependentes = banco.Query(Of S2200Dependente)(conDependentes, parametros).ToList()

                ' Contact data. The phone is DDD cast to two characters followed by TELEFONE. When
                ' the combined text is exactly '00', for example DDD 0 and TELEFONE 0, it becomes
                ' NULL. Otherwise it is returned as concatenated, with no separator.
                Dim conCont = "SELECT AFPAI09.ID AS IDTrabalhador, " &
                              "CASE WHEN cast(AFPAI09.DDD AS nvarchar(2)) + cast( AFPAI09.TELEFONE AS nvarchar ( 255)) = '00' THEN NULL ELSE cast(AFPAI09.DDD as nvarchar(2)) + cast(AFPAI09.TELEFONE as nvarchar(255)) END AS fonePrinc, " &
                              "AFPAI09.email AS emailPrinc FROM AFPAI07 " &
                              "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                              "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"
                Dim sconCont = banco.Query(Of S2200Mapping)(conCont, parametros).ToList()


                ' The matricula is CHAPA, a hyphen and [Shared].CodigoEstabelecimento, which is
                ' spliced into the SQL text as a literal rather than bound as a parameter; for
                ' example, CHAPA 123 with code 7 gives '123-7'. tpRegTrab comes from the Regime of
                ' the function row in AFPAI06 that matches CGFUNCAO, and it decides the contract
                ' or statutory branch in the loop. The phase-2 date is also spliced in, formatted
                ' yyyy-MM-dd.
                Dim conNu = "SELECT AFPAI09.ID AS IDTrabalhador, Cast(AFPAI07.CHAPA as nvarchar(255)) + '-" & [Shared].CodigoEstabelecimento & "' AS matricula, AFpai06.Regime  AS tpRegTrab, " &
                            "AFPAI07.TIPOPREV AS tpRegPrev, " &
                            "CASE WHEN AFPAI07.DTAADMISSAO >= '" & [Shared].DataObrigatoriedadeFase2.ToString("yyyy-MM-dd") & "' THEN 'N' ELSE 'S' END AS cadIni  FROM AFPAI07 " &
                            "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                            "LEFT JOIN AFPAI06 ON AFPAI07.CODEMP = AFPAI06.CODEMP AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA AND AFPAI07.ANO = AFPAI06.ANO AND AFPAI07.MES = AFPAI06.MES AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN " &
                            " WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes  and afpai09.ID is not null ORDER BY AFPAI09.ID"
                ' The loop takes matricula, tpRegTrab and tpRegPrev from here. cadIni is later
                ' recomputed in VB from dtAdm or dtExercicio.
                Dim snu = banco.Query(Of S2200Mapping)(conNu, parametros).ToList



                ' TpAdmissao, IndicativoAdmissao, TpRegJorn and NatAtividade values of zero or
                ' below become NULL. Because DELETADO IS NULL sits in the WHERE clause, a worker
                ' with no TrabalhadorSindicato row still passes: the LEFT JOIN gives NULL there. A
                ' worker with two undeleted union rows yields two rows, and the lookup below takes
                ' the first.
                Dim conContr = "SELECT Distinct AFPAI09.ID AS IDTrabalhador, AFPAI07.DTAADMISSAO AS dtAdm, CASE WHEN TrabalhadorAdmissao.TpAdmissao <= 0 THEN " &
                               "NULL ELSE TrabalhadorAdmissao.TpAdmissao END AS tpAdmissao, CASE WHEN TrabalhadorAdmissao.IndicativoAdmissao <= 0 THEN NULL ELSE TrabalhadorAdmissao.IndicativoAdmissao END AS indAdmissao, " &
                               "CASE WHEN TrabalhadorAdmissao.TpRegJorn <= 0 THEN NULL ELSE TrabalhadorAdmissao.TpRegJorn END AS tpRegJor, " &
                               "CASE WHEN TrabalhadorAdmissao.NatAtividade <= 0 THEN NULL ELSE TrabalhadorAdmissao.NatAtividade END AS natAtividade, CadSindicato.CNPJ AS CNPJSindCategProf, AFPAI07.DTFGTS AS dtOpcFGTS " &
                               "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN TrabalhadorAdmissao ON TrabalhadorAdmissao.CODEMP = AFPAI07.CODEMP " &
                               "AND TrabalhadorAdmissao.CODFIRMA = AFPAI07.CODFIRMA AND TrabalhadorAdmissao.CHAPA = AFPAI09.CHAPA LEFT JOIN TrabalhadorSindicato " &
                               "ON TrabalhadorSindicato.CODEMP = AFPAI09.CODEMP AND TrabalhadorSindicato.CODFIRMA = AFPAI09.CODFIRMA AND TrabalhadorSindicato.CHAPA = AFPAI09.CHAPA LEFT JOIN CadSindicato ON CadSindicato.Codigo = TrabalhadorSindicato.IDCADSINDICATO WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND TrabalhadorSindicato.DELETADO IS NULL and afpai09.ID is not null ORDER BY AFPAI09.ID"
                ' Read only when tpRegTrab is 1, and always through FirstOrDefault, so duplicate
                ' rows from the joins do not raise an error.
                Dim scontr = banco.Query(Of S2200Mapping)(conContr, parametros).ToList


                ' dtOpcFGTS source. Only rows of active-status workers (ATIVID not 1) admitted
                ' before the fixed cutoff date in the WHERE clause are returned, and their
                ' admission date doubles as the FGTS option date. Workers admitted later have no
                ' row here, so the loop leaves their dtOpcFGTS untouched.
                Dim conDTFGTS = "SELECT AFPAI09.ID AS IDTrabalhador, " &
                                "AFPAI09.CHAPA, " &
                                "Afpai07.DTAADMISSAO AS dtOpcFGTS " &
                                "FROM AFPAI07 " &
                                "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND afpai07.ATIVID <> 1 AND Afpai07.DTAADMISSAO < '1988-10-05' and afpai09.ID is not null ORDER BY AFPAI09.ID"

                Dim sdt = banco.Query(Of S2200Mapping)(conDTFGTS, parametros).ToList()

                ' Legal-hypothesis data. The WHERE condition HipoteseLegal > 0 discards rows where
                ' the TrabalhadorAdmissao LEFT JOIN found nothing, so only workers with a positive
                ' hypothesis appear. The establishment inscription type is 1 for a 14-character
                ' CGC, 2 for an 11-character one, and NULL otherwise. justContr reuses
                ' DescricaoFato, the same column later read as objDet.
                Dim conhipLeg = "SELECT afpai09.ID as IDTrabalhador, " &
                                "TrabalhadorAdmissao.HipoteseLegal AS hipLeg, " &
                                "TrabalhadorAdmissao.DescricaoFato AS justContr, " &
                                "CASE WHEN LEN( AFPAI02.CGC) = 14 THEN 1 WHEN LEN ( AFPAI02.CGC ) = 11 THEN 2 ELSE NULL END AS tpInsc_ideEstabVinc, " &
                                "AFPAI02.CGC AS nrInsc_ideEstabVinc " &
                                "FROM afpai09 " &
                                "LEFT JOIN afpai07 ON afpai09.CODEMP = afpai07.CODEMP AND afpai09.CODFIRMA = afpai07.CODFIRMA AND afpai09.CHAPA = afpai07.CHAPA " &
                                "LEFT JOIN TrabalhadorAdmissao ON TrabalhadorAdmissao.CODEMP = afpai09.CODEMP AND TrabalhadorAdmissao.CODFIRMA = afpai09.CODFIRMA AND TrabalhadorAdmissao.CHAPA = AFPAI09.CHAPA " &
                                "LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES " &
                                "WHERE afpai07.ANO = @Ano AND afpai07.MES = @Mes AND TrabalhadorAdmissao.HipoteseLegal > 0 and afpai09.ID is not null "

                Dim shipLeg = banco.Query(Of S2200Mapping)(conhipLeg, parametros).ToList

                ' Substitution pairs. The inner select finds workers in the period (ATIVID not 1)
                ' whose CHAPA matches Substituto.Chapa1 for the same year and month, and it
                ' carries Substituto.chapa as chapaSub. The outer LEFT JOIN resolves chapaSub back
                ' to AFPAI09 to fetch the substitute's CPF. A row whose substitute is not found
                ' keeps the worker ID with a NULL CPF.
                Dim conSubs = "SELECT tb.ID as IDTrabalhador, " &
                              "AFPAI09.cpf as cpfTrabSubst " &
                              "FROM( " &
                              "SELECT AFPAI09.ID, " &
                              "AFPAI09.CODEMP, " &
                              "AFPAI09.CODFIRMA, " &
                              "AFPAI09.CHAPA, " &
                              "AFPAI09.nome, " &
                              "AFPAI09.cpf, " &
                              "Substituto.chapa AS chapaSub " &
                              "FROM AFPAI09 " &
                              "LEFT JOIN AFPAI07 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                              "INNER JOIN Substituto ON AFPAI07.CODEMP = Substituto.CODEMP AND AFPAI07.CODFIRMA = Substituto.CODFIRMA AND AFPAI07.chapa = Substituto.Chapa1 AND AFPAI07.ANO = Substituto.ANO AND AFPAI07.MES = Substituto.MES " &
                              "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND ( AFPAI07.ATIVID <> 1) ) AS tb " &
                              "LEFT join afpai09 on tb.codemp = afpai09.CODEMP and tb.codfirma = afpai09.CODFIRMA and tb.chapaSUB = afpai09.chapa and afpai09.ID is not null"

                ' These rows are consulted only inside the legal-hypothesis block of the loop, so
                ' substitutes are attached only to workers that have a row in shipLeg.
                Dim ssubs = banco.Query(Of S2200IdeTrabSubstituido)(conSubs, parametros).ToList()


                ' Apprentice data. Only category 103 workers (ATIVID not 1) whose AFPAI02 row has
                ' contApr greater than 0 are returned. The inscription type follows the length of
                ' nrInscEntEd: 14 characters give 1, 11 give 2, and anything else gives NULL.
                Dim conContapr = "SELECT AFPAI09.ID AS IDTrabalhador, CASE WHEN LEN(AFPAI02.nrInscEntEd) = 14 THEN 1 WHEN LEN(AFPAI02.nrInscEntEd) = 11 THEN 2 ELSE NULL END AS tpInsc_aprend, AFPAI02.nrInscEntEd AS nrInsc_aprend FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES WHERE( AFPAI07.ATIVID <> 1 AND AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.CategoriaEsocial = 103) AND (afpai02.contApr > 0) and afpai09.ID is not null "

                Dim sconapr = banco.Query(Of S2200Mapping)(conContapr, parametros).ToList

                ' Statutory data. It is restricted to functions with Regime 2 and is read only in
                ' the loop's non-contract branch. ExercicioAtividade maps 1→1, 2→2, 3→7 and 5→2;
                ' anything else, including NULL when no LOTACAOAGP row matched, gives 99.
                ' indTetoRGPS is 'N' in every row, and indAbonoPerm is 'S' when INSS is 4.
                ' Ordering by ID and then DTLOTACAO makes FirstOrDefault in the loop take each
                ' worker's earliest lotação date.
                Dim conProv = "SELECT AFPAI09.ID AS IDTrabalhador, " &
                                    "AFPAI07.CHAPA AS Matricula, " &
                                    "CASE WHEN LOTACAOAGP.ExercicioAtividade = 1 THEN 1 " &
                                    "WHEN LOTACAOAGP.ExercicioAtividade = 2 THEN 2 " &
                                    "WHEN LOTACAOAGP.ExercicioAtividade = 3 THEN 7 " &
                                    "WHEN LOTACAOAGP.ExercicioAtividade = 5 THEN 2 ELSE 99 END AS tpProv, " &
                                    "LOTACAOAGP.DTEXERCICIO AS dtExercicio, " &
                                    "TrabalhadorAdmissao.TpPlanRP AS tpPlanRP, " &
                                    "'N' AS indTetoRGPS, " &
                                    "CASE WHEN AFPAI07.INSS = 4 THEN 'S' ELSE 'N' END AS indAbonoPerm, " &
                                    "AFPAI07.dtIniAbono AS dtIniAbono " &
                                    "FROM AFPAI07 " &
                                    "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                    "LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO " &
                                    "LEFT JOIN LOTACAOAGP ON AFPAI07.CODEMP = LOTACAOAGP.CODEMP AND AFPAI07.CODFIRMA = LOTACAOAGP.CODFIRMA AND AFPAI07.CHAPA = LOTACAOAGP.CHAPA AND AFPAI07.CGFUNCAO = LOTACAOAGP.FUNCAO AND LOTACAOAGP.TPREGISTRO = 1 " &
                                    "LEFT JOIN TrabalhadorAdmissao ON TrabalhadorAdmissao.CODEMP = AFPAI07.CODEMP AND TrabalhadorAdmissao.CODFIRMA = AFPAI07.CODFIRMA AND TrabalhadorAdmissao.CHAPA = AFPAI07.CHAPA " &
                                    "LEFT JOIN AFPAI01 ON AFPAI01.CODEMP = AFPAI07.CODEMP AND AFPAI01.ANO = AFPAI07.ANO AND AFPAI01.MES = AFPAI07.MES " &
                                    "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI06.Regime = 2 AND AFPAI07.ATIVID <> 1 and afpai09.ID is not null ORDER BY AFPAI09.ID, LOTACAOAGP.DTLOTACAO "
                Dim sconProv = banco.Query(Of S2200Mapping)(conProv, parametros).ToList

                ' Cargo from the current lotação: LOTACAOAGP rows with TPREGISTRO 1 and
                ' FuncaoAtual 1, with dtIngrCargo taken from DTEXERCICIO. The WHERE test on
                ' LOTACAOAGP drops workers with no lotação row. This list is the second choice for
                ' cargo, used only when sconCargo2 has nothing for the worker.
                Dim concargo = "SELECT AFPAI09.ID AS IDTrabalhador, " &
                               "AFPAI07.CHAPA AS Matricula, " &
                               "AFPAI09.NOME AS Nome, " &
                               "AFPAI06.DESCRICAO AS nmCargo, " &
                               "AFPAI06.CBO AS CBOCargo, " &
                               "LOTACAOAGP.DTEXERCICIO AS dtIngrCargo " &
                               "FROM AFPAI07 LEFT JOIN AFPAI09 " &
                               "ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                               "LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO " &
                               "LEFT JOIN LOTACAOAGP ON AFPAI07.CODEMP = LOTACAOAGP.CODEMP AND AFPAI07.CODFIRMA = LOTACAOAGP.CODFIRMA AND AFPAI07.CHAPA = LOTACAOAGP.CHAPA AND LOTACAOAGP.TPREGISTRO = 1 " &
                               "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.ATIVID <> 1 and LOTACAOAGP.FuncaoAtual = 1 and afpai09.ID is not null ORDER BY AFPAI07.CHAPA"

                Dim sconcargo = banco.Query(Of S2200InfoContatoAux)(concargo, parametros).ToList

                ' Function names through LOTACAOAGP. AFPAI06 joins on period only, and the
                ' function code is matched through LOTACAOAGP.FUNCAO, restricted to
                ' ExercicioAtividade 2 or 5. DISTINCT removes repeats across several lotação rows.
                ' This list is the second choice for nmFuncao, after scongFuncao2.
                Dim concfuncao = "SELECT DISTINCT " &
                                 "AFPAI09.ID AS IDTrabalhador, " &
                                 "AFPAI07.CHAPA, " &
                                 "AFPAI06.DESCRICAO AS nmFuncao, " &
                                 "AFPAI06.CBO AS CBOFuncao " &
                                 "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                 "LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES " &
                                 "LEFT JOIN LOTACAOAGP ON AFPAI06.CODEMP = LOTACAOAGP.CODEMP AND AFPAI06.CODFIRMA = LOTACAOAGP.CODFIRMA AND AFPAI07.CHAPA = LOTACAOAGP.CHAPA AND AFPAI06.CODFUN = LOTACAOAGP.FUNCAO  " &
                                 "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.ATIVID <> 1 AND LOTACAOAGP.ExercicioAtividade in (2,5) and afpai09.ID is not null ORDER BY AFPAI07.CHAPA"

                Dim sconFuncao = banco.Query(Of S2200InfoContatoAux)(concfuncao, parametros).ToList

                ' First choice for cargo: functions whose own ExercicioAtividade is not 2 or 5 and
                ' whose TipoCadastro is 2, with dtIngrCargo taken from AFPAI07.DataLotacao. In
                ' SQL, NOT IN evaluated on a NULL ExercicioAtividade is unknown, so such functions
                ' are excluded. There is no non-null ID filter here.
                Dim concArgo2 = "SELECT AFPAI09.ID AS IDTrabalhador, " &
                                "AFPAI07.CHAPA AS Matricula, " &
                                "AFPAI09.NOME AS Nome, " &
                                "AFPAI06.DESCRICAO AS nmCargo, " &
                                "AFPAI06.CBO AS CBOCargo, " &
                                "AFPAI07.DataLotacao AS dtIngrCargo " &
                                "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                "LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO " &
                                "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.ATIVID <> 1 AND afpai06.ExercicioAtividade not in(2,5) AND AFPAI06.TipoCadastro = 2 ORDER BY AFPAI07.CHAPA"

                Dim sconCargo2 = banco.Query(Of S2200InfoContatoAux)(concArgo2, parametros).ToList

                ' First choice for nmFuncao and CBOFuncao: functions with ExercicioAtividade 2 or
                ' 5, or TipoCadastro 1, for workers whose ATIVID is not 1.
                Dim concFuncao2 = "SELECT DISTINCT " &
                                   "AFPAI09.ID AS IDTrabalhador, " &
                                   "AFPAI07.CHAPA, " &
                                  "AFPAI06.DESCRICAO AS nmFuncao, " &
                                  "AFPAI06.CBO AS CBOFuncao " &
                                  "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                  "LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO " &
                                   "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.ATIVID <> 1 AND(afpai06.ExercicioAtividade in (2,5) or AFPAI06.TipoCadastro = 1) ORDER BY AFPAI07.CHAPA"

                Dim scongFuncao2 = banco.Query(Of S2200InfoContatoAux)(concFuncao2, parametros).ToList

                ' Third choice for nmFuncao: statutory functions (Regime 2) with
                ' ExercicioAtividade 5. The inner joins drop workers without a matching function
                ' row.
                Dim conFuncao3 = "SELECT DISTINCT " &
                                 "AFPAI09.ID AS IDTrabalhador, " &
                                 "AFPAI07.CHAPA AS Matricula, " &
                                 "AFPAI09.NOME AS Nome, " &
                                 "AFPAI06.DESCRICAO AS nmFuncao, " &
                                 "AFPAI06.CBO AS CBOFuncao, " &
                                 "AFPAI07.DtaAdmissao AS dtIngrCargo " &
                                 "FROM AFPAI07 INNER JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                 "INNER JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO " &
                                 "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND (AFPAI06.Regime = 2 and (AFPAI06.ExercicioAtividade IN (5))) ORDER BY AFPAI07.CHAPA"

                Dim scongFuncao3 = banco.Query(Of S2200InfoContatoAux)(conFuncao3, parametros).ToList


                ' Statutory functions with any ExercicioAtividade other than 5; a NULL value is
                ' excluded by NOT IN. The loop consults this list last in the cargo chain.
                Dim conFuncao4 = "SELECT DISTINCT " &
                                  "AFPAI09.ID AS IDTrabalhador, " &
                                  "AFPAI07.CHAPA AS Matricula, " &
                                  "AFPAI09.NOME AS Nome, " &
                                  "AFPAI06.DESCRICAO AS nmFuncao, " &
                                  "AFPAI06.CBO AS CBOFuncao, " &
                                  "AFPAI07.DtaAdmissao AS dtIngrCargo " &
                                  "FROM AFPAI07 INNER JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                  "INNER JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO " &
                                  "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND (AFPAI06.Regime = 2 and (AFPAI06.ExercicioAtividade not IN (5))) ORDER BY AFPAI07.CHAPA"

                Dim scongFuncao4 = banco.Query(Of S2200InfoContatoAux)(conFuncao4, parametros).ToList

                ' Category per AFPAI07 row, read with SingleOrDefault, so it expects at most one
                ' row per worker in the period.
                Dim concCAteg = "SELECT AFPAI09.ID AS IDTrabalhador, " &
                                "AFPAI07.CHAPA, " &
                                "AFPAI07.CategoriaEsocial as codCateg " &
                                "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"

                Dim sconCateg = banco.Query(Of S2200Mapping)(concCAteg, parametros).ToList

                ' Fixed salary. SalarioFComissao is used when present; otherwise SALARIO is used.
                ' Either one is cast to DECIMAL(14,2). TIPSAL maps 1→5, 2→4, 3→2, 4→2 and 5→1, and
                ' any other value passes through unchanged; for example, TIPSAL 3 gives undSalFixo
                ' 2. dscSalVar is the task description.
                Dim concRemu = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.CHAPA, CASE WHEN(afpai07.SalarioFComissao is null or afpai07.SalarioFComissao = '') THEN CAST(afpai07.SALARIO as DECIMAL(14,2)) ELSE CAST (afpai07.SalarioFComissao " &
                               "AS DECIMAL ( 14, 2)) END AS vrSalFx, CASE WHEN afpai07.TIPSAL = 1 THEN 5 WHEN afpai07.TIPSAL = 2 THEN 4 WHEN afpai07.TIPSAL = 3 THEN 2 WHEN afpai07.TIPSAL = 4 THEN 2 WHEN afpai07.TIPSAL = 5 THEN 1 ELSE afpai07.TIPSAL " &
                               "END AS undSalFixo, afpai07.DescricaoTarefa AS dscSalVar FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                               "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"

                Dim sconRemu = banco.Query(Of S2200Mapping)(concRemu, parametros).ToList

                ' Contract terms from TrabalhadorAdmissao. ClausulaAssecuratoria 0 gives 'N', 1
                ' gives 'S', and anything else gives NULL. objDet reuses DescricaoFato. The
                ' AFPAI06 join adds no columns, but it can multiply rows if several function rows
                ' match.
                Dim concSind = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.CHAPA, " &
                                "TrabalhadorAdmissao.TipoContrato AS tpContr, " &
                                "TrabalhadorAdmissao.DataPrazoDeterminado AS dtTerm, " &
                                "CASE WHEN TrabalhadorAdmissao.ClausulaAssecuratoria = 0 THEN 'N' WHEN TrabalhadorAdmissao.ClausulaAssecuratoria = 1 THEN 'S' ELSE NULL END AS clauAssec, " &
                                "TrabalhadorAdmissao.DescricaoFato AS objDet FROM AFPAI07 LEFT JOIN AFPAI09 " &
                                "ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                "LEFT JOIN TrabalhadorAdmissao ON TrabalhadorAdmissao.CODEMP = AFPAI07.CODEMP AND TrabalhadorAdmissao.CODFIRMA = AFPAI07.CODFIRMA " &
                                "AND TrabalhadorAdmissao.CHAPA = AFPAI09.CHAPA" &
                                " LEFT JOIN AFPAI06 on AFPAI07.CODEMP = AFPAI06.CODEMP and AFPAI07.CODFIRMA = AFPAI06.CODFIRMA and AFPAI07.ANO = AFPAI06.ANO and AFPAI07.MES = AFPAI06.MES and AFPAI07.CGFUNCAO = AFPAI06.CODFUN" &
                                " WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null ORDER BY AFPAI09.id"

                Dim sconsind = banco.Query(Of S2200Mapping)(concSind, parametros).ToList

                ' Address of the company and firm for the period. This is the only query filtered
                ' by @Empresa and @Firma, and it carries no worker key. The loop reads only its
                ' first row, to fill descComp.
                Dim conEnderTrab = "SELECT afpai02.TpLogradouro as tpLograd_LocalTempDom, " &
                                "afpai02.ENDER as dscLograd_LocalTempDom, " &
                                "afpai02.Numero as nrLograd_LocalTempDom, " &
                                "afpai02.Complemento as complemento, " &
                                "afpai02.bairro as bairro_LocalTempDom, " &
                                "afpai02.CEP AS cep_LocalTempDom, " &
                                "afpai02.CodigoCidadeIBGE as codMunic_LocalTempDom, " &
                                "afpai02.uf as uf_LocalTempDom " &
                                "FROM afpai02 WHERE codemp = @Empresa AND codfirma = @Firma AND ano = @Ano AND mes = @Mes"

                Dim sconenderT = banco.Query(Of S2200Mapping)(conEnderTrab, parametros).ToList

                ' Distinct ID and category pairs, used in the loop only as an existence test
                ' before setting the general work location.
                Dim concCat = "SELECT DISTINCT afpai09.id AS IDTrabalhador, " &
                              "afpai07.CategoriaEsocial AS codCateg FROM AFPAI07 " &
                              "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                              "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"

                Dim scongCat = banco.Query(Of S2200Mapping)(concCat, parametros).ToList

                ' Work-location address per worker, taken from the AFPAI02 row of the worker's
                ' company, firm and period. No TrabalhadorAdmissao column is selected, so DISTINCT
                ' collapses any repeats that join produces; distinct categories for the same
                ' worker still give separate rows.
                Dim conLocalTrabGeral = "SELECT DISTINCT afpai09.id AS IDTrabalhador, " &
                                        "afpai02.TpLogradouro AS tpLograd_LocalTempDom, " &
                                        "afpai02.ENDER AS dscLograd_LocalTempDom, " &
                                        "afpai02.Numero AS nrLograd_LocalTempDom, " &
                                        "afpai02.Complemento AS complemento_LocalTempDom, " &
                                        "afpai02.bairro AS bairro_LocalTempDom, " &
                                        "afpai02.CEP AS cep_LocalTempDom, " &
                                        "afpai02.CodigoCidadeIBGE AS codMunic_LocalTempDom, " &
                                        "afpai02.uf AS uf_LocalTempDom, " &
                                        "afpai07.CategoriaEsocial AS codCateg FROM AFPAI07 " &
                                        "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                        "LEFT JOIN AFPAI02 ON AFPAI02.CODEMP = AFPAI07.CODEMP AND AFPAI02.CODFIRMA = AFPAI07.CODFIRMA  AND AFPAI02.ANO = AFPAI07.ANO AND AFPAI02.MES = AFPAI07.MES " &
                                       "LEFT JOIN TrabalhadorAdmissao ON TrabalhadorAdmissao.CODEMP = AFPAI09.CODEMP AND TrabalhadorAdmissao.CODFIRMA = AFPAI09.CODFIRMA AND TrabalhadorAdmissao.CHAPA = AFPAI09.CHAPA " &
                                       "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"

                Dim sconLocalTrabGeral = banco.Query(Of S2200Mapping)(conLocalTrabGeral, parametros).ToList

                ' Working-hours data per AFPAI07 row, from the period's TrabalhadorJornada link to
                ' JORNADA. horNoturno is 'N' when JORNADA.horNoturno is 0 or NULL, including when
                ' no journey is linked, and 'S' otherwise.
                Dim conhorario = "SELECT AFPAI09.ID AS IDTrabalhador, " &
                                 "AFPAI07.CHAPA, " &
                                 "AFPAI09.NOME AS nmTrab, " &
                                 "Afpai07.hsemrais as qtdHrsSem, " &
                                 "JORNADA.TIPOJORNADA AS tpJornada, " &
                                 "TrabalhadorAdmissao.TempoParcial AS tmpParc, " &
                                 "CASE WHEN(JORNADA.horNoturno = 0) OR (JORNADA.horNoturno is NULL) THEN 'N' ELSE 'S' END as horNoturno, " &
                                 "JORNADA.TIPOJORNADADESCRICAO as dscJorn " &
                                 "FROM AFPAI07 LEFT JOIN AFPAI09 " &
                                 "ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                 "LEFT JOIN TrabalhadorJornada ON AFPAI07.CODEMP = TrabalhadorJornada.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorJornada.CODFIRMA AND AFPAI07.ANO = TrabalhadorJornada.ANO " &
                                 "AND AFPAI07.MES = TrabalhadorJornada.MES AND AFPAI07.CHAPA = TrabalhadorJornada.CHAPA " &
                                 "LEFT JOIN JORNADA ON TrabalhadorJornada.IDJORNADA = JORNADA.ID " &
                                 "LEFT JOIN TrabalhadorAdmissao ON TrabalhadorAdmissao.CODEMP = AFPAI07.CODEMP AND TrabalhadorAdmissao.CODFIRMA = AFPAI07.CODFIRMA " &
                                 "AND TrabalhadorAdmissao.CHAPA = AFPAI07.CHAPA " &
                                 "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"

                Dim sconhorario = banco.Query(Of S2200Mapping)(conhorario, parametros).ToList

                ' Open leaves. Rows need TIPO 2, no EXCLUSAO, CODMOTeSOCIAL other than 15, a start
                ' on or before the fixed cutoff written in the query, ATIVID 2, a category in this
                ' query's own set (which differs from the driving query's), and NaoGerarEsocial 0
                ' or NULL on both tables. A one-character motive code is left-padded, so '1'
                ' becomes '01'.
                Dim conAfast = "SELECT DISTINCT " &
                                        "AFPAI09.ID AS IDTrabalhador, " &
                                        "AFPAI99.INICIO AS dtIniAfast_afastamento, " &
                                        "CASE WHEN len( AFPAI99.CODMOTeSOCIAL) = 1 THEN '0' + AFPAI99.CODMOTeSOCIAL ELSE AFPAI99.CODMOTeSOCIAL " &
                                        "END AS codMotAfast_afastamento " &
                                        "FROM AFPAI07 " &
                                        "INNER JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                        "INNER JOIN AFPAI99 ON AFPAI99.CODEMP = AFPAI07.CODEMP AND AFPAI99.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI99.CHAPA = AFPAI07.CHAPA " &
                                        "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes " &
                                        "AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI99.EXCLUSAO IS NULL AND AFPAI99.TIPO = 2 AND AFPAI99.CODMOTeSOCIAL <> 15 AND ( AFPAI99.INICIO <= '2022-11-22' AND AFPAI07.ATIVID = 2 AND ( afpai07.CategoriaEsocial IN ( 101, 102, 103, 104, 105, 106, 301, 302, 303, 306, 307, 308, 309 ) ) )" &
                                        " AND (AFPAI99.NaoGerarEsocial = 0 or AFPAI99.NaoGerarEsocial is null) ORDER BY AFPAI09.ID"


                ' Read only when TipoAmbiente is 1, taking the first row per worker.
                Dim sconAfast = banco.Query(Of S2200Mapping)(conAfast, parametros).ToList

                ' From here on everything runs in memory. Each field lookup rescans the whole
                ' auxiliary list with Where, so cost grows with workers times rows.
                For Each item In s

                    ' A fresh object per iteration, so nothing carries over between workers,
                    ' including duplicate rows for the same ID.
                    Dim s2200 = New S2200Mapping

                    s2200.IDTrabalhador = item.IDTrabalhador
                    s2200.Cpf = item.Cpf
                    s2200.nmTrab = item.nmTrab
                    s2200.sexo = item.sexo
                    s2200.racaCor = item.racaCor
                    s2200.estCiv = item.estCiv
                    s2200.nmSoc = item.nmSoc

                    ' Lookup pattern used throughout: Where filters by IDTrabalhador.
                    ' DefaultIfEmpty supplies a blank S2200Mapping when nothing matches, so the
                    ' property read gets that blank object's value instead of throwing on Nothing.
                    ' SingleOrDefault throws if two rows match the same ID, and the Catch then
                    ' turns the whole run into an empty list. The FirstOrDefault lookups further
                    ' down tolerate duplicates.
                    s2200.grauInstr = sGrauInstr.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.grauInstr
                    s2200.dtNascto_Trab = sconNasc.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.dtNascto_Trab
                    s2200.paisNascto_Trab = sconNasc.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.paisNascto_Trab
                    s2200.paisNac_Trab = sconNasc.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.paisNac_Trab

                    s2200.tpLograd_brasil = sconEndere.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.tpLograd_brasil
                    s2200.dscLograd_brasil = sconEndere.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.dscLograd_brasil
                    s2200.nrLograd_brasil = sconEndere.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.nrLograd_brasil
                    s2200.complemento_brasil = sconEndere.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.complemento_brasil
                    s2200.bairro_brasil = sconEndere.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.bairro_brasil
                    s2200.cep_brasil = sconEndere.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.cep_brasil
                    s2200.codMunic_brasil = sconEndere.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.codMunic_brasil
                    s2200.uf_brasil = sconEndere.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.uf_brasil

                    s2200.defFisica = sconDef.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.defFisica
                    s2200.defVisual = sconDef.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.defVisual
                    s2200.defAuditiva = sconDef.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.defAuditiva
                    s2200.defMental = sconDef.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.defMental
                    s2200.defIntelectual = sconDef.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.defIntelectual
                    s2200.reabReadap = sconDef.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.reabReadap
                    s2200.infoCota = sconDef.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.infoCota
                    s2200.observacao = sconDef.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.observacao

                    'Lista de Dependente
                    Dim listadep As New List(Of S2200Dependente)

                    ' The Where already restricts the list to this worker, so the If inside always
                    ' holds. Each dependent is copied field by field into a new S2200Dependente
                    ' rather than reused.
                    For Each itemDep In sconDependentes.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).ToList
                        Dim itemIncluido As New S2200Dependente
                        If itemDep.IDTrabalhador = item.IDTrabalhador Then

                            itemIncluido.IDDependente = itemDep.IDDependente
                            itemIncluido.IDTrabalhador = itemDep.IDTrabalhador
                            itemIncluido.tpDep = itemDep.tpDep
                            itemIncluido.nmDep = itemDep.nmDep
                            itemIncluido.dtNascto = itemDep.dtNascto
                            itemIncluido.sexoDep = itemDep.sexoDep
                            itemIncluido.cpfDep = itemDep.cpfDep
                            itemIncluido.depIRRF = itemDep.depIRRF
                            itemIncluido.depSF = itemDep.depSF
                            itemIncluido.incTrab = itemDep.incTrab

                            listadep.Add(itemIncluido)
                        End If

                    Next
                    ' An empty list, never Nothing, when the worker has no dependents.
                    s2200.listaDependente = listadep

                    s2200.fonePrinc = sconCont.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.fonePrinc
                    s2200.emailPrinc = sconCont.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.emailPrinc

                    s2200.matricula = snu.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.matricula
                    s2200.tpRegTrab = snu.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.tpRegTrab
                    s2200.tpRegPrev = snu.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.tpRegPrev

                    ' tpRegTrab 1 takes admission data from scontr. Any other value, including a
                    ' worker with no snu row, takes the statutory branch, which reads sconProv.
                    If s2200.tpRegTrab = 1 Then
                        s2200.dtAdm = scontr.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).FirstOrDefault.dtAdm
                        s2200.tpAdmissao = scontr.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).FirstOrDefault.tpAdmissao
                        s2200.indAdmissao = scontr.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).FirstOrDefault.indAdmissao
                        s2200.nrProcTrab = scontr.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).FirstOrDefault.nrProcTrab
                        s2200.tpRegJor = scontr.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).FirstOrDefault.tpRegJor
                        s2200.natAtividade = scontr.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).FirstOrDefault.natAtividade
                        s2200.dtBase = scontr.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).FirstOrDefault.dtBase
                        s2200.cnpjSindCategProf = scontr.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).FirstOrDefault.cnpjSindCategProf

                        ' Counts first so that dtOpcFGTS is assigned only when a pre-cutoff
                        ' admission row exists; otherwise it keeps the object's initial value.
                        Dim dtOpcFGTS = sdt.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count

                        If dtOpcFGTS > 0 Then
                            s2200.dtOpcFGTS = sdt.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.dtOpcFGTS
                        End If

                        ' Legal-hypothesis fields and the substitutes list are filled only when
                        ' shipLeg has a row for this worker. Otherwise listaIdeTrabSubstituido is
                        ' never assigned here.
                        Dim hipleg = shipLeg.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count

                        If hipleg > 0 Then
                            s2200.hipLeg = shipLeg.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.hipLeg
                            s2200.justContr = shipLeg.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.justContr
                            s2200.tpInsc_ideEstabVinc = shipLeg.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.tpInsc_ideEstabVinc
                            s2200.nrInsc_ideEstabVinc = shipLeg.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.nrInsc_ideEstabVinc

                            Dim listaSubst As New List(Of S2200IdeTrabSubstituido)

                            ' Scans every substitution row and keeps those whose worker ID
                            ' matches. A worker with several substitution rows gets one entry per
                            ' row, each carrying only the ID and the substitute's CPF.
                            For Each itemSubst In ssubs
                                Dim idesubst = New S2200IdeTrabSubstituido
                                If itemSubst.IDTrabalhador = item.IDTrabalhador Then
                                    idesubst.IDTrabalhador = itemSubst.IDTrabalhador
                                    idesubst.cpfTrabSubst = itemSubst.cpfTrabSubst
                                    listaSubst.Add(idesubst)
                                End If
                            Next
                            s2200.listaIdeTrabSubstituido = listaSubst
                        End If

                        ' Apprentice inscription is filled only for workers present in sconapr,
                        ' that is, category 103 with contApr above zero.
                        Dim capr = sconapr.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count
                        If capr > 0 Then
                            s2200.tpInsc_aprend = sconapr.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.tpInsc_aprend
                            s2200.nrInsc_aprend = sconapr.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.nrInsc_aprend
                        End If

                    Else
                        ''LOTACAO

                        s2200.tpProv = sconProv.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).FirstOrDefault.tpProv
                        ' In this non-contract branch, tpProv above and these fields come from the
                        ' worker's first sconProv row, the earliest lotação by DTLOTACAO. A worker
                        ' outside Regime 2 has no row and receives the blank object's values.
                        s2200.dtExercicio = sconProv.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).FirstOrDefault.dtExercicio
                        s2200.tpPlanRP = sconProv.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).FirstOrDefault.tpPlanRP
                        s2200.indTetoRGPS = sconProv.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).FirstOrDefault.indTetoRGPS

                        s2200.indAbonoPerm = sconProv.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).FirstOrDefault.indAbonoPerm

                        s2200.dtIniAbono = sconProv.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).FirstOrDefault.dtIniAbono
                    End If

                    ' cadIni is 'N' when the reference date is on or after
                    ' [Shared].DataObrigatoriedadeFase2, and 'S' otherwise. The reference date is
                    ' dtAdm for tpRegTrab 1 and dtExercicio otherwise. For example, with a phase-2
                    ' date earlier than the admission date, the result is 'N'.
                    If [Shared].TipoAmbiente = 2 Then

                        If s2200.tpRegTrab = 1 Then

                            If s2200.dtAdm >= [Shared].DataObrigatoriedadeFase2 Then
                                s2200.cadIni = "N"
                            Else
                                s2200.cadIni = "S"
                            End If

                        Else

                            If s2200.dtExercicio >= [Shared].DataObrigatoriedadeFase2 Then
                                s2200.cadIni = "N"
                            Else
                                s2200.cadIni = "S"
                            End If

                        End If

                    End If

                    ' Same rule as the TipoAmbiente 2 block. For any TipoAmbiente other than 1 or
                    ' 2, cadIni is not set in the loop.
                    If [Shared].TipoAmbiente = 1 Then

                        If s2200.tpRegTrab = 1 Then

                            If s2200.dtAdm >= [Shared].DataObrigatoriedadeFase2 Then
                                s2200.cadIni = "N"
                            Else
                                s2200.cadIni = "S"
                            End If

                        Else

                            If s2200.dtExercicio >= [Shared].DataObrigatoriedadeFase2 Then
                                s2200.cadIni = "N"
                            Else
                                s2200.cadIni = "S"
                            End If

                        End If

                    End If

                    ' Cargo chain: sconCargo2 first, then sconcargo (current lotação), then
                    ' scongFuncao4. Each step uses FirstOrDefault, so the first matching row in
                    ' CHAPA order wins. A later list is consulted only when the earlier one has no
                    ' row for the worker.
                    Dim cont As Integer = sconCargo2.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count

                    If cont > 0 Then
                        s2200.nmCargo = sconCargo2.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).FirstOrDefault.nmCargo
                        s2200.CBOCargo = sconCargo2.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).FirstOrDefault.CBOCargo
                        s2200.dtIngrCargo = sconCargo2.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).FirstOrDefault.dtIngrCargo
                    Else
                        ' Both checks use And, so both sides are evaluated. The fallback runs only
                        ' when neither nmCargo nor CBOCargo holds text yet.
                        If String.IsNullOrEmpty(s2200.nmCargo) And String.IsNullOrEmpty(s2200.CBOCargo) Then

                            Dim contCargo = sconcargo.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count

                            If contCargo > 0 Then
                                s2200.nmCargo = sconcargo.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).FirstOrDefault.nmCargo
                                s2200.CBOCargo = sconcargo.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).FirstOrDefault.CBOCargo
                                s2200.dtIngrCargo = sconcargo.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).FirstOrDefault.dtIngrCargo
                            Else
                                'funcao 4
                                Dim cont4 = scongFuncao4.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count

                                If cont4 > 0 Then
                                    s2200.nmCargo = scongFuncao4.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).FirstOrDefault.nmCargo
                                    s2200.CBOCargo = scongFuncao4.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).FirstOrDefault.CBOCargo
                                    s2200.dtIngrCargo = scongFuncao4.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).FirstOrDefault.dtIngrCargo
                                End If

                            End If
                        End If
                    End If

                    ' Function chain: scongFuncao2 first, then sconFuncao (via lotação), then
                    ' scongFuncao3. Each step uses the first matching row and runs only when the
                    ' previous list had none.
                    Dim contFuncao = scongFuncao2.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count

                    If contFuncao > 0 Then
                        s2200.nmFuncao = scongFuncao2.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).FirstOrDefault.nmFuncao
                        s2200.CBOFuncao = scongFuncao2.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).FirstOrDefault.CBOFuncao
                    Else
                        If String.IsNullOrEmpty(s2200.nmFuncao) And String.IsNullOrEmpty(s2200.CBOFuncao) Then
                            Dim conFuncao = sconFuncao.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count
                            If conFuncao > 0 Then
                                s2200.nmFuncao = sconFuncao.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).FirstOrDefault.nmFuncao
                                s2200.CBOFuncao = sconFuncao.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).FirstOrDefault.CBOFuncao

                            Else
                                Dim cont3 = scongFuncao3.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count

                                If cont3 > 0 Then
                                    s2200.nmFuncao = scongFuncao3.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).FirstOrDefault.nmFuncao
                                    s2200.CBOFuncao = scongFuncao3.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).FirstOrDefault.CBOFuncao
                                End If
                            End If
                        End If

                    End If

                    ' acumCargo is 'S' when both a cargo name and a function name were found, or
                    ' when the worker has more than one row in the driving list. For example, two
                    ' qualifying AFPAI07 rows for the same ID give acumc 2 and 'S' even if no
                    ' function was found.
                    Dim acumc = s.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count
                    If (Not String.IsNullOrEmpty(s2200.nmCargo) And Not String.IsNullOrEmpty(s2200.nmFuncao)) Or acumc > 1 Then
                        s2200.acumCargo = "S"
                    Else
                        s2200.acumCargo = "N"
                    End If

                    ' codCateg comes from the unfiltered category query, so it can also be set for
                    ' rows whose category lies outside the driving query's set only if they share
                    ' the worker ID.
                    s2200.codCateg = sconCateg.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.codCateg

                    ' Salary fields are assigned only when a row exists, so a missing row leaves
                    ' the object's initial values.
                    Dim contRemu = sconRemu.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count

                    If contRemu > 0 Then
                        s2200.vrSalFx = sconRemu.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.vrSalFx
                        s2200.undSalFixo = sconRemu.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.undSalFixo
                        s2200.dscSalVar = sconRemu.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.dscSalVar
                    End If

                    ' Contract-term fields from TrabalhadorAdmissao, assigned only when the worker
                    ' has a row.
                    Dim contSind = sconsind.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count

                    If contSind > 0 Then
                        s2200.tpContr = sconsind.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.tpContr
                        s2200.dtTerm = sconsind.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.dtTerm
                        s2200.clauAssec = sconsind.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.clauAssec
                        s2200.objDet = sconsind.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.objDet
                    End If

                    ' The general work location is set for any worker present in scongCat. The
                    ' inscription type is fixed at 1 and the number is the employer CNPJ from
                    ' [Shared]; the same company address feeds descComp for every worker.
                    Dim contTrabGeral = scongCat.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count

                    If contTrabGeral > 0 Then
                        s2200.tpInsc_localTrabGeral = 1
                        s2200.nrInsc_localTrabGeral = [Shared].CNPJEmpregador
                        ' Only the first row of the company/firm address query is read. If that
                        ' query returned no rows, descComp is left empty.
                        s2200.descComp = sconenderT.DefaultIfEmpty(New S2200Mapping).First.dscLograd_LocalTempDom
                    End If


                    ' Copies the work-location address. With SingleOrDefault, a worker with two
                    ' distinct categories in the period has two rows here, and that throws.
                    Dim contLocTemp = sconLocalTrabGeral.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count

                    If contLocTemp > 0 Then
                        s2200.tpLograd_LocalTempDom = sconLocalTrabGeral.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.tpLograd_LocalTempDom
                        s2200.dscLograd_LocalTempDom = sconLocalTrabGeral.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.dscLograd_LocalTempDom
                        s2200.nrLograd_LocalTempDom = sconLocalTrabGeral.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.nrLograd_LocalTempDom
                        s2200.complemento_LocalTempDom = sconLocalTrabGeral.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.complemento_LocalTempDom
                        s2200.bairro_LocalTempDom = sconLocalTrabGeral.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.bairro_LocalTempDom
                        s2200.cep_LocalTempDom = sconLocalTrabGeral.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.cep_LocalTempDom
                        s2200.codMunic_LocalTempDom = sconLocalTrabGeral.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.codMunic_LocalTempDom
                        s2200.uf_LocalTempDom = sconLocalTrabGeral.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.uf_LocalTempDom
                    End If

                    ' Working-hours fields, assigned only when the worker has a row.
                    Dim contHor = sconhorario.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count
                    If contHor > 0 Then
                        s2200.qtdHrsSem = sconhorario.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.qtdHrsSem
                        s2200.tpJornada = sconhorario.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.tpJornada
                        s2200.tmpParc = sconhorario.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.tmpParc
                        s2200.horNoturno = sconhorario.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.horNoturno
                        s2200.dscJorn = sconhorario.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).SingleOrDefault.dscJorn
                    End If

                    ' Leave data is attached only when TipoAmbiente is 1 and the worker has a
                    ' qualifying leave. The first row is used, so with several leaves the choice
                    ' follows the query's ordering by ID.
                    If [Shared].TipoAmbiente = 1 And sconAfast.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count > 0 Then
                        Dim dtIniAfa = sconAfast.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).FirstOrDefault.dtIniAfast_afastamento
                        ' Assigns the start date only when it is not Nothing; otherwise the
                        ' object's initial value stays.
                        If Not IsNothing(dtIniAfa) Then
                            s2200.dtIniAfast_afastamento = dtIniAfa
                        End If

                        ' An empty or missing motive code leaves the field as it was rather than
                        ' writing an empty string.
                        Dim codMotAfas = sconAfast.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2200Mapping).FirstOrDefault.codMotAfast_afastamento
                        If Not String.IsNullOrEmpty(codMotAfas) Then
                            s2200.codMotAfast_afastamento = codMotAfas
                        End If

                    End If

                    ' Added even when most auxiliary lookups found nothing, so every driving row
                    ' yields one output entry.
                    lista.Add(s2200)

                Next

                ' Returning inside Using disposes the connection before the list reaches the
                ' caller.
                Return lista

            End Using
        Catch ex As Exception
            ' Any failure in a query, a SingleOrDefault lookup or a type mapping is shown in a
            ' message box with its full text, stack trace included, and nothing is rethrown.
            MsgBox(ex.ToString)
            ' A new empty list, so callers receive a non-null result even after a failure, with no
            ' partial data from workers processed before it.
            Dim list As New List(Of S2200Mapping)
            Return list
        End Try
    End Function
#End Region

End Class
