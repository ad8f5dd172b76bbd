' Builds, lists and records benefit-start registration events ("evtCdBenIn") by combining payroll
' rows read through Connection().banco with the events already stored in the S2410 table reached
' through Connection().bancoESocial. ListFolha assembles one mapping per payroll row for the month
' in [Shared].Ano and [Shared].Mes, and ListESocial returns the latest stored row per pair.
' mostraGridS2410 and RETORNA_DADOS match those two lists on IDTrabalhador plus nrBeneficio,
' either to show statuses or to produce mappings to send. DeserializeXML reads a returned
' event-and-receipt XML into a mapping and stores it through VerificaRegitroS2410 and Insert. Most
' methods catch every exception, show it in a message box and return Nothing, False, -1 or an
' empty list, so callers learn of failures only through those values.
Imports Dapper
''' <summary>
''' Holds no fields or state. Every method opens and disposes its own connection in a Using block,
''' which is why methods here can call New S2410Business() inline without sharing anything.
''' </summary>
Public Class S2410Business


    ''' <summary>
    ''' Returns a one-element list built from literal values plus [Shared].VersaoAplicativoEsocial,
    ''' so the result does not change with the month, the environment or the stored data. Any
    ''' exception gives Nothing without a message, unlike the other list methods.
    ''' </summary>
    Public Function [Get]() As List(Of S2410Mapping)
        Try
            Using banco = New Connection().banco
                Dim lista As New List(Of S2410Mapping)
                Dim item As New S2410Mapping
                ' indRetif 1 with no receipt number matches the header RETORNA_DADOS gives new
                ' inclusions; its rectifications use 2 and a stored receipt.
                item.indRetif = 1
                item.nrRecibo = ""
                item.tpAmb = 2
                item.procEmi = 1
                item.verProc = [Shared].VersaoAplicativoEsocial
                item.tpInsc = 1
                item.nrInsc = "11222333"
                item.Cpf = "61755665059"
                item.matricula = "0101"
                item.cnpjOrigem = "11860003000111"
                item.cadIni = "S"
                item.indSitBenef = 1
                item.nrBeneficio = "123456789"
                item.dtIniBeneficio = "2020-12-31"
                item.dtPublic = "2020-08-10"
                item.tpBeneficio = "0201"
                item.tpPlanRP = 1
                item.dsc = "Teste de dsc"
                item.indDecJud = "S"
                item.tpPenMorte = 1
                item.cpfInst = "27935726086"
                item.dtInst = "2020-04-02"
                item.cnpjOrgaoAnt_sucessaoBenef = "54948995000146"
                item.nrBeneficioAnt_sucessaoBenef = "teste de aaaaaaa"
                item.dtTransf_sucessaoBenef = "2020-05-06"
                item.observacao_sucessaoBenef = "teste de observacao_sucessaoBenef"
                item.cpfAnt_mudancaCPF = "83434842071"
                item.nrBeneficioAnt_mudancaCPF = "987643211"
                item.dtAltCPF_mudancaCPF = "2020-09-06"
                item.observacao_mudancaCPF = "teste de observacao_mudancaCPF"
                item.dtTermBeneficio = "2020-01-02"
                item.mtvTermino = "01"

                lista.Add(item)

                Return lista
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function Insert(s2410 As S2410Mapping, IDTipoRetono As Integer) As Boolean
        Try
            Using banco = New Connection().bancoESocial
                ' The column list and the VALUES list pair up by position only, and each holds 46
                ' entries, so a column added or removed must change both lists at the same place.
                ' For example, IDTipoRetorno is the eighth column and takes the eighth value, the
                ' concatenated IDTipoRetono, and excluido, the thirty-ninth, takes the literal 0.
                Dim sql As String = "INSERT INTO S2410(" &
                    " idESocial" &
                    ", protocolo" &
                    ", retornoProcessamento" &
                    ", mensagemProcessamento" &
                    ", dataHora" &
                    ", usuario" &
                    ", maquina" &
                    ", IDTipoRetorno" &
                    ", IDOperacao" &
                    ", numeroRecibo" &
                    ", Cpf" &
                    ", matricula" &
                    ", cnpjOrigem" &
                    ", cadIni" &
                    ", indSitBenef" &
                    ", nrBeneficio" &
                    ", dtIniBeneficio" &
                    ", dtPublic" &
                    ", tpBeneficio" &
                    ", tpPlanRP" &
                    ", dsc" &
                    ", indDecJud" &
                    ", tpPenMorte" &
                    ", cpfInst" &
                    ", dtInst" &
                    ", cnpjOrgaoAnt_sucessaoBenef" &
                    ", nrBeneficioAnt_sucessaoBenef" &
                    ", dtTransf_sucessaoBenef" &
                    ", observacao_sucessaoBenef" &
                    ", cpfAnt_mudancaCPF" &
                    ", nrBeneficioAnt_mudancaCPF" &
                    ", dtAltCPF_mudancaCPF" &
                    ", observacao_mudancaCPF" &
                    ", dtTermBeneficio" &
                    ", mtvTermino" &
                    ", tpAmb" &
                    ", verProc" &
                    ", versaoEsocial" &
                    ", excluido" &
                    ", IDTrabalhador" &
                    ", nmBeneficiario" &
                    ", nrRecibo" &
                    ", tpInsc" &
                    ", nrInsc" &
                    ", indRetif" &
                    ", procEmi" &
                    ") VALUES (" &
                    " @idESocial" &
                    ", @protocolo" &
                    ", @retornoProcessamento" &
                    ", @mensagemProcessamento" &
                    ", @dataHora" &
                    ", @usuario" &
                    ", @maquina" &
                    ", " & IDTipoRetono &
                    ", @IDOperacao" &
                    ", @numeroRecibo" &
                    ", @Cpf" &
                    ", @matricula" &
                    ", @cnpjOrigem" &
                    ", @cadIni" &
                    ", @indSitBenef" &
                    ", @nrBeneficio" &
                    ", @dtIniBeneficio" &
                    ", @dtPublic" &
                    ", @tpBeneficio" &
                    ", @tpPlanRP" &
                    ", @dsc" &
                    ", @indDecJud" &
                    ", @tpPenMorte" &
                    ", @cpfInst" &
                    ", @dtInst" &
                    ", @cnpjOrgaoAnt_sucessaoBenef" &
                    ", @nrBeneficioAnt_sucessaoBenef" &
                    ", @dtTransf_sucessaoBenef" &
                    ", @observacao_sucessaoBenef" &
                    ", @cpfAnt_mudancaCPF" &
                    ", @nrBeneficioAnt_mudancaCPF" &
                    ", @dtAltCPF_mudancaCPF" &
                    ", @observacao_mudancaCPF" &
                    ", @dtTermBeneficio" &
                    ", @mtvTermino" &
                    ", @tpAmb" &
                    ", @verProc" &
                    ", @versaoEsocial" &
                    ", 0" &
                    ", @IDTrabalhador" &
                    ", @nmBeneficiario" &
                    ", @nrRecibo" &
                    ", @tpInsc" &
                    ", @nrInsc" &
                    ", @indRetif" &
                    ", @procEmi" &
                    " )"
                ' Execute returns the affected-row count. A single-row INSERT normally gives 1, so
                ' True, and DeserializeXML writes its log entry only in that case.
                Return banco.Execute(sql, s2410) <> 0
            End Using
        Catch ex As Exception
            ' The full exception text, stack trace included, is shown to the user; returning False
            ' keeps DeserializeXML from logging the XML.
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Records a processing outcome on every S2410 row whose IdESocial matches, so more than one
    ''' row can be updated by one call.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using banco = New Connection().bancoESocial
                ' numeroRecibo is written only when retornoProcessamento is True. With False, the
                ' numeroRecibo argument is ignored and any receipt number already on the row is
                ' left unchanged.
                If retornoProcessamento Then
                    Dim s2410 = banco.Execute("UPDATE S2410 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial",
                                         New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .numeroRecibo = numeroRecibo, .IdESocial = IdESocial})
                    ' The affected-row count is discarded, so True means only that the statement
                    ' ran; an IdESocial with no matching row still yields True.
                    Return True
                Else
                    Dim s2410 = banco.Execute("UPDATE S2410 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial",
                                         New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .IdESocial = IdESocial})
                    Return True
                End If
            End Using
        Catch ex As Exception
            ' Shown with the Critical icon, unlike the other handlers here; the False return is
            ' the caller's only sign of failure.
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns, for the environment in [Shared].TipoAmbiente, the most recent stored row for each
    ''' IDTrabalhador and nrBeneficio pair. Example: rows for worker 10 and benefit "B1" stamped
    ''' 09:00 and 10:00 yield only the 10:00 row. Two rows sharing the same latest dataHora both
    ''' come back. The SingleOrDefault lookups in mostraGridS2410 and RETORNA_DADOS then throw,
    ''' which those methods turn into an empty list or Nothing.
    ''' </summary>
    Public Function ListESocial() As List(Of S2410Mapping)
        Try
            Using banco = New Connection().bancoESocial
                ' The derived table finds the maximum dataHora per pair. Joining back on pair and
                ' dataHora recovers the full rows, which a GROUP BY alone cannot return.
                ' TipoAmbiente is placed in the text as a number.
                Dim sql As String = "SELECT S2410.* FROM S2410 INNER JOIN( " &
                    "SELECT S2410.IDTrabalhador, S2410.nrBeneficio, MAX ( datahora) AS datahora FROM S2410 WHERE tpAmb = " & [Shared].TipoAmbiente & " GROUP BY IDTrabalhador, nrBeneficio" &
                        ") AS tb1 ON S2410.IDTrabalhador = tb1.IDTrabalhador and S2410.nrBeneficio = tb1.nrBeneficio AND S2410.dataHora = tb1.datahora"
                ' buffered:=True reads all rows into memory before the Using block closes the
                ' connection, so the returned list stays usable afterwards.
                Return banco.Query(Of S2410Mapping)(sql, buffered:=True).ToList()
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Nothing here keeps mostraGridS2410 and RETORNA_DADOS from reading a failed read as
            ' "nothing stored yet" and offering every payroll pair as a new submission.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds one mapping per row of a driving query for the month in [Shared].Ano and
    ''' [Shared].Mes. It runs twelve queries over the payroll tables and merges them in memory.
    ''' Every query joins AFPAI09, AFPAI07 and TrabalhadorBeneficioPrevidenciario on CODEMP,
    ''' CODFIRMA and CHAPA. Because the WHERE clauses test AFPAI07.ano and mes, an AFPAI09 row with
    ''' no AFPAI07 row for the month is dropped even though the join is LEFT.
    ''' </summary>
    Public Function ListFolha() As List(Of S2410Mapping)
        Try
            Using banco = New Connection().banco
                ' Collects the merged mappings. It stays an empty list, not Nothing, when the
                ' driving query finds no rows.
                Dim lista As New List(Of S2410Mapping)
                ' The same @ano and @mes values are bound to every query below, so all lists
                ' describe the same month.
                Dim parametros = New With {.ano = [Shared].Ano, .mes = [Shared].Mes}

                ' lista1 drives the output. It keeps AFPAI07 rows with the listed TIPMOVTO codes,
                ' NaoGerarEsocial = 0 and ATIVID = 0, and drops AFPAI09 rows whose PensaoJudicial
                ' is 'S'. DISTINCT covers TipoMovimento too, so a worker with two qualifying codes
                ' in the month yields two rows and two output mappings. A worker with no benefit
                ' row still passes DELETADO IS NULL through the LEFT JOIN, with nrBeneficio
                ' Nothing.
                Dim sql As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI09.CPF AS cpf, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio,AFPAI07.TIPMOVTO as TipoMovimento" &
                    " FROM AFPAI09" &
                    " LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa" &
                    " LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI09.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI09.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA" &
                    " AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI09.CHAPA" &
                    " WHERE AFPAI07.ano = @ano AND AFPAI07.mes = @mes" &
                    " AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL" &
                    " AND AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24) AND AFPAI07.NaoGerarEsocial = 0" &
                    " AND afpai07.ATIVID = 0 AND ( AFPAI09.PensaoJudicial IS NULL OR AFPAI09.PensaoJudicial <> 'S' ) "
                Dim lista1 As List(Of S2410Mapping) = banco.Query(Of S2410Mapping)(sql, parametros, buffered:=True).ToList()

                ' Same filters as lista1, except that PensaoJudicial is not tested and there is no
                ' DISTINCT; it supplies nmBeneficiario and tipoMovimento.
                Dim sqlMatriculaTodosTiposDeMovimento As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI09.CPF AS cpf, AFPAI09.NOME AS nmBeneficiario, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, AFPAI07.TIPMOVTO as tipoMovimento" &
                    " FROM AFPAI09" &
                    " LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa" &
                    " LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI09.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI09.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA" &
                    " AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI09.CHAPA" &
                    " WHERE AFPAI07.ano = @ano AND AFPAI07.mes = @mes" &
                    " AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL" &
                    " AND AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24) AND AFPAI07.NaoGerarEsocial = 0" &
                    " AND afpai07.ATIVID = 0"

                Dim lista3 As List(Of S2410Mapping) = banco.Query(Of S2410Mapping)(sqlMatriculaTodosTiposDeMovimento, parametros, buffered:=True).ToList()


                ' Supplies matricula, taken from MatriculaOrigem, for pairs whose lista1 movement
                ' code is one of the codes other than 6; lista5 below repeats the query for
                ' TIPMOVTO = 6 alone.
                Dim sqlMatricula As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.TIPMOVTO as TipoBeneficio, TrabalhadorBeneficioPrevidenciario.MatriculaOrigem AS matricula, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio" &
                    " FROM AFPAI09" &
                    " LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa" &
                    " LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI09.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI09.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA" &
                    " AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI09.CHAPA" &
                    " WHERE AFPAI07.ano = @ano AND AFPAI07.mes = @mes" &
                    " AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL" &
                    " AND AFPAI07.TIPMOVTO IN(6, 7, 9, 17, 18, 19, 21, 23, 24) AND AFPAI07.NaoGerarEsocial = 0" &
                    " AND afpai07.ATIVID = 0"
                Dim lista4 As List(Of S2410Mapping) = banco.Query(Of S2410Mapping)(sqlMatricula, parametros, buffered:=True).ToList()


                ' Restricted to TIPMOVTO 6, so its matricula is used only when the lista1 row
                ' carries that code.
                Dim sqlMatriculaSomenteAposentadoria As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.TIPMOVTO as tipoMovimento, TrabalhadorBeneficioPrevidenciario.MatriculaOrigem AS matricula, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio" &
                    " FROM AFPAI09" &
                    " LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa" &
                    " LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI09.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI09.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA" &
                    " AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI09.CHAPA" &
                    " WHERE AFPAI07.ano = @ano AND AFPAI07.mes = @mes" &
                    " AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL" &
                    " AND AFPAI07.TIPMOVTO = 6 AND AFPAI07.NaoGerarEsocial = 0" &
                    " AND afpai07.ATIVID = 0"
                Dim lista5 As List(Of S2410Mapping) = banco.Query(Of S2410Mapping)(sqlMatriculaSomenteAposentadoria, parametros, buffered:=True).ToList()


                ' Supplies cnpjOrigem under the same filters as lista4.
                Dim sqlCnpj As String = "SELECT AFPAI09.ID AS IDTrabalhador, TrabalhadorBeneficioPrevidenciario.CnpjOrigem AS cnpjOrigem, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio" &
                    " FROM AFPAI09" &
                    " LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa" &
                    " LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI09.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI09.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA" &
                    " AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI09.CHAPA" &
                    " WHERE AFPAI07.ano = @ano AND AFPAI07.mes = @mes" &
                    " AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL" &
                    " AND AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24) AND AFPAI07.NaoGerarEsocial = 0" &
                    " AND afpai07.ATIVID = 0"
                Dim lista6 As List(Of S2410Mapping) = banco.Query(Of S2410Mapping)(sqlCnpj, parametros, buffered:=True).ToList()

                ' Supplies cadIni, indSitBenef and dtIniBeneficio. cadIni is 'S' when DTAADMISSAO
                ' is before [Shared].DataObrigatoriedadeFase2, 'N' on or after it, and NULL when
                ' there is no admission date; the date is written into the text as yyyy-MM-dd.
                ' indSitBenef is the literal 1. No NaoGerarEsocial or ATIVID filter applies here.
                Dim sqlCadIni As String = "SELECT AFPAI09.ID AS IDTrabalhador, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, CASE WHEN AFPAI07.DTAADMISSAO < '" & [Shared].DataObrigatoriedadeFase2.ToString("yyyy-MM-dd") & "' THEN 'S' WHEN AFPAI07.DTAADMISSAO >= '" & [Shared].DataObrigatoriedadeFase2.ToString("yyyy-MM-dd") & "' THEN 'N' ELSE NULL END AS cadIni, 1 AS indSitBenef, AFPAI07.DTAADMISSAO  as dtIniBeneficio" &
                    " FROM AFPAI09" &
                    " LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa" &
                    " LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI09.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI09.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA" &
                    " AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI09.CHAPA" &
                    " WHERE AFPAI07.ano = @ano AND AFPAI07.mes = @mes" &
                    " AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL" &
                    " AND AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24)"
                Dim lista7 As List(Of S2410Mapping) = banco.Query(Of S2410Mapping)(sqlCadIni, parametros, buffered:=True).ToList()


                ' Supplies tpBeneficio, tpPlanRP (through an extra LEFT JOIN to
                ' TrabalhadorAdmissao), dsc from AFPAI09.Especificar, and indDecJud. indDecJud is
                ' 'S' only when PensaoJudicial = 1 and 'N' otherwise, NULL included. There is no
                ' movement-code filter, so a worker with several AFPAI07 rows in the month returns
                ' repeated rows.
                Dim sqlBeneficio As String = "SELECT AFPAI09.ID AS IDTrabalhador, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, TrabalhadorBeneficioPrevidenciario.TipoBeneficio AS tpBeneficio, TrabalhadorAdmissao.TpPlanRP AS tpPlanRP, CASE WHEN TrabalhadorBeneficioPrevidenciario.PensaoJudicial = 1 THEN 'S' ELSE 'N' END AS indDecJud, AFPAI09.Especificar AS dsc" &
                    " FROM AFPAI09" &
                    " LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa" &
                    " LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI09.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI09.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA" &
                    " AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI09.CHAPA" &
                    " LEFT JOIN TrabalhadorAdmissao ON AFPAI09.CODEMP = TrabalhadorAdmissao.CODEMP AND TrabalhadorAdmissao.CODFIRMA = AFPAI09.CODFIRMA" &
                    " AND TrabalhadorAdmissao.CHAPA = AFPAI09.CHAPA" &
                    " WHERE AFPAI07.ano = @ano AND AFPAI07.mes = @mes" &
                    " AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL  "
                Dim lista8 As List(Of S2410Mapping) = banco.Query(Of S2410Mapping)(sqlBeneficio, parametros, buffered:=True).ToList()


                ' Supplies tpPenMorte from TipoPensaoMorte, filtered only by month and undeleted
                ' benefit.
                Dim sqlTipoPensaoPorte As String = "SELECT AFPAI09.ID AS IDTrabalhador, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, TrabalhadorBeneficioPrevidenciario.TipoPensaoMorte as tpPenMorte" &
                    " FROM AFPAI09" &
                    " LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa" &
                    " LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI09.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI09.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA" &
                    " AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI09.CHAPA" &
                    " WHERE AFPAI07.ano = @ano AND AFPAI07.mes = @mes" &
                    " AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL"
                Dim lista9 As List(Of S2410Mapping) = banco.Query(Of S2410Mapping)(sqlTipoPensaoPorte, parametros, buffered:=True).ToList()


                ' Supplies cpfInst from NumeroDocumentoPessoal and dtInst from
                ' DataObitoInstituidor. The INNER JOIN here keeps only workers with a benefit row,
                ' unlike the LEFT JOIN used elsewhere.
                Dim sqlPensionista As String = "SELECT AFPAI09.ID AS IDTrabalhador, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, TrabalhadorBeneficioPrevidenciario.NumeroDocumentoPessoal as cpfInst, TrabalhadorBeneficioPrevidenciario.DataObitoInstituidor as dtInst" &
                    " FROM AFPAI09" &
                    " LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa" &
                    " INNER JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI09.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI09.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA" &
                    " AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI09.CHAPA" &
                    " WHERE AFPAI07.ano = @ano AND AFPAI07.mes = @mes" &
                    " AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL"
                Dim lista10 As List(Of S2410Mapping) = banco.Query(Of S2410Mapping)(sqlPensionista, parametros, buffered:=True).ToList()


                ' Selects just IDTrabalhador and nrBeneficio under the month and undeleted-benefit
                ' filter of lista9.
                Dim sqlSucessao As String = "SELECT AFPAI09.ID AS IDTrabalhador, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio" &
                    " FROM AFPAI09" &
                    " LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa" &
                    " LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI09.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI09.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA" &
                    " AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI09.CHAPA" &
                    " WHERE AFPAI07.ano = @ano AND AFPAI07.mes = @mes" &
                    " AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL"
                Dim lista11 As List(Of S2410Mapping) = banco.Query(Of S2410Mapping)(sqlSucessao, parametros, buffered:=True).ToList()


                ' Same two key columns and the same filter as lista11.
                Dim sqlCpf As String = "SELECT AFPAI09.ID AS IDTrabalhador, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio" &
                    " FROM AFPAI09" &
                    " LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa" &
                    " LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI09.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI09.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA" &
                    " AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI09.CHAPA" &
                    " WHERE AFPAI07.ano = @ano AND AFPAI07.mes = @mes" &
                    " AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL"
                Dim lista12 As List(Of S2410Mapping) = banco.Query(Of S2410Mapping)(sqlCpf, parametros, buffered:=True).ToList()


                ' Supplies dtTermBeneficio from DTDEMISSAO and mtvTermino from CessacaoBeneficio,
                ' but requires ATIVID = 1 where lista1 requires 0. A pair therefore gets
                ' termination data only when the same month holds both an ATIVID 0 row with a
                ' qualifying code, for lista1, and an ATIVID 1 row with one.
                Dim sqlTermino As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI07.DTDEMISSAO AS dtTermBeneficio, TrabalhadorBeneficioPrevidenciario.CessacaoBeneficio AS mtvTermino, TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio" &
                    " FROM AFPAI09" &
                    " LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa" &
                    " LEFT JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI09.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI09.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA" &
                    " AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI09.CHAPA" &
                    " WHERE AFPAI07.ano = @ano AND AFPAI07.mes = @mes" &
                    " AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL" &
                    " AND AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24) AND AFPAI07.ATIVID = 1 "
                Dim lista13 As List(Of S2410Mapping) = banco.Query(Of S2410Mapping)(sqlTermino, parametros, buffered:=True).ToList()

                ' Only pairs in lista1 become output rows. Each one is filled from the other
                ' lists, all keyed on IDTrabalhador plus nrBeneficio. DefaultIfEmpty(New
                ' S2410Mapping) means a pair absent from a list just leaves that field at its
                ' default. FirstOrDefault means a list holding two rows for the same pair uses the
                ' first one.
                For Each item In lista1
                    ' A fresh mapping per lista1 row, so any field not assigned below keeps the
                    ' class default rather than a value from lista1.
                    Dim item2 As New S2410Mapping

                    item2.IDTrabalhador = item.IDTrabalhador
                    item2.Cpf = item.Cpf
                    item2.nrBeneficio = item.nrBeneficio
                    ' Every lookup is read with FirstOrDefault, so repeated rows for a pair are
                    ' tolerated and the first one wins.
                    item2.nmBeneficiario = lista3.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.nmBeneficiario
                    ' The matricula choice further down reads item.tipoMovimento from lista1, not
                    ' this value taken from lista3.
                    item2.tipoMovimento = lista3.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.tipoMovimento

                    ' For TipoAmbiente 2, cadIni is recomputed by comparing the lista7 start date
                    ' with a fixed literal, instead of using the SQL value tied to
                    ' [Shared].DataObrigatoriedadeFase2. If dtIniBeneficio is a Nullable with no
                    ' value, as for a pair missing from lista7, .Value throws and the catch
                    ' returns Nothing for the whole list.
                    If [Shared].TipoAmbiente = 2 Then
                        If lista7.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.dtIniBeneficio.Value < "2020-05-01" Then
                            item2.cadIni = "S"
                        Else
                            item2.cadIni = "N"
                        End If
                    Else
                        ' Other environments take cadIni straight from the SQL CASE. It can be
                        ' Nothing when the pair has no admission date or no lista7 row.
                        item2.cadIni = lista7.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.cadIni
                    End If

                    ' indSitBenef is copied here as given by lista7; RETORNA_DADOS keeps it only
                    ' when cadIni is "N".
                    item2.indSitBenef = lista7.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.indSitBenef
                    item2.dtIniBeneficio = lista7.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.dtIniBeneficio
                    item2.dtPublic = lista7.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.dtPublic

                    item2.tpBeneficio = lista8.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.tpBeneficio
                    item2.tpPlanRP = lista8.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.tpPlanRP
                    ' dsc is copied only when non-empty, so an empty Especificar leaves the field
                    ' at its default instead of "".
                    If Not String.IsNullOrEmpty(lista8.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.dsc) Then
                        item2.dsc = lista8.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.dsc
                    End If
                    ' This test reads item2.cadIni, so cadIni must be decided above first.
                    ' indDecJud is kept only for cadIni "N"; for "S" or Nothing it stays at its
                    ' default. Since lista8 yields 'S' or 'N' for every matched row, the non-empty
                    ' test mainly excludes pairs absent from lista8.
                    If Not String.IsNullOrEmpty(lista8.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.indDecJud) And item2.cadIni = "N" Then
                        item2.indDecJud = lista8.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.indDecJud
                    End If

                    ' matricula is set only for the listed tpBeneficio codes: nine in 01xx, eight
                    ' in 02xx, five in 03xx, two in 04xx, three in 05xx, four in 06xx and six in
                    ' 11xx. Any other code leaves matricula unset. VB treats a Nothing string as
                    ' "" in these comparisons, so a missing tpBeneficio simply fails every test.
                    If item2.tpBeneficio = "0101" Or item2.tpBeneficio = "0102" Or item2.tpBeneficio = "0103" Or item2.tpBeneficio = "0104" Or item2.tpBeneficio = "0105" Or item2.tpBeneficio = "0106" Or item2.tpBeneficio = "0107" Or item2.tpBeneficio = "0108" Or item2.tpBeneficio = "0109" Or (item2.tpBeneficio = "0201" Or item2.tpBeneficio = "0202" Or item2.tpBeneficio = "0203" Or item2.tpBeneficio = "0204" Or item2.tpBeneficio = "0205" Or item2.tpBeneficio = "0206" Or item2.tpBeneficio = "0207" _
                        Or item2.tpBeneficio = "0208") Or (item2.tpBeneficio = "0301" Or item2.tpBeneficio = "0302" Or item2.tpBeneficio = "0303" Or item2.tpBeneficio = "0304" Or item2.tpBeneficio = "0305") Or (item2.tpBeneficio = "0401" Or item2.tpBeneficio = "0402") _
                        Or (item2.tpBeneficio = "0501" Or item2.tpBeneficio = "0502" Or item2.tpBeneficio = "0503") Or (item2.tpBeneficio = "0601" Or item2.tpBeneficio = "0602" Or item2.tpBeneficio = "0603" Or item2.tpBeneficio = "0604") Or (item2.tpBeneficio = "1101" Or item2.tpBeneficio = "1102" Or item2.tpBeneficio = "1103" Or item2.tpBeneficio = "1104" Or item2.tpBeneficio = "1105" Or item2.tpBeneficio = "1106") Then

                        ' Example: tpBeneficio "0101" with lista1 TIPMOVTO 9 reads matricula from
                        ' lista4, while the same benefit with TIPMOVTO 6 reads it from lista5 on
                        ' the next line. Each single-line If applies its assignment only under its
                        ' own condition.
                        If item.tipoMovimento = 7 Or item.tipoMovimento = 9 Or item.tipoMovimento = 17 Or item.tipoMovimento = 18 Or item.tipoMovimento = 19 Or item.tipoMovimento = 21 Or item.tipoMovimento = 23 Or item.tipoMovimento = 24 Then item2.matricula = lista4.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.matricula
                        If item.tipoMovimento = 6 Then item2.matricula = lista5.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.matricula
                    End If

                    ' cnpjOrigem is copied for every pair regardless of tpBeneficio; RETORNA_DADOS
                    ' passes it on unchanged.
                    item2.cnpjOrigem = lista6.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.cnpjOrigem

                    ' tpPenMorte is copied for every pair; RETORNA_DADOS keeps it only for
                    ' tpBeneficio 0601, 0602 and 0603.
                    item2.tpPenMorte = lista9.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.tpPenMorte
                    ' lista10 comes from an INNER JOIN, so pairs without a benefit row keep
                    ' cpfInst and dtInst at their defaults.
                    item2.cpfInst = lista10.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.cpfInst
                    item2.dtInst = lista10.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.dtInst

                    ' Succession fields; RETORNA_DADOS forwards them only when indSitBenef is 2.
                    item2.cnpjOrgaoAnt_sucessaoBenef = lista11.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.cnpjOrgaoAnt_sucessaoBenef
                    item2.nrBeneficioAnt_sucessaoBenef = lista11.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.nrBeneficioAnt_sucessaoBenef
                    item2.dtTransf_sucessaoBenef = lista11.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.dtTransf_sucessaoBenef
                    item2.observacao_sucessaoBenef = lista11.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.observacao_sucessaoBenef

                    ' CPF-change fields; RETORNA_DADOS forwards them only when indSitBenef is 3.
                    item2.cpfAnt_mudancaCPF = lista12.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.cpfAnt_mudancaCPF
                    item2.nrBeneficioAnt_mudancaCPF = lista12.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.nrBeneficioAnt_mudancaCPF
                    item2.dtAltCPF_mudancaCPF = lista12.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.dtAltCPF_mudancaCPF
                    item2.observacao_mudancaCPF = lista12.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.observacao_mudancaCPF

                    ' Termination fields stay at their defaults for pairs with no ATIVID = 1 row;
                    ' RETORNA_DADOS forwards them when indSitBenef is 2 or cadIni is "S".
                    item2.dtTermBeneficio = lista13.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.dtTermBeneficio
                    item2.mtvTermino = lista13.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).DefaultIfEmpty(New S2410Mapping).FirstOrDefault.mtvTermino


                    ' Each lista1 row adds exactly one mapping, duplicates included, so the result
                    ' count equals lista1's count.
                    lista.Add(item2)
                Next

                Return lista
            End Using
        Catch ex As Exception
            ' Any failure, including a throwing lookup inside the loop, discards the partial list:
            ' the caller gets Nothing, not the rows built so far.
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Turns the two lists into Evento grid rows. It gives one status per payroll pair, plus rows
    ''' for stored events still pending whose pair has left the payroll. A payroll pair with no
    ''' stored row, or whose stored row succeeded but is marked excluido, appears as "Aguardando
    ''' Envio" with no Id. Other stored rows show their own status, protocol, receipt and Id. Any
    ''' exception returns an empty list after a message, including one caused by Nothing passed for
    ''' either list or by two stored rows for one pair.
    ''' </summary>
    Public Function mostraGridS2410(listESocial As List(Of S2410Mapping), listFolha As List(Of S2410Mapping)) As List(Of Evento)
        Try
            Dim eventos As New List(Of Evento)
            ' With nothing stored, every payroll pair is offered as a new inclusion, built the
            ' same way as the no-match case in the loop below.
            If listESocial.Count = 0 Then
                For Each itemFolha In listFolha
                    Dim item As New Evento
                    item.Nome = "S2410"
                    item.Descricao = "Cadastro de Benefício - Entes Públicos - Início"
                    item.IniValid = ""
                    ' Grupo, Schema and XSD all derive from the event name "S2410" through Utils.
                    ' Schema is the fixed evtCdBenIn namespace prefix followed by the XSD version
                    ' Utils.RetornaVersaoXSD returns for [Shared].VersaoEsocial.
                    item.Grupo = New Utils().GetGrupo(item.Nome)
                    item.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenIn/" & Utils.RetornaVersaoXSD(Utils.eventoXml(item.Nome), [Shared].VersaoEsocial)
                    item.XSD = Utils.eventoXml(item.Nome)
                    item.Protocolo = ""
                    item.XmlRetorno = ""
                    ' New inclusions carry TipoRetorno.NAO_GERADO, an empty Id and an empty
                    ' receipt, which is what marks them as not yet generated.
                    item.IDOperacao = OperacaoEvento.INCLUSAO
                    item.SituacaoEnvio = "Aguardando Envio"
                    item.idTipoRetorno = TipoRetorno.NAO_GERADO
                    item.NumeroRecibo = ""
                    ' Observacao is the only place the pair's identity appears on the grid row;
                    ' nmBeneficiario comes from lista3 inside ListFolha.
                    item.Observacao = "IDTrabalhador: " & itemFolha.IDTrabalhador & " - CPF: " & itemFolha.Cpf & " - NomeBeneficiario: " & itemFolha.nmBeneficiario & " - NumeroBeneficiario: " & itemFolha.nrBeneficio
                    item.Id = ""
                    eventos.Add(item)
                Next
            Else
                For Each itemFolha In listFolha
                    ' Counted first so that the SingleOrDefault below runs only when at least one
                    ' stored row matches.
                    Dim qtdESocial = listESocial.Where(Function(x) x.IDTrabalhador = itemFolha.IDTrabalhador And x.nrBeneficio = itemFolha.nrBeneficio).Count
                    If qtdESocial = 0 Then
                        Dim item As New Evento
                        item.Nome = "S2410"
                        item.Descricao = "Cadastro de Benefício - Entes Públicos - Início"
                        item.IniValid = ""
                        item.Grupo = New Utils().GetGrupo(item.Nome)
                        item.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenIn/" & Utils.RetornaVersaoXSD(Utils.eventoXml(item.Nome), [Shared].VersaoEsocial)
                        item.XSD = Utils.eventoXml(item.Nome)
                        item.Protocolo = ""
                        item.XmlRetorno = ""
                        item.IDOperacao = OperacaoEvento.INCLUSAO
                        item.SituacaoEnvio = "Aguardando Envio"
                        item.idTipoRetorno = TipoRetorno.NAO_GERADO
                        item.NumeroRecibo = ""
                        item.Observacao = "IDTrabalhador: " & itemFolha.IDTrabalhador & " - CPF: " & itemFolha.Cpf & " - NomeBeneficiario: " & itemFolha.nmBeneficiario & " - NumeroBeneficiario: " & itemFolha.nrBeneficio
                        item.Id = ""
                        eventos.Add(item)
                    Else
                        ' SingleOrDefault throws when two stored rows share the pair, which
                        ' ListESocial allows only for equal latest dataHora values; the catch then
                        ' returns an empty list.
                        Dim existe = listESocial.Where(Function(x) x.IDTrabalhador = itemFolha.IDTrabalhador And x.nrBeneficio = itemFolha.nrBeneficio).SingleOrDefault
                        ' IDOperacao is read again from the database by pair and exact dataHora,
                        ' one query per matched pair. A failed lookup yields 0.
                        existe.IDOperacao = New S2410Business().RetornaIDOperacao(existe.IDTrabalhador, existe.nrBeneficio, existe.dataHora)

                        ' This test must stay ahead of the plain SUCESSO branch; otherwise an
                        ' excluded successful event would show as "Concluído" instead of being
                        ' offered again as a new inclusion.
                        If existe.idTipoRetorno = TipoRetorno.SUCESSO And existe.excluido Then
                            Dim item As New Evento
                            item.Nome = "S2410"
                            item.Descricao = "Cadastro de Benefício - Entes Públicos - Início"
                            item.IniValid = ""
                            item.Grupo = New Utils().GetGrupo(item.Nome)
                            item.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenIn/" & Utils.RetornaVersaoXSD(Utils.eventoXml(item.Nome), [Shared].VersaoEsocial)
                            item.XSD = Utils.eventoXml(item.Nome)
                            item.Protocolo = ""
                            item.XmlRetorno = ""
                            item.IDOperacao = OperacaoEvento.INCLUSAO
                            item.SituacaoEnvio = "Aguardando Envio"
                            item.idTipoRetorno = TipoRetorno.NAO_GERADO
                            item.NumeroRecibo = ""
                            item.Observacao = "IDTrabalhador: " & itemFolha.IDTrabalhador & " - CPF: " & itemFolha.Cpf & " - NomeBeneficiario: " & itemFolha.nmBeneficiario & " - NumeroBeneficiario: " & itemFolha.nrBeneficio
                            item.Id = ""
                            eventos.Add(item)
                        ElseIf existe.idTipoRetorno = TipoRetorno.SUCESSO Then
                            Dim item As New Evento
                            item.Nome = "S2410"
                            item.Descricao = "Cadastro de Benefício - Entes Públicos - Início"
                            item.Grupo = New Utils().GetGrupo(item.Nome)
                            item.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenIn/" & Utils.RetornaVersaoXSD(Utils.eventoXml(item.Nome), [Shared].VersaoEsocial)
                            item.XSD = Utils.eventoXml(item.Nome)
                            item.Protocolo = existe.Protocolo
                            item.XmlRetorno = existe.mensagemProcessamento
                            item.IDOperacao = existe.IDOperacao
                            item.SituacaoEnvio = "Concluído"
                            item.idTipoRetorno = TipoRetorno.SUCESSO
                            item.NumeroRecibo = existe.numeroRecibo
                            item.Observacao = "IDTrabalhador: " & itemFolha.IDTrabalhador & " - CPF: " & itemFolha.Cpf & " - NomeBeneficiario: " & itemFolha.nmBeneficiario & " - NumeroBeneficiario: " & itemFolha.nrBeneficio
                            item.Id = existe.IdESocial
                            eventos.Add(item)
                        ElseIf existe.idTipoRetorno = TipoRetorno.REJEITADOS Then
                            Dim item As New Evento
                            item.Nome = "S2410"
                            item.Descricao = "Cadastro de Benefício - Entes Públicos - Início"
                            item.Grupo = New Utils().GetGrupo(item.Nome)
                            item.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenIn/" & Utils.RetornaVersaoXSD(Utils.eventoXml(item.Nome), [Shared].VersaoEsocial)
                            item.XSD = Utils.eventoXml(item.Nome)
                            item.Protocolo = existe.Protocolo
                            item.XmlRetorno = existe.mensagemProcessamento
                            item.IDOperacao = existe.IDOperacao
                            item.SituacaoEnvio = "Rejeitado"
                            item.idTipoRetorno = TipoRetorno.REJEITADOS
                            item.NumeroRecibo = existe.numeroRecibo
                            item.Observacao = "IDTrabalhador: " & itemFolha.IDTrabalhador & " - CPF: " & itemFolha.Cpf & " - NomeBeneficiario: " & itemFolha.nmBeneficiario & " - NumeroBeneficiario: " & itemFolha.nrBeneficio
                            item.Id = existe.IdESocial
                            eventos.Add(item)
                        ElseIf existe.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            Dim item As New Evento
                            item.Nome = "S2410"
                            item.Descricao = "Cadastro de Benefício - Entes Públicos - Início"
                            item.Grupo = New Utils().GetGrupo(item.Nome)
                            item.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenIn/" & Utils.RetornaVersaoXSD(Utils.eventoXml(item.Nome), [Shared].VersaoEsocial)
                            item.XSD = Utils.eventoXml(item.Nome)
                            item.Protocolo = existe.Protocolo
                            item.XmlRetorno = existe.mensagemProcessamento
                            item.IDOperacao = existe.IDOperacao
                            item.SituacaoEnvio = "Aguardando Processamento"
                            item.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            item.NumeroRecibo = existe.numeroRecibo
                            item.Observacao = "IDTrabalhador: " & itemFolha.IDTrabalhador & " - CPF: " & itemFolha.Cpf & " - NomeBeneficiario: " & itemFolha.nmBeneficiario & " - NumeroBeneficiario: " & itemFolha.nrBeneficio
                            item.Id = existe.IdESocial
                            eventos.Add(item)
                        End If
                    End If
                Next
                'RETORNOS NAO PROCESSADOS
                listESocial = listESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList()
                ' Only stored rows still waiting for processing are shown once their pair has left
                ' the payroll; successful ones pass the filter above but add nothing here. Their
                ' IDOperacao is the value ListESocial loaded. Example: pair (10, "B1") stored as
                ' AGUARDANDO_PROCESSAMENTO and absent from this month's payroll gives one extra
                ' row.
                For Each item In listESocial
                    Dim qtd As Integer = listFolha.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador And x.nrBeneficio = item.nrBeneficio).Count
                    If qtd = 0 Then
                        If item.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            Dim novoEvento As New Evento
                            novoEvento.Nome = "S2410"
                            novoEvento.Descricao = "Cadastro de Benefício - Entes Públicos - Início"
                            novoEvento.Grupo = New Utils().GetGrupo(novoEvento.Nome)
                            novoEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenIn/" & Utils.RetornaVersaoXSD(Utils.eventoXml(novoEvento.Nome), [Shared].VersaoEsocial)
                            novoEvento.XSD = Utils.eventoXml(novoEvento.Nome)
                            novoEvento.Protocolo = item.Protocolo
                            novoEvento.XmlRetorno = item.mensagemProcessamento
                            novoEvento.IDOperacao = item.IDOperacao
                            novoEvento.SituacaoEnvio = "Aguardando Processamento"
                            novoEvento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            novoEvento.NumeroRecibo = item.numeroRecibo
                            novoEvento.Observacao = "IDTrabalhador: " & item.IDTrabalhador & " - CPF: " & item.Cpf & " - NomeBeneficiario: " & item.nmBeneficiario & " - NumeroBeneficiario: " & item.nrBeneficio
                            novoEvento.Id = item.IdESocial
                            eventos.Add(novoEvento)
                        End If
                    End If
                Next
            End If

            Return eventos
        Catch ex As Exception
            ' Unlike the list methods, failure returns an empty list rather than Nothing, so
            ' callers can iterate or bind the result without a null check.
            MsgBox(ex.ToString)
            Return New List(Of Evento)
        End Try

    End Function
    ''' <summary>
    ''' Like ListESocial, this returns Nothing on error. The rows come
    ''' ordered by dataHora.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S2410Mapping)
        Try
            Using banco = New Connection().bancoESocial
                ' The latest row is picked per IDTrabalhador only, ignoring nrBeneficio, and the
                ' idTipoRetorno = 1 and excluido tests apply after that pick. Example: a worker
                ' whose newest row has another idTipoRetorno is left out even if an older row has
                ' 1. A worker with two benefits contributes only the row of whichever was stored
                ' most recently.
                Dim sql As String = "SELECT S2410.* FROM S2410 INNER JOIN( " &
                    "SELECT S2410.IDTrabalhador, MAX ( datahora) AS datahora FROM S2410 WHERE tpAmb = " & [Shared].TipoAmbiente & " GROUP BY IDTrabalhador " &
                        ") AS tb1 ON S2410.IDTrabalhador = tb1.IDTrabalhador AND S2410.dataHora = tb1.datahora WHERE S2410.idTipoRetorno = 1 AND S2410.excluido <> 1 ORDER BY S2410.dataHora"
                Return banco.Query(Of S2410Mapping)(sql, buffered:=True).ToList()
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the stored IDOperacao of the row with this worker, benefit and exact dataHora. No
    ''' row gives 0 through SingleOrDefault. More than one row throws, and like any other error ends
    ''' in the Catch, whose Nothing converts to 0 for an Integer. Callers cannot tell a missing row
    ''' from a failure.
    ''' </summary>
    Public Function RetornaIDOperacao(IDTrabalhador As Integer, nrBeneficio As String, DataHora As DateTime) As Integer
        Try
            Using banco = New Connection().bancoESocial
                Dim sql As String = "SELECT IDOperacao FROM S2410 WHERE IDTrabalhador = @IDTrabalhador AND nrBeneficio = @nrBeneficio AND dataHora = @dataHora"
                Return banco.Query(Of Integer)(sql, New With {.IDTrabalhador = IDTrabalhador, .nrBeneficio = nrBeneficio, .dataHora = DataHora}, buffered:=True).SingleOrDefault
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Produces the mappings to submit. Without listaNumeroRecibo it builds new inclusions
    ''' (indRetif 1, no nrRecibo) for payroll pairs with no stored row, or whose stored row was
    ''' rejected or is marked excluido. With it, it builds mappings with indRetif 2 and the stored
    ''' receipt for each listed IdESocial whose pair is still in the payroll. Both lists are
    ''' reloaded on every call, and the field rules are identical in every branch.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2410Mapping)
        Try
            Dim itens As New List(Of S2410Mapping)

            Dim listaESocial As List(Of S2410Mapping) = (New S2410Business().ListESocial())
            ' ListFolha's Nothing on failure makes the loops below throw, so this method then
            ' returns Nothing as well.
            Dim listaFolha As List(Of S2410Mapping) = (New S2410Business().ListFolha())

            If IsNothing(listaNumeroRecibo) Then
                ' With nothing stored, every payroll pair becomes an inclusion, the same mapping
                ' the no-match case below builds.
                If listaESocial.Count = 0 Then
                    For Each itemFolha In listaFolha
                        Dim item As New S2410Mapping

                        ' Header common to new inclusions: indRetif 1, no receipt, procEmi 1, the
                        ' configured environment and versions, the database user and this
                        ' machine's name.
                        item.IDOperacao = OperacaoEvento.INCLUSAO
                        item.indRetif = 1
                        item.nrRecibo = Nothing
                        item.tpAmb = [Shared].TipoAmbiente
                        item.procEmi = 1
                        item.verProc = [Shared].VersaoAplicativoEsocial
                        item.versaoEsocial = [Shared].VersaoEsocial
                        item.Usuario = [Shared].UsuarioBanco
                        item.Maquina = Environment.MachineName

                        item.tpInsc = 1
                        ' nrInsc keeps the first eight characters of [Shared].CNPJEmpregador; Mid
                        ' returns the whole string when it is shorter.
                        item.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                        item.IDTrabalhador = itemFolha.IDTrabalhador
                        item.Cpf = itemFolha.Cpf

                        item.nmBeneficiario = itemFolha.nmBeneficiario
                        item.matricula = itemFolha.matricula
                        item.cnpjOrigem = itemFolha.cnpjOrigem
                        item.cadIni = itemFolha.cadIni
                        ' indSitBenef is sent only when cadIni is "N" and is cleared otherwise.
                        ' Example: cadIni "S" with indSitBenef 1 from ListFolha gives indSitBenef
                        ' Nothing. Neither the indSitBenef 2 nor 3 block below runs, but the
                        ' termination block does, because cadIni is "S".
                        If itemFolha.cadIni = "N" Then
                            item.indSitBenef = itemFolha.indSitBenef
                        Else
                            item.indSitBenef = Nothing
                        End If

                        item.nrBeneficio = itemFolha.nrBeneficio
                        item.dtIniBeneficio = itemFolha.dtIniBeneficio
                        item.dtPublic = itemFolha.dtPublic
                        item.tpBeneficio = itemFolha.tpBeneficio
                        item.tpPlanRP = itemFolha.tpPlanRP

                        item.dsc = itemFolha.dsc

                        item.indDecJud = itemFolha.indDecJud

                        ' tpPenMorte is kept only for tpBeneficio 0601, 0602 or 0603, and cpfInst
                        ' and dtInst additionally need cadIni "N". Example: "0602" with cadIni "S"
                        ' keeps tpPenMorte but leaves cpfInst and dtInst unset.
                        If itemFolha.tpBeneficio = "0601" Or itemFolha.tpBeneficio = "0602" Or itemFolha.tpBeneficio = "0603" Or itemFolha.tpBeneficio = "0603" Then
                            item.tpPenMorte = itemFolha.tpPenMorte
                            If item.cadIni = "N" Then
                                item.cpfInst = itemFolha.cpfInst
                                item.dtInst = itemFolha.dtInst
                            End If
                        End If

                        ' These blocks test item.indSitBenef, which is already cleared unless
                        ' cadIni is "N", so succession (2) and CPF-change (3) data can flow only
                        ' for cadIni "N".
                        If item.indSitBenef = 2 Then
                            item.cnpjOrgaoAnt_sucessaoBenef = itemFolha.cnpjOrgaoAnt_sucessaoBenef
                            item.nrBeneficioAnt_sucessaoBenef = itemFolha.nrBeneficioAnt_sucessaoBenef
                            item.dtTransf_sucessaoBenef = itemFolha.dtTransf_sucessaoBenef
                            item.observacao_sucessaoBenef = itemFolha.observacao_sucessaoBenef
                        End If

                        If item.indSitBenef = 3 Then
                            item.cpfAnt_mudancaCPF = itemFolha.cpfAnt_mudancaCPF
                            item.nrBeneficioAnt_mudancaCPF = itemFolha.nrBeneficioAnt_mudancaCPF
                            item.dtAltCPF_mudancaCPF = itemFolha.dtAltCPF_mudancaCPF
                            item.observacao_mudancaCPF = itemFolha.observacao_mudancaCPF
                        End If

                        ' Termination fields are copied when indSitBenef is 2 or cadIni is "S"; a
                        ' cadIni "N" row with indSitBenef 1 gets none.
                        If item.indSitBenef = 2 Or item.cadIni = "S" Then
                            item.dtTermBeneficio = itemFolha.dtTermBeneficio
                            item.mtvTermino = itemFolha.mtvTermino
                        End If

                        itens.Add(item)
                    Next
                Else
                    For Each itemFolha As S2410Mapping In listaFolha
                        ' A stored row for the pair blocks a new inclusion unless the Else below
                        ' finds it rejected or excluded.
                        Dim qtd As Integer = listaESocial.Where(Function(x) x.IDTrabalhador = itemFolha.IDTrabalhador And x.nrBeneficio = itemFolha.nrBeneficio).Count
                        If qtd = 0 Then
                            Dim item As New S2410Mapping

                            item.IDOperacao = OperacaoEvento.INCLUSAO
                            item.indRetif = 1
                            item.nrRecibo = Nothing
                            item.tpAmb = [Shared].TipoAmbiente
                            item.procEmi = 1
                            item.verProc = [Shared].VersaoAplicativoEsocial
                            item.versaoEsocial = [Shared].VersaoEsocial
                            item.Usuario = [Shared].UsuarioBanco
                            item.Maquina = Environment.MachineName

                            item.tpInsc = 1
                            item.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                            item.IDTrabalhador = itemFolha.IDTrabalhador
                            item.Cpf = itemFolha.Cpf

                            item.nmBeneficiario = itemFolha.nmBeneficiario
                            item.matricula = itemFolha.matricula
                            item.cnpjOrigem = itemFolha.cnpjOrigem
                            item.cadIni = itemFolha.cadIni
                            If itemFolha.cadIni = "N" Then
                                item.indSitBenef = itemFolha.indSitBenef
                            Else
                                item.indSitBenef = Nothing
                            End If

                            item.nrBeneficio = itemFolha.nrBeneficio
                            item.dtIniBeneficio = itemFolha.dtIniBeneficio
                            item.dtPublic = itemFolha.dtPublic
                            item.tpBeneficio = itemFolha.tpBeneficio
                            item.tpPlanRP = itemFolha.tpPlanRP

                            item.dsc = itemFolha.dsc

                            item.indDecJud = itemFolha.indDecJud

                            If itemFolha.tpBeneficio = "0601" Or itemFolha.tpBeneficio = "0602" Or itemFolha.tpBeneficio = "0603" Or itemFolha.tpBeneficio = "0603" Then
                                item.tpPenMorte = itemFolha.tpPenMorte
                                If item.cadIni = "N" Then
                                    item.cpfInst = itemFolha.cpfInst
                                    item.dtInst = itemFolha.dtInst
                                End If
                            End If

                            If item.indSitBenef = 2 Then
                                item.cnpjOrgaoAnt_sucessaoBenef = itemFolha.cnpjOrgaoAnt_sucessaoBenef
                                item.nrBeneficioAnt_sucessaoBenef = itemFolha.nrBeneficioAnt_sucessaoBenef
                                item.dtTransf_sucessaoBenef = itemFolha.dtTransf_sucessaoBenef
                                item.observacao_sucessaoBenef = itemFolha.observacao_sucessaoBenef
                            End If

                            If item.indSitBenef = 3 Then
                                item.cpfAnt_mudancaCPF = itemFolha.cpfAnt_mudancaCPF
                                item.nrBeneficioAnt_mudancaCPF = itemFolha.nrBeneficioAnt_mudancaCPF
                                item.dtAltCPF_mudancaCPF = itemFolha.dtAltCPF_mudancaCPF
                                item.observacao_mudancaCPF = itemFolha.observacao_mudancaCPF
                            End If

                            If item.indSitBenef = 2 Or item.cadIni = "S" Then
                                item.dtTermBeneficio = itemFolha.dtTermBeneficio
                                item.mtvTermino = itemFolha.mtvTermino
                            End If

                            itens.Add(item)
                        Else
                            ' SingleOrDefault throws when two stored rows share the pair, and the
                            ' whole call then returns Nothing.
                            Dim existe = listaESocial.Where(Function(x) x.IDTrabalhador = itemFolha.IDTrabalhador And x.nrBeneficio = itemFolha.nrBeneficio).SingleOrDefault

                            ' Rejected or excluded stored events are built again as fresh
                            ' inclusions with indRetif 1, while successful or still-pending ones
                            ' add nothing. Here excluido counts whatever the idTipoRetorno;
                            ' mostraGridS2410 re-offers excluded events only when they succeeded.
                            If existe.idTipoRetorno = TipoRetorno.REJEITADOS Or existe.excluido Then
                                Dim item As New S2410Mapping

                                item.IDOperacao = OperacaoEvento.INCLUSAO
                                item.indRetif = 1
                                item.nrRecibo = Nothing
                                item.tpAmb = [Shared].TipoAmbiente
                                item.procEmi = 1
                                item.verProc = [Shared].VersaoAplicativoEsocial
                                item.versaoEsocial = [Shared].VersaoEsocial
                                item.Usuario = [Shared].UsuarioBanco
                                item.Maquina = Environment.MachineName

                                item.tpInsc = 1
                                item.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                                item.IDTrabalhador = itemFolha.IDTrabalhador
                                item.Cpf = itemFolha.Cpf

                                item.nmBeneficiario = itemFolha.nmBeneficiario
                                item.matricula = itemFolha.matricula
                                item.cnpjOrigem = itemFolha.cnpjOrigem
                                item.cadIni = itemFolha.cadIni
                                If itemFolha.cadIni = "N" Then
                                    item.indSitBenef = itemFolha.indSitBenef
                                Else
                                    item.indSitBenef = Nothing
                                End If

                                item.nrBeneficio = itemFolha.nrBeneficio
                                item.dtIniBeneficio = itemFolha.dtIniBeneficio
                                item.dtPublic = itemFolha.dtPublic
                                item.tpBeneficio = itemFolha.tpBeneficio
                                item.tpPlanRP = itemFolha.tpPlanRP

                                item.dsc = itemFolha.dsc

                                item.indDecJud = itemFolha.indDecJud

                                If itemFolha.tpBeneficio = "0601" Or itemFolha.tpBeneficio = "0602" Or itemFolha.tpBeneficio = "0603" Or itemFolha.tpBeneficio = "0603" Then
                                    item.tpPenMorte = itemFolha.tpPenMorte
                                    If item.cadIni = "N" Then
                                        item.cpfInst = itemFolha.cpfInst
                                        item.dtInst = itemFolha.dtInst
                                    End If
                                End If

                                If item.indSitBenef = 2 Then
                                    item.cnpjOrgaoAnt_sucessaoBenef = itemFolha.cnpjOrgaoAnt_sucessaoBenef
                                    item.nrBeneficioAnt_sucessaoBenef = itemFolha.nrBeneficioAnt_sucessaoBenef
                                    item.dtTransf_sucessaoBenef = itemFolha.dtTransf_sucessaoBenef
                                    item.observacao_sucessaoBenef = itemFolha.observacao_sucessaoBenef
                                End If

                                If item.indSitBenef = 3 Then
                                    item.cpfAnt_mudancaCPF = itemFolha.cpfAnt_mudancaCPF
                                    item.nrBeneficioAnt_mudancaCPF = itemFolha.nrBeneficioAnt_mudancaCPF
                                    item.dtAltCPF_mudancaCPF = itemFolha.dtAltCPF_mudancaCPF
                                    item.observacao_mudancaCPF = itemFolha.observacao_mudancaCPF
                                End If

                                If item.indSitBenef = 2 Or item.cadIni = "S" Then
                                    item.dtTermBeneficio = itemFolha.dtTermBeneficio
                                    item.mtvTermino = itemFolha.mtvTermino
                                End If

                                itens.Add(item)
                            End If

                        End If

                    Next
                End If
            Else
                For Each itemMigrados In listaNumeroRecibo
                    ' Each listed IdESocial is looked up only among the latest stored rows. An
                    ' IdESocial that is not the newest row for its pair gives existeESocial
                    ' Nothing, and the payroll match below then throws as soon as listaFolha has a
                    ' row.
                    Dim existeESocial = listaESocial.Where(Function(x) x.IdESocial = itemMigrados.IdESocial).SingleOrDefault
                    ' This payroll match uses IDTrabalhador and nrBeneficio. A pair with more
                    ' than one payroll row makes SingleOrDefault throw, and the whole call
                    ' returns Nothing. A pair no longer in this month's payroll gives Nothing
                    ' here and is skipped below.
                    Dim existeFolha = listaFolha.Where(Function(x) x.IDTrabalhador = existeESocial.IDTrabalhador And x.nrBeneficio = existeESocial.nrBeneficio).SingleOrDefault

                    If Not IsNothing(existeFolha) Then
                        Dim item As New S2410Mapping

                        item.IDOperacao = OperacaoEvento.INCLUSAO
                        ' indRetif 2 together with the stored numeroRecibo is what sets these
                        ' mappings apart from the inclusions above; IDOperacao still carries
                        ' INCLUSAO.
                        item.indRetif = 2
                        item.nrRecibo = existeESocial.numeroRecibo
                        item.tpAmb = [Shared].TipoAmbiente
                        item.procEmi = 1
                        item.verProc = [Shared].VersaoAplicativoEsocial
                        item.versaoEsocial = [Shared].VersaoEsocial
                        item.Usuario = [Shared].UsuarioBanco
                        item.Maquina = Environment.MachineName

                        item.tpInsc = 1
                        item.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                        ' Every content field comes from the current payroll row, not from the
                        ' stored event, so the mapping carries this month's data under the old
                        ' receipt.
                        item.IDTrabalhador = existeFolha.IDTrabalhador
                        item.Cpf = existeFolha.Cpf

                        item.nmBeneficiario = existeFolha.nmBeneficiario
                        item.matricula = existeFolha.matricula
                        item.cnpjOrigem = existeFolha.cnpjOrigem
                        item.cadIni = existeFolha.cadIni
                        If existeFolha.cadIni = "N" Then
                            item.indSitBenef = existeFolha.indSitBenef
                        Else
                            item.indSitBenef = Nothing
                        End If

                        item.nrBeneficio = existeFolha.nrBeneficio
                        item.dtIniBeneficio = existeFolha.dtIniBeneficio
                        item.dtPublic = existeFolha.dtPublic
                        item.tpBeneficio = existeFolha.tpBeneficio
                        item.tpPlanRP = existeFolha.tpPlanRP

                        item.dsc = existeFolha.dsc

                        item.indDecJud = existeFolha.indDecJud

                        If existeFolha.tpBeneficio = "0601" Or existeFolha.tpBeneficio = "0602" Or existeFolha.tpBeneficio = "0603" Or existeFolha.tpBeneficio = "0603" Then
                            item.tpPenMorte = existeFolha.tpPenMorte
                            If item.cadIni = "N" Then
                                item.cpfInst = existeFolha.cpfInst
                                item.dtInst = existeFolha.dtInst
                            End If
                        End If

                        If item.indSitBenef = 2 Then
                            item.cnpjOrgaoAnt_sucessaoBenef = existeFolha.cnpjOrgaoAnt_sucessaoBenef
                            item.nrBeneficioAnt_sucessaoBenef = existeFolha.nrBeneficioAnt_sucessaoBenef
                            item.dtTransf_sucessaoBenef = existeFolha.dtTransf_sucessaoBenef
                            item.observacao_sucessaoBenef = existeFolha.observacao_sucessaoBenef
                        End If

                        If item.indSitBenef = 3 Then
                            item.cpfAnt_mudancaCPF = existeFolha.cpfAnt_mudancaCPF
                            item.nrBeneficioAnt_mudancaCPF = existeFolha.nrBeneficioAnt_mudancaCPF
                            item.dtAltCPF_mudancaCPF = existeFolha.dtAltCPF_mudancaCPF
                            item.observacao_mudancaCPF = existeFolha.observacao_mudancaCPF
                        End If

                        If item.indSitBenef = 2 Or item.cadIni = "S" Then
                            item.dtTermBeneficio = existeFolha.dtTermBeneficio
                            item.mtvTermino = existeFolha.mtvTermino
                        End If

                        itens.Add(item)
                    End If

                Next
            End If

            ' The list can be empty, for example when every payroll pair already has a successful
            ' or pending stored event.
            Return itens
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Writes the protocol into the logXml table, not S2410, on the row whose id equals the
    ''' mapping's IdESocial. The affected-row count is discarded, so True means only that the
    ''' statement ran.
    ''' </summary>
    Public Function UpdateEventoAceito(s2410 As S2410Mapping) As Boolean
        Try
            Using banco = New Connection().bancoESocial
                Dim lista = banco.Execute("UPDATE logXml SET protocolo = @protocolo WHERE  id = @idESocial", s2410)
                Return True
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    Public Function LimpaBase() As Boolean
        Try
            Using banco = New Connection().bancoESocial
                ' Deletes rows with tpAmb = 2 whatever [Shared].TipoAmbiente is set to.
                Dim sql As String = "delete from S2410 where tpAmb = 2"
                ' False comes back both on error and when no row matched, so an already empty set
                ' also reports False, without a message.
                Return banco.Execute(sql) <> 0
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Parses an XML holding an "evento" element and a "recibo" element, each wrapping an "eSocial"
    ''' document, into one mapping. Unless the event id is already in S2410, it then stores the
    ''' mapping through Insert and Utils.InsertLog. Each wrapped document is reparsed alone and
    ''' loaded into a DataSet whose inferred tables are named after elements. Fields are read table
    ''' by table, with later rows overwriting earlier ones.
    ''' </summary>
    Public Function DeserializeXML(xml As String) As S2410Mapping
        Try

            Dim xdoc = XDocument.Parse(xml)
            ' GetElement returns the first match in document order regardless of namespace. If
            ' "evento" is absent it returns Nothing and ToString throws, ending in the Catch.
            Dim elementEvento As XElement = GetElement(xdoc, "evento")
            Dim xmlEvento = elementEvento.ToString()
            ' Reparsing the element's text gives a document rooted at the event, so the "eSocial"
            ' search cannot reach elements outside it.
            Dim xdocEvento = XDocument.Parse(xmlEvento)
            Dim elementESocial As XElement = GetElement(xdocEvento, "eSocial")
            Dim xmlEsocial As String = elementESocial.ToString()

            Dim xdocEsocial = XDocument.Parse(xmlEsocial)
            Dim dsESocial As New DataSet()
            ' ReadXml infers one table per element that has child elements or attributes, with
            ' simple children and attributes as columns; the table names read below depend on that
            ' inference.
            dsESocial.ReadXml(xdocEsocial.CreateReader())

            ''RECIBO
            Dim elementRecibo As XElement = GetElement(xdoc, "recibo")
            ' "recibo" is searched across the whole input, so the first element with that local
            ' name anywhere in it is used.
            Dim xmlRecibo = elementRecibo.ToString()
            Dim xdocRecibo = XDocument.Parse(xmlRecibo)
            Dim elementESocialRecibo As XElement = GetElement(xdocRecibo, "eSocial")
            Dim xmlEsocialRecibo As String = elementESocialRecibo.ToString()

            Dim xdocEsocialRecibo = XDocument.Parse(xmlEsocialRecibo)
            Dim dsEsocialRecibo As New DataSet()
            dsEsocialRecibo.ReadXml(xdocEsocialRecibo.CreateReader())

            Dim S2410 As New S2410Mapping
            S2410.Usuario = [Shared].UsuarioBanco
            S2410.Maquina = Environment.MachineName

            ' The "recepcao" table is required: if absent, .Rows on Nothing throws. dhRecepcao is
            ' parsed with CDate and reformatted as yyyy-MM-dd HH:mm:ss before being stored in
            ' dataHora.
            Dim tabelaRecebido = dsEsocialRecibo.Tables("recepcao")
            For Each r As DataRow In tabelaRecebido.Rows
                Dim dataHora As String = CDate(r.Item("dhRecepcao")).ToString("yyyy-MM-dd HH:mm:ss")
                S2410.dataHora = dataHora
            Next

            ' Reads the same "recepcao" table a second time, this time for protocoloEnvioLote.
            Dim tabelaProtocolo = dsEsocialRecibo.Tables("recepcao")
            For Each r As DataRow In tabelaProtocolo.Rows
                Dim Protocolo As String = r.Item("protocoloEnvioLote").ToString()
                S2410.Protocolo = Protocolo
            Next

            ' The receipt table is optional; without it numeroRecibo stays empty and the event is
            ' classified as rejected below.
            Dim tabelaNumeroRecibo = dsEsocialRecibo.Tables("recibo")
            If Not IsNothing(tabelaNumeroRecibo) Then
                For Each r As DataRow In tabelaNumeroRecibo.Rows
                    Dim numeroRecibo As String = r.Item("nrRecibo").ToString()
                    S2410.numeroRecibo = numeroRecibo
                Next
            End If

            ' Classification rests only on the receipt number. Example: a nrRecibo of "1.2.3"
            ' gives SUCESSO, with the whole receipt XML kept in mensagemProcessamento. An empty or
            ' missing one gives REJEITADOS with no message stored.
            If Not String.IsNullOrEmpty(S2410.numeroRecibo) Then
                S2410.idTipoRetorno = TipoRetorno.SUCESSO
                S2410.mensagemProcessamento = xmlEsocialRecibo
            Else
                S2410.idTipoRetorno = TipoRetorno.REJEITADOS
            End If
            ' Imported events are set as not excluded, as inclusions, with retornoProcessamento
            ' True and the configured versaoEsocial rather than any version found in the XML.
            S2410.excluido = False

            S2410.IDOperacao = OperacaoEvento.INCLUSAO
            S2410.retornoProcessamento = True
            S2410.versaoEsocial = [Shared].VersaoEsocial

            Dim tabelaEventoPrincipal = dsESocial.Tables("evtCdBenIn")
            If Not IsNothing(tabelaEventoPrincipal) Then
                For Each r As DataRow In tabelaEventoPrincipal.Rows()
                    ' The id comes from the evtCdBenIn table; an XML for another event type has no
                    ' such table, so IdESocial stays empty.
                    Dim id As String = r.Item("id").ToString()
                    S2410.IdESocial = id
                Next
            End If


            ' Without an event id nothing is inserted or logged and Nothing is returned, even
            ' though the receipt was already parsed.
            If String.IsNullOrEmpty(S2410.IdESocial) Then Return Nothing

            ' ideEvento is required, and ideEmpregador below too: a missing table makes .Rows
            ' throw. The text values are assigned to the mapping's properties through VB's
            ' implicit conversions.
            Dim tabelaIdEvento = dsESocial.Tables("ideEvento")
            For Each r As DataRow In tabelaIdEvento.Rows()
                S2410.indRetif = r.Item("indRetif").ToString()
                ' nrRecibo is read only when the column exists, because DataRow.Item throws for an
                ' unknown column name.
                If r.Table.Columns.Contains("nrRecibo") Then S2410.nrRecibo = r.Item("nrRecibo").ToString()
                S2410.tpAmb = r.Item("tpAmb").ToString()
                S2410.procEmi = r.Item("procEmi").ToString()
                S2410.verProc = r.Item("verProc").ToString()
            Next

            Dim tabelaEmpregador = dsESocial.Tables("ideEmpregador")
            For Each r As DataRow In tabelaEmpregador.Rows()
                Dim tpInsc As String = r.Item("tpInsc").ToString()
                Dim nrInsc As String = r.Item("nrInsc").ToString()
                S2410.tpInsc = tpInsc
                S2410.nrInsc = nrInsc
            Next

            Dim tabelaBeneficiario = dsESocial.Tables("beneficiario")
            If Not IsNothing(tabelaBeneficiario) Then
                For Each r As DataRow In tabelaBeneficiario.Rows()
                    Dim cpf As String = r.Item("cpfBenef").ToString()
                    S2410.Cpf = cpf
                    If r.Table.Columns.Contains("matricula") Then
                        Dim matricula As String = r.Item("matricula").ToString()
                        S2410.matricula = matricula
                        ' IDTrabalhador is resolved from the CPF and the part of matricula after
                        ' the first "-". Example: "A-123" passes 123 to BuscaIDTrabalhador, and
                        ' "1-2-3" passes 2. A matricula with no "-" makes split(1) throw and the
                        ' whole parse returns Nothing; a non-numeric second part fails the
                        ' conversion to Integer.
                        Dim split As List(Of String) = S2410.matricula.Split("-").ToList
                        Dim matriculaSemRAT As String = split(1)
                        ' BuscaIDTrabalhador gives 0 when no payroll row of the current
                        ' [Shared].Ano and [Shared].Mes matches, and the name lookup then runs
                        ' with that 0.
                        S2410.IDTrabalhador = BuscaIDTrabalhador(S2410.Cpf, matriculaSemRAT)
                        S2410.nmBeneficiario = BuscaNome(S2410.IDTrabalhador)
                    End If

                    If r.Table.Columns.Contains("cnpjOrigem") Then
                        Dim cnpjOrigem As String = r.Item("cnpjOrigem").ToString()
                        S2410.cnpjOrigem = cnpjOrigem
                    End If
                Next
            End If

            Dim tabelaInfoBenInicio = dsESocial.Tables("infoBenInicio")
            If Not IsNothing(tabelaInfoBenInicio) Then
                For Each r As DataRow In tabelaInfoBenInicio.Rows()
                    ' cadIni, nrBeneficio and dtIniBeneficio are read without a column check, so
                    ' infoBenInicio must carry them; indSitBenef and dtPublic are optional.
                    Dim cadIni As String = r.Item("cadIni").ToString()
                    S2410.cadIni = cadIni
                    If r.Table.Columns.Contains("indSitBenef") Then
                        Dim indSitBenef As String = r.Item("indSitBenef").ToString()
                        S2410.indSitBenef = indSitBenef
                    End If

                    Dim nrBeneficio As String = r.Item("nrBeneficio").ToString()
                    S2410.nrBeneficio = nrBeneficio

                    Dim dtIniBeneficio As String = r.Item("dtIniBeneficio").ToString()
                    S2410.dtIniBeneficio = dtIniBeneficio

                    If r.Table.Columns.Contains("dtPublic") Then
                        Dim dtPublic As String = r.Item("dtPublic").ToString()
                        S2410.dtPublic = dtPublic
                    End If

                Next
            End If

            Dim tabelaDadosBeneficio = dsESocial.Tables("dadosBeneficio")
            If Not IsNothing(tabelaDadosBeneficio) Then
                For Each r As DataRow In tabelaDadosBeneficio.Rows()
                    ' tpBeneficio and tpPlanRP are required columns of dadosBeneficio; dsc and
                    ' indDecJud are optional.
                    Dim tpBeneficio As String = r.Item("tpBeneficio").ToString()
                    S2410.tpBeneficio = tpBeneficio

                    Dim tpPlanRP As String = r.Item("tpPlanRP").ToString()
                    S2410.tpPlanRP = tpPlanRP

                    If r.Table.Columns.Contains("dsc") Then
                        Dim dsc As String = r.Item("dsc").ToString()
                        S2410.dsc = dsc
                    End If

                    If r.Table.Columns.Contains("indDecJud") Then
                        Dim indDecJud As String = r.Item("indDecJud").ToString()
                        S2410.indDecJud = indDecJud
                    End If

                Next
            End If

            Dim tabelaPensionistaTipoPensaoMorte = dsESocial.Tables("infoPenMorte")
            If Not IsNothing(tabelaPensionistaTipoPensaoMorte) Then
                For Each r As DataRow In tabelaPensionistaTipoPensaoMorte.Rows()
                    If r.Table.Columns.Contains("tpPenMorte") Then
                        ' The text is converted to Integer on this line, so a non-numeric
                        ' tpPenMorte throws and ends the parse.
                        Dim tpPenMorte As Integer = r.Item("tpPenMorte").ToString()
                        S2410.tpPenMorte = tpPenMorte
                    End If
                Next
            End If


            Dim tabelaPensionitaPensionista = dsESocial.Tables("instPenMorte")
            If Not IsNothing(tabelaPensionitaPensionista) Then
                For Each r As DataRow In tabelaPensionitaPensionista.Rows()
                    ' cpfInst and dtInst are both required once an instPenMorte table exists.
                    Dim cpfInst As String = r.Item("cpfInst").ToString()
                    S2410.cpfInst = cpfInst

                    Dim dtInst As String = r.Item("dtInst").ToString()
                    S2410.dtInst = dtInst
                Next
            End If

            Dim tabelaPensionitaSucessaoBeneficio = dsESocial.Tables("sucessaoBenef")
            If Not IsNothing(tabelaPensionitaSucessaoBeneficio) Then
                For Each r As DataRow In tabelaPensionitaSucessaoBeneficio.Rows()
                    ' The succession and CPF-change tables each have an optional "observacao"
                    ' column; each table is read separately, so the two values land in separate
                    ' properties.
                    Dim cnpjOrgaoAnt As String = r.Item("cnpjOrgaoAnt").ToString()
                    S2410.cnpjOrgaoAnt_sucessaoBenef = cnpjOrgaoAnt

                    Dim nrBeneficioAnt As String = r.Item("nrBeneficioAnt").ToString()
                    S2410.nrBeneficioAnt_sucessaoBenef = nrBeneficioAnt

                    Dim dtTransf As String = r.Item("dtTransf").ToString()
                    S2410.dtTransf_sucessaoBenef = dtTransf

                    If r.Table.Columns.Contains("observacao") Then
                        Dim observacao_sucessaoBenef As String = r.Item("observacao").ToString()
                        S2410.observacao_sucessaoBenef = observacao_sucessaoBenef
                    End If

                Next
            End If

            Dim tabelaPensionitaCpf = dsESocial.Tables("mudancaCPF")
            If Not IsNothing(tabelaPensionitaCpf) Then
                For Each r As DataRow In tabelaPensionitaCpf.Rows()
                    Dim cpfAnt As String = r.Item("cpfAnt").ToString()
                    S2410.cpfAnt_mudancaCPF = cpfAnt

                    Dim nrBeneficioAnt As String = r.Item("nrBeneficioAnt").ToString()
                    S2410.nrBeneficioAnt_mudancaCPF = nrBeneficioAnt

                    Dim dtAltCPF As String = r.Item("dtAltCPF").ToString()
                    S2410.dtAltCPF_mudancaCPF = dtAltCPF

                    If r.Table.Columns.Contains("observacao") Then
                        Dim observacao_mudancaCPF As String = r.Item("observacao").ToString()
                        S2410.observacao_mudancaCPF = observacao_mudancaCPF
                    End If

                Next
            End If

            Dim tabelaTermino = dsESocial.Tables("infoBenTermino")
            If Not IsNothing(tabelaTermino) Then
                For Each r As DataRow In tabelaTermino.Rows()
                    ' dtTermBeneficio and mtvTermino are both required once infoBenTermino is
                    ' present.
                    Dim dtTermBeneficio As String = r.Item("dtTermBeneficio").ToString()
                    S2410.dtTermBeneficio = dtTermBeneficio

                    Dim mtvTermino As String = r.Item("mtvTermino").ToString()
                    S2410.mtvTermino = mtvTermino

                Next
            End If

            If Not IsNothing(S2410) Then
                ' Reimporting the same event id is skipped, but the parsed mapping is still
                ' returned. If the count query fails it yields -1, so the insert is not
                ' attempted.
                Dim reg = VerificaRegitroS2410(S2410.IdESocial)
                If reg = 0 Then
                    ' The return type goes into Insert as IDTipoRetono. The log row is written
                    ' only after a successful insert, so the event XML, receipt XML, dataHora and
                    ' protocol are logged once per newly stored event.
                    If Insert(S2410, S2410.idTipoRetorno) Then
                        Utils.InsertLog(S2410.IdESocial.ToString, "S2410", xmlEvento, xmlEsocialRecibo, S2410.dataHora, S2410.Protocolo)
                    End If
                End If
            End If

            ' The mapping is returned whether it was newly inserted, skipped as already stored, or
            ' failed to insert, so a non-Nothing result does not mean a row was written.
            Return S2410
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Nothing also comes back earlier for a missing event id, so callers cannot tell that
            ' case from a failure by the result alone.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Walks every node depth-first in document order and returns the first XElement whose local
    ''' name equals elementName. Namespace and prefix are ignored, and the match is case-sensitive.
    ''' Returns Nothing when none matches, which the callers in DeserializeXML turn into an
    ''' exception at ToString.
    ''' </summary>
    Public Function GetElement(doc As XDocument, elementName As String) As XElement
        For Each node In doc.DescendantNodes
            If TypeOf node Is XElement Then
                Dim element As XElement = DirectCast(node, XElement)
                If element.Name.LocalName.Equals(elementName) Then
                    Return element
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Counts S2410 rows with this event id. On error it shows the message and returns -1.
    ''' </summary>
    Public Function VerificaRegitroS2410(idEsocial As String) As Integer
        Try
            Using banco = New Connection().bancoESocial
                ' Counts rows with this idEsocial in any tpAmb, excluded or not; any count other
                ' than 0 makes DeserializeXML skip the insert.
                Dim sql As String = "select count(*) from s2410 where idEsocial = @idEsocial"
                Return banco.Query(Of Integer)(sql, New With {.idEsocial = idEsocial}, buffered:=True).SingleOrDefault
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Resolves IDTrabalhador from a CPF and chapa within the current month's payroll, using the
    ''' same movement-code, NaoGerarEsocial, ATIVID and PensaoJudicial filters as the driving query
    ''' of ListFolha. With no match, FirstOrDefault gives Nothing and reading IDTrabalhador throws.
    ''' The Catch's Nothing then converts to 0 after a message.
    ''' </summary>
    Public Function BuscaIDTrabalhador(cpf As String, matricula As Integer) As Integer
        Try
            Using banco = New Connection().banco
                Dim sql = "SELECT DISTINCT afpai09.CPF AS cpf, AFPAI09.chapa AS matricula, AFPAI09.ID as IDTrabalhador" &
                    " FROM AFPAI09" &
                    " LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa" &
                    " WHERE AFPAI07.ano = @ano AND AFPAI07.mes = @mes" &
                    " AND AFPAI07.TIPMOVTO IN(6, 7, 9, 17, 18, 19, 21, 23, 24) AND AFPAI07.NaoGerarEsocial = 0 AND afpai07.ATIVID = 0" &
                    " AND ( AFPAI09.PensaoJudicial IS NULL OR AFPAI09.PensaoJudicial <> 'S')" &
                    " ORDER BY afpai09.cpf"
                Dim lista As List(Of S2410Mapping) = banco.Query(Of S2410Mapping)(sql, New With {.ano = [Shared].Ano, .mes = [Shared].Mes}, buffered:=True).ToList()
                ' All qualifying rows for the month are loaded and filtered in memory. Leading
                ' zeros in chapa do not affect the match against the integer matricula; for
                ' example, chapa "0101" matches 101.
                Dim retorno = lista.Where(Function(x) x.Cpf = cpf And x.matricula = matricula).FirstOrDefault.IDTrabalhador
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns AFPAI09.NOME for the ID, or Nothing when no row exists or on error. The ID is placed
    ''' in the SQL text as an integer, and two rows sharing the ID make SingleOrDefault throw, which
    ''' the Catch also turns into Nothing.
    ''' </summary>
    Public Function BuscaNome(IDtrabalhador As Integer) As String
        Try
            Using banco = New Connection().banco
                Dim sql = "SELECT NOME FROM AFPAI09 WHERE ID = " & IDtrabalhador
                Return banco.Query(Of String)(sql, buffered:=True).SingleOrDefault
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
End Class
