' Records eSocial exclusion events in table S3000 and reads them back; each method opens its own
' connection from Connection().bancoESocial and runs SQL through Dapper. Insert stores a row.
' UpdateEventoProcessado saves the processing result and, when the event is accepted, flags the
' excluded event and its linked S5001, S5003 or S5002 rows as excluido in one transaction.
' RetornaDados and ApagarManual build unsaved S3000Mapping objects, and RetornaDados fills CPF,
' indApuracao and perApur through BuscaCpf, BuscaIndApuracao and BuscaPerApur. mostraGridS3000
' turns stored rows into Evento items. Most errors end in a message box and a False or Nothing
' result, while BuscaIndApuracao rethrows.
Imports Dapper
Imports System.Data.SqlClient
Imports Ionic.Zip


Public Class S3000Business

    ''' <summary>
    ''' Declared without a return type, so it returns Object: a Boolean that is True when the insert
    ''' affected a row, or Nothing after an exception, which is shown in a message box.
    ''' </summary>
    Public Function Insert(s3000 As S3000Mapping, IDTipoRetorno As Integer)
        Try
            Using banco = New Connection().bancoESocial

                ' The mapping's properties become named parameters. The extra parameters carry the
                ' current user, machine name and application and layout versions, and the SQL uses
                ' them in place of the mapping's own usuario, maquina, verProc and versaoEsocial.
                Dim parametros As New DynamicParameters(s3000)
                parametros.Add("usuarioInsert", UsuarioBanco)
                parametros.Add("maquinaInsert", Environment.MachineName)
                parametros.Add("verProcInsert", VersaoAplicativoEsocial)
                parametros.Add("versaoEsocialInsert", VersaoEsocial)

                ' IDTipoRetorno and TipoAmbiente are written into the SQL text, not passed as
                ' parameters. IDOperacao is always stored as 1 and excluido as 0, so ListESocial
                ' lists a new row whenever its tpAmb matches the current environment.
                Return banco.Execute("INSERT INTO S3000(" &
                                              " idesocial, protocolo, retornoProcessamento, mensagemProcessamento, dataHora, usuario, maquina, IDTipoRetorno, IDOperacao, numeroRecibo, tpEvento, nrRecEvt, cpf, indApuracao, perApur, tpAmb, verProc, versaoEsocial, IDEsocialEvento, excluido, nome, tpInsc, nrInsc, procEmi" &
                                              ") VALUES (" &
                                              " @idesocial, @protocolo, @retornoProcessamento, @mensagemProcessamento, @dataHora, @usuarioInsert, @maquinaInsert," & CStr(IDTipoRetorno) & " , 1, @numeroRecibo, @tpEvento, @nrRecEvt, @cpf, @indApuracao, @perApur, " & TipoAmbiente & ", @verProcInsert, @versaoEsocialInsert, @IDEsocialEvento, 0, @nome, @tpInsc, @nrInsc, @procEmi)", parametros) <> 0
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Método responsável por atualizar os dados referentes ao evento S3000 
    ''' qnado a transmissão é aceita
    ''' </summary>
    ''' <param name="S3000">Objeto do tipo S3000Mapping</param>
    ''' <returns>Retorna verdadeiro ou falso dependendo da execução do método</returns>
    Public Function UpdateEventoAceito(S3000 As S3000Mapping) As Boolean
        Try
            Using banco = New Connection().bancoESocial
                ' Writes to logXml: it copies the mapping's protocolo into the logXml row whose id
                ' equals the mapping's idESocial.
                Dim paramUpdate As String = "UPDATE logXml SET protocolo = @protocolo where id = @idESocial"
                Dim resultadoUpdate = banco.Execute(paramUpdate, S3000)
                ' True is returned whatever the affected row count, so a missing logXml row still
                ' reports True; only an exception gives False.
                Return True
            End Using
        Catch ex As Exception
            ' The message does not include the exception, and the caller only sees False.
            MsgBox("Erro ao atualizar evento S3000 na base de dados do eSocial!", MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Método responsável por atualizar os dados referentes ao evento S3000 
    ''' qnado a transmissão é processada pelo ambiente de produção
    ''' </summary>
    ''' <param name="idTipoRetorno">Define a situação de processamento do evento S3000</param>
    ''' <param name="retornoProcessamento">Define se houve incosistencia</param>
    ''' <param name="IdESocial">Define o guid de transmissão para o ambiente do eSocial</param>
    ''' <returns>Retorna verdadeiro ou falso dependendo da execução do método</returns>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String,
                                           numeroRecibo As String, Optional listLog As List(Of LogXml) = Nothing, Optional codigo As String = Nothing) As Boolean
        ' These statements run in one transaction. If a later one throws, nothing is committed
        ' and the caller gets False.
        Try
            Using banco = New Connection().bancoESocial
                ' BeginTransaction needs an open connection, so the connection is opened here when
                ' closed. Every statement below passes transacao so that it joins the same
                ' transaction.
                If banco.State = ConnectionState.Closed Then banco.Open()
                Using transacao = banco.BeginTransaction()
                ' Se processamento aceito no ambiente
                If retornoProcessamento = True Then
                    Dim paramUpdate As String = "UPDATE S3000 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo " &
                                                "WHERE IdESocial = @IdESocial"

                    ' The anonymous type's members take their names from the arguments, which
                    ' match the @ parameters. This accepted branch is the only one that stores
                    ' numeroRecibo.
                    Dim resultadoUpdate = banco.Execute(paramUpdate, New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, IdESocial}, transacao) <> 0

                    Dim listaS3000 As String = "Select * from S3000 where IDEsocial = @ID"
                    ' Reads the S3000 row back to learn which event it excludes (IDesocialEvento)
                    ' and that event's type. SingleOrDefault throws when two rows share the
                    ' IdESocial, which leads to rollback and False. It gives Nothing when no row
                    ' matches, and then only the status update is committed.
                    Dim ValeserializadoS3000 = banco.Query(Of S3000Mapping)(listaS3000, New With {.ID = IdESocial}, transacao).SingleOrDefault

                    If Not IsNothing(ValeserializadoS3000) Then

                        ' The cleaned, upper-cased tpEvento is used as the table name of the
                        ' excluded event and is compared with the type codes below, so it must
                        ' equal an existing table name.
                        Dim tpEvento As String = RemoveSpecialCharacters(ValeserializadoS3000.tpEvento).ToUpper

                        ' Flags the excluded event's own row. The result is not checked, so zero
                        ' affected rows does not stop the later steps.
                        Dim update As String = "update " & tpEvento & " set excluido = 1 where idEsocial = @id"
                        Dim result = banco.Execute(update, New With {.id = ValeserializadoS3000.IDesocialEvento}, transacao) <> 0

                        ' For S1200, S2299 and S2399 exclusions, each listLog entry whose evento
                        ' is S5001 or S5003 triggers flagging of the matching rows in that table.
                        ' A Nothing listLog skips this, and only the main row is flagged.
                        If tpEvento = "S1200" Then

                            If Not IsNothing(listLog) Then
                                For Each item In listLog
                                    ' The S5001 row is flagged only when exactly one S5001 row
                                    ' points to the excluded event; a count of 0 or 2 leaves S5001
                                    ' untouched. A list that names S5001 more than once repeats
                                    ' these steps.
                                    If item.evento = "S5001" Then 'validar evento S5001-----------
                                        Dim valid As String = "select count(*) from S5001 where IDEsocialEvento = @id"
                                        Dim resultvalid = banco.Query(Of Integer)(valid, New With {.id = ValeserializadoS3000.IDesocialEvento}, transacao).SingleOrDefault

                                        If resultvalid = 1 Then
                                            Dim update04 As String = "Update S5001 set excluido = 1 where IDEsocialEvento = @id"
                                            Dim result04 = banco.Execute(update04, New With {.id = ValeserializadoS3000.IDesocialEvento}, transacao) <> 0

                                            ' Finds S1200 rows that have a linked S5001 row and
                                            ' whose idEsocial equals the S3000 IdESocial passed
                                            ' in.
                                            Dim list1200 As String = "SELECT S1200.* FROM s1200 INNER JOIN s5001 ON s1200.idESocial = s5001.IDEsocialEvento where S1200.idEsocial = @id"
                                            Dim listS1200 = banco.Query(Of S1200Mapping)(list1200, New With {.ID = IdESocial}, transacao).ToList

                                            For Each item01 In listS1200
                                                ' Copies each found row's excluido value onto the
                                                ' S5001 rows linked to it, so S5001 ends with the
                                                ' same flag as its S1200 row. When no rows are
                                                ' found, the flag set just above stays.
                                                Dim update02 As String = "update S5001 set Excluido = @excluido where IDEsocialEvento = @id"
                                                Dim result02 = banco.Execute(update02, New With {.excluido = item01.excluido, .id = item01.IdESocial}, transacao) <> 0
                                            Next


                                        End If

                                    End If
                                    ' S5003 entries go through the same steps as S5001. They are
                                    ' counted and flagged independently, so a list naming both
                                    ' handles both tables.
                                    If item.evento = "S5003" Then 'validar evento S5003-----------
                                        Dim valid As String = "select count(*) from S5003 where IDEsocialEvento = @id"
                                        Dim resultvalid = banco.Query(Of Integer)(valid, New With {.id = ValeserializadoS3000.IDesocialEvento}, transacao).SingleOrDefault

                                        If resultvalid = 1 Then
                                            Dim update04 As String = "Update S5003 set excluido = 1 where IDEsocialEvento = @id"
                                            Dim result04 = banco.Execute(update04, New With {.id = ValeserializadoS3000.IDesocialEvento}, transacao) <> 0

                                            Dim list1200 As String = "SELECT S1200.* FROM s1200 INNER JOIN s5003 ON s1200.idESocial = s5003.IDEsocialEvento where S1200.idEsocial = @id"
                                            Dim listS1200 = banco.Query(Of S1200Mapping)(list1200, New With {.ID = IdESocial}, transacao).ToList

                                            For Each item01 In listS1200
                                                Dim update02 As String = "update s5003 set Excluido = @excluido where IDEsocialEvento = @id"
                                                Dim result02 = banco.Execute(update02, New With {.excluido = item01.excluido, .id = item01.IdESocial}, transacao) <> 0
                                            Next


                                        End If

                                    End If

                                Next
                            End If

                        End If
                        ' The same steps as the S1200 branch, run against S2299. Its rows are read
                        ' as S1200Mapping, and only excluido and IdESocial are used from them.
                        If tpEvento = "S2299" Then
                            If Not IsNothing(listLog) Then
                                For Each item In listLog
                                    If item.evento = "S5001" Then 'validar evento S5001-----------
                                        Dim valid As String = "select count(*) from S5001 where IDEsocialEvento = @id"
                                        Dim resultvalid = banco.Query(Of Integer)(valid, New With {.id = ValeserializadoS3000.IDesocialEvento}, transacao).SingleOrDefault
                                        If resultvalid = 1 Then
                                            Dim update04 As String = "Update S5001 set excluido = 1 where IDEsocialEvento = @id"
                                            Dim result04 = banco.Execute(update04, New With {.id = ValeserializadoS3000.IDesocialEvento}, transacao) <> 0

                                            Dim list1200 As String = "SELECT s2299.* FROM s2299 INNER JOIN s5001 ON s2299.idESocial = s5001.IDEsocialEvento where s2299.idEsocial = @id"
                                            Dim listS1200 = banco.Query(Of S1200Mapping)(list1200, New With {.ID = IdESocial}, transacao).ToList

                                            For Each item01 In listS1200
                                                Dim update02 As String = "update S5001 set Excluido = @excluido where IDEsocialEvento = @id"
                                                Dim result02 = banco.Execute(update02, New With {.excluido = item01.excluido, .id = item01.IdESocial}, transacao) <> 0
                                            Next


                                        End If
                                    End If

                                    If item.evento = "S5003" Then 'validar evento S5003-----------
                                        Dim valid As String = "select count(*) from S5003 where IDEsocialEvento = @id"
                                        Dim resultvalid = banco.Query(Of Integer)(valid, New With {.id = ValeserializadoS3000.IDesocialEvento}, transacao).SingleOrDefault
                                        If resultvalid = 1 Then
                                            Dim update04 As String = "Update S5003 set excluido = 1 where IDEsocialEvento = @id"
                                            Dim result04 = banco.Execute(update04, New With {.id = ValeserializadoS3000.IDesocialEvento}, transacao) <> 0

                                            Dim list1200 As String = "SELECT s2299.* FROM s2299 INNER JOIN S5003 ON s2299.idESocial = S5003.IDEsocialEvento where s2299.idEsocial = @id"
                                            Dim listS1200 = banco.Query(Of S1200Mapping)(list1200, New With {.ID = IdESocial}, transacao).ToList

                                            For Each item01 In listS1200
                                                Dim update02 As String = "update S5003 set Excluido = @excluido where IDEsocialEvento = @id"
                                                Dim result02 = banco.Execute(update02, New With {.excluido = item01.excluido, .id = item01.IdESocial}, transacao) <> 0
                                            Next


                                        End If
                                    End If
                                Next
                            End If

                        End If
                        ' The same steps again for S2399, whose rows are also read as
                        ' S1200Mapping.
                        If tpEvento = "S2399" Then
                            If Not IsNothing(listLog) Then
                                For Each item In listLog
                                    If item.evento = "S5001" Then 'validar evento S5001-----------
                                        Dim valid As String = "select count(*) from S5001 where IDEsocialEvento = @id"
                                        Dim resultvalid = banco.Query(Of Integer)(valid, New With {.id = ValeserializadoS3000.IDesocialEvento}, transacao).SingleOrDefault

                                        If resultvalid = 1 Then
                                            Dim update04 As String = "Update S5001 set excluido = 1 where IDEsocialEvento = @id"
                                            Dim result04 = banco.Execute(update04, New With {.id = ValeserializadoS3000.IDesocialEvento}, transacao) <> 0

                                            Dim list1200 As String = "SELECT S2399.* FROM S2399 INNER JOIN s5001 ON S2399.idESocial = s5001.IDEsocialEvento where S2399.idEsocial = @id"
                                            Dim listS1200 = banco.Query(Of S1200Mapping)(list1200, New With {.ID = IdESocial}, transacao).ToList

                                            For Each item01 In listS1200
                                                Dim update02 As String = "update S5001 set Excluido = @excluido where IDEsocialEvento = @id"
                                                Dim result02 = banco.Execute(update02, New With {.excluido = item01.excluido, .id = item01.IdESocial}, transacao) <> 0
                                            Next


                                        End If

                                    End If
                                    If item.evento = "S5003" Then 'validar evento S5003-----------
                                        Dim valid As String = "select count(*) from S5003 where IDEsocialEvento = @id"
                                        Dim resultvalid = banco.Query(Of Integer)(valid, New With {.id = ValeserializadoS3000.IDesocialEvento}, transacao).SingleOrDefault

                                        If resultvalid = 1 Then
                                            Dim update04 As String = "Update S5003 set excluido = 1 where IDEsocialEvento = @id"
                                            Dim result04 = banco.Execute(update04, New With {.id = ValeserializadoS3000.IDesocialEvento}, transacao) <> 0

                                            Dim list1200 As String = "SELECT S2399.* FROM S2399 INNER JOIN S5003 ON S2399.idESocial = S5003.IDEsocialEvento where S2399.idEsocial = @id"
                                            Dim listS1200 = banco.Query(Of S1200Mapping)(list1200, New With {.ID = IdESocial}, transacao).ToList

                                            For Each item01 In listS1200
                                                Dim update02 As String = "update S5003 set Excluido = @excluido where IDEsocialEvento = @id"
                                                Dim result02 = banco.Execute(update02, New With {.excluido = item01.excluido, .id = item01.IdESocial}, transacao) <> 0
                                            Next


                                        End If

                                    End If

                                Next
                            End If

                        End If
                        If tpEvento = "S1210" Then

                            ' For S1210, finds the S1210 row excluded by this S3000 row. The LEFT
                            ' JOIN lets that row come back even without an S5002 row. More than
                            ' one joined match makes SingleOrDefault throw, which rolls everything
                            ' back.
                            Dim vallog As String = "SELECT S1210.* FROM S1210 LEFT JOIN S5002 ON S1210.idESocial = S5002.IDEsocialEvento INNER JOIN S3000 ON S1210.idESocial = S3000.IDEsocialEvento where S3000.idESocial = @id"
                            Dim vallogup = banco.Query(Of S1210Mapping)(vallog, New With {.id = IdESocial}, transacao).SingleOrDefault

                            If Not IsNothing(vallogup) Then

                                ' Flags every S5002 row linked to that S1210 row. Unlike S5001 and
                                ' S5003, there is no count check, and no listLog entry is needed.
                                Dim update04 As String = "update S5002 set excluido = 1 where idEsocialEvento = @id"
                                Dim result04 = banco.Execute(update04, New With {.id = vallogup.IdESocial}, transacao) <> 0

                            End If


                        End If

                    End If
                    ' Commits even when no S3000 row was found or the type matched no branch, so
                    ' the status update above is kept.
                    transacao.Commit()
                    Return True
                Else
                    ' Rejected branch: only status, message and idTipoRetorno change. numeroRecibo
                    ' keeps its old value, and no event row is flagged.
                    Dim paramUpdate As String = "UPDATE S3000 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno " &
                                                "WHERE IdESocial = @IdESocial"
                    Dim resultadoUpdate = banco.Execute(paramUpdate, New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, IdESocial}, transacao) <> 0
                    transacao.Commit()
                    Return True
                End If
                End Using
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    Public Function ListESocial() As List(Of S3000Mapping)
        Try
            Using banco = New Connection().bancoESocial
                ' Returns rows not flagged excluido for the current environment. Because the test
                ' is excluido <> 1, rows whose excluido is NULL are left out as well.
                Dim parametros As String = "Select * from S3000 where excluido <> 1 and tpAmb = " & TipoAmbiente & ""
                ' buffered:=True loads all rows into memory before the connection is disposed.
                Return banco.Query(Of S3000Mapping)(parametros, buffered:=True).ToList
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Builds, without saving, one S3000Mapping per receipt in listaNumeroRecibo, typed codigo and
    ''' read from table tabela. Each item costs separate queries through BuscaCpf and, for some
    ''' tables, BuscaIndApuracao and BuscaPerApur. Any exception, including one rethrown by
    ''' BuscaIndApuracao, is shown and turns the whole result into Nothing.
    ''' </summary>
    Public Function RetornaDados(codigo As String, tabela As String, listaNumeroRecibo As List(Of PesquisaRecibo)) As List(Of S3000Mapping)
        Try

            Dim listaNova As New List(Of S3000Mapping)
            For Each item In listaNumeroRecibo
                Dim eventoInserido As S3000Mapping = New S3000Mapping()
                eventoInserido.IDesocialEvento = item.IDesocial
                eventoInserido.tpEvento = codigo
                eventoInserido.nrRecEvt = item.numeroRecibo
                ' Every item gets the current environment and application version, and procEmi and
                ' tpInsc of 1.
                eventoInserido.tpAmb = TipoAmbiente
                eventoInserido.verProc = VersaoAplicativoEsocial
                eventoInserido.procEmi = 1
                eventoInserido.tpInsc = 1
                ' Takes the first 8 characters of CNPJEmpregador. A shorter or Nothing value
                ' throws, which turns the whole result into Nothing.
                eventoInserido.nrInsc = CNPJEmpregador.Substring(0, 8)
                eventoInserido.nome = item.Nome
                eventoInserido.Cpf = BuscaCpf(tabela, item.IDesocial)
                ' perApur is filled only for S1200, S1202, S1207, S1210 and S1280. indApuracao is
                ' filled for those tables except S1210, whose indApuracao keeps the value of a
                ' fresh S3000Mapping.
                If tabela = "S1200" Or tabela = "S1202" Or tabela = "S1207" Or tabela = "S1210" Or tabela = "S1280" Then
                    If tabela = "S1200" Or tabela = "S1202" Or tabela = "S1207" Or tabela = "S1280" Then
                        eventoInserido.indApuracao = BuscaIndApuracao(tabela, item.IDesocial)
                    End If
                    ' When indApuracao is 2, only the first four characters of perApur are kept,
                    ' so a seven-character value is cut to four. A Nothing or shorter perApur
                    ' throws here.
                    If eventoInserido.indApuracao = 2 Then
                        Dim APERAPUR As String = BuscaPerApur(tabela, item.IDesocial)
                        eventoInserido.perApur = APERAPUR.Substring(0, 4)
                    Else
                        ' Otherwise perApur is stored as read, and it may be Nothing when no row
                        ' matched.
                        eventoInserido.perApur = BuscaPerApur(tabela, item.IDesocial)
                    End If
                End If
                listaNova.Add(eventoInserido)
            Next
            Return listaNova

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try


    End Function


    ''' <summary>
    ''' Produces one Evento for each row whose idTipoRetorno is SUCESSO, REJEITADOS or
    ''' AGUARDANDO_PROCESSAMENTO and drops rows with any other value. The three blocks differ only
    ''' in SituacaoEnvio and idTipoRetorno. A Nothing lista throws inside the loop and yields
    ''' Nothing.
    ''' </summary>
    Public Function mostraGridS3000(lista As List(Of S3000Mapping)) As List(Of Evento)
        Try
            Dim listaNova As New List(Of Evento)
            For Each item In lista
                If item.idTipoRetorno = TipoRetorno.SUCESSO Then
                    Dim evento As Evento = New Evento
                    evento.Nome = "S3000"
                    evento.Descricao = "Exclusão de Eventos"
                    evento.IniValid = ""
                    evento.Grupo = CStr(New Utils().GetGrupo(evento.Nome))
                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtExclusao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                    evento.XSD = Utils.eventoXml(evento.Nome)
                    evento.Protocolo = item.Protocolo
                    evento.XmlRetorno = ""
                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                    evento.SituacaoEnvio = "Enviado com Sucesso"
                    evento.idTipoRetorno = TipoRetorno.SUCESSO
                    evento.NumeroRecibo = ""
                    ' Observacao names what was excluded: tpEvento S1200 with nrRecEvt 123 gives
                    ' "S1200 - 123". Id carries the S3000 row's IdESocial.
                    evento.Observacao = item.tpEvento & " - " & item.nrRecEvt
                    evento.Id = item.IdESocial
                    listaNova.Add(evento)
                End If

                If item.idTipoRetorno = TipoRetorno.REJEITADOS Then
                    Dim evento As Evento = New Evento
                    evento.Nome = "S3000"
                    evento.Descricao = "Exclusão de Eventos"
                    evento.IniValid = ""
                    evento.Grupo = CStr(New Utils().GetGrupo(evento.Nome))
                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtExclusao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                    evento.XSD = Utils.eventoXml(evento.Nome)
                    evento.Protocolo = item.Protocolo
                    evento.XmlRetorno = ""
                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                    evento.SituacaoEnvio = "Rejeitado"
                    evento.idTipoRetorno = TipoRetorno.REJEITADOS
                    evento.NumeroRecibo = ""
                    evento.Observacao = item.tpEvento & " - " & item.nrRecEvt
                    evento.Id = item.IdESocial
                    listaNova.Add(evento)
                End If

                ' Rows awaiting processing are labelled as awaiting sending.
                If item.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                    Dim evento As Evento = New Evento
                    evento.Nome = "S3000"
                    evento.Descricao = "Exclusão de Eventos"
                    evento.IniValid = ""
                    evento.Grupo = CStr(New Utils().GetGrupo(evento.Nome))
                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtExclusao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                    evento.XSD = Utils.eventoXml(evento.Nome)
                    evento.Protocolo = item.Protocolo
                    evento.XmlRetorno = ""
                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                    evento.SituacaoEnvio = "Aguardando Envio"
                    evento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                    evento.NumeroRecibo = ""
                    evento.Observacao = item.tpEvento & " - " & item.nrRecEvt
                    evento.Id = item.IdESocial
                    listaNova.Add(evento)
                End If

            Next
            Return listaNova
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    Public Function BuscaCpf(ByVal tabela As String, ByVal idEsocial As String) As String
        Try
            Using banco = New Connection().bancoESocial
                ' The table name is joined into the SQL, and only the id is a parameter. The
                ' result is Nothing when no row matches. Several matches make SingleOrDefault
                ' throw; the error is shown and the result is also Nothing.
                Dim listS3000 As String = "Select Cpf from " & tabela & " where idesocial = @idEsocial"
                Dim ValeserializadoS3000 = banco.Query(Of String)(listS3000, New With {idEsocial}).SingleOrDefault

                Return ValeserializadoS3000

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Function

    Public Function ListESocialSucesso() As List(Of S3000Mapping)
        Try
            Using banco = New Connection().bancoESocial
                ' Unlike ListESocial, this does not filter by tpAmb, so rows of every environment
                ' with idTipoRetorno 1 come back, oldest dataHora first. Rows with NULL excluido
                ' are left out.
                Dim parametros As String = "SELECT s.* FROM S3000 S WHERE S.idTipoRetorno = 1 and excluido <> 1 ORDER BY S.dataHora"
                Return banco.Query(Of S3000Mapping)(parametros, buffered:=True).ToList
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try


    End Function
    Public Function LimparLogs() As Boolean
        Try
            Using banco = New Connection().bancoESocial
                ' Flags rows with IDTipoRetorno 2 in the current environment instead of deleting
                ' them. It returns False both when no row changed and after an error.
                Dim update As String = "update S3000 set excluido = 1  where IDTipoRetorno = 2 and tpAmb = " & TipoAmbiente
                Return banco.Execute(update) <> 0

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns 0 when no row matches. An error is passed on to the caller, RetornaDados, which
    ''' shows it.
    ''' </summary>
    Public Function BuscaIndApuracao(ByVal tabela As String, ByVal idEsocial As String) As Integer
        Try
            Using banco = New Connection().bancoESocial
                Dim listS3000 As String = "Select indApuracao from " & tabela & " where idesocial = @idEsocial"
                Dim ValeserializadoS3000 = banco.Query(Of Integer)(listS3000, New With {idEsocial}).SingleOrDefault

                Return ValeserializadoS3000

            End Using
        Catch ex As Exception
            ' Throw without an argument keeps the original stack trace for RetornaDados.
            Throw
        End Try

    End Function
    Public Function BuscaPerApur(ByVal tabela As String, ByVal idEsocial As String) As String
        Try
            Using banco = New Connection().bancoESocial
                Dim listS3000 As String = "Select perApur from " & tabela & " where idesocial = @idEsocial"
                ' Returns Nothing when no row matches or after a shown error. RetornaDados calls
                ' Substring on the result when indApuracao is 2, so that case then fails.
                Dim ValeserializadoS3000 = banco.Query(Of String)(listS3000, New With {idEsocial}).SingleOrDefault

                Return ValeserializadoS3000

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

    End Function

    Public Function LimpaBase() As Boolean
        Try
            Using banco = New Connection().bancoESocial
                ' Deletes rows outright for tpAmb 2, whatever the current TipoAmbiente is. It
                ' returns True only when at least one row was removed.
                Dim select1 As String = "delete from S3000 where tpAmb = 2"
                Return banco.Execute(select1) <> 0

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Builds one unsaved S3000Mapping from values typed by hand, with the same fixed environment,
    ''' version and employer fields as RetornaDados. No database is read.
    ''' </summary>
    Public Function ApagarManual(tpEvento As String, nrRecEvt As String, cpfTrab As String, perApur As String, indApuracao As String) As List(Of S3000Mapping)
        Try
            Dim listaNova As New List(Of S3000Mapping)
            Dim eventoInserido As S3000Mapping = New S3000Mapping()
            eventoInserido.tpAmb = TipoAmbiente
            eventoInserido.verProc = VersaoAplicativoEsocial
            eventoInserido.procEmi = 1
            eventoInserido.tpInsc = 1
            eventoInserido.nrInsc = CNPJEmpregador.Substring(0, 8)
            ' A Nothing or empty input leaves the matching field at the new object's default.
            If Not String.IsNullOrEmpty(tpEvento) Then
                eventoInserido.tpEvento = tpEvento
            End If
            If Not String.IsNullOrEmpty(nrRecEvt) Then
                eventoInserido.nrRecEvt = nrRecEvt
            End If
            If Not String.IsNullOrEmpty(cpfTrab) Then
                eventoInserido.Cpf = cpfTrab
            End If
            If Not String.IsNullOrEmpty(perApur) Then
                eventoInserido.perApur = perApur
            End If
            If Not String.IsNullOrEmpty(indApuracao) Then
                ' Non-numeric text makes CInt throw, so the method shows the error and returns
                ' Nothing.
                eventoInserido.indApuracao = CInt(indApuracao)
            End If
            listaNova.Add(eventoInserido)
            ' The result always holds a single element, in the same list form that RetornaDados
            ' returns.
            Return listaNova
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try


    End Function
End Class
