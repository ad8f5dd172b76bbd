' Builds preliminary worker registration records by comparing workers read from payroll tables
' with rows already stored in the S2190 table, and writes send and processing results back to that
' table. ListFolha reads the payroll side, and ListESocial and ListESocialSucesso pick the newest
' stored row per worker. RETORNA_DADOS and mostraGridS2190 combine the two sides into records to
' send or rows for a grid. Insert stamps each stored row with the current time, and the newest-row
' queries group on that timestamp. Settings come from [Shared], and each database method opens its
' own connection and, on error, shows a message box and returns a fallback value.
Imports Dapper
Imports System.Data.SqlClient

''' <summary>
''' Holds no fields, so any instance behaves the same, and methods such as RETORNA_DADOS create
''' fresh instances for single calls.
''' </summary>
Public Class S2190Business

    ''' <summary>
    ''' Stores one sent event for a worker. Dapper binds most values from the mapping's properties,
    ''' but dataHora, IDTipoRetorno and excluido are written into the SQL text as the current local
    ''' time, the idTipoRetorno argument and 0. The result is the affected-row count, so a
    ''' successful insert returns 1, and 0 means the statement failed and a message box was shown.
    ''' </summary>
    Public Function Insert(ByVal s2190 As S2190Mapping, idTipoRetorno As Integer) As Integer
        Try
            ' Each call opens its own connection, and Using disposes it when the block ends,
            ' including when Return or an exception leaves the block.
            Using dbESocial As SqlConnection = New Connection().bancoESocial
                ' Every @name must match a property of S2190Mapping, because Dapper binds
                ' parameters by name. If a name has no property, the variable is undeclared, SQL
                ' Server rejects the statement and the catch returns 0. The time is formatted to
                ' whole seconds, so two inserts for one worker in the same second get equal
                ' dataHora values, and ListESocial then returns both rows for that worker.
                Dim query As String = "INSERT INTO S2190(" _
                                                     & " idESocial," _
                                                     & " protocolo," _
                                                     & " retornoProcessamento," _
                                                     & " mensagemProcessamento," _
                                                     & " dataHora," _
                                                     & " usuario," _
                                                     & " maquina," _
                                                     & " IDTipoRetorno," _
                                                     & " IDOperacao," _
                                                     & " numeroRecibo," _
                                                     & " indRetif," _
                                                     & " nrRecibo," _
                                                     & " tpAmb," _
                                                     & " procEmi," _
                                                     & " verProc," _
                                                     & " versaoEsocial," _
                                                     & " IDTrabalhador," _
                                                     & " excluido," _
                                                     & " nmTrab," _
                                                     & " Cpf," _
                                                     & " dtNascto," _
                                                     & " dtAdm," _
                                                     & " Matricula," _
                                                     & " codCateg," _
                                                     & " natAtividade," _
                                                     & " CBOCargo," _
                                                     & " vrSalFx," _
                                                     & " undSalFixo," _
                                                     & " tpContr," _
                                                     & " dtTerm" _
                                               & ") VALUES (" _
                                                    & " @idESocial," _
                                                    & " @protocolo," _
                                                    & " @retornoProcessamento," _
                                                    & " @mensagemProcessamento," _
                                                    & " '" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "'," _
                                                    & " @usuario," _
                                                    & " @maquina," _
                                                    & idTipoRetorno & "," _
                                                    & " @IDOperacao," _
                                                    & " @numeroRecibo," _
                                                    & " @indRetif," _
                                                    & " @nrRecibo," _
                                                    & " @tpAmb," _
                                                    & " @procEmi," _
                                                    & " @verProc," _
                                                    & " @versaoEsocial," _
                                                    & " @IDTrabalhador," _
                                                    & " 0," _
                                                    & " @nmTrab," _
                                                    & " @Cpf," _
                                                    & " @dtNascto," _
                                                    & " @dtAdm," _
                                                    & " @Matricula," _
                                                    & " @codCateg," _
                                                    & " @natAtividade," _
                                                    & " @CBOCargo," _
                                                    & " @vrSalFx," _
                                                    & " @undSalFixo," _
                                                    & " @tpContr," _
                                                    & " @dtTerm" _
                                            & ")"
                ' Execute runs the statement once with the mapping as the parameter object and
                ' returns the number of rows affected, not a generated key.
                Dim retorno As Integer = dbESocial.Execute(query, s2190)
                Dim idInserido As Integer = retorno

                Return idInserido
            End Using
        Catch ex As Exception
            ' Shows the full exception text, including any SQL Server message. The 0 returned is
            ' the same value a caller sees whenever nothing was stored.
            MsgBox(ex.ToString)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Writes the protocol onto the logXml row whose id equals the mapping's IDeSocial value.
    ''' Dapper's row count is converted to Boolean, so the result is True when at least one row
    ''' matched and False when none matched or an error occurred.
    ''' </summary>
    Public Function UpdateEventoAceito(ByVal s2190 As S2190Mapping) As Boolean
        Try
            Using bancoESocial As SqlConnection = New Connection().bancoESocial
                Dim query As String = "UPDATE logXml SET protocolo = @protocolo " _
                                 & " WHERE id = @IDeSocial"

                Dim retorno As Boolean = bancoESocial.Execute(query, s2190)

                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records the processing result for the S2190 rows with this IdESocial. Both branches store
    ''' the result flag, the message and the return type. Only a True result also stores
    ''' numeroRecibo, so a False result leaves any receipt already on the row untouched.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using bancoESocial As SqlConnection = New Connection().bancoESocial
                ' Only retornoProcessamento chooses the branch, and the numeroRecibo argument is
                ' ignored when it is False.
                If retornoProcessamento = True Then
                    Dim consultaUpdate = bancoESocial.Execute("UPDATE s2190 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial",
                    New With {
                    .retornoProcessamento = retornoProcessamento,
                     .mensagemProcessamento = mensagemProcessamento,
                     .idTipoRetorno = idTipoRetorno,
                    .numeroRecibo = numeroRecibo,
                    .IdESocial = IdESocial
                    })
                    ' True is returned whenever the statement ran, even if no row had this
                    ' IdESocial, because the count from Execute is not examined. False comes only
                    ' from an exception.
                    Return True
                Else
                    Dim consultaUpdate = bancoESocial.Execute("UPDATE s2190 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial",
                    New With {
                    .retornoProcessamento = retornoProcessamento,
                    .mensagemProcessamento = mensagemProcessamento,
                    .idTipoRetorno = idTipoRetorno,
                    .IdESocial = IdESocial
                    })
                    Return True
                End If
            End Using
        Catch ex As Exception
            ' Unlike the other methods, this shows a fixed text with a critical icon instead of
            ' the exception details.
            MsgBox("Erro ao atualizar evento S1070 na base de dados do eSocial!", vbCritical, Nothing)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resets a row after an unprocessed submission. It stores the result flag, the message and the
    ''' protocol from the mapping and sets numeroRecibo to NULL, matching the row by its ID column
    ''' rather than by IdESocial. Returns True when at least one row changed and False when none
    ''' matched or on error.
    ''' </summary>
    Public Function UpdateEventoNaoProcessado(ByVal s2190 As S2190Mapping) As Boolean
        Try
            Using bancoESocial As SqlConnection = New Connection().bancoESocial
                Dim query As String = "UPDATE S2190 SET retornoProcessamento = @retornoProcessamento," _
                                               & " mensagemProcessamento = @mensagemProcessamento," _
                                               & " protocolo = @protocolo," _
                                               & " numeroRecibo = Null " _
                                               & " WHERE ID = @ID"

                Dim retorno As Boolean = bancoESocial.Execute(query, s2190)

                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the newest stored row per worker in the current environment. The subquery finds each
    ''' worker's latest dataHora among rows of [Shared].TipoAmbiente that are not excluded, and the
    ''' join brings back the full row with that timestamp. Example: rows at 10:00 (rejected) and
    ''' 11:00 (excluded) give the 10:00 row, because the excluded row never enters the MAX. Returns
    ''' Nothing on error.
    ''' </summary>
    Public Function ListESocial() As List(Of S2190Mapping)
        Try
            Using dbESocial As SqlConnection = New Connection().bancoESocial
                ' TipoAmbiente is placed into the SQL text through its string conversion. The
                ' environment and excluido filters apply only inside the subquery, so the outer
                ' join matches rows by worker and timestamp alone.
                Dim query As String = "SELECT S2190.* FROM S2190 INNER JOIN( SELECT S2190.IDTrabalhador, " _
                    & "MAX( datahora) AS datahora FROM S2190 WHERE tpAmb = " & [Shared].TipoAmbiente &
                    " AND excluido <> 1 GROUP BY IDTrabalhador ) AS tb1 ON S2190.IDTrabalhador = tb1.IDTrabalhador AND S2190.dataHora = tb1.datahora"

                Dim lista As List(Of S2190Mapping) = New List(Of S2190Mapping)
                ' Dapper's result replaces the empty list created above, and it is an empty list
                ' when no worker has qualifying rows.
                lista = dbESocial.Query(Of S2190Mapping)(query).ToList()

                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads eligible workers for [Shared].Ano and [Shared].Mes from the payroll database (the
    ''' banco connection) and turns each into an S2190Mapping ready to send. Two queries share the
    ''' same joins and filters. The first gives identity and admission data, limited to admissions
    ''' after [Shared].DataObrigatoriedadeFase2, and the second gives job and salary data without
    ''' that limit. The results are joined in memory by IDTrabalhador. Returns Nothing on error.
    ''' </summary>
    Public Function ListFolha() As List(Of S2190Mapping)
        Try
            Using db As SqlConnection = New Connection().banco
                Dim lista As List(Of S2190Mapping) = New List(Of S2190Mapping)
                ' The WHERE conditions on afpai06.regime and AFPAI09.Preliminar drop rows where
                ' those left joins found nothing, so only workers with both an AFPAI09 and an
                ' AFPAI06 row remain. matricula is CHAPA, a hyphen and
                ' [Shared].CodigoEstabelecimento: CHAPA 57 with code 003 gives 57-003.
                ' natAtividade is 2 when Rural is 1 and 1 otherwise. The admission date must be
                ' strictly after the cutoff literal, so a worker admitted on the cutoff day is
                ' left out.
                Dim queryfuncionarios As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI09.CPF AS Cpf, AFPAI09.nome AS nmTrab, " _
                                             & "AFPAI09.DTNASC AS dtNascto, AFPAI07.DTAADMISSAO as dtAdm, " _
                                             & "cast(afpai09.CHAPA as nvarchar) + '-" & [Shared].CodigoEstabelecimento _
                                             & "' AS matricula, " _
                                             & "AFPAI07.CategoriaEsocial AS codCateg, " _
                                             & "CASE WHEN Afpai09.Rural = 1 THEN 2 ELSE 1 END AS natAtividade " _
                                             & "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI09.CODEMP = AFPAI07.CODEMP " _
                                             & "AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA " _
                                             & "AND AFPAI07.CHAPA = AFPAI09.CHAPA " _
                                             & "LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP " _
                                             & "AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA " _
                                             & "AND AFPAI06.ANO = AFPAI07.ANO " _
                                             & "AND AFPAI06.MES = AFPAI07.MES " _
                                             & "AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO " _
                                             & "LEFT JOIN TrabalhadorAdmissao ON AFPAI09.CODEMP = TrabalhadorAdmissao.CODEMP " _
                                             & "AND AFPAI09.CODFIRMA = TrabalhadorAdmissao.CODFIRMA " _
                                             & "AND AFPAI09.CHAPA = TrabalhadorAdmissao.CHAPA " _
                                             & "WHERE AFPAI07.TIPMOVTO IN( 1, 2, 8, 20, 22) " _
                                             & "AND AFPAI07.NaoGerarEsocial = 0 " _
                                             & "AND ( AFPAI07.DTDEMISSAO IS NULL ) " _
                                             & "AND afpai07.ATIVID <> 1 " _
                                             & "AND ( AFPAI09.Preliminar = 1 ) " _
                                             & "and afpai06.regime = 1 " _
                                             & "and AFPAI07.ano = @Ano" _
                                             & " and AFPAI07.mes = @Mes" _
                                             & " and AFPAI07.DTAADMISSAO > '" & [Shared].DataObrigatoriedadeFase2.ToString("yyyy-MM-dd") & "'"

                ' Year and month are passed as Dapper parameters, while the cutoff date and the
                ' establishment code are part of the SQL text.
                Dim listaFuncionarios As List(Of S2190Mapping) = db.Query(Of S2190Mapping)(queryfuncionarios, New With {.Ano = [Shared].Ano, .Mes = [Shared].Mes}).ToList()
                ' vrSalFx takes SalarioFComissao when it is neither NULL nor empty, and SALARIO
                ' otherwise, cast to DECIMAL(14,2): SALARIO 1500.456 with no commission value
                ' gives 1500.46. undSalFixo maps TIPSAL 1, 2, 4 and 5 to 5, 4, 2 and 1, and any
                ' other TIPSAL, such as 3, gives NULL. tpContr and dtTerm are NULL when
                ' TrabalhadorAdmissao has no row for the worker.
                Dim queryInicioValidade As String = "SELECT AFPAI09.ID AS IDTrabalhador, AFPAI06.CBO AS CBOCargo, " _
                                             & "CASE WHEN( afpai07.SalarioFComissao IS NULL OR afpai07.SalarioFComissao = '') " _
                                             & "THEN CAST ( afpai07.SALARIO AS DECIMAL ( 14, 2 )) " _
                                             & "ELSE CAST ( afpai07.SalarioFComissao AS DECIMAL ( 14, 2 )) " _
                                             & "END AS vrSalFx, " _
                                             & "CASE WHEN AFPAI07.TIPSAL = 1 THEN 5 " _
                                             & "WHEN AFPAI07.TIPSAL = 2 THEN 4 " _
                                             & "WHEN AFPAI07.TIPSAL = 4 THEN 2 " _
                                             & "WHEN AFPAI07.TIPSAL = 5 THEN 1 ELSE NULL END AS undSalFixo, " _
                                             & "TrabalhadorAdmissao.TipoContrato AS tpContr, " _
                                             & "TrabalhadorAdmissao.DataPrazoDeterminado AS dtTerm " _
                                             & "FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI09.CODEMP = AFPAI07.CODEMP " _
                                             & "AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA " _
                                             & "AND AFPAI07.CHAPA = AFPAI09.CHAPA " _
                                             & "LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP " _
                                             & "AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA " _
                                             & "AND AFPAI06.ANO = AFPAI07.ANO " _
                                             & "AND AFPAI06.MES = AFPAI07.MES " _
                                             & "AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO " _
                                             & "LEFT JOIN TrabalhadorAdmissao ON AFPAI09.CODEMP = TrabalhadorAdmissao.CODEMP " _
                                             & "AND AFPAI09.CODFIRMA = TrabalhadorAdmissao.CODFIRMA " _
                                             & "AND AFPAI09.CHAPA = TrabalhadorAdmissao.CHAPA " _
                                             & "WHERE AFPAI07.TIPMOVTO IN ( 1, 2, 8, 20, 22 ) " _
                                             & "AND AFPAI07.NaoGerarEsocial = 0 " _
                                             & "AND ( AFPAI07.DTDEMISSAO IS NULL ) " _
                                             & "AND afpai07.ATIVID <> 1 " _
                                             & "AND ( AFPAI09.Preliminar = 1 )  " _
                                             & "and afpai06.regime = 1 " _
                                             & "AND AFPAI07.ano = @Ano" _
                                             & " AND AFPAI07.mes = @Mes"
                ' This list can also hold workers that the first query dropped by the date filter,
                ' but they are never looked up.
                Dim listaInicioValidade As List(Of S2190Mapping) = db.Query(Of S2190Mapping)(queryInicioValidade, New With {.Ano = [Shared].Ano, .Mes = [Shared].Mes}).ToList()

                ' Only workers from the first query produce output, in the order that query
                ' returned them.
                For Each trabalhador In listaFuncionarios
                    Dim s2190 As New S2190Mapping
                    s2190.IDOperacao = OperacaoEvento.INCLUSAO
                    ' indRetif 1 with an empty nrRecibo marks an original event. RETORNA_DADOS
                    ' sets 2 and a receipt for rectifications.
                    s2190.indRetif = 1
                    s2190.nrRecibo = Nothing
                    ' tpAmb comes from the same [Shared].TipoAmbiente that ListESocial filters on,
                    ' so rows stored from these records are found again by that query.
                    s2190.tpAmb = [Shared].TipoAmbiente
                    s2190.procEmi = 1
                    s2190.verProc = [Shared].VersaoAplicativoEsocial
                    s2190.Usuario = [Shared].UsuarioBanco
                    s2190.Maquina = Environment.MachineName
                    s2190.tpInsc = 1
                    ' Mid is 1-based, so nrInsc keeps the first eight characters of the employer
                    ' CNPJ: 12345678000195 gives 12345678.
                    s2190.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                    s2190.IDTrabalhador = trabalhador.IDTrabalhador
                    s2190.nmTrab = trabalhador.nmTrab
                    s2190.Cpf = trabalhador.Cpf
                    s2190.dtNascto = trabalhador.dtNascto
                    s2190.dtAdm = trabalhador.dtAdm
                    s2190.Matricula = trabalhador.Matricula
                    s2190.codCateg = trabalhador.codCateg
                    s2190.natAtividade = trabalhador.natAtividade
                    ' A worker with no row in listaInicioValidade gets the values of a blank
                    ' S2190Mapping. A worker with several rows takes the values of the first
                    ' one. The same filter runs five times per worker.
                    s2190.CBOCargo = (From c In listaInicioValidade
                                     Where c.IDTrabalhador = trabalhador.IDTrabalhador Select c).DefaultIfEmpty(New S2190Mapping).FirstOrDefault().CBOCargo
                    s2190.vrSalFx = (From c In listaInicioValidade
                                     Where c.IDTrabalhador = trabalhador.IDTrabalhador Select c).DefaultIfEmpty(New S2190Mapping).FirstOrDefault().vrSalFx
                    s2190.undSalFixo = (From c In listaInicioValidade
                                     Where c.IDTrabalhador = trabalhador.IDTrabalhador Select c).DefaultIfEmpty(New S2190Mapping).FirstOrDefault().undSalFixo
                    s2190.tpContr = (From c In listaInicioValidade
                                     Where c.IDTrabalhador = trabalhador.IDTrabalhador Select c).DefaultIfEmpty(New S2190Mapping).FirstOrDefault().tpContr
                    s2190.dtTerm = (From c In listaInicioValidade
                                     Where c.IDTrabalhador = trabalhador.IDTrabalhador Select c).DefaultIfEmpty(New S2190Mapping).FirstOrDefault().dtTerm

                    lista.Add(s2190)
                Next

                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function ListESocialSucesso() As List(Of S2190Mapping)
        Try
            Using dbESocial As SqlConnection = New Connection().bancoESocial
                Dim query As String = "SELECT S2190.* FROM S2190" _
                    & " INNER JOIN( SELECT S2190.IDTrabalhador, MAX ( datahora) AS datahora FROM S2190" _
                    & " WHERE tpAmb = " & [Shared].TipoAmbiente _
                    & " GROUP BY IDTrabalhador ) AS tb1 ON S2190.IDTrabalhador = tb1.IDTrabalhador AND S2190.dataHora = tb1.datahora" _
                    & " WHERE S2190.idTipoRetorno = 1" _
                    & " AND S2190.excluido <> 1" _
                    & " ORDER BY S2190.dataHora"

                Dim lista As List(Of S2190Mapping)
                lista = dbESocial.Query(Of S2190Mapping)(query).ToList()

                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the records to send. Without a receipt list, it returns new events (indRetif 1) for
    ''' payroll workers with no stored row, or whose newest stored row is rejected or excluded, and
    ''' skips workers in any other state. With a receipt list, it returns rectifying events
    ''' (indRetif 2) for the listed stored events whose worker is still in the payroll list. There
    ''' is no Try here, so exceptions from the lookups reach the caller.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2190Mapping)
        Dim enviado As New List(Of S2190Mapping)
        ' Both lists are loaded up front, even on the receipt path, which uses only the payroll
        ' list. A load that fails returns Nothing, and reading it below then raises an exception
        ' to the caller.
        Dim listESocialDB As List(Of S2190Mapping) = New S2190Business().ListESocial
        Dim listFolha As List(Of S2190Mapping) = New S2190Business().ListFolha
        If IsNothing(listaNumeroRecibo) Then
            ' With no stored rows at all, every payroll worker becomes a new event.
            If listESocialDB.Count = 0 Then
                For Each presente In listFolha
                    Dim s2190 As New S2190Mapping
                    s2190.indRetif = 1
                    s2190.tpAmb = [Shared].TipoAmbiente
                    s2190.procEmi = 1
                    s2190.verProc = [Shared].VersaoAplicativoEsocial
                    ' ListFolha leaves versaoEsocial unset, so every branch here fills it from
                    ' [Shared].VersaoEsocial before the record can reach Insert.
                    s2190.versaoEsocial = [Shared].VersaoEsocial
                    s2190.excluido = False
                    s2190.IDOperacao = OperacaoEvento.INCLUSAO
                    s2190.Usuario = [Shared].UsuarioBanco
                    s2190.Maquina = Environment.MachineName
                    s2190.tpInsc = 1
                    s2190.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                    s2190.IDTrabalhador = presente.IDTrabalhador
                    s2190.nmTrab = presente.nmTrab
                    s2190.Cpf = presente.Cpf
                    s2190.dtNascto = presente.dtNascto
                    s2190.dtAdm = presente.dtAdm
                    s2190.Matricula = presente.Matricula
                    s2190.codCateg = presente.codCateg
                    s2190.natAtividade = presente.natAtividade
                    s2190.CBOCargo = presente.CBOCargo
                    s2190.vrSalFx = presente.vrSalFx
                    s2190.undSalFixo = presente.undSalFixo
                    s2190.tpContr = presente.tpContr
                    s2190.dtTerm = presente.dtTerm

                    enviado.Add(s2190)
                Next
            Else
                For Each trabalhador In listFolha
                    ' Counts stored rows for this worker. ListESocial gives one per worker unless
                    ' two rows share the newest dataHora.
                    Dim qteESocial As Integer = (From c In listESocialDB
                                             Where c.IDTrabalhador = trabalhador.IDTrabalhador Select c).Count()

                    If qteESocial = 0 Then
                        Dim s2190 As New S2190Mapping
                        s2190.indRetif = 1
                        s2190.tpAmb = [Shared].TipoAmbiente
                        s2190.procEmi = 1
                        s2190.verProc = [Shared].VersaoAplicativoEsocial
                        s2190.versaoEsocial = [Shared].VersaoEsocial
                        s2190.IDOperacao = OperacaoEvento.INCLUSAO
                        s2190.Usuario = [Shared].UsuarioBanco
                        s2190.Maquina = Environment.MachineName
                        s2190.tpInsc = 1
                        s2190.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                        s2190.IDTrabalhador = trabalhador.IDTrabalhador
                        s2190.nmTrab = trabalhador.nmTrab
                        s2190.Cpf = trabalhador.Cpf
                        s2190.dtNascto = trabalhador.dtNascto
                        s2190.dtAdm = trabalhador.dtAdm
                        s2190.Matricula = trabalhador.Matricula
                        s2190.codCateg = trabalhador.codCateg
                        s2190.natAtividade = trabalhador.natAtividade
                        s2190.CBOCargo = trabalhador.CBOCargo
                        s2190.vrSalFx = trabalhador.vrSalFx
                        s2190.undSalFixo = trabalhador.undSalFixo
                        s2190.tpContr = trabalhador.tpContr
                        s2190.dtTerm = trabalhador.dtTerm

                        enviado.Add(s2190)
                    Else
                        ' SingleOrDefault throws when ListESocial returned two rows for this
                        ' worker, and that exception leaves the method.
                        Dim eSocial As S2190Mapping = (From c In listESocialDB
                                                   Where c.IDTrabalhador = trabalhador.IDTrabalhador Select c).SingleOrDefault()

                        ' Rejected or excluded rows are sent again as new events. Any other return
                        ' type, such as awaiting processing or success, produces nothing for this
                        ' worker.
                        If eSocial.idTipoRetorno = TipoRetorno.REJEITADOS Or eSocial.excluido Then
                            Dim s2190 As New S2190Mapping
                            s2190.indRetif = 1
                            s2190.tpAmb = [Shared].TipoAmbiente
                            s2190.procEmi = 1
                            s2190.verProc = [Shared].VersaoAplicativoEsocial
                            s2190.versaoEsocial = [Shared].VersaoEsocial
                            s2190.IDOperacao = OperacaoEvento.INCLUSAO
                            s2190.Usuario = [Shared].UsuarioBanco
                            s2190.Maquina = Environment.MachineName
                            s2190.tpInsc = 1
                            s2190.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                            s2190.IDTrabalhador = trabalhador.IDTrabalhador
                            s2190.nmTrab = trabalhador.nmTrab
                            s2190.Cpf = trabalhador.Cpf
                            s2190.dtNascto = trabalhador.dtNascto
                            s2190.dtAdm = trabalhador.dtAdm
                            s2190.Matricula = trabalhador.Matricula
                            s2190.codCateg = trabalhador.codCateg
                            s2190.natAtividade = trabalhador.natAtividade
                            s2190.CBOCargo = trabalhador.CBOCargo
                            s2190.vrSalFx = trabalhador.vrSalFx
                            s2190.undSalFixo = trabalhador.undSalFixo
                            s2190.tpContr = trabalhador.tpContr
                            s2190.dtTerm = trabalhador.dtTerm
                            enviado.Add(s2190)
                        End If
                    End If
                Next
            End If
        Else
            ' Each entry names a stored event by IdESocial. The stored row supplies the worker and
            ' the receipt to rectify, and current payroll data supplies every other field value.
            For Each recibos In listaNumeroRecibo
                ' If no stored row has this IdESocial, GetIdesocial returns Nothing and reading
                ' its IDTrabalhador in the query below raises an exception.
                Dim s2190noBanco As S2190Mapping = New S2190Business().GetIdesocial(recibos.IdESocial)

                Dim funcionario As S2190Mapping = (From c In listFolha
                                            Where c.IDTrabalhador = s2190noBanco.IDTrabalhador Select c).SingleOrDefault()

                ' Workers missing from the payroll list are skipped without notice, for example
                ' those admitted on or before the cutoff date or now dismissed.
                If Not IsNothing(funcionario) Then
                    Dim s2190 As New S2190Mapping
                    ' indRetif 2 with nrRecibo set to the stored receipt makes this a
                    ' rectification of that event, while IDOperacao stays INCLUSAO.
                    s2190.indRetif = 2
                    s2190.tpAmb = [Shared].TipoAmbiente
                    s2190.nrRecibo = s2190noBanco.numeroRecibo
                    s2190.procEmi = 1
                    s2190.verProc = [Shared].VersaoAplicativoEsocial
                    s2190.versaoEsocial = [Shared].VersaoEsocial
                    s2190.IDOperacao = OperacaoEvento.INCLUSAO
                    s2190.Usuario = [Shared].UsuarioBanco
                    s2190.Maquina = Environment.MachineName
                    s2190.tpInsc = 1
                    s2190.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                    s2190.IDTrabalhador = funcionario.IDTrabalhador
                    s2190.nmTrab = funcionario.nmTrab
                    s2190.Cpf = funcionario.Cpf
                    s2190.dtNascto = funcionario.dtNascto
                    s2190.dtAdm = funcionario.dtAdm
                    s2190.Matricula = funcionario.Matricula
                    s2190.codCateg = funcionario.codCateg
                    s2190.natAtividade = funcionario.natAtividade
                    s2190.CBOCargo = funcionario.CBOCargo
                    s2190.vrSalFx = funcionario.vrSalFx
                    s2190.undSalFixo = funcionario.undSalFixo
                    s2190.tpContr = funcionario.tpContr
                    s2190.dtTerm = funcionario.dtTerm

                    enviado.Add(s2190)
                End If
            Next
        End If
        Return enviado
    End Function

    ''' <summary>
    ''' Turns the stored and payroll lists into grid rows, one Evento per worker. A payroll worker
    ''' with no stored row, or whose stored row succeeded but is excluded, shows as awaiting send.
    ''' Otherwise the stored state is shown as Concluído, Rejeitado or Aguardando Processamento, and
    ''' any other return type shows no row. A second pass adds rows still awaiting processing for
    ''' workers missing from the payroll list.
    ''' </summary>
    Public Function mostraGridS2190(listESocial As List(Of S2190Mapping),
                                     listFolha As List(Of S2190Mapping)) As List(Of Evento)
        Try
            Dim retorno As New List(Of Evento)
            ' With no stored rows, every payroll worker is listed as awaiting send, with empty
            ' protocol, receipt and Id.
            If listESocial.Count = 0 Then
                For Each presente In listFolha
                    Dim evento As New Evento
                    evento.Nome = "S2190"
                    evento.Descricao = "Registro Preliminar de Trabalhador"
                    evento.IniValid = ""
                    ' Every branch derives Grupo, Schema and XSD the same way. The schema URL is
                    ' the fixed evtAdmPrelim prefix followed by the version Utils returns for this
                    ' event's XSD and [Shared].VersaoEsocial.
                    evento.Grupo = CInt(New Utils().GetGrupo(evento.Nome))
                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtAdmPrelim/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                    evento.XSD = Utils.eventoXml(evento.Nome)
                    evento.Protocolo = ""
                    evento.XmlRetorno = ""
                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                    evento.SituacaoEnvio = "Aguardando Envio"
                    evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                    evento.NumeroRecibo = ""
                    ' Observacao identifies the worker as its ID, CPF and name joined by " - ".
                    evento.Observacao = presente.IDTrabalhador & " - " & presente.Cpf & " - " & presente.nmTrab
                    evento.Id = ""
                    retorno.Add(evento)
                Next
            Else
                For Each trabalhador In listFolha
                    Dim qteESocial As Integer = (From c In listESocial
                                             Where c.IDTrabalhador = trabalhador.IDTrabalhador Select c).Count()

                    If qteESocial = 0 Then
                        Dim evento As New Evento
                        evento.Nome = "S2190"
                        evento.Descricao = "Registro Preliminar de Trabalhador"
                        evento.IniValid = ""
                        evento.Grupo = CInt(New Utils().GetGrupo(evento.Nome))
                        evento.Schema = "http://www.esocial.gov.br/schema/evt/evtAdmPrelim/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                        evento.XSD = Utils.eventoXml(evento.Nome)
                        evento.Protocolo = ""
                        evento.XmlRetorno = ""
                        evento.IDOperacao = OperacaoEvento.INCLUSAO
                        evento.SituacaoEnvio = "Aguardando Envio"
                        evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                        evento.NumeroRecibo = ""
                        evento.Observacao = trabalhador.IDTrabalhador & " - " & trabalhador.Cpf & " - " & trabalhador.nmTrab
                        evento.Id = ""
                        retorno.Add(evento)
                    Else
                        ' As in RETORNA_DADOS, two stored rows with the same newest dataHora make
                        ' SingleOrDefault throw. Here the catch then ends the whole method with an
                        ' empty list.
                        Dim eSocial As S2190Mapping = (From c In listESocial
                                                   Where c.IDTrabalhador = trabalhador.IDTrabalhador Select c).SingleOrDefault()
                        ' Re-reads IDOperacao from the database for this exact worker and
                        ' dataHora, one query per stored worker. If that lookup finds no row or
                        ' fails, the grid shows 0.
                        eSocial.IDOperacao = New S2190Business().RetornaIDOperacao(eSocial.IDTrabalhador, eSocial.dataHora)

                        ' This test comes before the plain success case, so an excluded success is
                        ' offered for sending again instead of being shown as Concluído.
                        If eSocial.idTipoRetorno = TipoRetorno.SUCESSO And eSocial.excluido = True Then
                            Dim evento As New Evento
                            evento.Nome = "S2190"
                            evento.Descricao = "Registro Preliminar de Trabalhador"
                            evento.IniValid = ""
                            evento.Grupo = CInt(New Utils().GetGrupo(evento.Nome))
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtAdmPrelim/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = ""
                            evento.XmlRetorno = ""
                            evento.IDOperacao = OperacaoEvento.INCLUSAO
                            evento.SituacaoEnvio = "Aguardando Envio"
                            evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                            evento.NumeroRecibo = ""
                            evento.Observacao = trabalhador.IDTrabalhador & " - " & trabalhador.Cpf & " - " & trabalhador.nmTrab
                            evento.Id = ""
                            retorno.Add(evento)
                        Else
                            ' A return type other than the three handled here leaves the worker
                            ' out of the grid entirely.
                            If eSocial.idTipoRetorno = TipoRetorno.SUCESSO Then 'Sucesso
                                Dim evento As New Evento
                                evento.Nome = "S2190"
                                evento.Descricao = "Registro Preliminar de Trabalhador"
                                evento.IniValid = ""
                                evento.Grupo = CInt(New Utils().GetGrupo(evento.Nome))
                                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtAdmPrelim/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                                evento.XSD = Utils.eventoXml(evento.Nome)
                                evento.Protocolo = eSocial.Protocolo
                                evento.XmlRetorno = eSocial.mensagemProcessamento
                                evento.IDOperacao = eSocial.IDOperacao
                                evento.SituacaoEnvio = "Concluído"
                                evento.idTipoRetorno = TipoRetorno.SUCESSO
                                evento.NumeroRecibo = eSocial.numeroRecibo
                                evento.Observacao = trabalhador.IDTrabalhador & " - " & trabalhador.Cpf & " - " & trabalhador.nmTrab
                                evento.Id = eSocial.IdESocial
                                retorno.Add(evento)
                            ElseIf eSocial.idTipoRetorno = TipoRetorno.REJEITADOS Then 'Rejeitado
                                Dim evento As New Evento
                                evento.Nome = "S2190"
                                evento.Descricao = "Registro Preliminar de Trabalhador"
                                evento.IniValid = ""
                                evento.Grupo = CInt(New Utils().GetGrupo(evento.Nome))
                                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtAdmPrelim/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                                evento.XSD = Utils.eventoXml(evento.Nome)
                                evento.Protocolo = eSocial.Protocolo
                                evento.XmlRetorno = eSocial.mensagemProcessamento
                                evento.IDOperacao = eSocial.IDOperacao
                                evento.SituacaoEnvio = "Rejeitado"
                                evento.idTipoRetorno = TipoRetorno.REJEITADOS
                                evento.NumeroRecibo = eSocial.numeroRecibo
                                evento.Observacao = trabalhador.IDTrabalhador & " - " & trabalhador.Cpf & " - " & trabalhador.nmTrab
                                evento.Id = eSocial.IdESocial
                                retorno.Add(evento)
                            ElseIf eSocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                                Dim evento As New Evento
                                evento.Nome = "S2190"
                                evento.Descricao = "Registro Preliminar de Trabalhador"
                                evento.IniValid = ""
                                evento.Grupo = CInt(New Utils().GetGrupo(evento.Nome))
                                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtAdmPrelim/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                                evento.XSD = Utils.eventoXml(evento.Nome)
                                evento.Protocolo = eSocial.Protocolo
                                evento.XmlRetorno = eSocial.mensagemProcessamento
                                evento.IDOperacao = eSocial.IDOperacao
                                evento.SituacaoEnvio = "Aguardando Processamento"
                                evento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                                evento.NumeroRecibo = eSocial.numeroRecibo
                                evento.Observacao = trabalhador.IDTrabalhador & " - " & trabalhador.Cpf & " - " & trabalhador.nmTrab
                                evento.Id = eSocial.IdESocial
                                retorno.Add(evento)
                            End If

                        End If
                    End If
                Next

                ' Where builds a new list, and the parameter is only a local reference, so the
                ' caller's list is unchanged. Success and awaiting rows are kept, but only
                ' awaiting ones are added below.
                listESocial = listESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList()
                For Each lote In listESocial
                    Dim qteList As Integer = (From c In listFolha
                                                 Where c.IDTrabalhador = lote.IDTrabalhador Select c).Count()
                    ' A stored row awaiting a result whose worker has left the payroll list is
                    ' shown from the stored data alone, so it stays visible. A successful row in
                    ' this situation is not shown.
                    If qteList = 0 Then
                        If lote.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            Dim evento As New Evento
                            evento.Nome = "S2190"
                            evento.Descricao = "Registro Preliminar de Trabalhador"
                            evento.IniValid = ""
                            evento.Grupo = CInt(New Utils().GetGrupo(evento.Nome))
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtAdmPrelim/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = lote.Protocolo
                            evento.XmlRetorno = lote.mensagemProcessamento
                            evento.IDOperacao = lote.IDOperacao
                            evento.SituacaoEnvio = "Aguardando Processamento"
                            evento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            evento.NumeroRecibo = lote.numeroRecibo
                            evento.Observacao = lote.IDTrabalhador & " - " & lote.Cpf & " - " & lote.nmTrab
                            evento.Id = lote.IdESocial
                            retorno.Add(evento)
                        End If
                    End If
                Next
            End If

            Return retorno
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Returns an empty list rather than Nothing, unlike the List methods.
            Return New List(Of Evento)
        End Try

    End Function

    ''' <summary>
    ''' Deletes every S2190 row with tpAmb 2, whatever [Shared].TipoAmbiente is, with no filter by
    ''' worker. Returns True when at least one row was deleted and False when none were or an error
    ''' occurred.
    ''' </summary>
    Public Function LimpaBase() As Boolean
        Try
            Using dbESocial As SqlConnection = New Connection().bancoESocial
                Dim query As String = "delete from S2190 where tpAmb = 2"
                Dim retorno As Boolean = dbESocial.Execute(query)

                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the row with the given idEsocial. No match gives Nothing. More than one match makes
    ''' SingleOrDefault throw, and after the message box that also gives Nothing.
    ''' </summary>
    Public Function GetIdesocial(ByVal idEsocial As String) As S2190Mapping
        Try
            Using dbESocial As SqlConnection = New Connection().bancoESocial
                Dim query As String = "select * from s2190 where idEsocial = @idEsocial;"
                Dim retorno As S2190Mapping = dbESocial.Query(Of S2190Mapping)(query, New With {
                        .idEsocial = idEsocial
                    }).SingleOrDefault
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads IDOperacao of the row for this worker at exactly this dataHora. mostraGridS2190 passes
    ''' values taken from a row it already holds, so a match is expected. SingleOrDefault on Integer
    ''' gives 0 when no row matches, and two rows with the same worker and time throw and are
    ''' caught, which also gives 0.
    ''' </summary>
    Public Function RetornaIDOperacao(IDTrabalhador As Integer, DataHora As DateTime) As Integer
        Try
            Using bancoESocial As SqlConnection = New Connection().bancoESocial
                Dim querySelect As String = "SELECT IDOperacao FROM S2190 WHERE IDTrabalhador = @IDTrabalhador AND dataHora = @dataHora"
                Dim retornoSelect As Integer = bancoESocial.Query(Of Integer)(querySelect,
                                                                              New With {
                                                                              .IDTrabalhador = IDTrabalhador,
                                                                              .dataHora = DataHora
                                                                              }).SingleOrDefault

                Return retornoSelect
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return 0
        End Try
    End Function

End Class
