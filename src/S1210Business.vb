' Reads, saves and updates payment events, and turns them into rows for a grid, using Dapper to
' map object properties onto the @ parameters in each SQL statement. Insert writes an event and
' its child rows. UpdateEventoProcessado then records the processing result, and its UPDATE
' statements match rows by IdESocial, so they change nothing until Insert has stored that row.
' mostraGridS1210 reads the fields those two maintain (idTipoRetorno, excluido, numeroRecibo,
' mensagemProcessamento) and compares stored events against payroll records. Each method catches
' every exception and turns it into a return value; the last three show the exception text in a
' message box first.
Imports Dapper

Partial Public Class S1210Business
    ''' <summary>
    ''' Returns a one-element list holding an event filled with fixed values, including two payment
    ''' entries with identical values; no query is run here. Any exception returns Nothing rather
    ''' than an empty list.
    ''' </summary>
    Public Function [Get]() As List(Of S1210Mapping)
        Try
            Using conn = New Connection().banco
                Dim lista As New List(Of S1210Mapping)
                Dim s1210 As New S1210Mapping
                s1210.indRetif = 1
                s1210.nrRecibo = "1.2.0000000000027270783"
                s1210.perApur = "2018-01"
                s1210.indGuia = 1
                s1210.tpAmb = 1
                s1210.procEmi = 1
                s1210.verProc = "1.0"
                s1210.tpInsc = 1
                s1210.nrInsc = "27163056000113"
                s1210.Cpf = "74546072090"
                Dim listaInfoPgto As New List(Of S1210InfoPgto)
                ' The range 0 To 1 is inclusive, so the loop runs twice and adds two separate
                ' S1210InfoPgto objects.
                For index = 0 To 1
                    Dim infoPagto As New S1210InfoPgto()
                    infoPagto.dtPgto = "2020-01-03"
                    infoPagto.tpPgto = 1
                    infoPagto.perRef = "2020-01"
                    infoPagto.ideDmDev = "f1f11d2f"
                    ' vrLiq is assigned as text with a comma as the decimal separator; nothing
                    ' here parses it as a number.
                    infoPagto.vrLiq = "40,36"
                    listaInfoPgto.Add(infoPagto)
                Next
                s1210.listaInfoPgto = listaInfoPgto
                lista.Add(s1210)
                Dim str As String = ""
                ' Returning from inside Using disposes the connection before the caller receives
                ' the list.
                Return lista
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saves one event and its child rows on a single connection, in one transaction. Returns -1
    ''' when the code reaches the end and 0 after showing the error. Rows written before a failure
    ''' are rolled back.
    ''' </summary>
    Function Insert(ByVal s1210 As S1210Mapping, ByVal IDTipoRetorno As Integer) As Integer
        Try
            Using conn = New Connection().bancoESocial
                ' BeginTransaction needs an open connection, so the connection is opened only when
                ' it is still closed.
                If conn.State = ConnectionState.Closed Then conn.Open()
                ' Every Execute below passes tran, so each statement belongs to this transaction
                ' and becomes permanent only at Commit.
                Using tran = conn.BeginTransaction()
                ' excluido is written as the literal 0, so a newly saved event is never marked
                ' excluded. The IDTipoRetorno column takes the method argument, not a property of
                ' s1210.
                Dim sql As String = "INSERT INTO S1210( idESocial, protocolo, retornoProcessamento, mensagemProcessamento, dataHora, usuario, maquina, IDTipoRetorno, IDOperacao, numeroRecibo, indRetif, nrRecibo, perApur, Cpf, tpAmb, nome, excluido) VALUES ( @idESocial, @protocolo, @retornoProcessamento, @mensagemProcessamento, @dataHora, @usuario, @maquina, @IDTipoRetornoEvento, @IDOperacao, @numeroRecibo, @indRetif, @nrRecibo, @perApur, @Cpf, @tpAmb, @nome,0);"
                ' DynamicParameters built from s1210 exposes its public properties by name; the
                ' SQL reads only the ones it names.
                Dim parametros As New DynamicParameters(s1210)
                ' The separate name IDTipoRetornoEvento keeps the argument apart from the
                ' idTipoRetorno value carried by s1210 itself, which mostraGridS1210 reads.
                parametros.Add("IDTipoRetornoEvento", IDTipoRetorno)
                Dim retorno As Boolean = conn.Execute(sql, parametros, tran) <> 0
                'CAMPO FILHO
                For Each itemInfoPagto In s1210.listaInfoPgto

                    ' Each payment row is linked to its parent only by the event's IdESocial. Its
                    ' other values, @cpf included, are looked up among itemInfoPagto's own
                    ' properties. If listaInfoPgto is Nothing, For Each throws. The Using blocks
                    ' then dispose the transaction without Commit, and the catch returns 0.
                    Dim sqlInfoPagto As String = "INSERT INTO S1210InfoPgto( idesocial, dtPgto, tpPgto, perRef, ideDmDev, vrLiq, cpf) VALUES (@idESocialEvento, @dtPgto, @tpPgto, @perRef, @ideDmDev, @vrLiq, @cpf);"
                    Dim parametrosInfoPagto As New DynamicParameters(itemInfoPagto)
                    ' The parent key is added under its own name because the rest of the
                    ' parameters come from the child object, which does not carry the event id.
                    parametrosInfoPagto.Add("idESocialEvento", s1210.IdESocial)
                    conn.Execute(sqlInfoPagto, parametrosInfoPagto, tran)

                Next

                ' Income-tax rows are written only when infoIRComplem is set and its infoIRCR list
                ' is non-empty. An empty or missing list skips that whole group without error.
                If Not IsNothing(s1210.infoIRComplem) Then
                    If Not IsNothing(s1210.infoIRComplem.infoIRCR) Then
                        If s1210.infoIRComplem.infoIRCR.Count > 0 Then
                            For Each itemInfoIRCR In s1210.infoIRComplem.infoIRCR
                                Dim sqlInfoIRCR As String = "INSERT INTO S1210InfoIRCR(idESocial, tpCR) VALUES (@idESocialEvento, @tpCR)"
                                Dim parametrosInfoIRCR As New DynamicParameters(itemInfoIRCR)
                                parametrosInfoIRCR.Add("idESocialEvento", s1210.IdESocial)
                                conn.Execute(sqlInfoIRCR, parametrosInfoIRCR, tran)

                                ' Dependent deduction rows store only the event id, not the tpCR
                                ' of the infoIRCR item they came from. Rows from different
                                ' infoIRCR items are therefore told apart only by their own
                                ' columns.
                                If Not IsNothing(itemInfoIRCR.dedDepen) Then
                                    If itemInfoIRCR.dedDepen.Count > 0 Then
                                        For Each itemdeddepen In itemInfoIRCR.dedDepen
                                            Dim sqlDdduneu As String = "INSERT INTO S1210DedDepen(idESocial, tpRend, cpfDep, vlrDedDep) VALUES (@idESocialEvento, @tpRend, @cpfDep, @vlrDedDep);"
                                            Dim parametrosDedDepen As New DynamicParameters(itemdeddepen)
                                            parametrosDedDepen.Add("idESocialEvento", s1210.IdESocial)
                                            conn.Execute(sqlDdduneu, parametrosDedDepen, tran)
                                        Next
                                    End If
                                End If
                            Next

                            ' The pension block sits inside the infoIRCR check. For example, with
                            ' infoIRCR empty and two penAlim entries, no pension rows are written.
                            If Not IsNothing(s1210.infoIRComplem.penAlim) Then
                                If s1210.infoIRComplem.penAlim.Count > 0 Then
                                    For Each itempenalim In s1210.infoIRComplem.penAlim
                                        Dim sqlPensao As String = "INSERT INTO S1210PenAlim (idEsocial,tpRend,cpfDep,vlrDedPenAlim) VALUES (@idESocialEvento,@tpRend,@cpfDep,@vlrDedPenAlim)"
                                        Dim parametrosPensao As New DynamicParameters(itempenalim)
                                        parametrosPensao.Add("idESocialEvento", s1210.IdESocial)
                                        conn.Execute(sqlPensao, parametrosPensao, tran)
                                    Next
                                End If
                            End If
                            ' Like pensions, health plan rows are reached only when infoIRCR has
                            ' at least one entry. Each row links to the event through idEsocial.
                            If Not IsNothing(s1210.infoIRComplem.planSaude) Then
                                If s1210.infoIRComplem.planSaude.Count > 0 Then
                                    For Each itemPlaSaude In s1210.infoIRComplem.planSaude
                                        Dim sqlPlaSaude As String = "INSERT INTO S1210PlanSaude (idEsocial,cnpjOper,regANS,vlrSaudeTit) VALUES (@idESocialEvento,@cnpjOper,@regANS,@vlrSaudeTit)"
                                        Dim parametrosPlaSaude As New DynamicParameters(itemPlaSaude)
                                        parametrosPlaSaude.Add("idESocialEvento", s1210.IdESocial)
                                        conn.Execute(sqlPlaSaude, parametrosPlaSaude, tran)
                                    Next
                                End If
                            End If
                        End If

                    End If

                End If


                ' Commit runs only after every insert above has succeeded. -1 is the success value
                ' callers receive.
                tran.Commit()
                Return -1
                End Using
            End Using
        Catch ex As Exception
            ' The Using blocks have already disposed the transaction and connection before this
            ' catch runs. The uncommitted inserts are therefore undone before the message box
            ' appears.
            MsgBox(ex.ToString)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' A successful return follows one path. It loads the event, marks any earlier stored event
    ''' whose numeroRecibo equals this event's nrRecibo as excluded, and writes the status together
    ''' with the new receipt. It then optionally calls AtualizaExclusaoTotalizadores. A failed
    ''' return only writes the status and message. The statements run without a transaction, so each
    ''' is kept as soon as it executes, even if a later one throws.
    ''' </summary>
    Public Function UpdateEventoProcessado(ByVal idTipoRetorno As Int32, ByVal retornoProcessamento As Boolean, ByVal IdESocial As String, ByVal mensagemProcessamento As String, ByVal numeroRecibo As String, Optional ByVal listLog As List(Of LogXml) = Nothing) As Boolean
        Try
            Using conn = New Connection().bancoESocial
                Dim sql As String

                If retornoProcessamento Then
                    sql = "Select * from S1210 where idesocial = @idEsocial"
                    ' SingleOrDefault gives Nothing when no row has this IdESocial and throws when
                    ' more than one does.
                    Dim eventoS1210 = conn.Query(Of S1210Mapping)(sql, New With {.idEsocial = IdESocial}).SingleOrDefault()


                    If Not IsNothing(eventoS1210) Then
                        ' nrRecibo is the receipt this event refers to, saved by Insert.
                        ' numeroRecibo is the receipt a stored event received after processing.
                        ' Matching the first against the second finds the earlier event that this
                        ' one names.
                        If Not String.IsNullOrEmpty(eventoS1210.nrRecibo) Then
                            sql = "Select * from S1210 where numeroRecibo = @numRec"
                            ' SingleOrDefault expects at most one stored event with that receipt.
                            ' With none, idAux is Nothing and no earlier event is marked. With several,
                            ' SingleOrDefault throws. In that case the catch returns False and
                            ' the status UPDATE below never runs.
                            Dim idAux = conn.Query(Of S1210Mapping)(sql, New With {.numRec = eventoS1210.nrRecibo}).SingleOrDefault()
                            If Not IsNothing(idAux) Then
                                ' Setting excluido = 1 is what mostraGridS1210 later checks. A
                                ' successful event marked this way is offered again as a new
                                ' inclusion.
                                Dim updateAnterior As String = "update S1210 set excluido = 1 where idEsocial = @idAux"
                                conn.Execute(updateAnterior, New With {.idAux = idAux.IdESocial})
                            End If
                        End If

                    End If
                    ' Only on this path is numeroRecibo overwritten with the receipt passed in.
                    sql = "UPDATE S1210 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial"
                    conn.Execute(sql, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .numeroRecibo = numeroRecibo, .IdESocial = IdESocial})
                    If Not IsNothing(listLog) Then
                        ' AtualizaExclusaoTotalizadores runs only when the caller supplies
                        ' listLog. It receives the event id, the CPF read from the stored row, and
                        ' that list.
                        AtualizaExclusaoTotalizadores(IdESocial, eventoS1210.Cpf, listLog)
                    End If

                    Return True
                End If
                ' A failed processing result leaves numeroRecibo and excluido as they are stored,
                ' and updates only the result flag, message and return type.
                sql = "UPDATE S1210 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial"
                conn.Execute(sql, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .IdESocial = IdESocial})
                Return True

            End Using
        Catch ex As Exception
            ' Any statement that already ran before the exception stays in the database. The
            ' caller only learns of the failure from the False result.
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds grid rows by pairing payroll records (listFolha) with stored events (listESocial),
    ''' matching on perApur, Cpf and nome together. A payroll record with no stored event, or whose
    ''' successful event is excluded, becomes an "Aguardando Envio" row with no Id. A matched event
    ''' shows its stored status. Stored events awaiting processing with no payroll match are
    ''' appended at the end.
    ''' </summary>
    Function mostraGridS1210(ByVal listESocial As List(Of S1210Mapping),
                                   ByVal listFolha As List(Of S1210Mapping)) As List(Of Evento)
        Try
            Dim listEventos As New List(Of Evento)
            ' With no stored events at all, each payroll record becomes a pending inclusion row
            ' and no matching is attempted.
            If listESocial.Count = 0 Then
                For Each item In listFolha
                    Dim obj As New Evento
                    obj.Nome = "S1210"
                    obj.Descricao = " Pagamentos de Rendimentos do Trabalho"
                    obj.IniValid = ""
                    obj.Grupo = New Utils().GetGrupo(obj.Nome)
                    ' The schema is the fixed namespace plus the version that
                    ' Utils.RetornaVersaoXSD returns for this event's XSD name and the configured
                    ' [Shared].VersaoEsocial.
                    obj.Schema = "http://www.esocial.gov.br/schema/evt/evtPgtos/" & Utils.RetornaVersaoXSD(Utils.eventoXml(obj.Nome), [Shared].VersaoEsocial)
                    obj.XSD = Utils.eventoXml(obj.Nome)
                    obj.Protocolo = ""
                    obj.XmlRetorno = ""
                    obj.IDOperacao = OperacaoEvento.INCLUSAO
                    obj.SituacaoEnvio = "Aguardando Envio"
                    obj.idTipoRetorno = TipoRetorno.NAO_GERADO
                    obj.NumeroRecibo = ""
                    obj.Observacao = "CPF: " & item.Cpf & " - Nome: " & item.nome & " - Periodo: " & item.perApur

                    obj.Id = ""
                    listEventos.Add(obj)
                Next
            Else
                For Each itemFolha In listFolha
                    ' VB's And does not short-circuit, so all three comparisons run for each
                    ' stored event. String = treats Nothing and "" as equal, so a stored nome of
                    ' Nothing matches a payroll nome of "".
                    Dim listAux = listESocial.Where(Function(x) x.perApur = itemFolha.perApur And x.Cpf = itemFolha.Cpf And x.nome = itemFolha.nome).Count
                    If listAux = 0 Then
                        Dim obj As New Evento
                        obj.Nome = "S1210"
                        obj.Descricao = " Pagamentos de Rendimentos do Trabalho"
                        obj.IniValid = ""
                        obj.Grupo = New Utils().GetGrupo(obj.Nome)
                        obj.Schema = "http://www.esocial.gov.br/schema/evt/evtPgtos/" & Utils.RetornaVersaoXSD(Utils.eventoXml(obj.Nome), [Shared].VersaoEsocial)
                        obj.XSD = Utils.eventoXml(obj.Nome)
                        obj.Protocolo = ""
                        obj.XmlRetorno = ""
                        obj.IDOperacao = OperacaoEvento.INCLUSAO
                        obj.SituacaoEnvio = "Aguardando Envio"
                        obj.idTipoRetorno = TipoRetorno.NAO_GERADO
                        obj.NumeroRecibo = ""
                        obj.Observacao = "CPF: " & itemFolha.Cpf & " - Nome: " & itemFolha.nome & " - Periodo: " & itemFolha.perApur
                        obj.Id = ""
                        listEventos.Add(obj)
                    Else
                        Dim eventoESocial As New S1210Mapping
                        ' SingleOrDefault throws if two stored events share perApur, Cpf and nome.
                        ' The catch then returns an empty list, and every row built so far is
                        ' lost.
                        eventoESocial = listESocial.Where(Function(x) x.perApur = itemFolha.perApur And x.Cpf = itemFolha.Cpf And x.nome = itemFolha.nome).SingleOrDefault
                        ' IDOperacao is recomputed by RetornaIDOperacao from the event's CPF,
                        ' period and dataHora. This replaces the stored value before it is copied
                        ' into the grid row.
                        eventoESocial.IDOperacao = (New S1210Business).RetornaIDOperacao(eventoESocial.Cpf, eventoESocial.perApur, eventoESocial.dataHora)
                        ' Both flags are Boolean?. If treats a Nothing result of retorno And
                        ' excluido as False, so an event with excluido unset falls to the status
                        ' branches below.
                        Dim retorno As Boolean? = eventoESocial.idTipoRetorno = TipoRetorno.SUCESSO
                        Dim excluido As Boolean? = eventoESocial.excluido
                        If retorno And excluido Then
                            Dim obj As New Evento
                            obj.Nome = "S1210"
                            obj.Descricao = " Pagamentos de Rendimentos do Trabalho"
                            obj.IniValid = ""
                            obj.Grupo = New Utils().GetGrupo(obj.Nome)
                            obj.Schema = "http://www.esocial.gov.br/schema/evt/evtPgtos/" & Utils.RetornaVersaoXSD(Utils.eventoXml(obj.Nome), [Shared].VersaoEsocial)
                            obj.XSD = Utils.eventoXml(obj.Nome)
                            obj.Protocolo = ""
                            obj.XmlRetorno = ""
                            obj.IDOperacao = OperacaoEvento.INCLUSAO
                            obj.SituacaoEnvio = "Aguardando Envio"
                            obj.idTipoRetorno = TipoRetorno.NAO_GERADO
                            obj.NumeroRecibo = ""
                            obj.Observacao = "CPF: " & itemFolha.Cpf & " - Nome: " & itemFolha.nome & " - Periodo: " & itemFolha.perApur
                            obj.Id = ""
                            listEventos.Add(obj)
                        Else
                            ' Only SUCESSO, REJEITADOS and AGUARDANDO_PROCESSAMENTO produce a row
                            ' here. A matched event in any other state, such as NAO_GERADO, adds
                            ' nothing for that payroll record.
                            If eventoESocial.idTipoRetorno = TipoRetorno.SUCESSO Then
                                Dim obj As New Evento
                                obj.Nome = "S1210"
                                obj.Descricao = " Pagamentos de Rendimentos do Trabalho"
                                obj.IniValid = ""
                                obj.Grupo = New Utils().GetGrupo(obj.Nome)
                                obj.Schema = "http://www.esocial.gov.br/schema/evt/evtPgtos/" & Utils.RetornaVersaoXSD(Utils.eventoXml(obj.Nome), [Shared].VersaoEsocial)
                                obj.XSD = Utils.eventoXml(obj.Nome)
                                obj.Protocolo = eventoESocial.Protocolo
                                obj.XmlRetorno = eventoESocial.mensagemProcessamento
                                obj.IDOperacao = eventoESocial.IDOperacao
                                obj.SituacaoEnvio = "Concluído"
                                obj.idTipoRetorno = TipoRetorno.SUCESSO
                                obj.NumeroRecibo = eventoESocial.numeroRecibo
                                obj.Observacao = "CPF: " & itemFolha.Cpf & " - Nome: " & itemFolha.nome & " - Periodo: " & itemFolha.perApur
                                obj.Id = eventoESocial.IdESocial

                                listEventos.Add(obj)
                            ElseIf eventoESocial.idTipoRetorno = TipoRetorno.REJEITADOS Then
                                Dim obj As New Evento
                                obj.Nome = "S1210"
                                obj.Descricao = " Pagamentos de Rendimentos do Trabalho"
                                obj.IniValid = ""
                                obj.Grupo = New Utils().GetGrupo(obj.Nome)
                                obj.Schema = "http://www.esocial.gov.br/schema/evt/evtPgtos/" & Utils.RetornaVersaoXSD(Utils.eventoXml(obj.Nome), [Shared].VersaoEsocial)
                                obj.XSD = Utils.eventoXml(obj.Nome)
                                obj.Protocolo = eventoESocial.Protocolo
                                obj.XmlRetorno = eventoESocial.mensagemProcessamento
                                obj.IDOperacao = eventoESocial.IDOperacao
                                obj.SituacaoEnvio = "Rejeitado"
                                obj.idTipoRetorno = TipoRetorno.REJEITADOS
                                obj.NumeroRecibo = eventoESocial.numeroRecibo
                                obj.Observacao = "CPF: " & itemFolha.Cpf & " - Nome: " & itemFolha.nome & " - Periodo: " & itemFolha.perApur
                                obj.Id = eventoESocial.IdESocial
                                listEventos.Add(obj)
                            ElseIf eventoESocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                                Dim obj As New Evento
                                obj.Nome = "S1210"
                                obj.Descricao = " Pagamentos de Rendimentos do Trabalho"
                                obj.IniValid = ""
                                obj.Grupo = New Utils().GetGrupo(obj.Nome)
                                obj.Schema = "http://www.esocial.gov.br/schema/evt/evtPgtos/" & Utils.RetornaVersaoXSD(Utils.eventoXml(obj.Nome), [Shared].VersaoEsocial)
                                obj.XSD = Utils.eventoXml(obj.Nome)
                                obj.Protocolo = eventoESocial.Protocolo
                                obj.XmlRetorno = eventoESocial.mensagemProcessamento
                                obj.IDOperacao = eventoESocial.IDOperacao
                                obj.SituacaoEnvio = "Aguardando Processamento"
                                obj.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                                obj.NumeroRecibo = eventoESocial.numeroRecibo
                                obj.Observacao = "CPF: " & itemFolha.Cpf & " - Nome: " & itemFolha.nome & " - Periodo: " & itemFolha.perApur
                                obj.Id = eventoESocial.IdESocial
                                listEventos.Add(obj)
                            End If
                        End If
                    End If
                Next


                ' Reassigning the ByVal parameter affects only this method's reference; the
                ' caller's list is untouched. Only events that succeeded or are awaiting
                ' processing take part in this second pass.
                listESocial = listESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList
                For Each itemESocial In listESocial
                    ' Here the match runs in the other direction, looking for a payroll record for
                    ' each kept stored event.
                    Dim listAux = listFolha.Where(Function(x) x.perApur = itemESocial.perApur And x.Cpf = itemESocial.Cpf And x.nome = itemESocial.nome).Count
                    If listAux = 0 Then
                        ' A stored event with no payroll record gets a row only while it awaits
                        ' processing. A successful event missing from payroll adds no row.
                        If itemESocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            Dim obj As New Evento
                            obj.Nome = "S1210"
                            obj.Descricao = " Pagamentos de Rendimentos do Trabalho"
                            obj.IniValid = ""
                            obj.Grupo = New Utils().GetGrupo(obj.Nome)
                            obj.Schema = "http://www.esocial.gov.br/schema/evt/evtPgtos/" & Utils.RetornaVersaoXSD(Utils.eventoXml(obj.Nome), [Shared].VersaoEsocial)
                            obj.XSD = Utils.eventoXml(obj.Nome)
                            obj.Protocolo = itemESocial.Protocolo
                            obj.XmlRetorno = itemESocial.mensagemProcessamento
                            obj.IDOperacao = itemESocial.IDOperacao
                            obj.SituacaoEnvio = "Aguardando Processamento"
                            obj.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            obj.NumeroRecibo = itemESocial.numeroRecibo
                            obj.Observacao = "CPF: " & itemESocial.Cpf & " - Nome: " & itemESocial.nome & " - Periodo: " & itemESocial.perApur
                            obj.Id = itemESocial.IdESocial
                            listEventos.Add(obj)
                        End If
                    End If
                Next
            End If
            Return listEventos
        Catch ex As Exception
            ' Any failure discards all rows built so far and returns an empty list instead of
            ' Nothing, so callers can bind the result without a null check.
            MsgBox(ex.ToString)
            Dim _listEventos As New List(Of Evento)
            Return _listEventos
        End Try
    End Function

End Class
