#Region "Imports"
Imports System.IO
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Xml
Imports System.Xml.Schema
Imports BraleLio.ConsultaLoteEventos
Imports BraleLio.EnviarAbertura
Imports BraleLio.BuscarMapa
Imports BraleLio.ConsultaMovimentoES1200
Imports BraleLio.ConsultaResultadoConciliacaoS1200
Imports BraleLio.ConsultaIdentificadores
Imports BraleLio.ConsultaLoteEventosAssincrono
Imports BraleLio.EnviaLoteEventosAssincrono
Imports Ionic.Zip
Imports BraleLio.TopLevel
Imports System.Threading
Imports Dapper
Imports System.Data.SqlClient
Imports System.Web.Services
Imports BraleLio.ConsultaDadosCnoviDadosCnov
Imports BraleLio.ConsultaS3000
Imports BraleLio.Consulta

#End Region

Partial Public Class PrincipalForm
    Inherits System.Windows.Forms.Form

#Region "Variaveis Globais"

#End Region

#Region "Controles"
#End Region

#Region "Transmissao primeira vez"
    ''' <summary>
    ''' Rotina para retornar a consultaLoteEventos
    ''' </summary>
    Public Sub ArquivoRetorno()

        ' Reads a fixed sample return file from a network share and shows one message box for each
        ' status element. Each message joins the element's first child (the code) and second child
        ' (the description) with " - ". Neither the form nor the database is touched.
        Dim doc As XmlDocument = New XmlDocument()
        Dim fs As FileStream = New FileStream("\\arquivos.example\SISFOL\PROJETO\FolhaSQL\E-Social\ExemplosXML\v2.2.02\arquivoRetorno.xml", FileMode.Open, FileAccess.Read)
        doc.Load(fs)

        ' Child positions are fixed: item 0 is read as the code and item 1 as the description. A
        ' status node with fewer than two child nodes throws here.
        Dim lstNodes As XmlNodeList = doc.GetElementsByTagName("status")
        For i As Integer = 0 To lstNodes.Count - 1 Step 1
            Dim status As String = lstNodes.Item(i).ChildNodes.Item(0).InnerText.Trim
            Dim descresp As String = lstNodes.Item(i).ChildNodes.Item(1).InnerText.Trim()
            Dim ocorren As String = status & " - " & descresp
            MsgBox(ocorren)
        Next
    End Sub
    ''' <summary>
    ''' Attaches the certificate matched by [Shared].Certificado to the service client and posts
    ''' loteEventos.xml from CaminhoPastaXml. When the reply holds a single status of 201, the
    ''' returned protocol is stored in the database, in the protocol table and in the sent-history
    ''' table. Every exception, including a timeout, ends in a message box, and nothing is recorded.
    ''' </summary>
    Private Sub EnviarXml()
        Try

            ' Stays empty unless the reply has exactly one status with code 201. The empty value
            ' sends control to the failure branch further down.
            Dim numeroProtocolo As String = ""

            Dim xCert As X509Certificate2 = New Utils().GetCertificateBySubject([Shared].Certificado)

            Dim servico = New Utils().EnviarLoteEventos()
            ' The certificate must be set on the client credentials before EnviarLoteEventos is
            ' called, so the request goes out with it.
            servico.ClientCredentials.ClientCertificate.Certificate = xCert

            'Abre o Xml com os Certificados
            Dim doc As XmlDocument = New XmlDocument()
            doc.Load(CaminhoPastaXml & "\loteEventos.xml")
            Dim root As XmlElement = doc.DocumentElement
            ' For a document loaded from a file, BaseURI is that file's URI. XElement.Load
            ' therefore reads the same file again rather than reusing doc.
            Dim Caminho As String = root.BaseURI

            Dim xdoc As XElement = XElement.Load(Caminho)

            Dim retorno = servico.EnviarLoteEventos(xdoc)
            ' The reply is turned into text and parsed again as an XmlDocument, so that status and
            ' dadosRecepcaoLote elements can be found by tag name.
            Dim textoRetorno As String = retorno.ToString()


            Dim retornoXml As XmlDocument = New XmlDocument()
            Dim erro As String = "Erros encontrados ao enviar Lote de Eventos:" & vbNewLine

            retornoXml.LoadXml(textoRetorno)
            Dim nodeList As XmlNodeList = retornoXml.GetElementsByTagName("status")

            'Caso envie somento um protocolo
            If nodeList.Count = 1 AndAlso nodeList(0).ChildNodes.Item(0).InnerText.Trim = "201" Then
                'Pego o numero de protocolo retornado
                nodeList = retornoXml.GetElementsByTagName("dadosRecepcaoLote")
                ' The protocol is read by position as the third child of the first
                ' dadosRecepcaoLote element. A reply with a different child order yields a
                ' different value or throws.
                numeroProtocolo = nodeList(0).ChildNodes.Item(2).InnerText.Trim
            Else
                'Caso seja um Erro volto com os Erros.
                For i As Integer = 0 To nodeList.Count - 1 Step 1
                    ' Each status adds a "code - description" line to the heading. When there are
                    ' no status nodes, only the heading is shown.
                    erro = (erro & vbNewLine) & nodeList.Item(i).ChildNodes.Item(0).InnerText.Trim & " - " & nodeList.Item(i).ChildNodes.Item(1).InnerText.Trim & vbNewLine
                Next
                MsgBox(erro)
            End If

            'caso Seja -Retornou um Numero de Protocolo
            If Not String.IsNullOrEmpty(numeroProtocolo) Then


                'Inserir Eventos no Banco de Dados.
                InserirEventosNoBanco(3, numeroProtocolo, Nothing)

                'Gravar Protocolo para Consulta.
                GravarProtocolo(numeroProtocolo, Nothing)

                'Simular dados para Inclusao no GravaLog
                Dim nomeArquivoEnviaAberturaxml As String = NomeEventoSelecionado
                ' The public and local addresses are stored in the history row, together with the
                ' selected event name, the CNPJ and the mac value.
                Dim ip As String = Utils.RetonaIPInternet()
                Dim ipLocal As String = Utils.GetLocalIPAddress()

                'Inserir no Banco de Dados
                Utils.GravaHistoricosProtocoloEnviadosEsocial(nomeArquivoEnviaAberturaxml, numeroProtocolo, ipLocal, ip, DateTime.Now, cnpjGravalog, mac)

            Else
                ' Also reached after the error list above, because numeroProtocolo is still empty
                ' then. The user sees that list first and then this message with an empty
                ' protocol.
                MsgBox("Erro ao transmitir XML! Protocolo = " & numeroProtocolo)
                Exit Sub
            End If

        Catch ex As TimeoutException
            ' TimeoutException is caught before Exception because VB uses the first Catch that
            ' matches. Swapping the two would hide this message.
            MsgBox("Erro de Timeout: Message: " & ex.Message.ToString)
        Catch ex As Exception
            MsgBox(ex.Message.ToString)
        End Try
    End Sub
#End Region

#Region "Exibir Erro"
    ''' <summary>
    ''' Switches the text panel between the XML tab and the error tab by calling the label click
    ''' handlers directly with Nothing arguments, which those handlers never read. The panel is then
    ''' moved back to the top.
    ''' </summary>
    Public Sub exibirErro(ByVal exibir As Boolean)
        If (Not exibir) Then
            xmlLabel_Click(Nothing, Nothing)
            textoPanel.Height = 922
            textoPanel.Top = 0
        Else
            erroLabel_Click(Nothing, Nothing)
            textoPanel.Height = 923
            textoPanel.Top = 0
        End If
    End Sub

    ''' <summary>
    ''' The active tab's label turns white with an arrow cursor, and the inactive label turns
    ''' WhiteSmoke with a hand cursor. The relacaoErro rich text box is hidden in both tabs.
    ''' </summary>
    Private Sub xmlLabel_Click(sender As Object, e As EventArgs) Handles xmlLabel.Click
        xmlLabel.Cursor = System.Windows.Forms.Cursors.Arrow
        xmlLabel.BackColor = Color.White

        erroLabel.Cursor = System.Windows.Forms.Cursors.Hand
        erroLabel.BackColor = Color.WhiteSmoke

        xmlTextBox.Visible = True
        xmlTextBox.BackColor = Color.White

        erroTextBox.Visible = False
        erroTextBox.BackColor = Color.WhiteSmoke

        relacaoErroLabel.BackColor = Color.WhiteSmoke
        relacaoErroRichTextBox.Visible = False
        relacaoErroRichTextBox.BackColor = Color.White
    End Sub

    Private Sub erroLabel_Click(sender As Object, e As EventArgs) Handles erroLabel.Click
        xmlLabel.Cursor = System.Windows.Forms.Cursors.Hand
        xmlLabel.BackColor = Color.WhiteSmoke

        erroLabel.Cursor = System.Windows.Forms.Cursors.Arrow
        erroLabel.BackColor = Color.White

        xmlTextBox.Visible = False
        xmlTextBox.BackColor = Color.WhiteSmoke

        erroTextBox.Visible = True
        erroTextBox.BackColor = Color.White

        relacaoErroRichTextBox.Visible = False
        relacaoErroRichTextBox.BackColor = Color.White
        relacaoErroLabel.BackColor = Color.WhiteSmoke
    End Sub

