' Turns S-5002 return XML (income tax withheld per worker) into an S5002Mapping tree, stores it,
' and feeds grids and conference reports from the stored rows and the payroll tables.
' DeserializeXML finds the evtIrrfBenef id, FiltraDados flattens the XML through DataSet.ReadXml
' and links child rows by the relation columns ReadXml adds, and Insert writes the tree in one
' transaction. Payroll reads go through banco and S5002 tables through bancoESocial, filtered by
' the [Shared] Ano, Mes, Empresa, Firma and TipoAmbiente values, which must be set first. Errors
' show a message box and become Nothing, False, zero or an empty list.
Imports Dapper

Public Class S5002Business

    ''' <summary>
    ''' Returns a list holding one S5002Mapping built from fixed literal values, with no database
    ''' read, so its output does not change between calls; any exception gives Nothing instead of an
    ''' empty list.
    ''' </summary>
    Function [Get]() As List(Of S5002Mapping)
        Try
            Using banco = New Connection().banco
                Dim sql As String = ""
                Dim lista As New List(Of S5002Mapping)

                Dim objeto As New S5002Mapping
                objeto.nrRecArqBase = "1.2.0000000000027270789"
                objeto.perApur = "2018-01"
                objeto.tpInsc = 1
                objeto.nrInsc = "11222333000181"
                objeto.cpf = "12345678909"

                Dim listaDmDev As New List(Of S5002DmDev)
                ' Both loop bounds are inclusive, so 0 To 3 runs four times: four demonstratives,
                ' each holding four InfoIR items of type 11 and value 12.65, which is 16 InfoIR
                ' objects in total.
                For z = 0 To 3
                    Dim DmDev As New S5002DmDev
                    DmDev.perRef = "2020-01"
                    DmDev.ideDmDev = "aaaaaaaaaaaaaaa"
                    DmDev.tpPgto = 1
                    DmDev.dtPgto = CDate("2020-02-02")
                    DmDev.codCateg = CInt("111")

                    Dim infoIR As New List(Of S5002InfoIR)

                    For x = 0 To 3
                        Dim infoir1 As New S5002InfoIR
                        infoir1.tpInfoIR = 11
                        infoir1.valor = 12.65D
                        infoIR.Add(infoir1)
                    Next

                    DmDev.listaInforIR = infoIR
                    listaDmDev.Add(DmDev)
                Next

                objeto.listaDmDev = listaDmDev

                lista.Add(objeto)

                Return lista


            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    Function Insert(s5002 As S5002Mapping) As Boolean
        Try
            Using Connection As SqlClient.SqlConnection = New Connection().bancoESocial
                ' BeginTransaction needs an open connection, and the connection handed out by the
                ' Connection object may already be open, so it is opened only when closed.
                If Connection.State = ConnectionState.Closed Then Connection.Open()
                Using tran = Connection.BeginTransaction()

                Dim sqlIsertS5002 = "INSERT INTO S5002( idESocial, IDEvento, nome, nrRecArqBase, perApur, tpInsc, nrInsc, Cpf, Protocolo, retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, IDOperacao, dataHora, Usuario, Maquina, excluido, versaoEsocial, IDEsocialEvento, tpAmb, verProc) VALUES ( @idESocial, @IDEvento, @nome, @nrRecArqBase, @perApur, @tpInsc, @nrInsc, @Cpf, @Protocolo, @retornoProcessamento, @mensagemProcessamento, @idTipoRetorno, @numeroRecibo, @IDOperacao, @dataHora, @Usuario, @Maquina, @excluido, @versaoEsocial, @IDEsocialEvento, @tpAmb, @verProc);"

                ' The header is written first, before any child row that refers to its idESocial.
                Connection.Execute(sqlIsertS5002, s5002, tran)

                ' Everything below, including infoIRComplem, sits inside this check, so a mapping
                ' whose listaDmDev is Nothing stores only its header row. FiltraDados leaves
                ' listaDmDev unset when the XML has no dmDev element.
                If (Not IsNothing(s5002.listaDmDev)) Then
                    For Each dm In s5002.listaDmDev

                        Dim insertDmDev As Boolean

                        Dim sqlInsertDmDev = "INSERT INTO S5002DmDev( IDEsocial, perRef, ideDmDev, tpPgto, dtPgto, codCateg) VALUES ( @IDEsocial, @perRef, @ideDmDev, @tpPgto, @dtPgto, @codCateg);"
                        ' Each demonstrative row goes in just before its own InfoIR, TotApurMen
                        ' and TotApurDia rows, in list order.
                        insertDmDev = Connection.Execute(sqlInsertDmDev, dm, tran) <> 0


                        If (Not IsNothing(dm.listaInforIR)) Then
                            For Each ir As S5002InfoIR In dm.listaInforIR

                                Dim sqlInsertInforIR As String
                                Dim InsertInforIR As Boolean

                                ' The key values come from the InfoIR item itself. A demonstrative
                                ' with an empty or Nothing listaInforIR adds no row here.
                                sqlInsertInforIR = "INSERT INTO S5002InfoIr( IDEsocial, ideDmDev, tpInfoIR, valor) VALUES ( @IDEsocial, @ideDmDev, @tpInfoIR, @valor );"
                                InsertInforIR = Connection.Execute(sqlInsertInforIR, ir, tran) <> 0

                            Next
                        End If


                        'Insere em S5002TotApurMen
                        If (Not IsNothing(dm.listaTotApurMen)) Then
                            For Each totApurMen As S5002TotApurMen In dm.listaTotApurMen
                                Dim insertTotApurMen As Boolean
                                ' listaTotApurMen stays Nothing when the XML has no totApurMen
                                ' table, and then this block is skipped.
                                Dim sqlInsertTotApurMen = "INSERT INTO S5002TotApurMen (IDEsocial, cRMen, vlrCRMen, vlrCRMenSusp, ideDmDev) VALUES (@IDEsocial, @cRMen, @vlrCRMen, @vlrCRMenSusp, @ideDmDev);"
                                insertTotApurMen = Connection.Execute(sqlInsertTotApurMen, totApurMen, tran) <> 0

                            Next
                        End If

                        'Insere em S5002TotApurDia
                        If (Not IsNothing(dm.listaTotApurDia)) Then
                            For Each totApurDia As S5002TotApurDia In dm.listaTotApurDia
                                Dim insertTotApurDia As Boolean
                                ' S5002TotApurDia has no ideDmDev column, so these rows are tied
                                ' to the event only through idESocial, even though they are built
                                ' per demonstrative.
                                Dim sqlInsertTotApurDia = "INSERT INTO S5002TotApurDia (idESocial, perApurDia, CRDia, vlrCRDia, vlrCRDiaSusp) VALUES (@idESocial, @perApurDia, @cRDia, @vlrCRDia, @vlrCRDiaSusp);"
                                insertTotApurDia = Connection.Execute(sqlInsertTotApurDia, totApurDia, tran) <> 0

                            Next
                        End If
                    Next

                    ' The complement row is written before its dependents and infoIRCR rows.
                    If Not IsNothing(s5002.infoIRComplem) Then
                        Dim sqlInfoIRComplem = "INSERT INTO [dbo].[S5002InfoIRComplem](idEsocial, dtLaudo) VALUES (@idEsocial, @dtLaudo);"
                        Connection.Execute(sqlInfoIRComplem, s5002.infoIRComplem, tran)


                        ' infoIRCR and dedDepen are nested inside this check too, so they are
                        ' stored only when ideDep is not Nothing. FiltraDados always sets ideDep
                        ' to a list, possibly empty, which keeps that path open.
                        If Not IsNothing(s5002.infoIRComplem.ideDep) Then
                            If s5002.infoIRComplem.ideDep.Count > 0 Then
                                'Insere em [S5002IdeDep]
                                For Each ideDep As S5002IdeDep In s5002.infoIRComplem.ideDep
                                    Dim InsertS5002IdeDep As Boolean
                                    Dim sqlInsertS5002IdeDep = "INSERT INTO [S5002IdeDep](idEsocial, cpfDep, depIRRF, dtNascto, nome, tpDep, descrDep) VALUES (@idEsocial, @cpfDep, @depIRRF, @dtNascto, @nome, @tpDep, @descrDep)"
                                    InsertS5002IdeDep = Connection.Execute(sqlInsertS5002IdeDep, ideDep, tran) <> 0
                                Next
                            End If


                            If Not IsNothing(s5002.infoIRComplem.infoIRCR) Then
                                If s5002.infoIRComplem.infoIRCR.Count > 0 Then
                                    For Each infoIRCR As S5002InfoIRCR In s5002.infoIRComplem.infoIRCR
                                        ' Each infoIRCR row is inserted just before the dedDepen
                                        ' rows that FiltraDados attached to it.
                                        Dim sqlInsertinfoIRCR = "INSERT INTO [dbo].[S5002InfoIRCR](idEsocial, tpCR) VALUES (@idEsocial, @tpCR);"
                                        Connection.Execute(sqlInsertinfoIRCR, infoIRCR, tran)


                                        'Insere em [dbo].[S5002DedDepen]
                                        If Not IsNothing(infoIRCR.dedDepen) Then
                                            If infoIRCR.dedDepen.Count > 0 Then
                                                For Each dedDepen As S5002DedDepen In infoIRCR.dedDepen
                                                    Dim inserDeddepen As Boolean
                                                    Dim sqlInsertDeddepen = "INSERT INTO [S5002DedDepen](idEsocial, tpRend, cpfDep, vlrDedDep) VALUES (@idEsocial, @tpRend, @cpfDep, @vlrDedDep);"
                                                    inserDeddepen = Connection.Execute(sqlInsertDeddepen, dedDepen, tran) <> 0
                                                Next
                                            End If
                                        End If
                                    Next
                                End If
                            End If

                        End If
                    End If

                End If

                ' Commit is the only step that makes the rows permanent. If any Execute above
                ' throws, control leaves the Using block, the transaction is disposed without
                ' commit and rolls back, and none of the event's rows remain.
                tran.Commit()
                Return True
                End Using
            End Using
        Catch ex As Exception
            ' The full exception text is shown to the user, and False tells the caller nothing was
            ' stored.
            MsgBox(ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records the processing result for one stored event. The receipt number is written only when
    ''' retornoProcessamento is True, so a failed result keeps any earlier numeroRecibo. The result
    ''' is True whenever the statement runs, whatever the number of rows matched; only an exception
    ''' gives False.
    ''' </summary>
    Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean

        Try
            Using banco = New Connection().bancoESocial
                Dim rows As Integer

                If retornoProcessamento Then
                    ' The anonymous object's property names become the @parameters, so each field
                    ' name must match its placeholder.
                    rows = banco.Execute("UPDATE S5002 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial", New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, IdESocial})
                    Return True
                Else
                    rows = banco.Execute("UPDATE S5002 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial", New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, IdESocial})
                    Return True
                End If

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString(), MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Lists every S5002 row of the current environment. In SQL, excluido &lt;&gt; 1 is not true
    ''' for a NULL excluido, so such rows are left out along with deleted ones. TipoAmbiente is
    ''' joined into the text, and an error returns Nothing.
    ''' </summary>
    Function ListESocial() As List(Of S5002Mapping)
        Try
            Using banco = New Connection().bancoESocial
                Dim lista As New List(Of S5002Mapping)
                Dim sqlList = "Select * from S5002 where excluido <> 1 and tpAmb = " & [Shared].TipoAmbiente & ""
                lista = banco.Query(Of S5002Mapping)(sqlList, commandType:=CommandType.Text).ToList

                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a new empty list on every successful call; Nothing comes back only if opening the
    ''' connection throws.
    ''' </summary>
    Function ListFolha() As List(Of S5002Mapping)
        Try
            Using banco = New Connection().banco
                Dim lista As New List(Of S5002Mapping)

                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one grid Evento for each record whose idTipoRetorno is SUCESSO, REJEITADOS or
    ''' AGUARDANDO_PROCESSAMENTO; records with any other status are skipped. The three blocks differ
    ''' only in SituacaoEnvio and idTipoRetorno. A Nothing input throws inside the Try and yields an
    ''' empty list after the message.
    ''' </summary>
    Function mostraGridS5002(listESocial As List(Of S5002Mapping)) As List(Of Evento)
        Try
            Dim lista As New List(Of Evento)
            For Each evt In listESocial

                ' The three checks are independent If blocks, but a record holds one status, so it
                ' produces at most one row.
                If evt.idTipoRetorno = TipoRetorno.SUCESSO Then

                    Dim eventoGrid As New Evento
                    eventoGrid.Nome = "S5002"
                    eventoGrid.Descricao = "Imposto de Renda Retido na Fonte por Trabalhador"
                    eventoGrid.IniValid = ""
                    ' The group comes from Utils.GetGrupo for the event name and is converted with
                    ' CInt, so a non-numeric result throws and the whole grid comes back empty.
                    eventoGrid.Grupo = CInt(New Utils().GetGrupo(eventoGrid.Nome))
                    ' The schema address is the fixed namespace prefix followed by the version
                    ' text Utils.RetornaVersaoXSD gives for this event's XSD and
                    ' [Shared].VersaoEsocial.
                    eventoGrid.Schema = "http://www.esocial.gov.br/schema/evt/evtIrrfBenef/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoGrid.Nome), [Shared].VersaoEsocial)
                    eventoGrid.XSD = Utils.eventoXml(eventoGrid.Nome)
                    eventoGrid.Protocolo = evt.Protocolo
                    eventoGrid.XmlRetorno = ""
                    eventoGrid.IDOperacao = OperacaoEvento.INCLUSAO
                    eventoGrid.SituacaoEnvio = "Enviado com Sucesso"
                    eventoGrid.idTipoRetorno = TipoRetorno.SUCESSO
                    eventoGrid.NumeroRecibo = ""
                    eventoGrid.Observacao = "Nome: " & evt.nome & " - CPF: " & evt.cpf
                    eventoGrid.Id = evt.IdESocial
                    lista.Add(eventoGrid)
                End If

                ' Same fields as the success row, with the rejected status text.
                If evt.idTipoRetorno = TipoRetorno.REJEITADOS Then
                    Dim eventoGrid As New Evento
                    eventoGrid.Nome = "S5002"
                    eventoGrid.Descricao = "Imposto de Renda Retido na Fonte por Trabalhador"
                    eventoGrid.IniValid = ""
                    eventoGrid.Grupo = CInt(New Utils().GetGrupo(eventoGrid.Nome))
                    eventoGrid.Schema = "http://www.esocial.gov.br/schema/evt/evtIrrfBenef/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoGrid.Nome), [Shared].VersaoEsocial)
                    eventoGrid.XSD = Utils.eventoXml(eventoGrid.Nome)
                    eventoGrid.Protocolo = evt.Protocolo
                    eventoGrid.XmlRetorno = ""
                    eventoGrid.IDOperacao = OperacaoEvento.INCLUSAO
                    eventoGrid.SituacaoEnvio = "Rejeitado"
                    eventoGrid.idTipoRetorno = TipoRetorno.REJEITADOS
                    eventoGrid.NumeroRecibo = ""
                    eventoGrid.Observacao = "Nome: " & evt.nome & " - CPF: " & evt.cpf
                    eventoGrid.Id = evt.IdESocial
                    lista.Add(eventoGrid)
                End If

                ' Same fields again, with the waiting status text.
                If evt.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                    Dim eventoGrid As New Evento
                    eventoGrid.Nome = "S5002"
                    eventoGrid.Descricao = "Imposto de Renda Retido na Fonte por Trabalhador"
                    eventoGrid.IniValid = ""
                    eventoGrid.Grupo = CInt(New Utils().GetGrupo(eventoGrid.Nome))
                    eventoGrid.Schema = "http://www.esocial.gov.br/schema/evt/evtIrrfBenef/" + Utils.RetornaVersaoXSD(Utils.eventoXml(eventoGrid.Nome), [Shared].VersaoEsocial)
                    eventoGrid.XSD = Utils.eventoXml(eventoGrid.Nome)
                    eventoGrid.Protocolo = evt.Protocolo
                    eventoGrid.XmlRetorno = ""
                    eventoGrid.IDOperacao = OperacaoEvento.INCLUSAO
                    eventoGrid.SituacaoEnvio = "Aguardando Envio"
                    eventoGrid.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                    eventoGrid.NumeroRecibo = ""
                    eventoGrid.Observacao = "Nome: " & evt.nome & " - CPF: " & evt.cpf
                    eventoGrid.Id = evt.IdESocial
                    lista.Add(eventoGrid)
                End If

            Next
            Return lista
        Catch ex As Exception
            MsgBox(ex.ToString())
            Dim lista As New List(Of Evento)
            Return lista
        End Try
    End Function

    ''' <summary>
    ''' Counts stored rows with this idEsocial; 0 means none, but 0 is also returned after an error,
    ''' so the two cannot be told apart.
    ''' </summary>
    Function ContarEvento(idEsocial As String) As Integer
        Try
            Using banco = New Connection().bancoESocial
                Dim sql = "Select count(*) from S5002 where idEsocial = @idEsocial"
                ' COUNT(*) always yields exactly one row, so SingleOrDefault never meets an empty
                ' or duplicate result here.
                Dim Total As Integer = banco.Query(Of Integer)(sql, New With {.idEsocial = idEsocial}).SingleOrDefault

                Return Total
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Builds an S5002Mapping from a return XML. ReadXml makes one DataTable per element type and
    ''' adds relation columns such as dmDev_Id and infoIRCR_Id that tie each child row to its
    ''' parent, which is how nested items are grouped below. Header fields come from log and evento
    ''' and later XML fields overwrite them. A required table or column missing from the XML throws,
    ''' and the method returns Nothing.
    ''' </summary>
    Function FiltraDados(log As LogXml, evento As Evento) As S5002Mapping
        Try

            Dim doc As Xml.Linq.XDocument = Xml.Linq.XDocument.Parse(log.xml_retorno)
            Dim s = New Xml.XmlDocument
            Dim ds As New DataSet
            ' The XDocument is read through an XmlReader so ReadXml can infer the table layout
            ' from the document itself.
            ds.ReadXml(doc.CreateReader)

            Dim s5002 As New S5002Mapping
            s5002.IdESocial = log.id
            s5002.versaoEsocial = [Shared].VersaoEsocial
            s5002.tpAmb = [Shared].TipoAmbiente
            s5002.Usuario = log.usuario
            s5002.Maquina = log.maquina
            s5002.dataHora = log.dataHora
            s5002.Protocolo = log.protocolo
            s5002.IDEsocialEvento = evento.Id
            s5002.excluido = False
            s5002.idTipoRetorno = log.IDTipoRetorno
            s5002.IDEvento = evento.Nome
            s5002.IDOperacao = OperacaoEvento.INCLUSAO
            ' cpf is first fetched from the table of the originating event, with evento.Nome used
            ' as the table name, so the worker name can be resolved. The ideTrabalhador step later
            ' replaces cpf with cpfBenef from the XML, and nome is looked up again with it.
            s5002.cpf = BuscaCpf(s5002.IDEvento, s5002.IDEsocialEvento)
            s5002.nome = BuscaNomeTrabalhador(s5002.cpf)
            s5002.verProc = [Shared].VersaoAplicativoEsocial

            ' ds.Tables returns Nothing when the element is absent, and the For Each then throws,
            ' so evtIrrfBenef is required. The id attribute replaces log.id as IdESocial, and with
            ' several rows the last one wins.
            Dim evtIrrfRem As DataTable = ds.Tables("evtIrrfBenef")
            For Each rowevtIrrfRem As DataRow In evtIrrfRem.Rows
                s5002.IdESocial = rowevtIrrfRem("id").ToString
            Next

            Dim ideEvento As DataTable = ds.Tables("ideEvento")
            For Each row As DataRow In ideEvento.Rows
                ' The same nrRecArqBase value fills both nrRecArqBase and numeroRecibo.
                s5002.nrRecArqBase = row("nrRecArqBase").ToString
                s5002.numeroRecibo = row("nrRecArqBase").ToString
                s5002.perApur = row("perApur").ToString
            Next

            Dim ideEmpregador As DataTable = ds.Tables("ideEmpregador")
            For Each row As DataRow In ideEmpregador.Rows

                ' An empty tpInsc or nrInsc is stored as Nothing instead of being converted; a
                ' non-numeric tpInsc makes CInt throw.
                If Not String.IsNullOrEmpty(row("tpInsc").ToString()) Then
                    s5002.tpInsc = CInt(row("tpInsc").ToString)
                Else
                    s5002.tpInsc = Nothing
                End If

                If Not String.IsNullOrEmpty(row("nrInsc").ToString()) Then
                    s5002.nrInsc = row("nrInsc").ToString()
                Else
                    s5002.nrInsc = Nothing
                End If
            Next

            Dim ideTrabalhador As DataTable = ds.Tables("ideTrabalhador")
            For Each row As DataRow In ideTrabalhador.Rows
                ' cpfBenef replaces the cpf fetched through BuscaCpf; with several ideTrabalhador
                ' rows the last one wins.
                s5002.cpf = row("cpfBenef").ToString()
            Next
            s5002.nome = BuscaNomeTrabalhador(s5002.cpf)

            Dim listaDmDev As New List(Of S5002DmDev)


            Dim DmDev As DataTable = ds.Tables("dmDev")
            ' Without a dmDev table, s5002.listaDmDev is never set, and Insert then stores only
            ' the header, skipping infoIRComplem as well.
            If Not IsNothing(DmDev) Then
                For Each row As DataRow In DmDev.Rows


                    Dim dmDevItem As New S5002DmDev
                    ' Children copy the event id from s5002, which by now holds the evtIrrfBenef
                    ' id, not log.id.
                    dmDevItem.IDEsocial = s5002.IdESocial.ToString

                    ' perRef, ideDmDev, tpPgto, dtPgto and codCateg are read without a column
                    ' check, so each must exist in the XML even when empty; an empty value becomes
                    ' Nothing.
                    If Not String.IsNullOrEmpty(row("perRef").ToString()) Then
                        dmDevItem.perRef = row("perRef").ToString
                    Else
                        dmDevItem.perRef = Nothing
                    End If

                    If Not String.IsNullOrEmpty(row("ideDmDev").ToString()) Then
                        dmDevItem.ideDmDev = row("ideDmDev").ToString
                    Else
                        dmDevItem.ideDmDev = Nothing
                    End If

                    If Not String.IsNullOrEmpty(row("tpPgto").ToString()) Then
                        dmDevItem.tpPgto = CInt(row("tpPgto").ToString)
                    Else
                        dmDevItem.tpPgto = Nothing
                    End If

                    If Not String.IsNullOrEmpty(row("dtPgto").ToString()) Then
                        dmDevItem.dtPgto = CDate(row("dtPgto").ToString)
                    Else
                        dmDevItem.dtPgto = Nothing
                    End If

                    If Not String.IsNullOrEmpty(row("codCateg").ToString()) Then
                        dmDevItem.codCateg = CInt(row("codCateg").ToString)
                    Else
                        dmDevItem.codCateg = Nothing
                    End If

                    'InfoIR
                    Dim listaInfoIR As New List(Of S5002InfoIR)

                    ' The whole infoIR table is scanned for every demonstrative, so the work grows
                    ' with demonstratives times infoIR rows.
                    Dim InforIR As DataTable = ds.Tables("infoIR")
                    If Not IsNothing(InforIR) Then
                        For Each rowInforIR As DataRow In InforIR.Rows
                            ' dmDev_id is the relation column ReadXml added. A child row whose
                            ' value equals this demonstrative's belongs to it: with dmDev rows 0
                            ' and 1, infoIR rows carrying 1 go only to the second demonstrative.
                            If row("dmDev_id").ToString = rowInforIR("dmDev_id").ToString Then
                                Dim infoIR As New S5002InfoIR
                                infoIR.IDEsocial = s5002.IdESocial
                                ' ideDmDev is copied from the parent because S5002InfoIr stores it
                                ' as its link to the demonstrative.
                                infoIR.ideDmDev = dmDevItem.ideDmDev


                                If Not String.IsNullOrEmpty(rowInforIR("tpInfoIR").ToString()) Then
                                    infoIR.tpInfoIR = CInt(rowInforIR("tpInfoIR").ToString)
                                Else
                                    infoIR.tpInfoIR = Nothing
                                End If

                                If Not String.IsNullOrEmpty(rowInforIR("valor").ToString()) Then
                                    infoIR.valor = ExtendedMethods.ConvertStringToDecimalDataObject(rowInforIR("valor").ToString)
                                Else
                                    infoIR.valor = Nothing
                                End If

                                listaInfoIR.Add(infoIR)

                            End If

                        Next
                    End If


                    'TotApurMen
                    Dim listaApurMen As New List(Of S5002TotApurMen)

                    Dim ApurMen As DataTable = ds.Tables("totApurMen")
                    If Not IsNothing(ApurMen) Then
                        For Each rowApurMen As DataRow In ApurMen.Rows
                            If row("dmDev_id").ToString = rowApurMen("dmDev_id").ToString Then

                                Dim TotApurMen As New S5002TotApurMen

                                TotApurMen.idEsocial = s5002.IdESocial
                                TotApurMen.ideDmDev = dmDevItem.ideDmDev

                                ' CRMen and vlrCRMen are required columns; vlrCRMenSusp is read
                                ' only when the column exists.
                                TotApurMen.CRMen = rowApurMen("CRMen").ToString

                                TotApurMen.vlrCRMen = ExtendedMethods.ConvertStringToDecimalDataObject(rowApurMen("vlrCRMen").ToString)

                                If rowApurMen.Table.Columns.Contains("vlrCRMenSusp") Then
                                    TotApurMen.vlrCRMenSusp = ExtendedMethods.ConvertStringToDecimalDataObject(rowApurMen("vlrCRMenSusp").ToString)
                                End If

                                ' A monthly total without a CRMen code or value is dropped.
                                If Not String.IsNullOrEmpty(TotApurMen.CRMen) And Not IsNothing(TotApurMen.vlrCRMen) Then
                                    listaApurMen.Add(TotApurMen)
                                End If

                            End If
                        Next

                        ' listaTotApurMen is assigned only when the table exists, otherwise it
                        ' stays as the new item left it and Insert's Nothing check decides.
                        dmDevItem.listaTotApurMen = listaApurMen
                    End If


                    'totApurDia
                    Dim listaTotApurDia As New List(Of S5002TotApurDia)

                    Dim tabelaTotApurDia As DataTable = ds.Tables("totApurDia")
                    If Not IsNothing(tabelaTotApurDia) Then

                        For Each rowApurDia As DataRow In tabelaTotApurDia.Rows
                            If row("dmDev_id").ToString = rowApurDia("dmDev_id").ToString Then
                                Dim TotApurDia As New S5002TotApurDia

                                TotApurDia.idEsocial = s5002.IdESocial
                                ' perApurDia is converted with CInt and must be present and
                                ' numeric, or the whole mapping fails. ideDmDev is not set here
                                ' because S5002TotApurDia has no such column.
                                TotApurDia.perApurDia = CInt(rowApurDia("perApurDia").ToString)
                                TotApurDia.CRDia = rowApurDia("CRDia").ToString
                                TotApurDia.vlrCRDia = ExtendedMethods.ConvertStringToDecimalDataObject(rowApurDia("vlrCRDia").ToString)
                                If rowApurDia.Table.Columns.Contains("vlrCRDiaSusp") Then
                                    TotApurDia.vlrCRDiaSusp = ExtendedMethods.ConvertStringToDecimalDataObject(rowApurDia("vlrCRDiaSusp").ToString)
                                End If

                                listaTotApurDia.Add(TotApurDia)

                            End If
                        Next

                        dmDevItem.listaTotApurDia = listaTotApurDia
                    End If

                    ' listaInforIR is always assigned, possibly as an empty list, unlike the two
                    ' totals lists.
                    dmDevItem.listaInforIR = listaInfoIR

                    listaDmDev.Add(dmDevItem)

                Next

                s5002.listaDmDev = listaDmDev
            End If

            ' infoComplem is attached to s5002 only inside the loop below, so without
            ' infoIRComplem rows s5002.infoIRComplem stays unset and Insert writes no complement.
            Dim infoComplem As New S5002InfoIRComplem

            Dim infoIRComplem As DataTable = ds.Tables("infoIRComplem")
            If Not IsNothing(infoIRComplem) Then

                ' One infoComplem object serves every infoIRComplem row, so with several rows the
                ' later row's values replace the earlier ones.
                For Each rowInfoComplem As DataRow In infoIRComplem.Rows
                    infoComplem.IDEsocial = s5002.IdESocial

                    ' dtLaudo is optional and, when present, converted with CDate; empty text
                    ' there makes CDate throw.
                    If rowInfoComplem.Table.Columns.Contains("dtLaudo") Then
                        infoComplem.dtLaudo = CDate(rowInfoComplem("dtLaudo").ToString)
                    End If


                    'DadosDependentes
                    Dim listaideDep As New List(Of S5002IdeDep)

                    ' ideDep rows are not matched to a parent row; every ideDep row in the
                    ' document is attached to the complement.
                    Dim ideDep As DataTable = ds.Tables("ideDep")
                    If Not IsNothing(ideDep) Then
                        If ideDep.Rows.Count > 0 Then
                            For Each rowideDep As DataRow In ideDep.Rows
                                Dim ideDepS5002 As New S5002IdeDep

                                ideDepS5002.IDEsocial = s5002.IdESocial
                                ' cpfDep is required; the remaining dependent fields are copied
                                ' only when their column exists, so a missing column leaves the
                                ' property at its default.
                                ideDepS5002.cpfDep = rowideDep("cpfDep").ToString

                                If rowideDep.Table.Columns.Contains("depIRRF") Then
                                    ideDepS5002.depIRRF = rowideDep("depIRRF").ToString
                                End If

                                If rowideDep.Table.Columns.Contains("dtNascto") Then
                                    ideDepS5002.dtNascto = CDate(rowideDep("dtNascto").ToString)
                                End If

                                If rowideDep.Table.Columns.Contains("nome") Then
                                    ideDepS5002.nome = rowideDep("nome").ToString
                                End If

                                If rowideDep.Table.Columns.Contains("tpDep") Then
                                    ideDepS5002.tpDep = rowideDep("tpDep").ToString
                                End If

                                If rowideDep.Table.Columns.Contains("descrDep") Then
                                    ideDepS5002.descrDep = rowideDep("descrDep").ToString
                                End If

                                listaideDep.Add(ideDepS5002)
                            Next
                        End If
                    End If

                    infoComplem.ideDep = listaideDep


                    'infoCR
                    Dim listaInfoCR As New List(Of S5002InfoIRCR)

                    ' Every infoIRCR row becomes one entry, and each gathers its own dedDepen rows
                    ' by relation column.
                    Dim infoIRCR As DataTable = ds.Tables("infoIRCR")
                    If Not IsNothing(infoIRCR) Then

                        For Each rowInfoIRCR As DataRow In infoIRCR.Rows
                            Dim newInfoIRCR As New S5002InfoIRCR

                            newInfoIRCR.idEsocial = s5002.IdESocial
                            newInfoIRCR.tpCR = rowInfoIRCR("tpCR").ToString


                            'dedDepen
                            Dim listaDedDepen As New List(Of S5002DedDepen)

                            Dim dedDepen As DataTable = ds.Tables("dedDepen")
                            If Not IsNothing(dedDepen) Then
                                If dedDepen.Rows.Count > 0 Then
                                    For Each rowdedDepen As DataRow In dedDepen.Rows
                                        ' Rows of another infoIRCR are skipped. With infoIRCR_Id
                                        ' values 0 and 1, dedDepen rows tagged 1 attach only to
                                        ' the second infoIRCR.
                                        If rowInfoIRCR("infoIRCR_Id").ToString <> rowdedDepen("infoIRCR_Id").ToString Then Continue For
                                        Dim dedepen As New S5002DedDepen
                                        dedepen.idEsocial = s5002.IdESocial
                                        ' tpRend goes through CInt and cpfDep and vlrDedDep are
                                        ' read without checks, so all three columns must exist.
                                        dedepen.tpRend = CInt(rowdedDepen("tpRend").ToString)
                                        dedepen.cpfDep = rowdedDepen("cpfDep").ToString
                                        dedepen.vlrDedDep = ExtendedMethods.ConvertStringToDecimalDataObject(rowdedDepen("vlrDedDep").ToString)

                                        listaDedDepen.Add(dedepen)

                                    Next
                                End If
                            End If

                            newInfoIRCR.dedDepen = listaDedDepen

                            listaInfoCR.Add(newInfoIRCR)
                        Next
                    End If

                    infoComplem.infoIRCR = listaInfoCR

                    s5002.infoIRComplem = infoComplem

                Next
            End If

            Return s5002
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the cpf of one row from the table named by Evento. A table name cannot be sent as a
    ''' parameter, so it is joined into the text, while the id is bound. No match gives Nothing;
    ''' more than one match makes SingleOrDefault throw, and Nothing is returned after the message.
    ''' </summary>
    Function BuscaCpf(Evento As String, IDEsocial As String) As String
        Try
            Using banco = New Connection().bancoESocial
                Dim sql = "Select cpf from " & Evento & " where idesocial = @idEsocial"
                Dim cpf As String = banco.Query(Of String)(sql, New With {.idEsocial = IDEsocial}).SingleOrDefault
                Return cpf
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks the name up by cpf in afpai09 and, only when that gives Nothing or an empty string, in
    ''' afpai09a. FirstOrDefault takes the first row, so duplicate cpf rows cause no error.
    ''' </summary>
    Function BuscaNomeTrabalhador(cpf As String) As String
        Try
            Using banco = New Connection().banco
                Dim sql = "select nome from afpai09 where cpf = @cpf"
                Dim nome As String = banco.Query(Of String)(sql, New With {.cpf = cpf}).FirstOrDefault

                If String.IsNullOrEmpty(nome) Then
                    sql = "select nome from afpai09a where cpf = @cpf"
                    nome = banco.Query(Of String)(sql, New With {.cpf = cpf}).FirstOrDefault
                End If

                Return nome
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns accepted (idTipoRetorno = 1), not deleted S5002 rows of the current environment for
    ''' the period [Shared].Ano-Mes. PadLeft makes the month two digits: Ano 2019 and Mes "3" give
    ''' "2019-03".
    ''' </summary>
    Function ListESocialSucesso() As List(Of S5002Mapping)


        Try
            Using banco = New Connection().bancoESocial
                Dim periodoEsocial As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")

                Dim sql As String = String.Concat("SELECT s.* FROM S5002 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @perApur and s.tpAmb = ", [Shared].TipoAmbiente,
                                                           " ORDER BY S.dataHora")

                Dim lista As New List(Of S5002Mapping)
                lista = banco.Query(Of S5002Mapping)(sql, New With {.perApur = periodoEsocial}, commandType:=CommandType.Text).ToList

                ' For month 12, rows whose perApur is the year alone, such as "2019", are appended
                ' after the December rows. Each query is ordered by dataHora by itself, so the
                ' merged list is not ordered as a whole.
                If [Shared].Mes = 12 Then
                    Dim sql_12 As String = String.Concat("SELECT s.* FROM S5002 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @perApur and s.tpAmb = ", [Shared].TipoAmbiente,
                                                           " ORDER BY S.dataHora")

                    Dim lista_12 = banco.Query(Of S5002Mapping)(sql_12, New With {.perApur = [Shared].Ano}, commandType:=CommandType.Text).ToList
                    lista.AddRange(lista_12)
                End If


                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Copies each ValoresEsocial row and adds the text for its tax type from BuscaTipoDescricao,
    ''' e.g. IDTipo 31 gives "31 - Remuneração mensal". If ValoresEsocial returns Nothing, the loop
    ''' throws and this method returns Nothing.
    ''' </summary>
    Function GerarGridDeConsultaEsocial(idEsocial As String) As List(Of S5002MontaEsocialGrid)
        Try
            Using banco = New Connection().bancoESocial
                Dim lista As New List(Of S5002MontaEsocialGrid)

                Dim valores = ValoresEsocial(idEsocial)

                For Each value In valores
                    Dim val As New S5002MontaEsocialGrid

                    val.idEsocial = value.idEsocial
                    val.cpf = value.cpf
                    val.categoria = value.categoria
                    val.IDTipo = value.IDTipo
                    val.ideDmDev = value.ideDmDev
                    val.tipoDescricao = BuscaTipoDescricao(val.IDTipo)
                    val.valor = value.valor

                    lista.Add(val)
                Next


                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    Function ValoresEsocial(idEsocial As String) As List(Of S5002MontaEsocialGrid)
        Try
            Using banco = New Connection().bancoESocial

                ' The LEFT JOINs give one row per InfoIR item of each demonstrative; an event with
                ' no demonstrative or InfoIR still yields one row whose detail columns are null.
                ' InfoIR rows are paired with demonstratives on both idesocial and ideDmDev.
                Dim sql As String = "SELECT S5002.idesocial, S5002.cpf, S5002InfoIr.ideDmdev as ideDmDev, S5002DmDev.codCateg as categoria, S5002InfoIr.tpInfoIR as IDTipo, S5002InfoIr.valor FROM S5002 LEFT JOIN S5002DmDev ON S5002.idesocial = S5002DmDev.idesocial LEFT JOIN S5002InfoIr ON S5002.idesocial = S5002InfoIr.idesocial and S5002DmDev.ideDmDev = S5002InfoIr.ideDmdev WHERE S5002.idesocial = @idesocial"
                Dim lista = banco.Query(Of S5002MontaEsocialGrid)(sql, New With {.idEsocial = idEsocial}).ToList

                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function



    ''' <summary>
    ''' Maps a tax-type code to "code - description"; any unlisted code, such as 33 or 35, gives an
    ''' empty string.
    ''' </summary>
    Function BuscaTipoDescricao(IDTipo As Integer) As String
        Select Case IDTipo
            Case 11
                Return "11 - Remuneração mensal"
            Case 12
                Return "12 - 13º salário"
            Case 14
                Return "14 - PLR"
            Case 31
                Return "31 - Remuneração mensal"
            Case 32
                Return "32 - 13º salário"
            Case 34
                Return "34 - PLR"
            Case 41
                Return "41 - Previdência Social Oficial - PSO - Remuneração mensal"
            Case 42
                Return "42 - PSO - 13º salário"
            Case 46
                Return "46 - Previdência privada - Salário mensal"
            Case 47
                Return "47 - Previdência privada - 13º salário"
            Case 51
                Return "51 - Pensão alimentícia - Remuneração mensal"
            Case 52
                Return "52 - Pensão alimentícia - 13º salário"
            Case 54
                Return "54 - Pensão alimentícia - PLR"
            Case 61
                Return "61 - Fundo de Aposentadoria Programada Individual - FAPI - Remuneração mensal"
            Case 62
                Return "62 - Fundo de Aposentadoria Programada Individual - FAPI - 13º salário"
            Case 63
                Return "63 - Fundação de previdência complementar do servidor público - Remuneração mensal"
            Case 64
                Return "64 - Fundação de previdência complementar do servidor público - 13º salário"
            Case 67
                Return "67 - Plano privado coletivo de assistência à saúde"
            Case 70
                Return "70 - Parcela isenta 65 anos - Remuneração mensal"
            Case 71
                Return "71 - Parcela isenta 65 anos - 13º salário"
            Case 72
                Return "72 - Diárias"
            Case 73
                Return "73 - Ajuda de custo"
            Case 74
                Return "74 - Indenização e rescisão de contrato, inclusive a título de PDV e acidentes de trabalho"
            Case 75
                Return "75 - Abono pecuniário"
            Case 76
                Return "76 - Rendimento de beneficiário com moléstia grave ou acidente em serviço - Remuneração mensal"
            Case 77
                Return "77 - Rendimento de beneficiário com moléstia grave ou acidente em serviço - 13º salário"
            Case 700
                Return "700 - Auxílio moradia"
            Case 701
                Return "701 - Parte não tributável do valor de serviço de transporte de passageiros ou cargas"
            Case 79
                Return "79 - Outras isenções"
            Case 7900
                Return "7900 - Verba transitada pela folha de pagamento de natureza diversa de rendimento ou retenção/isenção/dedução de IR (exemplo: desconto de convênio farmácia, desconto de consignações, etc.)"
            Case 7950
                Return "7950 - Rendimento não tributável"
            Case 7951
                Return "7951 - Rendimento não tributável em função de acordos internacionais de bitributação"
            Case 7952
                Return "7952 - Rendimento tributável - RRA"
            Case 7953
                Return "7953 - Retenção de IR - RRA"
            Case 7954
                Return "7954 - Previdência Social Oficial - RRA"
            Case 7955
                Return "7955 - Pensão alimentícia - RRA"
            Case 7956
                Return "7956 - Valores pagos a titular ou sócio de microempresa ou empresa de pequeno porte, exceto pró-labore e aluguéis"
            Case 7957
                Return "7957 - Depósito judicial"
            Case 7958
                Return "7958 - Compensação judicial do ano-calendário"
            Case 7959
                Return "7959 - Compensação judicial de anos anteriores"
            Case 7960
                Return "7960 - Exigibilidade suspensa - Remuneração mensal"
            Case 7961
                Return "7961 - Exigibilidade suspensa - 13º salário"
            Case 7962
                Return "7962 - Exigibilidade suspensa - Férias"
            Case 7963
                Return "7963 - Exigibilidade suspensa - PLR"
            Case 7964
                Return "7964 - Exigibilidade suspensa - RRA"
            Case 9011
                Return "9011 - Remuneração mensal"
            Case 9012
                Return "9012 - 13º salário"
            Case 9014
                Return "9014 - PLR"
            Case 9031
                Return "9031 - Remuneração mensal"
            Case 9032
                Return "9032 - 13º salário"
            Case 9034
                Return "9034 - PLR"
            Case 9831
                Return "9831 - Depósito judicial - Mensal"
            Case 9832
                Return "9832 - Depósito judicial - 13º salário"
            Case 9834
                Return "9834 - Depósito judicial - PLR"
            Case 9041
                Return "9041 - Previdência Social Oficial - PSO - Remuneração mensal"
            Case 9042
                Return "9042 - PSO - 13º salário"
            Case 9046
                Return "9046 - Previdência privada - Salário mensal"
            Case 9047
                Return "9047 - Previdência privada - 13º salário"
            Case 9051
                Return "9051 - Pensão alimentícia - Remuneração mensal"
            Case 9052
                Return "9052 - Pensão alimentícia - 13º salário"
            Case 9054
                Return "9054 - Pensão alimentícia - PLR"
            Case 9061
                Return "9061 - Fundo de Aposentadoria Programada Individual - FAPI - Remuneração mensal"
            Case 9062
                Return "9062 - Fundo de Aposentadoria Programada Individual - FAPI - 13º salário"
            Case 9063
                Return "9063 - Fundação de previdência complementar do servidor público - Remuneração mensal"
            Case 9064
                Return "9064 - Fundação de previdência complementar do servidor público - 13º salário"
            Case 9067
                Return "9067 - Plano privado coletivo de assistência à saúde"
            Case 9082
                Return "9082 - Compensação judicial do ano-calendário"
            Case 9083
                Return "9083 - Compensação judicial de anos anteriores"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Reads payroll items of the shared year and month from AFPAI12 and from AFPAI16 with the same
    ''' query shape, joins both lists, and keeps only rows that match the given event. With an empty
    ''' or Nothing idEsocial the result is an empty list.
    ''' </summary>
    Function GerarGridDeConsultaFolha(idEsocial As String) As List(Of S5002MontaFolhaGrid)
        Try
            Dim listaf As New List(Of S5002MontaFolhaGrid)

            Using Banco = New Connection().banco

                Dim sql As String
                ' Only items whose CodIncIRRF is 31 to 35 are read. Movimento.id is returned as
                ' ideDmDev so it can be matched against the first part of the eSocial demonstrative
                ' id ("<Movimento.id>-<codCateg>").
                sql = "SELECT AFPAI09.CPF AS cpf, Movimento.id as ideDmDev, ItemESocial.CodIncIRRF AS IDTipo, CAST(AFPAI12.VALVENDES AS DECIMAL ( 18, 2) ) AS valor FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI12 ON AFPAI07.CODEMP = AFPAI12.CODEMP AND AFPAI07.CODFIRMA = AFPAI12.CODFIRMA AND AFPAI07.ANO = AFPAI12.ANO AND AFPAI07.MES = AFPAI12.MES AND AFPAI07.CHAPA = AFPAI12.CHAPA LEFT JOIN ItemESocial ON AFPAI12.CODEMP = ItemESocial.CodEmp AND AFPAI12.CODFIRMA = ItemESocial.CodFirma AND AFPAI12.ANO = ItemESocial.Ano AND AFPAI12.MES = ItemESocial.Mes AND AFPAI12.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI12.CODEMP AND Movimento.CodFirma = AFPAI12.CODFIRMA AND Movimento.ANO = AFPAI12.ANO AND Movimento.Mes = AFPAI12.MES AND Movimento.MOVTO = AFPAI12.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ANO = @ano AND AFPAI07.MES = @mes AND CodIncIRRF IN ( 31, 32, 33, 34, 35 )"
                Dim lista As List(Of S5002MontaFolhaGrid)
                ' Dapper maps the cpf, ideDmDev, IDTipo and valor aliases onto the
                ' S5002MontaFolhaGrid properties of the same name.
                lista = Banco.Query(Of S5002MontaFolhaGrid)(sql, New With {.ano = [Shared].Ano, .mes = [Shared].Mes}).ToList

                Dim sql2 As String
                sql2 = "SELECT AFPAI09.CPF AS cpf, Movimento.id as ideDmDev, ItemESocial.CodIncIRRF AS IDTipo, CAST(AFPAI16.VALVENDES AS DECIMAL ( 18, 2) ) AS valor FROM AFPAI07 LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA LEFT JOIN AFPAI16 ON AFPAI07.CODEMP = AFPAI16.CODEMP AND AFPAI07.CODFIRMA = AFPAI16.CODFIRMA AND AFPAI07.ANO = AFPAI16.ANO AND AFPAI07.MES = AFPAI16.MES AND AFPAI07.CHAPA = AFPAI16.CHAPA LEFT JOIN ItemESocial ON AFPAI16.CODEMP = ItemESocial.CodEmp AND AFPAI16.CODFIRMA = ItemESocial.CodFirma AND AFPAI16.ANO = ItemESocial.Ano AND AFPAI16.MES = ItemESocial.Mes AND AFPAI16.CODVENDES = ItemESocial.CodVendes LEFT JOIN Movimento ON Movimento.CodEmp = AFPAI16.CODEMP AND Movimento.CodFirma = AFPAI16.CODFIRMA AND Movimento.ANO = AFPAI16.ANO AND Movimento.Mes = AFPAI16.MES AND Movimento.MOVTO = AFPAI16.MOVTO AND Movimento.IDTipoCalculo = ItemESocial.IDTipoCalculo WHERE AFPAI07.ANO = @ano AND AFPAI07.MES = @mes AND CodIncIRRF IN ( 31, 32, 33, 34, 35 )"
                Dim lista_13 As List(Of S5002MontaFolhaGrid)
                lista_13 = Banco.Query(Of S5002MontaFolhaGrid)(sql2, New With {.ano = [Shared].Ano, .mes = [Shared].Mes}).ToList

                Dim listAll As New List(Of S5002MontaFolhaGrid)
                listAll.AddRange(lista)
                ' Rows of the first query come before those of the second, and both are filtered
                ' the same way below.
                listAll.AddRange(lista_13)

                If Not String.IsNullOrEmpty(idEsocial) Then
                    Dim esocial = ValoresEsocial(idEsocial)

                    For Each list In listAll
                        ' A payroll row is kept when at least one eSocial row has the same cpf and
                        ' Movimento id, and the value is not compared here. If ValoresEsocial returned
                        ' Nothing this throws, and the method returns Nothing.
                        Dim iguais = esocial.Where(Function(x) x.cpf = list.cpf And Split(x.ideDmDev, "-")(0) = list.ideDmDev).ToList()
                        Dim instance = iguais.Count

                        If instance > 0 Then

                            Dim add As New S5002MontaFolhaGrid
                            add.IDEsocial = idEsocial
                            add.cpf = list.cpf
                            add.IDTipo = list.IDTipo
                            ' The eSocial ideDmDev, by which ComparaFolhaEsocial pairs the rows.
                            add.ideDmDev = iguais.First().ideDmDev
                            add.valor = list.valor

                            listaf.Add(add)
                        End If

                    Next
                End If

            End Using

            Return listaf
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the event id when any stored eSocial amount of types 31 to 35 differs from a payroll
    ''' amount with the same type, cpf, ideDmDev and event id; otherwise it returns an empty string,
    ''' and Nothing after an error. Despite its name, IdESocialIgual is set only on a difference.
    ''' </summary>
    Function ComparaFolhaEsocial(IDesocial As String) As String
        Try
            Dim esocial As New List(Of S5002MontaEsocialGrid)
            Dim business As New S5002Business
            esocial = business.GerarGridDeConsultaEsocial(IDesocial)

            Dim folha As New List(Of S5002MontaFolhaGrid)
            folha = business.GerarGridDeConsultaFolha(IDesocial)

            Dim IdESocialIgual As String = ""

            Dim aux1 As New List(Of S5002ComparaAuxiliar)

            If Not IsNothing(esocial) Then
                For Each es In esocial

                    ' Only tax types 31 to 35 take part in the comparison; other types are dropped
                    ' on both sides.
                    If es.IDTipo = 31 Or es.IDTipo = 32 Or es.IDTipo = 33 Or es.IDTipo = 34 Or es.IDTipo = 35 Then
                        Dim aux As New S5002ComparaAuxiliar

                        aux.IDEsocial = es.idEsocial
                        ' referencia marks the source: 1 for eSocial rows, 2 for payroll rows. The
                        ' loop below checks both marks.
                        aux.referencia = 1
                        aux.ideDmDev = es.ideDmDev
                        aux.cpf = es.cpf
                        aux.IDTipo = es.IDTipo
                        aux.valor = es.valor

                        aux1.Add(aux)
                    End If

                Next
            End If


            Dim aux2 As New List(Of S5002ComparaAuxiliar)

            If Not IsNothing(folha) Then
                For Each folh In folha
                    If folh.IDTipo = 31 Or folh.IDTipo = 32 Or folh.IDTipo = 33 Or folh.IDTipo = 34 Or folh.IDTipo = 35 Then
                        Dim aux As New S5002ComparaAuxiliar
                        ' Payroll rows carry the idEsocial passed in, set by
                        ' GerarGridDeConsultaFolha, so they can equal eSocial rows on IDEsocial.
                        aux.IDEsocial = folh.IDEsocial
                        aux.IDTipo = folh.IDTipo
                        aux.ideDmDev = folh.ideDmDev
                        aux.cpf = folh.cpf
                        aux.referencia = 2
                        aux.valor = folh.valor

                        aux2.Add(aux)
                    End If

                Next
            End If

            ' Every pair is compared one by one and values are not summed. If eSocial holds 150.00
            ' for a key and payroll has two rows of 100.00 and 50.00 for it, both pairs differ and
            ' the id is returned.
            For Each ax1 In aux1
                For Each ax2 In aux2
                    If ax1.valor <> ax2.valor And ax1.IDTipo = ax2.IDTipo And ax1.cpf = ax2.cpf And ax1.ideDmDev = ax2.ideDmDev And ax1.IDEsocial = ax2.IDEsocial And ax1.referencia = 1 And ax2.referencia = 2 Then
                        IdESocialIgual = ax1.IDEsocial
                    End If
                Next
            Next

            Return IdESocialIgual
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes every S5002 header row with tpAmb = 2; the statement touches only the S5002 table.
    ''' True means at least one row was deleted, False means none or an error.
    ''' </summary>
    Function LimpaBase() As Boolean
        Try
            Using Connection As SqlClient.SqlConnection = New Connection().bancoESocial
                Dim sqlDelete = "delete from S5002 where tpAmb = 2"
                Dim DeleteS5002 As Boolean = Connection.Execute(sqlDelete) <> 0

                Return DeleteS5002
            End Using

        Catch ex As Exception
            MsgBox(ex.ToString())
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Turns each RelatorioDadosEsocial row into a report line and adds the worker name, event
    ''' code, category text, tax-type text and CRMen text. CInt on a null categoria throws, and then
    ''' the result is an empty list, not Nothing.
    ''' </summary>
    Function ListaRelatorioConferencia() As List(Of S5002RelatorioConferencia)
        Dim Evento As List(Of S5002RelatorioEsocial)
        Try
            Dim lista As New List(Of S5002RelatorioConferencia)
            Evento = New S5002Business().RelatorioDadosEsocial()

            For Each evt In Evento
                Dim l As New S5002RelatorioConferencia

                l.idEsocial = evt.idEsocial
                l.cpf = evt.cpf
                l.nome = BuscaNomeTrabalhador(evt.cpf)
                l.perRef = evt.perRef
                l.ideDmDev = evt.ideDmDev
                l.dtPgto = evt.dtPgto
                l.tpPgto = evt.tpPgto
                l.NomeEvento = NomeEvento(l.tpPgto)
                l.codCateg = CInt(evt.categoria)
                ' The category text comes from S5011Business for the same codCateg.
                l.nomeCategoriaEsocial = New S5011Business().BuscaDescricaoCategoriaEsocial(l.codCateg)
                l.tpInfoIR = evt.tpInfoIR
                l.tpInfoIRDescricao = TpInfoIRDescricao(l.tpInfoIR)
                l.valor = evt.valor
                l.CRMen = evt.CRMen
                l.CRMenDescricao = BuscaCRMenDescricao(l.CRMen)
                l.vlrCRMen = evt.vlrCRMen
                l.vlrCRMenSusp = evt.vlrCRMenSusp

                lista.Add(l)
            Next

            Return lista
        Catch ex As Exception
            MsgBox(ex.ToString())
            Dim lista As New List(Of S5002RelatorioConferencia)
            Return lista
        End Try
    End Function

    ''' <summary>
    ''' Lists each stored event's monthly totals for the [Shared] period, taken from the linked
    ''' S1210 perApur. The LEFT JOIN keeps events without TotApurMen rows, their total columns null;
    ''' the S1210InfoPgto join repeats rows once per payment, and DISTINCT folds those repeats back
    ''' to one.
    ''' </summary>
    Function ListaRelatorioConferenciaResumo() As List(Of S5002RelatorioConferenciaResumo)
        Try
            Using banco = New Connection().bancoESocial
                Dim periodoEsocial As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")


                Dim samplesList As List(Of S5002RelatorioConferenciaResumo) = New List(Of S5002RelatorioConferenciaResumo)()
                Dim sql As String = "SELECT DISTINCT S5002.idESocial, S5002.cpf, S5002TotApurMen.ideDmDev, S5002TotApurMen.CRMen, S5002TotApurMen.vlrCRMen, S5002TotApurMen.vlrCRMenSusp FROM S5002 LEFT JOIN S5002TotApurMen ON S5002.idESocial = S5002TotApurMen.idESocial INNER JOIN S1210 ON S5002.IDEsocialEvento = S1210.idESocial INNER JOIN S1210InfoPgto ON S1210.idESocial = S1210InfoPgto.idesocial WHERE s5002.tpAmb = " & [Shared].TipoAmbiente & " AND s5002.excluido = 0 AND S1210.perApur = @perApur ORDER BY S5002.cpf, S5002TotApurMen.ideDmDev"

                ' Run the raw SQL statement
                samplesList = banco.Query(Of S5002RelatorioConferenciaResumo)(sql, New With {.perApur = periodoEsocial}, commandType:=CommandType.Text).ToList()
                ' Return
                Return samplesList
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Dim lista As New List(Of S5002RelatorioConferenciaResumo)
            Return lista
        End Try
    End Function

    ''' <summary>
    ''' Builds the income, withheld tax and deduction totals per worker from payroll items for the
    ''' shared year and month. The firm's deduction row, the worker list and each worker's rows come
    ''' from the Verifica methods; an error in any of them ends the whole report with an empty list.
    ''' </summary>
    Function ListaFolhaRelatorio() As List(Of S5002RelatorioIRRFFolha)
        Dim funcionario As List(Of S5002RelatorioIRRFFolha)
        Dim deducao As S5002FolhaFirma
        Try
            Dim lista As New List(Of S5002RelatorioIRRFFolha)
            ' BuscaDeducaoCalculo returns Nothing when AFPAI01 has no row for the period, and
            ' DEDIRDEP below then throws, leaving an empty report.
            deducao = New S5002Business().BuscaDeducaoCalculo()
            funcionario = New S5002Business().VerificaTodosFuncionario()

            For Each fun In funcionario

                ' l and the three totals are created once per worker, so if VerificaFuncionario
                ' returns several rows, the same object is added again with totals still
                ' accumulating.
                Dim l As New S5002RelatorioIRRFFolha

                Dim verifica = New S5002Business().VerificaFuncionario(fun.Codigo, fun.Ano, fun.Mes)
                'ts
                Dim rendimento As Decimal = 0
                'irrf
                Dim irrf As Decimal = 0
                'deducaoDependente
                Dim DeducaoDep As Decimal = 0
                ' VerificaFuncionario returns Nothing on error, and .Count then throws, ending the
                ' report with an empty list.
                If verifica.Count > 0 Then

                    For Each veri In verifica

                        Dim item = New S5002Business().VerificaItemCalculo(veri.Codigo, veri.Ano, veri.Mes, funcionario)


                        For Each it In item

                            l.Codigo = veri.Codigo
                            l.cpf = veri.cpf
                            l.NOME = veri.NOME
                            l.Ano = veri.Ano
                            l.Mes = veri.Mes
                            l.MesDescricao = New S5002Business().BuscaMes(Trim(veri.Mes))

                            ' An item counts only when it has INCIRRF "S" or CODTAB 13 or 14.
                            ' Items below 500 add to income; items from 500 up add to withheld tax
                            ' when CODTAB is 13, otherwise to deductions. For example, item 1 with
                            ' 3000 adds to income, item 600 with CODTAB 13 and 200 to tax, and
                            ' item 610 with CODTAB 14 to deductions.
                            If it.INCIRRF = "S" Or it.CODTAB = 14 Or it.CODTAB = 13 Then
                                If it.Item < 500 Then
                                    rendimento += it.Valor
                                Else
                                    If it.CODTAB = "13" Then
                                        irrf += it.Valor
                                    Else
                                        DeducaoDep += it.Valor
                                    End If
                                End If
                            End If

                        Next

                        Dim conta As Integer = 0
                        Dim dependente = New S5002Business().VerificaDependenteList(veri.Codigo)
                        For Each dep In dependente
                            ' Month and year are cut from the birth date's text at positions 4-5
                            ' and 7-10, which assumes a dd/MM/yyyy form; "15/07/2005" gives "07"
                            ' and "2005".
                            Dim mesde = Mid(dep.DataNascimento.Value, 4, 2)
                            Dim anode = Mid(dep.DataNascimento.Value, 7, 4)

                            Dim ano = [Shared].Ano
                            Dim idadeDependente = ano - anode

                            ' Age is the year difference, lowered by one only when it is exactly
                            ' 18 and the birth month is not before the shared month. Born in month
                            ' 7 of year Y with [Shared].Ano = Y+18: in month 6 the age becomes 17,
                            ' in month 8 it stays 18.
                            If idadeDependente = 18 And CInt(mesde) >= CInt([Shared].Mes) Then
                                idadeDependente -= 1
                            End If

                            'verifica se é maior de 18 e verifica se ele é tipo de imposto paga independente da idade

                            If (idadeDependente >= 18 And dep.ImpostoRenda = "P") Or idadeDependente < 18 Then
                                conta += 1
                            End If
                        Next

                        ' Each counted dependent adds the firm's DEDIRDEP: two dependents with
                        ' DEDIRDEP 100.00 add 200.00 to the item deductions.
                        DeducaoDep += (New Decimal(conta) * deducao.DEDIRDEP)

                        l.Deducao = DeducaoDep
                        l.IRRF = irrf
                        l.Rendimento = rendimento

                        'Categoria eSocial
                        l.categoriaEsocial = BuscaCategoriaEsocial(l.Codigo)

                        lista.Add(l)
                    Next

                End If

            Next

            Return lista
        Catch ex As Exception
            MsgBox(ex.ToString())
            Dim lista As New List(Of S5002RelatorioIRRFFolha)
            Return lista
        End Try
    End Function

    ''' <summary>
    ''' Returns the eSocial category held in afpai07 for this registration in the shared company,
    ''' firm, year and month, or 0 when none is found or matricula is not positive. The
    ''' IsNullOrEmpty test turns the number into text, which is never empty, so the test that
    ''' decides is matricula &gt; 0. Two distinct categories make SingleOrDefault throw, and Nothing
    ''' comes back.
    ''' </summary>
    Function BuscaCategoriaEsocial(matricula As Integer)
        Try
            Using banco = New Connection().banco
                If Not String.IsNullOrEmpty(matricula) And matricula > 0 Then

                    Dim sql = "Select distinct afpai07.categoriaEsocial from afpai07 where codemp = @codemp and codfirma  = @codfirma and ano = @ano and mes = @mes  and chapa = @chapa and categoriaEsocial is not null"
                    Dim Categoria As Integer = banco.Query(Of Integer)(sql, New With {.codemp = [Shared].Empresa, .codfirma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, .chapa = matricula}).SingleOrDefault

                    Return Categoria
                End If
                Return 0
            End Using

        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the first AFPAI01 row for the shared company, year and month as the firm's tax
    ''' table, or Nothing when there is none or on error.
    ''' </summary>
    Function BuscaDeducaoCalculo() As S5002FolhaFirma
        Try
            Using banco = New Connection().banco
                Dim sql As String = "SELECT TETOIR, FXIRRF_01, ALIQIRRF_01, DEDIRRF_01, FXIRRF_02, ALIQIRRF_02, DEDIRRF_02, FXIRRF_03, ALIQIRRF_03, DEDIRRF_03, DEDIRDEP, MINIR, FXIRRF_04, ALIQIRRF_04, DEDIRRF_04, FXIRRF_05, ALIQIRRF_05, DEDIRRF_05, MINIMO_IR, SMTAB_03, SMTAB_04, ALIQTAB_03, ALIQTAB_04 FROM AFPAI01 WHERE CODEMP = @Empresa AND ANO = @Ano AND MES = @Mes"
                Dim deducao As S5002FolhaFirma = banco.Query(Of S5002FolhaFirma)(sql, New With {.empresa = [Shared].Empresa, .ano = [Shared].Ano, .mes = [Shared].Mes}).FirstOrDefault
                Return deducao
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists each registration with AFPAI12 items in the shared period once, through DISTINCT,
    ''' leaving out rows whose PensaoJudicial is anything other than 'N' or NULL.
    ''' </summary>
    Function VerificaTodosFuncionario() As List(Of S5002RelatorioIRRFFolha)
        Try

            Using banco = New Connection().banco
                Dim sql As String
                Dim resultado As List(Of S5002RelatorioIRRFFolha)

                sql = "SELECT DISTINCT A12.CHAPA AS Codigo, A9.DIGITO, A9.NOME, A12.ANO, A12.MES FROM AFPAI12 A12 INNER JOIN AFPAI07 A7 ON A7.CODEMP = A12.CODEMP AND A7.CODFIRMA = A12.CODFIRMA AND A7.ANO = A12.ANO AND A7.MES = A12.MES AND A7.CHAPA = A12.CHAPA INNER JOIN AFPAI09 A9 ON A9.CODEMP = A7.CODEMP AND A9.CODFIRMA = A7.CODFIRMA AND A9.CHAPA = A7.CHAPA WHERE A12.CODEMP = @Empresa AND A12.CODFIRMA = @Firma AND a12.ano = @ano and a12.mes = @mes AND ( PensaoJudicial = 'N' OR PensaoJudicial IS NULL )"

                resultado = banco.Query(Of S5002RelatorioIRRFFolha)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes}).ToList

                Return resultado
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Same join as VerificaTodosFuncionario for one registration and a given year and month, with
    ''' cpf added; an error returns Nothing with no message.
    ''' </summary>
    Function VerificaFuncionario(Codigo As String, Ano As Integer, Mes As Integer) As List(Of S5002RelatorioIRRFFolha)
        Try
            Using banco = New Connection().banco
                Dim sql As String
                Dim resultado As List(Of S5002RelatorioIRRFFolha)

                sql = "SELECT DISTINCT A12.CHAPA AS Codigo, A9.DIGITO, A9.NOME, A9.cpf as cpf, A12.ANO, A12.MES FROM AFPAI12 A12 INNER JOIN AFPAI07 A7 ON A7.CODEMP = A12.CODEMP AND A7.CODFIRMA = A12.CODFIRMA AND A7.ANO = A12.ANO AND A7.MES = A12.MES AND A7.CHAPA = A12.CHAPA INNER JOIN AFPAI09 A9 ON A9.CODEMP = A7.CODEMP AND A9.CODFIRMA = A7.CODFIRMA AND A9.CHAPA = A7.CHAPA WHERE A12.CODEMP = @Empresa AND A12.CODFIRMA = @Firma AND A12.CHAPA = @Codigo AND A12.ANO = @Ano AND A12.MES = @Mes "
                resultado = banco.Query(Of S5002RelatorioIRRFFolha)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .codigo = Codigo, .ano = Ano, .mes = Mes}).ToList

                Return resultado
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the items of one registration and period with their CODTAB and INCIRRF flags,
    ''' ordered by item code. The declared return type is Object, and an error returns Nothing
    ''' silently, so the caller's loop then throws.
    ''' </summary>
    Function VerificaItemCalculo(codigo As String, Ano As Integer, Mes As Integer, contarTodos As List(Of S5002RelatorioIRRFFolha))
        Try
            Using banco = New Connection().banco
                Dim sql As String
                Dim resultado As List(Of S5002ConsultaCalculo)

                sql = "SELECT A12.CHAPA AS CODIGO, A12.CODVENDES AS Item, A3.desres AS Descricao, A12.HVENDES AS Horas, A12.VALVENDES AS Valor, A12.ANO, A12.MES, A3.CODTAB, A3.INCIRRF FROM AFPAI12 A12 INNER JOIN AFPAI03 A3 ON A3.CODEMP = A12.CODEMP AND A3.CODFIRMA = A12.CODFIRMA AND A3.ANO = A12.ANO AND A3.MES = A12.MES AND A3.CODVENDES = A12.CODVENDES WHERE A12.CODEMP = @Empresa AND A12.CODFIRMA = @Firma AND A12.ANO = @Ano AND A12.MES = @Mes AND A12.CHAPA = @Codigo ORDER BY A12.CODVENDES"
                resultado = banco.Query(Of S5002ConsultaCalculo)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = Ano, .mes = Mes, .codigo = codigo}).ToList
                Return resultado
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the dependents held in AFPAI08 for the shared period; DATANASCIMENTO and IMPOSTORENDA
    ''' feed the age and tax-flag tests in ListaFolhaRelatorio.
    ''' </summary>
    Function VerificaDependenteList(codigo As Integer) As List(Of S5002Dependente)
        Try
            Using banco = New Connection().banco
                Dim sql As String
                Dim resultado As List(Of S5002Dependente)

                sql = "SELECT A8.CHAPA, A8.NOMDEP AS Nome, A8.DTNASC AS DATANASCIMENTO, A8.DEPENIR AS IMPOSTORENDA FROM AFPAI08 A8 WHERE A8.CODEMP = @EMPRESA AND A8.CODFIRMA = @FIRMA AND A8.ANO = @ANO AND A8.MES = @MES AND A8.CHAPA = @codigo"
                resultado = banco.Query(Of S5002Dependente)(sql, New With {.empresa = [Shared].Empresa, .firma = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, .codigo = codigo}).ToList()
                Return resultado
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps "1" to "12" to Portuguese month names; any other text comes back unchanged, e.g. "01"
    ''' stays "01", which is why the caller trims the month first.
    ''' </summary>
    Function BuscaMes(mes As String)

        Select Case mes
            Case "1"
                mes = "Janeiro"
            Case "2"
                mes = "Fevereiro"
            Case "3"
                mes = "Março"
            Case "4"
                mes = "Abril"
            Case "5"
                mes = "Maio"
            Case "6"
                mes = "Junho"
            Case "7"
                mes = "Julho"
            Case "8"
                mes = "Agosto"
            Case "9"
                mes = "Setembro"
            Case "10"
                mes = "Outubro"
            Case "11"
                mes = "Novembro"
            Case "12"
                mes = "Dezembro"
        End Select
        Return mes
    End Function

    Function RelatorioDadosEsocial() As List(Of S5002RelatorioEsocial)
        Try
            Using banco = New Connection().bancoESocial
                Using banco2 = New Connection().banco
                    Dim periodoEsocial As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")

                    ' The InfoIr INNER JOIN drops demonstratives without InfoIR items, and the
                    ' S1210InfoPgto join keeps only demonstratives whose ideDmDev was paid in an
                    ' S1210 of the shared period. The TotApurMen LEFT JOIN repeats each InfoIR row
                    ' once per monthly total and leaves CRMen null where there is none.
                    Dim sql As String = String.Concat("SELECT S5002.idesocial, S5002.cpf, S5002DmDev.perRef, S5002DmDev.ideDmdev AS ideDmDev, S5002DmDev.tpPgto, S5002DmDev.dtPgto, S5002DmDev.codCateg AS categoria, S5002InfoIr.tpInfoIR, S5002InfoIr.valor, S5002TotApurMen.CRMen, S5002TotApurMen.vlrCRMen, S5002TotApurMen.vlrCRMenSusp FROM S5002 INNER JOIN S5002DmDev ON S5002.idesocial = S5002DmDev.idesocial INNER JOIN S5002InfoIr ON S5002DmDev.idESocial = S5002InfoIr.IDEsocial and S5002DmDev.ideDmDev = S5002InfoIr.ideDmDev LEFT JOIN S5002TotApurMen ON S5002DmDev.idESocial = S5002TotApurMen.idESocial and S5002DmDev.ideDmDev = S5002TotApurMen.ideDmDev INNER JOIN S1210 ON S5002.IDEsocialEvento = S1210.idESocial INNER JOIN S1210InfoPgto ON S1210.idESocial = S1210InfoPgto.idesocial AND S1210InfoPgto.ideDmDev = S5002DmDev.ideDmDev WHERE s5002.tpAmb = ", [Shared].TipoAmbiente,
                                                           " AND s5002.excluido = 0 AND S1210.perApur = @perApur ORDER BY S5002.cpf, S5002DmDev.ideDmDev")

                    Return banco.Query(Of S5002RelatorioEsocial)(sql, New With {.perApur = periodoEsocial}, commandType:=CommandType.Text).ToList

                End Using
            End Using

        Catch ex As Exception
            MsgBox(ex.ToString())
            Dim lista As New List(Of S5002RelatorioEsocial)
            Return lista
        End Try
    End Function

    ''' <summary>
    ''' Sums BaseIR for one cpf, Movimento id and eSocial category in the given year and month, for
    ''' calculation types 10, 11 and 12. ISNULL turns an empty sum into 0, and the aggregate always
    ''' gives one row. Ano and mes are Integers, so only digits are joined into the text.
    ''' </summary>
    Function ListaValoresFolha11(cpf As String, Ano As Integer, mes As Integer, movimento As String, categoria As Integer) As Decimal
        Try
            Using banco = New Connection().banco
                Dim sql As String

                sql =
                    "SELECT ISNULL(cast(Sum(VALORES.BaseIR) as decimal(18,2)),0) FROM AFPAI09 LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.CHAPA LEFT JOIN VALORES ON AFPAI07.CODEMP = VALORES.CodEmp AND AFPAI07.CODFIRMA = VALORES.Codfirma AND AFPAI07.ANO = VALORES.ANO AND AFPAI07.MES = VALORES.MES AND AFPAI07.CHAPA = VALORES.Chapa LEFT JOIN Movimento ON Movimento.CodEmp = VALORES.CODEMP AND Movimento.CodFirma = VALORES.CodFirma AND Movimento.Ano = VALORES.Ano AND Movimento.Mes = VALORES.mes WHERE AFPAI07.ANO = " & Ano &
                    " AND AFPAI07.MES = " & mes &
                    " AND AFPAI09.cpf = @cpf AND Movimento.ID = @movimento AND Movimento.IDTipoCalculo IN ( 10, 11, 12 ) AND afpai07.categoriaEsocial = @categoria"

                Dim lista = banco.Query(Of Decimal?)(sql, New With {.cpf = cpf, .movimento = movimento, .categoria = categoria}).SingleOrDefault


                Return lista

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Dim sumBaseIR As Decimal = 0.00
            Return sumBaseIR
        End Try
    End Function

    ''' <summary>
    ''' Same sum as ListaValoresFolha11, for calculation types 20, 21 and 22.
    ''' </summary>
    Function ListaValoresFolha12(cpf As String, Ano As Integer, mes As Integer, movimento As String, categoria As Integer) As Decimal
        Try
            Using banco = New Connection().banco

                Dim sumBaseIR As Decimal = 0.00

                Dim sql As String

                sql =
                    "SELECT ISNULL(cast(SUM(valores.BaseIR) as decimal(18,2)),0) as baseIR FROM AFPAI09 LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.CHAPA LEFT JOIN valores ON AFPAI07.CODEMP = valores.CodEmp AND AFPAI07.CODFIRMA = valores.Codfirma AND AFPAI07.ANO = valores.ANO AND AFPAI07.MES = valores.MES AND AFPAI07.CHAPA = valores.Chapa LEFT JOIN Movimento ON Movimento.CodEmp = valores.CODEMP AND Movimento.CodFirma = valores.CodFirma AND Movimento.Ano = valores.Ano AND Movimento.Mes = valores.mes WHERE AFPAI07.ANO = " & Ano &
                    " AND AFPAI07.MES = " & mes &
                    " AND AFPAI09.cpf = @cpf AND Movimento.ID = @movimento AND Movimento.IDTipoCalculo in(20,21,22) and afpai07.categoriaEsocial = @categoria"

                sumBaseIR = banco.Query(Of Decimal)(sql, New With {.cpf = cpf, .movimento = movimento, .categoria = categoria}).SingleOrDefault

                Return sumBaseIR
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Dim sumBaseIR As Decimal = 0.00
            Return sumBaseIR
        End Try
    End Function

    ''' <summary>
    ''' Sums valorir instead of BaseIR, for calculation types 10, 11 and 12; an error returns 0
    ''' without a message.
    ''' </summary>
    Function ListaValoresFolha31(cpf As String, Ano As Integer, mes As Integer, movimento As String, categoria As Integer) As Decimal
        Try
            Using banco = New Connection().banco

                Dim sumValorIR As Decimal = 0.00

                Dim sql As String

                sql =
                    "SELECT ISNULL(cast(SUM(VALORES.valorir) as DECIMAL(18,2)),0) AS valorir FROM AFPAI09 LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.CHAPA LEFT JOIN VALORES ON AFPAI07.CODEMP = VALORES.CodEmp AND AFPAI07.CODFIRMA = VALORES.Codfirma AND AFPAI07.ANO = VALORES.ANO AND AFPAI07.MES = VALORES.MES AND AFPAI07.CHAPA = VALORES.Chapa LEFT JOIN Movimento ON Movimento.CodEmp = VALORES.CODEMP AND Movimento.CodFirma = VALORES.CodFirma AND Movimento.Ano = VALORES.Ano AND Movimento.Mes = VALORES.mes WHERE AFPAI07.ANO = " & Ano &
                    " AND AFPAI07.MES = " & mes &
                    " AND AFPAI09.cpf = @cpf AND Movimento.ID = @movimento AND Movimento.IDTipoCalculo IN( 10, 11, 12) AND afpai07.categoriaEsocial = @categoria "

                sumValorIR = banco.Query(Of Decimal)(sql, New With {.cpf = cpf, .movimento = movimento, .categoria = categoria}).SingleOrDefault

                Return sumValorIR
            End Using
        Catch ex As Exception
            Dim sumValorIR As Decimal = 0.00
            Return sumValorIR
        End Try
    End Function

    ''' <summary>
    ''' Sums valorir for calculation types 20, 21 and 22; an error shows the message and returns 0.
    ''' </summary>
    Function ListaValoresFolha32(cpf As String, Ano As Integer, mes As Integer, movimento As String, categoria As Integer) As Decimal
        Try
            Using banco = New Connection().banco

                Dim sumValorIR As Decimal = 0.00

                Dim sql As String

                sql =
                    "SELECT ISNULL(cast(SUM(VALORES.valorir ) as decimal(18,2)),0) as valorir  FROM AFPAI09 LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.CHAPA LEFT JOIN VALORES ON AFPAI07.CODEMP = VALORES.CodEmp AND AFPAI07.CODFIRMA = VALORES.Codfirma AND AFPAI07.ANO = VALORES.ANO AND AFPAI07.MES = VALORES.MES AND AFPAI07.CHAPA = VALORES.Chapa LEFT JOIN Movimento ON Movimento.CodEmp = VALORES.CODEMP AND Movimento.CodFirma = VALORES.CodFirma AND Movimento.Ano = VALORES.Ano AND Movimento.Mes = VALORES.mes WHERE AFPAI07.ANO = " & Ano &
                    " AND AFPAI07.MES = " & mes &
                    " AND AFPAI09.cpf = @cpf AND Movimento.ID = @movimento AND Movimento.IDTipoCalculo in(20,21,22) and afpai07.categoriaEsocial = @categoria"

                sumValorIR = banco.Query(Of Decimal)(sql, New With {.cpf = cpf, .movimento = movimento, .categoria = categoria}).SingleOrDefault

                Return sumValorIR
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Dim sumValorIR As Decimal = 0.00
            Return sumValorIR
        End Try
    End Function

    ''' <summary>
    ''' Maps tpPgto values 1 to 5 to event codes. A null tpPgto matches no Case and gives an empty
    ''' string, as does any other value.
    ''' </summary>
    Function NomeEvento(nome As Integer?) As String
        Try
            Select Case nome
                Case 1
                    Return "S-1200"
                Case 2
                    Return "S-2299"
                Case 3
                    Return "S-2399"
                Case 4
                    Return "S-1202"
                Case 5
                    Return "S-1207"
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Gives the long text for a tax-type code, without the code prefix that BuscaTipoDescricao
    ''' adds; it also knows 68, which BuscaTipoDescricao does not. Unlisted or null codes give an
    ''' empty string.
    ''' </summary>
    Function TpInfoIRDescricao(tpInfoIR As Integer?) As String
        Try
            Select Case tpInfoIR
                Case 11
                    Return "Rendimentos tributáveis - Remuneração mensal"
                Case 12
                    Return "Rendimentos tributáveis - 13º salário"
                Case 14
                    Return "Rendimentos tributáveis - PLR"
                Case 31
                    Return "Retenções do IRRF efetuadas - Remuneração mensal"
                Case 32
                    Return "Retenções do IRRF efetuadas - 13º salário"
                Case 34
                    Return "Retenções do IRRF efetuadas - PLR"
                Case 41
                    Return "Deduções da base de cálculo do IRRF - Previdência Social Oficial - PSO - Remuneração mensal"
                Case 42
                    Return "Deduções da base de cálculo do IRRF - PSO - 13º salário"
                Case 46
                    Return "Deduções da base de cálculo do IRRF - Previdência complementar - Salário mensal"
                Case 47
                    Return "Deduções da base de cálculo do IRRF - Previdência complementar - 13º salário"
                Case 51
                    Return "Deduções da base de cálculo do IRRF - Pensão alimentícia - Remuneração mensal"
                Case 52
                    Return "Deduções da base de cálculo do IRRF - Pensão alimentícia - 13º salário"
                Case 54
                    Return "Deduções da base de cálculo do IRRF -  Pensão alimentícia - PLR"
                Case 61
                    Return "Deduções da base de cálculo do IRRF - Fundo de Aposentadoria Programada Individual - FAPI - Remuneração mensal"
                Case 62
                    Return "Deduções da base de cálculo do IRRF - Fundo de Aposentadoria Programada Individual - FAPI - 13º salário"
                Case 63
                    Return "Deduções da base de cálculo do IRRF - Fundação de previdência complementar do servidor público - Remuneração mensal"
                Case 64
                    Return "Deduções da base de cálculo do IRRF - Fundação de previdência complementar do servidor público - 13º salário"
                Case 67
                    Return "Deduções da base de cálculo do IRRF - Plano privado coletivo de assistência à saúde"
                Case 68
                    Return "Desconto simplificado mensal"
                Case 70
                    Return "Rendimento não tributável ou isento do IRRF - Parcela isenta 65 anos - Remuneração mensal"
                Case 71
                    Return "Rendimento não tributável ou isento do IRRF - Parcela isenta 65 anos - 13º salário"
                Case 72
                    Return "Rendimento não tributável ou isento do IRRF - Diárias"
                Case 73
                    Return "Rendimento não tributável ou isento do IRRF - Ajuda de custo"
                Case 74
                    Return "Rendimento não tributável ou isento do IRRF - Indenização e rescisão de contrato, inclusive a título de PDV e acidentes de trabalho"
                Case 75
                    Return "Rendimento não tributável ou isento do IRRF - Abono pecuniário"
                Case 76
                    Return "Rendimento não tributável ou isento do IRRF - Rendimento de beneficiário com moléstia grave ou acidente em serviço - Remuneração mensal"
                Case 77
                    Return "Rendimento não tributável ou isento do IRRF - Rendimento de beneficiário com moléstia grave ou acidente em serviço - 13º salário"
                Case 700
                    Return "Rendimento não tributável ou isento do IRRF - Auxílio moradia"
                Case 701
                    Return "Rendimento não tributável ou isento do IRRF - Parte não tributável do valor de serviço de transporte de passageiros ou cargas"
                Case 79
                    Return "Rendimento não tributável ou isento do IRRF - Outras isenções"
                Case 7900
                    Return "Rendimento não tributável ou isento do IRRF - Verba transitada pela folha de pagamento de natureza diversa de rendimento ou retenção/isenção/dedução de IR (exemplo: desconto de convênio farmácia, desconto de consignações, etc.)"
                Case 7950
                    Return "Códigos para compatibilidade de versões anteriores - Rendimento não tributável"
                Case 7951
                    Return "Códigos para compatibilidade de versões anteriores - Rendimento não tributável em função de acordos internacionais de bitributação"
                Case 7952
                    Return "Códigos para compatibilidade de versões anteriores - Rendimento tributável - RRA"
                Case 7953
                    Return "Códigos para compatibilidade de versões anteriores - Retenção de IR - RRA"
                Case 7954
                    Return "Códigos para compatibilidade de versões anteriores - Previdência Social Oficial - RRA"
                Case 7955
                    Return "Códigos para compatibilidade de versões anteriores - Pensão alimentícia - RRA"
                Case 7956
                    Return "Códigos para compatibilidade de versões anteriores - Valores pagos a titular ou sócio de microempresa ou empresa de pequeno porte, exceto pró-labore e aluguéis"
                Case 7957
                    Return "Códigos para compatibilidade de versões anteriores - Depósito judicial"
                Case 7958
                    Return "Códigos para compatibilidade de versões anteriores - Compensação judicial do ano-calendário"
                Case 7959
                    Return "Códigos para compatibilidade de versões anteriores - Compensação judicial de anos anteriores"
                Case 7960
                    Return "Códigos para compatibilidade de versões anteriores - Exigibilidade suspensa - Remuneração mensal"
                Case 7961
                    Return "Códigos para compatibilidade de versões anteriores - Exigibilidade suspensa - 13º salário"
                Case 7962
                    Return "Códigos para compatibilidade de versões anteriores - Exigibilidade suspensa - Férias"
                Case 7963
                    Return "Códigos para compatibilidade de versões anteriores - Exigibilidade suspensa - PLR"
                Case 7964
                    Return "Códigos para compatibilidade de versões anteriores - Exigibilidade suspensa - RRA"
                Case 9011
                    Return "Exigibilidade suspensa - Rendimento tributável (base de cálculo do IR) - Remuneração mensal"
                Case 9012
                    Return "Exigibilidade suspensa - Rendimento tributável (base de cálculo do IR) - 13º salário"
                Case 9014
                    Return "Exigibilidade suspensa - Rendimento tributável (base de cálculo do IR) - PLR"
                Case 9031
                    Return "Exigibilidade suspensa - Retenção do IRRF efetuada sobre: - Remuneração mensal"
                Case 9032
                    Return "Exigibilidade suspensa - Retenção do IRRF efetuada sobre: - 13º salário"
                Case 9034
                    Return "Exigibilidade suspensa - Retenção do IRRF efetuada sobre: - PLR"
                Case 9831
                    Return "Exigibilidade suspensa - Retenção do IRRF efetuada sobre: - Depósito judicial - Mensal"
                Case 9832
                    Return "Exigibilidade suspensa - Retenção do IRRF efetuada sobre: - Depósito judicial - 13º salário"
                Case 9834
                    Return "Exigibilidade suspensa - Retenção do IRRF efetuada sobre: - Depósito judicial - PLR"
                Case 9041
                    Return "Exigibilidade suspensa - Dedução da base de cálculo do IRRF - Previdência Social Oficial - PSO - Remuneração mensal"
                Case 9042
                    Return "Exigibilidade suspensa - Dedução da base de cálculo do IRRF - PSO - 13º salário"
                Case 9046
                    Return "Exigibilidade suspensa - Dedução da base de cálculo do IRRF - Previdência complementar - Salário mensal"
                Case 9047
                    Return "Exigibilidade suspensa - Dedução da base de cálculo do IRRF - Previdência complementar - 13º salário"
                Case 9051
                    Return "Exigibilidade suspensa - Dedução da base de cálculo do IRRF - Pensão alimentícia - Remuneração mensal"
                Case 9052
                    Return "Exigibilidade suspensa - Dedução da base de cálculo do IRRF - Pensão alimentícia - 13º salário"
                Case 9054
                    Return "Exigibilidade suspensa - Dedução da base de cálculo do IRRF - Pensão alimentícia - PLR"
                Case 9061
                    Return "Exigibilidade suspensa - Dedução da base de cálculo do IRRF - Fundo de Aposentadoria Programada Individual - FAPI - Remuneração mensal"
                Case 9062
                    Return "Exigibilidade suspensa - Dedução da base de cálculo do IRRF - Fundo de Aposentadoria Programada Individual - FAPI - 13º salário"
                Case 9063
                    Return "Exigibilidade suspensa - Dedução da base de cálculo do IRRF - Fundação de previdência complementar do servidor público - Remuneração mensal"
                Case 9064
                    Return "Exigibilidade suspensa - Dedução da base de cálculo do IRRF - Fundação de previdência complementar do servidor público - 13º salário"
                Case 9067
                    Return "Exigibilidade suspensa - Dedução da base de cálculo do IRRF - Plano privado coletivo de assistência à saúde"
                Case 9082
                    Return "Compensação judicial - Compensação judicial do ano-calendário"
                Case 9083
                    Return "Compensação judicial - Compensação judicial de anos anteriores"
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Compares CRMen as text, leading zero included, so "56107" without it matches nothing and
    ''' gives an empty string.
    ''' </summary>
    Function BuscaCRMenDescricao(CRMen As String) As String
        Try
            Select Case CRMen
                Case "056107"
                    Return "IRRF mensal, 13° salário e férias sobre trabalho assalariado no país ou ausente no exterior a serviço do país, exceto se contratado por empregador doméstico ou por segurado especial sujeito a recolhimento unificado"
                Case "056108"
                    Return "IRRF mensal e férias - Empregado doméstico"
                Case "056109"
                    Return "IRRF 13° salário na rescisão de contrato de trabalho - Empregado doméstico"
                Case "056110"
                    Return "IRRF - Empregado doméstico 13º salário"
                Case "056111"
                    Return "IRRF - Empregado/Trabalhador rural - Segurado especial"
                Case "056112"
                    Return "IRRF - Empregado/Trabalhador rural - Segurado especial 13° salário"
                Case "056113"
                    Return "IRRF - Empregado/Trabalhador rural - Segurado especial 13° salário rescisório"
                Case "058806"
                    Return "IRRF sobre rendimento do trabalho sem vínculo empregatício"
                Case "061001"
                    Return "IRRF sobre rendimentos relativos a prestação de serviços de transporte rodoviário internacional de carga, pagos a transportador autônomo PF residente no Paraguai"
                Case "353301"
                    Return "Proventos de aposentadoria, reserva, reforma ou pensão pagos por previdência pública"
                Case "356201"
                    Return "IRRF sobre participação dos trabalhadores em lucros ou resultados - PLR"
                Case "188901"
                    Return "Rendimentos Recebidos Acumuladamente - RRA"
                Case Else
                    Return ""
            End Select
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Accepts a whole return XML, stores its S5002 content and returns the mapping, or Nothing
    ''' after an error. A document with no eSocial element makes element.ToString throw, which lands
    ''' in the catch. The declared return type is Object.
    ''' </summary>
    Function DeserializeXML(xml As String)
        Try
            Dim doc As Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(xml)

            Dim ide As New Evento()
            Dim log As New LogXml()
            log.xml_retorno = xml

            Dim element As Xml.Linq.XElement = GetElement(doc, "eSocial")
            Dim xmlInner As String = element.ToString
            Dim docInner As Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(xmlInner)

            ' docInner's root is the eSocial element itself, and DescendantNodes starts with the
            ' root, so this second search returns that same element.
            Dim elementIdeEvento As Xml.Linq.XElement = GetElement(docInner, "eSocial")
            Dim xmlIdeEvento As String = elementIdeEvento.ToString
            Dim docIdeEvento As Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(xmlIdeEvento)

            Dim ds As New DataSet
            ' The DataSet is used only to read the evtIrrfBenef id; FiltraDados parses the XML
            ' again on its own.
            ds.ReadXml(docIdeEvento.CreateReader)

            Dim mapeamento As New S5002Mapping
            log.usuario = [Shared].UsuarioBanco
            log.maquina = Environment.MachineName
            ' A totalizer is the result of an accepted S-1210, the table its cpf is looked up in.
            log.IDTipoRetorno = TipoRetorno.SUCESSO
            ide.Nome = "S1210"
            Dim evtIrrfRem As DataTable = ds.Tables("evtIrrfBenef")
            For Each rowevtIrrfRem As DataRow In evtIrrfRem.Rows
                mapeamento.IdESocial = rowevtIrrfRem("id").ToString
            Next
            ' ide.Id carries the evtIrrfBenef id, which FiltraDados stores as IDEsocialEvento and
            ' passes to BuscaCpf together with "S1210".
            ide.Id = mapeamento.IdESocial
            ' FiltraDados parses log.xml_retorno, the whole original document, and builds a new
            ' object from log and ide.
            mapeamento = Me.FiltraDados(log, ide)
            ' The row is stored only after the mapping is fully built. Insert runs in its own
            ' transaction and shows its own message on failure.
            Me.Insert(mapeamento)
            Return mapeamento
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks the document in order, depth first, and returns the first element whose local name
    ''' matches, whatever its namespace, or Nothing when none matches.
    ''' </summary>
    Public Function GetElement(doc As XDocument, elementName As String) As XElement
        For Each e As XNode In doc.DescendantNodes
            If TypeOf e Is XElement Then
                Dim element As XElement = CType(e, XElement)
                If element.Name.LocalName.Equals(elementName) Then
                    Return element
                End If
            End If
        Next
        Return Nothing
    End Function

End Class
