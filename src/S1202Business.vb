' Builds, stores and updates S1202 event records in SQL Server through Dapper. Get returns one
' S1202Mapping filled with fixed sample values and a nested tree of dmDev entries, establishments,
' remuneration entries and rubric items. Insert walks that same tree from the header down and
' writes one row per node inside one transaction, linking each child row to the header through
' IdESocial. UpdateEventoProcessado is called afterwards with the processing result for an
' IdESocial. It records the return status and, on success, the receipt number, and it marks as
' excluded the row whose numeroRecibo equals the event's nrRecibo.
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S1202Business

#Region "GET"
    ''' <summary>
    ''' Returns a one-element list whose event is built in memory from literals, so its output is
    ''' the same on every call. Any exception, including one from creating the connection, makes it
    ''' return Nothing instead of an empty list, so callers must check for Nothing.
    ''' </summary>
    Public Function [Get]() As List(Of S1202Mapping)
        Try
            Using New Connection().banco

                Dim lista = New List(Of S1202Mapping)

                ' Header fields. Dates and periods are plain strings in yyyy-MM or yyyy-MM-dd
                ' form, not Date values.
                Dim obj As New S1202Mapping
                obj.indRetif = 1
                obj.indApuracao = "1"
                obj.nrRecibo = "1.2.0000000000027270789"
                obj.perApur = "2018-01"
                obj.tpAmb = 1
                obj.procEmi = 1
                obj.verProc = "1.0"
                obj.tpInsc = 1
                obj.nrInsc = "57521517000143"
                obj.cpf = "25707776095"
                obj.nmTrab = "João"
                obj.dtNascto = "2020-01-01"
                obj.cnpjOrgaoAnt = "19862001000173"
                obj.matricAnt = "45671234841232484212"
                obj.dtExercicio = "2021-01-01"
                obj.observacao = "Teste obs"

                Dim listDmDev = New List(Of S1202DmDev)

                ' The four nested loops give 4 dmDev × 3 establishments × 4 remuneration entries ×
                ' 5 items, which is 240 rubric items in the tree that Insert would write.
                For i = 0 To 3
                    Dim dmDev = New S1202DmDev()
                    dmDev.ideDmDev = "a"
                    dmDev.codCateg = 123
                    Dim lInfoPerApur = New List(Of S1202InfoPerApurIdeEstab)
                    Dim lInfoPerAnt As List(Of S1202InfoPerAntIdePeriodo)

                    ' Each establishment gets its own new list of remuneration entries, so no list
                    ' instance is shared between branches of the tree.
                    For j = 0 To 2
                        Dim infoPerApurIdeEstab = New S1202InfoPerApurIdeEstab()
                        infoPerApurIdeEstab.tpInsc = 1
                        infoPerApurIdeEstab.nrInsc = "10648404000140"

                        Dim lInfoPerApurRenumPerApur = New List(Of S1202InfoPerApurRenumPerApur)

                        For k = 0 To 3
                            Dim infoPerApurRenumPerApur = New S1202InfoPerApurRenumPerApur()
                            infoPerApurRenumPerApur.matricula = "1sd2fd21f"
                            Dim lInfoPerApurItensRemun = New List(Of S1202InfoPerApurItensRemun)

                            For l = 0 To 4
                                Dim infoPerApurItensRemun = New S1202InfoPerApurItensRemun()
                                infoPerApurItensRemun.codRubr = "1asdfasdf"
                                infoPerApurItensRemun.ideTabRubr = "12345678"
                                ' Quantities and amounts are strings that use a comma as the
                                ' decimal separator ("15,36"). They are passed to the database as
                                ' text without being parsed.
                                infoPerApurItensRemun.qtdRubr = "15,36"
                                infoPerApurItensRemun.fatorRubr = "15,21"
                                infoPerApurItensRemun.vrRubr = "25,21"
                                infoPerApurItensRemun.indApurIR = 1
                                lInfoPerApurItensRemun.Add(infoPerApurItensRemun)
                            Next

                            infoPerApurRenumPerApur.listaInfoPerApurItensRemun = lInfoPerApurItensRemun
                            lInfoPerApurRenumPerApur.Add(infoPerApurRenumPerApur)
                        Next

                        infoPerApurIdeEstab.listaInfoPerApurRemunPerApur = lInfoPerApurRenumPerApur
                        lInfoPerApur.Add(infoPerApurIdeEstab)
                    Next

                    dmDev.remunOrgSuc = "S"
                    dmDev.listaInfoPerApur = lInfoPerApur
                    ' Previous-period data for each dmDev: 3 periods, each with 4 establishments,
                    ' each with 3 remuneration entries of 3 items. That is 108 items per dmDev.
                    lInfoPerAnt = New List(Of S1202InfoPerAntIdePeriodo)

                    For j = 0 To 2
                        Dim infoPerAntPeriodo = New S1202InfoPerAntIdePeriodo
                        infoPerAntPeriodo.perRef = "2020-01"
                        Dim lInfoPerAntIdeEstab = New List(Of S1202InfoPerAntIdeEstab)

                        For k = 0 To 3
                            Dim infoPerAntIdeEstab = New S1202InfoPerAntIdeEstab
                            infoPerAntIdeEstab.tpInsc = 1
                            infoPerAntIdeEstab.nrInsc = "02500127000103"
                            Dim lInfoPerAntRemunPerAnt = New List(Of S1202InfoPerAntRemunPerAnt)

                            For l = 0 To 2
                                Dim infoPerAntRemunPerAnt = New S1202InfoPerAntRemunPerAnt
                                infoPerAntRemunPerAnt.matricula = "12333213"
                                Dim lInfoPerAntItensRenum = New List(Of S1202InfoPerAntItensRenum)

                                For m = 0 To 2
                                    'Lista de rubricas
                                    Dim infoPerAntItensRenum = New S1202InfoPerAntItensRenum
                                    infoPerAntItensRenum.codRubr = "qweqwe"
                                    infoPerAntItensRenum.ideTabRubr = "12345678"
                                    infoPerAntItensRenum.qtdRubr = "12,36"
                                    infoPerAntItensRenum.fatorRubr = "15,21"
                                    infoPerAntItensRenum.vrRubr = "48,21"
                                    infoPerAntItensRenum.indApurIR = 1
                                    lInfoPerAntItensRenum.Add(infoPerAntItensRenum)
                                Next

                                infoPerAntRemunPerAnt.listaInfoPerAntItensRemun = lInfoPerAntItensRenum
                                lInfoPerAntRemunPerAnt.Add(infoPerAntRemunPerAnt)
                            Next

                            infoPerAntIdeEstab.listaInfoPerAntRenumPerAnt = lInfoPerAntRemunPerAnt
                            lInfoPerAntIdeEstab.Add(infoPerAntIdeEstab)
                        Next

                        infoPerAntPeriodo.listaInfoPerAnt_IdeEstab = lInfoPerAntIdeEstab
                        lInfoPerAnt.Add(infoPerAntPeriodo)
                    Next
                    listDmDev.Add(dmDev)
                Next
                obj.listaDmDev = listDmDev
                lista.Add(obj)

                Dim nomeAlfanumerico As String = ""
                Return lista

            End Using
        Catch ex As Exception
            ' The caller cannot tell a failure from an event with no data; both come back as
            ' Nothing.
            Return Nothing
        End Try
    End Function
#End Region

#Region "INSERT"
	''' <summary>
	''' Saves the event and its nested rows on one connection, header first, in one transaction,
	''' so an error partway rolls back the rows already inserted. The return value reflects
	''' only the header insert. Child insert results are ignored.
	''' </summary>
	Public Function Insert(s1202 As S1202Mapping, IDTipoRetorno As Integer) As Boolean
        Try
            Using contexto As SqlConnection = New Connection().bancoESocial
                ' Opens the connection only when it is closed, because BeginTransaction needs an
                ' open connection.
                If contexto.State = ConnectionState.Closed Then contexto.Open()
                Using tran = contexto.BeginTransaction()

                ' excluido is always written as 0 here. UpdateEventoProcessado may later set it to
                ' 1 when a later event's nrRecibo refers to this row's receipt.
                Dim sSQL As String = "INSERT INTO S1202( idESocial, protocolo, retornoProcessamento, mensagemProcessamento, dataHora, usuario, maquina, IDTipoRetorno, IDOperacao, numeroRecibo, indRetif, nrRecibo, indApuracao, perApur, cpf, nmTrab, dtNascto, cnpjOrgaoAnt, matricAnt, dtExercicio, observacao, tpAmb, procEmi, verProc, excluido, nome, tpInsc, nrInsc) " & _
                                     "VALUES ( @idESocial, @protocolo, @retornoProcessamento, @mensagemProcessamento, @dataHora, @usuario, @maquina, @IDTipoRetornoEvento, @IDOperacao, @numeroRecibo, @indRetif, @nrRecibo, @indApuracao, @perApur, @cpf, @nmTrab, " & _
                                     "@dtNascto, @cnpjOrgaoAnt, @matricAnt, @dtExercicio, @observacao, @tpAmb, @procEmi, @verProc, 0, @nome, @tpInsc, @nrInsc)"

                ' DynamicParameters built from the object turns its public properties into SQL
                ' parameters. Every @name in the SQL must match one of those properties or a value
                ' added with Add, or the command fails and the whole transaction rolls back.
                Dim parametrosS1202 As New DynamicParameters(s1202)
                parametrosS1202.Add("IDTipoRetornoEvento", IDTipoRetorno)
                ' x is True when the header insert affected at least one row. It is computed
                ' before any child insert runs.
                Dim x As Boolean = contexto.Execute(sSQL, parametrosS1202, tran) > 0

                ' listaDmDev, listaInfoPerApur and listaInfoPerApurItensRemun are iterated without
                ' a Nothing check. If any of them is Nothing, For Each throws, nothing is
                ' committed, and the method returns False.
                For Each objDmDev As S1202DmDev In s1202.listaDmDev
                    Dim sSQL3 As String = "INSERT INTO S1202DmDev( idEsocial, ideDmDev, codCateg, remunOrgSuc, cpf, dtPgto) " & _
                        "VALUES (@idESocialEvento, @ideDmDev, @codCateg, @remunOrgSuc, @cpf, @dtPgto);"

                    Dim parametrosDmDev As New DynamicParameters(objDmDev)
                    ' Each child row gets the header's IdESocial as idESocialEvento, or an empty
                    ' string when IdESocial is Nothing. This lets later queries join the rows back
                    ' to their header.
                    parametrosDmDev.Add("idESocialEvento", If(s1202.IdESocial, ""))
                    contexto.Execute(sSQL3, parametrosDmDev, tran)

                    If Not IsNothing(objDmDev) Then

                        For Each infoPerApuIdeEstab As S1202InfoPerApurIdeEstab In objDmDev.listaInfoPerApur

                            ' @cpf and @IdeDmDev are taken from the establishment object itself,
                            ' so these values must be set on each node before Insert is called.
                            Dim sSQL1202InfoPerIdeEstab As String = "INSERT INTO S1202InfoPerIdeEstab( idesocial, tpInsc, nrInsc, cpf, IdeDmDev) " & _
                                "VALUES (@idESocialEvento, @tpInsc, @nrInsc, @cpf, @IdeDmDev);"

                            Dim parametrosIdeEstab As New DynamicParameters(infoPerApuIdeEstab)
                            parametrosIdeEstab.Add("idESocialEvento", If(s1202.IdESocial, ""))
                            contexto.Execute(sSQL1202InfoPerIdeEstab, parametrosIdeEstab, tran)

                            ' This is the only child list that is checked for Nothing; an
                            ' establishment without remuneration entries is stored on its own.
                            If Not IsNothing(infoPerApuIdeEstab.listaInfoPerApurRemunPerApur) Then
                                For Each infoRemunPerApur As S1202InfoPerApurRenumPerApur In infoPerApuIdeEstab.listaInfoPerApurRemunPerApur
                                    Dim sSQL4 As String = "INSERT INTO S1202InfoPerApurRenumPerApur( idEsocial, matricula, IDTrabalhador, ideDmDev) " & _
                                        "VALUES (@idESocialEvento, @matricula, @IDTrabalhador, @ideDmDev); "
                                    Dim parametrosRemunPerApur As New DynamicParameters(infoRemunPerApur)
                                    parametrosRemunPerApur.Add("idESocialEvento", If(s1202.IdESocial, ""))
                                    contexto.Execute(sSQL4, parametrosRemunPerApur, tran)

                                    If Not IsNothing(infoRemunPerApur) Then
                                        For Each infoItensRemun As S1202InfoPerApurItensRemun In infoRemunPerApur.listaInfoPerApurItensRemun

                                            Dim sSQL5 As String = "INSERT INTO S1202InfoPerApurItensRemun( idEsocial, codRubr, ideTabRubr, qtdRubr, fatorRubr, vrRubr, indApurIR, ideDmDev) " & _
                                                "VALUES ( @idESocialEvento, @codRubr, @ideTabRubr, @qtdRubr, @fatorRubr, @vrRubr, @indApurIR, @ideDmDev) "
                                            Dim parametrosItensRemun As New DynamicParameters(infoItensRemun)
                                            parametrosItensRemun.Add("idESocialEvento", If(s1202.IdESocial, ""))
                                            contexto.Execute(sSQL5, parametrosItensRemun, tran)

                                        Next
                                    End If

                                Next
                            End If

                        Next

                    End If

                Next

                ' Commit runs only after every nested insert has succeeded. Any exception before
                ' this point leaves the transaction uncommitted, and disposing it rolls the work
                ' back.
                tran.Commit()
                Return x

                End Using
            End Using
        Catch ex As Exception
            ' The error is shown in a modal message box before returning False, so this path
            ' blocks a caller that has no user interface until the box is closed.
            MsgBox(ex.ToString)
            Return False
        End Try
	End Function
