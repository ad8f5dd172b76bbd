Partial Public Class PrincipalForm

    ''' <summary>
    ''' Errors of the last XSD validation, kept for the Imprimir button.
    ''' </summary>
    Private ultimaListaErros As List(Of RelacaoErro)

    ''' <summary>
    ''' An event element of the menu (joined in Load to each of eventoElements): selects its event type for
    ''' the next batch and loads its grids. A batch holds one group, so choosing an event of another group
    ''' starts a new selection.
    ''' </summary>
    Private Sub eventoElement_Click(sender As Object, e As EventArgs)
        Dim elemento = CType(sender, DevExpress.XtraBars.Navigation.AccordionControlElement)
        Dim nome = RetornaNomeEvento(elemento.Name)
        If nome Is Nothing Then Return

        Dim grupoEvento = New Utils().GetGrupo(nome)
        If grupoEvento <> grupo Then
            tipoEventoList.Clear()
            grupo = grupoEvento
        End If
        novoGrupo = CInt(grupoEvento)

        Dim tipo = elemento.Name.Replace("Element", "")
        If Not tipoEventoList.Contains(tipo) AndAlso tipoEventoList.Count < eventoLabels.Length Then
            tipoEventoList.Add(tipo)
        End If

        NomeEventoSelecionado = nome
        AlimentaLabelEvento()
        selecionarCheckBox.Checked = False
        mostarDiferencasCheckBox.Checked = False
        mostarDiferencasCheckBox.Visible = {"S5001", "S5002", "S5003", "S5011", "S5013"}.Contains(nome)
        ConsultaPendentes()
        If tipo = "s3000" Then EscolherEventoExclusao()
    End Sub

    ''' <summary>
    ''' S-3000: the user picks the type of event to exclude (ListarTiposExclusao; ID 0 is nothing chosen) and, in
    ''' pesquisaReciboForm, its accepted event; that receipt fills s3000List for MONTA_XML. Nothing chosen leaves it empty.
    ''' </summary>
    Private Sub EscolherEventoExclusao()
        Dim id As Integer
        Dim tipoComboBox As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Top, .DataSource = New parametrosBusiness().ListarTiposExclusao(), .DisplayMember = "descricao", .ValueMember = "ID"}
        Dim okButton As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
        Using tipoForm As New Form With {.Text = "Exclusão de Eventos", .AcceptButton = okButton, .StartPosition = FormStartPosition.CenterScreen, .ClientSize = New Size(500, 60)}
            tipoForm.Controls.AddRange({tipoComboBox, okButton})
            If tipoForm.ShowDialog() = DialogResult.OK Then id = CInt(tipoComboBox.SelectedValue)
        End Using
        If id = 0 Then Return

        retornaTabelaS3000 = New parametrosBusiness().GetNomeTabela(id)
        Using reciboForm As New pesquisaReciboForm With {.getNomeEvento = retornaTabelaS3000}
            reciboForm.ShowDialog()
            retornaNumeroReciboS3000 = reciboForm.numeroRecibo
            If retornaNumeroReciboS3000 Is Nothing Then Return
            Dim recibos As New List(Of PesquisaRecibo) From {New PesquisaRecibo With {.numeroRecibo = retornaNumeroReciboS3000, .IDesocial = reciboForm.IDesocial}}
            s3000List = New S3000().GeraAux(New parametrosBusiness().GetNomeCodigo(id), retornaTabelaS3000, recibos)
        End Using
    End Sub

    ''' <summary>
    ''' A group header of the menu: when the group changes, the selection, the labels and both grids are cleared.
    ''' </summary>
    Private Sub grupoAccordion_Click(sender As Object, e As EventArgs) Handles iniciaisGroupAccordion.Click, naoPeriodicosGroupAccordion.Click, periodicosGroupAccordion.Click
        Dim grupoClicado = EnumHelper.Grupo.Periodicos
        If sender Is iniciaisGroupAccordion Then grupoClicado = EnumHelper.Grupo.IniciaisETabelas
        If sender Is naoPeriodicosGroupAccordion Then grupoClicado = EnumHelper.Grupo.NaoPeriodicos
        If grupoClicado = grupo Then Return

        grupo = grupoClicado
        novoGrupo = CInt(grupoClicado)
        tipoEventoList.Clear()
        NomeEventoSelecionado = Nothing
        AlimentaLabelEvento()
        LimpaSituacaoGridView()
        enviadosGridControl.DataSource = Nothing
        enviadosGridControl.RefreshDataSource()
    End Sub

    Private Sub imprimirButton_Click(sender As Object, e As EventArgs) Handles imprimirButton.Click
        If ultimaListaErros Is Nothing OrElse ultimaListaErros.Count = 0 Then
            MessageBox.Show("Nenhuma inconsistência na última validação.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ImprimirRelacaoErros(ultimaListaErros)
    End Sub

    Public Function MONTA_ENVIADO_GRID(lista As List(Of Evento)) As List(Of EnviadosGrid)

        Dim listaenviados As New List(Of EnviadosGrid)
        ' ALIMENTA_SUCESSO hands Nothing after a failed query, once it has shown the error.
        If IsNothing(lista) Then Return listaenviados
        For Each evento In lista

            Dim obj As New EnviadosGrid
            obj.Evento = evento.Nome
            obj.IniValid = evento.IniValid
            Select Case evento.IDOperacao
                Case 1
                    obj.Operacao = "Inclusão"
                Case 2
                    obj.Operacao = "Alteração"
                Case 3
                    obj.Operacao = "Retificação"
                Case 4
                    obj.Operacao = "Exclusão"
            End Select
            obj.Descricao = evento.Observacao
            obj.Status = evento.SituacaoEnvio
            obj.IdESocial = evento.Id
            obj.Protocolo = evento.Protocolo
            obj.numeroRecibo = evento.NumeroRecibo
            listaenviados.Add(obj)
        Next
        Return listaenviados
    End Function

    ''' <summary>
    ''' Stores the events of an accepted batch in their eSocial tables with the batch's protocol and the
    ''' given return type. With a list of ids only the events sent in that batch are stored. Each row is
    ''' stored with the time it is stored, so that the exclusion of a table event, which comes with no
    ''' date-time or the sent row's, is the latest row of its key, as a generated row is.
    ''' </summary>
    Private Sub InserirEventosNoBanco(idTipoRetorno As Integer, protocolo As String, ids As List(Of String))
        InserirLista(s1000List, protocolo, ids, Sub(r) Call New S1000Business().Insert(r, idTipoRetorno))
        InserirLista(s1005List, protocolo, ids, Sub(r) Call New S1005Business().Insert(r, idTipoRetorno))
        InserirLista(s1010List, protocolo, ids, Sub(r) Call New S1010Business().Insert(r, idTipoRetorno))
        InserirLista(s1020List, protocolo, ids, Sub(r) Call New S1020Business().Insert(r, idTipoRetorno))
        InserirLista(s1070List, protocolo, ids, Sub(r) Call New S1070Business().Insert(r, idTipoRetorno))
        InserirLista(s1200List, protocolo, ids, Sub(r) Call New S1200Business().Insert(r, idTipoRetorno))
        InserirLista(s1202List, protocolo, ids, Sub(r) Call New S1202Business().Insert(r, idTipoRetorno))
        InserirLista(s1207List, protocolo, ids, Sub(r) Call New S1207Business().Insert(r, idTipoRetorno))
        InserirLista(s1210List, protocolo, ids, Sub(r) Call New S1210Business().Insert(r, idTipoRetorno))
        InserirLista(s1298List, protocolo, ids, Sub(r) Call New S1298Business().Insert(r, idTipoRetorno))
        InserirLista(s1299List, protocolo, ids, Sub(r) Call New S1299Business().Insert(r, idTipoRetorno))
        InserirLista(s2190List, protocolo, ids, Sub(r) Call New S2190Business().Insert(r, idTipoRetorno))
        InserirLista(s2200List, protocolo, ids, Sub(r) Call New S2200Business().Insert(r, idTipoRetorno))
        InserirLista(s2205List, protocolo, ids, Sub(r) Call New S2205Business().Insert(r, idTipoRetorno))
        InserirLista(s2206List, protocolo, ids, Sub(r) Call New S2206Business().Insert(r, idTipoRetorno))
        InserirLista(s2210List, protocolo, ids, Sub(r) Call New S2210Business().Insert(r, idTipoRetorno))
        InserirLista(s2220List, protocolo, ids, Sub(r) Call New S2220Business().Insert(r, idTipoRetorno))
        InserirLista(s2230List, protocolo, ids, Sub(r) Call New S2230Business().Insert(r, idTipoRetorno))
        InserirLista(s2231List, protocolo, ids, Sub(r) Call New S2231Business().Insert(r, idTipoRetorno))
        InserirLista(s2240List, protocolo, ids, Sub(r) Call New S2240Business().Insert(r, idTipoRetorno))
        InserirLista(s2298List, protocolo, ids, Sub(r) Call New S2298Business().Insert(r, idTipoRetorno))
        InserirLista(s2299List, protocolo, ids, Sub(r) Call New S2299Business().Insert(r, idTipoRetorno))
        InserirLista(s2300List, protocolo, ids, Sub(r) Call New S2300Business().Insert(r, idTipoRetorno))
        InserirLista(s2306List, protocolo, ids, Sub(r) Call New S2306Business().Insert(r, idTipoRetorno))
        InserirLista(S2399List, protocolo, ids, Sub(r) Call New S2399Business().Insert(r, idTipoRetorno))
        InserirLista(s2400List, protocolo, ids, Sub(r) Call New S2400Business().Insert(r, idTipoRetorno))
        InserirLista(s2405List, protocolo, ids, Sub(r) Call New S2405Business().Insert(r, idTipoRetorno))
        InserirLista(s2410List, protocolo, ids, Sub(r) Call New S2410Business().Insert(r, idTipoRetorno))
        InserirLista(s2416List, protocolo, ids, Sub(r) Call New S2416Business().Insert(r, idTipoRetorno))
        InserirLista(s2418List, protocolo, ids, Sub(r) Call New S2418Business().Insert(r, idTipoRetorno))
        InserirLista(s2420List, protocolo, ids, Sub(r) Call New S2420Business().Insert(r, idTipoRetorno))
        InserirLista(s3000List, protocolo, ids, Sub(r) Call New S3000Business().Insert(r, idTipoRetorno))
    End Sub

    Private Sub InserirLista(lista As IEnumerable, protocolo As String, ids As List(Of String), inserir As Action(Of Object))
        If lista Is Nothing Then Return
        For Each registro As Object In lista
            If ids Is Nothing OrElse ids.Contains(registro.IdESocial) Then
                registro.Protocolo = protocolo
                registro.dataHora = Now
                inserir(registro)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Asks the web service for the result of each batch that events are waiting on and records, per
    ''' event, whether it was accepted, the message and the receipt number. A batch still being
    ''' processed returns no events and stays waiting.
    ''' </summary>
    Public Sub ProcessarEventos()
        Dim certificado = New Utils().GetCertificateBySubject([Shared].Certificado)
        Dim protocolos = eventoList.Select(Function(x) x.Protocolo).Where(Function(x) Not String.IsNullOrEmpty(x)).Distinct().ToList()

        For Each protocolo In protocolos
            ConsultaLoteXml.GerarArquivoXmlConsulta(protocolo)
            Dim consulta = XElement.Load([Shared].CaminhoPastaXml & "\consultaLote.xml")
            Dim resposta As XElement = New Utils().ConsultarLoteEventos(certificado).ConsultarLoteEventos(consulta)

            For Each retornoEvento In resposta.Descendants().Where(Function(x) x.Name.LocalName = "evento")
                Dim idEvento = CStr(retornoEvento.Attribute("Id"))
                Dim evento = eventoList.FirstOrDefault(Function(x) x.Id = idEvento AndAlso x.Protocolo = protocolo)
                If evento Is Nothing Then Continue For

                Dim processamento = retornoEvento.Descendants().First(Function(x) x.Name.LocalName = "processamento")
                Dim cdResposta = Valor(processamento, "cdResposta")
                ' 201 and 202 are the eSocial codes of an event processed with success (202: with warnings).
                Dim sucesso = cdResposta = "201" OrElse cdResposta = "202"
                Dim mensagem = cdResposta & " - " & Valor(processamento, "descResposta")
                For Each ocorrencia In processamento.Descendants().Where(Function(x) x.Name.LocalName = "ocorrencia")
                    mensagem &= vbNewLine & Valor(ocorrencia, "codigo") & " - " & Valor(ocorrencia, "descricao")
                Next
                Dim idTipoRetorno = If(sucesso, 1, 2)

                Dim xmlRetorno As New System.Xml.XmlDocument()
                xmlRetorno.LoadXml(retornoEvento.ToString())
                Dim gravouLog = New Utils().GravaLOG(evento.Id, evento.Nome, Nothing, xmlRetorno, idTipoRetorno)
                GravarProcessamento(evento, sucesso, mensagem, idTipoRetorno, If(sucesso, Valor(retornoEvento, "nrRecibo"), Nothing))

                ' The totalizers (S-5001 … S-5013) the service returns with a processed periodic event, each with its log.
                For Each tot In retornoEvento.Descendants().Where(Function(x) x.Name.LocalName = "tot")
                    Dim totalizador = tot.Elements().First()
                    Dim log As New LogXml With {.id = CStr(totalizador.Elements().First().Attribute("Id")), .evento = CStr(tot.Attribute("tipo")), .xml_retorno = totalizador.ToString(), .dataHora = Now,
                        .usuario = UsuarioBanco, .maquina = Environment.MachineName, .IDTipoAmbiente = TipoAmbiente, .IDTipoRetorno = idTipoRetorno, .protocolo = protocolo}
                    Call New Utils().GravaLOG(log.id, log.evento, Nothing, Nothing, idTipoRetorno, New List(Of LogXml) From {log})
                    Select Case log.evento
                        Case "S5001" : Call New S5001Business().Insert(New S5001Business().FiltraDados(log, evento))
                        Case "S5002" : Call New S5002Business().Insert(New S5002Business().FiltraDados(log, evento))
                        Case "S5003" : Call New S5003Business().Insert(New S5003Business().FiltraDados(log, evento))
                        Case "S5011" : Call New S5011Business().Insert(New S5011Business().FiltraDados(log, evento))
                        Case "S5012" : Call New S5012Business().Insert(New S5012Business().FiltraDados(log, evento))
                        Case "S5013" : Call New S5013Business().Insert(New S5013Business().FiltraDados(log, evento))
                    End Select
                Next
            Next
        Next
    End Sub

    Private Shared Function Valor(elemento As XElement, nome As String) As String
        Dim filho = elemento.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = nome)
        Return If(filho Is Nothing, "", filho.Value.Trim())
    End Function

End Class
