' Builds, stores, updates and lists S2240 records, each a parent S2240Mapping holding a list of
' S2240AgNoc (each with its own S2240EpcEpi list) and a list of S2240RespReg. Get assembles one
' fixed sample record in memory without touching the database. Insert writes the parent row and
' then every child row inside one transaction on the bancoESocial connection.
' UpdateEventoProcessado later stamps a processing result onto rows matched by IdESocial.
' ListESocial reads back the newest parent row per worker and risk for the current environment.
Imports System.Data.SqlClient
Imports BraleLio.S2240Mapping
Imports Dapper

Partial Public Class S2240Business
    ''' <summary>
    ''' Returns a one-element list holding a hard-coded record: two agents, each with three EPC/EPI
    ''' entries, and three responsible registrations. The conn.banco connection is disposed when the
    ''' Using block ends, but no query runs against it.
    ''' </summary>
    Function [Get]() As List(Of S2240Mapping)
        Try
            Dim conn = New Connection()
            Using conn.banco
                Dim list As New List(Of S2240Mapping)
                Dim map As New S2240Mapping
                Dim list_AgNoc As New List(Of S2240AgNoc)
                Dim list_RespReg As New List(Of S2240RespReg)

                ' Every value below is a literal, so each call yields an identical record whatever
                ' the database holds.
                map.indRetif = 1
                map.nrRecibo = "1.2.0000000000027270789"
                map.tpAmb = 2
                map.procEmi = 1
                map.verProc = VersaoAplicativoEsocial
                map.tpInsc = 1
                map.nrInsc = "08187168"
                map.cpf = "09336990362"
                map.matricula = "1234567"
                map.codCateg = 101
                map.dtIniCondicao = "2018-12-05"
                map.localAmb = 1
                map.dscSetor = "teste"
                map.dscAtivDes = "teste de atividade"
                map.infoAmb_tpInsc = 1
                map.infoAmb_nrInsc = "92936945000138"

                ' VB ranges include both ends, so 0 To 1 runs twice and produces two S2240AgNoc
                ' items.
                For i As Integer = 0 To 1
                    Dim agNoc As New S2240AgNoc
                    agNoc.codAgNoc = "15.36.325"
                    agNoc.dscAgNoc = "ola dte"
                    agNoc.tpAval = 1
                    agNoc.intConc = "15,36"
                    agNoc.limTol = "154,36"
                    agNoc.unMed = 1
                    agNoc.tecMedicao = "Aoldsf"
                    agNoc.utilizEPC = 1
                    agNoc.utilizEPI = 1
                    agNoc.medProtecao = "S"
                    agNoc.condFuncto = "S"
                    agNoc.usoInint = "S"
                    agNoc.przValid = "S"
                    agNoc.periodicTroca = "S"
                    agNoc.higienizacao = "S"
                    agNoc.eficEpc = "S"

                    ' A new list is created for each agent, so each S2240AgNoc owns its three
                    ' S2240EpcEpi items. Creating it once outside the outer loop would give both
                    ' agents one shared list of six.
                    Dim list_EpcEpi As New List(Of S2240EpcEpi)
                    ' 0 To 2 runs three times, so each agent gets three identical EPC/EPI entries.
                    For ix As Integer = 0 To 2
                        Dim EpcEpi As New S2240EpcEpi
                        EpcEpi.docAval = "asd1f"
                        EpcEpi.dscEPI = "1f1fd"
                        list_EpcEpi.Add(EpcEpi)
                    Next

                    agNoc.listaEpcEpi = list_EpcEpi

                    list_AgNoc.Add(agNoc)
                Next

                map.listaAgNoc = list_AgNoc

                ' Three identical responsible registrations; with the two agents above, the record
                ' holds 2 agents, 6 EPC/EPI entries and 3 registrations.
                For i As Integer = 0 To 2
                    Dim respReg As New S2240RespReg

                    respReg.cpfResp = "50979817072"
                    respReg.ideOC = 1
                    respReg.dscOC = "asdfasdf"
                    respReg.nrOC = "asda1s2d1a"
                    respReg.ufOC = "SP"

                    list_RespReg.Add(respReg)
                Next

                map.listaRespReg = list_RespReg

                list.Add(map)

                Return list
            End Using
        Catch ex As Exception
            ' Any exception is swallowed here, and the caller receives Nothing instead of a list.
            ' Callers must check for that before iterating.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' No return type is declared, so the result is an Object: True after the commit, or Nothing
    ''' from the Catch. Child rows are written only after the parent row, and only when their lists
    ''' are not Nothing. An empty list simply adds no rows.
    ''' </summary>
    Function Insert(s2240 As S2240Mapping, idTipoRetorno As Integer)
        Try
            Dim conn = New Connection()
            Using conexao = conn.bancoESocial
                ' The connection is opened only when it is closed, because BeginTransaction needs
                ' an open connection. The Using block closes and disposes it afterwards.
                If conexao.State = ConnectionState.Closed Then conexao.Open()
                Using tran = conexao.BeginTransaction()
                ' idTipoRetorno is written into the SQL text as an integer literal through
                ' interpolation, while every other value is bound as a parameter. The excluido
                ' column is always stored as 0 on insert.
                Dim query = $"INSERT INTO S2240(
                                        IdESocial,
                                        Protocolo,
                                        retornoProcessamento,
                                        mensagemProcessamento,
                                        idTipoRetorno,
                                        numeroRecibo,
                                        IDOperacao,
                                        dataHora,
                                        Usuario,
                                        Maquina,
                                        indRetif,
                                        procEmi,
                                        tpInsc,
                                        nrInsc,
                                        tpAmb,
                                        verProc,
                                        versaoEsocial,
                                        excluido,
                                        nrRecibo,
                                        IDTrabalhador,
                                        IDRisco,
                                        Cpf, 
                                        matricula, 
                                        codCateg, 
                                        nmTrab, 
                                        dtIniCondicao, 
                                        localAmb, 
                                        dscSetor, 
                                        infoAmb_tpInsc, 
                                        infoAmb_nrInsc,
                                        dscAtivDes, 
                                        obsCompl) 
                                    VALUES (
                                        @IdESocial,
                                        @Protocolo,
                                        @retornoProcessamento,
                                        @mensagemProcessamento,
                                        {idTipoRetorno},
                                        @numeroRecibo,
                                        @IDOperacao,
                                        @dataHora,
                                        @Usuario,
                                        @Maquina,
                                        @indRetif,
                                        @procEmi,
                                        @tpInsc,
                                        @nrInsc,
                                        @tpAmb,
                                        @verProc,
                                        @versaoEsocial,
                                        0,
                                        @nrRecibo,
                                        @IDTrabalhador,
                                        @IDRisco,
                                        @Cpf,
                                        @matricula,
                                        @codCateg, 
                                        @nmTrab,
                                        @dtIniCondicao,
                                        @localAmb, 
                                        @dscSetor, 
                                        @infoAmb_tpInsc, 
                                        @infoAmb_nrInsc,
                                        @dscAtivDes, 
                                        @obsCompl);"

                ' Dapper binds each @name to the like-named property of s2240. This statement and
                ' the ones below run one by one in one transaction, so a failure partway
                ' rolls back the rows already written.
                Dim resultado = conexao.Execute(query, s2240, tran) > 0

                'INSERT S2240AgNoc
                'INSERT S2240EpcEpi
                If Not IsNothing(s2240.listaAgNoc) Then
                    ' Each agent becomes one S2240ACNoc row, and its EPC/EPI rows are written
                    ' straight after it. A given agent's rows are therefore inserted together, in
                    ' list order.
                    For Each agNoc In s2240.listaAgNoc
                        Dim queryAgNoc = "INSERT INTO S2240ACNoc(
                                                    IdEsocial,
                                                    IDTrabalhador, 
                                                    IDRisco, 
                                                    IDAgNoc, 
                                                    codAgNoc, 
                                                    dscAgNoc, 
                                                    tpAval, 
                                                    intConc, 
                                                    limTol, 
                                                    unMed, 
                                                    tecMedicao, 
                                                    utilizEPC, 
                                                    eficEpc, 
                                                    utilizEPI, 
                                                    eficEpi, 
                                                    medProtecao, 
                                                    condFuncto, 
                                                    usoInint, 
                                                    przValid, 
                                                    periodicTroca, 
                                                    higienizacao) 
                                                VALUES (
                                                    @IdEsocial,
                                                    @IDTrabalhador, 
                                                    @IDRisco, 
                                                    @IDAgNoc, 
                                                    @codAgNoc, 
                                                    @dscAgNoc, 
                                                    @tpAval, 
                                                    @intConc, 
                                                    @limTol, 
                                                    @unMed, 
                                                    @tecMedicao, 
                                                    @utilizEPC, 
                                                    @eficEpc, 
                                                    @utilizEPI, 
                                                    @eficEpi, 
                                                    @medProtecao, 
                                                    @condFuncto, 
                                                    @usoInint, 
                                                    @przValid, 
                                                    @periodicTroca, 
                                                    @higienizacao
                                                );"
                        ' The DynamicParameters template takes its values from agNoc's properties.
                        ' IDTrabalhador, IDRisco and IDAgNoc therefore come from the child object,
                        ' not the parent, so the caller must set them on each child before
                        ' inserting.
                        Dim parametrosAgNoc = New DynamicParameters(agNoc)
                        ' IdEsocial is taken from the parent so every child row carries the same
                        ' key as the S2240 row it belongs to.
                        parametrosAgNoc.Add("IdEsocial", s2240.IdESocial)
                        ' Passing tran is required. A command on a connection with an open
                        ' transaction must be enlisted in it, and passing it also keeps the row
                        ' inside the same commit or rollback.
                        conexao.Execute(queryAgNoc, parametrosAgNoc, tran)
                        ' A Nothing EPC/EPI list is skipped, so an agent can be stored without any
                        ' EPC/EPI rows.
                        If Not IsNothing(agNoc.listaEpcEpi) Then
                            For Each epcEpi In agNoc.listaEpcEpi
                                Dim queryEpcEpi = "INSERT INTO S2240EpcEpi(
                                                            IdEsocial,
                                                            IDTrabalhador, 
                                                            IDRisco, 
                                                            IDAgNoc, 
                                                            IDEpi, 
                                                            docAval, 
                                                            dscEPI) 
                                                        VALUES (
                                                            @IdEsocial,
                                                            @IDTrabalhador, 
                                                            @IDRisco, 
                                                            @IDAgNoc, 
                                                            @IDEpi, 
                                                            @docAval, 
                                                            @dscEPI
                                                        );"
                                ' As with the agent, the IDTrabalhador, IDRisco, IDAgNoc and IDEpi
                                ' values are read from the epcEpi object itself. Only IdEsocial is
                                ' overridden from the parent.
                                Dim parametrosEpcEpi = New DynamicParameters(epcEpi)
                                parametrosEpcEpi.Add("IdEsocial", s2240.IdESocial)
                                conexao.Execute(queryEpcEpi, parametrosEpcEpi, tran)
                            Next
                        End If
                    Next
                End If

                'INSERT S2240RespReg
                If Not IsNothing(s2240.listaRespReg) Then
                    ' Each registration becomes one S2240RespReg row. These are written after all
                    ' agent and EPC/EPI rows.
                    For Each respReg In s2240.listaRespReg
                        Dim queryRespReg = "INSERT INTO S2240RespReg(
                                                IdEsocial,
                                                IDTrabalhador, 
                                                IDRisco, 
                                                cpfResp, 
                                                ideOC, 
                                                dscOC, 
                                                nrOC, 
                                                ufOC) 
                                            VALUES (
                                                @IdEsocial,
                                                @IDTrabalhador, 
                                                @IDRisco,
                                                @cpfResp, 
                                                @ideOC, 
                                                @dscOC, 
                                                @nrOC, 
                                                @ufOC);"

                        ' The template again supplies IDTrabalhador and IDRisco from the
                        ' registration object, while IdEsocial comes from the parent record.
                        Dim parametrosRespReg = New DynamicParameters(respReg)
                        parametrosRespReg.Add("IdEsocial", s2240.IdESocial)
                        conexao.Execute(queryRespReg, parametrosRespReg, tran)

                    Next
                End If
                ' Nothing is made permanent until this commit. If any earlier Execute throws,
                ' control jumps to the Catch without committing, and disposing the transaction
                ' discards the rows already written.
                tran.Commit()
                Return True
                End Using
            End Using
        Catch ex As Exception
            ' Success returns True; a failure shows the full exception text and returns Nothing.
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Stores the outcome of processing for every S2240 row whose IdESocial matches. It returns
    ''' True once the UPDATE runs, even if no row matched, and False with a critical message box on
    ''' any exception.
    ''' </summary>
    Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Dim conn = New Connection()
            Using conexao = conn.bancoESocial
                ' Only the success branch also writes numeroRecibo. On failure, the receipt number
                ' already stored on the row is left untouched.
                If retornoProcessamento Then
                    ' Dapper opens the closed connection for this single command and closes it
                    ' afterwards. The anonymous object's property names must match the @ names in
                    ' the statement.
                    Dim resultado = conexao.Execute("UPDATE S2240 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial", New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .numeroRecibo = numeroRecibo, .IdESocial = IdESocial})

                    Return True
                Else
                    ' This is the same UPDATE without the numeroRecibo column. The numeroRecibo
                    ' argument is ignored in this branch.
                    Dim resultado = conexao.Execute("UPDATE S2240 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial", New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .IdESocial = IdESocial})

                    Return True
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the most recent S2240 row for each worker and risk pair in the current environment.
    ''' On failure, it shows the exception text and returns an empty list rather than Nothing.
    ''' </summary>
    Function ListESocial() As List(Of S2240Mapping)
        Try
            Dim conn = New Connection()
            Using conexao = conn.bancoESocial

                Dim list As New List(Of S2240Mapping)

                ' The inner query finds, per IDTrabalhador and IDRisco with tpAmb equal to
                ' TipoAmbiente, the latest datahora, and the join pulls back the full row with
                ' that timestamp. For example, worker 5 and risk 2 with rows at 10:00 and 11:00
                ' yield only the 11:00 row. Two rows sharing the same latest timestamp would both
                ' be returned.
                Dim query = "SELECT S2240.* FROM S2240 INNER JOIN( SELECT S2240.IDTrabalhador, s2240.IDRisco, MAX( datahora) AS datahora FROM S2240 WHERE tpAmb = " & TipoAmbiente & " GROUP BY IDTrabalhador, IDRisco ) AS tb1 ON S2240.IDTrabalhador = tb1.IDTrabalhador and tb1.IDRisco = S2240.idRisco AND S2240.dataHora = tb1.datahora"

                ' Dapper maps each column to the S2240Mapping property of the same name. Only
                ' S2240 columns are read, and no agent, EPC/EPI or registration rows are queried
                ' here. buffered:=True loads every row before the connection is disposed.
                Dim listaRetorno = conexao.Query(Of S2240Mapping)(query, buffered:=True).ToList
                list = listaRetorno

                Return list

            End Using
        Catch ex As Exception
            ' The failure is reported to the user here, then replaced by an empty list so callers
            ' can iterate the result without a Nothing check.
            MsgBox(ex.ToString())

            Dim nulo As New List(Of S2240Mapping)
            Return nulo
        End Try
    End Function

End Class
