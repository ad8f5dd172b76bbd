Imports Dapper

Partial Public Class S2300Business
    ''' <summary>
    ''' Builds one S2300Mapping per worker selected for the month in Ano/Mes by merging the lookup
    ''' lists below on IDTrabalhador. Output order follows the worker query, which is ordered by
    ''' AFPAI09.ID. Any exception shows a message box and returns an empty list, so callers cannot
    ''' tell a failure from a month with no workers.
    ''' </summary>
    Public Function ListFolha() As List(Of S2300Mapping)
        Try
            ' The Using block closes the connection on both the normal return and the exception
            ' path.
            Using cone = New Connection().banco
                Dim lista As New List(Of S2300Mapping)
                ' Every query takes the same Ano and Mes values as SQL parameters, so all lists
                ' describe the same payroll month.
                Dim Parametros = New With {.Ano = Ano, .Mes = Mes}

                'Buscando Trabalhadores 
                Dim Trabalhadores As String = "SELECT AFPAI09.ID AS IDTrabalhador, afpai09.CPF AS cpf, AFPAI09.NOME AS nmTrab, AFPAI09.SEXO AS sexo, CASE WHEN AFPAI09.COR = 2 THEN 1 WHEN AFPAI09.COR = 4 THEN 2 WHEN AFPAI09.COR = 8 THEN 3 WHEN AFPAI09.COR = 6 THEN 4 WHEN AFPAI09.COR = 0 THEN 5 END AS racaCor, CASE WHEN AFPAI09.ESTCIVIL = 'S' THEN 1 WHEN AFPAI09.ESTCIVIL = 'C' THEN 2 WHEN AFPAI09.ESTCIVIL = 'I' THEN 3 WHEN AFPAI09.ESTCIVIL = 'D' THEN 4 WHEN AFPAI09.ESTCIVIL = 'V' THEN 5 END AS estCiv, AFPAI09.INSTRAIS AS grauInstr, CASE WHEN AFPAI07.TIPOADM = 1 THEN 'S' ELSE 'N' END AS iniPriEmpr, AFPAI09.NomeSocial AS nmSoc FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA WHERE (AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes  AND afpai07.ATIVID <> 1) And (afpai07.CategoriaEsocial in (201,202,304,305,308,401,410,701,721,722,723,731,734,738,761,771,901,902)) and AFPAI07.NaoGerarEsocial = 0 and AFPAI07.TIPMOVTO IN(1,2,8,13,20,22) AND ( AFPAI09.PensaoJudicial IS NULL OR AFPAI09.PensaoJudicial = '' )  ORDER BY AFPAI09.ID"
                ' Only this query applies the category list, NaoGerarEsocial, TIPMOVTO and the
                ' PensaoJudicial filter, and it alone decides who appears in the result. The other
                ' queries filter only by month and a non-null AFPAI09.ID, so their extra rows for
                ' other workers are never read.
                Dim ListaTrabalhador As List(Of S2300Mapping) = cone.Query(Of S2300Mapping)(Trabalhadores, Parametros).ToList

                'Busca dados pessoais
                Dim Nascimento As String = "SELECT AFPAI09.ID as IDTrabalhador, AFPAI09.DTNASC AS dtNascto, CASE WHEN AFPAI09.CodigoPais = '' THEN 105 ELSE 105 END AS paisNascto, CASE WHEN AFPAI09.NACRAIS = '' THEN 105 ELSE 105 END AS paisNac FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"
                ' Both branches of each CASE yield 105, so every worker gets 105 for country of
                ' birth and nationality, whatever CodigoPais and NACRAIS hold.
                Dim ListaNascimento As List(Of S2300Mapping) = cone.Query(Of S2300Mapping)(Nascimento, Parametros).ToList

                'Buscando infoTrabNascImp (v. M1010)
                Dim infoTrabNascImp As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI09.TipoLogradouro AS tpLograd_brasil, AFPAI09.ENDERECO AS dscLograd_brasil, CASE WHEN AFPAI09.Numero = '0' THEN 'S/N' ELSE AFPAI09.Numero END AS nrLograd_brasil, AFPAI09.Complemento AS complemento_brasil, AFPAI09.BAIRRO AS bairro_brasil, cast(AFPAI09.CEP as nvarchar(255)) + cast(AFPAI09.EXT_CEP as nvarchar(3))  AS cep_brasil, cast(AFPAI09.CodigoCidadeIBGE as int) AS codMunic_brasil, AFPAI09.UF AS uf_brasil FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"
                ' A street number of '0' is sent as 'S/N'. The CEP is the CEP column followed by
                ' EXT_CEP as text. CodigoCidadeIBGE is cast to int, so a non-numeric value makes
                ' the query fail and the whole month comes back empty.
                Dim ListaInfoTrabNascImp As List(Of S2300Mapping) = cone.Query(Of S2300Mapping)(infoTrabNascImp, Parametros).ToList



                'Buscando Deficiencia
                Dim Deficiencia As String = "SELECT AFPAI09.ID AS IDTrabalhador, CASE WHEN AFPAI09.DEFICIENTE = '1' THEN 'S' WHEN AFPAI09.DEFICIENTE = '2' THEN 'N' ELSE 'N' END AS defFisica, CASE WHEN AFPAI09.TIPODEFICIENCIA = '3' THEN 'S' ELSE 'N' END AS defVisual, CASE WHEN AFPAI09.TIPODEFICIENCIA = '2' THEN 'S' ELSE 'N' END AS defAuditiva, CASE WHEN AFPAI09.TIPODEFICIENCIA = '4' THEN 'S' ELSE 'N' END AS defMental, 'N' AS defIntelectual, CASE WHEN AFPAI09.TIPODEFICIENCIA = '6' THEN 'S' ELSE 'N' END AS reabReadap, CASE WHEN AFPAI09.CotaDeficiencia = '0' THEN 'N' WHEN AFPAI09.CotaDeficiencia > '0' THEN 'S' ELSE 'N' END as infoCota, AFPAI09.ObsDeficiencia AS observacao FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"
                ' defIntelectual is always 'N'. DEFICIENTE '1' maps to 'S' and any other value to
                ' 'N'. Each TIPODEFICIENCIA code sets exactly one of the visual, hearing, mental
                ' or rehabilitation flags. CotaDeficiencia is compared as text, so 'S' means a
                ' value that sorts after '0'.
                Dim ListaDeficiencia As List(Of S2300Mapping) = cone.Query(Of S2300Mapping)(Deficiencia, Parametros).ToList

                'Buscando Dependente
                Dim Dependente As String = "SELECT AFPAI09.ID as IDTrabalhador, AFPAI08.CODIGO as IDDependente, CASE WHEN LEN( AFPAI08.TipoDependente) = 1 THEN CONVERT ( NVARCHAR, '0' + CONVERT ( NVARCHAR, AFPAI08.TipoDependente ) ) WHEN LEN ( AFPAI08.TipoDependente ) > 1 THEN CONVERT ( NVARCHAR, AFPAI08.TipoDependente ) END AS tpDep, AFPAI08.NomDep AS nmDep, AFPAI08.DTNASC AS dtNascto, CASE WHEN AFPAI08.CPF = '' THEN NULL ELSE AFPAI08.CPF END AS cpfDep, AFPAI08.SEXO as sexoDep, CASE WHEN AFPAI08.DEPENIR = 'P' OR AFPAI08.DEPENIR = 'S' THEN 'S' WHEN AFPAI08.DEPENIR = 'N' THEN 'N' END AS depIRRF, CASE WHEN AFPAI08.DEPENSF = 'P' or AFPAI08.DEPENSF = 'S' THEN 'S' WHEN AFPAI08.DEPENSF = 'N' THEN 'N' END AS depSF, AFPAI08.DEPDEFFIS AS incTrab FROM AFPAI09 INNER JOIN AFPAI08 ON AFPAI09.CODEMP = AFPAI08.CODEMP AND AFPAI09.CODFIRMA = AFPAI08.CODFIRMA AND AFPAI09.CHAPA = AFPAI08.CHAPA WHERE AFPAI08.ANO = @Ano AND AFPAI08.MES = @Mes and afpai09.ID is not null"
                ' Dependants come from AFPAI08 for the same year and month, and the INNER JOIN
                ' drops those without a matching AFPAI09 worker. tpDep is padded to two
                ' characters, so 3 becomes "03" while 11 stays "11". A blank CPF is sent as NULL.
                ' 'P' and 'S' both count as 'S' for the IRRF and family allowance flags, and any
                ' value other than P, S or N yields NULL.
                Dim ListaDependente As List(Of S2300Dependente) = cone.Query(Of S2300Dependente)(Dependente, Parametros).ToList

                'Buscando InfoContato.

                Dim InfoContato As String = "SELECT AFPAI09.ID AS IDTrabalhador, CASE WHEN cast(AFPAI09.DDD as nvarchar(2)) + AFPAI09.TELEFONE = '0' THEN NULL ELSE cast(AFPAI09.DDD as nvarchar(2)) + Cast(AFPAI09.TELEFONE as nvarchar(255)) END AS fonePrinc, AFPAI09.email AS emailPrinc FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"
                ' The phone is the DDD text followed by the phone text, so DDD 11 with phone
                ' 33334444 gives "1133334444". When that combined value is just '0', the phone is
                ' sent as NULL.
                Dim ListaContato As List(Of S2300Mapping) = cone.Query(Of S2300Mapping)(InfoContato, Parametros).ToList

                'Buscando InfoContrato
                Dim InfoContrato As String = "SELECT AFPAI09.ID AS IDTrabalhador, CASE WHEN AFPAI07.DTAADMISSAO >= '" & DataObrigatoriedadeFase2.ToString("yyyy-MM-dd") & "' THEN 'N' ELSE 'S' END AS cadIni, cast(AFPAI07.CHAPA as nvarchar(255)) + '-" & CodigoEstabelecimento & "' AS matricula, " &
                    "AFPAI07.CategoriaEsocial as codCateg, " &
                    "AFPAI07.DTAADMISSAO as dtInicio, " &
                    "CASE WHEN TrabalhadorAdmissao.NatAtividade = 0 THEN NULL ELSE TrabalhadorAdmissao.NatAtividade END AS natAtividade " &
                    "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                    "LEFT JOIN AFPAI06 ON AFPAI07.CODEMP = AFPAI06.CODEMP AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA AND AFPAI07.ANO = AFPAI06.ANO AND AFPAI07.MES = AFPAI06.MES AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN " &
                    "LEFT JOIN TrabalhadorAdmissao ON TrabalhadorAdmissao.CODEMP = AFPAI07.CODEMP AND TrabalhadorAdmissao.CODFIRMA = AFPAI07.CODFIRMA AND TrabalhadorAdmissao.CHAPA = AFPAI07.CHAPA " &
                    "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"
                ' Only the first contract row per worker is used by the merge below. cadIni
                ' compares the admission date with DataObrigatoriedadeFase2, which is embedded as
                ' yyyy-MM-dd text: admissions on or after it give 'N', earlier ones give 'S'.
                ' matricula is the CHAPA text, a hyphen, then CodigoEstabelecimento, so CHAPA 1234
                ' with code 7 gives "1234-7". A NatAtividade of 0 becomes NULL.
                Dim ListaInfoContrato As List(Of S2300Mapping) = cone.Query(Of S2300Mapping)(InfoContrato, Parametros).ToList

                'Vinculo
                Dim UltimoLocal As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.CHAPA AS Matricula, " &
                        "AFPAI09.NOME AS Nome, " &
                        "AFPAI06.DESCRICAO AS nmCargo, " &
                        "AFPAI06.CBO AS CBOCargo, LOTACAOAGP.DTEXERCICIO AS dtIngrCargo " &
                        "FROM AFPAI07 " &
                        "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                        "LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO " &
                        "LEFT JOIN LOTACAOAGP ON AFPAI07.CODEMP = LOTACAOAGP.CODEMP AND AFPAI07.CODFIRMA = LOTACAOAGP.CODFIRMA AND AFPAI07.CHAPA = LOTACAOAGP.CHAPA AND LOTACAOAGP.TPREGISTRO = 1 " &
                        "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.ATIVID <> 1 and LOTACAOAGP.FuncaoAtual = 1 and afpai09.ID is not null ORDER BY AFPAI07.CHAPA"
                ' The FuncaoAtual = 1 test in WHERE discards rows where the LEFT JOIN to
                ' LOTACAOAGP found nothing. A worker without a current TPREGISTRO 1 placement
                ' therefore gets Nothing for nmCargo and CBOCargo.
                Dim lista6 As List(Of S2300InfoContatoAux) = cone.Query(Of S2300InfoContatoAux)(UltimoLocal, Parametros).ToList

                'Vinculo funcao
                Dim UltimoLocal2 As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI07.CHAPA, " &
                        "AFPAI06.DESCRICAO AS nmFuncao, AFPAI06.CBO AS CBOFuncao " &
                        "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                        "LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES " &
                        "LEFT JOIN LOTACAOAGP ON AFPAI06.CODEMP = LOTACAOAGP.CODEMP AND AFPAI06.CODFIRMA = LOTACAOAGP.CODFIRMA AND AFPAI07.CHAPA = LOTACAOAGP.CHAPA AND AFPAI06.CODFUN = LOTACAOAGP.FUNCAO " &
                        "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.ATIVID <> 1 AND LOTACAOAGP.FuncaoComissaoAtual = 1 and afpai09.ID is not null ORDER BY AFPAI07.CHAPA"
                ' The AFPAI06 join here carries no function code, so it pairs the worker with
                ' every function for the month. The LOTACAOAGP join on AFPAI06.CODFUN = FUNCAO,
                ' plus FuncaoComissaoAtual = 1, keeps only functions that match a current
                ' commissioned-function row. DISTINCT then collapses repeated pairs. A worker with
                ' no such row gets Nothing for nmFuncao and CBOFuncao.
                Dim lista7 As List(Of S2300InfoContatoAux) = cone.Query(Of S2300InfoContatoAux)(UltimoLocal2, Parametros).ToList

                'Buscando RemuneracaoTrabalhador
                Dim RemuneracaoTrabalhador As String = "SELECT AFPAI09.ID AS IDTrabalhador, afpai07.CHAPA as matricula, cast(afpai07.SALARIO as decimal(14,2)) as vrSalFx, CASE WHEN afpai07.TIPSAL = 1 THEN 5 WHEN afpai07.TIPSAL = 2 THEN 4 WHEN afpai07.TIPSAL = 3 THEN 2 WHEN afpai07.TIPSAL = 4 THEN 2 WHEN afpai07.TIPSAL = 5 THEN 1 ELSE afpai07.TIPSAL END as undSalFixo, afpai07.DescricaoTarefa as dscSalVar FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"
                ' The salary is rounded to two decimals. TIPSAL 1 maps to 5, 2 to 4, both 3 and 4
                ' to 2, and 5 to 1. Any other TIPSAL value passes through unchanged.
                Dim ListaRemuneracao As List(Of S2300Mapping) = cone.Query(Of S2300Mapping)(RemuneracaoTrabalhador, Parametros).ToList

                'Buscando FGTS
                Dim FGTS As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.CHAPA AS matricula, AFPAI07.DTFGTS AS dtOpcFGTS FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null ORDER BY AFPAI09.ID "
                ' When a worker has several AFPAI07 rows for the month, they share one AFPAI09.ID.
                ' Which dtOpcFGTS the merge picks then depends on the order the database returns
                ' rows within that ID, because ORDER BY sorts by ID only.
                Dim ListaFgts As List(Of S2300Mapping) = cone.Query(Of S2300Mapping)(FGTS, Parametros).ToList

                'Buscando InfoDirigenteSindical 
                Dim InfoDirigenteSindical As String = "SELECT " &
                                                     "AFPAI09.ID AS IDTrabalhador, " &
                                                     "AFPAI07.CategoriaEsocial AS categOrig_infoDirigenteSindical, " &
                                                     "CASE WHEN len( CadSindicato.CNPJ) = 11 THEN 2 WHEN len( CadSindicato.CNPJ ) = 14 THEN 1 ELSE NULL END AS tpInsc_infoDirigenteSindical, " &
                                                     "CadSindicato.CNPJ AS nrInsc_infoDirigenteSindical, " &
                                                     "TrabalhadorSindicato.DATAFILIACAO AS dtAdmOrig_infoDirigenteSindical, " &
                                                     "AFPAI07.CHAPA AS matricOrig_infoDirigenteSindical, " &
                                                     "AFPAI06.Regime AS tpRegTrab_infoDirigenteSindical, " &
                                                     "AFPAI07.TIPOPREV AS tpRegPrev_infoDirigenteSindical " &
                                                     "FROM AFPAI07 " &
                                                     "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                                     "LEFT JOIN TrabalhadorAdmissao ON TrabalhadorAdmissao.CODEMP = AFPAI07.CODEMP AND TrabalhadorAdmissao.CODFIRMA = AFPAI07.CODFIRMA AND TrabalhadorAdmissao.CHAPA = AFPAI09.CHAPA " &
                                                     "INNER JOIN TrabalhadorSindicato ON TrabalhadorSindicato.CODEMP = AFPAI09.CODEMP AND TrabalhadorSindicato.CODFIRMA = AFPAI09.CODFIRMA AND TrabalhadorSindicato.CHAPA = AFPAI09.CHAPA " &
                                                     "LEFT JOIN CadSindicato ON CadSindicato.Codigo = TrabalhadorSindicato.IDCADSINDICATO " &
                                                     "LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ano = AFPAI07.ano AND AFPAI06.mes = AFPAI07.mes AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN " &
                                                     "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND TrabalhadorSindicato.DELETADO IS NULL and afpai07.CategoriaEsocial = 401 and afpai09.ID is not null"
                ' Only category 401 rows with a non-deleted union link are returned. The INNER
                ' JOIN to TrabalhadorSindicato drops workers with no link, and those workers keep
                ' the S2300Mapping defaults. tpInsc comes from the length of the union CNPJ text:
                ' 14 characters give 1, 11 give 2, any other length gives NULL.
                Dim ListaInfoDirigenteSindical As List(Of S2300Mapping) = cone.Query(Of S2300Mapping)(InfoDirigenteSindical, Parametros).ToList

                'Buscando InfoTrabCedido
                Dim InfoTrabCedido As String = "SELECT AFPAI09.ID AS IDTrabalhador, LOTACAOAGP.id AS IDLotacao, AFPAI07.CategoriaEsocial AS categOrig_infoTrabCedido, LOTACAOAGP.cnpjCess AS cnpjCednt_infoTrabCedido, LOTACAOAGP.matricCed AS matricCed_infoTrabCedido, LOTACAOAGP.dtAdmCed AS dtAdmCed_infoTrabCedido, AFpai06.Regime AS tpRegTrab_infoTrabCedido, AFPAI07.TIPOPREV AS tpRegPrev_infoTrabCedido FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO LEFT JOIN LOTACAOAGP ON AFPAI07.CODEMP = LOTACAOAGP.CODEMP AND AFPAI07.CODFIRMA = LOTACAOAGP.CODFIRMA AND AFPAI07.CHAPA = LOTACAOAGP.CHAPA AND LOTACAOAGP.TPREGISTRO = 2 WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.ATIVID <> 1 AND LOTACAOAGP.SITUACAO = 3 AND AFPAI07.CategoriaEsocial <> 410 and afpai09.ID is not null ORDER BY AFPAI09.ID"
                ' Only placements with TPREGISTRO 2 and SITUACAO 3 are read, and category 410 is
                ' excluded. Testing SITUACAO in WHERE discards rows where the LEFT JOIN found no
                ' placement, so only workers with such a placement get a row and the
                ' assigned-worker fields.
                Dim ListaInfoTrabCednt As List(Of S2300Mapping) = cone.Query(Of S2300Mapping)(InfoTrabCedido, Parametros).ToList

                'Buscando infoMandElet
                Dim infoMandElet As String = "SELECT AFPAI09.ID AS IDTrabalhador, LOTACAOAGP.id AS IDLotacao, CASE WHEN LOTACAOAGP.indRemunCargo = 1 THEN 'S' WHEN LOTACAOAGP.indRemunCargo = 0 THEN 'N' ELSE NULL END as indRemunCargo_infoMandElet, AFpai06.Regime AS tpRegTrab_infoMandElet, AFPAI07.TIPOPREV AS tpRegPrev_infoMandElet FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO LEFT JOIN LOTACAOAGP ON AFPAI07.CODEMP = LOTACAOAGP.CODEMP AND AFPAI07.CODFIRMA = LOTACAOAGP.CODFIRMA AND AFPAI07.CHAPA = LOTACAOAGP.CHAPA AND LOTACAOAGP.TPREGISTRO = 1 WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.ATIVID <> 1 and indRemunCargo = 1 and AFPAI07.categoriaEsocial = 304 and afpai09.ID is not null ORDER BY AFPAI09.ID"
                ' Rows are limited to category 304 with indRemunCargo = 1 on a TPREGISTRO 1
                ' placement. Every other worker finds no match and gets the S2300Mapping defaults
                ' for the three mandate fields.
                Dim ListaInfoMandelet As List(Of S2300Mapping) = cone.Query(Of S2300Mapping)(infoMandElet, Parametros).ToList

                'Buscando InfoEstagio
                Dim InfoEstagio As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.chapa as matricula, TrabalhadorEstagio.NaturezaEst as natEstagio, TrabalhadorEstagio.nivelEst as nivEstagio, TrabalhadorEstagio.AreaAtu as areaAtuacao, TrabalhadorEstagio.NumeroApol as nrApol, TrabalhadorEstagio.DataPrevTerm as dtPrevTerm FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN TrabalhadorEstagio ON AFPAI07.CODEMP = TrabalhadorEstagio.CODEMP and TrabalhadorEstagio.CODFIRMA = AFPAI07.CODFIRMA and TrabalhadorEstagio.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND TrabalhadorEstagio.DELETADO IS NULL and afpai09.ID is not null"
                ' The LEFT JOIN to TrabalhadorEstagio combined with DELETADO IS NULL also keeps
                ' workers with no internship row, whose internship columns come back NULL. The
                ' merge then copies those NULLs, so non-interns carry empty internship fields
                ' rather than being skipped.
                Dim ListaInfoEstagio As List(Of S2300Mapping) = cone.Query(Of S2300Mapping)(InfoEstagio, Parametros).ToList

                'Buscando InfoInstEnsino
                Dim InfoInstEnsino As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.chapa as matricula, TrabalhadorEstagio.CNPJEns as cnpjInstEnsino_instEnsino, TrabalhadorEstagio.RazaoEns as nmRazao_instEnsino, TrabalhadorEstagio.EnderecoEns as dscLograd_instEnsino, TrabalhadorEstagio.NumeroEns as nrLograd_instEnsino, TrabalhadorEstagio.BairroEns as bairro_instEnsino, TrabalhadorEstagio.CEPEns as cep_instEnsino, TrabalhadorEstagio.codmunEns as codMunic_instEnsino, TrabalhadorEstagio.UFEns as uf_instEnsino FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN TrabalhadorEstagio ON AFPAI07.CODEMP = TrabalhadorEstagio.CODEMP and TrabalhadorEstagio.CODFIRMA = AFPAI07.CODFIRMA and TrabalhadorEstagio.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND TrabalhadorEstagio.DELETADO IS NULL and afpai09.ID is not null"
                ' This uses the same joins and filters as the internship query above, only with
                ' different columns. Both lists therefore contain the same workers, and an
                ' intern's education institution data lines up with the internship details.
                Dim ListaInfoInstEnsino As List(Of S2300Mapping) = cone.Query(Of S2300Mapping)(InfoInstEnsino, Parametros).ToList

                'Buscando infoAgenteInteg
                Dim infoAgenteInteg As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.chapa as matricula, TrabalhadorEstagio.CNPJAg as cnpjAgntInteg_ageIntegracao FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN TrabalhadorEstagio ON AFPAI07.CODEMP = TrabalhadorEstagio.CODEMP and TrabalhadorEstagio.CODFIRMA = AFPAI07.CODFIRMA and TrabalhadorEstagio.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND TrabalhadorEstagio.DELETADO IS NULL and afpai09.ID is not null"
                ' Same joins and filters as the internship query, so the integration agent CNPJ is
                ' NULL for workers with no internship row.
                Dim ListaInfoAgenteInteg As List(Of S2300Mapping) = cone.Query(Of S2300Mapping)(infoAgenteInteg, Parametros).ToList

                'Buscando supervisorEstagio
                Dim supervisorEstagio As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.chapa as matricula, TrabalhadorEstagio.CPFSup as cpfSupervisor FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN TrabalhadorEstagio ON AFPAI07.CODEMP = TrabalhadorEstagio.CODEMP and TrabalhadorEstagio.CODFIRMA = AFPAI07.CODFIRMA and TrabalhadorEstagio.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND TrabalhadorEstagio.DELETADO IS NULL and afpai09.ID is not null"
                ' Same joins and filters as the internship query. cpfSupervisor is NULL for
                ' workers without an internship row.
                Dim ListaSupervisorEstagio As List(Of S2300Mapping) = cone.Query(Of S2300Mapping)(supervisorEstagio, Parametros).ToList

                'Buscando infoMudCateg
                Dim infoMudCateg As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI99.INICIO AS dtIniAfast, CASE WHEN len( AFPAI99.CODMOTeSOCIAL) = 1 THEN '0' + AFPAI99.CODMOTeSOCIAL ELSE AFPAI99.CODMOTeSOCIAL END AS codMotAfast FROM AFPAI07 INNER JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA INNER JOIN AFPAI99 ON AFPAI99.CODEMP = AFPAI07.CODEMP AND AFPAI99.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI99.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI99.EXCLUSAO IS NULL AND AFPAI99.TIPO = 2 AND AFPAI99.CODMOTeSOCIAL <> 15 AND( AFPAI07.ATIVID = 2 AND AFPAI99.INICIO <= '2022-11-22' AND afpai07.CategoriaEsocial IN ( 201, 202, 304, 305, 308, 401, 410, 721, 722, 723, 731, 734, 738, 761, 771, 901, 902 )) ORDER BY AFPAI09.ID, AFPAI99.INICIO"
                ' Only absences with TIPO 2 and an ATIVID of 2 are read, and excluded rows and
                ' motive 15 are skipped. Their start date must fall on or before the fixed cutoff
                ' in the query. A one-character motive code is left-padded, so '3' becomes '03'.
                Dim ListaMudCateg As List(Of S2300Mapping) = cone.Query(Of S2300Mapping)(infoMudCateg, Parametros).ToList

                'Buscando infoTerm
                Dim infoTerm As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.chapa AS matricula, AFPAI99.RETORNO as dtTerm FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI99 ON AFPAI07.CODEMP = AFPAI99.CODEMP AND AFPAI07.CODFIRMA = AFPAI99.CODFIRMA AND AFPAI07.CHAPA = AFPAI99.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and(AFPAI99.INICIO >= '2019-05-21' and AFPAI99.INICIO < '2021-11-22') and afpai09.ID is not null ORDER BY AFPAI07.chapa"
                ' The start-date window in WHERE tests AFPAI99 columns, which discards rows where
                ' the LEFT JOIN found no absence. Only workers with an absence starting inside
                ' that window appear here, once per such absence.
                Dim ListaInfoTerm = cone.Query(Of S2300Mapping)(infoTerm, Parametros).ToList

                'Buscando localTrabGeral
                Dim localTrabGeral As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.categoriaEsocial as codCateg  FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN TrabalhadorEstagio ON AFPAI07.CODEMP = TrabalhadorEstagio.CODEMP and TrabalhadorEstagio.CODFIRMA = AFPAI07.CODFIRMA and TrabalhadorEstagio.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND TrabalhadorEstagio.DELETADO IS NULL and afpai09.ID is not null"
                ' Only the number of rows per worker matters. The merge counts them to decide
                ' whether to fill the general work-place fields, and ignores the selected
                ' codCateg.
                Dim ListaLocalTrabGeral As List(Of S2300Mapping) = cone.Query(Of S2300Mapping)(localTrabGeral, Parametros).ToList

                ' Fresh objects are built instead of reusing Item, so the lookup rows are never
                ' changed. A worker with several qualifying AFPAI07 rows for the month produces
                ' several output records.
                For Each Item In ListaTrabalhador
                    ' A new object per qualifying worker row keeps the fields copied below
                    ' separate from the query rows. Fields that no lookup sets keep S2300Mapping's
                    ' own defaults.
                    Dim NovoTrabalhador As New S2300Mapping
                    ' IDTrabalhador is the key that every lookup below matches on, so it must be
                    ' copied before any of them run.
                    NovoTrabalhador.IDTrabalhador = Item.IDTrabalhador
                    ' The personal fields below come straight from the worker query, which already
                    ' converted COR to racaCor and ESTCIVIL to estCiv. For example COR 4 gives
                    ' racaCor 2 and ESTCIVIL 'C' gives estCiv 2. Codes outside those CASE lists
                    ' arrive as Nothing.
                    NovoTrabalhador.Cpf = Item.Cpf
                    NovoTrabalhador.nmTrab = Item.nmTrab
                    NovoTrabalhador.sexo = Item.sexo
                    NovoTrabalhador.racaCor = Item.racaCor
                    NovoTrabalhador.estCiv = Item.estCiv
                    NovoTrabalhador.grauInstr = Item.grauInstr
                    NovoTrabalhador.nmSoc = Item.nmSoc

                    'Atribuição de dados da nascimento
                    Dim DadosNascimeno = ListaNascimento.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).DefaultIfEmpty(New S2300Mapping).FirstOrDefault
                    ' DefaultIfEmpty(New S2300Mapping).FirstOrDefault returns the first matching
                    ' row, or a fresh empty S2300Mapping when none matches. The field reads below
                    ' therefore never dereference Nothing, and a worker missing from a lookup
                    ' simply gets that type's default values. The same pattern is used for every
                    ' single-row lookup in this loop.
                    NovoTrabalhador.dtNascto = DadosNascimeno.dtNascto
                    ' paisNascto and paisNac come from the birth query, where both CASE branches
                    ' produce 105. A worker missing from that list gets the S2300Mapping default
                    ' instead.
                    NovoTrabalhador.paisNascto = DadosNascimeno.paisNascto
                    NovoTrabalhador.paisNac = DadosNascimeno.paisNac


                    'Atribuição de dados de infoTrabNascImp (v. M1010)
                    Dim DadosBrasil = ListaInfoTrabNascImp.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).DefaultIfEmpty(New S2300Mapping).FirstOrDefault
                    ' The address fields come from the first matching address row. nrLograd_brasil
                    ' is already 'S/N' when the stored number was '0', and codMunic_brasil is the
                    ' integer cast of CodigoCidadeIBGE.
                    NovoTrabalhador.tpLograd_brasil = DadosBrasil.tpLograd_brasil
                    NovoTrabalhador.dscLograd_brasil = DadosBrasil.dscLograd_brasil
                    NovoTrabalhador.nrLograd_brasil = DadosBrasil.nrLograd_brasil
                    NovoTrabalhador.complemento_brasil = DadosBrasil.complemento_brasil
                    NovoTrabalhador.bairro_brasil = DadosBrasil.bairro_brasil
                    ' cep_brasil is CEP text followed by EXT_CEP text. If either column is NULL,
                    ' the SQL concatenation yields NULL and the CEP is empty.
                    NovoTrabalhador.cep_brasil = DadosBrasil.cep_brasil
                    NovoTrabalhador.codMunic_brasil = DadosBrasil.codMunic_brasil
                    NovoTrabalhador.uf_brasil = DadosBrasil.uf_brasil

                    'atribuição de deficiencia      
                    Dim DadosDeficiencia = ListaDeficiencia.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).DefaultIfEmpty(New S2300Mapping).FirstOrDefault
                    ' The disability flags arrive already converted to 'S'/'N' by the query.
                    ' infoCota is selected there but is not copied here, so NovoTrabalhador keeps
                    ' its default for it.
                    NovoTrabalhador.defFisica = DadosDeficiencia.defFisica
                    NovoTrabalhador.defVisual = DadosDeficiencia.defVisual
                    NovoTrabalhador.defAuditiva = DadosDeficiencia.defAuditiva
                    NovoTrabalhador.defMental = DadosDeficiencia.defMental
                    NovoTrabalhador.defIntelectual = DadosDeficiencia.defIntelectual
                    NovoTrabalhador.reabReadap = DadosDeficiencia.reabReadap
                    ' observacao is copied unchanged from ObsDeficiencia and may be Nothing when
                    ' the column is NULL.
                    NovoTrabalhador.observacao = DadosDeficiencia.observacao


                    ' Every dependant row is scanned for each worker and copied into a new object.
                    ' A worker with no dependants gets an empty list, never Nothing.
                    Dim listadedependente As New List(Of S2300Dependente)
                    ' Every worker row scans the whole dependant list, so the cost grows with
                    ' workers times dependants. The list has no ORDER BY, so dependants keep the
                    ' database's row order.
                    For Each itemDependente In ListaDependente
                        ' A NovoDependente is created for every row scanned, but only the ones
                        ' whose IDTrabalhador matches are filled and added. The rest are
                        ' discarded.
                        Dim NovoDependente As New S2300Dependente
                        ' Here the IDs are compared with the = operator, while the other lookups
                        ' use Equals. A worker whose ID appears twice in ListaTrabalhador receives
                        ' the same dependants in each output record.
                        If itemDependente.IDTrabalhador = Item.IDTrabalhador Then
                            NovoDependente.IDDependente = itemDependente.IDDependente
                            NovoDependente.IDTrabalhador = itemDependente.IDTrabalhador
                            ' tpDep is already two characters, since the query left-pads
                            ' single-digit dependant types with '0'.
                            NovoDependente.tpDep = itemDependente.tpDep
                            NovoDependente.nmDep = itemDependente.nmDep
                            NovoDependente.dtNascto = itemDependente.dtNascto
                            ' cpfDep is Nothing when the stored CPF was blank, because the query
                            ' turns '' into NULL.
                            NovoDependente.cpfDep = itemDependente.cpfDep
                            NovoDependente.sexoDep = itemDependente.sexoDep
                            ' depIRRF and depSf are 'S' for stored values P or S, 'N' for N, and
                            ' Nothing for anything else.
                            NovoDependente.depIRRF = itemDependente.depIRRF
                            NovoDependente.depSf = itemDependente.depSf
                            NovoDependente.incTrab = itemDependente.incTrab
                            ' Each added dependant is a separate copy, so changing the output list
                            ' never alters ListaDependente.
                            listadedependente.Add(NovoDependente)
                        End If
                    Next
                    ' The list is assigned even when empty, so callers can iterate listaDependente
                    ' without a Nothing check.
                    NovoTrabalhador.listaDependente = listadedependente

                    'Atribuição de InfoContato
                    Dim DadosContato = ListaContato.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).DefaultIfEmpty(New S2300Mapping).FirstOrDefault
                    ' fonePrinc is DDD text plus phone text, or Nothing when that combination was
                    ' just '0'. If either DDD or TELEFONE is NULL, the concatenation is NULL as
                    ' well.
                    NovoTrabalhador.fonePrinc = DadosContato.fonePrinc
                    ' emailPrinc is copied unchanged, so a NULL email column gives Nothing.
                    NovoTrabalhador.emailPrinc = DadosContato.emailPrinc

                    'Atribuição de dados de contrato
                    Dim Contratos = ListaInfoContrato.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).DefaultIfEmpty(New S2300Mapping).FirstOrDefault
                    ' cadIni, matricula, codCateg, dtInicio and natAtividade all come from one
                    ' contract row. They stay consistent with each other even when the worker has
                    ' several rows for the month.
                    NovoTrabalhador.cadIni = Contratos.cadIni
                    ' matricula here carries the establishment suffix added in the contract query,
                    ' unlike the plain CHAPA values selected as matricula by other queries.
                    NovoTrabalhador.matricula = Contratos.matricula
                    NovoTrabalhador.codCateg = Contratos.codCateg
                    NovoTrabalhador.dtInicio = Contratos.dtInicio
                    NovoTrabalhador.natAtividade = Contratos.natAtividade

                    'Vinculo cargo

                    Dim DadosCargoFuncao = lista6.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).DefaultIfEmpty(New S2300InfoContatoAux).FirstOrDefault
                    ' lista6 holds S2300InfoContatoAux rows, so the fallback is a new
                    ' S2300InfoContatoAux rather than S2300Mapping. A worker without a current
                    ' placement gets Nothing for both cargo fields.
                    NovoTrabalhador.nmCargo = DadosCargoFuncao.nmCargo
                    ' CBOCargo is the CBO of the AFPAI06 function matched on CGFUNCAO for the same
                    ' year and month.
                    NovoTrabalhador.CBOCargo = DadosCargoFuncao.CBOCargo

                    ' lista7 is ordered by CHAPA, so when one worker has several current
                    ' commissioned functions, the first by CHAPA order is used and the others are
                    ' ignored.
                    Dim DadosFuncao = lista7.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).DefaultIfEmpty(New S2300InfoContatoAux).FirstOrDefault
                    NovoTrabalhador.nmFuncao = DadosFuncao.nmFuncao
                    NovoTrabalhador.CBOFuncao = DadosFuncao.CBOFuncao

                    'Atribuição de Remuneração Trabalhador
                    Dim DadosRemuneracao = ListaRemuneracao.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).DefaultIfEmpty(New S2300Mapping).FirstOrDefault
                    ' vrSalFx is already rounded to two decimals by the query's decimal(14,2)
                    ' cast, so 1234.567 arrives as 1234.57.
                    NovoTrabalhador.vrSalFx = DadosRemuneracao.vrSalFx
                    ' undSalFixo is the converted TIPSAL code. For example TIPSAL 2 arrives as 4,
                    ' and an unmapped TIPSAL such as 7 arrives unchanged as 7.
                    NovoTrabalhador.undSalFixo = DadosRemuneracao.undSalFixo
                    NovoTrabalhador.dscSalVar = DadosRemuneracao.dscSalVar


                    'Atribuição de FGTS
                    Dim DadosFGTS = ListaFgts.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).DefaultIfEmpty(New S2300Mapping).FirstOrDefault
                    ' dtOpcFGTS is the AFPAI07.DTFGTS of the first matching row, or the
                    ' S2300Mapping default when the worker has none.
                    NovoTrabalhador.dtOpcFGTS = DadosFGTS.dtOpcFGTS

                    'Atribuição de InfoDirigenteSindical 
                    Dim DadosInfoDirigenteSindical = ListaInfoDirigenteSindical.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).DefaultIfEmpty(New S2300Mapping).FirstOrDefault
                    ' These fields are filled only for category 401 workers with an active union
                    ' link. Every other worker gets the defaults of a new S2300Mapping for all
                    ' seven fields.
                    NovoTrabalhador.categOrig_infoDirigenteSindical = DadosInfoDirigenteSindical.categOrig_infoDirigenteSindical
                    ' tpInsc_infoDirigenteSindical was derived from the CNPJ text length: 1 for 14
                    ' characters, 2 for 11, Nothing otherwise.
                    NovoTrabalhador.tpInsc_infoDirigenteSindical = DadosInfoDirigenteSindical.tpInsc_infoDirigenteSindical
                    NovoTrabalhador.nrInsc_infoDirigenteSindical = DadosInfoDirigenteSindical.nrInsc_infoDirigenteSindical
                    ' dtAdmOrig_infoDirigenteSindical is the union affiliation date from
                    ' TrabalhadorSindicato, not the admission date used for dtInicio.
                    NovoTrabalhador.dtAdmOrig_infoDirigenteSindical = DadosInfoDirigenteSindical.dtAdmOrig_infoDirigenteSindical
                    NovoTrabalhador.matricOrig_infoDirigenteSindical = DadosInfoDirigenteSindical.matricOrig_infoDirigenteSindical
                    NovoTrabalhador.tpRegTrab_infoDirigenteSindical = DadosInfoDirigenteSindical.tpRegTrab_infoDirigenteSindical
                    NovoTrabalhador.tpRegPrev_infoDirigenteSindical = DadosInfoDirigenteSindical.tpRegPrev_infoDirigenteSindical

                    'Atribuição de InfoTrabCednt
                    Dim DadosInfoTrabCednt = ListaInfoTrabCednt.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).DefaultIfEmpty(New S2300Mapping).FirstOrDefault
                    ' The assigned-worker fields come from the first SITUACAO 3 placement with
                    ' TPREGISTRO 2. Workers without such a placement, or in category 410, get
                    ' defaults.
                    NovoTrabalhador.categOrig_infoTrabCedido = DadosInfoTrabCednt.categOrig_infoTrabCedido
                    NovoTrabalhador.cnpjCednt_infoTrabCedido = DadosInfoTrabCednt.cnpjCednt_infoTrabCedido
                    NovoTrabalhador.matricCed_infoTrabCedido = DadosInfoTrabCednt.matricCed_infoTrabCedido
                    NovoTrabalhador.dtAdmCed_infoTrabCedido = DadosInfoTrabCednt.dtAdmCed_infoTrabCedido
                    ' tpRegTrab comes from AFPAI06.Regime for the worker's function in the same
                    ' month, so it is Nothing when the LEFT JOIN to AFPAI06 found no function.
                    NovoTrabalhador.tpRegTrab_infoTrabCedido = DadosInfoTrabCednt.tpRegTrab_infoTrabCedido
                    NovoTrabalhador.tpRegPrev_infoTrabCedido = DadosInfoTrabCednt.tpRegPrev_infoTrabCedido

                    'Atribuição de InfoMandelet
                    Dim DadosInfoMandelet = ListaInfoMandelet.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).DefaultIfEmpty(New S2300Mapping).FirstOrDefault
                    ' Only category 304 workers with a remunerated TPREGISTRO 1 placement have a
                    ' row. The three mandate fields are defaults for all other workers.
                    NovoTrabalhador.indRemunCargo_infoMandElet = DadosInfoMandelet.indRemunCargo_infoMandElet
                    NovoTrabalhador.tpRegTrab_infoMandElet = DadosInfoMandelet.tpRegTrab_infoMandElet
                    NovoTrabalhador.tpRegPrev_infoMandElet = DadosInfoMandelet.tpRegPrev_infoMandElet

                    'Atribuição de InfoEstagio
                    Dim DadosInfoEstagio = ListaInfoEstagio.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).DefaultIfEmpty(New S2300Mapping).FirstOrDefault
                    ' Because the internship query also keeps workers without internship data, a
                    ' match here does not mean the worker is an intern. The copied values are
                    ' simply Nothing when there is no internship row.
                    NovoTrabalhador.natEstagio = DadosInfoEstagio.natEstagio
                    NovoTrabalhador.nivEstagio = DadosInfoEstagio.nivEstagio
                    NovoTrabalhador.areaAtuacao = DadosInfoEstagio.areaAtuacao
                    NovoTrabalhador.nrApol = DadosInfoEstagio.nrApol
                    ' dtPrevTerm is the expected end date stored in
                    ' TrabalhadorEstagio.DataPrevTerm.
                    NovoTrabalhador.dtPrevTerm = DadosInfoEstagio.dtPrevTerm

                    'Atribuição de InfoInstEnsino
                    Dim DadosInfoInstEnsino = ListaInfoInstEnsino.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).DefaultIfEmpty(New S2300Mapping).FirstOrDefault
                    ' The institution fields come from the same TrabalhadorEstagio row as the
                    ' internship fields above, because both queries share joins and filters.
                    NovoTrabalhador.cnpjInstEnsino_instEnsino = DadosInfoInstEnsino.cnpjInstEnsino_instEnsino
                    NovoTrabalhador.nmRazao_instEnsino = DadosInfoInstEnsino.nmRazao_instEnsino
                    NovoTrabalhador.dscLograd_instEnsino = DadosInfoInstEnsino.dscLograd_instEnsino
                    NovoTrabalhador.nrLograd_instEnsino = DadosInfoInstEnsino.nrLograd_instEnsino
                    NovoTrabalhador.bairro_instEnsino = DadosInfoInstEnsino.bairro_instEnsino
                    NovoTrabalhador.cep_instEnsino = DadosInfoInstEnsino.cep_instEnsino
                    NovoTrabalhador.codMunic_instEnsino = DadosInfoInstEnsino.codMunic_instEnsino
                    NovoTrabalhador.uf_instEnsino = DadosInfoInstEnsino.uf_instEnsino

                    'Atribuição de infoAgenteIteg
                    Dim DadosInfoAgenteInteg = ListaInfoAgenteInteg.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).DefaultIfEmpty(New S2300Mapping).FirstOrDefault
                    ' cnpjAgntInteg_ageIntegracao is Nothing for workers with no internship row or
                    ' no CNPJAg value.
                    NovoTrabalhador.cnpjAgntInteg_ageIntegracao = DadosInfoAgenteInteg.cnpjAgntInteg_ageIntegracao

                    'Atribuição de SupervidorEstagio
                    Dim DadosSupervisorEstagio = ListaSupervisorEstagio.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).DefaultIfEmpty(New S2300Mapping).FirstOrDefault
                    ' cpfSupervisor is Nothing for workers with no internship row or no CPFSup
                    ' value.
                    NovoTrabalhador.cpfSupervisor = DadosSupervisorEstagio.cpfSupervisor

                    ' VB And does not short-circuit, so the Where/Count runs even when
                    ' TipoAmbiente is not 1. The absence data is copied only when TipoAmbiente is
                    ' 1 and the worker has at least one qualifying absence.
                    If TipoAmbiente = 1 And ListaMudCateg.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).Count > 0 Then
                        'Atribuição de infoMudCateg
                        Dim DadosinfoTerm As Date? = ListaMudCateg.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).DefaultIfEmpty(New S2300Mapping).FirstOrDefault.dtIniAfast
                        ' The value is assigned only when present, so the field otherwise keeps
                        ' the default of a new S2300Mapping.
                        If Not IsNothing(DadosinfoTerm) Then NovoTrabalhador.dtIniAfast = DadosinfoTerm

                        ' ListaMudCateg is ordered by worker and then INICIO, so the first match
                        ' is the worker's earliest qualifying absence. dtIniAfast and codMotAfast
                        ' therefore come from the same row. The enclosing If already checked that
                        ' a match exists, so the DefaultIfEmpty fallback is not reached here.
                        Dim DadosCodMot As String = ListaMudCateg.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).DefaultIfEmpty(New S2300Mapping).FirstOrDefault.codMotAfast

                        ' A null or empty motive code leaves codMotAfast at the default of the new
                        ' S2300Mapping. A padded code such as '03' is copied as is.
                        If Not String.IsNullOrEmpty(DadosCodMot) Then NovoTrabalhador.codMotAfast = DadosCodMot
                    End If

                    ' The LEFT JOIN combined with DELETADO IS NULL keeps workers that have no
                    ' TrabalhadorEstagio row at all. The count is zero only when every matching
                    ' internship row is marked deleted, or when the worker has no AFPAI07 row for
                    ' the month. Anyone else gets the employer CNPJ as the work place.
                    Dim countLocalTrabGeral As Integer = ListaLocalTrabGeral.Where(Function(a) a.IDTrabalhador.Equals(Item.IDTrabalhador)).Count
                    ' For example, a worker with one AFPAI07 row for the month and no internship
                    ' row gives a count of 1 and receives the work-place fields. A worker whose
                    ' only internship rows are all marked deleted gives 0 and keeps the defaults.
                    If countLocalTrabGeral > 0 Then
                        'Atribuição localTrabGeral
                        NovoTrabalhador.localTrabGeral_tpInsc = 1
                        ' tpInsc 1 is paired with the employer's CNPJ from CNPJEmpregador, so
                        ' every worker filled here shares the same work-place number.
                        NovoTrabalhador.localTrabGeral_nrInsc = CNPJEmpregador
                    End If
                    ' Records are added in the order of ListaTrabalhador, which the worker query
                    ' sorted by AFPAI09.ID.
                    lista.Add(NovoTrabalhador)

                Next

                ' Returning inside Using still disposes the connection, and every query has
                ' already been materialized with ToList, so the list does not depend on the open
                ' connection.
                Return lista

            End Using
        Catch ex As System.Exception
            ' The full exception text, including the stack, is shown to the user.
            MsgBox(ex.ToString)
            ' A new empty list is returned on each failure. Nothing built before the exception,
            ' including the partly filled lista, reaches the caller.
            Dim logError As New List(Of S2300Mapping)
            ' The empty list comes back only after the message box is closed, because MsgBox
            ' blocks until the user dismisses it.
            Return logError
        End Try
    End Function
End Class