#End Region

#Region "sIXXXXX"

    ''' <summary>
    ''' Eventos do Grupo 1, Neste grupo estão incluidos os Eventos Iniciais, Assim como os eventos Não-Periódicos.
    ''' </summary>
    Private Sub evento1Label_Click(sender As Object, e As EventArgs) Handles evento4Label.Click, evento3Label.Click, evento2Label.Click, evento1Label.Click, evento8Label.Click, evento7Label.Click, evento6Label.Click, evento5Label.Click
        ' Clicks only act while transmission is disabled; once transmitirButton is enabled,
        ' clicking a label does nothing. The cursor handler below uses the same condition.
        If Not transmitirButton.Enabled Then
            For i As Integer = 0 To eventoLabels.Count - 1 Step 1
                eventoLabels(i).Appearance.ForeColor = Color.LightGray
                eventoLabels(i).AppearanceHovered.ForeColor = Color.White
            Next

            ' sender is Object, so Appearance is resolved late-bound. This works for the label
            ' controls listed in Handles.
            sender.Appearance.ForeColor = Color.White

            Dim xdoc As XDocument = XDocument.Load([Shared].CaminhoPastaXml & "\loteEventos.xml")
            Dim novoXML As String = ""
            ' The label's Text is the event type; its events are read from the batch itself, since a
            ' transmission ends with eventoList cleared.
            Dim elementoEvento = Utils.eventoXml(CType(sender, DevExpress.XtraEditors.LabelControl).Text.ToUpper)
            ' The parent of each matching element is appended, so several events of the same type
            ' are joined into one string with no common root.
            For Each evento In xdoc.Descendants().Where(Function(tb) tb.Name.LocalName = elementoEvento)
                novoXML += evento.Parent.ToString
            Next

            ' InStr is 1-based and returns 0 when the text is absent, so posicao1 > 0 skips XML
            ' without a signature, and posicao1 - 1 turns the position into a zero-based length.
            ' Only the first Signature block is replaced by an empty element.
            Dim posicao1 As Integer = InStr(novoXML, "<Signature")
            Dim posicao2 As Integer = InStr(novoXML, "</Signature>")
            If posicao1 > 0 Then novoXML = novoXML.Substring(0, posicao1 - 1) & "<Signature />" & novoXML.Substring(posicao2 + 12)

            xmlTextBox.Text = novoXML
            HighlightRTF(xmlTextBox)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Keeps the label cursors in step with the click guard: Hand while transmission is disabled
    ''' and labels respond, Arrow while it is enabled. Does nothing when eventoLabels has not been
    ''' assigned.
    ''' </summary>
    Private Sub gerarButton_EnabledChanged(sender As Object, e As EventArgs) Handles transmitirButton.EnabledChanged
        If eventoLabels IsNot Nothing Then
            For i As Integer = 0 To eventoLabels.Count - 1 Step 1
                If transmitirButton.Enabled Then
                    eventoLabels(i).Cursor = System.Windows.Forms.Cursors.Arrow
                Else
                    eventoLabels(i).Cursor = System.Windows.Forms.Cursors.Hand
                End If
            Next
        End If
    End Sub

