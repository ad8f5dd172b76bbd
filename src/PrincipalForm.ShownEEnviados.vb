' Drives the main form's event grids, its startup database upkeep and a few password-gated
' actions. On Shown, the form makes sure the database and version table exist and compares the
' running product version with the last recorded one. When they differ it runs table maintenance;
' it then copies parameters into shared fields and checks the first-time sync results from both
' databases. The sent-events grid is rebuilt only through RealimentaGridEnviados, which the
' select-all checkbox and the differences checkbox both feed. Clearing the differences checkbox
' restores the grid through ConsultaPendentes.
Imports System.IO.Compression
Imports System.Xml
Imports Dapper
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraTab

Partial Public Class PrincipalForm
    Inherits System.Windows.Forms.Form

#Region "Grid Views"

    ''' <summary>
    ''' Sets Selecione on every row of the grid on the active tab, then rebinds the same list so the
    ''' grid rebuilds its rows from the changed items. Tab 0 is the situation grid and tab 1 the
    ''' sent grid; on any other tab nothing happens.
    ''' </summary>
    Private Sub selecionarCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles selecionarCheckBox.CheckedChanged

        If principalXtraTabControl.SelectedTabPageIndex = 0 Then
            ' DirectCast passes Nothing through unchanged, which is why an unbound grid is checked
            ' for Nothing before the loops. A data source of another type throws here.
            Dim listaSituacao = DirectCast(situacaoGridControl.DataSource, List(Of SituacaoGrid))

            If selecionarCheckBox.Checked = True Then

                If Not IsNothing(listaSituacao) Then
                    For Each item As SituacaoGrid In listaSituacao
                        item.Selecione = True
                    Next
                    RealimentaGridSituacao(listaSituacao)
                End If
            Else
                If Not IsNothing(listaSituacao) Then
                    For Each item As SituacaoGrid In listaSituacao
                        item.Selecione = False
                    Next
                    RealimentaGridSituacao(listaSituacao)
                End If

            End If



        End If

        If principalXtraTabControl.SelectedTabPageIndex = 1 Then

            ' Assigned without a cast, so a data source that is not a List(Of EnviadosGrid) fails
            ' at this line rather than being skipped.
            Dim lista As List(Of EnviadosGrid) = enviadosGridControl.DataSource

            If selecionarCheckBox.Checked = True Then

                If Not IsNothing(lista) Then
                    For Each item In lista
                        item.Selecione = True
                    Next
                    RealimentaGridEnviados(lista)

                End If

            Else

                If Not IsNothing(lista) Then
                    For Each item In lista
                        item.Selecione = False
                    Next
                    RealimentaGridEnviados(lista)

                End If

            End If

        End If

    End Sub

    Private Function RealimentaGridEnviados(lista As List(Of EnviadosGrid))
        Try
            ' Unbinding and clearing the columns first makes the grid regenerate columns from the
            ' new list. It also removes the XML and Conferencia button columns added on the
            ' previous rebind, so each one appears only once.
            enviadosGridControl.DataSource = Nothing

            enviadosGridControl.RefreshDataSource()
            enviadosGridView.RefreshData()

            enviadosGridView.Columns.Clear()

            enviadosGridControl.DataSource = lista

            enviadosGridView.OptionsFind.ClearFindOnClose = True


            enviadosGridView.OptionsView.ColumnAutoWidth = True
            enviadosGridView.BestFitColumns()

            Dim i As Integer

            ' Starting at -1 and incrementing before each block makes the first block address
            ' column 0.
            i = -1
            i = i + 1
            ' Sel is the only editable column, so users can only tick the Selecione flag that the
            ' select-all handler also sets.
            enviadosGridView.Columns.Item(i).Caption = "Sel"
            enviadosGridView.Columns.Item(i).OptionsColumn.AllowEdit = True
            enviadosGridView.Columns.Item(i).OptionsColumn.AllowMove = False
            enviadosGridView.Columns.Item(i).Width = 20

            i = i + 1
            enviadosGridView.Columns.Item(i).Caption = "Evento"
            enviadosGridView.Columns.Item(i).OptionsColumn.AllowEdit = False
            enviadosGridView.Columns.Item(i).OptionsColumn.AllowMove = False


            i = i + 1
            enviadosGridView.Columns.Item(i).Caption = "Inicio Da Validade"
            enviadosGridView.Columns.Item(i).OptionsColumn.AllowEdit = False
            enviadosGridView.Columns.Item(i).OptionsColumn.AllowMove = False


            i = i + 1
            enviadosGridView.Columns.Item(i).Caption = "Operacao"
            enviadosGridView.Columns.Item(i).OptionsColumn.AllowEdit = False
            enviadosGridView.Columns.Item(i).OptionsColumn.AllowMove = False


            i = i + 1
            enviadosGridView.Columns.Item(i).Caption = "Descricao"
            enviadosGridView.Columns.Item(i).OptionsColumn.AllowEdit = False
            enviadosGridView.Columns.Item(i).OptionsColumn.AllowMove = False

            i = i + 1
            enviadosGridView.Columns.Item(i).Caption = "Status"
            enviadosGridView.Columns.Item(i).OptionsColumn.AllowEdit = False
            enviadosGridView.Columns.Item(i).OptionsColumn.AllowMove = False
            ' Status stays bound but is hidden from view.
            enviadosGridView.Columns.Item(i).Visible = False

            i = i + 1
            enviadosGridView.Columns.Item(i).Caption = "IdESocial"
            enviadosGridView.Columns.Item(i).OptionsColumn.AllowEdit = False
            enviadosGridView.Columns.Item(i).OptionsColumn.AllowMove = False

            i = i + 1
            enviadosGridView.Columns.Item(i).Caption = "Protocolo"
            enviadosGridView.Columns.Item(i).OptionsColumn.AllowEdit = False
            enviadosGridView.Columns.Item(i).OptionsColumn.AllowMove = False

            i = i + 1
            enviadosGridView.Columns.Item(i).Caption = "Número do Recibo"
            enviadosGridView.Columns.Item(i).OptionsColumn.AllowEdit = False
            enviadosGridView.Columns.Item(i).OptionsColumn.AllowMove = False

            ' Unbound button column added after the bound ones, so it always sits to the right of
            ' Número do Recibo. ShowAlways draws the button in every row, not only in the focused
            ' cell.
            Dim botaoXML As DevExpress.XtraGrid.Columns.GridColumn = enviadosGridView.Columns.AddVisible("TradeButton", "XML")
            botaoXML.Width = 35
            repositorioEnviados.TextEditStyle = TextEditStyles.HideTextEditor
            enviadosGridControl.RepositoryItems.Add(repositorioEnviados)
            botaoXML.ColumnEdit = repositorioEnviados
            botaoXML.ShowButtonMode = DevExpress.XtraGrid.Views.Base.ShowButtonModeEnum.ShowAlways

            ' BeginSort batches the two sort changes; EndSort is in Finally so sorting resumes
            ' even if a field-name lookup below throws. Rows are ordered by Evento descending and
            ' then by IdESocial descending.
            enviadosGridView.BeginSort()
            Try
                enviadosGridView.ClearSorting()
                enviadosGridView.Columns.Item("Evento").SortOrder = DevExpress.Data.ColumnSortOrder.Descending
                enviadosGridView.Columns.Item("IdESocial").SortOrder = DevExpress.Data.ColumnSortOrder.Descending
            Finally
                enviadosGridView.EndSort()
            End Try

            ' The Conferencia button is added only for the five event names that the differences
            ' checkbox also handles. A failure while adding it is swallowed, so the rest of the
            ' grid setup still stands.
            If NomeEventoSelecionado = "S5001" Or NomeEventoSelecionado = "S5002" Or NomeEventoSelecionado = "S5003" Or NomeEventoSelecionado = "S5011" Or NomeEventoSelecionado = "S5013" Then
                Try

                    Dim botaoConferencia As DevExpress.XtraGrid.Columns.GridColumn = enviadosGridView.Columns.AddVisible("compararButton", "Conferencia")
                    repositorioEnviados3.TextEditStyle = TextEditStyles.HideTextEditor
                    botaoConferencia.Width = 35
                    enviadosGridControl.RepositoryItems.Add(repositorioEnviados3)
                    botaoConferencia.ColumnEdit = repositorioEnviados3
                    botaoConferencia.ShowButtonMode = DevExpress.XtraGrid.Views.Base.ShowButtonModeEnum.ShowAlways

                Catch ex As Exception

                End Try


            End If


        Catch ex As Exception
            ' Any failure during the rebuild shows the full exception text, and the grid keeps
            ' whatever columns were set up before the error.
            MsgBox(ex.ToString)

        End Try


    End Function

#End Region

#Region "Gerenciamento de Planos"

#End Region

#Region "Form"

    ''' <summary>
    ''' Runs once the form is visible. The database and version table are ensured before
    ''' UltimaVersao reads from them, and the version handling finishes before the parameters load.
    ''' </summary>
    Private Sub PrincipalForm_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown

        Dim versao = Application.ProductVersion
        VersaoAplicativoEsocial = versao
        ' Stored in a shared field because the sync records written at the end of this handler
        ' include it.
        mac = GetMac()
        Dim SysTabela = New SysTabela

        Dim versaoAtual = New VersaoSistema

        SysTabela.VerificaCriarBancoDeDados()

        SysTabela.VerificaCriaTabelaVersao()

        ' Nothing here means the version table has no row yet.
        versaoAtual = SysTabela.UltimaVersao()
        If Not IsNothing(versaoAtual) Then
            IDVersaoSistema = versaoAtual.ID
        End If

        ' With no version row, the current version is recorded and the tables are checked twice: the
        ' first check creates them, the second adds the columns a new table lacks. The
        ' process then ends, and the user must restart before the screen is usable.
        If IsNothing(versaoAtual) Then

            SysTabela.InserirUltimaVersao(versao)

            SysTabela.VerificaTabela()
            SysTabela.VerificaTabela()
            versaoAtual = SysTabela.UltimaVersao()
            IDVersaoSistema = versaoAtual.ID

            MessageBox.Show("Será necessario reiniciar o sistema pela primeira vez para criar as tabelas do banco de dados do esocial", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

            Environment.Exit(0)

        End If

        If Not versao = versaoAtual.versao Then

            Try
                ' The form is disabled and the wait form shown before the slow table check. Errors
                ' while showing them are swallowed so that the maintenance still runs.
                Me.Enabled = False
                Me.Cursor = Cursors.WaitCursor
                wkLabel1 = "Fazendo Manutenção no banco de dados"
                wkLabel2 = "Por favor, aguarde..."
                Me.Enabled = False
                DevExpress.XtraSplashScreen.SplashScreenManager.ShowForm(GetType(AguardeWaitForm), True, True)
                Application.DoEvents()
            Catch ex As Exception

            End Try

            ' The new version is recorded only once VerificaTabela has run through, so a start
            ' whose table check failed does the maintenance again.
            If SysTabela.VerificaTabela() IsNot Nothing Then SysTabela.InserirUltimaVersao(versao)
            ' Read again so that IDVersaoSistema points to the newly inserted row when the insert
            ' happened, and stays on the previous row otherwise.
            versaoAtual = SysTabela.UltimaVersao()
            If versaoAtual IsNot Nothing Then
                IDVersaoSistema = versaoAtual.ID
            End If

            ' Restores the cursor, closes the wait form and re-enables the form only after the
            ' maintenance step has returned.
            Me.Enabled = True
            Me.Cursor = Cursors.Default
            Cursor.Current = Cursors.Arrow
            DevExpress.XtraSplashScreen.SplashScreenManager.CloseForm(False, True)
            Application.DoEvents()

        End If

        'pegar valor parametro para obrigatoriedade
        Dim parametroBusiness As New ValorParametroBusiness()
        ' Obligation dates, the group and the date-change settings are copied into shared fields
        ' once per start.
        Dim parametro = parametroBusiness.Item()

        DataObrigatoriedadeFase1 = parametro.dataObrigatoriedade1
        DataObrigatoriedadeFase2 = parametro.dataObrigatoriedade2
        DataObrigatoriedadeFase3 = parametro.dataObrigatoriedade3
        DataObrigatoriedadeFase4 = parametro.dataObrigatoriedade4
        [Shared].Grupo = parametro.grupo
        possuiAlteracaoData = parametro.possuiAlteracaoData
        DataAlteracao = parametro.dataAlteracao

        ' Error descriptions for reports are loaded once at startup and kept in a shared list.
        listaDescricaoErrosRelatorio = New RelatorioErroDescricaoBusiness().ListarErrosEventos()

        Cursor.Current = Cursors.Arrow

        Dim valorFalha As Integer?
        ' Both sync checks return Integer?. In the test below, Nothing = 0 yields Nothing, and
        ' Nothing Or True is True. So a 0 from either database alone opens the prompt, while
        ' Nothing from both skips it.
        valorFalha = EnviarPrimeiraVezMysql()


        Dim valorFalha1 As Integer?
        valorFalha1 = EnviarPrimeiraVezSqlServer()

        If valorFalha = 0 Or valorFalha1 = 0 Then

            MessageBox.Show("Atenção Verifique se é a Primeira Versão Vez que será transmitido com a nova versão com a sicronização com o banco de dados! Favor entrar em contato com suporte MILELOR", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

            Dim senha As String
            senha = InputBox("Digite a senha", "BWFolhaPagamento")
            ' A cancelled or empty InputBox returns an empty string, which ends the process.
            If String.IsNullOrEmpty(senha) Then
                Environment.Exit(0)
            Else
                Const senhaSistema = "<SENHA_SUPORTE>"
                ' Only a matching entry lets startup continue; any other entry ends the process.
                If senha = senhaSistema Then

                Else
                    MsgBox("Senha inválida!", vbInformation)
                    Environment.Exit(0)
                End If
            End If

            ' The public IP, local IP, a new Guid and the start time are gathered once, so both
            ' databases record the same sync id and start time.
            Dim ip As String = RetonaIPInternet()
            Dim ipServicosaOuvir As String = GetLocalIPAddress()
            Dim sincronizacao As Guid = Guid.NewGuid()
            Dim DataIncio As DateTime = DateTime.Now

            Dim cpf As String

            ' The value logged as cpf is taken from cnpjGravalog.
            cpf = cnpjGravalog

            ' SQL Server is written before MySQL.
            GravaSincronizacaoBancoEsocialSQLSERVER(sincronizacao, DataIncio, ip, ipServicosaOuvir, cpf, mac)

            GravaSincronizacaoBancoEsocialMysql(sincronizacao, DataIncio, ip, ipServicosaOuvir, cpf, mac)


        End If


    End Sub

    ''' <summary>
    ''' When checked, replaces the sent grid with only the rows whose payroll values differ from the
    ''' eSocial ones. Only the branch matching NomeEventoSelecionado runs, and all branches collect
    ''' ids into the shared listaBusinessConsulta.
    ''' </summary>
    Private Sub mostarDiferencasCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mostarDiferencasCheckBox.CheckedChanged

        'Este codigo será obsoleto apos o banco de dados do esocial

        If mostarDiferencasCheckBox.Checked = True Then
            Me.Enabled = False
            DevExpress.XtraSplashScreen.SplashScreenManager.ShowForm(GetType(AguardeWaitForm), True, True)
            Application.DoEvents()
            Try

            Dim listaBusinessConsulta As List(Of String) = New List(Of String)()
            ' TryCast gives Nothing instead of throwing when the data source is not a list of
            ' EnviadosGrid.
            Dim listaEnviadosGridAtual As List(Of EnviadosGrid) = TryCast(enviadosGridControl.DataSource, List(Of EnviadosGrid))

            If NomeEventoSelecionado = "S5001" Then


                Dim negocioS5001 As S5001Business = New S5001Business()
                Dim idEsocial As String = ""
                ' For S5001, every consultation line of each row is compared. An id is added when
                ' a mismatch follows one for a different id, so only consecutive repeats are
                ' merged. For example, mismatches for A, A, B, A give the list A, B, A.
                For Each item In listaEnviadosGridAtual

                    Dim listaMontagem = negocioS5001.GerarGridDeConsulta(item.IdESocial)

                    For Each montaItem In listaMontagem
                        If montaItem.ValorEsocial <> montaItem.ValorFolha Then
                            If idEsocial <> montaItem.idEsocial Then
                                idEsocial = montaItem.idEsocial
                                listaBusinessConsulta.Add(idEsocial)
                            End If

                        End If

                    Next


                Next

                Dim listaS5001GridEnviados = New List(Of EnviadosGrid)

                For Each item In listaBusinessConsulta
                    Dim itemEnviado As New EnviadosGrid
                    ' VB names ignore case, so idEsocial and IdESocial are the same property.
                    ' SingleOrDefault throws if two rows share an id and yields Nothing if none
                    ' matches; an id listed twice puts its row in the grid twice.
                    itemEnviado = listaEnviadosGridAtual.Where(Function(x) x.idEsocial = item).SingleOrDefault
                    listaS5001GridEnviados.Add(itemEnviado)

                Next

                RealimentaGridEnviados(listaS5001GridEnviados)


            End If
            If NomeEventoSelecionado = "S5002" Then

                Dim negocioS5002 As New S5002Business
                Dim idEsocial As String = ""
                For Each item In listaEnviadosGridAtual

                    ' A non-empty return from ComparaFolhaEsocial is taken as a differing row;
                    ' empty or Nothing skips it.
                    idEsocial = negocioS5002.ComparaFolhaEsocial(item.IdESocial)

                    If Not String.IsNullOrEmpty(idEsocial) Then
                        listaBusinessConsulta.Add(idEsocial)
                    End If

                Next

                Dim listaS5002GridEnviados = New List(Of EnviadosGrid)

                For Each item In listaBusinessConsulta
                    Dim itemEnviado As New EnviadosGrid
                    itemEnviado = listaEnviadosGridAtual.Where(Function(x) x.idEsocial = item).SingleOrDefault
                    listaS5002GridEnviados.Add(itemEnviado)

                Next

                RealimentaGridEnviados(listaS5002GridEnviados)
            End If

            ' Same comparison as S5002, using S5003Business.
            If NomeEventoSelecionado = "S5003" Then

                Dim negocioS5003 As New S5003Business
                Dim idEsocial As String = ""
                For Each item In listaEnviadosGridAtual

                    idEsocial = negocioS5003.ComparaFolhaEsocial(item.IdESocial)

                    If Not String.IsNullOrEmpty(idEsocial) Then
                        listaBusinessConsulta.Add(idEsocial)
                    End If

                Next

                Dim listaS5003GridEnviados = New List(Of EnviadosGrid)

                For Each item In listaBusinessConsulta
                    Dim itemEnviado As New EnviadosGrid
                    itemEnviado = listaEnviadosGridAtual.Where(Function(x) x.idEsocial = item).SingleOrDefault
                    listaS5003GridEnviados.Add(itemEnviado)

                Next

                RealimentaGridEnviados(listaS5003GridEnviados)
            End If


            ' Same comparison as S5002, using S5011Business.
            If NomeEventoSelecionado = "S5011" Then

                Dim negocioS5011 As New S5011Business
                Dim idEsocial As String = ""
                For Each item In listaEnviadosGridAtual

                    idEsocial = negocioS5011.ComparaFolhaEsocial(item.IdESocial)

                    If Not String.IsNullOrEmpty(idEsocial) Then
                        listaBusinessConsulta.Add(idEsocial)
                    End If

                Next

                Dim listaS5011GridEnviados = New List(Of EnviadosGrid)

                For Each item In listaBusinessConsulta
                    Dim itemEnviado As New EnviadosGrid
                    itemEnviado = listaEnviadosGridAtual.Where(Function(x) x.idEsocial = item).SingleOrDefault
                    listaS5011GridEnviados.Add(itemEnviado)

                Next

                RealimentaGridEnviados(listaS5011GridEnviados)
            End If


            ' Same comparison as S5002, using S5013Business.
            If NomeEventoSelecionado = "S5013" Then

                Dim negocioS5013 As New S5013Business
                Dim idEsocial As String = ""
                For Each item In listaEnviadosGridAtual

                    idEsocial = negocioS5013.ComparaFolhaEsocial(item.IdESocial)

                    If Not String.IsNullOrEmpty(idEsocial) Then
                        listaBusinessConsulta.Add(idEsocial)
                    End If

                Next

                Dim listaS5013GridEnviados = New List(Of EnviadosGrid)

                For Each item In listaBusinessConsulta
                    Dim itemEnviado As New EnviadosGrid
                    itemEnviado = listaEnviadosGridAtual.Where(Function(x) x.idEsocial = item).SingleOrDefault
                    listaS5013GridEnviados.Add(itemEnviado)

                Next

                RealimentaGridEnviados(listaS5013GridEnviados)
            End If

            Finally
            ' In Finally, so the wait form closes and the form is re-enabled even when a
            ' comparison throws; the exception still propagates afterward.
            Application.DoEvents()
            DevExpress.XtraSplashScreen.SplashScreenManager.CloseForm(False, True)
            Me.Enabled = True
            End Try
        Else
            ' Unchecking reloads the grid through ConsultaPendentes instead of restoring the
            ' filtered-out rows from memory.
            ConsultaPendentes()
        End If
    End Sub

