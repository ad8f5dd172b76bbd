' Builds the S1200Mapping records for the year and month held in [Shared], for workers in eSocial
' category 303 with termination reason 10 or category 771. Seven SQL queries run first on one
' connection through Dapper, and each loads a flat list for the whole period. The main loop then
' joins these lists in memory by CPF, worker ID and movement ID into a tree of worker, DmDev,
' establishment, remuneration and rubric items, attaching other-employer pay, indMV and grauExp
' along the way. A worker is returned only when a DmDev was found for it, and any exception is
' shown in a message box and turns the result into an empty list.
Imports BraleLio.ConexaoBd
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S1200Business
    ''' <summary>
    ''' Returns at most one S1200Mapping per row of the worker query. The list is empty both when
    ''' nothing matches and when any step throws, because the Catch below swallows the exception.
    ''' </summary>
    Public Function BuscaCalculoDesligamentoFalecido() As List(Of S1200Mapping)
        Try
            ' The Using block disposes the connection on every exit path, including the Return
            ' inside it and an exception that reaches the Catch.
            Using con As SqlConnection = New Connection().banco
                Dim lista As New List(Of S1200Mapping)
                ' perApur is Ano, a hyphen and the month padded to two digits, so Mes "3" ends the
                ' string in "-03" and a two-digit month is left unchanged.
                Dim perApur As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0"c)

                Dim listaTipoMovimento As List(Of S1200TipoMovimento) = GetTipoMovimento()
                ' Dapper binds these members by name to @Ano, @Mes and @Firma. CInt throws on a
                ' non-numeric value in [Shared], which ends in the Catch and an empty result.
                ' @Firma appears only in the lotação query, and there only as a selected value.
                Dim parametros = New With {.Ano = CInt([Shared].Ano), .Mes = CInt([Shared].Mes), .Firma = CInt([Shared].Firma)}
                'Pegando funcionarios das categorias 303 (desligamento motivo 10) e 771
                Dim listaFuncionariosTabela As New List(Of S1200Mapping)
                ' Worker list that drives the main loop. DISTINCT on CPF and name gives one row
                ' per person, even when several Movimento or AFPAI20 rows join. The IN test on
                ' Movimento.IDTipoCalculo drops rows where that LEFT JOIN found nothing, so it
                ' behaves as an inner join.
                Dim sqlFuncionariosTabela As String = "" +
              "SELECT DISTINCT afpai09.CPF AS cpf, afpai09.nome as nome " +
              "FROM AFPAI07 " +
              "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " +
              "LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.Ano = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES " +
                    "LEFT JOIN AFPAI20 ON AFPAI09.CODEMP = AFPAI20.CODEMP and AFPAI20.CODFIRMA = AFPAI09.CODFIRMA and AFPAI20.ANO = AFPAI07.ANO and AFPAI20.MES = AFPAI07.MES and AFPAI20.CHAPA = AFPAI09.CHAPA " +
              "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes " +
              "AND( Movimento.IDTipoCalculo IN ( 10, 11, 12, 40, 20, 22) ) " +
              "AND AFPAI07.NaoGerarEsocial = 0 " +
              "AND AFPAI07.TIPMOVTO IN ( 1, 2, 8, 13, 20, 22 ) " +
              "AND (( afpai07.ATIVID = 1 AND afpai07.categoriaEsocial = 303 " +
              " AND afpai07.MotivoDesligamentoEsocial = 10 ) or " +
              "(afpai07.ATIVID = 1 AND afpai07.categoriaEsocial = 771)" +
              ")"
                listaFuncionariosTabela = con.Query(Of S1200Mapping)(sqlFuncionariosTabela, parametros).ToList()

                'Pegando remunerações de outras empresas de origem do trabalhador
                Dim sqlRemunOutrEmp As String = "" +
                  "SELECT AFPAI09.cpf, " +
                  "CASE WHEN LEN( tbinssemp.CNPJ) = 14 THEN 1 WHEN LEN( tbinssemp.CNPJ ) = 11 THEN 2 ELSE NULL END AS tpInsc, " +
                  "tbinssemp.CNPJ AS nrInsc, " +
                  "tbinssemp.CATEGORIA AS codCateg, " +
                  "tbinssemp.baseinss AS vlrRemunOE " +
                  "FROM AFPAI07 " +
                  "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " +
                  "INNER JOIN tbinssemp ON AFPAI07.CODEMP = tbinssemp.codemp AND AFPAI07.CODFIRMA = tbinssemp.codfirma AND AFPAI07.ANO = tbinssemp.ANO AND AFPAI07.MES = tbinssemp.MES AND AFPAI07.CHAPA = tbinssemp.chapa " +
                  "WHERE( AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND afpai07.ATIVID = 1 ) " +
                  "AND AFPAI07.CategoriaEsocial NOT IN (301,303,305,307) and tbinssemp.TipoTrabalhador = 1 " +
                  "ORDER BY AFPAI09.ID"
                ' tpInsc is 1 for a 14-character CNPJ, 2 for an 11-character one and NULL
                ' otherwise. Category 303 is excluded here, so a worker picked by the 303 branch
                ' of the first query only matches through another AFPAI07 record with the same
                ' CPF.
                Dim objListRemunOutrEmp As List(Of S1200RemunOutrEmpr) = con.Query(Of S1200RemunOutrEmpr)(sqlRemunOutrEmp, parametros).ToList()

                Dim listaDmDev As List(Of S1200Dmdev)
                ' DmDev candidates are one row per CPF and movement of calculation type 30 or 31.
                ' Movimento is reached through AFPAI20 and ItemESocial, so a movement appears only
                ' when the worker has a payroll line whose item carries the same IDTipoCalculo.
                ' The IN test removes rows where any of those LEFT JOINs failed.
                Dim sqlDMDev As String = "" +
                   "SELECT DISTINCT AFPAI09.CPF AS CPF, " +
                  "Movimento.ID AS ideDmDev, " +
                  "AFPAI09.ID AS IDTrabalhador, " +
                  "AFPAI07.CategoriaEsocial AS codCateg " +
                  "FROM AFPAI07 " +
                  "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " +
                  "LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA " +
                  "LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CodFirma AND AFPAI20.ANO = ItemESocial.Ano AND AFPAI20.MES = ItemESocial.Mes AND AFPAI20.CODVENDES = ItemESocial.CodVendes " +
                  "LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI20.CODEMP AND Movimento.CodFirma = AFPAI20.CODFIRMA AND Movimento.ANO = AFPAI20.ANO AND Movimento.Mes = AFPAI20.MES AND Movimento.MOVTO = AFPAI20.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo " +
                  "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.TIPOPREV = 1 " +
                  "AND( Movimento.IDTipoCalculo IN (30,31))"
                listaDmDev = con.Query(Of S1200Dmdev)(sqlDMDev, parametros).ToList()

                ' The loop below reads only this copy, and its order decides which DmDev each
                ' worker keeps.
                Dim listaComDmDev As New List(Of S1200Dmdev)
                listaComDmDev.AddRange(listaDmDev)
                'Pegando codigo de movimento
                Dim sqlCodMovimento As String = "" +
                     "SELECT DISTINCT AFPAI09.cpf AS cpf, Movimento.id AS ideDmDev, AFPAI09.ID AS IDTrabalhador, AFPAI07.CategoriaEsocial, " +
            "CASE WHEN LEN( AFPAI02.CGC) = 14 THEN 1 ELSE NULL END AS tpInsc, " +
                                             "AFPAI02.CGC AS nrInsc, " +
                                             "@Firma AS codLotacao " +
                                             "FROM AFPAI07 " +
                                             "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " +
                                             "LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI02.codfirma = AFPAI07.CODFIRMA AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES " +
                                             "LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES " +
                                             "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.TIPOPREV = 1 "
                ' In these lotação rows, tpInsc is 1 when the firm's CGC has 14 characters and
                ' NULL otherwise, and codLotacao is the @Firma number itself. Movimento is joined
                ' on company, firm, year and month only, so each worker is paired with every
                ' movement of the period, and the loop narrows this by CPF and ideDmDev. qtdDiasAv
                ' is not selected, so it keeps the default of S1200InfoPerApurIdeEstabLot.
                Dim listaCodMovimento As List(Of S1200InfoPerApurIdeEstabLot) = con.Query(Of S1200InfoPerApurIdeEstabLot)(sqlCodMovimento, parametros).ToList()


                ' matricula is the chapa, a hyphen and [Shared].CodigoEstabelecimento, which is
                ' concatenated into the SQL text as a literal. For example, chapa 15 with code "2"
                ' gives "15-2". The category filter repeats the first query's filter, so these
                ' rows belong to the same workers.
                Dim sqlRemTrib As String = "" +
                                           "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.cpf AS cpf, Movimento.ID AS ideDmDev, " +
                                           "cast( AFPAI09.CHAPA AS nvarchar) + '-" & [Shared].CodigoEstabelecimento & "' AS matricula " +
                                           "FROM AFPAI07 " +
                                           "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " +
                                           "INNER JOIN Movimento ON Movimento.CODEMP = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.MES = AFPAI07.MES " +
                                           "LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA AND Movimento.Movto = AFPAI20.MOVTO " +
                                           "WHERE( AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes ) AND AFPAI07.NaoGerarEsocial = 0 AND " +
                                           "( Movimento.IDTipoCalculo IN (30,31 ) ) " +
                                           "AND (( afpai07.ATIVID = 1 AND afpai07.categoriaEsocial = 303 " +
                                           "AND afpai07.MotivoDesligamentoEsocial = 10 ) or " +
                                           "(afpai07.ATIVID = 1 AND afpai07.categoriaEsocial = 771)" +
                                           ")"
                Dim listaRempTrib As List(Of S1200RemunPerApur) = con.Query(Of S1200RemunPerApur)(sqlRemTrib, parametros).ToList()


                ' This remuneration list is scanned once for every lotação entry built in the
                ' loop.
                Dim listaTotalCodmovimento As New List(Of S1200RemunPerApur)
                listaTotalCodmovimento.AddRange(listaRempTrib)

                ' Rubric lines come only from type 30 and 31 movements with a positive value.
                ' HVENDES feeds both qtdRubr and fatorRubr, indApurIR is the constant 0, and
                ' categoria comes from AFPAI07.CATEGORIA, not CategoriaEsocial. Ordering by worker
                ' ID and then CodRubr decides which duplicate the codRubr branch keeps: the first
                ' one in this order.
                Dim sqlItensRemun As String = "" +
                      "SELECT AFPAI09.ID AS IDTrabalhador, " +
       "AFPAI20.CHAPA, " +
       "Movimento.ID AS ideDmDev, " +
       "Movimento.IDTipoCalculo, " +
       "ItemESocial.CodRubr, " +
       "ItemESocial.CodVendes AS ideTabRubr, " +
       "AFPAI20.HVENDES AS qtdRubr, " +
       "AFPAI20.HVENDES AS fatorRubr, " +
       "AFPAI20.VALVENDES AS vrRubr, " +
       "0 AS indApurIR, " +
       "afpai07.CATEGORIA AS categoria, " +
       "ItemESocial.CodIncFGTS " +
       "FROM AFPAI07 " +
       "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " +
                      "LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA " +
                      "LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CodFirma AND AFPAI20.ANO = ItemESocial.Ano AND AFPAI20.MES = ItemESocial.Mes AND AFPAI20.CODVENDES = ItemESocial.CodVendes " +
                      "LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI20.CODEMP AND Movimento.CodFirma = AFPAI20.CODFIRMA AND Movimento.ANO = AFPAI20.ANO AND Movimento.Mes = AFPAI20.MES AND Movimento.MOVTO = AFPAI20.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo " +
                      "WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.TIPOPREV = 1 AND( Movimento.IDTipoCalculo IN ( 30,31)) AND AFPAI20.VALVENDES > 0 " +
                      "ORDER BY AFPAI09.ID, ItemESocial.CodRubr"

                Dim cod As List(Of S1200InfoPerApurItensRemun) = con.Query(Of S1200InfoPerApurItensRemun)(sqlItensRemun, parametros).ToList()

                ' The items of every worker sit in this one list, and the uniqueness test below
                ' counts codRubr over all of it, not per worker.
                Dim listaGeralItensRemun As New List(Of S1200InfoPerApurItensRemun)
                listaGeralItensRemun.AddRange(cod)
                ' OCORRENCIA '00', '01' or '05' gives grauExp 1, '02' or '06' gives 2, '03' or
                ' '07' gives 3, '04' or '08' gives 4, and anything else gives NULL. Movimento is
                ' joined on the period only, so each worker gets a row for every movement of the
                ' period. DISTINCT collapses the rows multiplied by the AFPAI12 and AFPAI16 joins.
                Dim sqlGrauExp As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.CHAPA, Movimento.id AS ideDmDev, " +
       "CASE WHEN AFPAI07.OCORRENCIA = '00' OR AFPAI07.OCORRENCIA = '01' OR AFPAI07.OCORRENCIA = '05' THEN 1 " +
       "WHEN AFPAI07.OCORRENCIA = '02' OR AFPAI07.OCORRENCIA = '06' THEN 2 WHEN AFPAI07.OCORRENCIA = '03' OR AFPAI07.OCORRENCIA = '07' THEN 3 WHEN AFPAI07.OCORRENCIA = '04' OR AFPAI07.OCORRENCIA = '08' THEN 4 ELSE NULL END AS grauExp " +
       "FROM AFPAI07 " +
       "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " +
       "LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CODFIRMA = AFPAI02.CODFIRMA AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES " +
       "LEFT JOIN AFPAI12 ON AFPAI07.CODEMP = AFPAI12.CODEMP AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA AND AFPAI07.ANO = AFPAI12.ANO AND AFPAI07.MES = AFPAI12.MES AND AFPAI07.CHAPA = AFPAI12.CHAPA " +
       "LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA " +
       "left JOIN ItemESocial ON AFPAI12.CODEMP = ItemESocial.CodEmp AND AFPAI12.CODFIRMA = ItemESocial.CodFirma AND AFPAI12.ANO = ItemESocial.Ano AND AFPAI12.MES = ItemESocial.Mes AND AFPAI12.CODVENDES = ItemESocial.CodVendes " +
       "AND AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes " +
       "INNER JOIN Movimento ON Movimento.CodEmp = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.Mes = AFPAI07.MES " +
       "WHERE( AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes) " +
       "AND AFPAI07.TIPOPREV = 1 ORDER BY AFPAI09.ID"
                ' The lookup near the end of the loop expects at most one row here per worker ID
                ' and movement.
                Dim listaGrauExp As List(Of S1200RemunPerApur) = con.Query(Of S1200RemunPerApur)(sqlGrauExp, parametros).ToList()

                ' Every level below is built by linear scans of the preloaded lists, so the work
                ' grows with the product of their sizes.
                For Each itemTabelalista As S1200Mapping In listaFuncionariosTabela
                    Dim itemsiTorelatorio As New S1200Mapping()
                    itemsiTorelatorio.cpf = itemTabelalista.cpf
                    itemsiTorelatorio.nome = itemTabelalista.nome
                    itemsiTorelatorio.indApuracao = 1
                    itemsiTorelatorio.perApur = perApur
                    itemsiTorelatorio.observacao = "Calculo Recisorio Para Categoria Esocial 301 e 771"
                    ' RetornaIndMvFuncionario is called once per worker, by CPF. Other-employer
                    ' pay is attached only when the IntegerToString form of its result is not
                    ' empty. Otherwise listaRemunOutrEmpr keeps whatever a new S1200Mapping holds.
                    itemsiTorelatorio.indMV = RetornaIndMvFuncionario(itemTabelalista.cpf)
                    'Adicionando remunerações recebidas de outras empresas em que o trabalhador esteve vinculado
                    If Not String.IsNullOrEmpty(itemsiTorelatorio.indMV.IntegerToString) Then
                        ' Fresh objects are copied from the matching rows, and cpf is not carried
                        ' into them.
                        Dim listaRemuneracoesOutrasEmpresas As New List(Of S1200RemunOutrEmpr)
                        For Each remuneOutrEmp As S1200RemunOutrEmpr In objListRemunOutrEmp
                            ' Matching is by CPF alone, so a person with several AFPAI07 records
                            ' gets the rows of all of them.
                            If remuneOutrEmp.cpf = itemTabelalista.cpf Then
                                Dim objRemunOutrEmp As New S1200RemunOutrEmpr
                                objRemunOutrEmp.tpInsc = remuneOutrEmp.tpInsc
                                objRemunOutrEmp.nrInsc = remuneOutrEmp.nrInsc
                                objRemunOutrEmp.codCateg = remuneOutrEmp.codCateg
                                objRemunOutrEmp.vlrRemunOE = remuneOutrEmp.vlrRemunOE
                                listaRemuneracoesOutrasEmpresas.Add(objRemunOutrEmp)
                            End If
                        Next
                        itemsiTorelatorio.listaRemunOutrEmpr = listaRemuneracoesOutrasEmpresas
                    End If
                    'Remuneração do trabalhador
                    Dim listaItensDmDev As New List(Of S1200Dmdev)
                    For Each itemDmDev As S1200Dmdev In listaComDmDev

                        ' The Count test rejects any later row for a CPF already in
                        ' listaItensDmDev. So only the first DmDev per CPF, in listaComDmDev
                        ' order, is used, and each worker ends with at most one DmDev.
                        If itemTabelalista.cpf = itemDmDev.cpf And listaItensDmDev.AsEnumerable().Count(Function(c) c.cpf = itemDmDev.cpf) = 0 Then
                            Dim objS1200DmDev As New S1200Dmdev
                            objS1200DmDev.cpf = itemDmDev.cpf
                            objS1200DmDev.ideDmDev = itemDmDev.ideDmDev
                            objS1200DmDev.codCateg = itemDmDev.codCateg

                            ' For one DmDev this list ends with at most one entry, because the
                            ' loop matches a single CPF and ideDmDev and the Count test skips
                            ' repeats.
                            Dim listaInforPerApurIdeEstabLot As New List(Of S1200InfoPerApurIdeEstabLot)
                            For Each codMovimento As S1200InfoPerApurIdeEstabLot In listaCodMovimento
                                ' A DmDev with no lotação row for its CPF and movement still gets
                                ' added, with an empty establishment list, and its worker is still
                                ' returned.
                                If codMovimento.cpf = itemTabelalista.cpf And
                                    objS1200DmDev.ideDmDev = codMovimento.ideDmDev And
                                    listaInforPerApurIdeEstabLot.AsEnumerable().Count(
                                    Function(c) c.cpf = codMovimento.cpf AndAlso c.ideDmDev = codMovimento.ideDmDev) = 0 Then

                                    Dim objS1200InfIdeLot As New S1200InfoPerApurIdeEstabLot
                                    objS1200InfIdeLot.cpf = codMovimento.cpf
                                    objS1200InfIdeLot.IDTrabalhador = codMovimento.IDTrabalhador
                                    objS1200InfIdeLot.categoriaEsocial = codMovimento.categoriaEsocial
                                    objS1200InfIdeLot.ideDmDev = objS1200DmDev.ideDmDev
                                    objS1200InfIdeLot.tpInsc = codMovimento.tpInsc
                                    objS1200InfIdeLot.nrInsc = codMovimento.nrInsc
                                    objS1200InfIdeLot.codLotacao = codMovimento.codLotacao
                                    objS1200InfIdeLot.qtdDiasAv = codMovimento.qtdDiasAv

                                    ' Each remuneration row with this CPF and movement becomes one
                                    ' S1200RemunPerApur. The source query is DISTINCT, and a
                                    ' person with two chapas can yield two entries with different
                                    ' IDTrabalhador.
                                    Dim listaS1200RemunPerApur As New List(Of S1200RemunPerApur)
                                    For Each objRemunPerApur In listaTotalCodmovimento
                                        If itemTabelalista.cpf = objRemunPerApur.cpf And
                                                objS1200DmDev.ideDmDev = objRemunPerApur.ideDmDev Then

                                            Dim objS1200RemunPerApur As New S1200RemunPerApur
                                            objS1200RemunPerApur.IDTrabalhador = objRemunPerApur.IDTrabalhador
                                            objS1200RemunPerApur.ideDmDev = objRemunPerApur.ideDmDev
                                            objS1200RemunPerApur.matricula = objRemunPerApur.matricula

                                            Dim listaItensRemun As New List(Of S1200InfoPerApurItensRemun)
                                            For Each itenRemun As S1200InfoPerApurItensRemun In listaGeralItensRemun
                                                ' Items match on worker ID and movement rather than
                                                ' CPF, so only the rubrics of this AFPAI09 record
                                                ' are gathered.
                                                If itenRemun.IDTrabalhador = objS1200RemunPerApur.IDTrabalhador AndAlso
                                                   itenRemun.ideDmDev = objS1200RemunPerApur.ideDmDev Then

                                                    ' The branch is chosen by how often codRubr occurs
                                                    ' across all workers' items: exactly once copies the
                                                    ' item directly, and more than once goes through
                                                    ' de-duplication. Example: workers A and B each have
                                                    ' one item with codRubr X. The count is 2, so both
                                                    ' take the second branch, and each still keeps its
                                                    ' own single item.
                                                    If listaGeralItensRemun.AsEnumerable().Count(
                                                        Function(c) c.codRubr = itenRemun.codRubr) = 1 Then

                                                        Dim item As New S1200InfoPerApurItensRemun
                                                        item.IDTrabalhador = itenRemun.IDTrabalhador
                                                        item.ideDmDev = itenRemun.ideDmDev
                                                        item.codRubr = itenRemun.codRubr
                                                        item.ideTabRubr = itenRemun.ideTabRubr
                                                        ' qtdRubr, fatorRubr and vrRubr pass through
                                                        ' FormatDecimalPlaces(2) when copied, and indApurIR
                                                        ' stays 0 from the query.
                                                        item.qtdRubr = itenRemun.qtdRubr.FormatDecimalPlaces(2)
                                                        item.fatorRubr = itenRemun.fatorRubr.FormatDecimalPlaces(2)
                                                        item.vrRubr = itenRemun.vrRubr.FormatDecimalPlaces(2)
                                                        item.indApurIR = itenRemun.indApurIR
                                                        listaItensRemun.Add(item)
                                                    ElseIf listaGeralItensRemun.AsEnumerable().Count(
                                                            Function(c) c.codRubr = itenRemun.codRubr) > 1 Then

                                                        ' These are all items of this worker and movement.
                                                        ' The current item is always among them, so the
                                                        ' ItemOficial lookups below always find a row.
                                                        Dim itemExcludente = (From c In listaGeralItensRemun
                                                                              Where c.IDTrabalhador = itenRemun.IDTrabalhador AndAlso
                                                                                    c.ideDmDev = itenRemun.ideDmDev).ToList()

                                                        ' SingleOrDefault throws when these items carry more
                                                        ' than one distinct CATEGORIA value, and that ends
                                                        ' the whole call in the Catch with an empty result.
                                                        Dim categoria As Integer = (From c In itemExcludente
                                                                                    Select categoriaItem = c.categoria).Distinct().SingleOrDefault()
                                                        ' For categories 20, 12, 19, 2 and 21 the row to
                                                        ' keep is found by codRubr. For any other category
                                                        ' it is found by ideTabRubr. The codRubr lookup takes
                                                        ' the first matching row. The ideTabRubr SingleOrDefault
                                                        ' throws if two of this worker's rows share the key.
                                                        If categoria = 20 Or categoria = 12 Or categoria = 19 Or categoria = 2 Or categoria = 21 Then

                                                            Dim ItemOficial As S1200InfoPerApurItensRemun = (From c In itemExcludente
                                                                                                             Where c.codRubr = itenRemun.codRubr).FirstOrDefault

                                                            ' Only one item is kept per codRubr in this
                                                            ' remuneration. A second row with codRubr X for the
                                                            ' same worker and movement finds X already present
                                                            ' and is skipped, so the first row in query order
                                                            ' wins.
                                                            If listaItensRemun.AsEnumerable().Count(Function(c) c.codRubr = itenRemun.codRubr) = 0 Then
                                                                Dim item As New S1200InfoPerApurItensRemun
                                                                item.IDTrabalhador = ItemOficial.IDTrabalhador
                                                                item.ideDmDev = ItemOficial.ideDmDev
                                                                item.codRubr = ItemOficial.codRubr
                                                                item.ideTabRubr = ItemOficial.ideTabRubr
                                                                item.qtdRubr = ItemOficial.qtdRubr.FormatDecimalPlaces(2)
                                                                item.fatorRubr = ItemOficial.fatorRubr.FormatDecimalPlaces(2)
                                                                item.vrRubr = ItemOficial.vrRubr.FormatDecimalPlaces(2)
                                                                item.indApurIR = ItemOficial.indApurIR
                                                                listaItensRemun.Add(item)
                                                            End If
                                                        Else

                                                            ' This picks the row whose ideTabRubr equals the
                                                            ' current one, which is normally the current row
                                                            ' itself. With two X rows of different ideTabRubr,
                                                            ' the first iteration adds its own row and the test
                                                            ' below skips the second.
                                                            Dim ItemOficial As S1200InfoPerApurItensRemun = (From c In itemExcludente
                                                                                                             Where c.ideTabRubr = itenRemun.ideTabRubr).SingleOrDefault

                                                            If listaItensRemun.AsEnumerable().Count(Function(c) c.codRubr = itenRemun.codRubr) = 0 Then
                                                                Dim item As New S1200InfoPerApurItensRemun
                                                                item.IDTrabalhador = ItemOficial.IDTrabalhador
                                                                item.ideDmDev = ItemOficial.ideDmDev
                                                                item.codRubr = ItemOficial.codRubr
                                                                item.ideTabRubr = ItemOficial.ideTabRubr
                                                                item.qtdRubr = ItemOficial.qtdRubr.FormatDecimalPlaces(2)
                                                                item.fatorRubr = ItemOficial.fatorRubr.FormatDecimalPlaces(2)
                                                                item.vrRubr = ItemOficial.vrRubr.FormatDecimalPlaces(2)
                                                                item.indApurIR = ItemOficial.indApurIR
                                                                listaItensRemun.Add(item)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                            objS1200RemunPerApur.listaInfoPerApurItensRemun = listaItensRemun
                                            ' grauExp comes from the listaGrauExp row for this
                                            ' worker ID and the lotação's movement. When none
                                            ' matches, DefaultIfEmpty supplies a fresh
                                            ' S1200RemunPerApur, so grauExp takes that object's
                                            ' default. Two matching rows with different grauExp
                                            ' values make SingleOrDefault throw, and the whole
                                            ' call returns an empty list.
                                            objS1200RemunPerApur.grauExp = (From c In listaGrauExp
                                                                            Where c.IDTrabalhador = objRemunPerApur.IDTrabalhador And
                                                                        c.ideDmDev = codMovimento.ideDmDev).DefaultIfEmpty(New S1200RemunPerApur).SingleOrDefault.grauExp
                                            listaS1200RemunPerApur.Add(objS1200RemunPerApur)
                                        End If
                                    Next
                                    ' The establishment entry is added even when no remuneration
                                    ' row matched, in which case it carries an empty list.
                                    objS1200InfIdeLot.listaRemunPerApur = listaS1200RemunPerApur
                                    listaInforPerApurIdeEstabLot.Add(objS1200InfIdeLot)
                                End If
                            Next
                            objS1200DmDev.listaInfoPerApurIdeEstabLot = listaInforPerApurIdeEstabLot
                            listaItensDmDev.Add(objS1200DmDev)
                        End If
                    Next
                    itemsiTorelatorio.listaDmDev = listaItensDmDev

                    ' Each worker holds at most one DmDev, so this keeps exactly those workers for
                    ' whom a DmDev was found. Others are dropped even if other-employer pay was
                    ' attached.
                    If itemsiTorelatorio.listaDmDev.Count >= 1 Then lista.Add(itemsiTorelatorio)
                Next
                Return lista
            End Using
        Catch ex As Exception
            ' MsgBox shows the full exception text and blocks until it is closed. The caller then
            ' gets an empty list and cannot tell a failure from a period with no data.
            MsgBox(ex.ToString)
            Return New List(Of S1200Mapping)
        End Try
    End Function

End Class
