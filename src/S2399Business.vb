' Reads payroll data for workers with a termination date and compares it with the S2399 rows
' stored in the eSocial database and with the S2300 records. The result becomes either grid rows
' (mostraGridS2399) or records to send (RETORNA_DADOS). ListFolha reads the payroll side through
' the banco connection, while ListESocial and ListESocialSucesso pick each worker's newest S2399
' row through bancoESocial. After a send, DeserializeXML parses the receipt and hands it to
' Insert, which writes the event and its child rows in one transaction; the Update methods change
' status columns later. Most methods catch errors, show a message box and return Nothing, False or
' a default value.
Imports BraleLio.Connection
Imports Dapper
Imports BraleLio.S2600Mapping
Imports System.Data.SqlClient
''' <summary>
''' Has no fields. Each method that needs a database opens its own connection in a Using block, so
''' calls share nothing beyond what the [Shared] settings hold.
''' </summary>
Public Class S2399Business

    ''' <summary>
    ''' Returns a fixed sample record without reading anything: the connection from the Using block
    ''' is never queried. Each nested loop runs twice (0 To 1), so the single S2399Mapping gets 2
    ''' DmDev entries, each with 2 establishment entries, each with 2 identical verbas, for 8 verba
    ''' rows in all. Any exception returns Nothing without a message box, unlike most methods here.
    ''' </summary>
    Public Function [Get]() As List(Of S2399Mapping)
        Try
            Using banco As SqlConnection = New Connection().banco
                Dim retorno As List(Of S2399Mapping) = New List(Of S2399Mapping)
                Dim s2399 As New S2399Mapping
                s2399.indRetif = 1
                ' Cabeçalho
                s2399.nrRecibo = ""
                ' tpAmb and the other header values are constants here, while RETORNA_DADOS takes
                ' tpAmb from [Shared].TipoAmbiente.
                s2399.tpAmb = 2
                s2399.procEmi = 1
                s2399.verProc = [Shared].VersaoAplicativoEsocial

                ' Identificação do Empregador
                s2399.tpInsc = 1
                s2399.nrInsc = "11222333"

                ' Identificação do Trabalhador
                s2399.Cpf = "12345678909"

                ' Informações Complementares
                s2399.codCateg = 101
                s2399.dtTerm = CDate("2018-01-01")

                Dim listaDmDev As New List(Of S2399DmDev)

                For i As Integer = 0 To 1
                    Dim vDmDev As New S2399DmDev
                    vDmDev.ideDmDev = "Teste nao sei"

                    Dim listaS2399IdeEstab As New List(Of S2399IdeEsatbLot)

                    For j As Integer = 0 To 1
                        Dim vIdeEstab As New S2399IdeEsatbLot
                        vIdeEstab.tpInsc = 1
                        vIdeEstab.nrInsc = "12345678944111"
                        vIdeEstab.codLotacao = "45678dfdfd"

                        Dim listaS2399DetVerbas As New List(Of S2399DetVerbas)

                        For z As Integer = 0 To 1
                            Dim vDetVerbas As New S2399DetVerbas
                            vDetVerbas.codRubr = "1"
                            vDetVerbas.ideTabRubr = "3520"
                            vDetVerbas.vrRubr = 150.12D
                            listaS2399DetVerbas.Add(vDetVerbas)
                        Next

                        vIdeEstab.listaDetVerbas = listaS2399DetVerbas
                        listaS2399IdeEstab.Add(vIdeEstab)
                    Next

                    vDmDev.listaIdeEstabLot = listaS2399IdeEstab
                    listaDmDev.Add(vDmDev)
                Next


                s2399.listaDmDev = listaDmDev

                retorno.Add(s2399)

                Return retorno
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function UpdateEventoAceito(s2399 As S2399Mapping) As Boolean
        Try
            Using banco As SqlConnection = New Connection().bancoESocial
                Dim consultaUpdate As String = "UPDATE logXml SET protocolo = @protocolo WHERE  id = @idESocial"
                Dim retorno As Integer = banco.Execute(consultaUpdate, s2399)
                Return True
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString(), MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the event header, then its DmDev and verba rows, in one transaction: if a child
    ''' insert fails, the header and earlier children are rolled back and False is returned. A True
    ''' result reflects only the header insert.
    ''' </summary>
    Public Function Insert(s2399 As S2399Mapping, idTipoRetorno As Integer) As Boolean
        Try
            Using banco As SqlConnection = New Connection().bancoESocial
                ' BeginTransaction needs an open connection, so the connection is opened here when
                ' the Using block hands over a closed one.
                If banco.State = ConnectionState.Closed Then banco.Open()
                ' Every Execute below passes tran. SqlClient refuses a command on a connection
                ' with a pending local transaction unless that command is enlisted in it, so any
                ' statement added here must pass tran too.
                Using tran = banco.BeginTransaction()
                ' idTipoRetorno is concatenated into the SQL as a number rather than bound, and
                ' excluido is always written as 0. Every other @name is bound from the property of
                ' s2399 with the same name, so renaming a property makes SQL Server reject the
                ' undeclared variable and the whole insert fails.
                Dim consultaInsert As String = "INSERT INTO S2399( idESocial, protocolo, retornoProcessamento, mensagemProcessamento, dataHora, usuario, maquina, IDTipoRetorno, IDOperacao, numeroRecibo, Cpf, matricula, codCateg, dtTerm, mtvDesligTSV, pensAlim, percAliment, vrAlim, nrProcTrab, novoCPF, indMV, dtFimQuar, tpAmb, verProc, versaoEsocial, excluido, IDTrabalhador, nmTrab, nrRecibo, tpInsc, nrInsc, indRetif, procEmi) " & _
                    "VALUES ( @idESocial, @protocolo, @retornoProcessamento, @mensagemProcessamento, @dataHora, @usuario, @maquina, " & idTipoRetorno & ", @IDOperacao, @numeroRecibo, @Cpf, @matricula, @codCateg, @dtTerm, @mtvDesligTSV, @pensAlim, @percAliment, @vrAlim, @nrProcTrab, @novoCPF, @indMV, @dtFimQuar, @tpAmb, @verProc, @versaoEsocial, 0, @IDTrabalhador, @nmTrab, @nrRecibo, @tpInsc, @nrInsc, @indRetif, @procEmi)"

                Dim x As Boolean = banco.Execute(consultaInsert, s2399, tran) <> 0

                ' A null or empty listaDmDev skips every child insert, and the header is then
                ' committed on its own.
                If Not IsNothing(s2399.listaDmDev) Then
                    If s2399.listaDmDev.Count > 0 Then
                        For Each item In s2399.listaDmDev
                            Dim consultaInsert2 As String = " INSERT INTO S2399DmDev( idESocial, ideDmDev, IDTrabalhador, dtPgto) " & _
                                                            "VALUES ( @idESocialEvento, @ideDmDev, @IDTrabalhador, @dtPgto )"
                            ' DynamicParameters(item) exposes the DmDev's own properties for
                            ' @ideDmDev, @IDTrabalhador and @dtPgto. idESocialEvento is added by
                            ' hand so that each child row carries the parent's IdESocial: for a
                            ' parent with IdESocial 'ID1', every DmDev and verba row written by
                            ' this call gets 'ID1'.
                            Dim parametrosDmDev As New DynamicParameters(item)
                            parametrosDmDev.Add("idESocialEvento", s2399.IdESocial)

                            banco.Execute(consultaInsert2, parametrosDmDev, tran)

                            ' The establishment entries are never inserted themselves. They are
                            ' only walked to reach their verbas, and a null or empty list at
                            ' either level just skips that branch.
                            If Not IsNothing(item.listaIdeEstabLot) Then
                                If item.listaIdeEstabLot.Count > 0 Then
                                    For Each item2 In item.listaIdeEstabLot

                                        If Not IsNothing(item2.listaDetVerbas) Then
                                            If item2.listaDetVerbas.Count > 0 Then

                                                For Each item3 In item2.listaDetVerbas
                                                    ' Verba rows are keyed only by idesocial. Nothing
                                                    ' written here records which DmDev or establishment
                                                    ' a verba came from, so that grouping is not kept in
                                                    ' the stored rows.
                                                    Dim consultaInsert3 As String = " INSERT INTO S2399DetVerbas( idesocial, codRubr, ideTabRubr, qtdRubr, fatorRubr, vrRubr, indApurIR) " & _
                                                                                    "VALUES ( @idESocialEvento, @codRubr, @ideTabRubr, @qtdRubr, @fatorRubr, @vrRubr, @indApurIR )"
                                                    Dim parametrosDetVerbas As New DynamicParameters(item3)
                                                    parametrosDetVerbas.Add("idESocialEvento", s2399.IdESocial)
                                                    Dim z As Integer = banco.Execute(consultaInsert3, parametrosDetVerbas, tran)
                                                Next

                                            End If
                                        End If
                                    Next

                                End If
                            End If
                        Next

                    End If
                End If
                ' Commit is reached only when no Execute threw. Otherwise the Using block disposes
                ' tran uncommitted on the way to the Catch, and that disposal is what undoes the
                ' earlier inserts.
                tran.Commit()
                Return x
                End Using
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Matches on IdESocial, so every S2399 row with that id is updated. When retornoProcessamento
    ''' is True the receipt number is written as well; when it is False, numeroRecibo keeps its
    ''' stored value. The affected-row count is ignored in both branches, so True also comes back
    ''' when no row matched.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using banco As SqlConnection = New Connection().bancoESocial
                If retornoProcessamento = True Then
                    banco.Execute("UPDATE S2399 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial", New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .numeroRecibo = numeroRecibo, .IdESocial = IdESocial})
                    Return True
                Else
                    banco.Execute("UPDATE S2399 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial", New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .IdESocial = IdESocial})
                    Return True

                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString(), MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the newest S2399 row per worker. The inner query finds each IDTrabalhador's latest
    ''' datahora among rows with tpAmb equal to TipoAmbiente, and the join brings back the full rows
    ''' at that time. For rows stamped 10:00 and 11:00 on the same day, only the 11:00 row comes
    ''' back. Two rows sharing the latest time both come back, and the outer query does not filter
    ''' tpAmb, so a row from another environment with that exact time is joined too; callers using
    ''' SingleOrDefault then throw.
    ''' </summary>
    Public Function ListESocial() As List(Of S2399Mapping)
        Try
            Using banco As SqlConnection = New Connection().bancoESocial
                ' TipoAmbiente is concatenated into the SQL text rather than bound as a parameter,
                ' so its text lands unquoted after tpAmb =.
                Dim consultaSelect As String = "SELECT S2399.* " & _
                                               "FROM S2399 " & _
                                                "INNER " & _
                                                "JOIN( " & _
                                                    "SELECT S2399.IDTrabalhador, " & _
                                                     "MAX (datahora) AS datahora " & _
                                                     "FROM S2399 " & _
                                                     "WHERE tpAmb = " & [Shared].TipoAmbiente & " " & _
                                                     "GROUP BY IDTrabalhador) AS tb1 ON S2399.IDTrabalhador = tb1.IDTrabalhador AND S2399.dataHora = tb1.datahora"
                ' Passing Nothing as the parameter object works because this query has no @
                ' parameters.
                Dim retorno As IEnumerable(Of S2399Mapping) = banco.Query(Of S2399Mapping)(consultaSelect, Nothing)
                Return retorno.ToList()
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one S2399Mapping per row of the first payroll query. Identity fields come from that
    ''' query and the termination date from a second query with the same filters, and every query is
    ''' bound to the competence in [Shared].Ano and [Shared].Mes. On any error a message box is
    ''' shown and Nothing is returned, which makes RETORNA_DADOS throw when it iterates or searches
    ''' the list.
    ''' </summary>
    Public Function ListFolha() As List(Of S2399Mapping)
        Try
            Dim retorno As New List(Of S2399Mapping)
            Using banco As SqlConnection = New Connection().banco
                ' The anonymous object supplies @Ano and @Mes to every query below, from the one
                ' selected competence.
                Dim parametrosCompetencia = New With {.Ano = [Shared].Ano, .Mes = [Shared].Mes}

                ' matricula is CHAPA followed by '-' and [Shared].CodigoEstabelecimento, so CHAPA
                ' 123 with code 5 gives '123-5'; DeserializeXML later splits on '-' and takes
                ' part(0) to look the worker up again. Only workers with a DTDEMISSAO, ATIVID = 1,
                ' a listed CategoriaEsocial, NaoGerarEsocial = 0 and a listed TIPMOVTO are
                ' returned.
                Dim SqlLista As String = "SELECT AFPAI09.ID AS IDTrabalhador, cast(afpai09.CHAPA as nvarchar(255)) + '-" & [Shared].CodigoEstabelecimento & "' as matricula," & vbTab & "afpai09.nome as nmTrab, afpai09.CPF AS cpf, AFPAI07.CategoriaEsocial AS codCateg " & _
                                         "FROM AFPAI07 " & _
                                           "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " & _
                                         "WHERE( AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND ( AFPAI07.DTDEMISSAO IS not NULL) AND afpai07.ATIVID = 1 ) " & _
                                       "AND ( afpai07.CategoriaEsocial IN ( 201, 202, 304, 305, 308, 401, 410, 701, 721, 722, 723, 731, 734, 738, 761, 771, 901, 902 ) )  and AFPAI07.NaoGerarEsocial = 0 and AFPAI07.TIPMOVTO in (1,2,8,13,20,22) " & _
                                       "ORDER BY AFPAI09.ID"

                ' Dapper fills S2399Mapping by matching the column aliases (IDTrabalhador,
                ' matricula, nmTrab, cpf, codCateg) to property names; a column with no matching
                ' property is ignored.
                Dim result As List(Of S2399Mapping) = banco.Query(Of S2399Mapping)(SqlLista, parametrosCompetencia).ToList

                ' Uses the same filters as the first query, but matricula here is the bare CHAPA
                ' without the suffix. The loop below takes only dtTerm from these rows, matched by
                ' IDTrabalhador.
                Dim consulta2 As String = "SELECT AFPAI09.ID AS IDTrabalhador, afpai09.CHAPA AS matricula, AFPAI07.DTDEMISSAO as dtTerm " & _
                                             "FROM AFPAI07 " & _
                                               "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " & _
                                             "WHERE( AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND ( AFPAI07.DTDEMISSAO IS NOT NULL) AND afpai07.ATIVID = 1 ) " & _
                                           "AND ( afpai07.CategoriaEsocial IN ( 201, 202, 304, 305, 308, 401, 410, 701, 721, 722, 723, 731, 734, 738, 761, 771, 901, 902 ) )  and AFPAI07.NaoGerarEsocial = 0 and AFPAI07.TIPMOVTO in (1,2,8,13,20,22) " & _
                                           "ORDER BY AFPAI09.ID"

                Dim result3 As List(Of S2399Mapping) = banco.Query(Of S2399Mapping)(consulta2, parametrosCompetencia).ToList

                Dim consultaSelectS2399DmDev As String = "SELECT DISTINCT AFPAI09.CPF AS CPF, AFPAI09.ID as IDTrabalhador, Movimento.ID AS ideDmDev, AFPAI07.CategoriaEsocial AS codCateg FROM AFPAI09 LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.CHAPA LEFT JOIN AFPAI06 ON AFPAI07.CODEMP = AFPAI06.CODEMP AND AFPAI07.CODFIRMA = AFPAI06.CODFIRMA AND AFPAI07.ANO = AFPAI06.ANO AND AFPAI07.MES = AFPAI06.MES AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CodFirma AND AFPAI20.ANO = ItemESocial.Ano AND AFPAI20.MES = ItemESocial.Mes AND AFPAI20.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI20.CODEMP AND Movimento.CodFirma = AFPAI20.CODFIRMA AND Movimento.ANO = AFPAI20.ANO AND Movimento.Mes = AFPAI20.MES AND Movimento.MOVTO = AFPAI20.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ano = @Ano AND AFPAI07.mes = @Mes AND AFPAI07.NaoGerarEsocial = 0 AND Movimento.IDTipoCalculo IN (30, 31) AND AFPAI07.CategoriaEsocial IN (201, 202, 304, 305, 308, 401, 410, 721, 722, 723, 731, 734, 738, 761, 771, 901, 902) AND AFPAI07.CategoriaEsocial IS NOT NULL"

                Dim resultS2399DmDev As List(Of S2399DmDev) = banco.Query(Of S2399DmDev)(consultaSelectS2399DmDev, parametrosCompetencia).ToList

                Dim consultaSelectS2399IdeEstablot As String = "SELECT DISTINCT AFPAI09.cpf AS cpf, Movimento.id AS ideDmDev, AFPAI07.CategoriaEsocial, CASE WHEN LEN(AFPAI02.CGC) = 14 THEN 1 ELSE NULL END AS tpInsc, AFPAI02.CGC AS nrInsc, afpai02.codfirma AS codLotacao FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI02 ON AFPAI07.CODEMP = AFPAI02.CODEMP AND AFPAI07.CodFirma = AFPAI02.CodFirma AND AFPAI07.ANO = AFPAI02.ANO AND AFPAI07.MES = AFPAI02.MES LEFT JOIN AFPAI06 ON AFPAI07.CODEMP = AFPAI06.CODEMP AND AFPAI07.codfirma = AFPAI06.codfirma AND AFPAI07.ANO = AFPAI06.ano AND AFPAI07.MES = AFPAI06.mes AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN LEFT JOIN Movimento ON Movimento.CODEMP = AFPAI07.CODEMP AND Movimento.CodFirma = AFPAI07.CODFIRMA AND Movimento.ANO = AFPAI07.ANO AND Movimento.MES = AFPAI07.MES INNER JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA AND Movimento.Movto = AFPAI20.MOVTO INNER JOIN ItemESocial ON Movimento.CodEmp = ItemESocial.CodEmp AND Movimento.CodFirma = ItemESocial.CodFirma AND Movimento.ANO = ItemESocial.ANO AND Movimento.MES = ItemESocial.MES AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.NaoGerarEsocial = 0 AND Movimento.IDTipoCalculo IN(30, 31) AND AFPAI07.TIPOPREV = 1 AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) AND AFPAI07.CategoriaEsocial IN (201, 202, 304, 305, 308, 401, 410, 721, 722, 723, 731, 734, 738, 761, 771, 901, 902)"

                Dim resultS2399IdeEstablot As List(Of S2399IdeEsatbLot) = banco.Query(Of S2399IdeEsatbLot)(consultaSelectS2399IdeEstablot, parametrosCompetencia).ToList

                Dim consultaSelectS2399DetVerbas As String = "SELECT AFPAI09.CPF, AFPAI09.ID AS IDTrabalhador, afpai07.categoriaEsocial, AFPAI20.CHAPA, Movimento.ID AS ideDmDev, Movimento.IDTipoCalculo, ItemESocial.CodRubr, ItemESocial.CodVendes AS ideTabRubr, AFPAI20.HVENDES AS qtdRubr, AFPAI20.HVENDES AS fatorRubr, AFPAI20.VALVENDES AS vrRubr, 0 AS indApurIR, afpai07.CATEGORIA AS categoria, ItemESocial.CodIncFGTS, ItemESocial.NatRubr FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI06 ON AFPAI07.CODEMP = AFPAI06.CODEMP AND AFPAI07.CodFirma = AFPAI06.CodFirma AND AFPAI07.Ano = AFPAI06.ANO AND AFPAI07.MES = AFPAI06.MES AND AFPAI07.CGFUNCAO = AFPAI06.CODFUN LEFT JOIN AFPAI20 ON AFPAI07.CODEMP = AFPAI20.CODEMP AND AFPAI07.CODFIRMA = AFPAI20.CODFIRMA AND AFPAI07.ANO = AFPAI20.ANO AND AFPAI07.MES = AFPAI20.MES AND AFPAI07.CHAPA = AFPAI20.CHAPA LEFT JOIN ItemESocial ON AFPAI20.CODEMP = ItemESocial.CodEmp AND AFPAI20.CODFIRMA = ItemESocial.CodFirma AND AFPAI20.ANO = ItemESocial.Ano AND AFPAI20.MES = ItemESocial.Mes AND AFPAI20.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI20.CODEMP AND Movimento.CodFirma = AFPAI20.CODFIRMA AND Movimento.ANO = AFPAI20.ANO AND Movimento.Mes = AFPAI20.MES AND Movimento.MOVTO = AFPAI20.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND Movimento.IDTipoCalculo IN(30, 31) AND AFPAI07.TIPMOVTO IN (1, 2, 8, 13, 20, 22) AND AFPAI20.VALVENDES > 0 AND AFPAI07.NaoGerarEsocial = 0 AND AFPAI07.CategoriaEsocial IN (201, 202, 304, 305, 308, 401, 410, 721, 722, 723, 731, 734, 738, 761, 771, 901, 902) AND ItemESocial.Deletado IS NULL ORDER BY AFPAI09.ID, movimento.id, ItemESocial.CodRubr"

                Dim resultS2399DetVerbas As List(Of S2399DetVerbas) = banco.Query(Of S2399DetVerbas)(consultaSelectS2399DetVerbas, parametrosCompetencia).ToList

                Dim sqlDetVerbasDescFolha As String = "SELECT DISTINCT AFPAI09.ID as IDTrabalhador, AFPAI03.CODVENDES as ideTabRubr, AFPAI03.natRubr, AFPAI03.eConsignadoBanco as instFinanc, AFWAI07.ContratoConsignado as nrDoc FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.CHAPA LEFT JOIN AFPAI03 ON AFPAI07.CODEMP = AFPAI03.CODEMP AND AFPAI07.CODFIRMA = AFPAI03.CODFIRMA AND AFPAI07.ANO = AFPAI03.ANO AND AFPAI07.MES = AFPAI03.MES LEFT JOIN AFWAI07 ON AFWAI07.CODEMP = AFPAI07.CODEMP AND AFWAI07.CODFIRMA = AFPAI07.CODFIRMA AND AFWAI07.ANO = AFPAI07.ANO AND AFWAI07.MES = AFPAI07.MES AND AFWAI07.CHAPA = AFPAI07.CHAPA AND AFWAI07.CODVENDES = AFPAI03.CODVENDES WHERE AFPAI07.ANO = @Ano and AFPAI07.MES = @Mes and AFPAI03.natRubr = 9253 AND ISNULL(AFWAI07.ContratoConsignado,'') <> ''"

                Dim resultDetVerbasDescFolha As List(Of S2399DetVerbasDescFolha) = banco.Query(Of S2399DetVerbasDescFolha)(sqlDetVerbasDescFolha, parametrosCompetencia).ToList

                ' Each row of result becomes a new record, kept in IDTrabalhador order from the
                ' ORDER BY.
                For Each item In result
                    Dim trabalhador As New S2399Mapping
                    trabalhador.IDTrabalhador = item.IDTrabalhador
                    trabalhador.Cpf = item.Cpf
                    trabalhador.matricula = item.matricula
                    trabalhador.nmTrab = item.nmTrab
                    trabalhador.codCateg = item.codCateg
                    ' result3 uses the same NaoGerarEsocial and TIPMOVTO filters as result. A
                    ' worker with two rows there makes SingleOrDefault throw, and
                    ' the whole call returns Nothing. A worker with no row gets the dtTerm of a
                    ' new S2399Mapping.
                    trabalhador.dtTerm = result3.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).DefaultIfEmpty(New S2399Mapping).SingleOrDefault.dtTerm

                    retorno.Add(trabalhador)
                Next

            End Using
            ' Returned after the Using block has closed the connection. The list is complete here
            ' because every query result was materialised with ToList.
            Return retorno
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up Movimento.Pagamento for the text before the first '|'. For '57|3' and for '57'
    ''' alike the query uses '57', and both branches run the same statement. No matching row gives
    ''' the default Date from SingleOrDefault. Two rows throw, and the Catch shows the error and
    ''' returns Nothing, which for a Date is that same default value.
    ''' </summary>
    Public Function BuscaMovimento(IDMovimento As String) As Date
        Try
            Using banco As SqlConnection = New Connection().banco
                Dim listaDatas As New List(Of String)
                listaDatas = IDMovimento.Split("|"c).ToList
                Dim select_statement As String
                If listaDatas.Count > 1 Then
                    select_statement = "SELECT Pagamento FROM Movimento where id = @id"
                    Return banco.Query(Of Date)(select_statement, New With {.id = listaDatas(0).ToString}).SingleOrDefault
                End If
                select_statement = "SELECT Pagamento FROM Movimento where id = @id"
                Return banco.Query(Of Date)(select_statement, New With {.id = listaDatas(0).ToString}).SingleOrDefault
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Produces the grid rows for S2399 in two passes over listFolha. The first pass offers new
    ''' sends. It offers an inclusion for a worker with no stored S2399 row whose S2300 record is
    ''' accepted, not excluded, matches on Cpf and matricula, and whose payroll dtTerm is set. It
    ''' offers an alteration when the newest stored row is accepted and its dtTerm differs, or is
    ''' accepted but excluded with an accepted S2300 record. The second pass adds the newest stored
    ''' row as it stands when it is rejected or awaiting processing.
    ''' </summary>
    Public Function mostraGridS2399(listESocial As List(Of S2399Mapping), listFolha As List(Of S2399Mapping), listEsocialPrimario As List(Of S2300Mapping)) As List(Of Evento)
        Try
            Dim listaRetorno As New List(Of Evento)

            If (listEsocialPrimario.Count = 0) And (listEsocialPrimario.Where(Function(x) x.IDTipoRetorno = TipoRetorno.SUCESSO).Count >= 1) Then Return listaRetorno

            'Verifica Inclusão
            For Each item As S2399Mapping In listFolha
                ' This branch and the itemRetornou = 0 branch below apply the same inclusion test.
                ' This one covers the case where no worker has any S2399 row; the other covers a
                ' worker missing from a non-empty listESocial.
                If listESocial.Count = 0 Then
                    'item Inclusão
                    Dim registro As S2300Mapping = listEsocialPrimario.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).SingleOrDefault
                    If Not IsNothing(registro) Then
                        If (registro.IDTipoRetorno = TipoRetorno.SUCESSO And registro.excluido <> True) Then
                            Dim temDesligamento As Integer = 0

                            ' Cpf and matricula are compared with =, so the S2300 matricula must
                            ' be stored in the same 'CHAPA-code' form that ListFolha builds;
                            ' otherwise no event is offered for the worker.
                            If (registro.Cpf = item.Cpf And registro.matricula = item.matricula) Then
                                If Not IsNothing(item.dtTerm) Then
                                    temDesligamento = 1
                                End If
                            End If

                            If temDesligamento = 1 Then
                                Dim evento As New Evento()
                                evento.Nome = "S2399"
                                evento.Descricao = "Desligamento"
                                evento.IniValid = String.Empty
                                ' Grupo comes from Utils.GetGrupo by event name. Schema joins the
                                ' fixed namespace with the version that Utils.RetornaVersaoXSD
                                ' picks for this XSD and [Shared].VersaoEsocial. Every event built
                                ' in this method fills these two fields the same way.
                                evento.Grupo = CInt(New Utils().GetGrupo(evento.Nome))
                                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTSVTermino/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                                evento.XSD = Utils.eventoXml(evento.Nome)
                                evento.Protocolo = String.Empty
                                evento.XmlRetorno = String.Empty
                                ' INCLUSAO together with NAO_GERADO, an empty NumeroRecibo and an
                                ' empty Id marks a row that has never been stored.
                                evento.IDOperacao = OperacaoEvento.INCLUSAO
                                evento.SituacaoEnvio = "Aguardando Envio"
                                evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                                evento.NumeroRecibo = String.Empty
                                ' Observacao joins the four values with ' - '. For example, worker
                                ' 42 with matricula '123-5' gives '42 - <cpf> - 123-5 - <name>',
                                ' where the matricula's own '-' sits next to the separators.
                                evento.Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.matricula & " - " & item.nmTrab
                                evento.Id = String.Empty
                                listaRetorno.Add(evento)
                            End If
                        End If
                    End If
                Else
                    ' Counts the worker's newest stored rows. ListESocial can return more than one
                    ' when two rows share the latest dataHora.
                    Dim itemRetornou = listESocial.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count
                    If itemRetornou = 0 Then
                        'item Inclusão
                        Dim registro As S2300Mapping = listEsocialPrimario.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).SingleOrDefault
                        If Not IsNothing(registro) Then

                            If (registro.IDTipoRetorno = TipoRetorno.SUCESSO And registro.excluido <> True) Then
                                Dim temDesligamento As Integer = 0

                                If (registro.Cpf = item.Cpf And registro.matricula = item.matricula) Then
                                    If Not IsNothing(item.dtTerm) Then
                                        temDesligamento = 1
                                    End If
                                End If

                                If temDesligamento = 1 Then
                                    Dim evento As New Evento()
                                    evento.Nome = "S2399"
                                    evento.Descricao = "Desligamento"
                                    evento.IniValid = String.Empty
                                    evento.Grupo = CInt(New Utils().GetGrupo(evento.Nome))
                                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTSVTermino/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                                    evento.XSD = Utils.eventoXml(evento.Nome)
                                    evento.Protocolo = String.Empty
                                    evento.XmlRetorno = String.Empty
                                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                                    evento.SituacaoEnvio = "Aguardando Envio"
                                    evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                                    evento.NumeroRecibo = String.Empty
                                    evento.Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.matricula & " - " & item.nmTrab
                                    evento.Id = String.Empty
                                    listaRetorno.Add(evento)
                                End If
                            End If
                        End If
                    Else
                        ' Reached only when itemRetornou is at least 1. With two newest rows
                        ' SingleOrDefault throws, and the whole grid comes back empty.
                        Dim item2 = listESocial.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).SingleOrDefault
                        If Not IsNothing(item2) Then

                            ' An accepted, not excluded row becomes an alteration only when Cpf
                            ' and matricula still match and dtTerm changed. A stored dtTerm one
                            ' day earlier than the payroll one gives one row; equal dates give
                            ' none.
                            If (item2.IDTipoRetorno = TipoRetorno.SUCESSO And item2.excluido <> True) Then

                                Dim seraAlterado As Integer = 0

                                If (item2.Cpf = item.Cpf And item2.matricula = item.matricula) Then
                                    If (item2.dtTerm <> item.dtTerm) Then
                                        seraAlterado = 1
                                    End If
                                End If


                                If seraAlterado = 1 Then
                                    Dim evento As New Evento()
                                    evento.Nome = "S2399"
                                    evento.Descricao = "Desligamento"
                                    evento.IniValid = String.Empty
                                    evento.Grupo = CInt(New Utils().GetGrupo(evento.Nome))
                                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTSVTermino/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                                    evento.XSD = Utils.eventoXml(evento.Nome)
                                    evento.Protocolo = String.Empty
                                    evento.XmlRetorno = String.Empty
                                    evento.IDOperacao = OperacaoEvento.ALTERACAO
                                    evento.SituacaoEnvio = "Alterarção"
                                    evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                                    evento.NumeroRecibo = String.Empty
                                    evento.Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.matricula & " - " & item.nmTrab
                                    evento.Id = String.Empty
                                    listaRetorno.Add(evento)
                                End If
                            Else
                                ' An accepted row that was excluded is offered again only when the
                                ' worker's S2300 record is itself accepted and not excluded.
                                If (item2.IDTipoRetorno = TipoRetorno.SUCESSO And item2.excluido = True) Then
                                    Dim registro As S2300Mapping = listEsocialPrimario.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).SingleOrDefault
                                    If Not IsNothing(registro) Then

                                        If (registro.IDTipoRetorno = TipoRetorno.SUCESSO And registro.excluido <> True) Then
                                            Dim seraAlterado As Integer = 0

                                            If (item2.Cpf = item.Cpf And item2.matricula = item.matricula) Then
                                                ' item2.excluido is already True in this branch, so
                                                ' seraAlterado becomes 1 whenever Cpf and matricula
                                                ' match, whatever dtTerm holds.
                                                If (item2.dtTerm <> item.dtTerm Or item2.excluido = True) Then
                                                    seraAlterado = 1
                                                End If
                                            End If

                                            If seraAlterado = 1 Then
                                                Dim evento As New Evento()
                                                evento.Nome = "S2399"
                                                evento.Descricao = "Desligamento"
                                                evento.IniValid = String.Empty
                                                evento.Grupo = CInt(New Utils().GetGrupo(evento.Nome))
                                                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTSVTermino/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                                                evento.XSD = Utils.eventoXml(evento.Nome)
                                                evento.Protocolo = String.Empty
                                                evento.XmlRetorno = String.Empty
                                                evento.IDOperacao = OperacaoEvento.ALTERACAO
                                                evento.SituacaoEnvio = "Alterarção"
                                                evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                                                evento.NumeroRecibo = String.Empty
                                                evento.Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.matricula & " - " & item.nmTrab
                                                evento.Id = String.Empty
                                                listaRetorno.Add(evento)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            'Verifica Rejeitado, Enviado e aguardando processamento
            For Each item As S2399Mapping In listFolha
                ' The second pass looks up the same newest row again. A worker with no row, or
                ' whose row is in any state other than the two below, adds nothing here.
                Dim item2 = listESocial.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).SingleOrDefault
                If Not IsNothing(item2) Then
                    If item2.IDTipoRetorno = TipoRetorno.REJEITADOS Then
                        'Rejeitado
                        Dim evento As New Evento()
                        evento.Nome = "S2399"
                        evento.Descricao = "Desligamento"
                        evento.Grupo = CInt(New Utils().GetGrupo(evento.Nome))
                        evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTSVTermino/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                        evento.XSD = Utils.eventoXml(evento.Nome)
                        ' Unlike the first pass, these rows carry the stored Protocolo, reply
                        ' text, IDOperacao, receipt number and IdESocial, so Id is non-empty only
                        ' for rows that already exist in S2399.
                        evento.Protocolo = item2.Protocolo
                        evento.XmlRetorno = item2.mensagemProcessamento
                        evento.IDOperacao = item2.IDOperacao
                        evento.SituacaoEnvio = "Rejeitado"
                        evento.idTipoRetorno = TipoRetorno.REJEITADOS
                        evento.NumeroRecibo = item2.numeroRecibo
                        evento.Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.matricula & " - " & item.nmTrab
                        evento.Id = item2.IdESocial
                        listaRetorno.Add(evento)
                    ElseIf item2.IDTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                        'Enviado aguardando Processamento
                        Dim evento As New Evento()
                        evento.Nome = "S2399"
                        evento.Descricao = "Desligamento"
                        evento.Grupo = CInt(New Utils().GetGrupo(evento.Nome))
                        evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTSVTermino/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                        evento.XSD = Utils.eventoXml(evento.Nome)
                        evento.Protocolo = item2.Protocolo
                        evento.XmlRetorno = item2.mensagemProcessamento
                        evento.IDOperacao = item2.IDOperacao
                        evento.SituacaoEnvio = "Aguardando Processamento"
                        evento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                        evento.NumeroRecibo = item2.numeroRecibo
                        evento.Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.matricula & " - " & item.nmTrab
                        evento.Id = item2.IdESocial
                        listaRetorno.Add(evento)
                    End If
                End If
            Next

            Return listaRetorno
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' After the message box, errors give an empty list rather than Nothing.
            Return New List(Of Evento)
        End Try
    End Function

    ''' <summary>
    ''' Builds the S2399 records to send. Without listaNumeroRecibo it creates first sends (indRetif
    ''' 1, IDOperacao 1) for three cases: workers with no S2399 row, workers whose newest row is
    ''' rejected, and workers whose newest row is accepted but excluded. Newest rows that are
    ''' accepted and not excluded get nothing here, even when the grid lists them as an alteration.
    ''' Only the listaNumeroRecibo branch builds rectifications (indRetif 2). Any error is passed
    ''' on to the caller.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2399Mapping)
        Try
            Dim listaRetorno As New List(Of S2399Mapping)
            Dim listaESocial As List(Of S2399Mapping) = New S2399Business().ListESocial
            Dim listEsocialPrimario As List(Of S2300Mapping) = New S2300Business().ListESocial
            ' This class's ListESocial and ListFolha return Nothing after a message box on error.
            ' A Nothing listaFolha then throws at its first use below, and the Catch passes that
            ' on to the caller.
            Dim listaFolha As List(Of S2399Mapping) = New S2399Business().ListFolha

            If IsNothing(listaNumeroRecibo) Then
                If (listEsocialPrimario.Count = 0) And (listEsocialPrimario.Where(Function(x) x.IDTipoRetorno = TipoRetorno.SUCESSO).Count >= 1) Then Return listaRetorno

                'Verifica Inclusão

                For Each item In listaFolha
                    Dim bl As S2300Mapping
                    ' ListESocial() is this instance's method, so the newest-row query runs
                    ' against the database again at every such check in this loop, not once per
                    ' call.
                    If ListESocial().Count = 0 Then
                        'item Inclusão

                        bl = listEsocialPrimario.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).SingleOrDefault
                        If Not IsNothing(bl) Then
                            ' The inclusion test matches the first pass of mostraGridS2399: the
                            ' S2300 record is accepted and not excluded, Cpf and matricula are the
                            ' same, and a dtTerm is present.
                            If (bl.IDTipoRetorno = TipoRetorno.SUCESSO) And (bl.excluido <> True) Then


                                Dim temDesligamento As Integer = 0

                                If (bl.Cpf = item.Cpf And bl.matricula = item.matricula) Then
                                    If Not IsNothing(item.dtTerm) Then
                                        temDesligamento = 1
                                    End If
                                End If

                                If temDesligamento = 1 Then
                                    ' Each record is built from scratch. Only identity fields,
                                    ' dtTerm and listaDmDev come from the payroll record; versions
                                    ' and user come from [Shared], and the machine name comes from
                                    ' Environment.
                                    Dim S2399 As New S2399Mapping()
                                    S2399.IDTrabalhador = item.IDTrabalhador
                                    S2399.IDOperacao = OperacaoEvento.INCLUSAO
                                    S2399.versaoEsocial = [Shared].VersaoEsocial
                                    S2399.usuario = [Shared].UsuarioBanco
                                    S2399.maquina = Environment.MachineName

                                    ' S2399 - Desligamento
                                    ' Cabeçalho
                                    S2399.indRetif = 1
                                    ' nrRecibo stays Nothing on a first send; only the
                                    ' listaNumeroRecibo branch below sets it.
                                    S2399.nrRecibo = Nothing
                                    S2399.tpAmb = [Shared].TipoAmbiente
                                    S2399.procEmi = 1
                                    S2399.verProc = [Shared].VersaoAplicativoEsocial

                                    ' Identificação do Empregador
                                    S2399.tpInsc = 1
                                    ' Mid(..., 1, 8) keeps the first 8 characters, so a 14-digit
                                    ' CNPJEmpregador is sent as its first 8 digits, and a shorter
                                    ' value is kept whole.
                                    S2399.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                                    ' Identificação do Trabalhador
                                    S2399.IDTrabalhador = item.IDTrabalhador
                                    S2399.matricula = item.matricula
                                    S2399.Cpf = item.Cpf
                                    S2399.nmTrab = item.nmTrab

                                    ' Informações Complementares
                                    S2399.dtTerm = item.dtTerm

                                    ' The payroll record's list object is assigned rather than
                                    ' rebuilt, so both records share the same list.
                                    S2399.listaDmDev = item.listaDmDev

                                    listaRetorno.Add(S2399)
                                End If
                            End If

                        End If

                    ElseIf ListESocial().Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count = 0 Then

                        ' Here S2399 has rows, but none for this worker. The test and the record
                        ' built are the same as in the branch above.
                        bl = listEsocialPrimario.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).SingleOrDefault
                        If Not IsNothing(bl) Then

                            If (bl.IDTipoRetorno = TipoRetorno.SUCESSO) And bl.excluido <> True Then


                                Dim temDesligamento As Integer = 0

                                If (bl.Cpf = item.Cpf And bl.matricula = item.matricula) Then
                                    If (Not IsNothing(item.dtTerm)) Then
                                        temDesligamento = 1
                                    End If
                                End If

                                If temDesligamento = 1 Then
                                    Dim S2399 As New S2399Mapping()
                                    S2399.IDTrabalhador = item.IDTrabalhador
                                    S2399.IDOperacao = OperacaoEvento.INCLUSAO
                                    S2399.versaoEsocial = [Shared].VersaoEsocial
                                    S2399.usuario = [Shared].UsuarioBanco
                                    S2399.maquina = Environment.MachineName

                                    ' S2399 - Inclusão
                                    ' Cabeçalho
                                    S2399.indRetif = 1
                                    S2399.nrRecibo = Nothing
                                    S2399.tpAmb = [Shared].TipoAmbiente
                                    S2399.procEmi = 1
                                    S2399.verProc = [Shared].VersaoAplicativoEsocial

                                    ' Identificação do Empregador
                                    S2399.tpInsc = 1
                                    S2399.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                                    ' Identificação do Trabalhador
                                    S2399.IDTrabalhador = item.IDTrabalhador
                                    S2399.matricula = item.matricula
                                    S2399.Cpf = item.Cpf
                                    S2399.nmTrab = item.nmTrab

                                    ' Informações Complementares
                                    S2399.dtTerm = item.dtTerm
                                    S2399.listaDmDev = item.listaDmDev

                                    listaRetorno.Add(S2399)
                                End If
                            End If
                        End If
                    Else

                        ' A worker with two newest rows makes SingleOrDefault throw, and the Catch
                        ' passes that on, so one duplicate stops the whole build.
                        Dim item2 = ListESocial().Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).SingleOrDefault
                        If Not IsNothing(item2) Then


                            ' A rejected, not excluded row is built again as a first send
                            ' (indRetif 1, no receipt) whenever Cpf and matricula match and dtTerm
                            ' is set. The stored dtTerm is not compared.
                            If (item2.IDTipoRetorno = TipoRetorno.REJEITADOS) And (item2.excluido <> True) Then
                                Dim seraAlterado As Integer = 0
                                If (item2.Cpf = item.Cpf And item2.matricula = item.matricula) Then
                                    If Not IsNothing(item.dtTerm) Then
                                        seraAlterado = 1
                                    End If
                                End If

                                If seraAlterado = 1 Then
                                    Dim S2399 As New S2399Mapping()
                                    S2399.IDTrabalhador = item.IDTrabalhador
                                    S2399.IDOperacao = OperacaoEvento.INCLUSAO
                                    S2399.versaoEsocial = [Shared].VersaoEsocial
                                    S2399.usuario = [Shared].UsuarioBanco
                                    S2399.maquina = Environment.MachineName

                                    ' S2399 - Desligamento
                                    ' Cabeçalho
                                    S2399.indRetif = 1
                                    S2399.nrRecibo = Nothing
                                    S2399.tpAmb = [Shared].TipoAmbiente
                                    S2399.procEmi = 1
                                    S2399.verProc = [Shared].VersaoAplicativoEsocial

                                    ' Identificação do Empregador
                                    S2399.tpInsc = 1
                                    S2399.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                                    ' Identificação do Trabalhador
                                    S2399.IDTrabalhador = item.IDTrabalhador
                                    S2399.matricula = item.matricula
                                    S2399.Cpf = item.Cpf
                                    S2399.nmTrab = item.nmTrab

                                    ' Informações Complementares
                                    S2399.dtTerm = item.dtTerm
                                    S2399.listaDmDev = item.listaDmDev


                                    listaRetorno.Add(S2399)
                                End If
                            Else
                                ' An accepted but excluded row gets a new first send when the
                                ' S2300 record is accepted and not excluded. Rejected-and-excluded
                                ' rows and rows awaiting processing fall through without a record.
                                If (item2.IDTipoRetorno = TipoRetorno.SUCESSO And item2.excluido = True) Then
                                    Dim registro As S2300Mapping = listEsocialPrimario.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).SingleOrDefault
                                    If Not IsNothing(registro) Then
                                        If (registro.IDTipoRetorno = TipoRetorno.SUCESSO) And (registro.excluido <> True) Then
                                            Dim seraAlterado As Integer = 0

                                            If (item2.Cpf = item.Cpf And item2.matricula = item.matricula) Then
                                                If Not IsNothing(item.dtTerm) Then
                                                    seraAlterado = 1
                                                End If
                                            End If

                                            If seraAlterado = 1 Then
                                                Dim S2399 As New S2399Mapping()
                                                S2399.IDTrabalhador = item.IDTrabalhador
                                                S2399.IDOperacao = OperacaoEvento.INCLUSAO
                                                S2399.versaoEsocial = [Shared].VersaoEsocial
                                                S2399.usuario = [Shared].UsuarioBanco
                                                S2399.maquina = Environment.MachineName

                                                ' S2399 - Desligamento
                                                ' Cabeçalho
                                                S2399.indRetif = 1
                                                S2399.nrRecibo = Nothing
                                                S2399.tpAmb = [Shared].TipoAmbiente
                                                S2399.procEmi = 1
                                                S2399.verProc = [Shared].VersaoAplicativoEsocial

                                                ' Identificação do Empregador
                                                S2399.tpInsc = 1
                                                S2399.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                                                ' Identificação do Trabalhador
                                                S2399.IDTrabalhador = item.IDTrabalhador
                                                S2399.matricula = item.matricula
                                                S2399.Cpf = item.Cpf
                                                S2399.nmTrab = item.nmTrab

                                                ' Informações Complementares
                                                S2399.dtTerm = item.dtTerm
                                                S2399.listaDmDev = item.listaDmDev

                                                listaRetorno.Add(S2399)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

            Else
                ' Each selected grid entry is found by IdESocial among the newest stored rows, and
                ' its worker by IDTrabalhador in the payroll list. A worker who is no longer in
                ' the payroll list gets no record.
                For Each item In listaNumeroRecibo
                    ' If no row has this IdESocial, S2399ESocial is Nothing and the next line
                    ' throws, and the error is passed on to the caller.
                    Dim S2399ESocial As S2399Mapping = ListESocial().Where(Function(x) x.IdESocial = item.IdESocial).SingleOrDefault
                    ' Two payroll rows for one worker make SingleOrDefault throw, and the Catch
                    ' passes that on.
                    Dim S2205 As S2399Mapping = listaFolha.Where(Function(x) x.IDTrabalhador = S2399ESocial.IDTrabalhador).SingleOrDefault
                    If Not IsNothing(S2205) Then
                        Dim s2399 As New S2399Mapping
                        ' indRetif 2, with nrRecibo set to the earlier event's receipt, marks the
                        ' rectification. IDOperacao below stays INCLUSAO, as in the other
                        ' branches.
                        s2399.indRetif = 2
                        s2399.nrRecibo = S2399ESocial.numeroRecibo
                        s2399.tpAmb = [Shared].TipoAmbiente
                        s2399.procEmi = 1
                        s2399.verProc = [Shared].VersaoAplicativoEsocial
                        s2399.versaoEsocial = [Shared].VersaoEsocial
                        s2399.IDTrabalhador = S2205.IDTrabalhador
                        s2399.IDOperacao = OperacaoEvento.INCLUSAO
                        s2399.usuario = [Shared].UsuarioBanco
                        s2399.maquina = Environment.MachineName
                        ' Identificação do Empregador
                        s2399.tpInsc = 1
                        s2399.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                        ' Identificação do Trabalhador
                        s2399.IDTrabalhador = S2205.IDTrabalhador
                        s2399.matricula = S2205.matricula
                        s2399.Cpf = S2205.Cpf
                        s2399.nmTrab = S2205.nmTrab

                        ' Informações Complementares
                        s2399.dtTerm = S2205.dtTerm
                        s2399.listaDmDev = S2205.listaDmDev

                        listaRetorno.Add(s2399)
                    End If
                Next
            End If

            Return listaRetorno
        Catch ex As Exception
            ' The caller, S2399.Gera, shows the error and returns Nothing.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Uses the same newest-row-per-worker selection as ListESocial, then keeps only rows with
    ''' idTipoRetorno = 1 and excluido &lt;&gt; 1, oldest first. The filter applies after the newest
    ''' row is chosen, so a worker whose newest row fails it is left out even when an older row
    ''' would pass. A NULL excluido also fails excluido &lt;&gt; 1 in SQL, so such rows are dropped.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S2399Mapping)
        Try
            Using banco As SqlConnection = New Connection().bancoESocial
                Dim consultaSelect As String = "SELECT S2399.* " & _
                                               "FROM S2399 " & _
                                                "INNER " & _
                                                "JOIN( " & _
                                                    "SELECT S2399.IDTrabalhador, " & _
                                                     "MAX ( datahora) AS datahora " & _
                                                     "FROM S2399 " & _
                                                     "WHERE tpAmb = " & [Shared].TipoAmbiente & " " & _
                                                     "GROUP BY IDTrabalhador ) AS tb1 ON S2399.IDTrabalhador = tb1.IDTrabalhador AND S2399.dataHora = tb1.datahora " & _
                                               "WHERE S2399.idTipoRetorno = 1 AND S2399.excluido <> 1 ORDER BY S2399.dataHora"

                Dim retorno As IEnumerable(Of S2399Mapping) = banco.Query(Of S2399Mapping)(consultaSelect, Nothing)
                Return retorno.ToList()

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes every S2399 row with tpAmb = 2, whatever [Shared].TipoAmbiente holds. The statement
    ''' touches only S2399, not S2399DmDev or S2399DetVerbas. It returns True when at least one row
    ''' was deleted, so an already empty table gives False, as does any error.
    ''' </summary>
    Public Function LimpaBase() As Boolean
        Try
            Using banco As SqlConnection = New Connection().bancoESocial
                Dim consultaDelete As String = "delete from S2399 where tpAmb = 2"
                Dim retorno As Boolean = banco.Execute(consultaDelete) <> 0
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads a government receipt XML for one S2399 event and stores it when its id is not yet in
    ''' S2399. The evento block fills ds and the recibo block fills ds4. On success the parsed
    ''' event is returned. A table read below without a check (recepcao, ideEvento,
    ''' ideEmpregador) throws when it is missing, and the call then gives Nothing.
    ''' </summary>
    Public Function DeserializeXML(xml As String) As S2399Mapping
        Try

            ' Leitura do XML Retornado
            Dim xdoc As XDocument = XDocument.Parse(xml)
            ' GetElement returns the first element named 'evento' in document order, ignoring
            ' namespaces. When there is none it returns Nothing, and ToString below throws.
            Dim elemento As XElement = GetElement(xdoc, "evento")
            ' Leitura do bloco Evento
            Dim xml1 As String = elemento.ToString
            ' Re-parsing the element gives a standalone document, so the next GetElement call
            ' searches only inside evento and finds its eSocial, not the one under recibo.
            Dim xmlDoc1 As XDocument = XDocument.Parse(xml1)
            Dim elemento1 As XElement = GetElement(xmlDoc1, "eSocial")
            ' Leitura do bloco eSocial
            Dim xml2 As String = elemento1.ToString
            Dim xmlDoc2 As XDocument = XDocument.Parse(xml2)
            Dim ds As New DataSet()
            ' ReadXml infers tables from the element structure. Each element with child elements,
            ' such as ideEvento or ideEmpregador, becomes a table named after it, and its simple
            ' children become columns, which is why the reads below go by table and column name.
            ds.ReadXml(xmlDoc2.CreateReader)
            ' Leitura do bloco Recibo
            Dim elemento4 As XElement = GetElement(xdoc, "recibo")
            Dim xml4 As String = elemento4.ToString
            Dim xmlDoc4 As XDocument = XDocument.Parse(xml4)

            Dim elemento5 As XElement = GetElement(xmlDoc4, "eSocial")
            Dim xml5 As String = elemento5.ToString
            Dim xmlDoc5 As XDocument = XDocument.Parse(xml5)

            Dim ds4 As New DataSet()
            ' ds4 holds the receipt's tables (recepcao and, when present, recibo), while ds holds
            ' the event's tables.
            ds4.ReadXml(xmlDoc5.CreateReader)

            Dim s2399 As New S2399Mapping
            s2399.usuario = [Shared].UsuarioBanco
            s2399.maquina = Environment.MachineName

            ' With several rows the last one wins; the same holds for every loop below that copies
            ' a value.
            For Each dr As DataRow In ds4.Tables("recepcao").Rows
                s2399.dataHora = dr("dhRecepcao").ToString()
            Next
            For Each dr As DataRow In ds4.Tables("recepcao").Rows
                ' protocoloEnvioLote is optional. Without that column Protocolo stays Nothing, and
                ' Insert stores it as NULL.
                If dr.Table.Columns.Contains("protocoloEnvioLote") Then
                    s2399.Protocolo = dr("protocoloEnvioLote").ToString
                End If
            Next

            If Not IsNothing(ds4.Tables("recibo")) Then
                For Each dr1 As DataRow In ds4.Tables("recibo").Rows
                    s2399.numeroRecibo = dr1("nrRecibo").ToString
                Next
            End If

            ' The receipt number decides the outcome. With one, the row is SUCESSO and the whole
            ' receipt eSocial XML (xml5) is kept as mensagemProcessamento; without one, it is
            ' REJEITADOS and mensagemProcessamento stays Nothing.
            If Not String.IsNullOrEmpty(s2399.numeroRecibo) Then
                s2399.IDTipoRetorno = TipoRetorno.SUCESSO
                s2399.mensagemProcessamento = xml5
            Else
                s2399.IDTipoRetorno = TipoRetorno.REJEITADOS
            End If

            ' Both values are set the same way whatever the outcome, so a rejected receipt is also
            ' stored with retornoProcessamento True.
            s2399.IDOperacao = OperacaoEvento.INCLUSAO
            s2399.retornoProcessamento = True

            Dim tbevtInclusao = ds.Tables("evtTSVTermino")
            If Not IsNothing(tbevtInclusao) Then
                For Each dr1 As DataRow In tbevtInclusao.Rows
                    s2399.IdESocial = dr1("id").ToString
                Next
            End If

            ' Without an evtTSVTermino id the method returns Nothing before any lookup or insert,
            ' so an event whose block is not evtTSVTermino stores nothing here.
            If String.IsNullOrEmpty(s2399.IdESocial) Then
                Return Nothing
            End If
            ' Identificação do Evento
            Dim tbideEvento As DataTable = ds.Tables("ideEvento")
            For Each dr1 As DataRow In tbideEvento.Rows
                ' indRetif, tpAmb, procEmi and verProc are read without a column check, so a
                ' missing one throws and the method returns Nothing.
                s2399.indRetif = dr1("indRetif").ToString()
                ' nrRecibo and indGuia are optional columns, read only when ReadXml created them.
                If dr1.Table.Columns.Contains("nrRecibo") Then
                    s2399.nrRecibo = dr1("nrRecibo").ToString
                End If
                If dr1.Table.Columns.Contains("indGuia") Then
                    s2399.indGuia = dr1("indGuia").ToString
                End If
                s2399.tpAmb = dr1("tpAmb").ToString
                s2399.procEmi = dr1("procEmi").ToString
                s2399.verProc = dr1("verProc").ToString
            Next

            ' Identificação do Empregador
            Dim tbideEmpregador As DataTable = ds.Tables("ideEmpregador")
            For Each dr3 As DataRow In tbideEmpregador.Rows
                ' tpInsc and nrInsc are also read without a column check.
                s2399.tpInsc = dr3("tpInsc").ToString
                s2399.nrInsc = dr3("nrInsc").ToString
            Next

            ' Identificação do Trabalhador
            Dim tbideTrabSemVinculo As DataTable = ds.Tables("ideTrabSemVinculo")
            ' ideTrabSemVinculo and infoTSVTermino are optional. Without them, Cpf, matricula,
            ' IDTrabalhador and dtTerm keep their defaults in what is stored.
            If Not IsNothing(tbideTrabSemVinculo) Then
                For Each dr4 As DataRow In tbideTrabSemVinculo.Rows
                    s2399.Cpf = dr4("cpfTrab").ToString
                    s2399.matricula = dr4("matricula").ToString
                    Dim part As List(Of String)
                    ' matricula is expected in ListFolha's 'CHAPA-code' form: '123-5' gives
                    ' part(0) '123', which is passed to the Integer parameter of
                    ' BuscaIDTrabalhadorFolha. A non-numeric part throws InvalidCastException, and
                    ' the method returns Nothing.
                    part = s2399.matricula.Split("-"c).ToList
                    ' A matricula with no matching afpai09 row gives IDTrabalhador 0.
                    s2399.IDTrabalhador = BuscaIDTrabalhadorFolha(part(0).ToString)
                    If dr4.Table.Columns.Contains("codCateg") Then
                        s2399.codCateg = dr4("codCateg").ToString
                    End If

                Next
            End If

            Dim tbinfoTSVTermino As DataTable = ds.Tables("infoTSVTermino")
            If Not IsNothing(tbinfoTSVTermino) Then
                For Each dr4 As DataRow In tbinfoTSVTermino.Rows
                    s2399.dtTerm = dr4("dtTerm").ToString
                Next
            End If

            If Not IsNothing(s2399) Then
                ' Stores only when no row has this IdESocial yet, so reading the same receipt
                ' twice adds nothing. A failing count returns -1 and leads to no insert.
                Dim registro As Integer = VerificaRegitroS2399(s2399.IdESocial)
                If registro = 0 Then
                    ' s2399.IDTipoRetorno, set above from the receipt number, is what Insert
                    ' concatenates into the IDTipoRetorno column.
                    If Insert(s2399, s2399.IDTipoRetorno) Then

                        ' The log is written only when Insert succeeded.
                        Utils.InsertLog(s2399.IdESocial.ToString(), "S2399", xml1, xml5, s2399.dataHora, s2399.Protocolo)
                    End If
                End If

            End If

            ' The parsed event is returned whether it was stored, was already present or failed to
            ' insert, so the result alone does not tell these cases apart.
            Return s2399
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Walks every node depth-first in document order and returns the first element whose local
    ''' name matches, so namespace prefixes are ignored while the comparison itself is
    ''' case-sensitive. Text and comment nodes are skipped by the type check, and Nothing comes back
    ''' when no element matches.
    ''' </summary>
    Public Function GetElement(doc As XDocument, ByVal elementName As String) As XElement
        For Each node As XNode In doc.DescendantNodes()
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
    ''' Looks the worker up by chapa within [Shared].Empresa and [Shared].Firma. No row gives 0 from
    ''' SingleOrDefault. More than one row throws, and after the message box the function ends
    ''' without a Return, so VB gives the Integer default 0 as well.
    ''' </summary>
    Public Function BuscaIDTrabalhadorFolha(matricula As Integer) As Integer
        Try
            Using banco As SqlConnection = New Connection().banco
                Dim consultaSelect As String = "Select ID as IDTrabalhador from afpai09 where CodEmp = @Empresa AND Codfirma = @Firma and chapa =@matricula"
                Dim retorno As Integer = banco.Query(Of Integer)(consultaSelect, New With {.Empresa = [Shared].Empresa, .Firma = [Shared].Firma, .matricula = matricula}).SingleOrDefault
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Any error returns -1, which DeserializeXML does not read as not yet stored.
    ''' </summary>
    Public Function VerificaRegitroS2399(idEsocial As String) As Integer
        Try
            Using banco As SqlConnection = New Connection().bancoESocial
                ' count(*) always yields exactly one row, so SingleOrDefault returns the count
                ' itself: 0 when the id is new, and 1 or more when it is already stored.
                Dim consultaSelect As String = "select count(*) from s2399 where idEsocial = @idEsocial"
                Dim retorno As Integer = banco.Query(Of Integer)(consultaSelect, New With {.idEsocial = idEsocial}).SingleOrDefault
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return -1
        End Try
    End Function
End Class
