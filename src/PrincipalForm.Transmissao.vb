Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Views.Grid
Imports BraleLio.Bo
Imports BraleLio.PeldaVo
Imports BraleLio.S2240


Partial Public Class PrincipalForm
    Inherits System.Windows.Forms.Form


    Public Sub MONTA_XML()
        statusLabel.Text = "Status: Gerando Arquivo Xml ...."


        Dim retorno As Boolean

        Dim envelope As New Envelope
        ' Event types are generated only when the envelope is built. If Gera returns False,
        ' eventoList gets nothing new here.
        retorno = envelope.Gera(novoGrupo, eventoList)

        If retorno Then


            For Each aux In tipoEventoList

                Dim eventListAux As New List(Of Evento)

                ' The match is exact and lowercase. A type not listed here generates nothing.
                Select Case aux.ToString()
                    ' case s1000  Informações do Empregador/Contribuinte/Órgão Público
                    Case "s1000"
                        s1000List = (New S1000).Gera(eventListAux)
                    ' case s1005 Tabela de Estabelecimentos, Obras ou Unidades de Órgãos Públicos
                    Case "s1005"
                        s1005List = (New S1005).Gera(eventListAux)
                    ' case s1010  Tabela de Rubricas  
                    Case "s1010"
                        s1010List = (New S1010).Gera(eventListAux)
                    ' case s1020 Tabela de Lotações Tributárias
                    Case "s1020"
                        s1020List = (New S1020).Gera(eventListAux)
                    ' case s1070 Tabela de Processos Administrativos/Judiciários
                    Case "s1070"
                        s1070List = (New S1070).Gera(eventListAux)
                    ' case S-2190  Admissão/Ingresso de Trabalhador - Aviso Prévio Indenizado
                    Case "s2190"
                        s2190List = (New S2190).Gera(eventListAux, Nothing)
                    ' case S2200  Admissão/Ingresso de Trabalhador
                    Case "s2200"
                        s2200List = (New S2200).Gera(eventListAux, Nothing)
                        ' case S2205  Alteração de dados Cadastrais
                    Case "s2205"
                        s2205List = (New S2205).Gera(eventListAux, Nothing)
                        ' case S2206  Alteração Contrato de Trabalho
                    Case "s2206"
                        s2206List = (New S2206).Gera(eventListAux, Nothing)
                        ' case S2221  Exame Toxicológico
                    Case "s2221"
                        s2221List = (New S2221).Gera(eventListAux)
                        ' case S2230 Afastamento Temporário
                    Case "s2230"
                        Dim s2230MapeamentoList As New List(Of S2230Mapping)

                        ' PostEditor commits a checkbox still being edited, and UpdateCurrentRow
                        ' pushes it into the bound list. Without both, the query below can miss
                        ' the last tick the user made.
                        situacaoGridView.PostEditor()


                        situacaoGridView.UpdateCurrentRow()


                        ' CType throws unless the grid is bound to a List(Of SituacaoGrid).
                        Dim grid = CType(situacaoGridControl.DataSource, List(Of SituacaoGrid))


                        Dim gridSelecionado As List(Of SituacaoGrid) = (From h In grid
                                                                         Where h.Selecione = True)?.ToList()
                        If Not IsNothing(gridSelecionado) Then
                            If gridSelecionado.Count > 0 Then

                                For Each itemGrid In gridSelecionado

                                    ' One selected row that is awaiting processing stops all of
                                    ' MONTA_XML. eventoList is emptied, so the caller's VALIDA_XSD
                                    ' and TRANSMISSAO find nothing to send.
                                    If itemGrid.Status = "Aguardando Processamento" Then
                                        MessageBox.Show("Não é possivel Gerar xml com Status Aguardando Processamento", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                        eventoList.Clear()
                                        Exit Sub
                                    End If

                                    Dim s2230Mapeamento As New S2230Mapping


                                    ' Descricao is read as pipe-separated "Key: value" pieces. For
                                    ' example, "IDTrabalhador: 12 | IDAfastamento: 7" gives
                                    ' IDTrabalhador = 12 and IDAfastamento = 7.
                                    Dim descricao As String = itemGrid.Descricao

                                    If descricao.Contains("IDAfastamento") Then


                                        Dim itemSplit = descricao.Split("|").ToList()

                                        ' If a key is absent, Find returns Nothing and the Split
                                        ' call throws. A non-numeric value makes Convert.ToInt32
                                        ' throw.
                                        s2230Mapeamento.IDTrabalhador = Convert.ToInt32(itemSplit.Find(Function(x) x.Trim().StartsWith("IDTrabalhador")).Split(":")(1).Trim())


                                        s2230Mapeamento.IDAfastamento = Convert.ToInt32(itemSplit.Find(Function(x) x.Trim().StartsWith("IDAfastamento")).Split(":")(1).Trim())

                                    End If
                                    If descricao.Contains("IDFerias") Then


                                        Dim itemSplit = descricao.Split("|").ToList()

                                        s2230Mapeamento.IDTrabalhador = Convert.ToInt32(itemSplit.Find(Function(x) x.Trim().StartsWith("IDTrabalhador")).Split(":")(1).Trim())


                                        s2230Mapeamento.IDFerias = Convert.ToInt32(itemSplit.Find(Function(x) x.Trim().StartsWith("IDFerias")).Split(":")(1).Trim())

                                    End If

                                    ' A description holding neither IDAfastamento nor IDFerias
                                    ' still adds a mapping, with its IDs left at their defaults.
                                    s2230MapeamentoList.Add(s2230Mapeamento)

                                Next


                            End If
                        End If


                        s2230List = (New S2230).Gera(eventListAux, Nothing, s2230MapeamentoList)
                        ' case S2231  Suspensão Temporária do Contrato de Trabalho
                    Case "s2231"
                        s2231List = (New S2231).Gera(eventListAux, Nothing)
                        ' case S2245  Treinamentos, Capacitações, Exercícios Simulados e Outras Anotações
                    Case "s2245"
                        s2245List = (New S2245).Gera(eventListAux, Nothing)
                    ' case S2250  Aviso Prévio
                    Case "s2250"
                        s2250List = (New S2250).Gera(eventListAux)
                    ' case S2260  Convocação para o Trabalho Intermitente
                    Case "s2260"
                        s2260List = (New S2260).Gera(eventListAux)
                    ' case S2298  Reintegração 
                    Case "s2298"
                        s2298List = (New S2298).Gera(eventListAux, Nothing)
                    ' case S2299  Desligamento
                    Case "s2299"
                        s2299List = (New S2299).Gera(eventListAux, Nothing)
                    ' case S2300  TSVE – Início
                    Case "s2300"
                        s2300List = (New S2300).Gera(eventListAux, Nothing)
                    ' case S2306  TSVE – Alteração Contratual
                    Case "s2306"
                        s2306List = (New S2306).Gera(eventListAux, Nothing)
                    ' case S2399  TSVE – Término
                    Case "s2399"
                        S2399List = (New S2399).Gera(eventListAux, Nothing)
                    ' case S2400  Cadastro Beneficiário – Entes Públicos
                    Case "s2400"
                        s2400List = (New S2400).Gera(eventListAux, Nothing)
                    ' case S2405  Cadastro Dependente – Entes Públicos
                    Case "s2405"
                        s2405List = (New S2405).Gera(eventListAux, Nothing)
                    ' case S2410  Cadastro de Benefício – Entes Públicos
                    Case "s2410"
                        s2410List = (New S2410).Gera(eventListAux, Nothing)
                    ' case S2416  Custeio de Benefício – Entes Públicos
                    Case "s2416"
                        s2416List = (New S2416).Gera(eventListAux, Nothing)
                    ' case S2418  Reativação de Benefício – Entes Públicos
                    Case "s2418"
                        s2418List = (New S2418).Gera(eventListAux, Nothing)
                    ' case S2420  Término de Benefício – Entes Públicos
                    Case "s2420"
                        s2420List = (New S2420).Gera(eventListAux, Nothing)
                    ' case S3000  Exclusão de Eventos
                    Case "s3000"
                        ' S3000 is generated only when s3000List already holds a list, and that
                        ' list is passed in to Gera.
                        If Not IsNothing(s3000List) Then
                            s3000List = (New S3000).Gera(eventListAux, s3000List)
                        End If
                    ' case S1200  Remuneração de Trabalhador vinculado ao Regime Geral de Previdência Social
                    Case "s1200"
                        s1200List = (New S1200).Gera(eventListAux, Nothing)
                    ' case S1202 Remunerações de trabalhador vinculado ao RPPS
                    Case "s1202"
                        s1202List = (New S1202).Gera(eventListAux, Nothing)
                    ' case S1207 Válido a partir de 3° Fase  Benefícios – Entes Públicos
                    Case "s1207"
                        s1207List = (New S1207).Gera(eventListAux, Nothing)
                    ' case S1210  Pagamentos de Rendimentos do Trabalho
                    Case "s1210"
                        s1210List = (New S1210).Gera(eventListAux, Nothing)
                    ' case s1260 Comercialização da Produção Rural Pessoa Física
                    Case "s1260"
                        s1260List = (New S1260).Gera(eventListAux)
                    ' case s1270 Contratação de Trabalhadores Avulsos Não Portuários
                    Case "s1270"
                        s1270List = (New S1270).Gera(eventListAux)
                    ' case s1280  Informações Complementares aos Eventos Periódicos
                    Case "s1280"
                        s1280List = (New S1280).Gera(eventListAux)
                    ' case s1295  Solicitação de Totalização para Pagamento em Contingência
                    Case "s1295"
                        s1295List = (New S1295).Gera(eventListAux)
                    ' case S1298  Reabertura dos Eventos Periódicos
                    Case "s1298"
                        s1298List = (New S1298).Gera(eventListAux)
                    ' case S1299  Fechamento  dos Eventos Periódicos 
                    Case "s1299"
                        s1299List = (New S1299).Gera(eventListAux)
                    ' case S1300  Contribuição Sindical Patronal
                    Case "s1300"
                        s1300List = (New S1300).Gera(eventListAux)
                    ' case S2210  Comunicação de Acidente de Trabalho
                    Case "s2210"
                        s2210List = (New S2210).Gera(eventListAux, Nothing)
                    ' case S2220  Monitoramento de Saúde do Trabalhador
                    Case "s2220"
                        s2220List = (New S2220).Gera(eventListAux, Nothing)
                    ' case S2240  Mudança de circunstância ambientais
                    Case "s2240"
                        s2240List = (New S2240).Gera(eventListAux, Nothing)
                    ' case S-5002  Imposto de Renda Retido na Fonte – Pessoa Física – Evento de Grupo
                    Case "s5002"
                        s5002List = (New S5002).Gera(eventListAux)
                    ' case S-5003  Apuração do FGTS – Evento de Grupo
                    Case "s5003"
                        s5003List = (New S5003).Gera(eventListAux)
                    ' Evento s5011
                    Case "s5011"
                        s5011List = (New S5011).Gera(eventListAux)
                    Case "s5012"
                        s5012List = (New S5012).Gera(eventListAux)
                    Case "s5013"
                        s5013List = (New S5013).Gera(eventListAux)

               
                End Select

                ' Events are appended in the order of tipoEventoList, which AlimentaLabelEvento
                ' sorts in place.
                If Not eventListAux Is Nothing Then
                    eventoList.AddRange(eventListAux)
                End If

            Next
        End If
    End Sub

    Public Sub TRANSMISSAO()


        Dim controllXml As String
        Dim lista As New List(Of String)

        For Each aux In eventoList
            ' This keeps the last path segment of each Schema. For example, "a/b/c.xsd" gives
            ' "c.xsd".
            Dim arrayString As String() = Split(aux.Schema, "/")
            controllXml = arrayString(arrayString.Length - 1).ToString
            lista.Add(controllXml)
        Next

       
        ' When this check returns False, nothing is sent and the MySQL connection message is
        ' shown.
        Dim retorno As Boolean = Utils.VerificaAntesEnviarEsocial

        If retorno Then
            If eventoList.Count > 0 Then
                statusLabel.Text = "Status: Salvando Arquivo Xml ...."
                ' Exactly 50 events or more take the multi-batch path. Only 49 or fewer go through
                ' EnviarXml.
                If eventoList.Count < 50 Then


                    EnviarXml()

                Else
                    EnviaXMLComMais50()

                End If
            End If
        Else
            MessageBox.Show("Falha ao Conectar ao banco de dados Mysql, Favor Entrar em Contato com A Orion Informática", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If


        ' Pending processes are handled whether or not anything was sent.
        ProcessoPendentes()

    End Sub

    Public Sub transmitirButton_Click(sender As Object, e As EventArgs) Handles transmitirButton.Click




        Try

            Cursor.Current = Cursors.WaitCursor

            ' For both databases, Nothing means the connection failed and 0 means the copy is not
            ' current.
            Dim limiteMysql As Integer? = Utils.EnviarPrimeiraVezMysql()



            Dim limiteSqlServer As Integer? = Utils.EnviarPrimeiraVezSqlServer()

            If IsNothing(limiteMysql) Then
                MessageBox.Show("Falha ao Conectar ao banco de dados Mysql, Favor Entrar em Contato com A Orion Informática", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            If IsNothing(limiteSqlServer) Then
                MessageBox.Show("Falha ao Conectar ao banco de dados Sql server, Favor Entrar em Contato com A Orion Informática", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            If limiteMysql = 0 Then
                MessageBox.Show("Antes de Transimitir Favor verificar o banco de dados se esta com a ultima copia Atualizada", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                Exit Sub
            End If
            If limiteSqlServer = 0 Then
                MessageBox.Show("Antes de Transimitir Favor verificar o banco de dados se esta com a ultima copia Atualizada", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                Exit Sub

            End If

            ' The GUID comparison runs only when both values are exactly 1. Any other non-zero
            ' value skips it.
            If limiteMysql = 1 And limiteSqlServer = 1 Then
                Dim textMysql As String = Utils.RetornaGuidMysql()
                Dim textSqlserver As String = Utils.RetornaGuidSqlServer()
                If String.IsNullOrEmpty(textMysql) Then
                    MessageBox.Show("Falha ao Conectar ao banco de dados Mysql, Favor Entrar em Contato com A Orion Informática", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    Exit Sub
                End If
                If String.IsNullOrEmpty(textSqlserver) Then
                    MessageBox.Show("Falha ao Conectar ao banco de dados Sql Server, Favor Entrar em Contato com A Orion Informática", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    Exit Sub
                End If

                ' The plain <> comparison is case-sensitive, so the GUIDs must match character for
                ' character.
                If textMysql <> textSqlserver Then
                    MessageBox.Show("Verificar se a ultima versão do banco de dados do esocial é a ultima utilizada!, Favor Entrar em Contato com a Orion Informática", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    Exit Sub
                End If

            End If


            If tipoEventoList.Count = 0 Then
                Utils.MsgBox10("Selecione pelo menos um evento.", "", MsgBoxStyle.OkCancel)
                Exit Sub
            End If


            Dim certificadoAuxSelecionado = VerificaCertificadoSelecionado()

            ' Without a certificate, the selection dialog is shown and the click ends here. The
            ' user has to press transmit again afterwards.
            If certificadoAuxSelecionado = False Then
                MessageBox.Show("Favor Verifique o Certificado Digital", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)

                Dim ceritificadoForm As New CertificadoForm()
                ceritificadoForm.ShowDialog()
                ceritificadoForm.Dispose()
                Exit Sub

            End If

            ' Limpando label e textBox
            xmlTextBox.Text = ""
            erroTextBox.Text = ""
            relacaoErroRichTextBox.Text = ""

            ' InStr gives a 1-based position, while Substring takes a 0-based start, so passing it
            ' straight through starts the copy just after the colon. For example,
            ' "ABC:12345678000199" gives 4, and Substring(4, 14) returns the 14 digits. With no
            ' colon, InStr gives 0 and the copy starts at the beginning.
            Dim local As Integer = InStr([Shared].Certificado, ":")


            ' Substring throws if fewer than 14 characters follow the colon. The outer Catch then
            ' shows the exception and nothing is generated.
            [Shared].CNPJTransmissor = [Shared].Certificado.Substring(local, 14)

            exibirErro(False)
            ' The form stays disabled while the XML is generated, validated and sent, so no second
            ' click can start another run.
            Me.Enabled = False

            ' Gerando Xml e Validando Schema

            MONTA_XML()
            VALIDA_XSD()

            ' Enviando Lote XML para Sistema do Governo Esocial  ... 

            TRANSMISSAO()

            ' This resets the status text and the progress bar for the next transmission.
            statusLabel.Text = ""
            BarraCarregamento.EditValue = 0
            BarraCarregamento.Properties.Maximum = 100

            Me.Enabled = True
            principalXtraTabControl.SelectedTabPageIndex = 0
            Cursor.Current = Cursors.Arrow


        Catch ex As Exception
            MsgBox(ex.ToString)
            LimparListas()
            Me.Enabled = True
            Cursor.Current = Cursors.Arrow
        End Try

    End Sub

    Public Sub certificadoButton_Click(sender As Object, e As EventArgs) Handles certificadoButton.Click

        certificadoButton.ShowFocusRectangle = DefaultBoolean.False

        ' Once the dialog closes, the certificate is reread from the saved
        ' "Folha/padrao/certificado" setting. GetSetting returns an empty string when nothing was
        ' saved.
        CertificadoForm.ShowDialog()


        ' Verificando se usuário escolheu certificado
        [Shared].Certificado = GetSetting("Folha", "padrao", "certificado")

    End Sub

    Private Sub multiSelecaoButton_Click(sender As Object, e As EventArgs)

    End Sub

    Public Sub AlimentaLabelEvento()
        Try

            Dim controll As Integer = 0

            Dim list As List(Of String) = tipoEventoList
            ' list refers to the same object as tipoEventoList, so this sort reorders
            ' tipoEventoList itself. String.CompareTo compares by the current culture.
            list.Sort(Function(x, y) x.CompareTo(y))

            For Each aux In tipoEventoList

                ' Enquanto a quantidade da lista for maior que 0 habilta separacao e entra eventos
                '  preenchendo Label
                If controll > 0 Then
                    ' Separator n sits between labels n and n+1, so every label except the first
                    ' gets a separator before it.
                    separatorLabels(controll - 1).Visible = True
                End If
                eventoLabels(controll).Appearance.ForeColor = Color.LightGray
                eventoLabels(controll).Text = aux
                eventoLabels(controll).Visible = True
                controll = controll + 1

            Next


            ' Quando quantidade da lista for menor que 8 desabilita label
            For i As Integer = controll To 7


                If i > 0 Then
                    separatorLabels(i - 1).Visible = False
                End If
                eventoLabels(i).Visible = False
                eventoLabels(i).Appearance.ForeColor = Color.LightGray

            Next


        Catch ex As Exception
            ' Any failure here, including an index past the label arrays, only shows this message.
            ' The labels are left as far as the loops got.
            MsgBox("Erro ao alimentar label de evento!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
    End Sub


End Class