#Region "Excluir"
    ''' <summary>
    ''' Deletes group-one events in this order: check both databases, compare their GUIDs, ask for
    ''' the password, ask for confirmation, require a single event type, check the certificate,
    ''' build the envelope, collect the checked rows of the accepted grid, let the matching class
    ''' fill eventosExcluidos, then validate and transmit.
    ''' </summary>
    Private Sub exclusao_Click(sender As Object, e As EventArgs) Handles exclusaoButton.Click

        ' NomeEventoSelecionado is compared in upper case here, while the Select Case below
        ' matches lower-case entries of tipoEventoList.
        If (NomeEventoSelecionado <> "S1000" _
                                    And NomeEventoSelecionado <> "S1005" _
                                    And NomeEventoSelecionado <> "S1010" _
                                    And NomeEventoSelecionado <> "S1020" _
                                    And NomeEventoSelecionado <> "S1070"
                                    ) Then

            MessageBox.Show("Apenas os Eventos Do Grupo 1 Podem ser Excluidos", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub

        Else


            Dim validaBancoMysql = Utils.EnviarPrimeiraVezMysql() 'FUNCAO DEVE SER USADA PARA ENVIAR A PRIMEIRA VEZ O BANCO DE DADOS DO ESOCIAL PARA ESSE CLIENTE

            Dim validaBancoSqlServer = Utils.EnviarPrimeiraVezSqlServer() 'FUNCAO DEVE SER USADA PARA ENVIAR A PRIMEIRA VEZ O BANCO DE DADOS DO ESOCIAL PARA ESSE CLIENTE

            ' Only the MySQL result is tested for Nothing. The GUID comparison runs only when both
            ' results equal 1.
            If (IsNothing(validaBancoMysql)) Then
                MessageBox.Show("Falha ao Conectar ao banco de dados Mysql, Favor Entrar em Contato com A EldeVan", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else

                Dim s As String
                Dim i As Integer
                If validaBancoMysql = 1 And validaBancoSqlServer = 1 Then
                    Dim guidMysql = Utils.RetornaGuidMysql()
                    Dim guidSqlserver As String = Utils.RetornaGuidSqlServer()

                    If (String.IsNullOrEmpty(guidMysql)) Then
                        MessageBox.Show("Falha ao Conectar ao banco de dados Mysql, Favor Entrar em Contato com A EldeVan", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Exit Sub
                    End If

                    ' When the GUIDs differ, an extra password prompt comes first. The general
                    ' prompt below still follows, so the user is asked twice.
                    If (guidMysql <> guidSqlserver) Then
                        MessageBox.Show("Verificar se a ultima versão do banco de dados do esocial é a ultima utilizada!, Favor Entrar em Contato com a EldeVan", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        s = InputBox("Digite a senha", "IxneZa")
                        If String.IsNullOrEmpty(s) Then
                            Exit Sub
                        End If
                        ' The expected password is computed from today's day and month, so the
                        ' accepted value changes every day.
                        i = (Date.Now.Day + Date.Now.Month) * 9512
                        If s <> CStr(i) Then
                            MsgBox("Senha inválida!", MsgBoxStyle.Information)
                            Exit Sub
                        End If
                    End If
                End If

                s = InputBox("Digite a senha", "IxneZa")
                If String.IsNullOrEmpty(s) Then
                    Exit Sub
                End If
                i = (Date.Now.Day + Date.Now.Month) * 9512
                If s <> CStr(i) Then
                    MsgBox("Senha inválida!", MsgBoxStyle.Information)
                    Exit Sub
                End If

                'Deseja excluir?
                If MsgBox("Deseja realmente excluir este registro?", vbQuestion + vbYesNo) = vbNo Then
                    Exit Sub
                End If

                ' This check runs after the password and confirmation prompts, so a selection with
                ' several event types is rejected only at this point.
                If tipoEventoList.Count <> 1 Then
                    Utils.MsgBox10("Operação permitida para apenas um evento por vez!", "Escolha apenas o tipo de evento que deseja excluir", MsgBoxStyle.OkCancel)
                    Exit Sub
                End If


                Dim valida As Boolean = VerificaCertificadoSelecionado()
                If Not valida Then
                    MessageBox.Show("Favor Verifique o Certificado Digital", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Dim certificadoForm = New CertificadoForm()
                    certificadoForm.ShowDialog()
                    certificadoForm.Dispose()
                    Exit Sub
                End If

                'Limpar caixa de texto
                xmlTextBox.Text = ""
                erroTextBox.Text = ""

                ' CNPJTransmissor is the 14 characters right after the first colon. InStr is
                ' 1-based, so using its result as a zero-based index starts just past the colon.
                ' For "CN=x:12345678000199", InStr returns 5 and Substring(5, 14) gives the
                ' digits. With no colon, InStr returns 0 and the first 14 characters are taken.
                Dim inicioLogin As Integer = InStr([Shared].Certificado, ":")
                CNPJTransmissor = [Shared].Certificado.Substring(inicioLogin, 14)

                'Bloqueia o Formulario
                Me.Enabled = False

                'Reinicializa os objetos
                Dim eventosExcluidos As New List(Of Evento)
                ' eventoList is emptied before Gera runs, so both the envelope and the later
                ' AddRange start from an empty list.
                eventoList.Clear()
                exibirErro(False)

                'Gera o lote
                novoGrupo = New Utils().GetGrupo(NomeEventoSelecionado)
                Dim novoEnvelope As New Envelope
                ' When Gera reports failure, the form is re-enabled before leaving, because it was
                ' disabled just above.
                If Not novoEnvelope.Gera(novoGrupo, eventoList) Then
                    Me.Enabled = True
                    Exit Sub
                End If
                statusLabel.Text = "Status: Gerando Arquivo Xml ...."


                ' The DataSource is cast to List(Of EnviadosGrid), so the accepted grid must have
                ' been loaded with that list type. Only rows with Selecione checked go on to
                ' Exclusao.
                Dim opcoes As List(Of EnviadosGrid) = CType(enviadosGridControl.DataSource, List(Of EnviadosGrid))
                opcoes = opcoes.Where(Function(x) x.Selecione).ToList
                If IsNothing(opcoes) OrElse opcoes.Count = 0 Then
                    ' With no checked rows, the status text and progress bar are reset and the
                    ' form is re-enabled before leaving.
                    statusLabel.Text = ""
                    BarraCarregamento.EditValue = 0
                    BarraCarregamento.Properties.Maximum = 100
                    Me.Enabled = True
                    Exit Sub
                End If

                ' The count check above leaves exactly one type, so this loop runs once. Exclusao
                ' fills eventosExcluidos, and the list it returns is kept in that type's field.
                For Each tipo As String In tipoEventoList

                    Select Case tipo
                        Case "s1000"
                            s1000List = (New S1000).Exclusao(eventosExcluidos, opcoes)
                        Case "s1005"
                            s1005List = (New S1005).Exclusao(eventosExcluidos, opcoes)
                        Case "s1010"
                            s1010List = CType((New S1010).Exclusao(eventosExcluidos, opcoes), List(Of S1010Mapping))
                        Case "s1020"
                            s1020List = (New S1020).Exclusao(eventosExcluidos, opcoes)
                        Case "s1070"
                            s1070List = (New S1070).Exclusao(eventosExcluidos, opcoes)
                    End Select
                    If eventosExcluidos Is Nothing Then Exit Sub
                    eventoList.AddRange(eventosExcluidos)
                Next

                ' Validation and transmission run in this order on the assembled eventoList. The
                ' status, progress bar and form are reset afterwards, whatever the outcome.
                VALIDA_XSD()
                TRANSMISSAO()
                statusLabel.Text = ""
                BarraCarregamento.EditValue = 0
                BarraCarregamento.Properties.Maximum = 100
                Me.Enabled = True
            End If

        End If

    End Sub

#End Region

End Class
