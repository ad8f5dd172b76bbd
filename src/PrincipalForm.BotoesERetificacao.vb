' Builds the main form's rectification flow and its supporting actions: reading start-up
' parameters and stored settings, toggling buttons by tab, guarded clearing of the test eSocial
' base, and resending selected events as rectifications. GetCommandLineArgs fills shared fields
' such as Empresa, Ano, BancoDeDadoESocial and the LimparBaseEsocial flag, which later handlers
' rely on. A rectification runs in a fixed order: confirm, check both databases and their matching
' GUIDs, validate the stored certificate, take the transmitter CNPJ from it, then
' MONTA_XML_RETIFICAO, VALIDA_XSD and TRANSMISSAO. MONTA_XML_RETIFICAO fills the per-event lists
' and eventoList from the rows ticked in the sent-events grid.
Imports BraleLio.Infra.Data
Imports BraleLio.Wsdl
Imports DevExpress.XtraEditors
Imports BraleLio.Model
Imports BraleLio.Services_MVVM
Imports BraleLio.Processors
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography
Imports DevExpress.XtraGrid.Views.Grid
Imports BraleLio.Principal.View

Partial Public Class PrincipalForm
    Inherits Form

    ''' <summary>
    ''' Maps a situation code to its label; codes other than "1", "2" and "3" leave the Select
    ''' without a Return, so the function returns Nothing.
    ''' </summary>
    Public Function RetornaDescricaoSituacao(sitCarr As String)
        Select Case sitCarr
            Case "1"
                Return "Criação"
            Case "2"
                Return "Extinção"
            Case "3"
                Return "Reestruturação"
            Case Else
                Exit Select
        End Select
    End Function

    ''' <summary>
    ''' Sets which actions are available for each tab: tab 0 allows transmit and print, tab 1 allows
    ''' exclusion and rectification, tab 2 disables everything including the selection checkbox. Any
    ''' other index leaves the current states unchanged.
    ''' </summary>
    Private Sub XtraTabControl1_SelectedPageChanged(sender As Object, e As DevExpress.XtraTab.TabPageChangedEventArgs) Handles principalXtraTabControl.SelectedPageChanged
        If principalXtraTabControl.SelectedTabPageIndex = 0 Then
            exclusaoButton.Enabled = False
            transmitirButton.Enabled = True
            imprimirButton.Enabled = True
            retificacaoSimpleButton.Enabled = False
            selecionarCheckBox.Enabled = True
            Exit Sub
        End If
        If principalXtraTabControl.SelectedTabPageIndex = 1 Then
            exclusaoButton.Enabled = True
            transmitirButton.Enabled = False
            imprimirButton.Enabled = False
            retificacaoSimpleButton.Enabled = True
            selecionarCheckBox.Enabled = True
            Exit Sub
        End If
        If principalXtraTabControl.SelectedTabPageIndex = 2 Then
            exclusaoButton.Enabled = False
            transmitirButton.Enabled = False
            imprimirButton.Enabled = False
            retificacaoSimpleButton.Enabled = False
            selecionarCheckBox.Enabled = False
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Reads positional start-up arguments and the registry settings the rest of the form depends
    ''' on, so it must run before any transmission handler uses those fields.
    ''' </summary>
    Public Sub GetCommandLineArgs()
        Try
            Const sep As String = " "
            Dim theCmd As String
            Dim args() As String

            ' Command() returns only the arguments, not the program path, so splitting an empty
            ' command line yields a single empty element.
            theCmd = Command()
            args = theCmd.Split(sep.ToCharArray())

            ' One element or fewer means no arguments were passed, so fixed defaults are used
            ' instead.
            If args.Count <= 1 Then
                Ano = 2026
                Mes = 5
                Empresa = 17
                Firma = 1

                NaoPeriodicosGroupAccordion.Enabled = True
                PeriodicosGroupAccordion.Enabled = True
            Else
                ' Arguments are positional: company, firm, year, month. Fewer than four parts
                ' raises an index error that the Catch below reports in a message box.
                Empresa = args(0)
                Firma = args(1)
                Ano = args(2)
                Mes = args(3)
                NaoPeriodicosGroupAccordion.Enabled = True
                PeriodicosGroupAccordion.Enabled = True
            End If

            ' All settings come from the "Folha"/"Padrao" section; a missing key returns the
            ' empty-string default.
            IP = GetSetting("Folha", "Padrao", "IP", "")
            UsuarioBanco = GetSetting("Folha", "Padrao", "Usuario", "")
            SenhaBanco = GetSetting("Folha", "Padrao", "SENHA", "")
            BancoDeDados = GetSetting("Folha", "Padrao", "UltimoBanco", "")
            BancoDeDadoESocial = GetSetting("Folha", "Padrao", "eSocial", "")
            WebIp = GetSetting("Folha", "Padrao", "WebIp", "")
            Serial = GetSetting("Folha", "Padrao", "Serial", "")
            'Verifica se a chave do banco esta vazio caso esteja preenchido com o a string do banco do esocial
            If String.IsNullOrEmpty(BancoDeDadoESocial) Then
                ' Derives the eSocial database name from the payroll database name by swapping the
                ' word, e.g. "FolhaEmpresa" becomes "eSocialEmpresa", then saves it so later runs
                ' find the key filled.
                Dim stringEsoacil As String = BancoDeDados.Replace("Folha", "eSocial").ToString
                SaveSetting("Folha", "Padrao", "eSocial", stringEsoacil)
                BancoDeDadoESocial = GetSetting("Folha", "Padrao", "eSocial", "")
            End If
            'preenchendo valores esocial
            If String.IsNullOrEmpty(WebIp) Then
                ' Writes a fixed default web address when none is stored and rereads it so WebIp
                ' matches the saved value.
                SaveSetting("Folha", "Padrao", "WebIp", "203.0.113.10")
                WebIp = GetSetting("Folha", "Padrao", "WebIp", "")
            End If
            'setando com valor false toda vez que entrar nesse formulário
            LimparBaseEsocial = False
            ' Both flags are reset on every load, so a base clearing or initial load chosen in an
            ' earlier session never carries over.
            EnviarCargaInicialEsocial = False
            ' The 13th-salary and closing-type flags are recomputed on each load from Utils rather
            ' than kept from any previous state.
            ParcelaUnica13 = New Utils().RetornaTipoParecelaUnica13
            geraApenas13Salario = New Utils().RetornaApenas13Salario

            geraTipoCalculoFechamento21 = New Utils().RetornaApenas13SalarioAno
            geraTipoCalculoFechamento20 = New Utils().RetornaApenas13SalarioAnoTipoAdiantamento

        Catch ex As Exception
            MsgBox("Erro: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Loads the stored certificate identifier into shared state and returns whether Utils accepts
    ''' it. The rectification handler later reads the same shared value to extract the CNPJ.
    ''' </summary>
    Public Function VerificaCertificadoSelecionado() As Boolean
        [Shared].Certificado = GetSetting("Folha", "Padrao", "certificado", "")
        Dim sucesso =
            New Utils().ValidadorDeCertificadoDigital([Shared].Certificado)
        Return sucesso
    End Function

    ''' <summary>
    ''' Clears the situation grid; the control and the view are both refreshed so the grid shows no
    ''' stale rows.
    ''' </summary>
    Public Sub LimpaSituacaoGridView()
        situacaoGridControl.DataSource = Nothing
        situacaoGridControl.RefreshDataSource()
        situacaoGridView.RefreshData()

    End Sub

    Private Sub situacaoGridControl_Click(sender As Object, e As EventArgs) Handles situacaoGridControl.Click

    End Sub

    Private Sub fecharSimpleButton_Click(sender As Object, e As EventArgs) Handles fecharSimpleButton.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Clears the eSocial records of the test environment only, behind an environment check, a
    ''' password prompt and a confirmation.
    ''' </summary>
    Private Sub limparBaseSimpleButton_Click(sender As Object, e As EventArgs) Handles limparBaseSimpleButton.Click
        ' Environment 1 is treated as production, as the message states, and is refused before any
        ' prompt.
        If TipoAmbiente = 1 Then
            MessageBox.Show("Não é possivel Limpar a Base no Ambiente de Produção", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim senhaUso As String = Interaction.InputBox("Digite a senha", "BWFolhaPagamento")
        ' InputBox returns an empty string on Cancel, so cancelling exits quietly.
        If String.IsNullOrEmpty(senhaUso) Then
            Return
        End If

        ' The expected password is computed from today's day plus month, multiplied by a constant,
        ' and compared as text, so it changes from day to day.
        Dim mesAtual As Integer = Date.Now.Day + Date.Now.Month
        Dim senhaComparacao As Integer = (mesAtual * 9512)
        If (senhaUso <> CStr(senhaComparacao)) Then
            MsgBox("Senha inválida!", MsgBoxStyle.Information)
            Return
        End If

        Dim resposta As DialogResult = MessageBox.Show("Deseja limpar a base do esocial ambiente de teste ?", "Opção para o parametro", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If resposta = DialogResult.Yes Then
            ' The flag is set before the clearing calls; the final message asks the user to
            ' transmit S1000, which completes the clearing on the test environment.
            LimparBaseEsocial = True
            ' Records the clearing request, then calls LimpaBase on the business class of each
            ' event type, from the tables to the S5xxx return events.
            Dim Inserir As Boolean = New LimparBaseEsocialBusiness().Insert
            Dim s1000Bool As Boolean = New S1000Business().LimpaBase
            Dim s1005Bool As Boolean = New S1005Business().LimpaBase
            Dim s1010Bool As Boolean = New S1010Business().LimpaBase
            Dim s1020Bool As Boolean = New S1020Business().LimpaBase
            Dim s1070Bool As Boolean = New S1070Business().LimpaBase
            Dim s2190Bool As Boolean = New S2190Business().LimpaBase
            Dim s2200Bool As Boolean = New S2200Business().LimpaBase
            Dim s2205Bool As Boolean = New S2205Business().LimpaBase
            Dim s2206Bool As Boolean = New S2206Business().LimpaBase
            Dim s2230Bool As Boolean = New S2230Business().LimpaBase
            Dim s2231Bool As Boolean = New S2231Business().LimpaBase
            Dim s2298Bool As Boolean = New S2298Business().LimpaBase()
            Dim s2299Bool As Boolean = New S2299Business().LimpaBase()
            Dim s2300Bool As Boolean = New S2300Business().LimpaBase()
            Dim s2306Bool As Boolean = New S2306Business().LimpaBase()
            Dim s2399Bool As Boolean = New S2399Business().LimpaBase()
            Dim s2400Bool As Boolean = New S2400Business().LimpaBase()
            Dim s2405Bool As Boolean = New S2405Business().LimpaBase()
            Dim s2410Bool As Boolean = New S2410Business().LimpaBase
            Dim s2416Bool As Boolean = New S2416Business().LimpaBase
            Dim s2418Bool As Boolean = New S2418Business().LimpaBase
            Dim s2420Bool As Boolean = New S2420Business().LimpaBase
            Dim s1200Bool As Boolean = New S1200Business().LimpaBase
            Dim s1202Bool As Boolean = New S1202Business().LimpaBase
            Dim s1207Bool As Boolean = New S1207Business().LimpaBase
            Dim s1210Bool As Boolean = New S1210Business().LimpaBase
            Dim s1298Bool As Boolean = New S1298Business().LimpaBase
            Dim s1299Bool As Boolean = New S1299Business().LimpaBase
            Dim s3000Bool As Boolean = New S3000Business().LimpaBase

            Dim s5001Bool As Boolean = New S5001Business().LimpaBase
            Dim s5002Bool As Boolean = New S5002Business().LimpaBase
            Dim s5003Bool As Boolean = New S5003Business().LimpaBase
            Dim s5011Bool As Boolean = New S5011Business().LimpaBase
            Dim s5013Bool As Boolean = New S5013Business().LimpaBase

            MessageBox.Show("Transmitir o evento S1000 para limpar a base do esocial ambiente de teste!", "Parametro LimparBaseEsocial: True ", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Else
            ' Choosing No also resets the flag, so a later transmission runs in normal mode.
            LimparBaseEsocial = False
            MessageBox.Show("Transmissão modo normal para esocial ambiente de teste!", "Parametro LimparBaseEsocial: False ", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    ''' <summary>
    ''' Resends the grid rows the user ticked as rectification events, after confirmation, database
    ''' consistency checks and certificate validation.
    ''' </summary>
    Private Sub retificacaoSimpleButton_Click(sender As Object, e As EventArgs) Handles retificacaoSimpleButton.Click
        Try
            Dim resposta As DialogResult = MessageBox.Show("Deseja realmente retificar os arquivos selelcionados?", "Aviso", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If resposta = DialogResult.No Then
                Exit Sub
            End If
            Cursor.Current = Cursors.WaitCursor

            ' At least one event type must be present in tipoEventoList, because
            ' MONTA_XML_RETIFICAO builds XML only for the types listed there.
            If tipoEventoList.Count = 0 Then
                Utils.MsgBox10("Selecione pelo menos um evento.", "", MsgBoxStyle.OkCancel)
                Exit Sub
            End If

            ' Each check returns Nothing when the connection fails, 0 when the database is not up
            ' to date, and 1 when it may proceed, as the messages and comments below show.
            Dim resultadoConnMysql As Nullable(Of Integer) = Utils.EnviarPrimeiraVezMysql
            Dim resultadoConnSqlServer As Nullable(Of Integer) = Utils.EnviarPrimeiraVezSqlServer
            If IsNothing(resultadoConnMysql) Then
                MessageBox.Show("Falha ao Conectar ao banco de dados Mysql, Favor Entrar em Contato com A MILELOR Sistemas", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            If IsNothing(resultadoConnSqlServer) Then
                MessageBox.Show("Falha ao Conectar ao banco de dados Sql server, Favor Entrar em Contato com A MILELOR Sistemas", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            'Verifico se forem diferentes ou 0=false 1 é true
            If resultadoConnMysql = 0 Then
                MessageBox.Show("Antes de Transimitir Favor verificar o banco de dados se esta com a ultima copia Atualizada", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            'Verifico se forem diferentes ou 0=false 1 é true
            If resultadoConnSqlServer = 0 Then
                MessageBox.Show("Antes de Transimitir Favor verificar o banco de dados se esta com a ultima copia Atualizada", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            'Verifico se forem iguais id do servidor e iguais
            Dim autorizaPor As Boolean? = resultadoConnMysql = 1
            Dim autorizaPor2 As Boolean? = resultadoConnSqlServer = 1
            If (autorizaPor And autorizaPor2) Then
                Dim resultadoMysql As String = Utils.RetornaGuidMysql
                Dim resultadoSqlServer As String = Utils.RetornaGuidSqlServer
                If String.IsNullOrEmpty(resultadoMysql) Then
                    MessageBox.Show("Falha ao Conectar ao banco de dados Mysql, Favor Entrar em Contato com A MILELOR Sistemas", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
                If String.IsNullOrEmpty(resultadoSqlServer) Then
                    MessageBox.Show("Falha ao Conectar ao banco de dados Sql Server, Favor Entrar em Contato com A MILELOR Sistemas", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
                ' Both databases must report the same GUID, which shows they are the same eSocial
                ' database copy.
                If resultadoMysql <> resultadoSqlServer Then
                    MessageBox.Show("Verificar se a ultima versão do banco de dados do esocial é a ultima utilizada!, Favor Entrar em Contato com a MILELOR Sistemas", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
            End If
            Dim certificadoverificado As Boolean = VerificaCertificadoSelecionado()
            If certificadoverificado = False Then
                MessageBox.Show("Favor Verifique o Certificado Digital", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' On an invalid certificate the selection form opens modally and the rectification
                ' stops; the user has to start it again.
                Dim certificadosForm = New CertificadoForm
                certificadosForm.ShowDialog()
                certificadosForm.Dispose()
                Exit Sub
            End If

            xmlTextBox.Text = ""
            erroTextBox.Text = ""
            relacaoErroRichTextBox.Text = ""
            ' InStr is 1-based while Substring is 0-based, so the position of ":" is the start of
            ' the first character after it. For "abc:12345678901234", InStr gives 4 and
            ' Substring(4, 14) returns "12345678901234". With no colon, InStr gives 0 and the
            ' first 14 characters are taken.
            Dim lastNumber As Integer = InStr([Shared].Certificado, ":")
            CNPJTransmissor = [Shared].Certificado.Substring(lastNumber, 14)

            exibirErro(False)
            ' The form stays disabled while the XML is built and sent; both the success path and
            ' the Catch re-enable it.
            Me.Enabled = False
            ' Commits any pending checkbox edit in the grid so the Selecione values read below
            ' include the user's last click.
            enviadosGridView.PostEditor()
            enviadosGridView.UpdateCurrentRow()

            Dim listaNumeroRecibo As List(Of EnviadosGrid) = CType(enviadosGridControl.DataSource, List(Of EnviadosGrid)).Where(Function(x) x.Selecione).ToList
            ' The order matters: the event lists must be built before validation and transmission
            ' run.
            MONTA_XML_RETIFICAO(listaNumeroRecibo)
            VALIDA_XSD()
            TRANSMISSAO()
            statusLabel.Text = ""
            BarraCarregamento.EditValue = 0
            BarraCarregamento.Properties.Maximum = 100
            Me.Enabled = True
            ' Returns to tab 0, which also sets that tab's button states through the
            ' SelectedPageChanged handler.
            principalXtraTabControl.SelectedTabPageIndex = 0
            Cursor.Current = Cursors.Arrow
        Catch ex As Exception
            Me.Enabled = True
            Cursor.Current = Cursors.Arrow
            MsgBox(ex.ToString)
            ' After a failure the lists are cleared so a retry does not carry events from the
            ' failed run.
            LimparListas()
        End Try
    End Sub
    ''' <summary>
    ''' Builds the envelope and the XML events for each selected event type, passing the ticked rows
    ''' so each generator can reference their receipts.
    ''' </summary>
    Private Sub MONTA_XML_RETIFICAO(ByVal listaNumeroRecibo As List(Of EnviadosGrid))
        Try
            statusLabel.Text = "Status: Gerando Arquivo Xml ...."

            Dim envelopeEvento = New Envelope
            ' The envelope is generated with novoGrupo and eventoList, the same list this loop
            ' then appends to. A failure stops the whole rectification through the exception.
            Dim resultEnvelope As Boolean = envelopeEvento.Gera(CInt(novoGrupo), eventoList)
            If resultEnvelope = False Then
                Throw New InvalidOperationException("Falha ao gerar o envelope do arquivo Xml.")
            End If

            For Each item In tipoEventoList
                ' A fresh list for each event type; whatever the generator leaves in it is
                ' appended to eventoList.
                Dim objectList As New List(Of Evento)
                Select Case item
                    Case "s2190"
                        s2190List = New S2190().Gera(objectList, listaNumeroRecibo)
                    Case "s2200"
                        s2200List = New S2200().Gera(objectList, listaNumeroRecibo)
                    Case "s2205"
                        s2205List = New S2205().Gera(objectList, listaNumeroRecibo)
                    Case "s2206"
                        s2206List = New S2206().Gera(objectList, listaNumeroRecibo)
                    Case "s2230"
                        ' S2230 takes an extra third argument, passed here as Nothing.
                        s2230List = New S2230().Gera(objectList, listaNumeroRecibo, Nothing)
                    Case "s2231"
                        s2231List = New S2231().Gera(objectList, listaNumeroRecibo)
                    Case "s2298"
                        s2298List = New S2298().Gera(objectList, listaNumeroRecibo)
                    Case "s2299"
                        s2299List = New S2299().Gera(objectList, listaNumeroRecibo)
                    Case "s2300"
                        s2300List = New S2300().Gera(objectList, listaNumeroRecibo)
                    Case "s2306"
                        s2306List = New S2306().Gera(objectList, listaNumeroRecibo)
                    Case "s2399"
                        S2399List = New S2399().Gera(objectList, listaNumeroRecibo)
                    Case "s2400"
                        s2400List = New S2400().Gera(objectList, listaNumeroRecibo)
                    Case "s2405"
                        s2405List = New S2405().Gera(objectList, listaNumeroRecibo)
                    Case "s2410"
                        s2410List = New S2410().Gera(objectList, listaNumeroRecibo)
                    Case "s2416"
                        s2416List = New S2416().Gera(objectList, listaNumeroRecibo)
                    Case "s2418"
                        s2418List = New S2418().Gera(objectList, listaNumeroRecibo)
                    Case "s2420"
                        s2420List = New S2420().Gera(objectList, listaNumeroRecibo)
                    Case "s1200"
                        s1200List = New S1200().Gera(objectList, listaNumeroRecibo)
                    Case "s1202"
                        s1202List = New S1202().Gera(objectList, listaNumeroRecibo)
                    Case "s1207"
                        s1207List = New S1207().Gera(objectList, listaNumeroRecibo)
                    Case "s1210"
                        s1210List = New S1210().Gera(objectList, listaNumeroRecibo)
                    Case "s1260"
                        ' The S1260, S1270, S1280, S1295, S1298 and S1299 generators do not
                        ' receive the selected rows, unlike the other types.
                        s1260List = New S1260().Gera(objectList)
                    Case "s1270"
                        s1270List = New S1270().Gera(objectList)
                    Case "s1280"
                        s1280List = New S1280().Gera(objectList)
                    Case "s1295"
                        s1295List = New S1295().Gera(objectList)
                    Case "s1298"
                        s1298List = New S1298().Gera(objectList)
                    Case "s1299"
                        s1299List = New S1299().Gera(objectList)
                    Case "s2210"
                        s2210List = New S2210().Gera(objectList, listaNumeroRecibo)
                    Case "s2220"
                        s2220List = New S2220().Gera(objectList, listaNumeroRecibo)
                    Case "s2240"
                        s2240List = New S2240().Gera(objectList, listaNumeroRecibo)
                End Select

                If objectList IsNot Nothing Then
                    eventoList.AddRange(objectList)
                End If

            Next

        Catch ex As Exception
            ' Rethrowing with a bare Throw keeps the original stack trace, so the caller's Catch
            ' reports it, re-enables the form and clears the lists.
            Throw
        End Try
    End Sub
End Class
