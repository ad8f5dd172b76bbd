' Builds one S2306Mapping per worker for the month held in the class's Ano and Mes, starting from
' a driver query over AFPAI07 joined to AFPAI09 and filling the remaining fields from a series of
' side queries. Every query runs through Dapper on the same SqlConnection with the same @Ano/@Mes
' parameter object, and each result is materialized with ToList before any merging starts. The
' loop then joins the side lists to the driver rows in memory on IDTrabalhador, taking the first
' matching row or a default-built object when none matches. Any exception is shown in a message
' box and the method returns Nothing instead of a list.
Imports Dapper
Imports System.Data.SqlClient

Partial Public Class S2306Business

    ''' <summary>
    ''' Returns items in the driver query's ID order. The list is empty when no worker passes the
    ''' driver filters, and the method returns Nothing after any error, so callers must tell those
    ''' two results apart.
    ''' </summary>
    Public Function ListFolha() As List(Of S2306Mapping)
        ' The Try also covers creating the connection, so a failure to obtain it ends in the same
        ' message box and Nothing result as a failed query.
        Try
            ' Using disposes the connection on the normal Return and also when an exception leaves
            ' the block, before the Catch runs. Dapper opens a closed connection for each Query
            ' call and closes it again, so there is no explicit Open.
            Using dbClass As SqlConnection = New Connection().banco

                ' Filled only by the merge loop below, so it is returned empty when the driver
                ' query yields no rows.
                Dim objlist As New List(Of S2306Mapping)
                ' Dapper binds @Ano and @Mes from these property names, so they must match the
                ' placeholders. The same object is passed to every query, so all of them read the
                ' same year and month.
                Dim parametros = New With {Key .Ano = Ano, Key .Mes = Mes}

                ' Driver query: its rows decide which workers appear in the result. A row must
                ' have no dismissal date, ATIVID other than 1, a category in the listed set,
                ' NaoGerarEsocial = 0 and a TIPMOVTO in the listed set. The afpai09.ID IS NOT NULL
                ' test drops rows without an AFPAI09 match, so the LEFT JOIN behaves as an inner
                ' join. A worker with two qualifying AFPAI07 rows in the month yields two output
                ' items.
                Dim sql As String = "SELECT AFPAI09.ID AS IDTrabalhador, afpai09.CPF AS cpf, afpai09.NOME as nmTrab, afpai07.CategoriaEsocial AS codCateg " &
                                    "FROM AFPAI07 " &
                                    "LEFT JOIN AFPAI09 " &
                                        "ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                    "WHERE( AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND ( AFPAI07.DTDEMISSAO IS NULL) AND afpai07.ATIVID <> 1 ) AND " &
                                    "( afpai07.CategoriaEsocial IN ( 201, 202, 304, 305, 308, 401, 410, 721, 722, 723, 731, 734, 738, 761, 771, 901, 902 ) )  " &
                                    "and AFPAI07.NaoGerarEsocial = 0 and AFPAI07.TIPMOVTO in (1,2,8,13,20,22) and afpai09.ID is not null " &
                                    "ORDER BY AFPAI09.ID"

                ' Dapper fills properties whose names match the column aliases, so an alias edited
                ' here must stay in step with the S2306Mapping property name.
                Dim lista = dbClass.Query(Of S2306Mapping)(sql, parametros).ToList

                ' matricula is the CHAPA text, a hyphen, and the current CodigoEstabelecimento
                ' text, which is written into the SQL string when the string is built. For
                ' example, CHAPA 150 with CodigoEstabelecimento "3" gives "150-3". natAtividade 0
                ' becomes NULL. The AFPAI06 join adds no column, but it repeats a worker's row
                ' when several AFPAI06 rows match. With no ORDER BY, the row the loop takes as
                ' first for an ID is whatever order the server returns.
                Dim sql1 As String = "SELECT AFPAI09.ID AS IDTrabalhador, cast(AFPAI07.CHAPA as nvarchar(255)) + '-" & CodigoEstabelecimento & "' AS matricula, CASE WHEN TrabalhadorAdmissao.NatAtividade = 0 THEN NULL ELSE TrabalhadorAdmissao.NatAtividade END AS natAtividade " &
                                     "FROM AFPAI07 " &
                                     "LEFT JOIN AFPAI09 " &
                                        "ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                     "LEFT JOIN AFPAI06 " &
                                        "ON AFPAI07.CODEMP = AFPAI06.CODEMP AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA AND AFPAI07.ANO = AFPAI06.ANO AND AFPAI07.MES = AFPAI06.MES AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN " &
                                     "LEFT JOIN TrabalhadorAdmissao " &
                                        "ON TrabalhadorAdmissao.CODEMP = AFPAI07.CODEMP AND TrabalhadorAdmissao.CODFIRMA = AFPAI07.CODFIRMA AND TrabalhadorAdmissao.CHAPA = AFPAI07.CHAPA " &
                                     "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"
                ' From these rows the loop reads only matricula and natAtividade, matched on
                ' IDTrabalhador.
                Dim lista1 = dbClass.Query(Of S2306Mapping)(sql1, parametros).ToList


                ' Although LOTACAOAGP is LEFT JOINed, the FuncaoAtual = 1 test in WHERE drops
                ' workers with no matching type-1 row. Those workers get the default nmCargo and
                ' CBOCargo in the loop. Ordering by CHAPA only affects which duplicate the loop
                ' treats as first.
                Dim sql2 As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.CHAPA AS Matricula, AFPAI09.NOME AS Nome, AFPAI06.DESCRICAO AS nmCargo, AFPAI06.CBO AS CBOCargo, LOTACAOAGP.DTEXERCICIO AS dtIngrCargo " &
                                     "FROM AFPAI07 " &
                                     "LEFT JOIN AFPAI09 " &
                                        "ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                     "LEFT JOIN AFPAI06 " &
                                        "ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO " &
                                     "LEFT JOIN LOTACAOAGP " &
                                        "ON AFPAI07.CODEMP = LOTACAOAGP.CODEMP AND AFPAI07.CODFIRMA = LOTACAOAGP.CODFIRMA AND AFPAI07.CHAPA = LOTACAOAGP.CHAPA AND LOTACAOAGP.TPREGISTRO = 1 " &
                                     "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.ATIVID <> 1 and LOTACAOAGP.FuncaoAtual = 1 and afpai09.ID is not null " &
                                     "ORDER BY AFPAI07.CHAPA"
                ' This list is mapped into S2300InfoContatoAux, so the fallbacks for its lookups
                ' below construct that type.
                Dim lista2 = dbClass.Query(Of S2300InfoContatoAux)(sql2, parametros).ToList

                ' The AFPAI06 join has no CODFUN term, so every function row of the company, firm
                ' and month pairs with the worker. The LOTACAOAGP join then keeps only the pair
                ' whose CODFUN equals LOTACAOAGP.FUNCAO, and FuncaoComissaoAtual = 1 keeps the
                ' current commissioned one. For example, with functions 10, 20 and 30 for the
                ' month and a current commission row for FUNCAO 20, only function 20's description
                ' and CBO remain. DISTINCT collapses repeats caused by several matching LOTACAOAGP
                ' rows.
                Dim sql3 As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI07.CHAPA, AFPAI06.DESCRICAO AS nmFuncao, AFPAI06.CBO AS CBOFuncao " &
                                    "FROM AFPAI07 " &
                                    "LEFT JOIN AFPAI09 " &
                                        "ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                    "LEFT JOIN AFPAI06 " &
                                        "ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES " &
                                    "LEFT JOIN LOTACAOAGP " &
                                        "ON AFPAI06.CODEMP = LOTACAOAGP.CODEMP AND AFPAI06.CODFIRMA = LOTACAOAGP.CODFIRMA AND AFPAI07.CHAPA = LOTACAOAGP.CHAPA AND AFPAI06.CODFUN = LOTACAOAGP.FUNCAO " &
                                    "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.ATIVID <> 1 AND LOTACAOAGP.FuncaoComissaoAtual = 1 and afpai09.ID is not null " &
                                    "ORDER BY AFPAI07.CHAPA"
                Dim lista3 = dbClass.Query(Of S2300InfoContatoAux)(sql3, parametros).ToList



                ' TIPSAL is recoded: 1 becomes 5, 2 becomes 4, 3 and 4 both become 2, 5 becomes 1,
                ' and any other value passes through, so 7 stays 7. The cast to decimal(14,2)
                ' rounds to two places, turning 1500.456 into 1500.46. A salary with more than 12
                ' integer digits raises an overflow error that lands in the Catch.
                Dim sql4 As String = "SELECT AFPAI09.ID AS IDTrabalhador, afpai07.CHAPA as matricula, cast(afpai07.SALARIO as decimal(14,2)) as vrSalFx, " &
                                    "CASE WHEN afpai07.TIPSAL = 1 THEN 5 " &
                                        "WHEN afpai07.TIPSAL = 2 THEN 4 " &
                                        "WHEN afpai07.TIPSAL = 3 THEN 2 " &
                                        "WHEN afpai07.TIPSAL = 4 THEN 2 " &
                                        "WHEN afpai07.TIPSAL = 5 THEN 1 " &
                                        "ELSE afpai07.TIPSAL " &
                                    "END as undSalFixo, afpai07.DescricaoTarefa as dscSalVar " &
                                    "FROM AFPAI07 " &
                                    "LEFT JOIN AFPAI09 " &
                                        "ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                    "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null"
                ' Only the month and the AFPAI09 match filter these rows, so every driver worker
                ' normally finds salary data here.
                Dim lista4 = dbClass.Query(Of S2306Mapping)(sql4, parametros).ToList

                Dim sql5 As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.CHAPA AS matricula, AFPAI07.DTFGTS " &
                                "FROM AFPAI07 " &
                                "LEFT JOIN AFPAI09 " &
                                    "ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes and afpai09.ID is not null " &
                                "ORDER BY AFPAI09.ID "
                Dim lista5 = dbClass.Query(Of S2306Mapping)(sql5, parametros).ToList

                ' The INNER JOIN keeps only category 401 workers who have a TrabalhadorSindicato
                ' row not marked deleted. tpInsc is derived from the character length of CNPJ: 11
                ' gives 1, 14 gives 2, and any other length or NULL gives NULL. A value stored
                ' with punctuation, 18 characters long, therefore yields NULL.
                Dim sql8 As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.CategoriaEsocial AS categOrig_infoDirigenteSindical, " &
                                    "CASE WHEN len( CadSindicato.CNPJ) = 11 THEN 1 " &
                                    "WHEN len( CadSindicato.CNPJ ) = 14 THEN 2 ELSE NULL END AS tpInsc_infoDirigenteSindical, " &
                                    "CadSindicato.CNPJ AS nrInsc_infoDirigenteSindical, TrabalhadorSindicato.DATAFILIACAO AS dtAdmOrig_infoDirigenteSindical, " &
                                    "AFPAI07.CHAPA AS matricOrig_infoDirigenteSindical, AFPAI06.Regime AS tpRegTrab_infoDirigenteSindical, " &
                                    "AFPAI07.TIPOPREV AS tpRegPrev_infoDirigenteSindical " &
                                    "FROM AFPAI07 " &
                                    "LEFT JOIN AFPAI09 " &
                                        "ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                    "LEFT JOIN TrabalhadorAdmissao " &
                                        "ON TrabalhadorAdmissao.CODEMP = AFPAI07.CODEMP AND TrabalhadorAdmissao.CODFIRMA = AFPAI07.CODFIRMA AND TrabalhadorAdmissao.CHAPA = AFPAI09.CHAPA " &
                                    "INNER JOIN TrabalhadorSindicato " &
                                        "ON TrabalhadorSindicato.CODEMP = AFPAI09.CODEMP AND TrabalhadorSindicato.CODFIRMA = AFPAI09.CODFIRMA AND TrabalhadorSindicato.CHAPA = AFPAI09.CHAPA " &
                                    "LEFT JOIN CadSindicato " &
                                        "ON CadSindicato.Codigo = TrabalhadorSindicato.IDCADSINDICATO " &
                                    "LEFT JOIN AFPAI06 " &
                                        "ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ano = AFPAI07.ano AND AFPAI06.mes = AFPAI07.mes AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN " &
                                    "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND TrabalhadorSindicato.DELETADO IS NULL and afpai07.categoriaEsocial = 401 and afpai09.ID is not null"
                ' A worker with more than one live union link returns several rows here, and the
                ' loop uses only the first.
                Dim lista8 = dbClass.Query(Of S2306Mapping)(sql8, parametros).ToList

                ' TPREGISTRO = 2 sits in the join, but SITUACAO = 3 sits in WHERE, so only workers
                ' with a type-2 LOTACAOAGP row in situation 3 come back. Category 410 is excluded
                ' here even though the driver query accepts it.
                Dim sql9 As String = "SELECT AFPAI09.ID AS IDTrabalhador, LOTACAOAGP.id AS IDLotacao, AFPAI07.CategoriaEsocial AS categOrig, LOTACAOAGP.cnpjCess AS cnpjCednt, LOTACAOAGP.matricCed AS matricCed, LOTACAOAGP.dtAdmCed AS dtAdmCed, " &
                                    "AFpai06.Regime AS tpRegTrab, AFPAI07.TIPOPREV AS tpRegPrev_infoTrabCedido " &
                                    "FROM AFPAI07 " &
                                    "LEFT JOIN AFPAI09 " &
                                        "ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                    "LEFT JOIN AFPAI06 " &
                                        "ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO " &
                                    "LEFT JOIN LOTACAOAGP " &
                                        "ON AFPAI07.CODEMP = LOTACAOAGP.CODEMP AND AFPAI07.CODFIRMA = LOTACAOAGP.CODFIRMA AND AFPAI07.CHAPA = LOTACAOAGP.CHAPA AND LOTACAOAGP.TPREGISTRO = 2 " &
                                    "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.ATIVID <> 1 AND LOTACAOAGP.SITUACAO = 3 AND AFPAI07.CategoriaEsocial <> 410 and afpai09.ID is not null " &
                                    "ORDER BY AFPAI09.ID"
                Dim lista9 = dbClass.Query(Of S2306Mapping)(sql9, parametros).ToList

                ' The CASE maps 1 to 'S' and 0 to 'N'. Because WHERE keeps only indRemunCargo = 1
                ' and category 304, every returned row carries 'S'. Workers without such a row get
                ' the default from a new S2306Mapping in the loop.
                Dim sql10 As String = "SELECT AFPAI09.ID AS IDTrabalhador, LOTACAOAGP.id AS IDLotacao, " &
                                    "CASE WHEN LOTACAOAGP.indRemunCargo = 1 THEN 'S' WHEN LOTACAOAGP.indRemunCargo = 0 THEN 'N' ELSE NULL END as indRemunCargo_infoMandElet, " &
                                    "AFpai06.Regime AS tpRegTrab, AFPAI07.TIPOPREV AS tpRegPrev_infoMandElet " &
                                    "FROM AFPAI07 " &
                                    "LEFT JOIN AFPAI09 " &
                                        "ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                    "LEFT JOIN AFPAI06 " &
                                        "ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO " &
                                    "LEFT JOIN LOTACAOAGP " &
                                        "ON AFPAI07.CODEMP = LOTACAOAGP.CODEMP AND AFPAI07.CODFIRMA = LOTACAOAGP.CODFIRMA AND AFPAI07.CHAPA = LOTACAOAGP.CHAPA AND LOTACAOAGP.TPREGISTRO = 1 " &
                                    "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.ATIVID <> 1 and indRemunCargo = 1 and AFPAI07.categoriaEsocial = 304 and afpai09.ID is not null " &
                                    "ORDER BY AFPAI09.ID"
                Dim lista10 = dbClass.Query(Of S2306Mapping)(sql10, parametros).ToList

                ' The TrabalhadorEstagio columns are NULL for a worker with no internship row,
                ' including DELETADO, so that worker still passes the DELETADO IS NULL test and
                ' returns NULL fields. A worker whose only internship rows are marked deleted
                ' drops out. The same holds for the next three queries.
                Dim sql11 As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.chapa as matricula, " &
                                        "TrabalhadorEstagio.NaturezaEst as natEstagio, TrabalhadorEstagio.nivelEst as nivEstagio, " &
                                        "TrabalhadorEstagio.AreaAtu as areaAtuacao, TrabalhadorEstagio.NumeroApol as nrApol, " &
                                        "TrabalhadorEstagio.DataPrevTerm as dtPrevTerm " &
                                    "FROM AFPAI07 " &
                                        "LEFT JOIN AFPAI09 " &
                                            "ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                        "LEFT JOIN TrabalhadorEstagio " &
                                            "ON AFPAI07.CODEMP = TrabalhadorEstagio.CODEMP and TrabalhadorEstagio.CODFIRMA = AFPAI07.CODFIRMA and TrabalhadorEstagio.CHAPA = AFPAI07.CHAPA " &
                                    "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND TrabalhadorEstagio.DELETADO IS NULL and afpai09.ID is not null"
                Dim lista11 = dbClass.Query(Of S2306Mapping)(sql11, parametros).ToList

                ' Each non-deleted internship row of a worker produces one row here, and the loop
                ' keeps the first.
                Dim sql12 As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.chapa as matricula, TrabalhadorEstagio.CNPJEns as cnpjInstEnsino_instEnsino, " &
                                      "TrabalhadorEstagio.RazaoEns as nmRazao_instEnsino, TrabalhadorEstagio.EnderecoEns as dscLograd_instEnsino, " &
                                      "TrabalhadorEstagio.NumeroEns as nrLograd_instEnsino, TrabalhadorEstagio.BairroEns as bairro_instEnsino, " &
                                      "TrabalhadorEstagio.CEPEns as cep_instEnsino, TrabalhadorEstagio.codmunEns as codMunic_instEnsino, " &
                                      "TrabalhadorEstagio.UFEns as uf_instEnsino " &
                                      "FROM AFPAI07 " &
                                          "LEFT JOIN AFPAI09 " &
                                              "ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                          "LEFT JOIN TrabalhadorEstagio " &
                                              "ON AFPAI07.CODEMP = TrabalhadorEstagio.CODEMP and TrabalhadorEstagio.CODFIRMA = AFPAI07.CODFIRMA and TrabalhadorEstagio.CHAPA = AFPAI07.CHAPA " &
                                    "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND TrabalhadorEstagio.DELETADO IS NULL and afpai09.ID is not null"
                Dim lista12 = dbClass.Query(Of S2306Mapping)(sql12, parametros).ToList

                Dim sql13 As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.chapa as matricula, TrabalhadorEstagio.CNPJAg as cnpjAgntInteg_ageIntegracao " &
                                      "FROM AFPAI07 " &
                                          "LEFT JOIN AFPAI09 " &
                                              "ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                          "LEFT JOIN TrabalhadorEstagio " &
                                              "ON AFPAI07.CODEMP = TrabalhadorEstagio.CODEMP and TrabalhadorEstagio.CODFIRMA = AFPAI07.CODFIRMA and TrabalhadorEstagio.CHAPA = AFPAI07.CHAPA " &
                                    "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND TrabalhadorEstagio.DELETADO IS NULL and afpai09.ID is not null"
                Dim lista13 = dbClass.Query(Of S2306Mapping)(sql13, parametros).ToList

                Dim sql14 As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.chapa as matricula, TrabalhadorEstagio.CPFSup as cpfSupervisor " &
                                      "FROM AFPAI07 " &
                                          "LEFT JOIN AFPAI09 " &
                                              "ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                                          "LEFT JOIN TrabalhadorEstagio " &
                                              "ON AFPAI07.CODEMP = TrabalhadorEstagio.CODEMP and TrabalhadorEstagio.CODFIRMA = AFPAI07.CODFIRMA and TrabalhadorEstagio.CHAPA = AFPAI07.CHAPA " &
                                    "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND TrabalhadorEstagio.DELETADO IS NULL and afpai09.ID is not null"
                Dim lista14 = dbClass.Query(Of S2306Mapping)(sql14, parametros).ToList

                ' Each driver row becomes one output item. Every property lookup below scans its
                ' whole side list again, so work grows with driver rows times side-list size,
                ' multiplied by the number of properties read from that list.
                For Each itens In lista
                    Dim itemS2300 As New S2306Mapping
                    ' Worker identity and name come straight from the driver row, so they are
                    ' never defaulted.
                    itemS2300.IDTrabalhador = itens.IDTrabalhador
                    itemS2300.Cpf = itens.Cpf
                    itemS2300.nmTrab = itens.nmTrab
                    ' DefaultIfEmpty(New ...) supplies a fresh instance when a list has no row for
                    ' the worker, so the property read gets that type's default instead of failing
                    ' on Nothing. If a list holds two or more rows for the same ID, the first is
                    ' taken.
                    itemS2300.matricula = (From a In lista1
                                           Where a.IDTrabalhador = itens.IDTrabalhador
                                           Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.matricula
                    ' The category is taken from the driver row, not from any side query.
                    itemS2300.codCateg = itens.codCateg
                    ' Same filter and list order as the matricula lookup, so both values come from
                    ' the same lista1 row.
                    itemS2300.natAtividade = (From a In lista1
                                              Where a.IDTrabalhador = itens.IDTrabalhador
                                              Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.natAtividade
                    ' With no lista2 row for the worker, this reads the default nmCargo of a new
                    ' S2300InfoContatoAux.
                    itemS2300.nmCargo = (From a In lista2
                                         Where a.IDTrabalhador = itens.IDTrabalhador
                                         Select a).DefaultIfEmpty(New S2300InfoContatoAux).FirstOrDefault.nmCargo
                    itemS2300.CBOCargo = (From a In lista2
                                          Where a.IDTrabalhador = itens.IDTrabalhador
                                          Select a).DefaultIfEmpty(New S2300InfoContatoAux).FirstOrDefault.CBOCargo
                    ' Only workers with a current commissioned function in lista3 get non-default
                    ' nmFuncao and CBOFuncao.
                    itemS2300.nmFuncao = (From a In lista3
                                          Where a.IDTrabalhador = itens.IDTrabalhador
                                          Select a).DefaultIfEmpty(New S2300InfoContatoAux).FirstOrDefault.nmFuncao
                    itemS2300.CBOFuncao = (From a In lista3
                                           Where a.IDTrabalhador = itens.IDTrabalhador
                                           Select a).DefaultIfEmpty(New S2300InfoContatoAux).FirstOrDefault.CBOFuncao
                    ' The three salary fields use the same filter on lista4, so they always
                    ' describe one row.
                    itemS2300.vrSalFx = (From a In lista4
                                         Where a.IDTrabalhador = itens.IDTrabalhador
                                         Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.vrSalFx
                    itemS2300.undSalFixo = (From a In lista4
                                            Where a.IDTrabalhador = itens.IDTrabalhador
                                            Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.undSalFixo
                    itemS2300.dscSalVar = (From a In lista4
                                           Where a.IDTrabalhador = itens.IDTrabalhador
                                           Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.dscSalVar


                    ' Only category 401 workers with a live union link find a row here. Every
                    ' other worker keeps the default value.
                    itemS2300.tpRegPrev_infoDirigenteSindical = (From a In lista8
                                                                 Where a.IDTrabalhador = itens.IDTrabalhador
                                                                 Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.tpRegPrev_infoDirigenteSindical

                    ' Filled only for workers that matched the situation-3, type-2 LOTACAOAGP
                    ' query. Category 410 workers always get the default.
                    itemS2300.tpRegPrev_infoTrabCedido = (From a In lista9
                                                          Where a.IDTrabalhador = itens.IDTrabalhador
                                                          Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.tpRegPrev_infoTrabCedido
                    ' The value is either 'S' from lista10 or the default of a new S2306Mapping.
                    itemS2300.indRemunCargo_infoMandElet = (From a In lista10
                                                            Where a.IDTrabalhador = itens.IDTrabalhador
                                                            Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.indRemunCargo_infoMandElet
                    itemS2300.tpRegPrev_infoMandElet = (From a In lista10
                                                        Where a.IDTrabalhador = itens.IDTrabalhador
                                                        Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.tpRegPrev_infoMandElet


                    ' The five internship fields share one filter on lista11 and therefore come
                    ' from the same row, or all from defaults.
                    itemS2300.natEstagio = (From a In lista11
                                            Where a.IDTrabalhador = itens.IDTrabalhador
                                            Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.natEstagio
                    itemS2300.nivEstagio = (From a In lista11
                                            Where a.IDTrabalhador = itens.IDTrabalhador
                                            Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.nivEstagio
                    itemS2300.areaAtuacao = (From a In lista11
                                             Where a.IDTrabalhador = itens.IDTrabalhador
                                             Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.areaAtuacao
                    itemS2300.nrApol = (From a In lista11
                                        Where a.IDTrabalhador = itens.IDTrabalhador
                                        Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.nrApol
                    itemS2300.dtPrevTerm = (From a In lista11
                                            Where a.IDTrabalhador = itens.IDTrabalhador
                                            Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.dtPrevTerm

                    ' The eight school fields are read from the same first lista12 row, so one
                    ' school's data is never mixed with another's.
                    itemS2300.cnpjInstEnsino_instEnsino = (From a In lista12
                                                           Where a.IDTrabalhador = itens.IDTrabalhador
                                                           Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.cnpjInstEnsino_instEnsino
                    itemS2300.nmRazao_instEnsino = (From a In lista12
                                                    Where a.IDTrabalhador = itens.IDTrabalhador
                                                    Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.nmRazao_instEnsino
                    itemS2300.dscLograd_instEnsino = (From a In lista12
                                                      Where a.IDTrabalhador = itens.IDTrabalhador
                                                      Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.dscLograd_instEnsino
                    itemS2300.nrLograd_instEnsino = (From a In lista12
                                                     Where a.IDTrabalhador = itens.IDTrabalhador
                                                     Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.nrLograd_instEnsino
                    itemS2300.bairro_instEnsino = (From a In lista12
                                                   Where a.IDTrabalhador = itens.IDTrabalhador
                                                   Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.bairro_instEnsino
                    itemS2300.cep_instEnsino = (From a In lista12
                                                Where a.IDTrabalhador = itens.IDTrabalhador
                                                Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.cep_instEnsino
                    itemS2300.codMunic_instEnsino = (From a In lista12
                                                     Where a.IDTrabalhador = itens.IDTrabalhador
                                                     Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.codMunic_instEnsino
                    itemS2300.uf_instEnsino = (From a In lista12
                                               Where a.IDTrabalhador = itens.IDTrabalhador
                                               Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.uf_instEnsino


                    ' Workers without a non-deleted internship row get defaults for the agency and
                    ' supervisor fields.
                    itemS2300.cnpjAgntInteg_ageIntegracao = (From a In lista13
                                                             Where a.IDTrabalhador = itens.IDTrabalhador
                                                             Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.cnpjAgntInteg_ageIntegracao
                    itemS2300.cpfSupervisor = (From a In lista14
                                               Where a.IDTrabalhador = itens.IDTrabalhador
                                               Select a).DefaultIfEmpty(New S2306Mapping).FirstOrDefault.cpfSupervisor
                    ' Items are added in driver order, so the list is sorted by IDTrabalhador and
                    ' can repeat an ID.
                    objlist.Add(itemS2300)
                Next

                ' Returning from inside Using disposes the connection before the caller receives
                ' the list.
                Return objlist
            End Using
        Catch ex As Exception
            ' MsgBox shows the full exception text, including the stack trace, and blocks this
            ' thread until the user closes the dialog.
            MsgBox(ex.ToString)
            ' On any failure the caller receives Nothing rather than a partial list, even if some
            ' queries had already succeeded.
            Return Nothing
        End Try

    End Function

End Class
