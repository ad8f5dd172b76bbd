' Loads, stores and checks the consolidated FGTS event and its nested groups: an event holds
' establishments, each establishment holds lotações, and each lotação holds base-value rows.
' FiltraDados turns a returned XML log into that object tree, and Insert writes the tree to the
' eSocial database in one transaction. UpdateEventoProcessado later records the processing result.
' The list methods read events back for the period and environment held in [Shared].
' mostraGridS5013 and ListRelatorio shape those rows for display. GerarGridDeConsulta and
' ComparaFolhaEsocial set the stored values beside payroll totals, also chosen by [Shared]. Nearly
' every method catches its own exceptions, shows them in a MsgBox and returns Nothing, False, 0 or
' an empty list, so callers must test the result.
Imports Dapper
Imports System.Data.SqlClient
Imports System.Xml


Public Class S5013Business

    ''' <summary>
    ''' Builds a fixed in-memory sample without reading the database. It makes one event with 3
    ''' establishments, each with 3 lotações. Each lotação gets 4 basePerApur rows and 3
    ''' infoBasePerAntE groups of 3 rows each. In total that is 9 lotações, 36 base rows and 81
    ''' BasePerAntE rows, all with the same literal values.
    ''' </summary>
    Public Function [Get]() As List(Of S5013Mapping)
        Try
            Using banco As SqlConnection = New Connection().banco
                Dim lista As New List(Of S5013Mapping)
                Dim novaS5013 = New S5013Mapping
                novaS5013.perApur = "2018-01"
                novaS5013.tpInsc = 1
                novaS5013.indApuracao = 1
                novaS5013.nrInsc = "74776265000112"
                novaS5013.nrRecArqBase = "1.2.0000000000027270789"
                novaS5013.indExistInfo = 1

                Dim novaListaIdeEstab As New List(Of S5013IdeEstab)
                ' The loop bounds are inclusive in VB, so 0 To 2 runs three times and 0 To 3 runs
                ' four times.
                For i As Integer = 0 To 2
                    Dim novoIdeEstab = New S5013IdeEstab
                    novoIdeEstab.tpInsc = 1
                    novoIdeEstab.nrInsc = "58522340000162"

                    Dim novaListaIdeLotacao As New List(Of S5013IdeLotacao)
                    For j As Integer = 0 To 2
                        Dim novoIdeLotacao = New S5013IdeLotacao
                        novoIdeLotacao.codLotacao = "123123123123123"
                        novoIdeLotacao.tpLotacao = "01"
                        novoIdeLotacao.tpInsc = 1
                        novoIdeLotacao.nrInsc = "02410581000165"

                        Dim novaListaBasePerApur As New List(Of S5013BasePerApur)
                        For s As Integer = 0 To 3
                            Dim novoBasePerApur = New S5013BasePerApur
                            novoBasePerApur.tpValor = 11
                            novoBasePerApur.indIncid = 9
                            novoBasePerApur.baseFGTS = "14,36"
                            novoBasePerApur.vrFGTS = "152,36"
                            novaListaBasePerApur.Add(novoBasePerApur)
                        Next
                        novoIdeLotacao.listaBasePerApur = novaListaBasePerApur

                        Dim novaListaInfoBasePerAntE As New List(Of S5013InfoBasePerAntE)
                        For f As Integer = 0 To 2
                            Dim novoInfoBasePerAntE = New S5013InfoBasePerAntE
                            novoInfoBasePerAntE.perRef = "2020-01"

                            Dim novaListaBasePerAntE As New List(Of S5013BasePerAntE)
                            For c As Integer = 0 To 2
                                Dim novoBasePerAntE = New S5013BasePerAntE
                                novoBasePerAntE.tpValorE = 13
                                novoBasePerAntE.indIncidE = 1
                                novoBasePerAntE.baseFGTSE = "26.69"
                                novoBasePerAntE.vrFGTSE = "98.35"
                                novaListaBasePerAntE.Add(novoBasePerAntE)
                            Next
                            novoInfoBasePerAntE.listaBasePerAntE = novaListaBasePerAntE
                            novaListaInfoBasePerAntE.Add(novoInfoBasePerAntE)
                        Next
                        novoIdeLotacao.listaInfoBasePerAntE = novaListaInfoBasePerAntE

                        novaListaIdeLotacao.Add(novoIdeLotacao)
                    Next
                    novoIdeEstab.listaIdeLotacao = novaListaIdeLotacao

                    novaListaIdeEstab.Add(novoIdeEstab)
                Next
                novaS5013.listaIdeEstab = novaListaIdeEstab

                lista.Add(novaS5013)

                Return lista
            End Using
        Catch ex As Exception
            ' Any exception gives Nothing instead of an empty list, so callers must check for
            ' Nothing before they iterate.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the event row first, then each establishment, lotação and base row, one statement
    ''' each, in one transaction: an exception part-way rolls back the rows already inserted, shows
    ''' the error and returns False. Row counts are not checked, so True only means nothing threw.
    ''' </summary>
    Public Function Insert(s5013 As S5013Mapping) As Boolean
        Try
            Using banco As SqlConnection = New Connection().bancoESocial
                ' BeginTransaction needs an open connection. The state check opens it here, before
                ' the transaction is started.
                If banco.State = ConnectionState.Closed Then banco.Open()
                Using tran = banco.BeginTransaction()
                Dim sql = ("INSERT INTO S5013 (IdESocial, Protocolo, retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, IDOperacao, dataHora, Usuario, Maquina, excluido, versaoEsocial, IDEsocialEvento, tpAmb, IdEvento, indApuracao, perApur, tpInsc, nrInsc, nrRecArqBase, indExistInfo, verProc) VALUES( @IdESocial, @Protocolo, @retornoProcessamento, @mensagemProcessamento, @idTipoRetorno, @numeroRecibo, @IDOperacao, @dataHora, @Usuario, @Maquina, @excluido, @versaoEsocial, @IDEsocialEvento, @tpAmb, @IdEvento, @indApuracao, @perApur, @tpInsc, @nrInsc, @nrRecArqBase, @indExistInfo, @verProc);")
                ' Dapper binds each @name to the property of the same name on s5013, so every
                ' placeholder must match a property of S5013Mapping.
                Dim retorno = banco.Execute(sql, s5013, tran) <> 0
                If Not IsNothing(s5013.listaIdeEstab) Then
                    For Each ideEstab In s5013.listaIdeEstab
                        ' Child rows carry no generated key. They link to the event only through
                        ' their own IDEsocial property, which FiltraDados copies from the parent
                        ' event's IdESocial.
                        Dim sql2 = ("INSERT INTO S5013IdeEstab( IDEsocial, tpInsc, nrInsc) VALUES ( @IDEsocial, @tpInsc, @nrInsc);")
                        Dim retorno2 = banco.Execute(sql2, ideEstab, tran) <> 0
                        If Not IsNothing(ideEstab.listaIdeLotacao) Then
                            For Each ideLotacao In ideEstab.listaIdeLotacao
                                Dim sql3 = ("INSERT INTO S5013IdeLotacao( IDEsocial, codLotacao, tpLotacao, tpInsc, nrInsc) VALUES ( @IDEsocial, @codLotacao, @tpLotacao, @tpInsc, @nrInsc);")
                                ' The transaction must be passed to every Execute. SqlClient
                                ' rejects a command on a connection with a pending transaction
                                ' unless that command is enlisted in it.
                                banco.Execute(sql3, ideLotacao, tran)
                                If Not IsNothing(ideLotacao.listaBasePerApur) Then
                                    For Each basePerApur In ideLotacao.listaBasePerApur
                                        Dim sql4 = ("INSERT INTO S5013BasePerApur( IDEsocial, tpValor, indIncid, baseFGTS, vrFGTS) VALUES (@IDEsocial, @tpValor, @indIncid, @baseFGTS, @vrFGTS );")
                                        banco.Execute(sql4, basePerApur, tran)
                                    Next
                                End If
                            Next
                        End If
                    Next
                End If

                ' Commit is reached only after every nested loop has finished. If anything throws
                ' earlier, the Using block disposes the uncommitted transaction, which rolls it
                ' back.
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
    ''' Updates the processing outcome of the event row matched by IdESocial. The two branches
    ''' differ only in numeroRecibo: it is written when retornoProcessamento is True, and left as
    ''' stored when it is False. Both branches return True whatever the affected row count, so an
    ''' IdESocial that matches no row still reports success.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using banco As SqlConnection = New Connection().bancoESocial
                If retornoProcessamento = True Then
                    Dim retorno = banco.Execute("UPDATE S5013 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial", New With {
                        .retornoProcessamento = retornoProcessamento,
                        .mensagemProcessamento = mensagemProcessamento,
                        .idTipoRetorno = idTipoRetorno,
                        .numeroRecibo = numeroRecibo,
                        .IdESocial = IdESocial
                    })
                    Return True
                Else
                    Dim retorno = banco.Execute("UPDATE S5013 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial", New With {
                        .retornoProcessamento = retornoProcessamento,
                        .mensagemProcessamento = mensagemProcessamento,
                        .idTipoRetorno = idTipoRetorno,
                        .IdESocial = IdESocial
                    })
                    Return True
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString(), MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the parameterless query held in sql and materialises the mapped rows. On an exception
    ''' it shows the error and returns Nothing.
    ''' </summary>
    Public Function ListESocial() As List(Of S5013Mapping)
        Try
            Using banco As SqlConnection = New Connection().bancoESocial
                ' The month is left-padded to two characters. For example, Mes "3" becomes "03",
                ' so the period reads as the year, a dash and "03".
                Dim novoPeriodo = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                Dim sql = (" ")
                Dim retorno = banco.Query(Of S5013Mapping)(sql, , transaction:=Nothing, buffered:=True).ToList()
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns stored events into grid Evento objects. Only rows whose idTipoRetorno equals SUCESSO,
    ''' REJEITADOS or AGUARDANDO_PROCESSAMENTO produce an entry, and a row with any other value is
    ''' skipped. The three blocks are separate If statements that differ only in the SituacaoEnvio
    ''' text and the idTipoRetorno they copy.
    ''' </summary>
    Public Function mostraGridS5013(listESocial As List(Of S5013Mapping)) As List(Of Evento)
        Try
            Dim listEvento As New List(Of Evento)
            For Each itemXML In listESocial
                If itemXML.idTipoRetorno = TipoRetorno.SUCESSO Then
                    Dim novoEvento As New Evento
                    novoEvento.Nome = "S5013"
                    novoEvento.Descricao = "Informações do FGTS Consolidadas por Contribuinte"
                    novoEvento.IniValid = ""
                    novoEvento.Grupo = New Utils().GetGrupo(novoEvento.Nome)
                    ' The schema string is the fixed evtFGTS namespace prefix followed by the
                    ' version that Utils.RetornaVersaoXSD picks for this event's XSD name and the
                    ' configured eSocial version.
                    novoEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtFGTS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(novoEvento.Nome), [Shared].VersaoEsocial)
                    novoEvento.XSD = Utils.eventoXml(novoEvento.Nome)
                    novoEvento.Protocolo = itemXML.Protocolo
                    novoEvento.XmlRetorno = ""
                    novoEvento.IDOperacao = OperacaoEvento.INCLUSAO
                    novoEvento.SituacaoEnvio = "Enviado com Sucesso"
                    novoEvento.idTipoRetorno = TipoRetorno.SUCESSO
                    novoEvento.NumeroRecibo = ""
                    ' Produces text of the form "Periodo: <perApur> - CNPJ: <nrInsc>" from the
                    ' stored row.
                    novoEvento.Observacao = "Periodo: " + itemXML.perApur & " - CNPJ: " & itemXML.nrInsc
                    novoEvento.Id = itemXML.IdESocial
                    listEvento.Add(novoEvento)
                End If

                If itemXML.idTipoRetorno = TipoRetorno.REJEITADOS Then
                    Dim novoEvento As New Evento
                    novoEvento.Nome = "S5013"
                    novoEvento.Descricao = "Informações do FGTS Consolidadas por Contribuinte"
                    novoEvento.IniValid = ""
                    novoEvento.Grupo = New Utils().GetGrupo(novoEvento.Nome)
                    novoEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtFGTS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(novoEvento.Nome), [Shared].VersaoEsocial)
                    novoEvento.XSD = Utils.eventoXml(novoEvento.Nome)
                    novoEvento.Protocolo = itemXML.Protocolo
                    novoEvento.XmlRetorno = ""
                    novoEvento.IDOperacao = OperacaoEvento.INCLUSAO
                    novoEvento.SituacaoEnvio = "Rejeitado"
                    novoEvento.idTipoRetorno = TipoRetorno.REJEITADOS
                    novoEvento.NumeroRecibo = ""
                    novoEvento.Observacao = "Periodo: " + itemXML.perApur & " - CNPJ: " & itemXML.nrInsc
                    novoEvento.Id = itemXML.IdESocial
                    listEvento.Add(novoEvento)
                End If

                If itemXML.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                    Dim novoEvento As New Evento
                    novoEvento.Nome = "S5013"
                    novoEvento.Descricao = "Informações do FGTS Consolidadas por Contribuinte"
                    novoEvento.IniValid = ""
                    novoEvento.Grupo = New Utils().GetGrupo(novoEvento.Nome)
                    novoEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtFGTS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(novoEvento.Nome), [Shared].VersaoEsocial)
                    novoEvento.XSD = Utils.eventoXml(novoEvento.Nome)
                    novoEvento.Protocolo = itemXML.Protocolo
                    novoEvento.XmlRetorno = ""
                    novoEvento.IDOperacao = OperacaoEvento.INCLUSAO
                    novoEvento.SituacaoEnvio = "Aguardando Envio"
                    novoEvento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                    novoEvento.NumeroRecibo = ""
                    novoEvento.Observacao = "Periodo: " + itemXML.perApur & " - CNPJ: " & itemXML.nrInsc
                    novoEvento.Id = itemXML.IdESocial
                    listEvento.Add(novoEvento)
                End If
            Next
            Return listEvento
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Unlike the query methods, a failure here yields an empty list rather than Nothing,
            ' so the grid simply shows no rows.
            Return New List(Of Evento)
        End Try
    End Function

    ''' <summary>
    ''' count(*) always returns exactly one row, so SingleOrDefault yields the number of S5013 rows
    ''' with this idEsocial. A result above zero means the event is already stored.
    ''' </summary>
    Public Function ContarEvento(idEsocial As String) As Integer
        Try
            Using banco As SqlConnection = New Connection().bancoESocial
                Dim sql = "Select count(*) from S5013 where idEsocial = @idEsocial"
                Dim retorno = banco.Query(Of Integer)(sql, New With {
                          .idEsocial = idEsocial
                        }, transaction:=Nothing, buffered:=True).SingleOrDefault()
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Nothing in an Integer function becomes 0, so a failed query looks the same as an
            ' event that is not stored.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds an S5013Mapping tree from a returned XML log. DataSet.ReadXml infers one table per
    ''' nested element, with generated "&lt;element&gt;_Id" key columns and
    ''' "&lt;parent&gt;_&lt;child&gt;" relations, and the code below walks those tables. Audit
    ''' fields come first, from the log, the Evento and [Shared]. Event fields and the child lists
    ''' then come from the XML.
    ''' </summary>
    Public Function FiltraDados(log As LogXml, evento As Evento) As S5013Mapping
        Try
            Dim xml As XDocument = XDocument.Parse(log.xml_retorno)
            Dim xmlDoc = New XmlDocument()

            Dim ds As New DataSet
            ds.ReadXml(xml.CreateReader)
            Dim nova = New S5013Mapping
            ' This log id is only a default. It is replaced by the evtFGTS row's id when that row
            ' is present.
            nova.IdESocial = log.id
            nova.versaoEsocial = [Shared].VersaoEsocial
            nova.Usuario = log.usuario
            nova.Maquina = log.maquina
            nova.dataHora = log.dataHora
            nova.Protocolo = log.protocolo
            nova.IDEsocialEvento = evento.Id
            nova.excluido = False
            nova.idTipoRetorno = log.IDTipoRetorno
            nova.IdEvento = evento.Nome
            nova.IDOperacao = OperacaoEvento.INCLUSAO
            nova.tpAmb = [Shared].TipoAmbiente
            nova.verProc = [Shared].VersaoAplicativoEsocial

            ' The evtFGTS, ideEvento, ideEmpregador and infoFGTS tables are required. If one is
            ' missing, ds.Tables returns Nothing and .Rows throws, so the Catch shows the error
            ' and returns Nothing.
            Dim lote = ds.Tables("evtFGTS")
            ' Each loop assigns on every row, so if a table has several rows the last one wins.
            For Each row As DataRow In lote.Rows
                nova.IdESocial = row.Item("id").ToString
            Next

            Dim ideEvento = ds.Tables("ideEvento")
            For Each row As DataRow In ideEvento.Rows
                nova.indApuracao = row.Item("indApuracao").ToString
                nova.perApur = row.Item("perApur").ToString
            Next

            Dim ideEmpregador = ds.Tables("ideEmpregador")
            For Each row As DataRow In ideEmpregador.Rows
                nova.tpInsc = row.Item("tpInsc").ToString
                nova.nrInsc = row.Item("nrInsc").ToString
            Next

            Dim infoFGTS = ds.Tables("infoFGTS")
            For Each row As DataRow In infoFGTS.Rows
                nova.nrRecArqBase = row.Item("nrRecArqBase").ToString
                nova.indExistInfo = row.Item("indExistInfo").ToString
                ' numeroRecibo takes the same nrRecArqBase value as the field above it, so the
                ' stored receipt number comes from the XML rather than from the log.
                nova.numeroRecibo = row.Item("nrRecArqBase").ToString
            Next

            Dim novaIdeEstabList As New List(Of S5013IdeEstab)
            Dim ide_Estabs = ds.Tables("ideEstab")
            ' ideEstab is optional. When it is absent, listaIdeEstab ends up as an empty list.
            If Not IsNothing(ide_Estabs) Then
                For Each row As DataRow In ide_Estabs.Rows
                    Dim novo As New S5013IdeEstab

                    novo.IDEsocial = nova.IdESocial
                    ' These two columns are read without a Columns.Contains check. If no ideEstab
                    ' element has tpInsc or nrInsc, row.Item throws and the whole parse returns
                    ' Nothing.
                    If Not String.IsNullOrEmpty(row.Item("tpInsc").ToString) Then
                        novo.tpInsc = row.Item("tpInsc").ToString
                    Else
                        novo.tpInsc = Nothing
                    End If
                    If Not String.IsNullOrEmpty(row.Item("nrInsc").ToString) Then
                        novo.nrInsc = row.Item("nrInsc").ToString
                    Else
                        novo.nrInsc = Nothing
                    End If

                    Dim novaIdeLotacaoList As New List(Of S5013IdeLotacao)
                    ' The table lookup only confirms that lotações exist at all. The rows come
                    ' from GetChildRows on the "ideEstab_ideLotacao" relation that ReadXml
                    ' generates, so each lotação is attached to its own establishment and not to
                    ' every one.
                    Dim ide_Lotacoss = ds.Tables("ideLotacao")
                    If Not IsNothing(ide_Lotacoss) Then
                        For Each row2 As DataRow In row.GetChildRows("ideEstab_ideLotacao")
                            Dim novoLote As New S5013IdeLotacao

                            novoLote.IDEsocial = nova.IdESocial
                            If Not String.IsNullOrEmpty(row2.Item("codLotacao").ToString) Then
                                novoLote.codLotacao = row2.Item("codLotacao").ToString
                            Else
                                novoLote.codLotacao = Nothing
                            End If
                            If Not String.IsNullOrEmpty(row2.Item("tpLotacao").ToString) Then
                                novoLote.tpLotacao = row2.Item("tpLotacao").ToString
                            Else
                                novoLote.tpLotacao = Nothing
                            End If
                            ' tpInsc and nrInsc are optional under ideLotacao, so ReadXml creates
                            ' these columns only if at least one lotação has them. When a column
                            ' is absent, the property keeps its default value.
                            If row2.Table.Columns.Contains("tpInsc") Then
                                If Not String.IsNullOrEmpty(row2.Item("tpInsc").ToString) Then
                                    novoLote.tpInsc = row2.Item("tpInsc").ToString
                                Else
                                    novoLote.tpInsc = Nothing
                                End If
                            End If

                            If row2.Table.Columns.Contains("nrInsc") Then
                                If Not String.IsNullOrEmpty(row2.Item("nrInsc").ToString) Then
                                    novoLote.nrInsc = row2.Item("nrInsc").ToString
                                Else
                                    novoLote.nrInsc = Nothing
                                End If
                            End If


                            Dim novaBasePerApurList As New List(Of S5013BasePerApur)
                            Dim basePerApurs = ds.Tables("basePerApur")
                            If Not IsNothing(basePerApurs) Then
                                ' basePerApur sits in ideLotacao or in its infoBaseFGTS; either parent
                                ' row carries this lotação's ideLotacao_Id.
                                For Each row3 As DataRow In basePerApurs.Rows
                                    ' Every basePerApur row in the document is scanned once per
                                    ' lotação, and only rows whose parent's ideLotacao_id matches
                                    ' this lotação's id are kept. Both ids are compared as
                                    ' strings.
                                    If row3.GetParentRow(basePerApurs.ParentRelations(0))("ideLotacao_id").ToString() <> row2("ideLotacao_id").ToString() Then Continue For
                                    Dim novoIdeLotacaoTpInsc As New S5013BasePerApur

                                    novoIdeLotacaoTpInsc.IDEsocial = nova.IdESocial
                                    If Not String.IsNullOrEmpty(row3.Item("tpValor").ToString) Then
                                        novoIdeLotacaoTpInsc.tpValor = row3.Item("tpValor").ToString
                                    Else
                                        novoIdeLotacaoTpInsc.tpValor = Nothing
                                    End If
                                    If Not String.IsNullOrEmpty(row3.Item("indIncid").ToString) Then
                                        novoIdeLotacaoTpInsc.indIncid = row3.Item("indIncid").ToString
                                    Else
                                        novoIdeLotacaoTpInsc.indIncid = Nothing
                                    End If
                                    If Not String.IsNullOrEmpty(row3.Item("baseFGTS").ToString) Then
                                        ' baseFGTS is converted to decimal through
                                        ' ConvertStringToDecimalDataObject, while tpValor and
                                        ' indIncid are assigned as text. Unlike vrFGTS, this
                                        ' column has no Contains guard.
                                        novoIdeLotacaoTpInsc.baseFGTS = row3.Item("baseFGTS").ToString.ConvertStringToDecimalDataObject
                                    Else
                                        novoIdeLotacaoTpInsc.baseFGTS = Nothing
                                    End If
                                    ' vrFGTS is checked for existence because it can be missing
                                    ' from every basePerApur element. In that case the property
                                    ' keeps its default value.
                                    If row3.Table.Columns.Contains("vrFGTS") Then
                                        If Not String.IsNullOrEmpty(row3.Item("vrFGTS").ToString) Then
                                            novoIdeLotacaoTpInsc.vrFGTS = row3.Item("vrFGTS").ToString.ConvertStringToDecimalDataObject
                                        Else
                                            novoIdeLotacaoTpInsc.vrFGTS = Nothing
                                        End If
                                    End If

                                    novaBasePerApurList.Add(novoIdeLotacaoTpInsc)

                                Next
                            End If
                            ' A lotação with no matching base rows still gets an empty list, not
                            ' Nothing, so Insert's IsNothing check passes and its loop runs zero
                            ' times.
                            novoLote.listaBasePerApur = novaBasePerApurList

                            novaIdeLotacaoList.Add(novoLote)
                        Next
                    End If
                    novo.listaIdeLotacao = novaIdeLotacaoList

                    novaIdeEstabList.Add(novo)
                Next
            End If
            nova.listaIdeEstab = novaIdeEstabList
            Return nova
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns non-deleted events with idTipoRetorno 1 for the current [Shared] period and
    ''' environment, ordered by dataHora. When Mes is 12, a second query adds the rows whose perApur
    ''' is the bare year. Those rows are appended after the monthly ones, so each part is ordered on
    ''' its own. For example, in month 12 the first query matches "&lt;ano&gt;-12" and the second
    ''' matches "&lt;ano&gt;".
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S5013Mapping)
        Try
            Using banco As SqlConnection = New Connection().bancoESocial
                Dim novoPeriodo = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                Dim sql = "SELECT s.* FROM S5013 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @perApur and s.tpAmb = @tpAmb ORDER BY S.dataHora"
                Dim retorno = banco.Query(Of S5013Mapping)(sql, New With {
                            .perApur = novoPeriodo,
                            .tpAmb = [Shared].TipoAmbiente
                            }, transaction:=Nothing, buffered:=True).ToList()
                If [Shared].Mes = 12 Then
                    Dim sql2 = "SELECT s.* FROM S5013 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @perApur and s.tpAmb = @tpAmb ORDER BY S.dataHora"
                    Dim retorno2 = banco.Query(Of S5013Mapping)(sql2, New With {
                            .perApur = [Shared].Ano,
                            .tpAmb = [Shared].TipoAmbiente
                            }, transaction:=Nothing, buffered:=True).ToList()
                    retorno.AddRange(retorno2)
                End If
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies each joined row from ValoresEsocial into a new grid row, adds text labels and payroll
    ''' totals, and keeps the row order. If ValoresEsocial returns Nothing, the For Each throws and
    ''' this method also returns Nothing.
    ''' </summary>
    Public Function GerarGridDeConsulta(idEsocial As String) As List(Of S5013MontaGrid)
        Try
            Dim list As New List(Of S5013MontaGrid)

            Dim lista As List(Of S5013MontaGrid) = ValoresEsocial(idEsocial)

            For Each item In lista
                Dim valor As New S5013MontaGrid
                valor.idEsocial = item.idEsocial
                valor.nrInsc = item.nrInsc
                valor.codLotacao = item.codLotacao
                valor.tpLotacao = item.tpLotacao
                ' The label lookups run only when there is a code, so rows with no lotação or base
                ' data from the LEFT JOINs keep empty descriptions.
                If Not String.IsNullOrEmpty(item.tpLotacao) Then valor.tpLotacaoDescricao = BuscaTpLotacaoDescricao(valor.tpLotacao)
                valor.tpValor = item.tpValor
                If Not String.IsNullOrEmpty(valor.tpValor.IntegerToString) Then valor.tpValorDescricao = BuscaTpValorDescricao(valor.tpValor)
                valor.indIncid = item.indIncid
                If Not String.IsNullOrEmpty(valor.indIncid.IntegerToString) Then valor.indIncidDescricao = BuscaIndIncidDescricao(valor.indIncid)
                valor.baseFGTS = item.baseFGTS
                valor.vrFGTS = item.vrFGTS

                ' Each grid row makes two payroll queries here, plus a Tabela10 query when
                ' tpLotacao is set. For n rows that means at least 2n extra round trips.
                valor.baseFgtsFolha = BuscaBaseFgtsFolha(valor.tpValor)
                valor.vrFGTSFolha = BuscaVrFGTSFolha(valor.tpValor)

                list.Add(valor)
            Next

            Return list
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The three child tables are LEFT JOINed on the event's IdESocial only, not on each other, so
    ''' their rows multiply. For example, an event with 1 establishment, 2 lotações and 3 base rows
    ''' returns 1 × 2 × 3 = 6 rows, and each lotação is paired with every base. An event with no
    ''' children still returns one row, with NULL child columns.
    ''' </summary>
    Public Function ValoresEsocial(idEsocial As String) As List(Of S5013MontaGrid)
        Try
            Using banco As SqlConnection = New Connection().bancoESocial
                Dim sql = "SELECT S5013.IdESocial, S5013IdeEstab.nrInsc, S5013IdeLotacao.codLotacao, S5013IdeLotacao.tpLotacao, S5013BasePerApur.tpValor, S5013BasePerApur.indIncid, S5013BasePerApur.baseFGTS, S5013BasePerApur.vrFGTS FROM s5013 LEFT JOIN S5013IdeEstab ON s5013.IdESocial = S5013IdeEstab.IDEsocial LEFT JOIN S5013IdeLotacao ON s5013.IdESocial = S5013IdeLotacao.IDEsocial LEFT JOIN S5013BasePerApur ON s5013.idesocial = S5013BasePerApur.IDEsocial WHERE s5013.IdESocial = @IDEsocial"
                Dim retorno = banco.Query(Of S5013MontaGrid)(sql, New With {
                            .IDEsocial = idEsocial
                            }, transaction:=Nothing, buffered:=True).ToList()
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the code in Tabela10 on the bancoBW connection. A value that CInt cannot convert
    ''' throws before the query runs, which ends in a MsgBox and Nothing. SingleOrDefault gives
    ''' Nothing when no row matches and throws when more than one does.
    ''' </summary>
    Function BuscaTpLotacaoDescricao(tpLotacao As String) As String
        Try
            Using banco As SqlConnection = New Connection().bancoBW
                ' The code is cast to nvarchar so that + concatenates it with the description
                ' rather than adding them numerically.
                Dim sql = "SELECT Cast(Tabela10.Codigo as nvarchar(255)) + ' - ' + Tabela10.Descricao FROM Tabela10 WHERE Tabela10.codigo = " & CInt(tpLotacao) & ""
                Return banco.Query(Of String)(sql, ,
                    transaction:=Nothing, buffered:=True).SingleOrDefault()
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The String argument is compared with Integer cases through VB conversion, so "21" returns
    ''' "21 - FGTS mês da rescisão". Numeric text with no matching case, such as "20", returns "".
    ''' Text that cannot be converted to a number throws and is caught, which returns Nothing.
    ''' </summary>
    Function BuscaTpValorDescricao(tpValor As String) As String
        Try
            Select Case tpValor
                Case 11
                    Return "11 - FGTS mensal"
                Case 12
                    Return "12 - FGTS 13° salário"
                Case 13
                    Return "13 - FGTS dissídio mensal"
                Case 14
                    Return "14 - FGTS dissídio 13º salário"
                Case 15
                    Return "15 - FGTS mensal - Aprendiz/Contrato Verde e Amarelo"
                Case 16
                    Return "16 - FGTS 13° salário - Aprendiz/Contrato Verde e Amarelo"
                Case 17
                    Return "17 - FGTS dissídio mensal - Aprendiz/Contrato Verde e Amarelo"
                Case 18
                    Return "18 - FGTS dissídio 13º salário - Aprendiz/Contrato Verde e Amarelo"
                Case 19
                    Return "19 - FGTS - Avulsos não portuários"
                Case 21
                    Return "21 - FGTS mês da rescisão"
                Case 22
                    Return "22 - FGTS 13° salário rescisório"
                Case 23
                    Return "23 - FGTS aviso prévio indenizado"
                Case 24
                    Return "24 - FGTS dissídio mês da rescisão"
                Case 25
                    Return "25 - FGTS dissídio 13º salário rescisório"
                Case 26
                    Return "26 - FGTS dissídio aviso prévio indenizado"
                Case 27
                    Return "27 - FGTS mês da rescisão - Aprendiz/Contrato Verde e Amarelo"
                Case 28
                    Return "28 - FGTS 13° salário rescisório - Aprendiz/Contrato Verde e Amarelo"
                Case 29
                    Return "29 - FGTS aviso prévio indenizado - Aprendiz/Contrato Verde e Amarelo"
                Case 30
                    Return "30 - FGTS dissídio mês da rescisão - Aprendiz/Contrato Verde e Amarelo"
                Case 31
                    Return "31 - FGTS dissídio 13° salário rescisório - Aprendiz/Contrato Verde e Amarelo"
                Case 32
                    Return "32 - FGTS dissídio aviso prévio indenizado - Aprendiz/Contrato Verde e Amarelo"
                Case 41
                    Return "41 - FGTS mensal - Indenização compensatória do empregado doméstico"
                Case 42
                    Return "42 - FGTS 13° salário - Indenização compensatória do empregado doméstico"
                Case 43
                    Return "43 - FGTS dissídio mensal - Indenização compensatória do empregado doméstico"
                Case 44
                    Return "44 - FGTS dissídio 13º salário - Indenização compensatória do empregado doméstico"
                Case 45
                    Return "45 - FGTS mês da rescisão - Indenização compensatória do empregado doméstico"
                Case 46
                    Return "46 - FGTS 13° salário rescisório - Indenização compensatória do empregado doméstico"
                Case 47
                    Return "47 - FGTS aviso prévio indenizado - Indenização compensatória do empregado doméstico"
                Case 48
                    Return "48 - FGTS dissídio mês da rescisão - Indenização compensatória do empregado doméstico"
                Case 49
                    Return "49 - FGTS dissídio 13º salário rescisório - Indenização compensatória do empregado doméstico"
                Case 50
                    Return "50 - FGTS dissídio aviso prévio indenizado - Indenização compensatória do empregado doméstico"
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Only codes 1 and 9 have labels, and every other value returns an empty string.
    ''' </summary>
    Function BuscaIndIncidDescricao(indIncid As Integer) As String
        Try
            Select Case indIncid
                Case 1
                    Return "1 - Normal (incidência de FGTS)"
                Case 9
                    Return "9 - Incidência de FGTS suspensa em decorrência de decisão judicial"
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sums the payroll FGTS base for the [Shared] company, firm, year and month, not for the
    ''' event's own perApur. Only tpValor 11, read from Valores with rescisao 'Não', and tpValor 12,
    ''' read from VALORES_13 with no rescisao filter, have a source. Any other value, including
    ''' Nothing, leaves the Select without a Return, so the function gives Decimal's default of 0.
    ''' </summary>
    Function BuscaBaseFgtsFolha(tpValor As Integer?) As Decimal
        Try
            Using banco As SqlConnection = New Connection().banco
                Select Case tpValor
                    Case 11
                        ' Each value is cast to decimal(18,2) before SUM, so the total has two
                        ' decimal places whatever the column's stored type.
                        Dim sql1 = "SELECT Sum(cast(Valores.BaseFGTS as decimal(18,2))) as valorFolha FROM Valores where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes AND rescisao = 'Não' and tipoPrev = 1"
                        Return banco.Query(Of Decimal)(sql1, New With {
                                                  Key .empresa = [Shared].Empresa, Key .firma = [Shared].Firma,
                                                  Key .ano = [Shared].Ano, Key .mes = [Shared].Mes
                                                  }, transaction:=Nothing, buffered:=True).SingleOrDefault
                    Case 12
                        Dim sql2 = "SELECT Sum(cast(VALORES_13.BaseFGTS as decimal(18,2))) as valorFolha FROM VALORES_13 where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes AND tipoPrev = 1"
                        Return banco.Query(Of Decimal)(sql2, New With {
                                                  Key .empresa = [Shared].Empresa, Key .firma = [Shared].Firma,
                                                  Key .ano = [Shared].Ano, Key .mes = [Shared].Mes
                                                  }, transaction:=Nothing, buffered:=True).SingleOrDefault
                End Select
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses the same selection rules as BuscaBaseFgtsFolha but sums the fgts column instead of
    ''' BaseFGTS. tpValor values other than 11 and 12 also return 0 here.
    ''' </summary>
    Function BuscaVrFGTSFolha(tpValor As Integer?) As Decimal
        Try
            Using banco As SqlConnection = New Connection().banco
                Select Case tpValor
                    Case 11
                        Dim sql1 = "SELECT Sum(cast(Valores.fgts as decimal(18,2))) as valorFolha FROM Valores where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes AND rescisao = 'Não' and tipoPrev = 1"
                        Return banco.Query(Of Decimal)(sql1, New With {
                                                  Key .empresa = [Shared].Empresa, Key .firma = [Shared].Firma,
                                                  Key .ano = [Shared].Ano, Key .mes = [Shared].Mes
                                                  }, transaction:=Nothing, buffered:=True).SingleOrDefault
                    Case 12
                        Dim sql2 = "SELECT Sum(cast(VALORES_13.fgts as decimal(18,2))) as valorFolha FROM VALORES_13 where codemp = @empresa and codfirma = @firma and ano = @ano and mes = @mes and tipoPrev = 1"
                        Return banco.Query(Of Decimal)(sql2, New With {
                                                  Key .empresa = [Shared].Empresa, Key .firma = [Shared].Firma,
                                                  Key .ano = [Shared].Ano, Key .mes = [Shared].Mes
                                                  }, transaction:=Nothing, buffered:=True).SingleOrDefault

                End Select
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the idEsocial of the first grid row whose stored base or FGTS value differs from the
    ''' payroll total, or "" when every row agrees. For example, a row with tpValor 13 has a payroll
    ''' total of 0, since only 11 and 12 are looked up, so any non-zero baseFGTS on it marks the
    ''' event as inconsistent. All rows share the same idEsocial, so the result is either that id or
    ''' "".
    ''' </summary>
    Function ComparaFolhaEsocial(idEsocial As String) As String
        Try
            Dim idEsocialIncosistente As String = ""
            Dim list As New List(Of S5013MontaGrid)

            list = GerarGridDeConsulta(idEsocial)

            For Each item In list
                idEsocialIncosistente = ""
                If item.baseFGTS <> item.baseFgtsFolha OrElse item.vrFGTS <> item.vrFGTSFolha Then
                    idEsocialIncosistente = item.idEsocial
                    Exit For
                End If
            Next

            Return idEsocialIncosistente
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Public Function LimpaBase() As Boolean
        Try
            Using banco As SqlConnection = New Connection().bancoESocial
                ' Deletes every S5013 row with tpAmb 2, whatever its period. This statement does
                ' not touch the child tables, whose rows keep their IDEsocial values.
                Dim sql = "delete from S5013 where tpAmb = 2"
                ' The result is True only when at least one row was deleted, so an empty match
                ' returns False just as a failure does.
                Dim retorno = banco.Execute(sql) <> 0
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists report rows for the current [Shared] period and environment, considering only rows
    ''' with excluido = 0. Base rows and establishments are both joined on IdESocial alone, so each
    ''' base row repeats once per establishment. For example, 3 establishments and 4 base rows give
    ''' 12 lines. Each line then gets text labels from the two description functions.
    ''' </summary>
    Public Function ListRelatorio() As List(Of S5013Relatorio)
        Try
            Using banco As SqlConnection = New Connection().bancoESocial
                Dim novoPeriodo = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                Dim sql = "SELECT S5013.IdESocial, S5013.perApur, S5013.tpAmb, S5013IdeEstab.nrInsc, S5013BasePerApur.tpValor, S5013BasePerApur.indIncid, S5013BasePerApur.baseFGTS, S5013BasePerApur.vrFGTS FROM S5013 LEFT JOIN S5013BasePerApur ON S5013.IdESocial = S5013BasePerApur.IDEsocial LEFT JOIN S5013IdeEstab ON S5013.IdESocial = S5013IdeEstab.IDEsocial WHERE perApur = @perApur and tpAmb = @tpAmb and excluido = 0"
                Dim retorno = banco.Query(Of S5013Relatorio)(sql, New With {
                            .perApur = novoPeriodo,
                            .tpAmb = [Shared].TipoAmbiente
                            }, transaction:=Nothing, buffered:=True).ToList()

                For Each item In retorno
                    item.nomeTpValor = BuscaTpValorDescricao(item.tpValor)
                    item.nomeIndIncid = BuscaIndIncidDescricao(item.indIncid)
                Next

                Return retorno
            End Using
        Catch ex As Exception
            ' Unlike the other methods, a failure here shows no message and returns an empty list,
            ' so an error looks the same as a period with no data.
            Dim retorno = New List(Of S5013Relatorio)
            Return retorno
        End Try
    End Function

End Class
