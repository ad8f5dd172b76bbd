' Reads one month of payroll from SQL Server through Dapper and turns it into a list of
' S2206Mapping records, one per worker chosen by the first query. ListFolha runs every query once
' on a single connection and keeps each result as an in-memory list. It then walks the main list
' and copies fields from the rows of each lookup whose IDTrabalhador matches the current worker.
' The worker's tpRegTrab decides which admission lookups are read, and hipLeg and justProrr decide
' between a temporary and a general work place. The month, company and firm come from the class
' members Ano, Mes, Empresa and Firma at call time.
Imports System.Data.SqlClient
Imports Dapper
Imports BraleLio.S2206WSEsocial

Partial Public Class S2206Business

    ''' <summary>
    ''' Builds one record per row of the first query for the month in Ano and Mes, then fills the
    ''' rest from lookup lists read up front. Any exception discards all work and returns an empty
    ''' list after the message box. That includes a lookup finding two rows for one worker.
    ''' </summary>
    Function ListFolha() As List(Of S2206Mapping)
        Try
            ' The connection lives for the whole method, and the Using block disposes it both on
            ' the normal Return and when an exception jumps to the Catch.
            Using dbConn As SqlConnection = New Connection().banco

                Dim Lista = New List(Of S2206Mapping)
                ' Dapper binds these properties by name to @Ano, @Mes, @Empresa and @Firma. Only
                ' the address query further down uses Empresa and Firma; every other query filters
                ' on Ano and Mes alone.
                Dim parametros = New With {.Ano = Ano, .Mes = Mes, .Empresa = Empresa, .Firma = Firma}
                ' Every row of this query becomes one output record, in AFPAI09.ID order. Rows are
                ' dropped when ATIVID is 1, when the eSocial category is in the excluded list,
                ' when TIPMOVTO is outside 1, 2, 8, 13, 20 and 22, or when NaoGerarEsocial is not
                ' 0. CASE recodes COR and ESTCIVIL, so COR 8 gives racaCor 3 and ESTCIVIL 'D'
                ' gives estCiv 4; any unlisted code becomes NULL. iniPriEmpr is 'S' only when
                ' TIPOADM is 1.
                Dim sLst = dbConn.Query(Of S2206Mapping)("SELECT AFPAI09.ID AS IDTrabalhador, afpai09.CPF AS Cpf, AFPAI09.NOME AS nmTrab, AFPAI09.SEXO AS sexo, CASE WHEN AFPAI09.COR = 2 THEN 1 WHEN AFPAI09.COR = 4 THEN 2 WHEN AFPAI09.COR = 8 THEN 3 WHEN AFPAI09.COR = 6 THEN 4 WHEN AFPAI09.COR = 0 THEN 5 END AS racaCor, CASE WHEN AFPAI09.ESTCIVIL = 'S' THEN 1 WHEN AFPAI09.ESTCIVIL = 'C' THEN 2 WHEN AFPAI09.ESTCIVIL = 'I' THEN 3 WHEN AFPAI09.ESTCIVIL = 'D' THEN 4 WHEN AFPAI09.ESTCIVIL = 'V' THEN 5 END AS estCiv, AFPAI09.INSTRAIS AS grauInstr, CASE WHEN AFPAI07.TIPOADM = 1 THEN 'S' ELSE 'N' END AS iniPriEmpr, AFPAI09.NomeSocial AS nmSoc FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA WHERE (AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes And afpai07.ATIVID <> 1)  And (afpai07.CategoriaEsocial not in (201,202,304,305,308,401,410,721,722,723,731,734,738,761,771,901,902)) and AFPAI07.TIPMOVTO IN(1,2,8,13,20,22)  and AFPAI07.NaoGerarEsocial = 0 ORDER BY AFPAI09.ID", parametros).ToList()

                ' matricula is the CHAPA followed by a hyphen and CodigoEstabelecimento, so chapa
                ' 315 with code 02 gives 315-02. cadIni is 'N' for admissions on or after
                ' DataObrigatoriedadeFase1 and 'S' for earlier ones. Both values are written into
                ' the SQL text rather than passed as parameters, with the date as yyyy-MM-dd text.
                ' No ATIVID or category filter applies here, so rows can exist for workers the
                ' main query skips.
                Dim sLstDependente = dbConn.Query(Of S2206Mapping)("SELECT AFPAI09.ID AS IDTrabalhador, cast(AFPAI07.CHAPA as nvarchar(255)) + '-" & CodigoEstabelecimento & "' AS matricula, AFpai06.Regime  AS tpRegTrab, AFPAI07.TIPOPREV AS tpRegPrev, CASE WHEN AFPAI07.DTAADMISSAO >= '" & DataObrigatoriedadeFase1.ToString("yyyy-MM-dd") & "' THEN 'N' ELSE 'S' END AS cadIni  FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI06 ON AFPAI07.CODEMP = AFPAI06.CODEMP AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA AND AFPAI07.ANO = AFPAI06.ANO AND AFPAI07.MES = AFPAI06.MES AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null", parametros).ToList()
                ' Admission codes of zero or below come back as NULL. The DELETADO IS NULL filter
                ' still keeps workers with no union link, because the LEFT JOIN leaves DELETADO
                ' NULL for them. A worker can appear more than once, for instance with several
                ' union links, and the loop reads this list with FirstOrDefault, so that does not
                ' throw.
                Dim sLstInfoContato = dbConn.Query(Of S2206Mapping)("SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI07.DTAADMISSAO AS dtAdm, CASE WHEN TrabalhadorAdmissao.TpAdmissao <= 0 THEN NULL ELSE TrabalhadorAdmissao.TpAdmissao END AS tpAdmissao, CASE WHEN TrabalhadorAdmissao.IndicativoAdmissao <= 0 THEN NULL ELSE TrabalhadorAdmissao.IndicativoAdmissao END AS indAdmissao, CASE WHEN TrabalhadorAdmissao.TpRegJorn <= 0 THEN NULL ELSE TrabalhadorAdmissao.TpRegJorn END AS tpRegJor, CASE WHEN TrabalhadorAdmissao.NatAtividade <= 0 THEN NULL ELSE TrabalhadorAdmissao.NatAtividade END AS natAtividade, CadSindicato.CNPJ AS CNPJSindCategProf, AFPAI07.DTFGTS AS dtOpcFGTS FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN TrabalhadorAdmissao ON TrabalhadorAdmissao.CODEMP = AFPAI07.CODEMP AND TrabalhadorAdmissao.CODFIRMA = AFPAI07.CODFIRMA AND TrabalhadorAdmissao.CHAPA = AFPAI09.CHAPA LEFT JOIN TrabalhadorSindicato ON TrabalhadorSindicato.CODEMP = AFPAI09.CODEMP AND TrabalhadorSindicato.CODFIRMA = AFPAI09.CODFIRMA AND TrabalhadorSindicato.CHAPA = AFPAI09.CHAPA LEFT JOIN CadSindicato ON CadSindicato.Codigo = TrabalhadorSindicato.IDCADSINDICATO WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND TrabalhadorSindicato.DELETADO IS NULL and afpai09.ID is not null AND TrabalhadorSindicato.DELETADO IS NULL ORDER BY AFPAI09.ID", parametros).ToList()

                ' Only workers whose admission has a HipoteseLegal above zero appear here. That is
                ' what lets the Count guard in the loop tell workers with a legal hypothesis from
                ' workers without one.
                Dim sLstHipLeg = dbConn.Query(Of S2206Mapping)("SELECT afpai09.ID as IDTrabalhador, TrabalhadorAdmissao.HipoteseLegal AS hipLeg, TrabalhadorAdmissao.DescricaoFato AS justProrr FROM afpai09 LEFT JOIN afpai07 ON afpai09.CODEMP = afpai07.CODEMP AND afpai09.CODFIRMA = afpai07.CODFIRMA AND afpai09.CHAPA = afpai07.CHAPA LEFT JOIN TrabalhadorAdmissao ON TrabalhadorAdmissao.CODEMP = afpai09.CODEMP AND TrabalhadorAdmissao.CODFIRMA = afpai09.CODFIRMA AND TrabalhadorAdmissao.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES WHERE afpai07.ANO = @Ano AND afpai07.MES = @Mes AND TrabalhadorAdmissao.HipoteseLegal > 0 and afpai09.ID is not null ", parametros).ToList()

                ' Pairs each worker who appears as Chapa1 in Substituto for the month with the CPF
                ' of the worker whose chapa is in Substituto.chapa. cpfTrabSubst is NULL when that
                ' second chapa has no AFPAI09 row.
                Dim sLstSubs = dbConn.Query(Of S2200IdeTrabSubstituido)("SELECT tb.ID as IDTrabalhador, AFPAI09.cpf as cpfTrabSubst FROM( SELECT AFPAI09.ID, AFPAI09.CODEMP, AFPAI09.CODFIRMA, AFPAI09.CHAPA, AFPAI09.nome, AFPAI09.cpf, Substituto.chapa AS chapaSub FROM AFPAI09 LEFT JOIN AFPAI07 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA INNER JOIN Substituto ON AFPAI07.CODEMP = Substituto.CODEMP AND AFPAI07.CODFIRMA = Substituto.CODFIRMA AND AFPAI07.chapa = Substituto.Chapa1 AND AFPAI07.ANO = Substituto.ANO AND AFPAI07.MES = Substituto.MES WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND ( AFPAI07.ATIVID <> 1) ) AS tb LEFT join afpai09 on tb.codemp = afpai09.CODEMP and tb.codfirma = afpai09.CODFIRMA and tb.chapaSUB = afpai09.chapa and afpai09.ID is not null", parametros).ToList()

                ' Restricted to category 103 with contApr above zero. tpInsc_aprend follows the
                ' length of nrInscEntEd: 14 characters gives 1, 11 gives 2, and any other length
                ' gives NULL.
                Dim sLstAprend = dbConn.Query(Of S2206Mapping)("SELECT AFPAI09.ID AS IDTrabalhador, CASE WHEN LEN(AFPAI02.nrInscEntEd) = 14 THEN 1 WHEN LEN(AFPAI02.nrInscEntEd) = 11 THEN 2 ELSE NULL END AS tpInsc_aprend, AFPAI02.nrInscEntEd AS nrInsc_aprend FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES WHERE( AFPAI07.ATIVID <> 1 AND AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.CategoriaEsocial = 103) AND (afpai02.contApr > 0) and afpai09.ID is not null ", parametros).ToList()

                ' Only Regime 2 rows are read, which matches the Else branch of the loop. tpProv
                ' maps ExercicioAtividade 1, 2, 3 and 5 to 1, 2, 7 and 2. Any other value gives
                ' 99, and so does a row with no matching LOTACAOAGP. indTetoRGPS maps the texts
                ' 'Sim' and 'Não' to S and N. Because of the ORDER BY on DTLOTACAO, the loop's
                ' FirstOrDefault takes each worker's earliest lotação.
                Dim sLstLotacao = dbConn.Query(Of S2206Mapping)("SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.CHAPA AS Matricula, CASE WHEN LOTACAOAGP.ExercicioAtividade = 1 THEN 1 WHEN LOTACAOAGP.ExercicioAtividade = 2 THEN 2 WHEN LOTACAOAGP.ExercicioAtividade = 3 THEN 7 WHEN LOTACAOAGP.ExercicioAtividade = 5 THEN 2 ELSE 99 END AS tpProv, LOTACAOAGP.DTEXERCICIO AS dtExercicio, TrabalhadorAdmissao.TpPlanRP AS tpPlanRP, CASE WHEN AFPAI01.RPPSAcimaTeto = 'Sim' THEN 'S' WHEN AFPAI01.RPPSAcimaTeto = 'Não' THEN 'N' ELSE NULL END AS indTetoRGPS, CASE WHEN AFPAI07.INSS = 4 THEN 'S' ELSE 'N' END AS indAbonoPerm, CASE WHEN( AFPAI07.INSS = 4 AND AFPAI07.DTAADMISSAO IS NOT NULL) THEN AFPAI07.DTAADMISSAO ELSE NULL END AS dtIniAbono FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO LEFT JOIN LOTACAOAGP ON AFPAI07.CODEMP = LOTACAOAGP.CODEMP AND AFPAI07.CODFIRMA = LOTACAOAGP.CODFIRMA AND AFPAI07.CHAPA = LOTACAOAGP.CHAPA AND AFPAI07.CGFUNCAO = LOTACAOAGP.FUNCAO AND LOTACAOAGP.DTEXERCICIO = AFPAI07.DTAADMISSAO AND LOTACAOAGP.TPREGISTRO = 1 LEFT JOIN TrabalhadorAdmissao ON TrabalhadorAdmissao.CODEMP = AFPAI07.CODEMP AND TrabalhadorAdmissao.CODFIRMA = AFPAI07.CODFIRMA AND TrabalhadorAdmissao.CHAPA = AFPAI07.CHAPA LEFT JOIN AFPAI01 ON AFPAI01.CODEMP = AFPAI07.CODEMP AND AFPAI01.ANO = AFPAI07.ANO AND AFPAI01.MES = AFPAI07.MES WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI06.Regime = 2 AND AFPAI07.ATIVID <> 1 and afpai09.ID is not null ORDER BY AFPAI09.ID, LOTACAOAGP.DTLOTACAO", parametros).ToList()

                ' Cargo rows are those with ExercicioAtividade other than 2 and 5, or with
                ' TipoCadastro 2. When ExercicioAtividade is NULL the NOT IN test is not true, so
                ' only TipoCadastro 2 admits the row.
                Dim sLstInfoContatoFuncao = dbConn.Query(Of S2206InfoContatoAux)("SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.CHAPA AS Matricula, AFPAI09.NOME AS Nome, AFPAI06.DESCRICAO AS nmCargo, AFPAI06.CBO AS CBOCargo, AFPAI07.DataLotacao AS dtIngrCargo FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.ATIVID <> 1 AND (afpai06.ExercicioAtividade not in(2,5) OR AFPAI06.TipoCadastro = 2) ORDER BY AFPAI07.CHAPA", parametros).ToList()
                ' Função rows are those with ExercicioAtividade 2 or 5, or with TipoCadastro 1. A
                ' row with ExercicioAtividade 2 and TipoCadastro 2 lands in both lists, which
                ' later makes acumCargo S when both descriptions are filled.
                Dim sLstInfoContatoFuncional = dbConn.Query(Of S2206InfoContatoAux)("SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI07.CHAPA, AFPAI06.DESCRICAO AS nmFuncao, AFPAI06.CBO AS CBOFuncao FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.ATIVID <> 1 AND (afpai06.ExercicioAtividade in (2,5) or AFPAI06.TipoCadastro = 1) ORDER BY AFPAI07.CHAPA", parametros).ToList()

                Dim sLstCodCateg = dbConn.Query(Of S2206Mapping)("SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.CHAPA, AFPAI07.CategoriaEsocial as codCateg FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null", parametros).ToList()
                ' vrSalFx takes SalarioFComissao when it is filled and SALARIO when it is NULL or
                ' empty, both cast to DECIMAL(14,2). undSalFixo recodes TIPSAL 1 to 5, 2 to 4, 3
                ' and 4 to 2, and 5 to 1. Any other TIPSAL passes through unchanged, so 7 stays 7.
                Dim sLstRem = dbConn.Query(Of S2206Mapping)("SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.CHAPA, CASE WHEN(afpai07.SalarioFComissao is null or afpai07.SalarioFComissao = '') THEN CAST(afpai07.SALARIO as DECIMAL(14,2)) ELSE CAST (afpai07.SalarioFComissao AS DECIMAL ( 14, 2)) END AS vrSalFx, CASE WHEN afpai07.TIPSAL = 1 THEN 5 WHEN afpai07.TIPSAL = 2 THEN 4 WHEN afpai07.TIPSAL = 3 THEN 2 WHEN afpai07.TIPSAL = 4 THEN 2 WHEN afpai07.TIPSAL = 5 THEN 1 ELSE afpai07.TIPSAL END AS undSalFixo, afpai07.DescricaoTarefa AS dscSalVar FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null", parametros).ToList()
                ' clauAssec is 'N' for 0, 'S' for 1 and NULL for any other value.
                Dim sLstVinc = dbConn.Query(Of S2206Mapping)("SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.CHAPA, TrabalhadorAdmissao.TipoContrato AS tpContr, TrabalhadorAdmissao.DataPrazoDeterminado AS dtTerm, CASE WHEN TrabalhadorAdmissao.ClausulaAssecuratoria = 0 THEN 'N' WHEN TrabalhadorAdmissao.ClausulaAssecuratoria = 1 THEN 'S' ELSE NULL END AS clauAssec, TrabalhadorAdmissao.DescricaoFato AS objDet FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN TrabalhadorAdmissao ON TrabalhadorAdmissao.CODEMP = AFPAI07.CODEMP AND TrabalhadorAdmissao.CODFIRMA = AFPAI07.CODFIRMA AND TrabalhadorAdmissao.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI06 on AFPAI07.CODEMP = AFPAI06.CODEMP and AFPAI07.CODFIRMA = AFPAI06.CODFIRMA and AFPAI07.ANO = AFPAI06.ANO and AFPAI07.MES = AFPAI06.MES and AFPAI07.CGFUNCAO = AFPAI06.CODFUN WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null ORDER BY AFPAI09.id", parametros).ToList()

                ' This is one row set for the whole company, firm and month, not per worker, and
                ' it is read through index 0 further down. If it is empty, a blank mapping is
                ' added so the address fields stay empty.
                Dim sLstLocalTrab = dbConn.Query(Of S2206Mapping)("SELECT afpai02.TpLogradouro as tpLograd_LocalTempDom, afpai02.ENDER as dscLograd_LocalTempDom, afpai02.Numero as nrLograd_LocalTempDom, afpai02.Complemento as complemento_LocalTempDom, afpai02.bairro as bairro_LocalTempDom, afpai02.CEP AS cep_LocalTempDom, afpai02.CodigoCidadeIBGE as codMunic_LocalTempDom, afpai02.uf as uf_LocalTempDom FROM afpai02 WHERE codemp = @Empresa AND codfirma = @Firma AND ano = @Ano AND mes = @Mes", parametros).ToList()
                If sLstLocalTrab.Count = 0 Then sLstLocalTrab.Add(New S2206Mapping)
                ' The INNER JOINs to TrabalhadorJornada and JORNADA drop workers with no journey
                ' for the month, and those workers keep empty journey fields in the loop.
                ' horNoturno is 'N' when the flag is 0 or NULL and 'S' otherwise.
                Dim sLstJornada = dbConn.Query(Of S2206Mapping)("SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.CHAPA, AFPAI09.NOME AS nmTrab, Afpai07.hsemrais as qtdHrsSem, JORNADA.TIPOJORNADA AS tpJornada, TrabalhadorAdmissao.TempoParcial AS tmpParc, CASE WHEN(JORNADA.horNoturno = 0) OR (JORNADA.horNoturno is NULL) THEN 'N' ELSE 'S' END as horNoturno, JORNADA.TIPOJORNADADESCRICAO as dscJorn FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA INNER JOIN TrabalhadorJornada ON AFPAI07.CODEMP = TrabalhadorJornada.CODEMP AND AFPAI07.CODFIRMA = TrabalhadorJornada.CODFIRMA AND AFPAI07.ANO = TrabalhadorJornada.ANO AND AFPAI07.MES = TrabalhadorJornada.MES AND AFPAI07.CHAPA = TrabalhadorJornada.CHAPA INNER JOIN JORNADA ON TrabalhadorJornada.IDJORNADA = JORNADA.ID LEFT JOIN TrabalhadorAdmissao ON TrabalhadorAdmissao.CODEMP = AFPAI07.CODEMP AND TrabalhadorAdmissao.CODFIRMA = AFPAI07.CODFIRMA AND TrabalhadorAdmissao.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null", parametros).ToList()

                ' Holds the month's rows with ATIVID 1, which the main query leaves out, together
                ' with their dismissal date.
                Dim sLstDesligamento = dbConn.Query(Of S2206Mapping)("SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.CHAPA, afpai07.DTDEMISSAO as dtDeslig FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai07.ATIVID = 1 and afpai09.ID is not null", parametros).ToList()

                ' Each lookup below filters a whole list again for every field, so the work grows
                ' with the number of workers times the number of lookup rows. The lists are never
                ' changed inside the loop.
                For Each item In sLst

                    Dim s2206 = New S2206Mapping
                    s2206.IDTrabalhador = item.IDTrabalhador
                    s2206.nmTrab = item.nmTrab
                    s2206.Cpf = item.Cpf
                    ' DefaultIfEmpty supplies a blank mapping when the worker has no row. These
                    ' three fields then take the blank mapping's values instead of failing on
                    ' Nothing.
                    s2206.matricula = sLstDependente.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).SingleOrDefault.matricula
                    s2206.tpRegTrab = sLstDependente.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).SingleOrDefault.tpRegTrab
                    s2206.tpRegPrev = sLstDependente.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).SingleOrDefault.tpRegPrev
                    ' tpRegTrab comes from AFPAI06.Regime. A worker with no row above carries the
                    ' blank mapping's value and goes to the Else branch unless that value is 1.
                    ' sLstLotacao only holds Regime 2, so a worker with any regime other than 1 or
                    ' 2 finds nothing there and gets blank values there, not tpProv 99.
                    If s2206.tpRegTrab = 1 Then

                        ' Unlike SingleOrDefault elsewhere, FirstOrDefault here tolerates the
                        ' duplicate rows this list can hold.
                        s2206.tpRegJor = sLstInfoContato.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).FirstOrDefault.tpRegJor
                        s2206.natAtividade = sLstInfoContato.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).FirstOrDefault.natAtividade
                        s2206.dtBase = sLstInfoContato.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).FirstOrDefault.dtBase
                        s2206.cnpjSindCategProf = sLstInfoContato.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).FirstOrDefault.cnpjSindCategProf

                        ' The Count guard leaves hipLeg and justProrr unset for workers without a
                        ' legal hypothesis. Two rows for the same worker still throw.
                        If sLstHipLeg.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).Count > 0 Then
                            s2206.hipLeg = sLstHipLeg.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).SingleOrDefault.hipLeg
                            s2206.justProrr = sLstHipLeg.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).SingleOrDefault.justProrr
                        End If

                        ' Only apprentices in category 103 have a row, so every other worker keeps
                        ' tpInsc_aprend and nrInsc_aprend unset.
                        If sLstAprend.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).Count > 0 Then
                            s2206.tpInsc_aprend = sLstAprend.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).SingleOrDefault.tpInsc_aprend
                            s2206.nrInsc_aprend = sLstAprend.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).SingleOrDefault.nrInsc_aprend
                        End If

                    Else
                        ' Each value here comes from the worker's first row in DTLOTACAO order.
                        s2206.tpProv = sLstLotacao.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).FirstOrDefault.tpProv
                        s2206.dtExercicio = sLstLotacao.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).FirstOrDefault.dtExercicio
                        s2206.tpPlanRp = sLstLotacao.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).FirstOrDefault.tpPlanRp
                        s2206.indTetoRGPS = sLstLotacao.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).FirstOrDefault.indTetoRGPS
                        s2206.indAbonoPerm = sLstLotacao.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).FirstOrDefault.indAbonoPerm
                    End If

                    ' There is no DefaultIfEmpty here. The Count check is what stops
                    ' SingleOrDefault from returning Nothing and failing on .nmCargo.
                    If sLstInfoContatoFuncao.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).Count > 0 Then
                        s2206.nmCargo = sLstInfoContatoFuncao.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).SingleOrDefault.nmCargo
                        s2206.CBOCargo = sLstInfoContatoFuncao.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).SingleOrDefault.CBOCargo
                    End If

                    Dim countFuncional As Integer = sLstInfoContatoFuncional.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).Count
                    If countFuncional > 0 Then
                        s2206.nmFuncao = sLstInfoContatoFuncional.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206InfoContatoAux).SingleOrDefault.nmFuncao
                        s2206.CBOFuncao = sLstInfoContatoFuncional.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206InfoContatoAux).SingleOrDefault.CBOFuncao
                        ' The codCateg set here does not last, because the unconditional
                        ' assignment after acumCargo overwrites it.
                        s2206.codCateg = sLstInfoContatoFuncional.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206InfoContatoAux).SingleOrDefault.codCateg
                    End If

                    ' acumCargo is S only when the worker has both a cargo and a função
                    ' description. For example, nmCargo filled and nmFuncao empty gives N.
                    If Not String.IsNullOrEmpty(s2206.nmCargo) And Not String.IsNullOrEmpty(s2206.nmFuncao) Then
                        s2206.acumCargo = "S"
                    Else
                        s2206.acumCargo = "N"
                    End If

                    ' This lookup has no guard. A worker with no row gets the blank mapping's
                    ' codCateg, and two rows for one worker throw. The list covers every row of
                    ' the month, including ATIVID 1.
                    s2206.codCateg = sLstCodCateg.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).SingleOrDefault.codCateg

                    Dim countRem As Integer = sLstRem.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).Count
                    ' Workers with no salary row keep vrSalFx, undSalFixo and dscSalVar unset.
                    If countRem > 0 Then
                        s2206.vrSalFx = sLstRem.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).SingleOrDefault.vrSalFx
                        s2206.undSalFixo = sLstRem.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).SingleOrDefault.undSalFixo
                        s2206.dscSalVar = sLstRem.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).SingleOrDefault.dscSalVar
                    End If

                    Dim count4 As Integer = sLstVinc.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).Count
                    ' tpContr, dtTerm and objDet come from TrabalhadorAdmissao, and only one row
                    ' per worker is accepted.
                    If count4 > 0 Then
                        s2206.tpContr = sLstVinc.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).SingleOrDefault.tpContr
                        s2206.dtTerm = sLstVinc.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).SingleOrDefault.dtTerm
                        s2206.objDet = sLstVinc.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).SingleOrDefault.objDet
                    End If

                    ' The temporary work place address is used when hipLeg converts to a non-empty
                    ' string or justProrr has text, and Or evaluates both sides. hipLeg and
                    ' justProrr are only ever set in the tpRegTrab 1 branch. For every other
                    ' worker, the branch depends on what IntegerToString returns for hipLeg's
                    ' unset value. Reading index 0 relies on the blank row added when the address
                    ' query is empty.
                    If Not String.IsNullOrEmpty(s2206.hipLeg.IntegerToString()) Or Not String.IsNullOrEmpty(s2206.justProrr) Then
                        s2206.tpLograd_LocalTempDom = sLstLocalTrab(0).tpLograd_LocalTempDom
                        s2206.dscLograd_LocalTempDom = sLstLocalTrab(0).dscLograd_LocalTempDom
                        s2206.nrLograd_LocalTempDom = sLstLocalTrab(0).nrLograd_LocalTempDom
                        s2206.complemento_LocalTempDom = sLstLocalTrab(0).complemento_LocalTempDom
                        s2206.bairro_LocalTempDom = sLstLocalTrab(0).bairro_LocalTempDom
                        s2206.cep_LocalTempDom = sLstLocalTrab(0).cep_LocalTempDom
                        s2206.codMunic_LocalTempDom = sLstLocalTrab(0).codMunic_LocalTempDom
                        s2206.uf_LocalTempDom = sLstLocalTrab(0).uf_LocalTempDom
                    Else
                        ' The general work place uses type 1 and CNPJEmpregador, and reuses the
                        ' firm's street text as its description.
                        s2206.tpInsc_localTrabGeral = 1
                        s2206.nrInsc_localTrabGeral = CNPJEmpregador
                        s2206.descComp_localTabGeral = sLstLocalTrab(0).dscLograd_LocalTempDom
                    End If

                    ' Two journey rows for the same worker in the month make SingleOrDefault
                    ' throw.
                    If sLstJornada.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).Count > 0 Then
                        s2206.qtdHrsSem = sLstJornada.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).SingleOrDefault.qtdHrsSem
                        s2206.tpJornada = sLstJornada.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).SingleOrDefault.tpJornada
                        s2206.tmpParc = sLstJornada.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).SingleOrDefault.tmpParc
                        s2206.horNoturno = sLstJornada.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).SingleOrDefault.horNoturno
                        s2206.dscJorn = sLstJornada.Where(Function(a) a.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2206Mapping).SingleOrDefault.dscJorn
                    End If

                    ' Records are added in the order of the main query, which is AFPAI09.ID.
                    Lista.Add(s2206)

                Next

                ' The connection is still disposed when the method returns from inside the Using
                ' block.
                Return Lista


            End Using

        Catch ex As Exception
            ' The message box shows the full exception text, stack trace included.
            MsgBox(ex.ToString())
            ' Callers get an empty list, never Nothing, so they cannot tell a failure from a month
            ' with no workers.
            Return New List(Of S2206Mapping)
        End Try
    End Function

End Class