#End Region

#Region "UpdateEventoProcessado"
    ''' <summary>
    ''' Records the outcome of processing the event identified by IdESocial. It does not use a
    ''' transaction, so the excluido flag and the status update are committed separately.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using contexto As SqlConnection = New Connection().bancoESocial

                ' On success it also handles the rectified record and stores the receipt number.
                ' On failure only the status fields change, and any earlier numeroRecibo is kept.
                If retornoProcessamento Then
                    Dim sTxt As String = "Select * from S1202 where idesocial = @idEsocial"
                    ' SingleOrDefault returns Nothing when no row matches and throws when more
                    ' than one row matches; a throw ends in the catch block and a False result.
                    Dim obj As S1202Mapping = contexto.Query(Of S1202Mapping)(sTxt, New With {.idEsocial = IdESocial}).SingleOrDefault()

                    If Not IsNothing(obj) Then
                        ' A non-empty nrRecibo on this row is taken as the receipt of an earlier
                        ' event. That earlier row is found by its own numeroRecibo column.
                        If Not String.IsNullOrEmpty(obj.nrRecibo) Then
                            Dim sTxt2 As String = "Select * from S1202 where numeroRecibo = @numRec"
                            Dim objRec As S1202Mapping = contexto.Query(Of S1202Mapping)(sTxt2, New With {.numRec = obj.nrRecibo}).SingleOrDefault()

                            If Not IsNothing(objRec) Then
                                Dim sTxt3 As String = "update S1202 set excluido = 1 where idEsocial = @idAux"
                                ' The earlier row is kept but flagged with excluido = 1. For
                                ' example, if this event has nrRecibo "R" and another row has
                                ' numeroRecibo "R", that other row is flagged.
                                contexto.Execute(sTxt3, New With {.idAux = objRec.IdESocial})
                            End If
                        End If
                    End If

                    ' The flagging above happens before this update, so it stays in effect even if
                    ' this statement fails.
                    Dim sSQL1 As String = "UPDATE S1202 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, " &
                       "numeroRecibo = @numeroRecibo " &
                       "WHERE IdESocial = @IdESocial"
                    Dim x As Integer = contexto.Execute(sSQL1, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .numeroRecibo = numeroRecibo, .IdESocial = IdESocial})
                    ' True is returned whether or not any row matched IdESocial. Only an exception
                    ' produces False.
                    Return True
                Else
                    Dim sSQL1 As String = "UPDATE S1202 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno " &
                       "WHERE IdESocial = @IdESocial"
                    Dim x As Integer = contexto.Execute(sSQL1, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .IdESocial = IdESocial})
                    Return True
                End If
            End Using
        Catch ex As Exception
            ' As in Insert, errors appear in a message box, here with the Critical icon, and the
            ' caller receives False.
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region

End Class
