' Reads, writes and lists S5001 records through Dapper on connections supplied by Connection, and
' turns stored rows into Evento entries for display. Insert writes one S5001Mapping and its nested
' child lists in a single transaction on bancoESocial, parent row first. UpdateEventoProcessado
' then records the processing outcome on that row, matched by IdESocial. ListESocial reads back
' the non-excluded rows for the current [Shared].TipoAmbiente, and mostraGridS5001 maps them by
' idTipoRetorno into events. Get returns one record built from fixed values in memory, and every
' method catches its exceptions, shows them in a message box and returns Nothing or False.
Imports Dapper

Partial Public Class S5001Business

    ''' <summary>
    ''' Returns a one-element list holding a record whose every field and child list comes from
    ''' literals, so the same tree is produced on each call. Its shape matches what Insert walks:
    ''' ProcJudTrab, InfoCpCalc and IdeEstabLot at the top, with categories, bases, third-party
    ''' values and reference periods below.
    ''' </summary>
    Public Function [Get]() As List(Of S5001Mapping)
        Try
            ' The connection is disposed when the Using block ends, which also happens on the
            ' Return inside it.
            Using cn = New Connection().banco

                Dim sql As String
                sql = ""

                Dim resultado As New List(Of S5001Mapping)
                Dim categoriaA As New S5001Mapping
                categoriaA.nrRecArqBase = "1.2.0000000000027270789"
                categoriaA.indApuracao = 1
                categoriaA.perApur = "2018-11"
                categoriaA.tpInsc = 1
                categoriaA.nrInsc = "76543210"
                categoriaA.Cpf = "51225146070"
                Dim listaProcJudTrab_ As New List(Of S5001ProcJudTrab)
                ' Each fixed-range loop adds copies with identical values, so the counts come only
                ' from the bounds: 0 To 1 gives 2 items here.
                For j As Integer = 0 To 1
                    Dim informações_Judicial As New S5001ProcJudTrab
                    informações_Judicial.nrProcJud = "01234567890123456789"
                    informações_Judicial.codSusp = "123654"
                    listaProcJudTrab_.Add(informações_Judicial)
                Next
                categoriaA.listaProcJudTrab = listaProcJudTrab_
                Dim listaInfoCpCalc_ As New List(Of S5001InfoCpCalc)
                For cp As Integer = 0 To 1
                    Dim infor As New S5001InfoCpCalc
                    infor.tpCR = 108201
                    infor.vrCpSeg = 10
                    infor.vrDescSeg = 123456789
                    listaInfoCpCalc_.Add(infor)
                Next
                categoriaA.listaInfoCpCalc = listaInfoCpCalc_

                Dim listaIdeEstabLot_ As New List(Of S5001IdeEstabLot)
                ' Two establishments, each given 2 categories below, give 4 InfoCategIncid entries
                ' in the whole record.
                For IdeEstabLot As Integer = 0 To 1
                    Dim Ide_Estab As New S5001IdeEstabLot
                    Ide_Estab.tpInsc = 1
                    Ide_Estab.nrInsc = "12345678901"
                    Ide_Estab.codLotacao = "a3s2d1fa3sd1fa3d1"

                    Dim l_Cat As New List(Of S5001InfoCategIncid)
                    For iCat As Integer = 0 To 1
                        Dim infoCat As New S5001InfoCategIncid
                        infoCat.matricula = "123asd4f5a6d"
                        infoCat.codCateg = 123
                        infoCat.indSimples = 1

                        Dim listaInfoBaseCS1 As New List(Of S5001InfoBaseCS)
                        For iI As Integer = 0 To 1
                            Dim InfoBaseCS As New S5001InfoBaseCS
                            InfoBaseCS.ind13 = 1
                            InfoBaseCS.tpValor = 21
                            InfoBaseCS.valor = 32165497
                            listaInfoBaseCS1.Add(InfoBaseCS)
                        Next
                        infoCat.listaInfoBaseCS = listaInfoBaseCS1
                        Dim listaCalcTerc1 As New List(Of S5001CalcTerc)
                        For iC As Integer = 0 To 1
                            Dim CalcTerc As New S5001CalcTerc
                            CalcTerc.tpCR = 121802
                            CalcTerc.vrCsSegTerc = 21548
                            CalcTerc.vrDescTerc = 125487
                            listaCalcTerc1.Add(CalcTerc)
                        Next
                        infoCat.listaCalcTerc = listaCalcTerc1

                        Dim listaInfoPerRef1 As New List(Of S5001InfoPerRef)
                        ' Bounds 0 To 3 give 4 reference periods per category, so 16 InfoPerRef
                        ' entries across the 4 categories.
                        For iper As Integer = 0 To 3
                            Dim InfoPerRef As New S5001InfoPerRef
                            InfoPerRef.perRef = "2020-01"
                            Dim listaIdeADC1 As New List(Of S5001IdeADC)
                            ' 3 IdeADC per period (0 To 2) and 4 DetInfoPerRef per period (0 To 3)
                            ' give 48 and 64 entries in the whole tree.
                            For idade As Integer = 0 To 2
                                Dim IdeADC As New S5001IdeADC
                                IdeADC.dtAcConv = "2020-01-01"
                                IdeADC.tpAcConv = "A"
                                IdeADC.dsc = "ola teste dsc"
                                IdeADC.remunSuc = "N"
                                listaIdeADC1.Add(IdeADC)
                            Next

                            InfoPerRef.listaIdeADC = listaIdeADC1
                            Dim listaDetInfoPerRef1 As New List(Of S5001DetInfoPerRef)
                            For ipr As Integer = 0 To 3
                                Dim DetInfoPerRef As New S5001DetInfoPerRef
                                DetInfoPerRef.ind13 = 0
                                DetInfoPerRef.tpVrPerRef = 11
                                DetInfoPerRef.vrPerRef = 115.23D
                                listaDetInfoPerRef1.Add(DetInfoPerRef)
                            Next
                            InfoPerRef.listaDetInfoPerRef = listaDetInfoPerRef1
                            listaInfoPerRef1.Add(InfoPerRef)
                        Next
                        infoCat.listaInfoPerRef = listaInfoPerRef1

                        l_Cat.Add(infoCat)
                    Next
                    Ide_Estab.listaInfoCategIncid = l_Cat

                    listaIdeEstabLot_.Add(Ide_Estab)
                Next
                categoriaA.listaIdeEstabLot = listaIdeEstabLot_

                ' Only this single top-level record is added, so callers always receive a list of
                ' one element unless an exception turns the result into Nothing.
                resultado.Add(categoriaA)

                Return resultado
            End Using
        Catch ex As Exception
            ' Errors are shown to the user here and not rethrown. Callers see only Nothing.
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function Insert(s5001 As S5001Mapping) As Boolean
        ' One transaction wraps these statements. If one fails, the rows already inserted are
        ' rolled back and the method returns False.
        Try
            Using cn = New Connection().bancoESocial
                ' BeginTransaction needs an open connection, so the connection is opened here
                ' rather than left to Dapper's automatic open on Execute.
                If cn.State = ConnectionState.Closed Then cn.Open()
                Using tran = cn.BeginTransaction()
                Dim sql As String = "INSERT INTO S5001( idESocial, IDEvento, nome, nrRecArqBase, indApuracao, perApur, tpInsc, nrInsc, Cpf, tpInsc_sucessaoVinc, nrInsc_sucessaoVinc, matricAnt, dtAdm, Protocolo, retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, IDOperacao, dataHora, Usuario, Maquina, excluido, versaoEsocial, IDEsocialEvento, tpAmb, verProc) VALUES ( @idESocial, @IDEvento, @nome, @nrRecArqBase, @indApuracao, @perApur, @tpInsc, @nrInsc, @Cpf, @tpInsc_sucessaoVinc, @nrInsc_sucessaoVinc, @matricAnt, @dtAdm, @Protocolo, @retornoProcessamento, @mensagemProcessamento, @idTipoRetorno, @numeroRecibo, @IDOperacao, @dataHora, @Usuario, @Maquina, @excluido, @versaoEsocial, @IDEsocialEvento, @tpAmb, @verProc)"
                ' Passing tran to every Execute keeps all statements in the same transaction; a
                ' command run without it on this connection would not join the transaction.
                Dim retorno = cn.Execute(sql, s5001, tran) <> 0
                ' A child list that is Nothing is skipped, and an empty one inserts no rows; both
                ' leave the parent row in place.
                If Not IsNothing(s5001.listainfoInterm) Then
                    For Each e In s5001.listainfoInterm
                        sql = "INSERT INTO S5001InfoInterm( IDEsocial, dia) VALUES (@IDEsocial, @dia)"
                        retorno = cn.Execute(sql, e, tran) <> 0
                    Next
                End If
                If Not IsNothing(s5001.listaInfoComplCont) Then
                    For Each InfoComplCont In s5001.listaInfoComplCont
                        sql = "INSERT INTO S5001InfoComplCont(IDEsocial, codCBO, natAtividade, qtdDiasTrab) VALUES (@IDEsocial, @codCBO, @natAtividade, @qtdDiasTrab)"
                        retorno = cn.Execute(sql, InfoComplCont, tran) <> 0
                    Next
                End If
                If Not IsNothing(s5001.listaProcJudTrab) Then
                    For Each ProcJudTrab In s5001.listaProcJudTrab
                        sql = "INSERT INTO S5001ProcJudTrab (IDEsocial, nrProcJud, codSusp) VALUES ( @IDEsocial, @nrProcJud, @codSusp)"
                        retorno = cn.Execute(sql, ProcJudTrab, tran) <> 0
                    Next
                End If
                If Not IsNothing(s5001.listaInfoCpCalc) Then
                    For Each InfoCpCalc In s5001.listaInfoCpCalc
                        sql = "INSERT INTO S5001InfoCpCalc( IDEsocial, tpCR, vrCpSeg, vrDescSeg) VALUES ( @IDEsocial, @tpCR, @vrCpSeg, @vrDescSeg)"
                        retorno = cn.Execute(sql, InfoCpCalc, tran) <> 0
                    Next
                End If
                ' Rows are written depth-first: each establishment, then each of its categories,
                ' then that category's bases, third-party values and reference periods with their
                ' own children, before moving to the next sibling.
                If Not IsNothing(s5001.listaIdeEstabLot) Then
                    For Each IdeEstabLot In s5001.listaIdeEstabLot
                        sql = "INSERT INTO S5001IdeEstabLot( IDEsocial, tpInsc, nrInsc, codLotacao) VALUES ( @IDEsocial, @tpInsc, @nrInsc, @codLotacao );"
                        retorno = cn.Execute(sql, IdeEstabLot, tran) <> 0

                        ' Category rows carry no column for their establishment, so they are tied
                        ' back only through the IDEsocial value on each category object.
                        If Not IsNothing(IdeEstabLot.listaInfoCategIncid) Then
                            For Each IdeEstabLot1 In IdeEstabLot.listaInfoCategIncid
                                sql = "INSERT INTO S5001InfoCategIncid ( IDEsocial, matricula, codCateg, indSimples) VALUES (@IDEsocial, @matricula, @codCateg, @indSimples);"
                                retorno = cn.Execute(sql, IdeEstabLot1, tran) <> 0


                                If Not IsNothing(IdeEstabLot1.listaInfoBaseCS) Then
                                    For Each InfoBaseCS In IdeEstabLot1.listaInfoBaseCS
                                        sql = "INSERT INTO S5001InfoBaseCS (IDEsocial, matricula, ind13, tpValor, valor) VALUES ( @IDEsocial, @matricula, @ind13, @tpValor, @valor)"
                                        retorno = cn.Execute(sql, InfoBaseCS, tran) <> 0
                                    Next
                                End If
                                If Not IsNothing(IdeEstabLot1.listaCalcTerc) Then
                                    For Each CalcTerc In IdeEstabLot1.listaCalcTerc
                                        sql = "INSERT INTO S5001CalcTerc( IDEsocial, tpCR, vrCsSegTerc, vrDescTerc) VALUES ( @IDEsocial, @tpCR, @vrCsSegTerc, @vrDescTerc)"
                                        retorno = cn.Execute(sql, CalcTerc, tran) <> 0
                                    Next
                                End If

                                ' Each reference period is inserted before its IdeADC and
                                ' DetInfoPerRef rows, which also link only by the IDEsocial and
                                ' matricula held on their own objects.
                                If Not IsNothing(IdeEstabLot1.listaInfoPerRef) Then
                                    For Each InfoPerRef In IdeEstabLot1.listaInfoPerRef
                                        sql = "INSERT INTO S5001InfoPerRef (IDEsocial, matricula, perRef) VALUES (@IDEsocial, @matricula, @perRef )"
                                        retorno = cn.Execute(sql, InfoPerRef, tran) <> 0

                                        If Not IsNothing(InfoPerRef.listaIdeADC) Then
                                            For Each IdeADC In InfoPerRef.listaIdeADC
                                                sql = "INSERT INTO S5001IdeADC (IDEsocial, dtAcConv, tpAcConv, dsc, remunSuc) VALUES ( @IDEsocial, @dtAcConv, @tpAcConv, @dsc, @remunSuc);"
                                                retorno = cn.Execute(sql, IdeADC, tran) <> 0
                                            Next
                                        End If
                                        If Not IsNothing(InfoPerRef.listaDetInfoPerRef) Then
                                            For Each DetInfoPerRef In InfoPerRef.listaDetInfoPerRef
                                                sql = "INSERT INTO S5001DetInfoPerRef( IDEsocial, matricula, ind13, tpVrPerRef, vrPerRef) VALUES ( @IDEsocial, @matricula, @ind13, @tpVrPerRef, @vrPerRef );"
                                                retorno = cn.Execute(sql, DetInfoPerRef, tran) <> 0
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next
                End If

                ' Commit runs only after every nested loop finishes without an exception, so True
                ' means the whole tree was stored.
                tran.Commit()
                Return True
                End Using
            End Using
        Catch ex As Exception
            ' Reached by any failed statement; leaving the Using block disposes the uncommitted
            ' transaction without calling Commit.
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True once the UPDATE runs without an exception, whatever rowsAffected holds,
    ''' including zero when no row has that IdESocial.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean

        Try
            ' The connection is never opened explicitly here; Dapper's Execute opens a closed
            ' connection for the call and closes it again.
            Using cn = New Connection().bancoESocial
                Dim rowsAffected As Integer
                ' Only a True outcome writes numeroRecibo; for False the row keeps whatever
                ' receipt number it already had.
                If retornoProcessamento = True Then
                    rowsAffected = cn.Execute("UPDATE S5001 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial", New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .numeroRecibo = numeroRecibo, .IdESocial = IdESocial})
                    Return True
                Else
                    ' Same statement as the True branch minus the numeroRecibo assignment, so the
                    ' numeroRecibo argument is ignored on this path.
                    rowsAffected = cn.Execute("UPDATE S5001 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial", New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .IdESocial = IdESocial})
                    Return True
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString(), MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Dapper maps each result column to the S5001Mapping property of the same name, so the rows
    ''' come back with the fields Insert wrote.
    ''' </summary>
    Public Function ListESocial() As List(Of S5001Mapping)
        Try
            Using e = New Connection().bancoESocial
                ' A row whose excluido is NULL is also left out, because NULL <> 1 is not true in
                ' SQL.
                Dim sql As String = "Select * from S5001 where excluido <> 1 and tpAmb = @tpAmb"
                ' tpAmb comes from the shared [Shared].TipoAmbiente setting, so rows written under
                ' another environment value are never listed.
                Dim lista As List(Of S5001Mapping) = e.Query(Of S5001Mapping)(sql, New With {.tpAmb = [Shared].TipoAmbiente}).ToList
                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A listESocial of Nothing makes the For Each throw, which the Catch turns into a message box
    ''' and a Nothing result.
    ''' </summary>
    Public Function mostraGridS5001(listESocial As List(Of S5001Mapping)) As List(Of Evento)
        Try
            Dim listaEvento As New List(Of Evento)
            ' Each item is checked against three status values in turn; an item whose
            ' idTipoRetorno equals none of them adds no event.
            For Each item In listESocial
                ' The three blocks differ only in SituacaoEnvio and idTipoRetorno; everything else
                ' is built the same way from the item and fixed text.
                If item.idTipoRetorno = TipoRetorno.SUCESSO Then
                    Dim eve As New Evento
                    eve.Nome = "S5001"
                    eve.Descricao = "Informações das Contribuições Sociais por Trabalhador"
                    eve.IniValid = ""
                    eve.Grupo = New Utils().GetGrupo(eve.Nome)
                    ' The schema address is the fixed evtBasesTrab prefix followed by whatever
                    ' RetornaVersaoXSD returns for this event's XSD name and the shared eSocial
                    ' version.
                    eve.Schema = "http://www.esocial.gov.br/schema/evt/evtBasesTrab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eve.Nome), [Shared].VersaoEsocial)
                    eve.XSD = Utils.eventoXml(eve.Nome)
                    eve.Protocolo = item.Protocolo
                    eve.XmlRetorno = ""
                    eve.IDOperacao = OperacaoEvento.INCLUSAO
                    eve.SituacaoEnvio = "Enviado com Sucesso"
                    eve.idTipoRetorno = TipoRetorno.SUCESSO
                    ' NumeroRecibo is always set to empty text here, even when the stored row has
                    ' a receipt number from UpdateEventoProcessado.
                    eve.NumeroRecibo = ""
                    ' For an item with nome "A" and Cpf "1" this gives "Nome: A - CPF: 1".
                    eve.Observacao = "Nome: " & item.nome & " - CPF: " & item.Cpf
                    eve.Id = item.IdESocial
                    listaEvento.Add(eve)
                End If
                ' Rejected records get the same fields with SituacaoEnvio "Rejeitado".
                If item.idTipoRetorno = TipoRetorno.REJEITADOS Then
                    Dim eve As New Evento
                    eve.Nome = "S5001"
                    eve.Descricao = "Informações das Contribuições Sociais por Trabalhador"
                    eve.IniValid = ""
                    eve.Grupo = New Utils().GetGrupo(eve.Nome)
                    eve.Schema = "http://www.esocial.gov.br/schema/evt/evtBasesTrab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eve.Nome), [Shared].VersaoEsocial)
                    eve.XSD = Utils.eventoXml(eve.Nome)
                    eve.Protocolo = item.Protocolo
                    eve.XmlRetorno = ""
                    eve.IDOperacao = OperacaoEvento.INCLUSAO
                    eve.SituacaoEnvio = "Rejeitado"
                    eve.idTipoRetorno = TipoRetorno.REJEITADOS
                    eve.NumeroRecibo = ""
                    eve.Observacao = "Nome: " & item.nome & " - CPF: " & item.Cpf
                    eve.Id = item.IdESocial
                    listaEvento.Add(eve)
                End If
                ' Records still waiting are labelled "Aguardando Envio", the text the grid shows
                ' for this status.
                If item.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                    Dim eve As New Evento
                    eve.Nome = "S5001"
                    eve.Descricao = "Informações das Contribuições Sociais por Trabalhador"
                    eve.IniValid = ""
                    eve.Grupo = New Utils().GetGrupo(eve.Nome)
                    eve.Schema = "http://www.esocial.gov.br/schema/evt/evtBasesTrab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eve.Nome), [Shared].VersaoEsocial)
                    eve.XSD = Utils.eventoXml(eve.Nome)
                    eve.Protocolo = item.Protocolo
                    eve.XmlRetorno = ""
                    eve.IDOperacao = OperacaoEvento.INCLUSAO
                    eve.SituacaoEnvio = "Aguardando Envio"
                    eve.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                    eve.NumeroRecibo = ""
                    eve.Observacao = "Nome: " & item.nome & " - CPF: " & item.Cpf
                    eve.Id = item.IdESocial
                    listaEvento.Add(eve)
                End If
            Next
            ' The result keeps the input order, with one event for each item whose status matched
            ' one of the three blocks.
            Return listaEvento
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