#End Region

    Private Sub menuAccordion_Click(sender As Object, e As EventArgs) Handles menuAccordion.Click

    End Sub

    ''' <summary>
    ''' ShowDialog does not dispose the form on close, so it is disposed here after the modal dialog
    ''' returns.
    ''' </summary>
    Private Sub AuliaresSimpleButton_Click(sender As Object, e As EventArgs) Handles AuliaresSimpleButton.Click
        Dim auliaresEsocialForm = New AuxliaresEsocialForm()
        auliaresEsocialForm.ShowDialog()
        auliaresEsocialForm.Dispose()
    End Sub

    Private Sub enviarCargaInicialSimpleButton_Click(sender As Object, e As EventArgs) Handles enviarCargaInicialSimpleButton.Click

        ' Blocked when TipoAmbiente is 1, the value that the message describes as production.
        If TipoAmbiente = 1 Then
            MessageBox.Show("Não é possivel Limpar a Base no Ambiente de Produção", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim senha As String
        senha = InputBox("Digite a senha", "BWFolhaPagamento")

        If String.IsNullOrEmpty(senha) Then
            Exit Sub
        End If

        ' The expected password is (day of month + month) × 9512. For example, day 10 of month 2
        ' gives 12 × 9512 = 114144.
        Dim dia = DateTime.Now.Day + DateTime.Now.Month

        Dim senhaCalculo = dia * 9512

        ' Compared as text, so leading zeros or spaces in the entry make it fail.
        If senha <> CStr(senhaCalculo) Then
            MsgBox("Senha inválida!", vbInformation)
            Exit Sub
        End If

        Dim resposta = MessageBox.Show("Deseja mudar o periodo do evento S1000 como carga Inicial no periodo de 2018-01 ? ", "Opção para o parametro", MessageBoxButtons.YesNo, MessageBoxIcon.Question)


        ' The shared flag is set either way: Yes turns the initial load on, and any other answer
        ' turns it off, even if it was on before.
        If resposta = DialogResult.Yes Then

            EnviarCargaInicialEsocial = True

            MessageBox.Show("Carga Incial Ativa no Periodo Inicial de 2018-01", "", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Else
            EnviarCargaInicialEsocial = False
            MessageBox.Show("Carga Incial Desativada", "", MessageBoxButtons.OK, MessageBoxIcon.Information)


        End If

    End Sub



End Class
