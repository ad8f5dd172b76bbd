' Decides which eSocial S1299 period-closing events are due and records their outcome, using two
' connections. Movimento rows read through banco give the candidate periods, and S1299 rows in
' bancoESocial hold what was already generated. Candidates are matched to the latest stored row on
' indApuracao plus perApur, both to build events to send and to build grid rows to show. Returned
' XML is parsed, inserted once per IdESocial and logged, and results are written back with
' exclusion flags pushed to S5011 and S5013. [Shared].Ano, Mes and TipoAmbiente pick the period
' and environment, so they must be set first.
Imports System.Data.SqlClient
Imports Dapper
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.Linq

''' <summary>
''' Holds no fields. Every method opens its own connection inside a Using block, and methods that
''' need another one create a fresh S1299Business or S1298Business instance. Except GetElement, each
''' method catches any exception and returns a fallback: Nothing, False, -1, an empty list or an
''' empty string.
''' </summary>
Public Class S1299Business

    ''' <summary>
    ''' Returns a one-item list whose values are all fixed in code; nothing is read from the
    ''' connection.
    ''' </summary>
    Public Function [Get]() As List(Of S1299Mapping)

        Try


            Using banco As SqlConnection = (New Connection).banco

                Dim lista As New List(Of S1299Mapping)

                Dim evento As S1299Mapping

                evento = New S1299Mapping
                evento.indApuracao = 1
                evento.perApur = "2018-09"
                evento.tpAmb = 1
                evento.procEmi = 1
                evento.verProc = "1.301"
                evento.tpInsc = 1
                evento.nrInsc = "11222333000181"
                evento.evtRemun = "S"
                evento.evtComProd = "S"
                evento.evtContratAvNP = "S"
                evento.evtInfoComplPer = "S"
                lista.Add(evento)

                Dim sql As String = ""


                Return lista


            End Using
        Catch ex As Exception
            ' Unlike the other methods, this Catch returns Nothing without showing a message.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Records the processing result for the S1299 row whose IdESocial matches. listLog is optional
    ''' and never read here. A database error shows a message box and returns False.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String, Optional listLog As List(Of LogXml) = Nothing) As Boolean
        Try


            Using bancoESOcial As SqlConnection = (New Connection).bancoESocial

                ' Only the success branch stores numeroRecibo and runs the S5011 and S5013
                ' cascades. A failed result keeps whatever receipt the row already had.
                If retornoProcessamento Then

                    ' Both cascades run before this row's own UPDATE, on separate connections.
                    ' Their Boolean results are not checked, so a failed cascade does not stop the
                    ' update.
                    AtualizaS5011()
                    AtualizaS5013()

                    ' Dapper binds each @name to the member of the anonymous object with the same
                    ' name. The affected-row test is stored but not used for the return value.
                    Dim tabela As Boolean = (Dapper.SqlMapper.Execute(
                                            bancoESOcial,
                                            <SQL>UPDATE S1299 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial</SQL>.Value,
                                            New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, IdESocial}
                                        ) <> 0)


                    ' The Boolean from S1298Business.VerificaFechamento only overwrites the local
                    ' parameter. It does not change what this method returns.
                    retornoProcessamento = New S1298Business().VerificaFechamento(IdESocial)

                    ' True is returned even when no S1299 row matched IdESocial. Only an exception
                    ' yields False.
                    Return True


                Else


                    ' Same UPDATE without the numeroRecibo column.
                    Dim tabela As Boolean = (Dapper.SqlMapper.Execute(
                                            bancoESOcial,
                                            <SQL>UPDATE S1299 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial</SQL>.Value,
                                            New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, IdESocial}
                                        ) <> 0)

                    Return True

                End If


            End Using

        Catch ex As Exception

            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Adds one S1299 row. Every @ parameter is filled by Dapper from the S1299Mapping property
    ''' with the same name. Returns True when at least one row was inserted. On an exception it
    ''' shows the error and returns False.
    ''' </summary>
    Public Function Insert(S1299 As S1299Mapping, IDTipoRetorno As Integer) As Boolean

        Try


            Using bancoESocial As SqlConnection = (New Connection().bancoESocial)

                ' IDTipoRetorno is written into the SQL text as a number literal rather than
                ' bound. Excluido is always inserted as 0, so every new row starts out not
                ' excluded. The column list and VALUES list must stay in the same order.
                Dim query As String = "INSERT INTO S1299(" _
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
                                      & " indApuracao," _
                                      & " perApur," _
                                      & " indGuia," _
                                      & " tpAmb," _
                                      & " procEmi," _
                                      & " verProc," _
                                      & " tpInsc," _
                                      & " nrInsc," _
                                      & " evtRemun," _
                                      & " evtComProd," _
                                      & " evtContratAvNP," _
                                      & " evtInfoComplPer," _
                                      & " Excluido" _
                                      & ") VALUES (" _
                                      & " @idESocial," _
                                      & " @protocolo," _
                                      & " @retornoProcessamento," _
                                      & " @mensagemProcessamento," _
                                      & " @dataHora," _
                                      & " @usuario," _
                                      & " @maquina, " _
                                      & IDTipoRetorno & "," _
                                      & " @IDOperacao," _
                                      & " @numeroRecibo," _
                                      & " @indApuracao," _
                                      & " @perApur," _
                                      & " @indGuia," _
                                      & " @tpAmb," _
                                      & " @procEmi," _
                                      & " @verProc," _
                                      & " @tpInsc," _
                                      & " @nrInsc," _
                                      & " @evtRemun," _
                                      & " @evtComProd," _
                                      & " @evtContratAvNP," _
                                      & " @evtInfoComplPer," _
                                      & " 0);"

                ' Execute returns the affected-row count. A single-row INSERT gives 1, so the
                ' comparison yields True.
                Dim tabela As Boolean = (Dapper.SqlMapper.Execute(bancoESocial, query, S1299) <> 0)


                Return tabela

            End Using

        Catch ex As Exception

            MsgBox(ex.ToString)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Builds the S1299 events that still have to be generated for the current period. Every
    ''' payroll period from ListFolha is compared with the latest stored eSocial rows. eventoList is
    ''' optional and not read.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional eventoList As List(Of Evento) = Nothing) As List(Of S1299Mapping)

        Try

            Dim evento As S1299Mapping
            Dim listaEvento As New List(Of S1299Mapping)
            ' If any of these three loads fails, it returns Nothing, and the later .Count or For
            ' Each throws. The Catch then turns that into a message and a Nothing result.
            Dim listEsocial As List(Of S1299Mapping) = (New S1299Business).ListESocial()
            Dim listFolha As List(Of S1299Mapping) = (New S1299Business).ListFolha()
            Dim listEsocialS1298 As List(Of S1298Mapping) = (New S1298Business).ListESocial()

            ' When nothing is stored for the period yet, every candidate period becomes a new
            ' INCLUSAO event.
            If listEsocial.Count = 0 Then

                For Each folha In listFolha

                    evento = New S1299Mapping
                    evento.Usuario = UsuarioBanco
                    evento.Maquina = Environment.MachineName
                    evento.indApuracao = folha.indApuracao
                    evento.perApur = folha.perApur
                    ' indGuia is left without a value. DeserializeXML sets it only when the
                    ' returned XML carries that element.
                    evento.indGuia = Nothing
                    evento.tpAmb = TipoAmbiente
                    evento.procEmi = 1
                    evento.verProc = VersaoAplicativoEsocial
                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                    evento.tpInsc = 1
                    ' Only the first 8 characters of CNPJEmpregador are kept. A shorter value
                    ' makes Substring throw, which ends the whole method with Nothing.
                    evento.nrInsc = CNPJEmpregador.Substring(0, 8)
                    ' The format-and-parse round trip drops fractional seconds. The stored
                    ' dataHora is later matched by exact equality in ListESocial and
                    ' RetornaIDOperacao.
                    evento.dataHora = (CDate(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")))
                    evento.evtRemun = folha.evtRemun
                    evento.evtPgtos = folha.evtPgtos
                    evento.evtComProd = folha.evtComProd
                    evento.evtContratAvNP = folha.evtContratAvNP
                    evento.evtInfoComplPer = folha.evtInfoComplPer
                    listaEvento.Add(evento)

                Next
            Else

                ' With stored rows present, each candidate period is looked up by the pair
                ' indApuracao plus perApur.
                For Each folha In listFolha

                    ' Count is 0 when no stored row has both the same indApuracao and the same
                    ' perApur.
                    Dim existeESocial As Integer = (From x In listEsocial
                                                    Where x.indApuracao = folha.indApuracao AndAlso x.perApur = folha.perApur
                                                    Select x).Count

                    If existeESocial = 0 Then

                        evento = New S1299Mapping
                        evento.Usuario = UsuarioBanco
                        evento.Maquina = Environment.MachineName
                        evento.indApuracao = folha.indApuracao
                        evento.perApur = folha.perApur
                        evento.indGuia = Nothing
                        evento.tpAmb = TipoAmbiente
                        evento.procEmi = 1
                        evento.verProc = VersaoAplicativoEsocial
                        evento.IDOperacao = OperacaoEvento.INCLUSAO
                        evento.tpInsc = 1
                        evento.nrInsc = CNPJEmpregador.Substring(0, 8)
                        evento.dataHora = (CDate(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")))
                        evento.evtRemun = folha.evtRemun
                        evento.evtPgtos = folha.evtPgtos
                        evento.evtComProd = folha.evtComProd
                        evento.evtContratAvNP = folha.evtContratAvNP
                        evento.evtInfoComplPer = folha.evtInfoComplPer
                        listaEvento.Add(evento)
                    Else

                        ' SingleOrDefault throws if ListESocial returned two rows for the same
                        ' pair, for example when two rows share the maximum dataHora. The count
                        ' above guarantees at least one match, so VerificaStatus is never Nothing
                        ' here.
                        Dim VerificaStatus = (From x In listEsocial
                                              Where x.indApuracao = folha.indApuracao AndAlso x.perApur = folha.perApur).SingleOrDefault

                        ' A period is generated again when its latest row is rejected or marked
                        ' excluido. It is also generated again when idTipoRetorno is 5 and
                        ' S1298Business.ListESocial returned at least one row. Example: a latest
                        ' row with idTipoRetorno 5 and an empty S1298 list is skipped. Any other
                        ' status is skipped as well.
                        If If(VerificaStatus.idTipoRetorno = TipoRetorno.REJEITADOS Or VerificaStatus.excluido = True, True, False) OrElse If(VerificaStatus.idTipoRetorno = 5 AndAlso listEsocialS1298.Count > 0, True, False) Then

                            evento = New S1299Mapping
                            evento.Usuario = UsuarioBanco
                            evento.Maquina = Environment.MachineName
                            evento.indApuracao = folha.indApuracao
                            evento.perApur = folha.perApur
                            evento.indGuia = Nothing
                            evento.tpAmb = TipoAmbiente
                            evento.procEmi = 1
                            evento.verProc = VersaoAplicativoEsocial
                            evento.IDOperacao = OperacaoEvento.INCLUSAO
                            evento.dataHora = (CDate(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")))
                            evento.tpInsc = 1
                            evento.nrInsc = CNPJEmpregador.Substring(0, 8)
                            evento.evtRemun = folha.evtRemun
                            evento.evtPgtos = folha.evtPgtos
                            evento.evtComProd = folha.evtComProd
                            evento.evtContratAvNP = folha.evtContratAvNP
                            evento.evtInfoComplPer = folha.evtInfoComplPer
                            listaEvento.Add(evento)

                        End If

                    End If

                Next

            End If

            ' May be empty when every period already has a stored row that does not need a new
            ' send.
            Return listaEvento

        Catch ex As Exception

            MsgBox(ex.ToString)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns the latest S1299 row for each indApuracao and perApur in the current environment and
    ''' period. In December it also includes the rows for the annual period.
    ''' </summary>
    Public Function ListESocial() As List(Of S1299Mapping)

        Try

            Using bancoESocial As SqlConnection = (New Connection().bancoESocial)

                Dim lista As New List(Of S1299Mapping)

                ' Example: Ano "2018" and Mes "9" give "2018-09". PadLeft only adds zeros on the
                ' left, so Mes "12" stays "12".
                Dim perApur As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0"c)
                ' The derived table keeps MAX(dataHora) for each pair, and the join brings back
                ' the full row holding that time. Rows that tie on the maximum time are all
                ' returned. TipoAmbiente is concatenated into the text, while perApur is bound as
                ' a parameter.
                Dim sql As String = "SELECT S1299.* FROM S1299 INNER JOIN( SELECT indApuracao, perApur, MAX ( datahora) AS datahora FROM S1299 WHERE tpAmb = " & [Shared].TipoAmbiente & " and perApur = @perApur GROUP BY indApuracao, perApur ) AS tb1 ON tb1.indApuracao = S1299.indApuracao AND tb1.perApur = S1299.perApur AND S1299.dataHora = tb1.datahora"
                lista = Dapper.SqlMapper.Query(Of S1299Mapping)(bancoESocial, sql, New With {perApur}).ToList

                ' Mes is compared with the number 12 by VB conversion, so the text "12" matches.
                If [Shared].Mes = 12 Then
                    Dim sqlS1299Mensal As String = "SELECT S1299.* FROM S1299 INNER JOIN( SELECT indApuracao, perApur, MAX ( datahora) AS datahora FROM S1299 WHERE tpAmb = " & [Shared].TipoAmbiente & " and perApur = @perApur GROUP BY indApuracao, perApur ) AS tb1 ON tb1.indApuracao = S1299.indApuracao AND tb1.perApur = S1299.perApur AND S1299.dataHora = tb1.datahora"
                    ' The annual period uses the bare year as perApur, for example "2018", with
                    ' the same latest-row query.
                    Dim listaS1299Mensal As List(Of S1299Mapping) = Dapper.SqlMapper.Query(Of S1299Mapping)(bancoESocial, sqlS1299Mensal, New With {.perApur = [Shared].Ano}).ToList
                    lista.AddRange(listaS1299Mensal)
                End If

                Return lista


            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns exactly what ListFiltro produces. A Nothing from ListFiltro is passed on unchanged.
    ''' </summary>
    Public Function ListFolha() As List(Of S1299Mapping)

        Try

            Dim lista As New List(Of S1299Mapping)

            lista = ListFiltro()


            Return lista

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Turns candidate periods and stored rows into grid rows. Every row is named S1299 and carries
    ''' indApuracao and perApur in Observacao. A first pass covers candidate periods, and a second
    ''' pass covers stored rows that have no candidate period. A failure shows the error and returns
    ''' an empty list.
    ''' </summary>
    Public Function mostraGridS1299(listESocial As List(Of S1299Mapping), listFolha As List(Of S1299Mapping)) As List(Of Evento)

        Try

            Dim eventos As New List(Of Evento)
            Dim eventoView As Evento


            ' With nothing stored, every candidate is shown as waiting to be sent, with empty
            ' protocol, receipt and Id.
            If listESocial.Count = 0 Then

                For Each folha In listFolha

                    eventoView = New Evento
                    eventoView.Nome = "S1299"
                    eventoView.Descricao = "Fechamento dos Eventos Periódicos"
                    eventoView.IniValid = ""
                    eventoView.Grupo = CInt(New Utils().GetGrupo(eventoView.Nome))
                    ' The schema address ends in the XSD version that Utils.RetornaVersaoXSD
                    ' returns for the event's XSD name and VersaoEsocial.
                    eventoView.Schema = "http://www.esocial.gov.br/schema/evt/evtFechaEvPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoView.Nome), VersaoEsocial)
                    eventoView.XSD = Utils.eventoXml(eventoView.Nome)
                    eventoView.Protocolo = ""
                    eventoView.XmlRetorno = ""
                    eventoView.IDOperacao = OperacaoEvento.INCLUSAO
                    eventoView.SituacaoEnvio = "Aguardando Envio"
                    eventoView.idTipoRetorno = TipoRetorno.NAO_GERADO
                    eventoView.NumeroRecibo = ""
                    eventoView.Observacao = "indApuracao: " & folha.indApuracao & " perApur: " & folha.perApur
                    eventoView.Id = ""
                    eventos.Add(eventoView)

                Next

            Else

                For Each folha In listFolha

                    ' Candidates without any stored row for the same pair get the same
                    ' waiting-to-send row as above.
                    Dim existeESocial As Integer = (From x In listESocial
                                                    Where x.indApuracao = folha.indApuracao AndAlso x.perApur = folha.perApur
                                                    Select x).Count

                    If existeESocial = 0 Then

                        eventoView = New Evento
                        eventoView.Nome = "S1299"
                        eventoView.Descricao = "Fechamento dos Eventos Periódicos"
                        eventoView.IniValid = ""
                        eventoView.Grupo = CInt(New Utils().GetGrupo(eventoView.Nome))
                        eventoView.Schema = "http://www.esocial.gov.br/schema/evt/evtFechaEvPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoView.Nome), VersaoEsocial)
                        eventoView.XSD = Utils.eventoXml(eventoView.Nome)
                        eventoView.Protocolo = ""
                        eventoView.XmlRetorno = ""
                        eventoView.IDOperacao = OperacaoEvento.INCLUSAO
                        eventoView.SituacaoEnvio = "Aguardando Envio"
                        eventoView.idTipoRetorno = TipoRetorno.NAO_GERADO
                        eventoView.NumeroRecibo = ""
                        eventoView.Observacao = "indApuracao: " & folha.indApuracao & " perApur: " & folha.perApur
                        eventoView.Id = ""
                        eventos.Add(eventoView)

                    Else

                        ' As in RETORNA_DADOS, a duplicate latest row for the pair makes
                        ' SingleOrDefault throw. The whole grid then comes back empty.
                        Dim VerificaStatus = (From x In listESocial
                                              Where x.indApuracao = folha.indApuracao AndAlso x.perApur = folha.perApur).SingleOrDefault

                        ' This makes one extra query per matched period. It reads IDOperacao from
                        ' the row that has the same pair and exact dataHora. It returns 0 when no
                        ' row or more than one row matches.
                        VerificaStatus.IDOperacao = (New S1299Business().RetornaIDOperacao(VerificaStatus.indApuracao, VerificaStatus.perApur, VerificaStatus.dataHora))

                        ' Rows whose idTipoRetorno is not 1, 2, 3 or 5 add nothing to the grid.
                        Select Case VerificaStatus.idTipoRetorno

                            Case 1
                                ' In case 1, an excluded row is shown as a fresh waiting-to-send
                                ' event. A row that is not excluded is shown as concluded, with
                                ' its protocol, receipt and Id, only when idTipoRetorno also
                                ' equals TipoRetorno.SUCESSO.
                                If If(VerificaStatus.excluido = True, True, False) Then

                                    eventoView = New Evento
                                    eventoView.Nome = "S1299"
                                    eventoView.Descricao = "Fechamento dos Eventos Periódicos"
                                    eventoView.IniValid = ""
                                    eventoView.Grupo = CInt(New Utils().GetGrupo(eventoView.Nome))
                                    eventoView.Schema = "http://www.esocial.gov.br/schema/evt/evtFechaEvPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoView.Nome), VersaoEsocial)
                                    eventoView.XSD = Utils.eventoXml(eventoView.Nome)
                                    eventoView.Protocolo = ""
                                    eventoView.XmlRetorno = ""
                                    eventoView.IDOperacao = OperacaoEvento.INCLUSAO
                                    eventoView.SituacaoEnvio = "Aguardando Envio"
                                    eventoView.idTipoRetorno = TipoRetorno.NAO_GERADO
                                    eventoView.NumeroRecibo = ""
                                    eventoView.Observacao = "indApuracao: " & folha.indApuracao & " perApur: " & folha.perApur
                                    eventoView.Id = ""
                                    eventos.Add(eventoView)

                                ElseIf VerificaStatus.idTipoRetorno = TipoRetorno.SUCESSO Then

                                    eventoView = New Evento
                                    eventoView.Nome = "S1299"
                                    eventoView.Descricao = "Fechamento dos Eventos Periódicos"
                                    eventoView.IniValid = ""
                                    eventoView.Grupo = CInt(New Utils().GetGrupo(eventoView.Nome))
                                    eventoView.Schema = "http://www.esocial.gov.br/schema/evt/evtFechaEvPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoView.Nome), VersaoEsocial)
                                    eventoView.XSD = Utils.eventoXml(eventoView.Nome)
                                    eventoView.Protocolo = VerificaStatus.Protocolo
                                    eventoView.XmlRetorno = VerificaStatus.mensagemProcessamento
                                    eventoView.IDOperacao = VerificaStatus.IDOperacao
                                    eventoView.SituacaoEnvio = "Concluído"
                                    eventoView.idTipoRetorno = TipoRetorno.SUCESSO
                                    eventoView.NumeroRecibo = VerificaStatus.numeroRecibo
                                    eventoView.Observacao = "indApuracao: " & folha.indApuracao & " perApur: " & folha.perApur
                                    eventoView.Id = VerificaStatus.IdESocial
                                    eventos.Add(eventoView)

                                End If


                            ' Shown as rejected. The stored protocol, message and receipt are
                            ' kept, so the user can see why.
                            Case 2

                                eventoView = New Evento
                                eventoView.Nome = "S1299"
                                eventoView.Descricao = "Fechamento dos Eventos Periódicos"
                                eventoView.IniValid = ""
                                eventoView.Grupo = CInt(New Utils().GetGrupo(eventoView.Nome))
                                eventoView.Schema = "http://www.esocial.gov.br/schema/evt/evtFechaEvPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoView.Nome), VersaoEsocial)
                                eventoView.XSD = Utils.eventoXml(eventoView.Nome)
                                eventoView.Protocolo = VerificaStatus.Protocolo
                                eventoView.XmlRetorno = VerificaStatus.mensagemProcessamento
                                eventoView.IDOperacao = VerificaStatus.IDOperacao
                                eventoView.SituacaoEnvio = "Rejeitado"
                                eventoView.idTipoRetorno = TipoRetorno.REJEITADOS
                                eventoView.NumeroRecibo = VerificaStatus.numeroRecibo
                                eventoView.Observacao = "indApuracao: " & folha.indApuracao & " perApur: " & folha.perApur
                                eventoView.Id = VerificaStatus.IdESocial
                                eventos.Add(eventoView)

                            ' Still waiting for processing. The stored Id is kept so the result
                            ' can later be matched back to this row.
                            Case 3

                                eventoView = New Evento
                                eventoView.Nome = "S1299"
                                eventoView.Descricao = "Fechamento dos Eventos Periódicos"
                                eventoView.IniValid = ""
                                eventoView.Grupo = CInt(New Utils().GetGrupo(eventoView.Nome))
                                eventoView.Schema = "http://www.esocial.gov.br/schema/evt/evtFechaEvPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoView.Nome), VersaoEsocial)
                                eventoView.XSD = Utils.eventoXml(eventoView.Nome)
                                eventoView.Protocolo = VerificaStatus.Protocolo
                                eventoView.XmlRetorno = VerificaStatus.mensagemProcessamento
                                eventoView.IDOperacao = VerificaStatus.IDOperacao
                                eventoView.SituacaoEnvio = "Aguardando Processamento"
                                eventoView.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                                eventoView.NumeroRecibo = VerificaStatus.numeroRecibo
                                eventoView.Observacao = "indApuracao: " & folha.indApuracao & " perApur: " & folha.perApur
                                eventoView.Id = VerificaStatus.IdESocial
                                eventos.Add(eventoView)

                            ' Shown as waiting to be sent, with blank protocol, receipt and Id.
                            ' The status itself is kept as the literal 5 rather than reset to
                            ' NAO_GERADO.
                            Case 5

                                eventoView = New Evento
                                eventoView.Nome = "S1299"
                                eventoView.Descricao = "Fechamento dos Eventos Periódicos"
                                eventoView.IniValid = ""
                                eventoView.Grupo = CInt(New Utils().GetGrupo(eventoView.Nome))
                                eventoView.Schema = "http://www.esocial.gov.br/schema/evt/evtFechaEvPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoView.Nome), VersaoEsocial)
                                eventoView.XSD = Utils.eventoXml(eventoView.Nome)
                                eventoView.Protocolo = ""
                                eventoView.XmlRetorno = ""
                                eventoView.IDOperacao = OperacaoEvento.INCLUSAO
                                eventoView.SituacaoEnvio = "Aguardando Envio"
                                eventoView.idTipoRetorno = 5
                                eventoView.NumeroRecibo = ""
                                eventoView.Observacao = "indApuracao: " & folha.indApuracao & " perApur: " & folha.perApur
                                eventoView.Id = ""
                                eventos.Add(eventoView)

                        End Select

                    End If

                Next

                ' The second pass only looks at rows whose status is SUCESSO,
                ' AGUARDANDO_PROCESSAMENTO or 5. Rows with any other status are dropped here.
                listESocial = listESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO OrElse x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO OrElse x.idTipoRetorno = 5).ToList

                For Each e In listESocial

                    Dim existeFolha As Integer = (From x In listFolha
                                                  Where x.indApuracao = e.indApuracao AndAlso x.perApur = e.perApur
                                                  Select x).Count

                    ' Stored rows whose period is no longer a candidate get a grid row only while
                    ' they still wait for processing. SUCESSO and status-5 rows add nothing in
                    ' this pass.
                    If existeFolha = 0 Then

                        If e.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then

                            eventoView = New Evento
                            eventoView.Nome = "S1299"
                            eventoView.Descricao = "Fechamento dos Eventos Periódicos"
                            eventoView.IniValid = ""
                            eventoView.Grupo = CInt(New Utils().GetGrupo(eventoView.Nome))
                            eventoView.Schema = "http://www.esocial.gov.br/schema/evt/evtFechaEvPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoView.Nome), VersaoEsocial)
                            eventoView.XSD = Utils.eventoXml(eventoView.Nome)
                            eventoView.Protocolo = e.Protocolo
                            eventoView.XmlRetorno = e.mensagemProcessamento
                            eventoView.IDOperacao = e.IDOperacao
                            eventoView.SituacaoEnvio = "Aguardando Processamento"
                            eventoView.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            eventoView.NumeroRecibo = e.numeroRecibo
                            eventoView.Observacao = "indApuracao: " & e.indApuracao & " perApur: " & e.perApur
                            eventoView.Id = e.IdESocial
                            eventos.Add(eventoView)

                        End If

                    End If

                Next

            End If


            Return eventos

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return New List(Of Evento)
        End Try

    End Function

    ''' <summary>
    ''' Looks up the IDOperacao of the S1299 row with this exact indApuracao, perApur and dataHora.
    ''' Nothing converts to 0 for Integer, so no match and errors both give 0, and errors also show
    ''' a message box.
    ''' </summary>
    Public Function RetornaIDOperacao(indApuracao As Integer, perApur As String, DataHora As DateTime) As Integer

        Try

            Using bancoESocial As SqlConnection = (New Connection).bancoESocial

                Dim sql As String = "SELECT IDOperacao FROM S1299 WHERE indApuracao = @indApuracao AND perApur = @perApur and dataHora = @dataHora"
                ' SingleOrDefault gives 0 when there is no match and throws when several rows
                ' match. A throw is handled like any other error.
                Dim IDOperacao = Dapper.SqlMapper.Query(Of Integer)(bancoESOcial, sql, New With {indApuracao, perApur, .dataHora = DataHora}).SingleOrDefault


                Return IDOperacao


            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Derives the candidate closing periods from the payroll database. A period qualifies only
    ''' when no Movimento row for the company, firm, year and month has Encerrado "N".
    ''' </summary>
    Public Function ListFiltro() As List(Of S1299Mapping)

        Try
            ' This uses the payroll connection banco, not the eSocial one used by most other
            ' methods.
            Using banco As SqlConnection = (New Connection).banco

                Dim lista As New List(Of S1299Mapping)

                Dim perApur As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0"c)

                Dim sql As String = "SELECT ID, Ano, mes, Encerrado FROM Movimento WHERE codemp = @codemp and CodFirma = @CodFirma and ano = @ano and mes = @mes"
                Dim listS1299 As List(Of S1299Consultar) = Dapper.SqlMapper.Query(Of S1299Consultar)(banco, sql, New With {.codemp = [Shared].Empresa, .CodFirma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes}).ToList

                ' Example: a Movimento row for Ano 2018 and Mes 9 with Encerrado "N" makes this
                ' True, so the list stays empty. If no Movimento rows are found at all, a
                ' candidate is produced.
                Dim existeMovimento As Boolean = (From x In listS1299
                                                  Where x.Ano = CInt([Shared].Ano) AndAlso
                                                        x.Mes = CInt([Shared].Mes) AndAlso
                                                        x.Encerrado = "N").Any

                If existeMovimento = False Then

                    Dim evento As New S1299Mapping
                    evento.indApuracao = 1
                    evento.perApur = perApur
                    evento.evtRemun = "S"
                    ' evtPgtos is "S" or "N" from ValoresParametros. It can also be Nothing when
                    ' no parameter row exists, or "" after an error.
                    evento.evtPgtos = PossuiLiquidos()
                    evento.evtComProd = "N"
                    evento.evtContratAvNP = "N"
                    evento.evtInfoComplPer = "N"
                    lista.Add(evento)

                    ' In December a second candidate with indApuracao 2 is added for the whole
                    ' year.
                    If [Shared].Mes = 12 Then
                        evento = New S1299Mapping
                        evento.indApuracao = 2
                        ' perApur is the bare year here, matching the annual lookups in
                        ' ListESocial and ListESocialSucesso.
                        evento.perApur = [Shared].Ano
                        evento.evtRemun = "S"
                        evento.evtPgtos = PossuiLiquidos()
                        evento.evtComProd = "N"
                        evento.evtContratAvNP = "N"
                        evento.evtInfoComplPer = "N"
                        lista.Add(evento)
                    End If

                End If

                ' The list holds zero, one or two candidates.
                Return lista

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    Public Function UpdateEventoAceito(s1299 As S1299Mapping) As Boolean

        Try

            Using bancoESocial As SqlConnection = (New Connection().bancoESocial)

                Dim tabela As Integer = (Dapper.SqlMapper.Execute(bancoESocial,
                                                                  "UPDATE logXml SET protocolo = @protocolo WHERE id = @idESocial", s1299))

                Return True

            End Using

        Catch ex As Exception

            MsgBox(ex.ToString)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Returns every successful, non-excluded S1299 row for the current period and environment,
    ''' oldest first. In December the annual rows are appended after them.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S1299Mapping)

        Try


            Using bancoESocial As SqlConnection = (New Connection().bancoESocial)

                Dim perApur As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0"c)
                ' excluido <> 1 also leaves out rows whose excluido is NULL, because SQL treats
                ' that comparison as unknown. Unlike ListESocial, all matching rows are returned,
                ' not only the latest per pair.
                Dim sql As String = "SELECT s.* FROM S1299 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @perApur and s.tpAmb = " & [Shared].TipoAmbiente & " ORDER BY S.dataHora"
                Dim ListaS1299 As List(Of S1299Mapping) = Dapper.SqlMapper.Query(Of S1299Mapping)(bancoESocial, sql, New With {perApur}).ToList

                If [Shared].Mes = 12 Then
                    Dim sqlMensal As String = "SELECT s.* FROM S1299 S WHERE S.idTipoRetorno = 1  and s.excluido <> 1 and s.perApur = @perApur and s.tpAmb = " & [Shared].TipoAmbiente & " ORDER BY S.dataHora"
                    Dim listaMensal As List(Of S1299Mapping) = Dapper.SqlMapper.Query(Of S1299Mapping)(bancoESocial, sqlMensal, New With {.perApur = [Shared].Ano}).ToList
                    ListaS1299.AddRange(listaMensal)
                End If

                Return ListaS1299

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Given an S1298 IdESocial, marks the S1299 row it points to as excluded. Returns True only
    ''' when exactly one S1298 row exists and its idEsocialEvento is non-empty.
    ''' </summary>
    Public Function RetornaEstadoEsocial(idEsocial As String) As Boolean

        Try

            Using bancoESocial As SqlConnection = (New Connection().bancoESocial)

                Dim existeRegistro As String = "select count(*) from S1298 where idEsocial = @id"
                ' A count of 0, or more than 1, skips the update and returns False.
                Dim Resultado As Integer = Dapper.SqlMapper.Query(Of Integer)(bancoESocial, existeRegistro, New With {.id = idEsocial}).SingleOrDefault

                If Resultado = 1 Then

                    Dim ConsultaIDESocial As String = "select idEsocialEvento from S1298 where idEsocial = @id"
                    Dim ResultadoIDESocial As String = Dapper.SqlMapper.Query(Of String)(bancoESocial, ConsultaIDESocial, New With {.id = idEsocial}).SingleOrDefault

                    If String.IsNullOrEmpty(ResultadoIDESocial) = False Then

                        Dim sql As String = "Update S1299 set excluido = 1 where idEsocial = @id"
                        ' The S1299 row is found by the S1298 row's idEsocialEvento, not by the id
                        ' passed in. True is returned even when no S1299 row matched.
                        Dim tabela As Boolean = (Dapper.SqlMapper.Execute(bancoESOcial, sql, New With {.id = ResultadoIDESocial}) <> 0)
                        Return True

                    End If

                    Return False

                End If

                Return False

            End Using


        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes every S1299 row with tpAmb 2, in every period. Returns True only when at least one
    ''' row was removed.
    ''' </summary>
    Public Function LimpaBase() As Boolean

        Try


            Using bancoESocial As SqlConnection = (New Connection().bancoESocial)

                Dim sql As String = "delete from S1299 where tpAmb = 2"
                Dim tabela As Boolean = (Dapper.SqlMapper.Execute(bancoESOcial, sql) <> 0)
                Return tabela

            End Using

        Catch ex As Exception

            MsgBox(ex.ToString)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Pushes S1299 exclusion flags down to S5011 rows linked by IDEsocialEvento. Returns True
    ''' after the loop whatever the row counts are.
    ''' </summary>
    Public Function AtualizaS5011() As Boolean

        Try


            Using bancoESocial As SqlConnection = (New Connection().bancoESocial)

                ' Despite the LEFT JOIN, the <> test drops S1299 rows with no S5011 match, because
                ' a NULL comparison is never true. Only linked pairs whose flags differ are
                ' returned.
                Dim listAlterado As String = "SELECT s1299.IdESocial, S1299.excluido as S1299Excluido, S5011.excluido as S5011Excluido FROM s1299 LEFT JOIN S5011 on s1299.idESocial = S5011.IDEsocialEvento where (S1299.excluido <> S5011.excluido)"
                Dim lista As List(Of S1299AtualizaS5011) = Dapper.SqlMapper.Query(Of S1299AtualizaS5011)(bancoESocial, listAlterado).ToList

                For Each x In lista

                    ' Each differing pair sets S5011.excluido to 1. When S1299 is 0 and S5011 is
                    ' already 1, nothing changes, so the flag is never cleared.
                    Dim sql As String = "Update S5011 set excluido = 1 where idEsocialEvento = @id"
                    Dim tabela As Boolean = (Dapper.SqlMapper.Execute(bancoESOcial, sql, New With {.id = x.idEsocial}) <> 0)

                Next

                Return True

            End Using

        Catch ex As Exception

            MsgBox(ex.ToString)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Same cascade as AtualizaS5011, applied to S5013 rows linked by IDEsocialEvento.
    ''' </summary>
    Public Function AtualizaS5013() As Boolean

        Try


            Using bancoESocial As SqlConnection = (New Connection().bancoESocial)

                ' Only linked S1299 and S5013 pairs with differing flags come back, because the
                ' NULL rows of the LEFT JOIN fail the <> test.
                Dim listAlterado As String = "SELECT s1299.IdESocial, S1299.excluido as S1299Excluido, S5013.excluido as S5013Excluido FROM s1299 LEFT JOIN S5013 on s1299.idESocial = S5013.IDEsocialEvento Where (S1299.excluido <> S5013.excluido)"
                Dim lista As List(Of S1299AtualizaS5013) = Dapper.SqlMapper.Query(Of S1299AtualizaS5013)(bancoESocial, listAlterado).ToList

                For Each x In lista

                    Dim sql As String = "Update S5013 set excluido = 1 where idEsocialEvento = @id"
                    Dim tabela As Boolean = (Dapper.SqlMapper.Execute(bancoESOcial, sql, New With {.id = x.idEsocial}) <> 0)

                Next

                Return True

            End Using

        Catch ex As Exception

            MsgBox(ex.ToString)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Returns the latest S1299 row for the current period and environment. In December it adds the
    ''' latest annual row.
    ''' </summary>
    Public Function VerificaFechamento() As List(Of S1299Mapping)

        Try


            Using bancoESocial As SqlConnection = (New Connection().bancoESocial)

                Dim lista As New List(Of S1299Mapping)
                Dim ListaFechamento As S1299Mapping
                Dim perApur As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0"c)

                ' The latest row is found for every pair in the environment, and only then
                ' filtered to perApur. The result is still the latest row for each indApuracao of
                ' this period.
                Dim sql As String = "SELECT S.* FROM S1299 s INNER JOIN( SELECT f.indApuracao, f.perApur, MAX( f.dataHora) AS dataHora FROM S1299 F WHERE f.tpAmb = " & [Shared].TipoAmbiente & " GROUP BY f.indApuracao, f.perApur ) AS tb ON s.perApur = tb.perApur AND s.indApuracao = tb.indApuracao AND s.dataHora = tb.dataHora WHERE S.perApur = @perApur"
                ' SingleOrDefault gives Nothing when nothing is stored. It throws when the period
                ' has more than one indApuracao or a tie on dataHora, and the Catch then returns
                ' Nothing.
                ListaFechamento = Dapper.SqlMapper.Query(Of S1299Mapping)(bancoESocial, sql, New With {perApur}).SingleOrDefault
                ' A Nothing result is still added, so callers can receive a list whose entries are
                ' Nothing.
                lista.Add(ListaFechamento)

                If [Shared].Mes = 12 Then
                    Dim sqlMensal As String = "SELECT S.* FROM S1299 s INNER JOIN( SELECT f.indApuracao, f.perApur, MAX( f.dataHora) AS dataHora FROM S1299 F WHERE f.tpAmb = " & [Shared].TipoAmbiente & " GROUP BY f.indApuracao, f.perApur ) AS tb ON s.perApur = tb.perApur AND s.indApuracao = tb.indApuracao AND s.dataHora = tb.dataHora WHERE S.perApur = @perApur"
                    Dim ListaFechamentoMensal As S1299Mapping = Dapper.SqlMapper.Query(Of S1299Mapping)(bancoESocial, sqlMensal, New With {.perApur = [Shared].Ano}).SingleOrDefault
                    lista.Add(ListaFechamentoMensal)
                End If

                Return lista

            End Using

        Catch ex As Exception


            MsgBox(ex.ToString)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Reads an XML holding an evento element and a recibo element, each wrapping an eSocial
    ''' element, into an S1299Mapping. It inserts the mapping and writes the log only when no S1299
    ''' row with that IdESocial exists yet. The mapping is returned either way, or Nothing on any
    ''' error.
    ''' </summary>
    Public Function DeserializeXML(xml As String) As S1299Mapping

        Try

            ' If either element is missing, GetElement returns Nothing and ToString throws. The
            ' Catch then shows the error and returns Nothing.
            Dim xdoc As XDocument = XDocument.Parse(xml)
            Dim xeventoXml As XElement = GetElement(xdoc, "evento")
            Dim eventoXml As String = xeventoXml.ToString

            ' Each extracted element is serialized and parsed again, so the next search and
            ' ReadXml work on it as a document of its own.
            Dim xdocEvento As XDocument = XDocument.Parse(eventoXml)

            Dim xeventoXmlEvento As XElement = GetElement(xdocEvento, "eSocial")
            Dim eventoXmlEvento As String = xeventoXmlEvento.ToString

            Dim xdocEventoEvento As XDocument = XDocument.Parse(eventoXmlEvento)

            Dim dsEvento As New DataSet

            ' DataSet.ReadXml turns nested elements into tables named after them. This is why the
            ' event data is read later through tables such as ideEvento and infoFech.
            dsEvento.ReadXml(xdocEventoEvento.CreateReader)

            Dim xreciboXml As XElement = GetElement(xdoc, "recibo")
            Dim ReciboXml As String = xreciboXml.ToString

            Dim xdocRecibo As XDocument = XDocument.Parse(ReciboXml)

            Dim xreciboXmlRecibo As XElement = GetElement(xdocRecibo, "eSocial")
            Dim reciboXmlRecibo As String = xreciboXmlRecibo.ToString

            Dim xdocReciboRecibo As XDocument = XDocument.Parse(reciboXmlRecibo)

            Dim dsRecibo As New DataSet


            dsRecibo.ReadXml(xdocReciboRecibo.CreateReader)

            Dim EstruturaXML As S1299Mapping = New S1299Mapping
            EstruturaXML.Usuario = UsuarioBanco
            EstruturaXML.Maquina = Environment.MachineName

            ' The recepcao table is used without a Nothing check, so a recibo without recepcao
            ' ends in the Catch. With several rows, the last row's value wins, as in every loop
            ' below.
            Dim dtRETRecepcao As DataTable = dsRecibo.Tables("recepcao")
            For Each row As DataRow In dtRETRecepcao.Rows
                Dim dhRecepcao As String = row("dhRecepcao").ToString
                EstruturaXML.dataHora = CDate(dhRecepcao)
            Next

            Dim dtRETRecepcaoProtocoloEnvioLote As DataTable = dsRecibo.Tables("recepcao")
            For Each row As DataRow In dtRETRecepcaoProtocoloEnvioLote.Rows
                Dim protocoloEnvioLote As String = row("protocoloEnvioLote").ToString
                EstruturaXML.Protocolo = protocoloEnvioLote
            Next

            ' Only the recibo table is optional. Without it, numeroRecibo stays empty.
            Dim dtRETRecepcaoRecibo As DataTable = dsRecibo.Tables("recibo")
            If Not IsNothing(dtRETRecepcaoRecibo) Then
                For Each row As DataRow In dtRETRecepcaoRecibo.Rows
                    Dim nrRecibo As String = row("nrRecibo").ToString
                    EstruturaXML.numeroRecibo = nrRecibo
                Next
            End If

            ' A non-empty nrRecibo marks success and stores the receipt's eSocial XML as the
            ' message. Otherwise the event is marked rejected and the message stays unset.
            If String.IsNullOrEmpty(EstruturaXML.numeroRecibo) = False Then
                EstruturaXML.idTipoRetorno = TipoRetorno.SUCESSO
                EstruturaXML.mensagemProcessamento = reciboXmlRecibo
            Else
                EstruturaXML.idTipoRetorno = TipoRetorno.REJEITADOS
            End If

            EstruturaXML.excluido = False
            EstruturaXML.IDOperacao = OperacaoEvento.INCLUSAO
            EstruturaXML.retornoProcessamento = True


            ' IdESocial comes from the id attribute of evtFechaEvPer, which ReadXml exposes as a
            ' column.
            Dim dtevtFechaEvPer As DataTable = dsEvento.Tables("evtFechaEvPer")
            For Each row As DataRow In dtevtFechaEvPer.Rows
                EstruturaXML.IdESocial = row("id").ToString
            Next
            Dim dtIDEEvento As DataTable = dsEvento.Tables("ideEvento")
            For Each row As DataRow In dtIDEEvento.Rows
                EstruturaXML.indApuracao = row("indApuracao").ToString
                EstruturaXML.perApur = row("perApur").ToString
                ' indGuia is optional in the XML. A missing element leaves it unset, and a
                ' non-numeric value makes CInt throw.
                If row.Table.Columns.Contains("indGuia") Then
                    EstruturaXML.indGuia = CInt(row("indGuia").ToString)
                End If
                EstruturaXML.tpAmb = row("tpAmb").ToString
                EstruturaXML.procEmi = row("procEmi").ToString
                EstruturaXML.verProc = row("verProc").ToString
            Next
            Dim dtIDEEmpregador As DataTable = dsEvento.Tables("ideEmpregador")
            For Each row As DataRow In dtIDEEmpregador.Rows
                EstruturaXML.tpInsc = row("tpInsc").ToString
                EstruturaXML.nrInsc = row("nrInsc").ToString
            Next
            Dim dtevtInformacoesPeriodo As DataTable = dsEvento.Tables("infoFech")
            For Each row As DataRow In dtevtInformacoesPeriodo.Rows
                EstruturaXML.evtRemun = row("evtRemun").ToString
                EstruturaXML.evtComProd = row("evtComProd").ToString
                EstruturaXML.evtContratAvNP = row("evtContratAvNP").ToString
                EstruturaXML.evtInfoComplPer = row("evtInfoComplPer").ToString
            Next

            If Not IsNothing(EstruturaXML) Then

                ' The count query returns -1 on error, and this path then skips the insert.
                Dim ret As Integer = VerificaRegitroS1299(EstruturaXML.IdESocial)
                If ret = 0 Then
                    ' The log row is written only when the insert succeeded.
                    If Insert(EstruturaXML, EstruturaXML.idTipoRetorno) Then
                        Dim logInsert As Boolean

                        logInsert = Utils.InsertLog(EstruturaXML.IdESocial.ToString, "S1299", eventoXml, reciboXmlRecibo, EstruturaXML.dataHora, EstruturaXML.Protocolo)
                    End If

                End If

            End If

            ' The mapping is returned even when a row already existed or the insert failed.
            Return EstruturaXML

        Catch ex As Exception

            MsgBox(ex.ToString)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Walks every node of the document in document order. Returns the first element whose local
    ''' name matches exactly, so the namespace is ignored and case matters. Returns Nothing when
    ''' none matches. This method has no error handling of its own.
    ''' </summary>
    Public Function GetElement(doc As XDocument, ByVal elementName As String) As XElement

        For Each node As XNode In doc.DescendantNodes()
            If TypeOf node Is XElement Then
                Dim e As XElement = CType(node, XElement)
                If (e.Name.LocalName.Equals(elementName)) Then Return e
            End If
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Counts S1299 rows with this IdESocial. DeserializeXML inserts only when the count is 0.
    ''' </summary>
    Public Function VerificaRegitroS1299(idEsocial As String) As Integer

        Try

            Using bancoESocial As SqlConnection = (New Connection).bancoESocial

                Dim sql As String = "select count(*) from s1299 where idEsocial = @idEsocial"
                Dim retorno As Integer = Dapper.SqlMapper.Query(Of Integer)(bancoESOcial, sql, New With {idEsocial}).SingleOrDefault()


                Return retorno

            End Using

        Catch ex As Exception

            MsgBox(ex.ToString)
            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Turns the environment's possuiLiquido flag into "S" when it is 0 and "N" otherwise. Returns
    ''' Nothing when no parameter row exists for the environment.
    ''' </summary>
    Public Function PossuiLiquidos() As String

        Try

            Using bancoESocial As SqlConnection = (New Connection().bancoESocial)

                Dim sql As String = "SELECT CASE WHEN possuiLiquido = 0 THEN 'S' ELSE 'N' END as resposta FROM ValoresParametros WHERE tpAmb = " & [Shared].TipoAmbiente & ""
                ' More than one ValoresParametros row for the environment makes SingleOrDefault
                ' throw. The method then shows the error and returns "".
                Dim Resultado As String = Dapper.SqlMapper.Query(Of String)(bancoESocial, sql).SingleOrDefault


                Return Resultado

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return ""
        End Try

    End Function

End Class
