' Builds, stores, updates and lists S2299 event records held as S2299Mapping objects with nested
' child collections, using Dapper over connections obtained from Connection. Get assembles one
' populated event in memory from literal values. Insert writes an event and its DmDev, InfoPerApur
' establishment, verba and RemunOutrEmpr children inside one transaction, stamping each child row
' with the parent's IdESocial. UpdateEventoProcessado then records the processing result against
' that same IdESocial, and ListESocial reads back the newest row per worker for the configured
' environment.
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S2299Business

    ''' <summary>
    ''' Returns a one-element list holding a single S2299Mapping built from literals, or Nothing if
    ''' anything throws. Each nested loop runs for 0 and 1, so the event gets 2 observations and 2
    ''' DmDev entries. Each DmDev gets 2 establishments and each establishment gets 2 verbas, giving
    ''' 8 DetVerbas in all.
    ''' </summary>
    Public Function [Get]() As List(Of S2299Mapping)
        Try
            Using e = New Connection().banco
                Dim s2299List As New List(Of S2299Mapping)
                Dim s2299 As New S2299Mapping
                s2299.indRetif = 1
                s2299.nrRecibo = ""
                s2299.tpAmb = 2
                s2299.procEmi = 1
                ' verProc is the only header value that is not a literal; it comes from the shared
                ' application version setting.
                s2299.verProc = [Shared].VersaoAplicativoEsocial
                s2299.tpInsc = 1
                s2299.nrInsc = "12345678"

                s2299.cpf = "12345678909"
                s2299.matricula = "1234567"
                s2299.mtvDeslig = "01"
                s2299.dtDeslig = "2017-09-05"
                s2299.indPagtoAPI = "N"
                s2299.pensAlim = 0
                s2299.percAliment = 30
                s2299.vrAlim = 35.05D

                Dim ob As S2299Observacoes
                Dim lisObs As New List(Of S2299Observacoes)
                For i = 0 To 1
                    ob = New S2299Observacoes
                    ' Concatenating the loop index gives "Teste 0" and "Teste 1", so the two
                    ' observations differ only by that suffix.
                    ob.observacao = "Teste " & i
                    lisObs.Add(ob)
                Next
                Dim lp As S2299DmDev
                Dim lpList As New List(Of S2299DmDev)
                For j = 0 To 1
                    lp = New S2299DmDev
                    lp.ideDmDev = "Teste aaaa " & j
                    Dim ie As S2299InfoPerApur_IdeEstabLot
                    Dim ieList As New List(Of S2299InfoPerApur_IdeEstabLot)

                    ' ieList is created fresh inside the DmDev loop, so each DmDev owns its own
                    ' establishments rather than sharing one list.
                    For k = 0 To 1
                        ie = New S2299InfoPerApur_IdeEstabLot
                        ie.tpInsc = 1
                        ie.nrInsc = "111212121212"
                        ie.codLotacao = "12122121"
                        Dim dv As S2299InfoPerApur_DetVerbas
                        Dim dvList As New List(Of S2299InfoPerApur_DetVerbas)
                        For l = 0 To 1
                            dv = New S2299InfoPerApur_DetVerbas
                            dv.codRubr = "3213132131"
                            dv.ideTabRubr = "2122"
                            dv.vrRubr = 12
                            dvList.Add(dv)
                        Next
                        Dim lOPERADORA As S2299InfoPerApur_DetOper
                        Dim listDETOPERADORA As New List(Of S2299InfoPerApur_DetOper)
                        For mi = 0 To 1
                            lOPERADORA = New S2299InfoPerApur_DetOper
                            lOPERADORA.cnpjOper = "11222333000181"
                            lOPERADORA.regANS = "abcdef"
                            lOPERADORA.vrPgTit = 50.35D

                            Dim lPLANO As S2299DetPlano
                            Dim listPLANO As New List(Of S2299DetPlano)
                            For ni = 0 To 1
                                lPLANO = New S2299DetPlano
                                lPLANO.tpDep = "01"
                                lPLANO.nmDep = "nome depependte " & ni
                                lPLANO.dtNascto = "2000-01-02"
                                lPLANO.vlrPgDep = 220.52D
                                listPLANO.Add(lPLANO)
                            Next
                            lOPERADORA.listaDetPlano = listPLANO
                            listDETOPERADORA.Add(lOPERADORA)
                        Next

                        ie.grauExp = 1
                        ie.indSimples = 1
                        ' Only the verba list is attached to the establishment here, and that is
                        ' the list Insert later walks under InfoPerApur.
                        ie.listaDetVerbas = dvList
                        ieList.Add(ie)
                    Next
                    Dim aj As S2299IdeAdc
                    Dim ajList As New List(Of S2299IdeAdc)
                    For ds = 0 To 1
                        aj = New S2299IdeAdc
                        aj.dtAcConv = "2018-01-01"
                        aj.tpAcConv = "A"
                        aj.dsc = "Teste adc"
                        Dim pr As S2299IdePeriodo
                        Dim prList As New List(Of S2299IdePeriodo)
                        For fe = 0 To 1
                            pr = New S2299IdePeriodo
                            pr.perRef = "2018-01"
                            Dim iea As S2299InfoPerAnt_IdeEstabLot
                            Dim ieaList As New List(Of S2299InfoPerAnt_IdeEstabLot)
                            For ig = 0 To 1
                                iea = New S2299InfoPerAnt_IdeEstabLot
                                iea.tpInsc = 1
                                iea.nrInsc = "11444777000161"
                                iea.codLotacao = "1111111"
                                Dim dva As S2299InfoPerAnt_DetVerbas
                                Dim dvaList As New List(Of S2299InfoPerAnt_DetVerbas)
                                For lf = 0 To 1
                                    dva = New S2299InfoPerAnt_DetVerbas
                                    dva.codRubr = "111111"
                                    dva.ideTabRubr = "11111111"
                                    dva.qtdRubr = 22
                                    dva.fatorRubr = 111
                                    dva.vrRubr = 1
                                    dva.indApurIR = 1
                                    dvaList.Add(dva)
                                Next
                                iea.grauExp = 1
                                iea.indSimples = 1
                                iea.listaInfoPerAnt_DetVerbas = dvaList
                                ieaList.Add(iea)
                            Next
                            pr.listaInfoPerAnt_IdeEstabLot = ieaList
                            prList.Add(pr)
                        Next
                        aj.listaIdePeriodo = prList

                        ajList.Add(aj)

                    Next

                    ' The DmDev receives its establishment list after the additional-agreement
                    ' loop finishes; these are the same objects filled in the k loop.
                    lp.listaInfoPerApur_IdeEstabLot = ieList
                    lpList.Add(lp)
                Next
                ' The child collections are assigned last, once all nesting is complete, and then
                ' the single event is wrapped in the returned list.
                s2299.listaDmDev = lpList
                s2299.listaObservacoes = lisObs
                s2299List.Add(s2299)
                Return s2299List
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the event row first and then its child rows, each with its own statement. One
    ''' transaction wraps them. If a later insert throws, the rows already written are rolled
    ''' back and the method returns False.
    ''' </summary>
    Public Function Insert(s2299 As S2299Mapping, IDTipoRetorno As Integer) As Boolean
        Try
            Using e = New Connection().bancoESocial
                ' BeginTransaction needs an open connection, so the connection is opened here only
                ' if it arrives closed.
                If e.State = ConnectionState.Closed Then e.Open()
                Using tran = e.BeginTransaction()
                Dim retorno As Boolean

                'Insere a parte principal do S2299
                Dim querySTR As String = "INSERT INTO S2299(" &
                    " idESocial, protocolo, retornoProcessamento, mensagemProcessamento, dataHora," &
                    " usuario, maquina, IDTipoRetorno, IDOperacao, numeroRecibo, Cpf," &
                    " matricula, mtvDeslig, dtDeslig, dtAvPrv, indPagtoAPI," &
                    " dtProjFimAPI, pensAlim, percAliment, vrAlim, nrProcTrab," &
                    " tpInsc_vinc, nrInsc_vinc, cpfSubstituto, dtNascto, novoCPF," &
                    " nrProcJud, dtFimQuar, IDTrabalhador, tpAmb, excluido, nmTrab, versaoEsocial, verProc, nrRecibo, tpInsc, nrInsc, indRetif, procEmi) " &
                    "VALUES ( " &
                    "@idESocial, @protocolo, @retornoProcessamento, @mensagemProcessamento, @dataHora, " &
                    "@usuario, @maquina, " & IDTipoRetorno & ", @IDOperacao, @numeroRecibo, @Cpf, " &
                    "@matricula, @mtvDeslig, @dtDeslig, @dtAvPrv, @indPagtoAPI, " &
                    "@dtProjFimAPI, @pensAlim, @percAliment, @vrAlim, @nrProcTrab, " &
                    "@tpInsc_vinc, @nrInsc_vinc, @cpfSubstituto, @dtNascto, @novoCPF, " &
                    "@nrProcJud, @dtFimQuar, @IDTrabalhador, @tpAmb, 0, @nmTrab, " &
                    "@versaoEsocial, @verProc, @nrRecibo, @tpInsc, @nrInsc, @indRetif, @procEmi)"
                ' IDTipoRetorno is placed into the SQL text itself, while every other value binds
                ' by name from s2299's properties, and excluido is always written as 0. Dapper's
                ' Execute returns the affected-row count. Assigning that count to a Boolean turns
                ' any nonzero count into True, and this is the value the method finally returns.
                retorno = e.Execute(querySTR, s2299, tran)

                ' A Nothing child list is skipped, and an empty list simply inserts nothing.
                If Not IsNothing(s2299.listaDmDev) Then
                    For Each itemDmDev As S2299DmDev In s2299.listaDmDev
                        'Monta e Insere DmDev
                        Dim querySTRDmDev As String = "INSERT INTO S2299DmDev(" &
                                " idESocial, ideDmDev, IDTrabalhador, dtPgto) " &
                                "VALUES (@idESocial, @ideDmDev, @IDTrabalhador, @dtPgto);"
                        ' The DmDev object's own properties fill ideDmDev, IDTrabalhador and
                        ' dtPgto. idESocial is added from the parent so the row carries the key of
                        ' the event inserted above.
                        Dim parametrosDmDev As New DynamicParameters(itemDmDev)
                        parametrosDmDev.Add("idESocial", s2299.IdESocial)
                        e.Execute(querySTRDmDev, parametrosDmDev, tran)

                        ' For establishment rows, ideDmDev and IDTrabalhador are read from the
                        ' establishment object itself; they are not copied down from the enclosing
                        ' DmDev.
                        If Not IsNothing(itemDmDev.listaInfoPerApur_IdeEstabLot) Then
                            For Each itemIdeEstabLot As S2299InfoPerApur_IdeEstabLot In itemDmDev.listaInfoPerApur_IdeEstabLot
                                Dim querySTR_IdeEstabLot As String = "INSERT INTO S2299InfoPerApurIdeEstabLot( " &
                                    "idESocial, IDTrabalhador, ideDmDev, tpInsc, nrInsc, codLotacao, grauExp, indSimples) " &
                                    "VALUES ( @idESocial, @IDTrabalhador, @ideDmDev, @tpInsc, @nrInsc, @codLotacao, @grauExp, @indSimples)"
                                Dim parametrosIdeEstabLot As New DynamicParameters(itemIdeEstabLot)
                                parametrosIdeEstabLot.Add("idESocial", s2299.IdESocial)
                                e.Execute(querySTR_IdeEstabLot, parametrosIdeEstabLot, tran)

                                If Not IsNothing(itemIdeEstabLot.listaDetVerbas) Then
                                    For Each itemDetVerbas As S2299InfoPerApur_DetVerbas In itemIdeEstabLot.listaDetVerbas
                                        'Monta e Insere DetVerbas
                                        Dim querySTR_DetVerbas As String = "INSERT INTO S2299InfoPerApurDetVerbas(" &
                                            " idESocial, IDTrabalhador, ideDmDev, codRubr, ideTabRubr, qtdRubr, fatorRubr, vrRubr, indApurIR) " &
                                            "VALUES (@idESocial, @IDTrabalhador, @ideDmDev, @codRubr, @ideTabRubr, @qtdRubr, @fatorRubr, @vrRubr, @indApurIR );"
                                        ' The same pattern repeats one level deeper, using the
                                        ' verba's own fields plus the parent's idESocial. Verba
                                        ' rows store no establishment columns, so verbas under
                                        ' different establishments of the same DmDev are keyed
                                        ' only by idESocial, IDTrabalhador and ideDmDev.
                                        Dim parametrosDetVerbas As New DynamicParameters(itemDetVerbas)
                                        parametrosDetVerbas.Add("idESocial", s2299.IdESocial)
                                        e.Execute(querySTR_DetVerbas, parametrosDetVerbas, tran)

                                    Next
                                End If


                            Next

                        End If

                    Next
                End If

                ' RemunOutrEmpr rows attach directly to the event, independent of any DmDev, and
                ' are written only after every DmDev branch.
                If Not IsNothing(s2299.listaRemunOutrEmpr) Then
                    For Each item As S2299RemunOutrEmpr In s2299.listaRemunOutrEmpr
                        Dim querySTR_remunOE As String = "INSERT INTO S2299RemunOutrEmpr(" &
                                " idesocial, IDTrabalhador, tpInsc, nrInsc, codCateg, vlrRemunOE) " &
                                "VALUES (@idESocial, @IDTrabalhador, @tpInsc, @nrInsc, @codCateg, @vlrRemunOE)"
                        Dim parametrosRemunOE As New DynamicParameters(item)
                        parametrosRemunOE.Add("idESocial", s2299.IdESocial)
                        e.Execute(querySTR_remunOE, parametrosRemunOE, tran)

                    Next
                End If


                ' Commit is reached only when no insert threw. The child Execute counts are not
                ' checked, so only exceptions stop the commit.
                tran.Commit()
                Return retorno
                End Using
            End Using
        Catch ex As Exception
            ' The full exception text is shown in a message box before False is returned.
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records the processing outcome on the S2299 row whose IdESocial matches. When
    ''' retornoProcessamento is True the receipt number is stored as well; when it is False, the
    ''' existing numeroRecibo is left untouched.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using e = New Connection().bancoESocial
                Dim retorno As Integer

                If retornoProcessamento Then
                    retorno = e.Execute("UPDATE S2299 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial",
                    New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .numeroRecibo = numeroRecibo, .IdESocial = IdESocial})
                Else
                    retorno = e.Execute("UPDATE S2299 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial",
                    New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .IdESocial = IdESocial})
                End If
                ' True means only that the UPDATE ran without throwing. A call whose IdESocial
                ' matches no row still returns True, because the affected count in retorno is not
                ' checked.
                Return True
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the newest S2299 row for each worker in the current environment, or Nothing after
    ''' showing the error in a message box.
    ''' </summary>
    Public Function ListESocial() As List(Of S2299Mapping)
        Try
            Using banco = New Connection().bancoESocial
                Dim lista As List(Of S2299Mapping)
                Dim query As String
                ' The derived table finds, per IDTrabalhador, the latest dataHora among rows whose
                ' tpAmb equals [Shared].TipoAmbiente, and the join keeps the rows with that exact
                ' worker and time. For example, rows for one worker at 09:00 and 11:00 yield only
                ' the 11:00 row, while two rows sharing 11:00 would both be returned.
                query = "SELECT S2299.* FROM S2299 INNER JOIN" &
                         "(SELECT S2299.IDTrabalhador, MAX(datahora) AS datahora " &
                         "FROM S2299 WHERE tpAmb = " & [Shared].TipoAmbiente &
                         " GROUP BY IDTrabalhador) AS tb1 " &
                         "ON S2299.IDTrabalhador = tb1.IDTrabalhador AND S2299.dataHora = tb1.datahora"

                ' Dapper maps each result column onto the S2299Mapping property of the same name.
                lista = banco.Query(Of S2299Mapping)(query).ToList
                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
