' Builds, compares and stores S-2230 temporary-absence events for eSocial, covering both ordinary
' absences and vacations. S2230Business reads current items from the payroll database
' (Connection().banco) and stored event rows from the S2230 table (Connection().bancoESocial). It
' pairs them by worker ID plus either an absence ID or a vacation ID. ListFolha and ListESocial
' feed mostraGridS2230, which derives a status row per item, and RETORNA_DADOS, which builds the
' records to send. DeserializeXML turns a returned event and its receipt back into a stored row
' through Insert, and S2230Mapping is the single row shape that every query, insert and XML read
' fills.
Imports System.ServiceModel
Imports System.Runtime.Serialization
Imports System.Data.SqlClient
Imports Dapper
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data.SqlTypes
Imports System.Xml.Linq

''' <summary>
''' Methods that touch a database open and dispose their own connection in a Using block, so no
''' state is kept between calls, and several methods create a fresh S2230Business just to call a
''' sibling. Most methods catch their own errors, show them with MsgBox and hand back Nothing,
''' False, 0 or an empty list. Callers must therefore check those values rather than rely on
''' exceptions. RETORNA_DADOS rethrows, and GetElement has no handler.
''' </summary>
Public Class S2230Business

    ''' <summary>
    ''' Returns a one-item list whose record is filled with fixed literal values rather than query
    ''' results. Nothing comes back only if creating the connection throws.
    ''' </summary>
    Function [Get]() As List(Of S2230Mapping)

        Try
            Using conn = New Connection().banco

                Dim lista As New List(Of S2230Mapping)

                Dim dados As New S2230Mapping
                dados.indRetif = 1
                dados.nrRecibo = ""
                dados.tpAmb = 2
                dados.procEmi = 1
                dados.verProc = VersaoAplicativoEsocial
                dados.tpInsc = 1
                dados.nrInsc = "11222333"
                dados.Cpf = "12345678909"
                dados.matricula = "951"
                dados.dtIniAfast = "2017-08-20"
                dados.codMotAfast = "01"
                dados.dtTermAfast = "2017-08-22"
                lista.Add(dados)


                Return lista

            End Using
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Function Insert(s2230 As S2230Mapping, IDTipoRetono As Integer) As Boolean
        Try

            Using conn As SqlConnection = New Connection().bancoESocial

                Dim sql As String
                ' IDTipoRetorno is written straight into the VALUES text from the IDTipoRetono
                ' argument rather than bound from s2230, and excluido is stored as the literal 0
                ' on every insert.
                sql = "INSERT INTO S2230(" & _
                        "idESocial, " & _
                        "protocolo, " & _
                        "retornoProcessamento, " & _
                        "mensagemProcessamento, " & _
                        "dataHora, " & _
                        "usuario, " & _
                        "maquina, " & _
                        "IDTipoRetorno, " & _
                        "IDOperacao, " & _
                        "numeroRecibo, " & _
                        "cpf, " & _
                        "matricula, " & _
                        "codCateg, " & _
                        "dtIniAfast, " & _
                        "codMotAfast, " & _
                        "infoMesmoMtv, " & _
                        "tpAcidTransito, " & _
                        "observacao, " & _
                        "dtInicio, " & _
                        "dtFim, " & _
                        "cnpjCess, " & _
                        "infOnus, " & _
                        "cnpjSind, " & _
                        "infOnusRemun, " & _
                        "cnpjMandElet, " & _
                        "indRemunCargo, " & _
                        "origRetif, " & _
                        "tpProc, " & _
                        "nrProc, " & _
                        "dtTermAfast, " & _
                        "tpAmb, " & _
                        "verProc, " & _
                        "versaoEsocial, " & _
                        "excluido, " & _
                        "IDTrabalhador, " & _
                        "nrRecibo, " & _
                        "nmTrab, " & _
                        "IDAfastamento, " & _
                        "tpInsc, " & _
                        "nrInsc, " & _
                        "indRetif, " & _
                        "procEmi, " & _
                        "IDFerias) " & _
                "VALUES (" & _
                        "@idESocial, " & _
                        "@protocolo, " & _
                        "@retornoProcessamento, " & _
                        "@mensagemProcessamento, " & _
                        "@dataHora, " & _
                        "@usuario, " & _
                        "@maquina, " & _
                        "" & IDTipoRetono & ", " & _
                        "@IDOperacao, " & _
                        "@numeroRecibo, " & _
                        "@cpf, " & _
                        "@matricula, " & _
                        "@codCateg, " & _
                        "@dtIniAfast, " & _
                        "@codMotAfast, " & _
                        "@infoMesmoMtv, " & _
                        "@tpAcidTransito, " & _
                        "@observacao, " & _
                        "@dtInicio, " & _
                        "@dtFim, " & _
                        "@cnpjCess, " & _
                        "@infOnus, " & _
                        "@cnpjSind, " & _
                        "@infOnusRemun, " & _
                        "@cnpjMandElet, " & _
                        "@indRemunCargo, " & _
                        "@origRetif, " & _
                        "@tpProc, " & _
                        "@nrProc, " & _
                        "@dtTermAfast, " & _
                        "@tpAmb, " & _
                        "@verProc, " & _
                        "@versaoEsocial, " & _
                         "0, " & _
                        "@IDTrabalhador, " & _
                        "@nrRecibo, " & _
                        "@nmTrab, " & _
                        "@IDAfastamento, " & _
                        "@tpInsc, " & _
                        "@nrInsc, " & _
                        "@indRetif, " & _
                        "@procEmi, " & _
                        "@IDFerias) "

                ' Execute returns the number of rows affected, and the Return converts that
                ' Integer to Boolean. One inserted row therefore gives True, and zero would give
                ' False.
                Dim result = conn.Execute(sql, s2230)
                Return result

            End Using

        Catch ex As Exception
            ' The caller only sees False, so a failed insert is distinguishable from success but
            ' not from a zero-row insert.
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records the processing outcome on every S2230 row with the given IdESocial. Both branches
    ''' write the flag, the message and the return type. Only a True outcome also writes
    ''' numeroRecibo, so a failed processing keeps whatever receipt the row already had. True is
    ''' returned once the statement runs, even when no row matched.
    ''' </summary>
    Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean

        Try
            Using bancoESocial = New Connection().bancoESocial

                If retornoProcessamento = True Then

                    ' The anonymous object's members take the variable names, and those names
                    ' become the @ parameters, so each name must match its placeholder in the SQL
                    ' text.
                    bancoESocial.Execute("UPDATE S2230 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial", New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, IdESocial})

                    Return True
                Else

                    bancoESocial.Execute("UPDATE S2230 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial", New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, IdESocial})

                    Return True
                End If

            End Using
        Catch ex As Exception
            ' Any database error is shown as critical and reported as False.
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the newest stored row for each worker and absence and for each worker and vacation,
    ''' limited to the current TipoAmbiente. Excluded rows are filtered out before MAX, so an
    ''' excluded row never becomes the newest and an older surviving row takes its place. On error
    ''' it shows the message and returns Nothing, which makes callers that read Count throw.
    ''' </summary>
    Function ListESocial() As List(Of S2230Mapping)

        Try
            Using bancoESocial = New Connection().bancoESocial

                Dim lista = New List(Of S2230Mapping)()

                'Último registro de cada afastamento

                Dim join As String = "SELECT S2230.* FROM S2230 INNER JOIN( SELECT IDTrabalhador, IDAfastamento, MAX ( dataHora) AS datahora FROM S2230 WHERE tpAmb = " & TipoAmbiente & " AND excluido = 0 GROUP BY IDTrabalhador, IDAfastamento ) AS tb1 ON tb1.IDTrabalhador = S2230.IDTrabalhador AND S2230.idAfastamento = tb1.IDafastamento AND tb1.dataHora = S2230.datahora"

                ' Example: worker 7, absence 40, rows at 10:00, 11:00 and 12:00 with the 12:00 row
                ' excluded; the subquery yields 11:00 and only that row is returned. Vacation rows
                ' have a NULL IDAfastamento, so the equality join drops them here. Two rows
                ' sharing the newest time both come back.
                Dim dados = bancoESocial.Query(Of S2230Mapping)(join).ToList
                lista.AddRange(dados)

                'Último registro de cada férias

                Dim join2 As String = "SELECT S2230.* FROM S2230 INNER JOIN( SELECT IDTrabalhador, IDFerias, MAX ( dataHora) AS datahora FROM S2230 WHERE tpAmb = " & TipoAmbiente & " AND excluido = 0 GROUP BY IDTrabalhador, IDFerias ) AS tb1 ON tb1.IDTrabalhador = S2230.IDTrabalhador AND S2230.IDFerias = tb1.IDFerias AND tb1.dataHora = S2230.datahora"

                ' Same rule for vacations. Absence rows have a NULL IDFerias and fall out of this
                ' join, so a row carrying only one of the two IDs is returned by only one of the
                ' two queries.
                Dim dados2 = bancoESocial.Query(Of S2230Mapping)(join2).ToList
                lista.AddRange(dados2)

                Return lista

            End Using
        Catch ex As Exception
            ' On failure the list is lost entirely, and callers receive Nothing rather than the
            ' rows read so far.
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds the current payroll items for the selected Ano and Mes. It first collects keys, one
    ''' per absence and one per vacation, then loads detail lists in bulk and fills each key by
    ''' searching those lists in memory. Any exception, including a lookup that finds more than one
    ''' match, is shown and yields an empty list rather than a partial one.
    ''' </summary>
    Function ListFolha() As List(Of S2230Mapping)
        Try
            Using bancoSQL = New Connection().banco

                Dim lista = New List(Of S2230Mapping)()

                Dim listaDados = New List(Of S2230Mapping)()

                'Retorna os IDs dos trabalhadores e dos afastamentos 

                Dim _idTrabalhador As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI99.id AS IDAfastamento FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI99 ON AFPAI99.CODEMP = AFPAI07.CODEMP AND AFPAI99.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI99.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = " & Ano & " AND AFPAI07.MES = " & Mes & " AND AFPAI07.NaoGerarEsocial = 0 AND (AFPAI99.NaoGerarEsocial = 0 or AFPAI99.NaoGerarEsocial is null) AND ( AFPAI99.EXCLUSAO IS NULL AND AFPAI99.TIPO = 2 AND AFPAI99.RETORNO >= '" & DataObrigatoriedadeFase2.ToString("yyyy-MM-dd") & "' ) and AFPAI99.CODMOTeSOCIAL <> 15 and AFPAI99.retorno > '2021-10-01' ORDER BY AFPAI09.ID"

                ' Absence keys: active payroll entries of the month joined to type-2 absence
                ' records that are not deleted, not flagged to skip and whose motive is not 15.
                ' The return date must fall on or after DataObrigatoriedadeFase2 and after a fixed
                ' cut-off. Because the WHERE clause tests AFPAI99 columns, rows the LEFT JOIN
                ' leaves without an absence are dropped, so each key carries an absence ID and
                ' leaves IDFerias Nothing.
                Dim _listaDados As List(Of S2230Mapping) = bancoSQL.Query(Of S2230Mapping)(_idTrabalhador).ToList

                listaDados.AddRange(_listaDados)

                'Retorna o ID do trabalhador e o ID das férias

                Dim _idFerias As String = "SELECT AFPAI09.ID AS IDTrabalhador, TbControleFeriasLancamento.ID AS IDFerias FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN TbControleFeriasLancamento ON TbControleFeriasLancamento.CODEMP = AFPAI07.CODEMP AND TbControleFeriasLancamento.CODFIRMA = AFPAI07.CODFIRMA AND TbControleFeriasLancamento.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = " & Ano & " AND AFPAI07.MES = " & Mes & " AND AFPAI07.NaoGerarEsocial = 0 AND TbControleFeriasLancamento.GozoFinal >= '" & DataObrigatoriedadeFase2.ToString("yyyy-MM-dd") & "' and TbControleFeriasLancamento.GozoInicial >= '2021-10-01' AND AFPAI07.CategoriaEsocial in (101,102,103,104,105,106,107,108,111,201,202,301,302,303,304,305,306,307,308,309,310,311,312,313,901,902,903,904,906) AND (TbControleFeriasLancamento.NaoGerarEsocial = 0 or TbControleFeriasLancamento.NaoGerarEsocial is NULL) ORDER BY AFPAI09.ID, TbControleFeriasLancamento.GozoInicial, TbControleFeriasLancamento.GozoFinal"

                ' Vacation keys: the month's entries joined to vacation launches whose enjoyment
                ' ends on or after DataObrigatoriedadeFase2 and starts on or after a fixed
                ' cut-off, restricted to the listed payroll categories. These keys carry IDFerias
                ' and leave IDAfastamento Nothing.
                Dim _listaDadosFerias As List(Of S2230Mapping) = bancoSQL.Query(Of S2230Mapping)(_idFerias).ToList

                listaDados.AddRange(_listaDadosFerias)

                'Retorna o dados principais

                Dim _dadosPrincipais As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI09.NOME AS nmTrab, afpai09.CPF AS Cpf, CAST( afpai09.CHAPA AS nvarchar (255)) + '-" & CodigoEstabelecimento & "' AS matricula, afpai07.categoriaEsocial AS codCateg, AFPAI06.Regime as tpRegTrab FROM AFPAI09 LEFT JOIN AFPAI07 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI06 ON AFPAI07.CODEMP = AFPAI06.CODEMP AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA AND AFPAI07.ANO = AFPAI06.ANO AND AFPAI07.MES = AFPAI06.MES AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN WHERE AFPAI07.ANO = " & Ano & " AND AFPAI07.MES = " & Mes & " AND AFPAI07.NaoGerarEsocial = 0 ORDER BY AFPAI09.ID"

                ' Worker data for the month. matricula is the CHAPA text followed by a dash and
                ' CodigoEstabelecimento; chapa 951 with code 3 gives 951-3, and DeserializeXML
                ' later recovers 951 from it with Val.
                Dim listaDadosPrincipais = bancoSQL.Query(Of S2230Mapping)(_dadosPrincipais).ToList

                'Retorna os dados do afastamento 

                Dim _dadosAfastamento As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador,AFPAI99.id as IDAfastamento, AFPAI99.INICIO AS dtIniAfast, CASE WHEN len(AFPAI99.CODMOTeSOCIAL) = 1 THEN '0' + AFPAI99.CODMOTeSOCIAL ELSE AFPAI99.CODMOTeSOCIAL END AS codMotAfast, AFPAI99.observacao AS observacao FROM AFPAI09 LEFT JOIN AFPAI07 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI99 ON AFPAI99.CODEMP = AFPAI07.CODEMP AND AFPAI99.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI99.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = " & Ano & " AND AFPAI07.MES = " & Mes & " AND AFPAI07.NaoGerarEsocial = 0 	AND (AFPAI99.NaoGerarEsocial = 0 or AFPAI99.NaoGerarEsocial is null) AND AFPAI99.EXCLUSAO IS NULL AND AFPAI99.TIPO = 2 and AFPAI99.CODMOTeSOCIAL <> 15 ORDER BY AFPAI09.ID"

                ' Absence details. A one-character motive code gets a leading zero, so 1 becomes
                ' 01 while 12 stays 12. There are no date limits here, so this list may hold
                ' absences that never become keys; they are simply never looked up.
                Dim listaDadosAfastamento = bancoSQL.Query(Of S2230Mapping)(_dadosAfastamento).ToList

                'Retorna os dados das férias

                Dim _dadosFerias As String = "SELECT AFPAI09.ID AS IDTrabalhador, TbControleFeriasLancamento.ID AS IDFerias, TbControleFeriasLancamento.AquisitivoInicial as dtInicio, TbControleFeriasLancamento.Aquisitivofinal as dtFim, TbControleFeriasLancamento.GozoInicial AS dtIniAfast, TbControleFeriasLancamento.GozoFinal AS dtTermAfast FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN TbControleFeriasLancamento ON TbControleFeriasLancamento.CODEMP = AFPAI07.CODEMP AND TbControleFeriasLancamento.CODFIRMA = AFPAI07.CODFIRMA AND TbControleFeriasLancamento.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = " & Ano & " AND AFPAI07.MES = " & Mes & " AND AFPAI07.NaoGerarEsocial = 0 AND( TbControleFeriasLancamento.GozoFinal >= '" & DataObrigatoriedadeFase2.ToString("yyyy-MM-dd") & "') AND TbControleFeriasLancamento.GozoInicial >= '2021-10-01' AND TbControleFeriasLancamento.Gozo > 0 ORDER BY AFPAI09.ID"

                ' Vacation details: the acquisition period and the enjoyment start, limited to
                ' launches with Gozo above zero. A vacation key with no row here is caught by the
                ' count check in the loop below.
                Dim listaDadosFerias = bancoSQL.Query(Of S2230Mapping)(_dadosFerias).ToList

                'Retorna os dados do cessionario

                Dim _cnpjCessionario As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI99.id as IDAfastamento FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI99 ON AFPAI99.CODEMP = AFPAI07.CODEMP AND AFPAI99.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI99.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = " & Ano & " AND AFPAI07.MES = " & Mes & " AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI99.EXCLUSAO IS NULL and AFPAI99.TIPO = 2 ORDER BY AFPAI09.ID"

                ' Keys of the month's non-deleted type-2 absences; the loop searches these rows
                ' for cnpjCess and infOnus.
                Dim listaCNPJCessionario = bancoSQL.Query(Of S2230Mapping)(_cnpjCessionario).ToList

                Dim _dadosRetorno As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI99.id as IDAfastamento FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI99 ON AFPAI99.CODEMP = AFPAI07.CODEMP AND AFPAI99.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI99.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = " & Ano & " AND AFPAI07.MES = " & Mes & " AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI99.EXCLUSAO IS NULL AND AFPAI99.TIPO = 2 AND AFPAI99.CODMOTeSOCIAL = 24 ORDER BY AFPAI09.ID"

                ' Absences with motive code 24 only; the loop reads cnpjSind and infOnusRemun from
                ' these rows.
                Dim listaDadosRetorno = bancoSQL.Query(Of S2230Mapping)(_dadosRetorno).ToList

                'Retorna o CNPJ do Mandato Eletivo

                Dim _cnpjMandatoSindical As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador, AFPAI99.id as IDAfastamento, AFPAI99.cnpj as cnpjMandElet,cast(AFPAI99.indRemunCargo as int) as indRemunCargo FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI99 ON AFPAI99.CODEMP = AFPAI07.CODEMP AND AFPAI99.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI99.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = " & Ano & " AND AFPAI07.MES = " & Mes & " AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI99.EXCLUSAO IS NULL AND AFPAI99.TIPO = 2 AND AFPAI99.CODMOTeSOCIAL = 22 ORDER BY AFPAI09.ID"

                ' Absences with motive code 22 only. indRemunCargo is cast to int in SQL and
                ' arrives in a string property, which RETORNA_DADOS later converts.
                Dim listaDadosMandatoSindical = bancoSQL.Query(Of S2230Mapping)(_cnpjMandatoSindical).ToList

                'Retorna a data de termino

                Dim _retorno As String = "SELECT DISTINCT AFPAI09.ID AS IDTrabalhador,AFPAI99.id as IDAfastamento, AFPAI99.RETORNO AS dtTermAfast FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI99 ON AFPAI99.CODEMP = AFPAI07.CODEMP AND AFPAI99.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI99.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO = " & Ano & " AND AFPAI07.MES = " & Mes & " AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI99.EXCLUSAO IS NULL AND AFPAI99.TIPO = 2 ORDER BY AFPAI09.ID"

                ' Absence end dates taken from RETORNO, without the date limits of the absence key
                ' query.
                Dim listaDadosTermino = bancoSQL.Query(Of S2230Mapping)(_retorno).ToList

                'Retorna a data de termino

                Dim _dadosTermino As String = "SELECT AFPAI09.ID AS IDTrabalhador, TbControleFeriasLancamento.ID AS IDFerias, TbControleFeriasLancamento.GozoFinal AS dtTermAfast FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN TbControleFeriasLancamento ON TbControleFeriasLancamento.CODEMP = AFPAI07.CODEMP AND TbControleFeriasLancamento.CODFIRMA = AFPAI07.CODFIRMA AND TbControleFeriasLancamento.CHAPA = AFPAI07.CHAPA WHERE AFPAI07.ANO =  " & Ano & " AND AFPAI07.MES =  " & Mes & " AND AFPAI07.NaoGerarEsocial = 0 AND TbControleFeriasLancamento.GozoFinal >= '" & DataObrigatoriedadeFase2.ToString("yyyy-MM-dd") & "' AND TbControleFeriasLancamento.GozoInicial >= '2021-10-01' ORDER BY AFPAI09.ID"

                ' Vacation end dates from GozoFinal. It uses the same date limits as the vacation
                ' key query, so a vacation key normally finds its row here.
                Dim listaTermino = bancoSQL.Query(Of S2230Mapping)(_dadosTermino).ToList

                ' Both parameter flags are read once, before the loop, and each read opens its own
                ' connection to ValoresParametros. A failure in either read yields False, which
                ' leaves dtInicio or dtFim unset for every vacation.
                Dim GeraPeriodoAquisitivoInicial = New S2230Business().GerarPeriodoAquisitivoInicial(), GeraPeriodoAquisitivoFinal = New S2230Business().GerarPeriodoAquisitivoFinal()

                ' Each key produces at most one output item. The production cut-off rules below
                ' can drop a key entirely.
                For Each s2230 In listaDados


                    'Preencher Dados Principais

                    Dim _dados As New S2230Mapping
                    _dados.IDTrabalhador = s2230.IDTrabalhador
                    _dados.IDAfastamento = s2230.IDAfastamento
                    _dados.IDFerias = s2230.IDFerias

                    ' FirstOrDefault takes the first principal row for the worker. When no row
                    ' matches, reading .nmTrab on Nothing throws, and the whole call then returns
                    ' an empty list.
                    _dados.nmTrab = listaDadosPrincipais.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador).FirstOrDefault().nmTrab

                    _dados.Cpf = listaDadosPrincipais.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador).FirstOrDefault().Cpf

                    _dados.matricula = listaDadosPrincipais.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador).FirstOrDefault().matricula

                    _dados.codCateg = listaDadosPrincipais.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador).FirstOrDefault().codCateg

                    _dados.tpRegTrab = listaDadosPrincipais.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador).FirstOrDefault().tpRegTrab
                    'Preencher informações quando for afastamento

                    If Not IsNothing(s2230.IDAfastamento) Then

                        ' DefaultIfEmpty supplies a blank mapping when nothing matches, so the
                        ' field simply becomes Nothing. SingleOrDefault still throws when two
                        ' detail rows share the same worker and absence, and that ends the method
                        ' with an empty list.
                        _dados.dtIniAfast = listaDadosAfastamento.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador And x.IDAfastamento = s2230.IDAfastamento).DefaultIfEmpty(New S2230Mapping()).SingleOrDefault().dtIniAfast

                        _dados.codMotAfast = listaDadosAfastamento.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador And x.IDAfastamento = s2230.IDAfastamento).DefaultIfEmpty(New S2230Mapping()).SingleOrDefault().codMotAfast

                        _dados.infoMesmoMtv = listaDadosAfastamento.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador And x.IDAfastamento = s2230.IDAfastamento).DefaultIfEmpty(New S2230Mapping()).SingleOrDefault().infoMesmoMtv

                        _dados.tpAcidTransito = listaDadosAfastamento.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador And x.IDAfastamento = s2230.IDAfastamento).DefaultIfEmpty(New S2230Mapping()).SingleOrDefault().tpAcidTransito

                        _dados.observacao = listaDadosAfastamento.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador And x.IDAfastamento = s2230.IDAfastamento).DefaultIfEmpty(New S2230Mapping()).SingleOrDefault().observacao

                        'Não trazer informações em produção quando a data de início do afastamento for até 2021-11-22
                        Dim TipoAmbienteIsNot2 = TipoAmbiente = 1, DtIniIsLowOrEqual_2021_11_22 = _dados.dtIniAfast <= #11/22/2021#
                        ' TipoAmbienteIsNot2 is true only when TipoAmbiente equals 1. A missing
                        ' start date makes the date comparison Nothing, and True AndAlso Nothing
                        ' is Nothing, which the If treats as false. The item is therefore kept
                        ' rather than skipped.
                        If TipoAmbienteIsNot2 AndAlso DtIniIsLowOrEqual_2021_11_22 Then Continue For

                    End If

                    'Preencher informações quando for férias

                    If Not IsNothing(s2230.IDFerias) Then

                        ' Counts matching vacation detail rows. When the count is zero, the item
                        ' skips the block, keeps only its worker data and is still added, with no
                        ' motive or dates.
                        Dim ExisteDadosAfastamento As Integer = listaDadosFerias.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador And x.IDFerias = s2230.IDFerias).Count()

                        If ExisteDadosAfastamento > 0 Then

                            ' The integer 15 becomes the text 15 in codMotAfast, the value
                            ' RETORNA_DADOS tests before copying the acquisition period.
                            _dados.codMotAfast = 15

                            _dados.dtIniAfast = listaDadosFerias.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador And x.IDFerias = s2230.IDFerias).DefaultIfEmpty(New S2230Mapping()).SingleOrDefault().dtIniAfast

                            ' The acquisition dates are copied only when the matching
                            ' ValoresParametros flag read before the loop is on.
                            If GeraPeriodoAquisitivoInicial Then _dados.dtInicio = listaDadosFerias.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador And x.IDFerias = s2230.IDFerias).DefaultIfEmpty(New S2230Mapping()).SingleOrDefault().dtInicio

                            If GeraPeriodoAquisitivoFinal Then _dados.dtFim = listaDadosFerias.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador And x.IDFerias = s2230.IDFerias).DefaultIfEmpty(New S2230Mapping()).SingleOrDefault().dtFim

                            ' The end date comes from listaTermino, not listaDadosFerias. When
                            ' that list has no row for the key, dtTermAfast stays Nothing.
                            _dados.dtTermAfast = listaTermino.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador And x.IDFerias = s2230.IDFerias).DefaultIfEmpty(New S2230Mapping()).SingleOrDefault().dtTermAfast

                            Dim TpAmbiente_1 = TipoAmbiente = 1, AND_dtInicio = _dados.dtIniAfast <= #11/22/2021#
                            ' Same production cut-off as for absences, applied to the vacation
                            ' enjoyment start. Nothing is likewise treated as false, so the item
                            ' is kept.
                            If TpAmbiente_1 AndAlso AND_dtInicio Then Continue For

                        End If

                    End If

                    ' Absence-only fields. Vacation items skip this block and keep Nothing in all
                    ' of these properties.
                    If Not IsNothing(s2230.IDAfastamento) Then

                        'Cessionario
                        _dados.cnpjCess = listaCNPJCessionario.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador And x.IDAfastamento = s2230.IDAfastamento).DefaultIfEmpty(New S2230Mapping()).SingleOrDefault().cnpjCess
                        ' Each field repeats the full search; the pair must come from the same
                        ' matching row, which holds because both reads use the same predicate.
                        _dados.infOnus = listaCNPJCessionario.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador And x.IDAfastamento = s2230.IDAfastamento).DefaultIfEmpty(New S2230Mapping()).SingleOrDefault().infOnus

                        'Mandato Sindical
                        _dados.cnpjSind = listaDadosRetorno.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador And x.IDAfastamento = s2230.IDAfastamento).DefaultIfEmpty(New S2230Mapping()).SingleOrDefault().cnpjSind
                        _dados.infOnusRemun = listaDadosRetorno.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador And x.IDAfastamento = s2230.IDAfastamento).DefaultIfEmpty(New S2230Mapping()).SingleOrDefault().infOnusRemun

                        'Mandato Eletivo
                        _dados.cnpjMandElet = listaDadosMandatoSindical.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador And x.IDAfastamento = s2230.IDAfastamento).DefaultIfEmpty(New S2230Mapping()).SingleOrDefault().cnpjMandElet
                        _dados.indRemunCargo = listaDadosMandatoSindical.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador And x.IDAfastamento = s2230.IDAfastamento).DefaultIfEmpty(New S2230Mapping()).SingleOrDefault().indRemunCargo

                        'Data de Termino
                        _dados.dtTermAfast = listaDadosTermino.Where(Function(x) x.IDTrabalhador = s2230.IDTrabalhador And x.IDAfastamento = s2230.IDAfastamento).DefaultIfEmpty(New S2230Mapping()).SingleOrDefault().dtTermAfast

                    End If


                    ' Only items that passed both cut-off rules reach this point.
                    lista.Add(_dados)
                Next

                ' The list keeps the order of listaDados: absence keys first, then vacation keys.
                Return lista

            End Using

        Catch ex As Exception
            ' Errors come back as an empty list, which callers cannot tell apart from a month with
            ' no items.
            MsgBox(ex.ToString)
            Return New List(Of S2230Mapping)
        End Try

    End Function

    ''' <summary>
    ''' Derives one grid row (Evento) per item. With no stored rows, every payroll item appears as
    ''' an inclusion awaiting sending. Otherwise each payroll item is matched to its newest stored
    ''' row and shown by status, and stored rows still awaiting processing that no longer exist in
    ''' payroll are appended. A Nothing listESocial makes Count throw, which the catch turns into an
    ''' empty list.
    ''' </summary>
    Function mostraGridS2230(listESocial As List(Of S2230Mapping), listFolha As List(Of S2230Mapping)) As List(Of Evento)

        Dim lista = New List(Of Evento)

        Try

            ' An empty store means nothing has been sent yet, so every payroll item is shown as
            ' new without any lookups.
            If listESocial.Count = 0 Then
                For Each registroFolha In listFolha
                    Dim objEvento = New Evento
                    objEvento.Nome = "S2230"
                    objEvento.Descricao = "Afastamento Temporário"
                    objEvento.IniValid = ""
                    objEvento.Grupo = New Utils().GetGrupo(objEvento.Nome)
                    ' The schema address ends with the version that Utils.RetornaVersaoXSD derives
                    ' from the event's XSD name and VersaoEsocial.
                    objEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtAfastTemp/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objEvento.Nome), VersaoEsocial)
                    objEvento.XSD = Utils.eventoXml(objEvento.Nome)
                    objEvento.Protocolo = ""
                    objEvento.XmlRetorno = ""
                    ' A new item is offered as an inclusion with TipoRetorno.NAO_GERADO, and its
                    ' protocol, receipt and Id are all empty.
                    objEvento.IDOperacao = OperacaoEvento.INCLUSAO
                    objEvento.SituacaoEnvio = "Aguardando Envio"
                    objEvento.idTipoRetorno = TipoRetorno.NAO_GERADO
                    objEvento.NumeroRecibo = ""
                    ' The observation names the absence ID when one is set and otherwise the
                    ' vacation ID.
                    If Not IsNothing(registroFolha.IDAfastamento) Then
                        objEvento.Observacao = "IDTrabalhador: " & registroFolha.IDTrabalhador & " | Nome: " & registroFolha.nmTrab & " | CPF:" & registroFolha.Cpf & " | Matricula: " & registroFolha.matricula & " | IDAfastamento: " & registroFolha.IDAfastamento
                    Else
                        objEvento.Observacao = "IDTrabalhador: " & registroFolha.IDTrabalhador & " | Nome: " & registroFolha.nmTrab & " | CPF:" & registroFolha.Cpf & " | Matricula: " & registroFolha.matricula & " | IDFerias: " & registroFolha.IDFerias
                    End If
                    objEvento.Id = ""
                    lista.Add(objEvento)
                Next
            Else

                ' For each payroll item, its key decides whether a stored row exists and, if so,
                ' which status to show.
                For Each registroFolha In listFolha
                    'Verifica se existe registro de afastamento para o trabalhdor na base do eSocial

                    Dim existeAfast As Integer = 0

                    ' existeAfast is reset to 0 for each item. The vacation test runs second, so
                    ' its count replaces the absence count if an item carries both IDs.
                    If Not IsNothing(registroFolha.IDAfastamento) And Not IsNothing(registroFolha.IDTrabalhador) Then

                        existeAfast = (From dados In listESocial Where dados.IDTrabalhador = registroFolha.IDTrabalhador And dados.IDAfastamento = registroFolha.IDAfastamento Select dados).Count
                    End If

                    If Not IsNothing(registroFolha.IDFerias) And Not IsNothing(registroFolha.IDTrabalhador) Then

                        existeAfast = (From dados In listESocial Where dados.IDTrabalhador = registroFolha.IDTrabalhador And dados.IDFerias = registroFolha.IDFerias Select dados).Count
                    End If

                    'Trabalhor não existe na biblioteca do eSocial, precisa gerar

                    If existeAfast = 0 Then

                        ' No stored row exists for this key, so the item is shown as new, exactly
                        ' as in the empty-store branch.
                        Dim objEvento = New Evento
                        objEvento.Nome = "S2230"
                        objEvento.Descricao = "Afastamento Temporário"
                        objEvento.IniValid = ""
                        objEvento.Grupo = New Utils().GetGrupo(objEvento.Nome)
                        objEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtAfastTemp/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objEvento.Nome), VersaoEsocial)
                        objEvento.XSD = Utils.eventoXml(objEvento.Nome)
                        objEvento.Protocolo = ""
                        objEvento.XmlRetorno = ""
                        objEvento.IDOperacao = OperacaoEvento.INCLUSAO
                        objEvento.SituacaoEnvio = "Aguardando Envio"
                        objEvento.idTipoRetorno = TipoRetorno.NAO_GERADO
                        objEvento.NumeroRecibo = ""
                        If Not IsNothing(registroFolha.IDAfastamento) Then
                            objEvento.Observacao = "IDTrabalhador: " & registroFolha.IDTrabalhador & " | Nome: " & registroFolha.nmTrab & " | CPF:" & registroFolha.Cpf & " | Matricula: " & registroFolha.matricula & " | IDAfastamento: " & registroFolha.IDAfastamento
                        Else
                            objEvento.Observacao = "IDTrabalhador: " & registroFolha.IDTrabalhador & " | Nome: " & registroFolha.nmTrab & " | CPF:" & registroFolha.Cpf & " | Matricula: " & registroFolha.matricula & " | IDFerias: " & registroFolha.IDFerias
                        End If
                        objEvento.Id = ""
                        lista.Add(objEvento)

                    Else

                        'Trabalhador existe na biblioteca do eSocial, fazer leitura dos dados

                        Dim dadosESocial = New S2230Mapping()

                        If Not IsNothing(registroFolha.IDAfastamento) And Not IsNothing(registroFolha.IDTrabalhador) Then

                            ' The count above was positive, so a row exists. SingleOrDefault
                            ' throws if two stored rows tie on the newest dataHora, and that sends
                            ' the whole grid to the catch.
                            dadosESocial = (From dados In listESocial Where dados.IDTrabalhador = registroFolha.IDTrabalhador And dados.IDAfastamento = registroFolha.IDAfastamento Select dados).SingleOrDefault()
                        End If

                        If Not IsNothing(registroFolha.IDFerias) And Not IsNothing(registroFolha.IDTrabalhador) Then

                            dadosESocial = (From dados In listESocial Where dados.IDTrabalhador = registroFolha.IDTrabalhador And dados.IDFerias = registroFolha.IDFerias Select dados).SingleOrDefault()
                        End If

                        ' The operation is re-read from the S2230 table using the row's key and
                        ' exact dataHora. It comes back 0 when nothing matches or when both or
                        ' neither ID is set.
                        dadosESocial.IDOperacao = New S2230Business().RetornaIDOperacao(dadosESocial.IDTrabalhador, dadosESocial.IDAfastamento, dadosESocial.IDFerias, dadosESocial.dataHora)

                        'Popular Grid com dados do eSocial

                        'Evento excluido
                        Dim retornoIDTipo = dadosESocial.idTipoRetorno = TipoRetorno.SUCESSO
                        Dim excluido = dadosESocial.excluido

                        ' A successfully sent row that is marked excluded is offered again as a
                        ' fresh inclusion, and Continue For skips the status branches. excluido is
                        ' Boolean?, so Nothing counts as not excluded.
                        If retornoIDTipo AndAlso excluido Then

                            Dim objEvento = New Evento
                            objEvento.Nome = "S2230"
                            objEvento.Descricao = "Afastamento Temporário"
                            objEvento.IniValid = ""
                            objEvento.Grupo = New Utils().GetGrupo(objEvento.Nome)
                            objEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtAfastTemp/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objEvento.Nome), VersaoEsocial)
                            objEvento.XSD = Utils.eventoXml(objEvento.Nome)
                            objEvento.Protocolo = ""
                            objEvento.XmlRetorno = ""
                            objEvento.IDOperacao = OperacaoEvento.INCLUSAO
                            objEvento.SituacaoEnvio = "Aguardando Envio"
                            objEvento.idTipoRetorno = TipoRetorno.NAO_GERADO
                            objEvento.NumeroRecibo = ""
                            If Not IsNothing(registroFolha.IDAfastamento) Then
                                objEvento.Observacao = "IDTrabalhador: " & registroFolha.IDTrabalhador & " | Nome: " & registroFolha.nmTrab & " | CPF:" & registroFolha.Cpf & " | Matricula: " & registroFolha.matricula & " | IDAfastamento: " & registroFolha.IDAfastamento
                            Else
                                objEvento.Observacao = "IDTrabalhador: " & registroFolha.IDTrabalhador & " | Nome: " & registroFolha.nmTrab & " | CPF:" & registroFolha.Cpf & " | Matricula: " & registroFolha.matricula & " | IDFerias: " & registroFolha.IDFerias
                            End If
                            objEvento.Id = ""
                            lista.Add(objEvento)

                            Continue For

                        End If

                        ' Success, rejection and awaiting processing each copy the stored
                        ' protocol, message, receipt and Id into the row. Any other return type
                        ' adds no row for this item.
                        If dadosESocial.idTipoRetorno = TipoRetorno.SUCESSO Then

                            Dim objEvento = New Evento
                            objEvento.Nome = "S2230"
                            objEvento.Descricao = "Afastamento Temporário"
                            objEvento.Grupo = New Utils().GetGrupo(objEvento.Nome)
                            objEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtAfastTemp/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objEvento.Nome), VersaoEsocial)
                            objEvento.XSD = Utils.eventoXml(objEvento.Nome)
                            objEvento.Protocolo = dadosESocial.Protocolo
                            objEvento.XmlRetorno = dadosESocial.mensagemProcessamento
                            objEvento.IDOperacao = dadosESocial.IDOperacao
                            objEvento.SituacaoEnvio = "Concluído"
                            objEvento.idTipoRetorno = TipoRetorno.SUCESSO
                            objEvento.NumeroRecibo = dadosESocial.numeroRecibo

                            If Not IsNothing(registroFolha.IDAfastamento) Then
                                objEvento.Observacao = "IDTrabalhador: " & registroFolha.IDTrabalhador & " | Nome: " & registroFolha.nmTrab & " | CPF:" & registroFolha.Cpf & " | Matricula: " & registroFolha.matricula & " | IDAfastamento: " & registroFolha.IDAfastamento
                            Else
                                objEvento.Observacao = "IDTrabalhador: " & registroFolha.IDTrabalhador & " | Nome: " & registroFolha.nmTrab & " | CPF:" & registroFolha.Cpf & " | Matricula: " & registroFolha.matricula & " | IDFerias: " & registroFolha.IDFerias
                            End If

                            ' Id carries the stored idESocial, which links the grid row back to
                            ' its S2230 row.
                            objEvento.Id = dadosESocial.idESocial


                            lista.Add(objEvento)
                        ElseIf dadosESocial.idTipoRetorno = TipoRetorno.REJEITADOS Then

                            Dim objEvento = New Evento
                            objEvento.Nome = "S2230"
                            objEvento.Descricao = "Afastamento Temporário"
                            objEvento.Grupo = New Utils().GetGrupo(objEvento.Nome)
                            objEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtAfastTemp/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objEvento.Nome), VersaoEsocial)
                            objEvento.XSD = Utils.eventoXml(objEvento.Nome)
                            objEvento.Protocolo = dadosESocial.Protocolo
                            objEvento.XmlRetorno = dadosESocial.mensagemProcessamento
                            objEvento.IDOperacao = dadosESocial.IDOperacao
                            objEvento.SituacaoEnvio = "Rejeitado"
                            objEvento.idTipoRetorno = TipoRetorno.REJEITADOS
                            objEvento.NumeroRecibo = dadosESocial.numeroRecibo
                            If Not IsNothing(registroFolha.IDAfastamento) Then
                                objEvento.Observacao = "IDTrabalhador: " & registroFolha.IDTrabalhador & " | Nome: " & registroFolha.nmTrab & " | CPF:" & registroFolha.Cpf & " | Matricula: " & registroFolha.matricula & " | IDAfastamento: " & registroFolha.IDAfastamento
                            Else
                                objEvento.Observacao = "IDTrabalhador: " & registroFolha.IDTrabalhador & " | Nome: " & registroFolha.nmTrab & " | CPF:" & registroFolha.Cpf & " | Matricula: " & registroFolha.matricula & " | IDFerias: " & registroFolha.IDFerias
                            End If

                            objEvento.Id = dadosESocial.idESocial
                            lista.Add(objEvento)
                        ElseIf dadosESocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then

                            Dim objEvento = New Evento
                            objEvento.Nome = "S2230"
                            objEvento.Descricao = "Afastamento Temporário"
                            objEvento.Grupo = New Utils().GetGrupo(objEvento.Nome)
                            objEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtAfastTemp/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objEvento.Nome), VersaoEsocial)
                            objEvento.XSD = Utils.eventoXml(objEvento.Nome)
                            objEvento.Protocolo = dadosESocial.Protocolo
                            objEvento.XmlRetorno = dadosESocial.mensagemProcessamento
                            objEvento.IDOperacao = dadosESocial.IDOperacao
                            objEvento.SituacaoEnvio = "Aguardando Processamento"
                            objEvento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            objEvento.NumeroRecibo = dadosESocial.numeroRecibo
                            If Not IsNothing(registroFolha.IDAfastamento) Then
                                objEvento.Observacao = "IDTrabalhador: " & registroFolha.IDTrabalhador & " | Nome: " & registroFolha.nmTrab & " | CPF:" & registroFolha.Cpf & " | Matricula: " & registroFolha.matricula & " | IDAfastamento: " & registroFolha.IDAfastamento
                            Else
                                objEvento.Observacao = "IDTrabalhador: " & registroFolha.IDTrabalhador & " | Nome: " & registroFolha.nmTrab & " | CPF:" & registroFolha.Cpf & " | Matricula: " & registroFolha.matricula & " | IDFerias: " & registroFolha.IDFerias
                            End If

                            objEvento.Id = dadosESocial.idESocial
                            lista.Add(objEvento)
                        End If

                    End If

                Next

                'Eventos aguardando processamento que não existem mais na folha
                Dim removeEventoNovo = listESocial.Where(Function(x) (x.idTipoRetorno = TipoRetorno.SUCESSO) Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList

                ' Second pass over stored rows that succeeded or await processing. A key that left
                ' payroll produces a row only while awaiting processing; successful rows that left
                ' payroll are not shown.
                For Each registroESocial In removeEventoNovo

                    'Verifica se existe registro de afastamento para o trabalhdor na base da folha

                    Dim existeAfast As Integer = 0

                    If Not IsNothing(registroESocial.IDAfastamento) And Not IsNothing(registroESocial.IDTrabalhador) Then

                        ' Membership is tested against listFolha with the same key rule used in
                        ' the first pass, vacation test last.
                        existeAfast = (From dados In listFolha Where dados.IDTrabalhador = registroESocial.IDTrabalhador And dados.IDAfastamento = registroESocial.IDAfastamento Select dados).Count

                    End If

                    If Not IsNothing(registroESocial.IDFerias) And Not IsNothing(registroESocial.IDTrabalhador) Then

                        existeAfast = (From dados In listFolha Where dados.IDTrabalhador = registroESocial.IDTrabalhador And dados.IDFerias = registroESocial.IDFerias Select dados).Count

                    End If

                    If existeAfast = 0 Then

                        ' The row is built from stored data alone, because no payroll item exists
                        ' for it.
                        If registroESocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then

                            Dim objEvento = New Evento
                            objEvento.Nome = "S2230"
                            objEvento.Descricao = "Afastamento Temporário"
                            objEvento.Grupo = New Utils().GetGrupo(objEvento.Nome)
                            objEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtAfastTemp/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objEvento.Nome), VersaoEsocial)
                            objEvento.XSD = Utils.eventoXml(objEvento.Nome)
                            objEvento.Protocolo = registroESocial.Protocolo
                            objEvento.XmlRetorno = registroESocial.mensagemProcessamento
                            objEvento.IDOperacao = registroESocial.IDOperacao
                            objEvento.SituacaoEnvio = "Aguardando Processamento"
                            objEvento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            objEvento.NumeroRecibo = registroESocial.numeroRecibo

                            If Not IsNothing(registroESocial.IDAfastamento) Then
                                objEvento.Observacao = "IDTrabalhador: " & registroESocial.IDTrabalhador & " | Nome: " & registroESocial.nmTrab & " | CPF:" & registroESocial.Cpf & " | Matricula: " & registroESocial.matricula & " | IDAfastamento: " & registroESocial.IDAfastamento
                            Else
                                objEvento.Observacao = "IDTrabalhador: " & registroESocial.IDTrabalhador & " | Nome: " & registroESocial.nmTrab & " | CPF:" & registroESocial.Cpf & " | Matricula: " & registroESocial.matricula & " | IDFerias: " & registroESocial.IDFerias
                            End If

                            objEvento.Id = registroESocial.idESocial
                            lista.Add(objEvento)

                        End If

                    End If

                Next

            End If

            ' Rows appear in payroll order, followed by the stored-only rows from the second pass.
            Return lista

        Catch Ex As Exception

            MsgBox(Ex.ToString)
            Return New List(Of Evento)

        End Try

    End Function

    ''' <summary>
    ''' Builds the records to send. With no list it returns payroll items that have no stored event,
    ''' or whose newest stored event was rejected or excluded, as originals. With a list of receipts
    ''' it returns rectifications of those stored events, built from current payroll data. Any
    ''' error passes to the caller, S2230.Gera, which shows it and returns Nothing.
    ''' </summary>
    Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2230Mapping)

        Try

            Dim lista = New List(Of S2230Mapping)

            ' Both lists are loaded fresh on every call. ListFolha reports its own errors and
            ' returns an empty list, so a payroll failure leads to nothing being sent. ListESocial
            ' returns Nothing on error, which makes listESocial.Count throw and reach the caller.
            Dim listFolha = New S2230Business().ListFolha()

            Dim listESocial = New S2230Business().ListESocial()

            'Popular Grid do debaixo

            If IsNothing(listaNumeroRecibo) Then

                ' With no stored rows, every payroll item becomes an original with indRetif 1 and
                ' no nrRecibo.
                If listESocial.Count = 0 Then

                    For Each registroFolha In listFolha

                        Dim objs As New S2230Mapping()

                        objs.Usuario = [Shared].UsuarioBanco
                        objs.Maquina = System.Environment.MachineName
                        objs.IDOperacao = OperacaoEvento.INCLUSAO
                        objs.indRetif = 1
                        objs.nrRecibo = Nothing
                        objs.tpAmb = TipoAmbiente
                        objs.procEmi = 1
                        objs.verProc = VersaoAplicativoEsocial
                        objs.versaoEsocial = VersaoEsocial
                        objs.tpInsc = 1
                        ' Mid from position 1 keeps the first eight characters of CNPJEmpregador;
                        ' a 14-character value keeps characters 1 to 8.
                        objs.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                        objs.IDTrabalhador = registroFolha.IDTrabalhador

                        objs.IDAfastamento = registroFolha.IDAfastamento

                        objs.IDFerias = registroFolha.IDFerias

                        ' A worker listed in deparaMatriculas is sent under the matricula recorded
                        ' there instead of the payroll one. A count error returns 0, so the
                        ' payroll value is used.
                        If ContarMatriculaAnterior(registroFolha.IDTrabalhador) = 0 Then
                            objs.matricula = registroFolha.matricula
                        Else
                            objs.matricula = RetornaMatriculaAnteriorGeradaEsocial(registroFolha.IDTrabalhador)
                        End If

                        objs.Cpf = registroFolha.Cpf

                        objs.nmTrab = registroFolha.nmTrab

                        objs.dtIniAfast = registroFolha.dtIniAfast

                        objs.codMotAfast = registroFolha.codMotAfast

                        objs.infoMesmoMtv = registroFolha.infoMesmoMtv

                        objs.tpAcidTransito = registroFolha.tpAcidTransito

                        ' An empty payroll observation leaves observacao Nothing rather than an
                        ' empty string; otherwise surrounding spaces are trimmed.
                        If Not String.IsNullOrEmpty(registroFolha.observacao) Then objs.observacao = registroFolha.observacao.Trim()

                        ' The acquisition period is copied only for motive 15, the code ListFolha
                        ' gives vacations; absences keep dtInicio and dtFim Nothing.
                        If registroFolha.codMotAfast = "15" Then

                            objs.dtInicio = registroFolha.dtInicio

                            objs.dtFim = registroFolha.dtFim

                        End If

                        objs.cnpjCess = registroFolha.cnpjCess
                        objs.infOnus = registroFolha.infOnus
                        objs.cnpjSind = registroFolha.cnpjSind
                        objs.infOnusRemun = registroFolha.infOnusRemun
                        objs.cnpjMandElet = registroFolha.cnpjMandElet

                        'indRemunCargo

                        If Not String.IsNullOrEmpty(registroFolha.indRemunCargo) Then

                            ' The payroll value is 0 or 1, mapped to N or S. Any other number
                            ' leaves objs.indRemunCargo Nothing. Non-numeric text makes CInt
                            ' throw, and the error passes to the caller.
                            Select Case CInt(registroFolha.indRemunCargo)

                                Case 0
                                    objs.indRemunCargo = "N"
                                Case 1
                                    objs.indRemunCargo = "S"

                            End Select

                        Else
                            ' An empty indRemunCargo is copied as it is, so Nothing stays Nothing
                            ' and an empty string stays empty.
                            objs.indRemunCargo = registroFolha.indRemunCargo
                        End If

                        objs.origRetif = registroFolha.origRetif
                        objs.tpProc = registroFolha.tpProc
                        objs.nrProc = registroFolha.nrProc

                        ' The payroll end date is moved back one day; a stored 2022-03-10 is sent
                        ' as 2022-03-09. The guard tests the start date, not the end date. A
                        ' record with a start date but no end date makes .Value throw, and the
                        ' error passes to the caller.
                        If Not IsNothing(objs.dtIniAfast) Then objs.dtTermAfast = registroFolha.dtTermAfast.Value.AddDays(-1)

                        lista.Add(objs)

                    Next

                Else

                    ' For each payroll item, a missing stored row yields an original, and a
                    ' rejected or excluded one yields a resent original. Rows that succeeded or
                    ' await processing yield nothing.
                    For Each registroFolha In listFolha

                        'Verifica se existe registro de afastamento para o trabalhdor na base do eSocial

                        Dim existeAfast As Integer

                        ' existeAfast has no initializer, and a VB local declared inside a loop
                        ' body keeps its value from the previous iteration. An item with neither
                        ' ID set would therefore reuse the last count.
                        If Not IsNothing(registroFolha.IDAfastamento) Then
                            existeAfast = (From dados In listESocial Where dados.IDTrabalhador = registroFolha.IDTrabalhador And dados.IDAfastamento = registroFolha.IDAfastamento Select dados).Count
                        End If

                        If Not IsNothing(registroFolha.IDFerias) Then
                            existeAfast = (From dados In listESocial Where dados.IDTrabalhador = registroFolha.IDTrabalhador And dados.IDFerias = registroFolha.IDFerias Select dados).Count
                        End If

                        ' No stored row exists, so the record is built the same way as in the
                        ' empty-store branch.
                        If existeAfast = 0 Then

                            Dim objs As New S2230Mapping()

                            objs.Usuario = [Shared].UsuarioBanco
                            objs.Maquina = System.Environment.MachineName
                            objs.IDOperacao = OperacaoEvento.INCLUSAO
                            objs.indRetif = 1
                            objs.nrRecibo = Nothing
                            objs.tpAmb = TipoAmbiente
                            objs.procEmi = 1
                            objs.verProc = VersaoAplicativoEsocial
                            objs.versaoEsocial = VersaoEsocial
                            objs.tpInsc = 1
                            objs.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                            objs.IDTrabalhador = registroFolha.IDTrabalhador

                            objs.IDAfastamento = registroFolha.IDAfastamento

                            objs.IDFerias = registroFolha.IDFerias

                            If ContarMatriculaAnterior(registroFolha.IDTrabalhador) = 0 Then
                                objs.matricula = registroFolha.matricula
                            Else
                                objs.matricula = RetornaMatriculaAnteriorGeradaEsocial(registroFolha.IDTrabalhador)
                            End If

                            objs.Cpf = registroFolha.Cpf

                            objs.nmTrab = registroFolha.nmTrab

                            objs.dtIniAfast = registroFolha.dtIniAfast

                            objs.codMotAfast = registroFolha.codMotAfast

                            objs.infoMesmoMtv = registroFolha.infoMesmoMtv

                            objs.tpAcidTransito = registroFolha.tpAcidTransito

                            If Not String.IsNullOrEmpty(registroFolha.observacao) Then objs.observacao = registroFolha.observacao.Trim()

                            If registroFolha.codMotAfast = "15" Then

                                objs.dtInicio = registroFolha.dtInicio

                                objs.dtFim = registroFolha.dtFim

                            End If

                            objs.cnpjCess = registroFolha.cnpjCess
                            objs.infOnus = registroFolha.infOnus
                            objs.cnpjSind = registroFolha.cnpjSind
                            objs.infOnusRemun = registroFolha.infOnusRemun
                            objs.cnpjMandElet = registroFolha.cnpjMandElet

                            'indRemunCargo

                            If Not String.IsNullOrEmpty(registroFolha.indRemunCargo) Then

                                Select Case CInt(registroFolha.indRemunCargo)

                                    Case 0
                                        objs.indRemunCargo = "N"
                                    Case 1
                                        objs.indRemunCargo = "S"

                                End Select

                            Else
                                objs.indRemunCargo = registroFolha.indRemunCargo
                            End If

                            objs.origRetif = registroFolha.origRetif
                            objs.tpProc = registroFolha.tpProc
                            objs.nrProc = registroFolha.nrProc

                            If Not IsNothing(objs.dtIniAfast) Then objs.dtTermAfast = registroFolha.dtTermAfast.Value.AddDays(-1)

                            lista.Add(objs)

                        Else

                            Dim obj = New S2230Mapping

                            If Not IsNothing(registroFolha.IDAfastamento) Then
                                ' The count was positive, so SingleOrDefault finds the stored row
                                ' here. It throws only when two rows tie on the newest dataHora,
                                ' and the catch then rethrows that error.
                                obj = (From dados In listESocial Where dados.IDTrabalhador = registroFolha.IDTrabalhador And dados.IDAfastamento = registroFolha.IDAfastamento).SingleOrDefault()
                            End If

                            If Not IsNothing(registroFolha.IDFerias) Then
                                obj = (From dados In listESocial Where dados.IDTrabalhador = registroFolha.IDTrabalhador And dados.IDFerias = registroFolha.IDFerias).SingleOrDefault()
                            End If


                            ' Rejected or excluded stored rows are resent as new originals.
                            ' excluido is Boolean?, and False Or Nothing is Nothing, which the If
                            ' treats as false, so such a row is not resent.
                            Dim excluido = obj.idTipoRetorno = TipoRetorno.REJEITADOS Or obj.excluido

                            If excluido Then

                                Dim objs As New S2230Mapping()

                                objs.Usuario = [Shared].UsuarioBanco
                                objs.Maquina = System.Environment.MachineName
                                objs.IDOperacao = OperacaoEvento.INCLUSAO
                                objs.indRetif = 1
                                objs.nrRecibo = Nothing
                                objs.tpAmb = TipoAmbiente
                                objs.procEmi = 1
                                objs.verProc = VersaoAplicativoEsocial
                                objs.versaoEsocial = VersaoEsocial
                                objs.tpInsc = 1
                                objs.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                                objs.IDTrabalhador = registroFolha.IDTrabalhador

                                objs.IDAfastamento = registroFolha.IDAfastamento

                                objs.IDFerias = registroFolha.IDFerias

                                objs.Cpf = registroFolha.Cpf

                                objs.nmTrab = registroFolha.nmTrab

                                If ContarMatriculaAnterior(registroFolha.IDTrabalhador) = 0 Then
                                    objs.matricula = registroFolha.matricula
                                Else
                                    objs.matricula = RetornaMatriculaAnteriorGeradaEsocial(registroFolha.IDTrabalhador)
                                End If

                                objs.dtIniAfast = registroFolha.dtIniAfast

                                objs.codMotAfast = registroFolha.codMotAfast

                                objs.infoMesmoMtv = registroFolha.infoMesmoMtv

                                objs.tpAcidTransito = registroFolha.tpAcidTransito

                                If Not String.IsNullOrEmpty(registroFolha.observacao) Then objs.observacao = registroFolha.observacao.Trim()

                                If registroFolha.codMotAfast = "15" Then

                                    objs.dtInicio = registroFolha.dtInicio

                                    objs.dtFim = registroFolha.dtFim

                                End If

                                objs.cnpjCess = registroFolha.cnpjCess
                                objs.infOnus = registroFolha.infOnus
                                objs.cnpjSind = registroFolha.cnpjSind
                                objs.infOnusRemun = registroFolha.infOnusRemun
                                objs.cnpjMandElet = registroFolha.cnpjMandElet

                                'indRemunCargo

                                If Not String.IsNullOrEmpty(registroFolha.indRemunCargo) Then

                                    Select Case CInt(registroFolha.indRemunCargo)

                                        Case 0
                                            objs.indRemunCargo = "N"
                                        Case 1
                                            objs.indRemunCargo = "S"

                                    End Select

                                Else
                                    objs.indRemunCargo = registroFolha.indRemunCargo
                                End If

                                objs.origRetif = registroFolha.origRetif
                                objs.tpProc = registroFolha.tpProc
                                objs.nrProc = registroFolha.nrProc

                                ' Same end-date rule as the other branches, applied to the resent
                                ' original.
                                If Not IsNothing(objs.dtIniAfast) Then objs.dtTermAfast = registroFolha.dtTermAfast.Value.AddDays(-1)

                                lista.Add(objs)

                            End If

                        End If

                    Next


                End If


            Else

                'Opção para enviar Registros de Evento excluidos anteriormente

                For Each registroParaAtualizar In listaNumeroRecibo

                    ' GetIdesocial returns Nothing for an unknown idESocial. Reading IDAfastamento
                    ' on it then throws, and the error passes to the caller.
                    Dim dadosESocial = New S2230Business().GetIdesocial(registroParaAtualizar.IdESocial)

                    ' registroFolha starts as a blank mapping and is replaced by the payroll item
                    ' matching the stored row's key. SingleOrDefault gives Nothing when the item
                    ' has left payroll, and that receipt is then skipped without notice.
                    Dim registroFolha = New S2230Mapping

                    If Not IsNothing(dadosESocial.IDAfastamento) Then

                        registroFolha = (From dados In listFolha Where dados.IDTrabalhador = dadosESocial.IDTrabalhador And dados.IDAfastamento = dadosESocial.IDAfastamento).SingleOrDefault()

                    End If

                    If Not IsNothing(dadosESocial.IDFerias) Then

                        registroFolha = (From dados In listFolha Where dados.IDTrabalhador = dadosESocial.IDTrabalhador And dados.IDFerias = dadosESocial.IDFerias).SingleOrDefault()

                    End If

                    If Not IsNothing(registroFolha) Then

                        Dim objs As New S2230Mapping()
                        objs.IDOperacao = OperacaoEvento.INCLUSAO
                        ' indRetif 2 together with nrRecibo, taken from the stored row's
                        ' numeroRecibo, is what distinguishes these records from the originals
                        ' built above.
                        objs.indRetif = 2
                        objs.nrRecibo = dadosESocial.numeroRecibo
                        objs.tpAmb = TipoAmbiente
                        objs.procEmi = 1
                        objs.verProc = VersaoAplicativoEsocial
                        objs.versaoEsocial = VersaoEsocial
                        objs.Usuario = [Shared].UsuarioBanco
                        objs.Maquina = System.Environment.MachineName
                        objs.tpInsc = 1
                        objs.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                        objs.IDTrabalhador = registroFolha.IDTrabalhador
                        objs.IDAfastamento = registroFolha.IDAfastamento
                        objs.IDFerias = registroFolha.IDFerias
                        ' The earlier-matricula lookup applies here too, so a rectification
                        ' carries the same matricula as the original it corrects.
                        If ContarMatriculaAnterior(registroFolha.IDTrabalhador) = 0 Then
                            objs.matricula = registroFolha.matricula
                        Else
                            objs.matricula = RetornaMatriculaAnteriorGeradaEsocial(registroFolha.IDTrabalhador)
                        End If
                        objs.Cpf = registroFolha.Cpf
                        objs.nmTrab = registroFolha.nmTrab
                        objs.dtIniAfast = registroFolha.dtIniAfast
                        objs.codMotAfast = registroFolha.codMotAfast
                        objs.infoMesmoMtv = registroFolha.infoMesmoMtv
                        objs.tpAcidTransito = registroFolha.tpAcidTransito
                        If Not String.IsNullOrEmpty(registroFolha.observacao) Then objs.observacao = registroFolha.observacao.Trim()
                        If registroFolha.codMotAfast = "15" Then
                            objs.dtInicio = registroFolha.dtInicio
                            objs.dtFim = registroFolha.dtFim
                        End If
                        objs.cnpjCess = registroFolha.cnpjCess
                        objs.infOnus = registroFolha.infOnus
                        objs.cnpjSind = registroFolha.cnpjSind
                        objs.infOnusRemun = registroFolha.infOnusRemun
                        objs.cnpjMandElet = registroFolha.cnpjMandElet

                        If Not String.IsNullOrEmpty(registroFolha.indRemunCargo) Then
                            Select Case CInt(registroFolha.indRemunCargo)
                                Case 0
                                    objs.indRemunCargo = "N"
                                Case 1
                                    objs.indRemunCargo = "S"
                            End Select
                        Else
                            objs.indRemunCargo = registroFolha.indRemunCargo
                        End If

                        objs.origRetif = registroFolha.origRetif
                        objs.tpProc = registroFolha.tpProc
                        objs.nrProc = registroFolha.nrProc
                        If Not IsNothing(objs.dtIniAfast) Then objs.dtTermAfast = registroFolha.dtTermAfast.Value.AddDays(-1)
                        lista.Add(objs)

                    End If

                Next
            End If

            ' Records appear in the order of their source list: payroll order for originals,
            ' receipt order for rectifications.
            Return lista

        Catch ex As Exception
            ' The caller, S2230.Gera, shows the error and returns Nothing.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Writes s2230.protocolo into the logXml row whose id equals s2230.idESocial. The affected-row
    ''' count becomes the Boolean result, so an unknown id returns False.
    ''' </summary>
    Function UpdateEventoAceito(s2230 As S2230Mapping) As Boolean
        Try
            Using conn As SqlConnection = New Connection().bancoESocial
                Dim sql As String

                sql = "UPDATE logXml SET protocolo = @protocolo WHERE  id = @idESocial"

                Dim result = conn.Execute(sql, s2230)
                Return result

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored IDOperacao of the row with this key and exact dataHora. Exactly one of
    ''' IDAfastamento and IDFerias must be set; with both or neither, no branch runs and the
    ''' function returns the Integer default, 0. No match also gives 0, and the Nothing returned on
    ''' error is 0 as an Integer.
    ''' </summary>
    Function RetornaIDOperacao(IDTrabalhador As Integer, IDAfastamento As Integer?, IDFerias As Integer?, DataHora As Date) As Integer
        Try

            Using conn = New Connection().bancoESocial

                If Not IsNothing(IDAfastamento) And IsNothing(IDFerias) Then

                    Dim sql As String

                    sql = "SELECT IDOperacao FROM S2230 WHERE IDTrabalhador = @IDTrabalhador AND IDAfastamento = @IDAfastamento AND dataHora = @dataHora"

                    ' SingleOrDefault throws when two rows share the key and time, and the catch
                    ' then shows the error.
                    Dim result As Integer = conn.Query(Of Integer)(sql, New With {IDTrabalhador, IDAfastamento, .dataHora = DataHora}).SingleOrDefault()

                    Return result

                ElseIf Not IsNothing(IDFerias) And IsNothing(IDAfastamento) Then

                    Dim sql As String

                    sql = "SELECT IDOperacao FROM S2230 WHERE IDTrabalhador = @IDTrabalhador AND IDFerias = @IDFerias AND dataHora = @dataHora"

                    Dim result As Integer = conn.Query(Of Integer)(sql, New With {IDTrabalhador, IDFerias, .dataHora = DataHora}).SingleOrDefault()

                    Return result

                End If

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the newest row per worker and absence and per worker and vacation, kept only when
    ''' that newest row has idTipoRetorno 1 and is not excluded. Unlike ListESocial, MAX runs over
    ''' every row, so an item whose newest row was rejected or excluded drops out even if an older
    ''' row succeeded. excluido &lt;&gt; 1 also drops rows with a NULL excluido, because that
    ''' comparison is unknown.
    ''' </summary>
    Function ListESocialSucesso() As List(Of S2230Mapping)
        Try
            Using bancoESocial = New Connection().bancoESocial

                Dim lista = New List(Of S2230Mapping)()

                'Biblioteca dos quais já possui sucesso. Afastamento

                Dim join As String = "SELECT S2230.* FROM S2230 INNER JOIN( SELECT S2230.IDTrabalhador, IDAfastamento, MAX ( datahora) AS datahora FROM S2230 WHERE tpAmb = " & TipoAmbiente & " GROUP BY IDTrabalhador, IDAfastamento ) AS tb1 ON S2230.IDTrabalhador = tb1.IDTrabalhador AND tb1.IDAfastamento = s2230.IDAfastamento AND S2230.dataHora = tb1.datahora WHERE S2230.idTipoRetorno = 1 AND S2230.excluido <> 1 ORDER BY S2230.dataHora"

                Dim dados = bancoESocial.Query(Of S2230Mapping)(join).ToList
                ' Each half is ordered by dataHora on its own; absence rows always precede
                ' vacation rows in the list.
                lista.AddRange(dados)

                'Biblioteca dos quais já possui sucesso. Férias

                Dim join2 As String = "SELECT S2230.* FROM S2230 INNER JOIN( SELECT S2230.IDTrabalhador, IDFerias, MAX ( datahora) AS datahora FROM S2230 WHERE tpAmb = " & TipoAmbiente & " GROUP BY IDTrabalhador, IDFerias ) AS tb1 ON S2230.IDTrabalhador = tb1.IDTrabalhador AND tb1.IDFerias = s2230.IDFerias AND S2230.dataHora = tb1.datahora WHERE S2230.idTipoRetorno = 1 AND S2230.excluido <> 1 ORDER BY S2230.dataHora"

                Dim dados2 = bancoESocial.Query(Of S2230Mapping)(join2).ToList
                lista.AddRange(dados2)

                Return lista

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the full S2230 row with this idEsocial. It returns Nothing when no row exists; when
    ''' several exist, SingleOrDefault throws and the catch also returns Nothing.
    ''' </summary>
    Public Function GetIdesocial(idEsocial As String) As S2230Mapping

        Try
            Using conn = New Connection().bancoESocial
                Dim sql As String

                sql = "select * from s2230 where idEsocial = @idEsocial;"

                Dim dados = conn.Query(Of S2230Mapping)(sql, New With {idEsocial}).SingleOrDefault()

                Return dados

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Deletes every S2230 row with tpAmb 2, whatever the current TipoAmbiente is. The Boolean is
    ''' the deleted-row count converted, so deleting from an already empty set returns False
    ''' although nothing failed.
    ''' </summary>
    Function LimpaBase() As Boolean
        Try
            Using bancoEsocial = New Connection().bancoESocial

                Dim sql As String

                sql = "delete from S2230 where tpAmb = 2"

                Dim result As Boolean = bancoEsocial.Execute(sql)
                Return result

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns a returned document into an S2230Mapping and stores it once. It takes the first evento
    ''' element and, inside it, the first eSocial element, loading that into the DataSet ler; the
    ''' first recibo element is loaded into lerQ2 the same way. DataSet.ReadXml infers one table per
    ''' nested element name, which is why tables such as ideEvento and columns such as indRetif are
    ''' read by name. A missing required element or table throws, and the method then returns
    ''' Nothing without storing anything.
    ''' </summary>
    Function DeserializeXML(xml As String) As S2230Mapping
        Try

            Dim doc As XDocument = XDocument.Parse(xml)

            Dim element As XElement = GetElement(doc, "evento")

            Dim stringEvento As String = element.ToString()

            ' Re-parsing the element's text gives a standalone document, so the next GetElement
            ' search covers only this event and cannot reach the receipt.
            Dim docEvento As XDocument = XDocument.Parse(stringEvento)

            Dim elementEvento As XElement = GetElement(docEvento, "eSocial")

            Dim stringEvento2 As String = elementEvento.ToString()

            Dim doc2 As XDocument = XDocument.Parse(stringEvento2)

            Dim ler As New System.Data.DataSet
            ' ReadXml creates columns only for elements that are present, which is why optional
            ' fields below are guarded with Columns.Contains.
            ler.ReadXml(doc2.CreateReader)

            ' The receipt is searched in the original document, not inside the event, and its text
            ' is later stored as the message and logged.
            Dim element2 As XElement = GetElement(doc, "recibo")

            Dim stringEvento2q2 As String = element2.ToString()

            Dim doc2q2 As XDocument = XDocument.Parse(stringEvento2q2)

            Dim elementEvento2q2 As XElement = GetElement(doc2q2, "eSocial")

            Dim stringReciboQ2 As String = elementEvento2q2.ToString()

            Dim doc2qq2 As XDocument = XDocument.Parse(stringReciboQ2)

            Dim lerQ2 As New System.Data.DataSet
            lerQ2.ReadXml(doc2qq2.CreateReader)

            Dim s2230 As New S2230Mapping

            s2230.Usuario = [Shared].UsuarioBanco
            s2230.Maquina = System.Environment.MachineName

            ' When a table has several rows, the last row's value wins; every table loop below
            ' follows the same rule. A missing recepcao table makes Rows throw.
            For Each row As DataRow In lerQ2.Tables("recepcao").Rows
                Dim dataHora As String = row("dhRecepcao").ToString
                ' The dhRecepcao text is converted implicitly to the DateTime? dataHora, so an
                ' unparsable value throws.
                s2230.dataHora = dataHora
            Next

            For Each row As DataRow In lerQ2.Tables("recepcao").Rows
                ' protocoloEnvioLote is optional; without it Protocolo stays Nothing.
                If row.Table.Columns.Contains("protocoloEnvioLote") Then
                    Dim prot As String = row("protocoloEnvioLote").ToString
                    s2230.Protocolo = prot
                End If
            Next

            ' A receipt without a recibo table leaves numeroRecibo Nothing, which the test below
            ' treats as a rejection.
            If Not IsNothing(lerQ2.Tables("recibo")) Then
                For Each row As DataRow In lerQ2.Tables("recibo").Rows
                    Dim numeroRec As String = row("nrRecibo").ToString
                    s2230.numeroRecibo = numeroRec
                Next
            End If

            ' A receipt number marks success and keeps the receipt XML as the message; without one
            ' the event counts as rejected, and mensagemProcessamento stays Nothing.
            If Not String.IsNullOrEmpty(s2230.numeroRecibo) Then
                s2230.idTipoRetorno = TipoRetorno.SUCESSO
                s2230.mensagemProcessamento = stringReciboQ2
            Else
                s2230.idTipoRetorno = TipoRetorno.REJEITADOS
            End If

            ' Every parsed event is stored as a non-excluded inclusion with retornoProcessamento
            ' True.
            s2230.excluido = False
            s2230.IDOperacao = OperacaoEvento.INCLUSAO
            s2230.retornoProcessamento = True

            ' The evtAfastTemp element's id becomes idESocial, the value used below to detect
            ' duplicates.
            For Each row As DataRow In ler.Tables("evtAfastTemp").Rows
                Dim id As String = row("id").ToString
                s2230.idESocial = id
            Next

            For Each row As DataRow In ler.Tables("ideEvento").Rows
                ' indRetif, tpAmb and procEmi arrive as text and are converted implicitly to
                ' Integer?, so non-numeric text throws.
                s2230.indRetif = row("indRetif").ToString
                If row.Table.Columns.Contains("nrRecibo") Then
                    s2230.nrRecibo = row("nrRecibo").ToString
                End If
                s2230.tpAmb = row("tpAmb").ToString
                s2230.procEmi = row("procEmi").ToString
                s2230.verProc = row("verProc").ToString
            Next

            ' nrInsc is taken as sent, so it matches whatever length the event carried.
            For Each row As DataRow In ler.Tables("ideEmpregador").Rows
                s2230.tpInsc = row("tpInsc").ToString
                s2230.nrInsc = row("nrInsc").ToString
            Next

            ' cpfTrab is required; matricula and codCateg are read only when present.
            For Each row As DataRow In ler.Tables("ideVinculo").Rows

                s2230.Cpf = row("cpfTrab").ToString

                If row.Table.Columns.Contains("matricula") Then
                    s2230.matricula = row("matricula").ToString
                End If

                If row.Table.Columns.Contains("codCateg") Then
                    s2230.codCateg = row("codCateg").ToString
                End If

            Next

            ' Without an iniAfastamento table, no motive, dates or IDs are set, and the row is
            ' stored with only header data.
            Dim tabela = ler.Tables("iniAfastamento")

            If Not IsNothing(tabela) Then

                For Each row As DataRow In tabela.Rows

                    ' dtIniAfast is formatted as yyyy-MM-dd text and converted back to DateTime?
                    ' on assignment, which drops any time part.
                    s2230.dtIniAfast = CDate(row("dtIniAfast")).ToString("yyyy-MM-dd")

                    s2230.codMotAfast = row("codMotAfast").ToString

                    ' The motive decides which payroll table supplies the local key: 15 looks up a
                    ' vacation launch, anything else an absence. Val reads the leading number of
                    ' matricula, so 951-3 gives 951. A lookup that finds nothing returns 0, which
                    ' is stored as the ID rather than Nothing.
                    If s2230.codMotAfast = "15" Then

                        s2230.IDFerias = BuscaFerias(CInt(Val(s2230.matricula)), s2230.Cpf, s2230.dtIniAfast)

                    Else
                        s2230.IDAfastamento = BuscaAfastamento(CInt(Val(s2230.matricula)), s2230.Cpf, s2230.dtIniAfast)

                    End If

                    If row.Table.Columns.Contains("infoMesmoMtv") Then
                        s2230.infoMesmoMtv = row("infoMesmoMtv").ToString
                    End If

                    If row.Table.Columns.Contains("tpAcidTransito") Then
                        s2230.tpAcidTransito = row("tpAcidTransito").ToString
                    End If

                    If row.Table.Columns.Contains("observacao") Then
                        s2230.observacao = row("observacao").ToString
                    End If

                    ' The optional groups are looked up inside the start-of-absence loop, so their
                    ' tables are read again for each iniAfastamento row; the table of a group that
                    ' is absent is Nothing and is skipped.
                    Dim tabelaPerAquis = ler.Tables("perAquis")

                    If Not IsNothing(tabelaPerAquis) Then

                        For Each rowPerAq As DataRow In tabelaPerAquis.Rows

                            s2230.dtInicio = CDate(rowPerAq("dtInicio")).ToString()

                            If rowPerAq.Table.Columns.Contains("dtFim") Then
                                s2230.dtFim = CDate(rowPerAq("dtFim")).ToString()
                            End If

                        Next

                    End If

                    Dim tabelaCessionario = ler.Tables("infoCessao")

                    If Not IsNothing(tabelaCessionario) Then

                        ' cnpjCess and infOnus are both required within this group, so a group
                        ' missing either column throws.
                        For Each rowCessionario As DataRow In tabelaCessionario.Rows
                            s2230.cnpjCess = rowCessionario("cnpjCess").ToString
                            s2230.infOnus = rowCessionario("infOnus").ToString
                        Next

                    End If

                    Dim tabelaMandatoSindical = ler.Tables("infoMandSind")

                    If Not IsNothing(tabelaMandatoSindical) Then

                        ' cnpjSind and infOnusRemun are both read without a column check.
                        For Each rowMandatoSindical As DataRow In tabelaMandatoSindical.Rows
                            s2230.cnpjSind = rowMandatoSindical("cnpjSind").ToString
                            s2230.infOnusRemun = rowMandatoSindical("infOnusRemun").ToString
                        Next

                    End If

                    Dim tabelaMandatoEletivo = ler.Tables("infoMandElet")

                    If Not IsNothing(tabelaMandatoEletivo) Then

                        ' cnpjMandElet is required; indRemunCargo keeps the text sent, such as S
                        ' or N.
                        For Each rowMandatoEletivo As DataRow In tabelaMandatoEletivo.Rows
                            s2230.cnpjMandElet = rowMandatoEletivo("cnpjMandElet").ToString
                            If rowMandatoEletivo.Table.Columns.Contains("indRemunCargo") Then
                                s2230.indRemunCargo = rowMandatoEletivo("indRemunCargo").ToString
                            End If

                        Next

                    End If

                    Dim tabelaInfoRetificacao = ler.Tables("infoRetif")

                    If Not IsNothing(tabelaInfoRetificacao) Then

                        For Each rowInfoRetificacao As DataRow In tabelaInfoRetificacao.Rows
                            ' origRetif passes through CInt before ToString, so non-numeric text
                            ' throws.
                            s2230.origRetif = CInt(rowInfoRetificacao("origRetif")).ToString
                            If rowInfoRetificacao.Table.Columns.Contains("tpProc") Then
                                s2230.tpProc = rowInfoRetificacao("tpProc").ToString
                            End If
                            If rowInfoRetificacao.Table.Columns.Contains("nrProc") Then
                                s2230.nrProc = rowInfoRetificacao("nrProc").ToString
                            End If
                        Next

                    End If

                    Dim tabelaFimAfast = ler.Tables("fimAfastamento")

                    If Not IsNothing(tabelaFimAfast) Then

                        For Each rowFimAfast As DataRow In tabelaFimAfast.Rows
                            ' dtTermAfast takes the raw column value, converted implicitly to
                            ' DateTime?.
                            s2230.dtTermAfast = rowFimAfast("dtTermAfast")
                        Next

                    End If

                Next

            End If

            If Not IsNothing(s2230) Then

                ' The idESocial count guards against storing the same returned event twice.
                ' VerificaRegitroS2230 returns -1 on error, in which case the insert is
                ' skipped.
                Dim VerificaRegitro = VerificaRegitroS2230(s2230.idESocial)

                If VerificaRegitro = 0 Then

                    ' The log entry is written only when the insert succeeded. The stored
                    ' idTipoRetorno is the 1 or 2 decided above.
                    If Insert(s2230, s2230.idTipoRetorno) Then

                        Utils.InsertLog(s2230.idESocial.ToString, "S2230", stringEvento, stringReciboQ2, s2230.dataHora, s2230.Protocolo)
                    End If

                End If

            End If

            ' The mapping is returned even when the insert was skipped as a duplicate or failed.
            Return s2230

        Catch ex As Exception

            ' Parsing, lookup and insert errors all end here, so the caller cannot tell which step
            ' failed.
            MsgBox(ex.ToString)
            Return Nothing


        End Try
    End Function

    ''' <summary>
    ''' Walks every descendant node in document order and returns the first element whose local name
    ''' matches, ignoring its namespace. It returns Nothing when no element matches, and callers
    ''' that call ToString on that result then throw.
    ''' </summary>
    Public Function GetElement(ByVal doc As XDocument, ByVal elementName As String) As XElement
        For Each node As XNode In doc.DescendantNodes
            If TypeOf (node) Is XElement Then
                Dim element = DirectCast(node, XElement)
                If element.Name.LocalName.Equals(elementName) Then
                    Return element
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Counts S2230 rows with this idEsocial. It returns 0 when none exist and -1 when the query
    ''' fails.
    ''' </summary>
    Function VerificaRegitroS2230(idEsocial As String) As Integer
        Try
            Using bancoESocial = New Connection().bancoESocial

                Dim sql As String

                sql = "select count(*) from s2230 where idEsocial = @idEsocial"

                ' count(*) returns one row, so SingleOrDefault reads that count, 0 when nothing
                ' matches.
                Dim result As Integer = bancoESocial.Query(Of Integer)(sql, New With {idEsocial}).SingleOrDefault()

                Return result

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Finds a vacation launch of the current Empresa and Firma that starts on the given date and
    ''' belongs to the worker with this CPF. FirstOrDefault returns the first ID, 0 when none
    ''' matches, and errors also return 0.
    ''' </summary>
    Function BuscaFerias(chapa As Integer, cpf As String, dataInicioAfastamento As Date) As Integer
        Try
            Using banco = New Connection().banco
                Dim sql As String

                sql = "SELECT TbControleFeriasLancamento.ID FROM TbControleFeriasLancamento LEFT JOIN AFPAI09 on TbControleFeriasLancamento.CODEMP = AFPAI09.CODEMP AND TbControleFeriasLancamento.CODFIRMA = AFPAI09.CODFIRMA AND TbControleFeriasLancamento.CHAPA = AFPAI09.CHAPA WHERE TbControleFeriasLancamento.CODEMP = " & [Shared].Empresa & " AND TbControleFeriasLancamento.codfirma = " & [Shared].Firma & " AND TbControleFeriasLancamento.GozoInicial = '" & dataInicioAfastamento.ToString("yyyy-MM-dd") & "' AND AFPAI09.cpf = @cpf"

                Dim result As Integer = banco.Query(Of Integer)(sql, New With {cpf}).FirstOrDefault()

                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Matches an absence by Empresa, Firma, chapa and exact start date. It returns the first ID,
    ''' or 0 when none matches or the query fails.
    ''' </summary>
    Function BuscaAfastamento(chapa As Integer, cpf As String, dataInicioAfastamento As Date) As Integer
        Try
            Using banco = New Connection().banco
                Dim sql As String

                sql = "SELECT id from AFPAI99 where CODEMP = " & [Shared].Empresa & " and CODFIRMA = " & [Shared].Firma & " and CHAPA = " & chapa & " and INICIO = '" & dataInicioAfastamento.ToString("yyyy-MM-dd") & "'"

                Dim result As Integer = banco.Query(Of Integer)(sql).FirstOrDefault()

                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Counts deparaMatriculas rows whose idMatriculaBW is this worker ID; callers switch to the
    ''' earlier matricula on any non-zero count. On error, Return Nothing yields 0 as an Integer.
    ''' </summary>
    Function ContarMatriculaAnterior(IDTrabalhador As Integer) As Integer
        Try
            Using conn = New Connection().bancoESocial
                Dim sql As String

                sql = "Select count(*) from deparaMatriculas where idMatriculaBW = @IDTrabalhador"

                Dim result As Integer = conn.Query(Of Integer)(sql, New With {IDTrabalhador}).SingleOrDefault()

                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns idMatriculaAnterior for this worker, or Nothing when no row exists. When several
    ''' rows exist, SingleOrDefault throws and the catch also returns Nothing, which callers then
    ''' store as the matricula.
    ''' </summary>
    Function RetornaMatriculaAnteriorGeradaEsocial(IDTrabalhador As Integer) As String
        Try
            Using conn = New Connection().bancoESocial
                Dim sql As String

                sql = "Select idMatriculaAnterior from deparaMatriculas where idMatriculaBW = @IDTrabalhador"

                Dim result As String = conn.Query(Of String)(sql, New With {IDTrabalhador}).SingleOrDefault()

                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the geraPeriodoAquisitivoInicial flag for the current TipoAmbiente from
    ''' ValoresParametros. No row gives False through SingleOrDefault, and two rows or any other
    ''' error also give False without a message.
    ''' </summary>
    Public Function GerarPeriodoAquisitivoInicial() As Boolean

        Try

            Using bancoESocial = New Connection().bancoESocial

                Dim sql As String = "SELECT geraPeriodoAquisitivoInicial FROM ValoresParametros where tpAmb = " & TipoAmbiente & "" & ""

                Return bancoESocial.Query(Of Boolean)(sql).SingleOrDefault()

            End Using

        Catch ex As Exception

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Same rule as GerarPeriodoAquisitivoInicial, applied to the geraPeriodoAquisitivoFinal flag.
    ''' </summary>
    Public Function GerarPeriodoAquisitivoFinal() As Boolean


        Try

            Using bancoESocial = New Connection().bancoESocial

                Dim sql As String = "SELECT geraPeriodoAquisitivoFinal FROM ValoresParametros where tpAmb = " & TipoAmbiente & "" & ""

                Return bancoESocial.Query(Of Boolean)(sql).SingleOrDefault()

            End Using

        Catch ex As Exception

            Return False

        End Try

    End Function


End Class

''' <summary>
''' One row shape shared by payroll queries, stored S2230 rows, Dapper parameters and the parsed
''' XML. Dapper fills properties from columns of the same name and leaves the rest at their
''' defaults. VB is case-insensitive, so Cpf, Protocolo and idTipoRetorno in the other class are the
''' cpf, protocolo and IDTipoRetorno properties here. The DataContract attributes let
''' DataContractSerializer carry it.
''' </summary>
<KnownType(GetType(S2230Mapping))>
<DataContract>
<Serializable()>
Public Class S2230Mapping

    <DataMember>
    Public Property id As Integer?
    <DataMember>
    Public Property Usuario As String
    <DataMember>
    Public Property Maquina As String
    ''' <summary>
    ''' Compared against TipoRetorno values in the status branches; Nothing matches none of them, so
    ''' such a row adds no status row.
    ''' </summary>
    <DataMember>
    Public Property IDTipoRetorno As Integer?
    ''' <summary>
    ''' Every record built in this class is marked OperacaoEvento.INCLUSAO; mostraGridS2230 reloads
    ''' the stored value through RetornaIDOperacao.
    ''' </summary>
    <DataMember>
    Public Property IDOperacao As Integer?
    ''' <summary>
    ''' The event identifier read from the XML; duplicate checks, status updates and grid Ids all
    ''' key on it.
    ''' </summary>
    <DataMember>
    Public Property idESocial As String
    ''' <summary>
    ''' Reception time from the receipt; the newest dataHora per key selects the current stored row
    ''' in the list queries.
    ''' </summary>
    <DataMember>
    Public Property dataHora As DateTime?
    <DataMember>
    Public Property protocolo As String
    <DataMember>
    Public Property mensagemProcessamento As String
    <DataMember>
    Public Property retornoProcessamento As Boolean
    <DataMember>
    Public Property numeroRecibo As String
    <DataMember>
    Public Property cpf As String
    <DataMember>
    Public Property matricula As String
    <DataMember>
    Public Property codCateg As Integer?
    <DataMember>
    Public Property dtIniAfast As DateTime?
    ''' <summary>
    ''' Text, so the two-digit payroll form is kept; vacation items hold 15.
    ''' </summary>
    <DataMember>
    Public Property codMotAfast As String
    <DataMember>
    Public Property infoMesmoMtv As String
    ''' <summary>
    ''' Non-nullable, so a value that is never read stays 0 and is inserted as 0.
    ''' </summary>
    <DataMember>
    Public Property tpAcidTransito As Integer
    <DataMember>
    Public Property observacao As String
    <DataMember>
    Public Property dtInicio As DateTime?
    <DataMember>
    Public Property dtFim As DateTime?
    <DataMember>
    Public Property cnpjCess As String
    <DataMember>
    Public Property infOnus As Integer?
    <DataMember>
    Public Property cnpjSind As String
    <DataMember>
    Public Property infOnusRemun As Integer?
    <DataMember>
    Public Property cnpjMandElet As String
    ''' <summary>
    ''' Holds the payroll number as text before RETORNA_DADOS and S or N after it.
    ''' </summary>
    <DataMember>
    Public Property indRemunCargo As String
    <DataMember>
    Public Property origRetif As Integer?
    <DataMember>
    Public Property tpProc As Integer?
    <DataMember>
    Public Property nrProc As String
    ''' <summary>
    ''' For absences the payroll return date, for vacations the enjoyment end date.
    ''' </summary>
    <DataMember>
    Public Property dtTermAfast As DateTime?
    <DataMember>
    Public Property tpAmb As Integer?
    <DataMember>
    Public Property verProc As String
    <DataMember>
    Public Property versaoEsocial As String
    ''' <summary>
    ''' In the VB tests of this class, Nothing counts as not excluded; the SQL filters treat a NULL
    ''' differently from 0.
    ''' </summary>
    <DataMember>
    Public Property excluido As Boolean?
    <DataMember>
    Public Property IDTrabalhador As Integer?
    <DataMember>
    Public Property nrRecibo As String
    <DataMember>
    Public Property nmTrab As String
    ''' <summary>
    ''' Together with IDTrabalhador, one of IDAfastamento and IDFerias forms an item's key;
    ''' ListFolha sets one and leaves the other Nothing.
    ''' </summary>
    <DataMember>
    Public Property IDAfastamento As Integer?
    <DataMember>
    Public Property tpInsc As Integer?
    ''' <summary>
    ''' For records built here, the first eight characters of CNPJEmpregador.
    ''' </summary>
    <DataMember>
    Public Property nrInsc As String
    ''' <summary>
    ''' 1 for an original and 2 for a rectification, which also carries nrRecibo.
    ''' </summary>
    <DataMember>
    Public Property indRetif As Integer?
    <DataMember>
    Public Property procEmi As Integer?
    ''' <summary>
    ''' The vacation half of the key; the stored-row queries match it by equality, so NULL never
    ''' matches.
    ''' </summary>
    <DataMember>
    Public Property IDFerias As Integer?
    ''' <summary>
    ''' Read from AFPAI06.Regime in ListFolha; the Insert statement has no column for it.
    ''' </summary>
    <DataMember>
    Public Property tpRegTrab As Integer?

End Class
