' Builds, stores and tracks S2220 health-monitoring events. Payroll and exam data are read through
' Connection().banco, and event history through Connection().bancoESocial. ListFolha merges six
' queries for the month in Ano and Mes into one S2220Mapping per (IDTrabalhador, IDExame) pair,
' each with its S2220Exame list. ListESocial returns the latest stored S2220 row per pair for
' TipoAmbiente; mostraGridS2220 compares the two lists into Evento rows with a status text, and
' RETORNA_DADOS applies its own selection on the same pair key to copy payroll data into records
' ready to send. Insert writes an event with its exams in one transaction, and
' UpdateEventoProcessado later stores the processing result by IdESocial. Every method except
' RETORNA_DADOS shows a caught error in a message box and returns Nothing, False or an empty list.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Dapper
''' <summary>
''' The class declares no fields, and each method opens its own connection in a Using block, so an
''' instance can be created for a single call, as RETORNA_DADOS does. Ano, Mes, TipoAmbiente,
''' VersaoEsocial, UsuarioBanco, CNPJEmpregador and CodigoEstabelecimento are read from outside the
''' class, so results depend on their values at the moment of the call.
''' </summary>
Public Class S2220Business
    ''' <summary>
    ''' Função para popular o grid
    ''' </summary>
    ''' <returns></returns>
    Public Function [Get]() As List(Of S2220Mapping)
        ' Returns a one-element list holding a fixed sample event instead of loaded data, so every
        ' call gives the same values.
        Try

            Using us = New Connection().banco

                Dim ag As New List(Of S2220Mapping)

                Dim dt As New S2220Mapping

                ' Only verProc depends on outside state, through VersaoAplicativoEsocial; every
                ' other field of the sample, dates included, is a literal.
                dt.indRetif = 1
                dt.nrRecibo = "1.2.0000000000027270789"
                dt.tpAmb = 2
                dt.procEmi = 1
                dt.verProc = VersaoAplicativoEsocial
                dt.tpInsc = 1
                dt.nrInsc = "58651906000156"
                dt.Cpf = "52406715167"
                dt.matricula = "Teste de matricula"
                dt.codCateg = 123
                dt.tpExameOcup = 1
                dt.dtAso = CDate("2012-01-01")
                dt.resAso = 1
                Dim lista As New List(Of S2220Exame)

                ' k runs from 0 to 1, so listaExame receives two exam entries with identical
                ' values.
                For k = 0 To 1
                    Dim espec As New S2220Exame
                    espec.dtExm = CDate("2012-01-01")
                    espec.procRealizado = "1234"
                    espec.obsProc = "asdfasdf"
                    espec.ordExame = 2
                    espec.indResult = 4
                    lista.Add(espec)

                Next
                dt.listaExame = lista
                dt.nmMed = "medico de teste"
                dt.nrCRM_medico = "3697"
                dt.ufCRM_medico = "SP"
                dt.cpfResp = "83890688004"
                dt.nmResp = "responsavel medico teste"
                dt.nrCRM_respMonit = "9999"
                dt.ufCRM_respMonit = "SP"

                ag.Add(dt)

                Return ag
            End Using
        Catch ex As Exception
            ' Any error shows the message and returns Nothing.
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Função para inserir o evento S-2220 e seus exames
    ''' </summary>
    ''' <param name="s2220"></param>
    ''' <returns></returns>
    Public Function Insert(s2220 As S2220Mapping, idTipoRetorno As Integer) As Boolean
        ' Writes the event row, then one S2220Exame row per exam, each as its own statement
        ' in one transaction. An error after the first statement rolls back the rows already
        ' written, shows the message and returns False. True is returned whenever no exception
        ' occurs, whatever the affected-row counts.
        Try
            ' BeginTransaction needs an open connection, so the state is checked first and Open is
            ' called only when the connection is closed.
            Using ux = New Connection().bancoESocial
                If ux.State = ConnectionState.Closed Then ux.Open()
                Using tran = ux.BeginTransaction()

                ' Dapper binds each @ name to the same-named property of s2220. Two values are
                ' exceptions: idTipoRetorno comes from the argument and is written into the SQL
                ' text as a number, and excluido is always stored as 0. Nothing in this class sets
                ' excluido to 1 afterwards, yet mostraGridS2220 and RETORNA_DADOS read that column
                ' as cancelado.
                Dim sqlST = "INSERT INTO S2220( IdESocial, " _
            & "Protocolo, " _
            & "retornoProcessamento, " _
            & "mensagemProcessamento, " _
            & "idTipoRetorno, " _
            & "numeroRecibo, " _
            & "IDOperacao, " _
            & "dataHora, " _
            & "Usuario, " _
            & "Maquina, " _
            & "indRetif, " _
            & "procEmi, " _
            & "tpInsc, " _
            & "nrInsc, " _
            & "tpAmb, " _
            & "verProc, " _
            & "versaoEsocial, " _
            & "excluido, " _
            & "nrRecibo, " _
            & "IDTrabalhador, " _
            & "IDExame, " _
            & "nome, " _
            & "Cpf, " _
            & "matricula, " _
            & "codCateg, " _
            & "tpExameOcup, " _
            & "dtAso, " _
            & "resAso, " _
            & "nmMed, " _
            & "nrCRM_medico, " _
            & "ufCRM_medico, " _
            & "cpfResp, " _
            & "nmResp, " _
            & "nrCRM_respMonit, " _
            & "ufCRM_respMonit" _
            & ") VALUES ( " _
            & "@IdESocial, " _
            & "@Protocolo, " _
            & "@retornoProcessamento, " _
            & "@mensagemProcessamento, " _
            & "" & idTipoRetorno & ", " _
            & "@numeroRecibo, " _
            & "@IDOperacao, " _
            & "@dataHora, " _
            & "@Usuario, " _
            & "@Maquina, " _
            & "@indRetif, " _
            & "@procEmi, " _
            & "@tpInsc, " _
            & "@nrInsc, " _
            & "@tpAmb, " _
            & "@verProc, " _
            & "@versaoEsocial, " _
            & "0, " _
            & "@nrRecibo, " _
            & "@IDTrabalhador, " _
            & "@IDExame, " _
            & "@nome, " _
            & "@Cpf, " _
            & "@matricula, " _
            & "@codCateg, " _
            & "@tpExameOcup, " _
            & "@dtAso, " _
            & "@resAso, " _
            & "@nmMed, " _
            & "@nrCRM_medico, " _
            & "@ufCRM_medico, " _
            & "@cpfResp, " _
            & "@nmResp, " _
            & "@nrCRM_respMonit, " _
            & "@ufCRM_respMonit" _
            & " ) ; "

                ' Passing tran puts the event insert inside the transaction, and each exam insert
                ' below passes it too, so the commit covers the event and all its exams together.
                Dim ok As Boolean = ux.Execute(sqlST, s2220, tran) <> 0

                ' A Nothing exam list skips the loop and the event is committed alone; an empty
                ' list gives the same outcome.
                If Not IsNothing(s2220.listaExame) Then

                    For Each item In s2220.listaExame

                        ' The IDesocial column of each exam row takes the parent event's id. It is
                        ' bound from the extra parameter IdESocialEvento added below, not from the
                        ' exam object.
                        Dim sqlST1 As String = "INSERT INTO S2220Exame( " _
                    & "IDesocial, " _
                    & "IDTrabalhador, " _
                    & "IDExame, " _
                    & "IDExameComplementar, " _
                    & "dtExm, " _
                    & "procRealizado, " _
                    & "obsProc, " _
                    & "ordExame, " _
                    & "indResult" _
                    & ") VALUES ( @IdESocialEvento, " _
                    & "@IDTrabalhador, " _
                    & "@IDExame, " _
                    & "@IDExameComplementar, " _
                    & "@dtExm, " _
                    & "@procRealizado, " _
                    & "@obsProc, " _
                    & "@ordExame, " _
                    & "@indResult);"

                        ' DynamicParameters built from item takes item's properties as parameter
                        ' values, such as IDTrabalhador, IDExame, IDExameComplementar and dtExm.
                        ' Add then supplies the one value that must come from the parent event.
                        Dim parametrosExame As New DynamicParameters(item)
                        ' When s2220.IdESocial is Nothing, the exam rows store an empty string in
                        ' IDesocial.
                        parametrosExame.Add("IdESocialEvento", If(s2220.IdESocial, ""))

                        ux.Execute(sqlST1, parametrosExame, tran)

                    Next

                End If

                tran.Commit()
                Return True
                End Using
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Atualiza eventos aceitos
    ''' </summary>
    ''' <returns></returns>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        ' Updates the S2220 row whose IdESocial matches, choosing one of two statements by
        ' retornoProcessamento.
        Try
            Using banc = New Connection().bancoESocial

                Dim ok As Integer
                ' When retornoProcessamento is True, numeroRecibo is stored as well. When it is
                ' False, the statement leaves the stored numeroRecibo as it was and the
                ' numeroRecibo argument is ignored.
                If retornoProcessamento = True Then

                    Dim sqlST = "UPDATE S2220 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial"
                    ' The anonymous object's member names equal the @ names, which is how Dapper
                    ' binds them. True is returned for any row count, including zero when no S2220
                    ' row has this IdESocial; only an exception gives False.
                    ok = banc.Execute(sqlST, New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, IdESocial})
                    Return True
                Else

                    Dim sqlST = "UPDATE S2220 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial"
                    ok = banc.Execute(sqlST, New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, IdESocial})
                    Return True

                End If


            End Using
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the latest stored event per (IDTrabalhador, IDExame) for the current TipoAmbiente;
    ''' mostraGridS2220 and RETORNA_DADOS compare this list against the payroll list.
    ''' </summary>
    Public Function ListESocial() As List(Of S2220Mapping)
        Try
            Using bancfirebird = New Connection().bancoESocial

                Dim lista As New List(Of S2220Mapping)

                ' The derived table tb finds the greatest dataHora for each pair whose tpAmb
                ' equals TipoAmbiente, a value written into the SQL text. Joining back on the pair
                ' and that dataHora keeps only the newest row: rows at 10:00 and 11:00 for one
                ' pair return just the 11:00 row. Two rows sharing the greatest dataHora both come
                ' back, and the SingleOrDefault lookups in mostraGridS2220 and RETORNA_DADOS then
                ' throw for that pair.
                lista = bancfirebird.Query(Of S2220Mapping)("SELECT * FROM S2220 s INNER JOIN( SELECT IDTrabalhador, IDExame, MAX( dataHora) AS dataHora FROM S2220 WHERE tpAmb = " & TipoAmbiente & " GROUP BY IDTrabalhador, IDExame ) AS tb ON s.IDTrabalhador = tb.IDTrabalhador AND s.IDExame = tb.IDExame AND s.dataHora = tb.dataHora", buffered:=True).ToList
                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds one S2220Mapping per payroll exam of the month by running six queries with the same
    ''' month filter and joining their results in memory by (IDTrabalhador, IDExame).
    ''' </summary>
    Public Function ListFolha() As List(Of S2220Mapping)

        Try
            ' This method reads the payroll database through banco, while the event-history
            ' methods use bancoESocial.
            Using banc = New Connection().banco

                Dim listaAso As New List(Of S2220Mapping)
                ' The same anonymous object feeds @Ano and @Mes to all six queries, so each reads
                ' the same payroll month.
                Dim parametros = New With {.Ano = Ano, .Mes = Mes}
                ' The base query decides which pairs appear in the result. It keeps AFPAI07 rows
                ' of the month with NaoGerarEsocial = 0 that have an exam in
                ' PCMSOExamesOcupacionais, and only this query also tests AFpai06.Regime = 1.
                ' Because that test sits in WHERE, an AFPAI07 row without a matching AFPAI06 row
                ' is dropped despite the LEFT JOIN. matricula is CHAPA as text, a hyphen and
                ' CodigoEstabelecimento, which is written into the SQL text: CHAPA 15 with
                ' CodigoEstabelecimento 3 gives 15-3.
                Dim sqlST As String = "SELECT " _
                                        & "AFPAI09.ID AS IDTrabalhador, " _
                                        & "PCMSOExamesOcupacionais.ID AS IDExame, " _
                                        & "AFPAI09.CPF AS cpf, " _
                                        & "AFPAI09.nome AS nome, " _
                                        & "CAST( AFPAI07.CHAPA AS nvarchar ( 255)) + '-" & CodigoEstabelecimento & "' AS matricula " _
                                        & "FROM " _
                                        & "AFPAI07 " _
                                        & "LEFT JOIN AFPAI09 ON AFPAI09.CODEMP = AFPAI07.CODEMP " _
                                        & "AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA " _
                                        & "AND AFPAI09.CHAPA = AFPAI07.CHAPA " _
                                        & "LEFT JOIN AFPAI06 ON AFPAI07.CODEMP = AFPAI06.CODEMP " _
                                        & "AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA " _
                                        & "AND AFPAI07.ANO = AFPAI06.ANO " _
                                        & "AND AFPAI07.MES = AFPAI06.MES " _
                                        & "AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN " _
                                        & "INNER JOIN PCMSOExamesOcupacionais ON AFPAI07.CODEMP = PCMSOExamesOcupacionais.CODEMP " _
                                        & "AND PCMSOExamesOcupacionais.CODFIRMA = AFPAI07.CODFIRMA " _
                                        & "AND PCMSOExamesOcupacionais.Trabalhador = AFPAI07.CHAPA " _
                                        & "WHERE " _
                                        & "AFPAI07.ANO = @Ano " _
                                        & "AND AFPAI07.MES = @Mes " _
                                        & "AND AFPAI07.NaoGerarEsocial = 0 " _
                                        & "AND AFpai06.Regime = 1"

                Dim aso As List(Of S2220Mapping) = banc.Query(Of S2220Mapping)(sqlST, parametros, buffered:=True).ToList

                ' Gives tpExameOcup per pair without the Regime filter, so this list can hold
                ' pairs that aso lacks. Those rows are never looked up, because the merge loop
                ' walks only aso.
                Dim sqlST2 As String = "SELECT " _
                                        & "AFPAI09.id AS IDTrabalhador, " _
                                        & "PCMSOExamesOcupacionais.ID AS IDExame, " _
                                        & "PCMSOExamesOcupacionais.TipoExame AS tpExameOcup " _
                                        & "FROM AFPAI07 " _
                                        & "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP " _
                                        & "AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA " _
                                        & "AND AFPAI07.CHAPA = AFPAI09.CHAPA " _
                                        & "INNER JOIN PCMSOExamesOcupacionais ON AFPAI09.CODEMP = PCMSOExamesOcupacionais.CODEMP " _
                                        & "AND PCMSOExamesOcupacionais.CODFIRMA = afpai09.CODFIRMA " _
                                        & "AND PCMSOExamesOcupacionais.Trabalhador = afpai09.CHAPA WHERE " _
                                        & "AFPAI07.ANO = @Ano " _
                                        & "AND AFPAI07.MES = @Mes " _
                                        & "AND AFPAI07.NaoGerarEsocial = 0"
                Dim aso2 As List(Of S2220Mapping) = banc.Query(Of S2220Mapping)(sqlST2, parametros, buffered:=True).ToList

                ' dtAso and resAso per pair come from this one query; the merge loop searches its
                ' result twice, once for each field.
                Dim sqlST22 As String = "SELECT " _
                                        & "AFPAI09.id as IDTrabalhador, " _
                                        & "PCMSOExamesOcupacionais.ID as IDExame, " _
                                        & "PCMSOExamesOcupacionais.DataExame as dtAso, " _
                                        & "PCMSOExamesOcupacionais.Resultado as resAso " _
                                        & "FROM AFPAI07 " _
                                        & "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP " _
                                        & "AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA " _
                                        & "AND AFPAI07.CHAPA = AFPAI09.CHAPA " _
                                        & "INNER JOIN PCMSOExamesOcupacionais on AFPAI09.CODEMP = PCMSOExamesOcupacionais.CODEMP " _
                                        & "and PCMSOExamesOcupacionais.CODFIRMA = afpai09.CODFIRMA " _
                                        & "and PCMSOExamesOcupacionais.Trabalhador = afpai09.CHAPA WHERE AFPAI07.ANO = @Ano " _
                                        & "AND AFPAI07.MES = @Mes " _
                                        & "AND AFPAI07.NaoGerarEsocial = 0"
                Dim aso3 As List(Of S2220Mapping) = banc.Query(Of S2220Mapping)(sqlST22, parametros, buffered:=True).ToList

                ' Returns one row per complementary exam, linked to its occupational exam through
                ' IDPCMSOExamesOcupacionais and read as S2220Exame. A pair may have several rows
                ' here or none, and the merge loop gathers them into listaExame.
                Dim sqlST3 As String = "SELECT " _
                                        & "AFPAI09.id as IDTrabalhador, " _
                                        & "PCMSOExamesOcupacionais.ID as IDExame, " _
                                        & "PCMSOExamesComplementares.ID as IDExameComplementar, " _
                                        & "PCMSOExamesComplementares.DataExame as dtExm, " _
                                        & "PCMSOExamesComplementares.Procedimento as procRealizado, " _
                                        & "PCMSOExamesComplementares.observacao as obsProc, " _
                                        & "PCMSOExamesComplementares.ordem as ordExame, " _
                                        & "PCMSOExamesComplementares.Resultado as indResult " _
                                        & "FROM AFPAI07 " _
                                        & "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP " _
                                        & "AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA " _
                                        & "AND AFPAI07.CHAPA = AFPAI09.CHAPA " _
                                        & "INNER JOIN PCMSOExamesOcupacionais on AFPAI09.CODEMP = PCMSOExamesOcupacionais.CODEMP " _
                                        & "and PCMSOExamesOcupacionais.CODFIRMA = afpai09.CODFIRMA and PCMSOExamesOcupacionais.Trabalhador = afpai09.CHAPA " _
                                        & "INNER JOIN PCMSOExamesComplementares on afpai09.CODEMP = PCMSOExamesComplementares.CODEMP " _
                                        & "and PCMSOExamesComplementares.CODFIRMA = PCMSOExamesComplementares.CODFIRMA " _
                                        & "and PCMSOExamesComplementares.Trabalhador = afpai09.CHAPA " _
                                        & "and PCMSOExamesComplementares.IDPCMSOExamesOcupacionais = PCMSOExamesOcupacionais.ID WHERE AFPAI07.ANO = @Ano " _
                                        & "AND AFPAI07.MES = @Mes " _
                                        & "AND AFPAI07.NaoGerarEsocial = 0"

                Dim ast As List(Of S2220Exame) = banc.Query(Of S2220Exame)(sqlST3, parametros, buffered:=True).ToList

                ' The professional is joined with LEFT JOIN, so an exam without a matching
                ' IDProfissionalSaude still gives a row for its pair, with nmMed, nrCRM_medico and
                ' ufCRM_medico as Nothing.
                Dim sqlST4 As String = "SELECT " _
                                        & "AFPAI09.ID AS IDTrabalhador, " _
                                        & "PCMSOExamesOcupacionais.ID AS IDExame, " _
                                        & "ProfissionalSaude.nome as nmMed, " _
                                        & "ProfissionalSaude.NUMEROINSCRICAO as nrCRM_medico, " _
                                        & "ProfissionalSaude.UF as ufCRM_medico " _
                                        & "FROM AFPAI07 " _
                                        & "LEFT JOIN AFPAI09 ON AFPAI09.CODEMP = AFPAI07.CODEMP " _
                                        & "AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA " _
                                        & "AND AFPAI09.CHAPA = AFPAI07.CHAPA " _
                                        & "INNER JOIN PCMSOExamesOcupacionais ON AFPAI07.CODEMP = PCMSOExamesOcupacionais.CODEMP " _
                                        & "AND PCMSOExamesOcupacionais.CODFIRMA = AFPAI07.CODFIRMA " _
                                        & "AND PCMSOExamesOcupacionais.Trabalhador = AFPAI07.CHAPA " _
                                        & "LEFT JOIN ProfissionalSaude on PCMSOExamesOcupacionais.IDProfissionalSaude = ProfissionalSaude.ID WHERE AFPAI07.ANO = @Ano " _
                                        & "AND AFPAI07.MES = @Mes " _
                                        & "AND AFPAI07.NaoGerarEsocial = 0"
                Dim med As List(Of S2220Mapping) = banc.Query(Of S2220Mapping)(sqlST4, parametros, buffered:=True).ToList

                ' The same ProfissionalSaude record is read again for the responsible fields. This
                ' time it uses INNER JOIN, which also requires matching CODEMP and CODFIRMA, so an
                ' exam without such a professional gives no row; the count check in the merge loop
                ' handles that case.
                Dim sqlST5 As String = "SELECT " _
                                        & "AFPAI09.ID AS IDTrabalhador, " _
                                        & "PCMSOExamesOcupacionais.ID AS IDExame, " _
                                        & "ProfissionalSaude.CPF as cpfResp, " _
                                        & "ProfissionalSaude.nome as nmResp, " _
                                        & "ProfissionalSaude.NUMEROINSCRICAO as nrCRM_respMonit, " _
                                        & "ProfissionalSaude.uf as ufCRM_respMonit " _
                                        & "FROM AFPAI07 " _
                                        & "LEFT JOIN AFPAI09 ON AFPAI09.CODEMP = AFPAI07.CODEMP " _
                                        & "AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA " _
                                        & "AND AFPAI09.CHAPA = AFPAI07.CHAPA " _
                                        & "INNER JOIN PCMSOExamesOcupacionais ON AFPAI07.CODEMP = PCMSOExamesOcupacionais.CODEMP " _
                                        & "AND PCMSOExamesOcupacionais.CODFIRMA = AFPAI07.CODFIRMA " _
                                        & "AND PCMSOExamesOcupacionais.Trabalhador = AFPAI07.CHAPA " _
                                        & "INNER JOIN ProfissionalSaude on ProfissionalSaude.CODEMP = AFPAI07.CODEMP " _
                                        & "and ProfissionalSaude.CODFIRMA = AFPAI07.CODFIRMA " _
                                        & "and PCMSOExamesOcupacionais.trabalhador = AFPAI07.chapa and ProfissionalSaude.ID = PCMSOExamesOcupacionais.IDProfissionalSaude WHERE AFPAI07.ANO = @Ano " _
                                        & "AND AFPAI07.MES = @Mes " _
                                        & "AND AFPAI07.NaoGerarEsocial = 0"

                Dim resp As List(Of S2220Mapping) = banc.Query(Of S2220Mapping)(sqlST5, parametros, buffered:=True).ToList

                ' Only rows of aso produce results. Each becomes a new S2220Mapping whose other
                ' fields are looked up in the other lists by both IDTrabalhador and IDExame. Every
                ' lookup scans its whole list, so the work grows with the number of base rows
                ' times the size of each list.
                For Each dt In aso

                    Dim s2220 As New S2220Mapping

                    s2220.IDTrabalhador = dt.IDTrabalhador
                    s2220.IDExame = dt.IDExame
                    s2220.nome = dt.nome
                    s2220.Cpf = dt.Cpf
                    s2220.matricula = dt.matricula
                    ' DefaultIfEmpty(New S2220Mapping) yields one blank object when no row
                    ' matches, so the field gets whatever a new S2220Mapping holds instead of
                    ' failing. SingleOrDefault still throws if the pair occurs twice, and the
                    ' whole method then shows the error and returns Nothing.
                    s2220.tpExameOcup = (From x In aso2 Where x.IDTrabalhador = dt.IDTrabalhador And x.IDExame = dt.IDExame Select x).DefaultIfEmpty(New S2220Mapping).SingleOrDefault.tpExameOcup
                    s2220.dtAso = (From x In aso3 Where x.IDTrabalhador = dt.IDTrabalhador And x.IDExame = dt.IDExame Select x).DefaultIfEmpty(New S2220Mapping).SingleOrDefault.dtAso
                    s2220.resAso = (From x In aso3 Where x.IDTrabalhador = dt.IDTrabalhador And x.IDExame = dt.IDExame Select x).DefaultIfEmpty(New S2220Mapping).SingleOrDefault.resAso
                    Dim exame As New List(Of S2220Exame)
                    ' Each complementary exam of this pair is copied into a new S2220Exame, so the
                    ' result shares no exam objects with ast. A pair without matches ends with an
                    ' empty list, never Nothing.
                    For Each dte In ast
                        If dte.IDTrabalhador = dt.IDTrabalhador And dte.IDExame = dt.IDExame Then
                            Dim espec As New S2220Exame
                            espec.IDTrabalhador = dte.IDTrabalhador
                            espec.IDExame = dte.IDExame
                            espec.IDExameComplementar = dte.IDExameComplementar
                            espec.dtExm = dte.dtExm
                            espec.procRealizado = dte.procRealizado
                            espec.obsProc = dte.obsProc
                            espec.ordExame = dte.ordExame
                            espec.indResult = dte.indResult
                            exame.Add(espec)
                        End If
                    Next
                    s2220.listaExame = exame
                    s2220.nmMed = (From x In med Where x.IDTrabalhador = dt.IDTrabalhador And x.IDExame = dt.IDExame Select x).DefaultIfEmpty(New S2220Mapping).SingleOrDefault.nmMed
                    s2220.nrCRM_medico = (From x In med Where x.IDTrabalhador = dt.IDTrabalhador And x.IDExame = dt.IDExame Select x).DefaultIfEmpty(New S2220Mapping).SingleOrDefault.nrCRM_medico
                    s2220.ufCRM_medico = (From x In med Where x.IDTrabalhador = dt.IDTrabalhador And x.IDExame = dt.IDExame Select x).DefaultIfEmpty(New S2220Mapping).SingleOrDefault.ufCRM_medico
                    ' resp is guarded by a count instead of DefaultIfEmpty. With no match, the
                    ' four responsible fields stay as a new S2220Mapping holds them; with two or
                    ' more, SingleOrDefault throws and the method returns Nothing.
                    Dim cont As Integer = (From x In resp Where x.IDTrabalhador = dt.IDTrabalhador And x.IDExame = dt.IDExame).Count
                    If cont > 0 Then

                        s2220.cpfResp = (From x In resp Where x.IDTrabalhador = dt.IDTrabalhador And x.IDExame = dt.IDExame).SingleOrDefault.cpfResp
                        s2220.nmResp = (From x In resp Where x.IDTrabalhador = dt.IDTrabalhador And x.IDExame = dt.IDExame).SingleOrDefault.nmResp
                        s2220.nrCRM_respMonit = (From x In resp Where x.IDTrabalhador = dt.IDTrabalhador And x.IDExame = dt.IDExame).SingleOrDefault.nrCRM_respMonit
                        s2220.ufCRM_respMonit = (From x In resp Where x.IDTrabalhador = dt.IDTrabalhador And x.IDExame = dt.IDExame).SingleOrDefault.ufCRM_respMonit

                    End If

                    listaAso.Add(s2220)
                Next

                ' The list follows the row order of the base query, which has no ORDER BY.
                Return listaAso
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds the grid rows for the S2220 events from the payroll pairs in listFolha and the latest
    ''' stored events in listESocial. Each shown pair gets one Evento, with its status in
    ''' SituacaoEnvio and idTipoRetorno.
    ''' </summary>
    Public Function mostraGridS2220(listESocial As List(Of S2220Mapping), listFolha As List(Of S2220Mapping)) As List(Of Evento)
        Try
            Dim lista As New List(Of Evento)

            ' When no event is stored yet, every payroll pair becomes a pending inclusion. If
            ' listESocial is Nothing, as ListESocial returns after an error, Count throws, the
            ' error is shown and an empty list is returned.
            If listESocial.Count = 0 Then
                For Each dt In listFolha

                    Dim evento As New Evento
                    evento.Nome = "S2220"
                    evento.Descricao = "Monitoramento da Saúde do Trabalhador"
                    evento.IniValid = ""
                    evento.Grupo = New Utils().GetGrupo(evento.Nome)
                    ' Schema is a fixed namespace prefix plus the version that RetornaVersaoXSD
                    ' returns for this event's XSD name and VersaoEsocial; XSD holds that same XSD
                    ' name.
                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtMonit/" + Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                    evento.XSD = Utils.eventoXml(evento.Nome)
                    evento.Protocolo = ""
                    evento.XmlRetorno = ""
                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                    evento.SituacaoEnvio = "Aguardando Envio"
                    evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                    evento.NumeroRecibo = ""
                    ' In a new row, Observacao is the only field identifying the pair, joining
                    ' IDTrabalhador, Cpf, matricula, nome and IDExame into one text.
                    evento.Observacao = "IDTrabalhador: " & dt.IDTrabalhador & " - Cpf:" & dt.Cpf & " - Matricula:" & dt.matricula & " - Nome:" & dt.nome & " - IDExame:" & dt.IDExame
                    evento.Id = ""
                    lista.Add(evento)

                Next

            Else

                For Each dtRJ In listFolha

                    ' This count matches on IDTrabalhador and IDExame, so only a pair with no
                    ' stored S2220 takes this branch.
                    Dim qtdjaExistente As Integer = (From x In listESocial Where x.IDTrabalhador = dtRJ.IDTrabalhador And x.IDExame = dtRJ.IDExame).Count

                    ' A pair without a stored event is offered as a new inclusion; otherwise the
                    ' latest stored event decides the row.
                    If qtdjaExistente = 0 Then

                        Dim evento As New Evento
                        evento.Nome = "S2220"
                        evento.Descricao = "Monitoramento da Saúde do Trabalhador"
                        evento.IniValid = ""
                        evento.Grupo = New Utils().GetGrupo(evento.Nome)
                        evento.Schema = "http://www.esocial.gov.br/schema/evt/evtMonit/" + Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                        evento.XSD = Utils.eventoXml(evento.Nome)
                        evento.Protocolo = ""
                        evento.XmlRetorno = ""
                        evento.IDOperacao = OperacaoEvento.INCLUSAO
                        evento.SituacaoEnvio = "Aguardando Envio"
                        evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                        evento.NumeroRecibo = ""
                        evento.Observacao = "IDTrabalhador: " & dtRJ.IDTrabalhador & " - Cpf:" & dtRJ.Cpf & " - Matricula:" & dtRJ.matricula & " - Nome:" & dtRJ.nome & " - IDExame:" & dtRJ.IDExame
                        evento.Id = ""
                        lista.Add(evento)

                    Else

                        ' SingleOrDefault relies on ListESocial giving at most one row per pair;
                        ' the nonzero count above ensures o is not Nothing here.
                        Dim o As S2220Mapping = (From x In listESocial Where x.IDTrabalhador = dtRJ.IDTrabalhador And x.IDExame = dtRJ.IDExame).SingleOrDefault
                        ' IDOperacao is recomputed through S2200Business from the worker and the
                        ' event's dataHora, and written onto o, the same object held in
                        ' listESocial.
                        o.IDOperacao = New S2200Business().RetornaIDOperacao(o.IDTrabalhador, o.dataHora)
                        Dim ok = (o.idTipoRetorno = TipoRetorno.SUCESSO)
                        Dim cancelado = o.excluido
                        ' The branches are tested in order. A successful event that is also
                        ' excluido is offered again as a new inclusion, so the SUCESSO branch sees
                        ' only events not excluded. An excluded REJEITADOS event still shows as
                        ' Rejeitado. An idTipoRetorno other than SUCESSO, REJEITADOS or
                        ' AGUARDANDO_PROCESSAMENTO adds no row, so that pair is absent from the
                        ' grid.
                        If ok = True And cancelado = True Then

                            Dim evento As New Evento
                            evento.Nome = "S2220"
                            evento.Descricao = "Monitoramento da Saúde do Trabalhador"
                            evento.IniValid = ""
                            evento.Grupo = New Utils().GetGrupo(evento.Nome)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtMonit/" + Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = ""
                            evento.XmlRetorno = ""
                            evento.IDOperacao = OperacaoEvento.INCLUSAO
                            evento.SituacaoEnvio = "Aguardando Envio"
                            evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                            evento.NumeroRecibo = ""
                            evento.Observacao = "IDTrabalhador: " & dtRJ.IDTrabalhador & " - Cpf:" & dtRJ.Cpf & " - Matricula:" & dtRJ.matricula & " - Nome:" & dtRJ.nome & " - IDExame:" & dtRJ.IDExame
                            evento.Id = ""
                            lista.Add(evento)

                        ElseIf o.idTipoRetorno = TipoRetorno.SUCESSO Then

                            ' A row for a stored event carries its Protocolo,
                            ' mensagemProcessamento as XmlRetorno, numeroRecibo, and IdESocial as
                            ' Id, so the row refers to the stored event; IniValid is not set in
                            ' these branches.
                            Dim evento As New Evento
                            evento.Nome = "S2220"
                            evento.Descricao = "Monitoramento da Saúde do Trabalhador"
                            evento.Grupo = New Utils().GetGrupo(evento.Nome)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtMonit/" + Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = o.Protocolo
                            evento.XmlRetorno = o.mensagemProcessamento
                            evento.IDOperacao = o.IDOperacao
                            evento.SituacaoEnvio = "Concluído"
                            evento.idTipoRetorno = TipoRetorno.SUCESSO
                            evento.NumeroRecibo = o.numeroRecibo
                            evento.Observacao = "IDTrabalhador: " & dtRJ.IDTrabalhador & " - Cpf:" & dtRJ.Cpf & " - Matricula:" & dtRJ.matricula & " - Nome:" & dtRJ.nome & " - IDExame:" & dtRJ.IDExame
                            evento.Id = o.IdESocial
                            lista.Add(evento)

                        ElseIf o.idTipoRetorno = TipoRetorno.REJEITADOS Then

                            Dim evento As New Evento
                            evento.Nome = "S2220"
                            evento.Descricao = "Monitoramento da Saúde do Trabalhador"
                            evento.Grupo = New Utils().GetGrupo(evento.Nome)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtMonit/" + Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = o.Protocolo
                            evento.XmlRetorno = o.mensagemProcessamento
                            evento.IDOperacao = o.IDOperacao
                            evento.SituacaoEnvio = "Rejeitado"
                            evento.idTipoRetorno = TipoRetorno.REJEITADOS
                            evento.NumeroRecibo = o.numeroRecibo
                            evento.Observacao = "IDTrabalhador: " & dtRJ.IDTrabalhador & " - Cpf:" & dtRJ.Cpf & " - Matricula:" & dtRJ.matricula & " - Nome:" & dtRJ.nome & " - IDExame:" & dtRJ.IDExame
                            evento.Id = o.IdESocial
                            lista.Add(evento)

                        ElseIf o.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then

                            Dim evento As New Evento
                            evento.Nome = "S2220"
                            evento.Descricao = "Monitoramento da Saúde do Trabalhador"
                            evento.Grupo = New Utils().GetGrupo(evento.Nome)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtMonit/" + Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = o.Protocolo
                            evento.XmlRetorno = o.mensagemProcessamento
                            evento.IDOperacao = o.IDOperacao
                            evento.SituacaoEnvio = "Aguardando Processamento"
                            evento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            evento.NumeroRecibo = o.numeroRecibo
                            evento.Observacao = "IDTrabalhador: " & dtRJ.IDTrabalhador & " - Cpf:" & dtRJ.Cpf & " - Matricula:" & dtRJ.matricula & " - Nome:" & dtRJ.nome & " - IDExame:" & dtRJ.IDExame
                            evento.Id = o.IdESocial
                            lista.Add(evento)

                        End If
                    End If

                Next

                ' The second pass covers stored events whose pair is no longer in listFolha. The
                ' list is filtered to SUCESSO and AGUARDANDO_PROCESSAMENTO, but only
                ' AGUARDANDO_PROCESSAMENTO events add a row, so a successful event for a pair
                ' missing from the month shows nothing. Reassigning the parameter does not change
                ' the caller's list.
                listESocial = listESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList
                For Each dtES In listESocial
                    Dim qtdjaExistente As Integer = (From x In listFolha Where x.IDTrabalhador = dtES.IDTrabalhador And x.IDExame = dtES.IDExame).Count
                    If qtdjaExistente = 0 Then

                        If dtES.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then

                            Dim evento As New Evento
                            evento.Nome = "S2220"
                            evento.Descricao = "Monitoramento da Saúde do Trabalhador"
                            evento.Grupo = New Utils().GetGrupo(evento.Nome)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtMonit/" + Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = dtES.Protocolo
                            evento.XmlRetorno = dtES.mensagemProcessamento
                            ' IDOperacao here is the stored value; these pairs never reached the
                            ' S2200Business recomputation of the first pass.
                            evento.IDOperacao = dtES.IDOperacao
                            evento.SituacaoEnvio = "Aguardando Processamento"
                            evento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            evento.NumeroRecibo = dtES.numeroRecibo
                            evento.Observacao = "IDTrabalhador: " & dtES.IDTrabalhador & " - Cpf:" & dtES.Cpf & " - Matricula:" & dtES.matricula & " - Nome:" & dtES.nome & " - IDExame:" & dtES.IDExame
                            evento.Id = dtES.IdESocial
                            lista.Add(evento)

                        End If

                    End If
                Next

            End If
            Return lista

        Catch ex As Exception
            MsgBox(ex.ToString)
            ' An error returns an empty list rather than Nothing, so callers always receive a
            ' list.
            Return New List(Of Evento)
        End Try
    End Function

    ''' <summary>
    ''' Chooses the payroll pairs that need a new S2220 and turns each into a complete record for
    ''' sending. When listaNumeroRecibo is given, it instead rebuilds the listed events from the
    ''' current payroll data.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2220Mapping)
        Try
            Dim listAso As New List(Of S2220Mapping)
            ' Both lists are reloaded on each call, running the eSocial query and the six payroll
            ' queries. A Nothing from either, after an error, throws on first use, and the error
            ' passes to the caller.
            Dim listESocial = New S2220Business().ListESocial

            Dim listFolha = New S2220Business().ListFolha

            ' The three branches below fill the header fields and copy the payroll values in the
            ' same way, so a change to one copy usually needs the same change in the other two.
            If IsNothing(listaNumeroRecibo) Then
                ' With no stored events, every payroll pair is rebuilt.
                If listESocial.Count = 0 Then

                    For Each dtRj In listFolha

                        Dim s2220 As New S2220Mapping

                        s2220.IDTrabalhador = dtRj.IDTrabalhador
                        s2220.IDExame = dtRj.IDExame
                        s2220.nome = dtRj.nome
                        'aba eventos
                        s2220.IDOperacao = OperacaoEvento.INCLUSAO 'incluir
                        'aba xml
                        s2220.versaoEsocial = VersaoEsocial
                        ' Usuario and Maquina take UsuarioBanco and the local machine name; Insert
                        ' writes both columns.
                        s2220.Usuario = UsuarioBanco
                        s2220.Maquina = System.Environment.MachineName
                        ' indRetif is 1 and nrRecibo is Nothing in all three branches, the
                        ' listaNumeroRecibo one included, so no record from this method carries an
                        ' earlier receipt.
                        s2220.indRetif = 1
                        s2220.nrRecibo = Nothing
                        s2220.tpAmb = TipoAmbiente
                        s2220.procEmi = 1
                        s2220.verProc = VersaoAplicativoEsocial
                        s2220.tpInsc = 1
                        ' nrInsc keeps characters 1 to 8 of CNPJEmpregador; Mid returns fewer
                        ' characters when the value is shorter.
                        s2220.nrInsc = Mid(CNPJEmpregador, 1, 8)
                        s2220.Cpf = dtRj.Cpf
                        s2220.matricula = dtRj.matricula
                        s2220.codCateg = dtRj.codCateg
                        s2220.tpExameOcup = dtRj.tpExameOcup
                        s2220.dtAso = dtRj.dtAso
                        s2220.resAso = dtRj.resAso
                        Dim lista As New List(Of S2220Exame)
                        ' ListFolha filled listaExame only with exams of the same pair, so this
                        ' test keeps every item. Each item is still copied into a new S2220Exame,
                        ' so filtering obsProc and ordExame below leaves listFolha's objects
                        ' unchanged.
                        For Each dtt In dtRj.listaExame
                            If dtRj.IDTrabalhador = dtt.IDTrabalhador And dtRj.IDExame = dtt.IDExame Then
                                Dim espec As New S2220Exame
                                espec.IDTrabalhador = dtt.IDTrabalhador
                                espec.IDExame = dtt.IDExame
                                espec.IDExameComplementar = dtt.IDExameComplementar
                                espec.dtExm = dtt.dtExm
                                espec.procRealizado = dtt.procRealizado
                                ' obsProc is kept only when procRealizado equals one of these fourteen
                                ' codes. For any other procedure the field stays at its default.
                                If dtt.procRealizado = "0583" Or dtt.procRealizado = "0998" Or dtt.procRealizado = "0999" Or dtt.procRealizado = "1128" Or dtt.procRealizado = "1230" Or dtt.procRealizado = "1992" Or dtt.procRealizado = "1993" Or dtt.procRealizado = "1994" Or dtt.procRealizado = "1995" Or dtt.procRealizado = "1996" Or dtt.procRealizado = "1997" Or dtt.procRealizado = "1998" Or dtt.procRealizado = "1999" Or dtt.procRealizado = "9999" Then
                                    espec.obsProc = dtt.obsProc
                                End If
                                ' ordExame is copied only when procRealizado is 0281; for any
                                ' other procedure it stays as a new S2220Exame holds it.
                                If dtt.procRealizado = "0281" Then
                                    espec.ordExame = dtt.ordExame
                                End If
                                espec.indResult = dtt.indResult
                                lista.Add(espec)
                            End If
                        Next
                        s2220.listaExame = lista
                        s2220.nmMed = dtRj.nmMed
                        s2220.nrCRM_medico = dtRj.nrCRM_medico
                        s2220.ufCRM_medico = dtRj.ufCRM_medico
                        s2220.cpfResp = dtRj.cpfResp
                        s2220.nmResp = dtRj.nmResp
                        s2220.nrCRM_respMonit = dtRj.nrCRM_respMonit
                        s2220.ufCRM_respMonit = dtRj.ufCRM_respMonit

                        listAso.Add(s2220)
                    Next

                Else

                    For Each dtRJ In listFolha

                        ' A pair without a stored event is rebuilt; otherwise its latest stored
                        ' event decides below.
                        Dim qtdj = (From x In listESocial Where x.IDTrabalhador = dtRJ.IDTrabalhador And x.IDExame = dtRJ.IDExame).Count

                        If qtdj = 0 Then

                            Dim s2220 As New S2220Mapping

                            s2220.IDTrabalhador = dtRJ.IDTrabalhador
                            s2220.IDExame = dtRJ.IDExame
                            s2220.nome = dtRJ.nome
                            'aba eventos
                            s2220.IDOperacao = OperacaoEvento.INCLUSAO 'incluir
                            'aba xml
                            s2220.versaoEsocial = VersaoEsocial
                            s2220.Usuario = UsuarioBanco
                            s2220.Maquina = System.Environment.MachineName
                            s2220.indRetif = 1
                            s2220.nrRecibo = Nothing
                            s2220.tpAmb = TipoAmbiente
                            s2220.procEmi = 1
                            s2220.verProc = VersaoAplicativoEsocial
                            s2220.tpInsc = 1
                            s2220.nrInsc = Mid(CNPJEmpregador, 1, 8)
                            s2220.Cpf = dtRJ.Cpf
                            s2220.matricula = dtRJ.matricula
                            s2220.codCateg = dtRJ.codCateg
                            s2220.tpExameOcup = dtRJ.tpExameOcup
                            s2220.dtAso = dtRJ.dtAso
                            s2220.resAso = dtRJ.resAso
                            Dim lista As New List(Of S2220Exame)
                            For Each dtt In dtRJ.listaExame
                                If dtRJ.IDTrabalhador = dtt.IDTrabalhador And dtRJ.IDExame = dtt.IDExame Then
                                    Dim espec As New S2220Exame
                                    espec.IDTrabalhador = dtt.IDTrabalhador
                                    espec.IDExame = dtt.IDExame
                                    espec.IDExameComplementar = dtt.IDExameComplementar
                                    espec.dtExm = dtt.dtExm
                                    espec.procRealizado = dtt.procRealizado
                                    If dtt.procRealizado = "0583" Or dtt.procRealizado = "0998" Or dtt.procRealizado = "0999" Or dtt.procRealizado = "1128" Or dtt.procRealizado = "1230" Or dtt.procRealizado = "1992" Or dtt.procRealizado = "1993" Or dtt.procRealizado = "1994" Or dtt.procRealizado = "1995" Or dtt.procRealizado = "1996" Or dtt.procRealizado = "1997" Or dtt.procRealizado = "1998" Or dtt.procRealizado = "1999" Or dtt.procRealizado = "9999" Then
                                        espec.obsProc = dtt.obsProc
                                    End If
                                    If dtt.procRealizado = "0281" Then
                                        espec.ordExame = dtt.ordExame
                                    End If
                                    espec.indResult = dtt.indResult
                                    lista.Add(espec)
                                End If
                            Next
                            s2220.listaExame = lista
                            s2220.nmMed = dtRJ.nmMed
                            s2220.nrCRM_medico = dtRJ.nrCRM_medico
                            s2220.ufCRM_medico = dtRJ.ufCRM_medico
                            s2220.cpfResp = dtRJ.cpfResp
                            s2220.nmResp = dtRJ.nmResp
                            s2220.nrCRM_respMonit = dtRJ.nrCRM_respMonit
                            s2220.ufCRM_respMonit = dtRJ.ufCRM_respMonit

                            listAso.Add(s2220)

                        Else

                            ' The nonzero count ensures dtES is not Nothing. SingleOrDefault
                            ' throws if ListESocial returned the pair twice, and the error passes
                            ' to the caller.
                            Dim dtES As S2220Mapping = (From x In listESocial Where x.IDTrabalhador = dtRJ.IDTrabalhador And x.IDExame = dtRJ.IDExame).SingleOrDefault

                            Dim ok = dtES.idTipoRetorno = TipoRetorno.REJEITADOS
                            Dim cancelado = dtES.excluido
                            ' This test uses Or, where mostraGridS2220 uses And. A REJEITADOS
                            ' event is rebuilt whatever excluido holds, and an excluido event is
                            ' rebuilt whatever its status. A SUCESSO event not excluded is
                            ' skipped; an AGUARDANDO_PROCESSAMENTO event that is excluido is
                            ' rebuilt.
                            If ok = True Or cancelado = True Then

                                Dim s2220 As New S2220Mapping

                                s2220.IDTrabalhador = dtRJ.IDTrabalhador
                                s2220.IDExame = dtRJ.IDExame
                                s2220.nome = dtRJ.nome
                                'aba eventos
                                s2220.IDOperacao = OperacaoEvento.INCLUSAO 'incluir
                                'aba xml
                                s2220.versaoEsocial = VersaoEsocial
                                s2220.Usuario = UsuarioBanco
                                s2220.Maquina = System.Environment.MachineName
                                s2220.indRetif = 1
                                s2220.nrRecibo = Nothing
                                s2220.tpAmb = TipoAmbiente
                                s2220.procEmi = 1
                                s2220.verProc = VersaoAplicativoEsocial
                                s2220.tpInsc = 1
                                s2220.nrInsc = Mid(CNPJEmpregador, 1, 8)
                                s2220.Cpf = dtRJ.Cpf
                                s2220.matricula = dtRJ.matricula
                                s2220.codCateg = dtRJ.codCateg
                                s2220.tpExameOcup = dtRJ.tpExameOcup
                                s2220.dtAso = dtRJ.dtAso
                                s2220.resAso = dtRJ.resAso
                                Dim lista As New List(Of S2220Exame)
                                For Each dtt In dtRJ.listaExame
                                    If dtRJ.IDTrabalhador = dtt.IDTrabalhador And dtRJ.IDExame = dtt.IDExame Then
                                        Dim espec As New S2220Exame
                                        espec.IDTrabalhador = dtt.IDTrabalhador
                                        espec.IDExame = dtt.IDExame
                                        espec.IDExameComplementar = dtt.IDExameComplementar
                                        espec.dtExm = dtt.dtExm
                                        espec.procRealizado = dtt.procRealizado
                                        If dtt.procRealizado = "0583" Or dtt.procRealizado = "0998" Or dtt.procRealizado = "0999" Or dtt.procRealizado = "1128" Or dtt.procRealizado = "1230" Or dtt.procRealizado = "1992" Or dtt.procRealizado = "1993" Or dtt.procRealizado = "1994" Or dtt.procRealizado = "1995" Or dtt.procRealizado = "1996" Or dtt.procRealizado = "1997" Or dtt.procRealizado = "1998" Or dtt.procRealizado = "1999" Or dtt.procRealizado = "9999" Then
                                            espec.obsProc = dtt.obsProc
                                        End If
                                        If dtt.procRealizado = "0281" Then
                                            espec.ordExame = dtt.ordExame
                                        End If
                                        espec.indResult = dtt.indResult
                                        lista.Add(espec)
                                    End If
                                Next
                                s2220.listaExame = lista
                                s2220.nmMed = dtRJ.nmMed
                                s2220.nrCRM_medico = dtRJ.nrCRM_medico
                                s2220.ufCRM_medico = dtRJ.ufCRM_medico
                                s2220.cpfResp = dtRJ.cpfResp
                                s2220.nmResp = dtRJ.nmResp
                                s2220.nrCRM_respMonit = dtRJ.nrCRM_respMonit
                                s2220.ufCRM_respMonit = dtRJ.ufCRM_respMonit

                                listAso.Add(s2220)

                            End If
                        End If

                    Next

                End If
            Else

                ' Each given event is reloaded by IdESocial. If GetIdesocial returns Nothing,
                ' reading dtf.IDTrabalhador throws, and the error passes to the caller.
                For Each dtt In listaNumeroRecibo

                    Dim dtf As S2220Mapping = New S2220Business().GetIdesocial(dtt.IdESocial)
                    'RECUPERANDO DADOS DA FOLHA DO TRABALHADOR ESPECIFICADO NO ESOCIAL
                    Dim dtRJ As S2220Mapping = (From x In listFolha Where x.IDTrabalhador = dtf.IDTrabalhador And x.IDExame = dtf.IDExame).SingleOrDefault


                    If IsNothing(dtRJ) = False Then


                        Dim s2220 As New S2220Mapping


                        s2220.IDTrabalhador = dtRJ.IDTrabalhador
                        s2220.IDExame = dtRJ.IDExame
                        s2220.nome = dtRJ.nome
                        'aba eventos
                        s2220.IDOperacao = OperacaoEvento.INCLUSAO 'incluir
                        'aba xml
                        s2220.versaoEsocial = VersaoEsocial
                        s2220.Usuario = UsuarioBanco
                        s2220.Maquina = System.Environment.MachineName
                        s2220.indRetif = 1
                        s2220.nrRecibo = Nothing
                        s2220.tpAmb = TipoAmbiente
                        s2220.procEmi = 1
                        s2220.verProc = VersaoAplicativoEsocial
                        s2220.tpInsc = 1
                        s2220.nrInsc = Mid(CNPJEmpregador, 1, 8)
                        s2220.Cpf = dtRJ.Cpf
                        s2220.matricula = dtRJ.matricula
                        s2220.codCateg = dtRJ.codCateg
                        s2220.tpExameOcup = dtRJ.tpExameOcup
                        s2220.dtAso = dtRJ.dtAso
                        s2220.resAso = dtRJ.resAso
                        Dim lista As New List(Of S2220Exame)
                        For Each dtex In dtRJ.listaExame
                            If dtRJ.IDTrabalhador = dtex.IDTrabalhador And dtRJ.IDExame = dtex.IDExame Then
                                Dim espec As New S2220Exame
                                espec.IDTrabalhador = dtex.IDTrabalhador
                                espec.IDExame = dtex.IDExame
                                espec.IDExameComplementar = dtex.IDExameComplementar
                                espec.dtExm = dtex.dtExm
                                espec.procRealizado = dtex.procRealizado
                                If dtex.procRealizado = "0583" Or dtex.procRealizado = "0998" Or dtex.procRealizado = "0999" Or dtex.procRealizado = "1128" Or dtex.procRealizado = "1230" Or dtex.procRealizado = "1992" Or dtex.procRealizado = "1993" Or dtex.procRealizado = "1994" Or dtex.procRealizado = "1995" Or dtex.procRealizado = "1996" Or dtex.procRealizado = "1997" Or dtex.procRealizado = "1998" Or dtex.procRealizado = "1999" Or dtex.procRealizado = "9999" Then
                                    espec.obsProc = dtex.obsProc
                                End If
                                If dtex.procRealizado = "0281" Then
                                    espec.ordExame = dtex.ordExame
                                End If

                                espec.indResult = dtex.indResult
                                lista.Add(espec)
                            End If
                        Next
                        s2220.listaExame = lista
                        s2220.nmMed = dtRJ.nmMed
                        s2220.nrCRM_medico = dtRJ.nrCRM_medico
                        s2220.ufCRM_medico = dtRJ.ufCRM_medico
                        s2220.cpfResp = dtRJ.cpfResp
                        s2220.nmResp = dtRJ.nmResp
                        s2220.nrCRM_respMonit = dtRJ.nrCRM_respMonit
                        s2220.ufCRM_respMonit = dtRJ.ufCRM_respMonit

                        listAso.Add(s2220)
                    Else
                        ' A listed event whose pair is missing only shows a message and is
                        ' skipped, so the result can hold fewer records than listaNumeroRecibo, or
                        ' none.
                        MsgBox("IDTrabalhador " & dtt.Descricao & " não encontrado para o Mês especificado verifique se categoria do esocial, atividade, não gera esocial e a natureza da adimissão são parametrizados corretamente com o evento a ser retificado")
                    End If
                Next

            End If
            ' Records follow the order of listFolha, or of listaNumeroRecibo when it is given.
            Return listAso
        Catch ex As Exception
            ' The caller, S2220.Gera, shows the error and returns Nothing.
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Updates logXML, not S2220. protocolo is set from s2220's Protocolo where id equals its
    ''' IdESocial, both bound by Dapper from the object's properties. True is returned for any row
    ''' count, including when no row matches.
    ''' </summary>
    Public Function UpdateEventoAceito(s2220 As S2220Mapping) As Boolean
        Try
            Using banco = New Connection().bancoESocial
                Dim ok = banco.Execute("UPDATE logXML SET protocolo = @protocolo WHERE  id = @idESocial", s2220)
                Return True
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Retorna dto de acordo com o idESocial passado
    ''' </summary>
    ''' <param name="idEsocial"></param>
    ''' <returns></returns>
    Public Function GetIdesocial(idEsocial As String) As S2220Mapping
        Try
            Using banco = New Connection().bancoESocial
                Dim sqlName = "select * from s2220 where idEsocial = @idEsocial;"
                ' SingleOrDefault gives Nothing when no row has this id and throws when more than
                ' one does. The error is then shown and Nothing returned, so a caller such as
                ' RETORNA_DADOS receives Nothing in both cases.
                Dim model = banco.Query(Of S2220Mapping)(sqlName, New With {.idEsocial = idEsocial}).SingleOrDefault
                Return model
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Works like ListESocial, but the derived table considers only rows with idTipoRetorno = 1 and
    ''' excluido &lt;&gt; 1, so each pair yields its newest such row. TipoAmbiente is written into
    ''' the SQL text, and results are ordered by dataHora, oldest first.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S2220Mapping)

        Try
            Using bancfirebird = New Connection().bancoESocial

                Dim lista As List(Of S2220Mapping) = bancfirebird.Query(Of S2220Mapping)("SELECT S2220.* FROM S2220 INNER JOIN( SELECT S2220.IDTrabalhador, S2220.IDExame, MAX ( datahora) AS datahora FROM S2220 WHERE tpAmb = " & TipoAmbiente & " AND idTipoRetorno = 1 AND excluido <> 1 GROUP BY IDTrabalhador, IDExame ) AS tb1 ON S2220.IDTrabalhador = tb1.IDTrabalhador AND tb1.IDExame = S2220.IDExame AND S2220.dataHora = tb1.datahora ORDER BY S2220.dataHora", buffered:=True).ToList

                Return lista

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
