' Fills two DevExpress grids on the main form, one for events returned as successful and one for
' events still pending, rejected or awaiting sending, and validates each event's XML before
' transmission is allowed. Event lists are mapped into row objects that become each grid's
' DataSource, so the grid generates its columns from the row type. Captions, widths and edit
' rights are then set by column position, so the row type's property order must match these
' blocks. Each grid also gets an unbound "XML" button column, and the success grid gets a
' "Conferencia" button for some event names. Validation walks eventoList and stops at the first
' schema error.
Imports System.Data.SqlClient
Imports System.Linq.Enumerable
Imports System.Net.Sockets
Imports System.Xml
Imports DevExpress.Data
Imports DevExpress.LookAndFeel
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraSplashScreen
Imports System.Security.AccessControl
Imports Ionic.Zip
Imports System.Net.WebRequestMethods
Imports Stimulsoft.Report
Imports Stimulsoft.Report.Dictionary
Imports System.Drawing.Printing
Imports Stimulsoft.Report.Export
Imports DevExpress.XtraEditors.Controls
Imports Dapper
Imports DevExpress.Skins
Imports BraleLio.Extension
Partial Public Class PrincipalForm
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Clears the old source and columns first so the columns generated from the new DataSource
    ''' start at index 0. Without this, the positional captions below would land on stale columns
    ''' and button columns would pile up on each reload.
    ''' </summary>
    Private Sub CarregaGridComSucesso(Evento As String)

        enviadosGridControl.DataSource = Nothing
        enviadosGridControl.RefreshDataSource()
        enviadosGridView.RefreshData()
        enviadosGridView.Columns.Clear()

        ' The event name selects which successful records ALIMENTA_SUCESSO returns.
        ' MONTA_ENVIADO_GRID then turns them into the rows bound to the grid.
        Dim lista = ALIMENTA_SUCESSO(Evento)
        enviadosGridControl.DataSource = MONTA_ENVIADO_GRID(lista)

        enviadosGridView.OptionsFind.ClearFindOnClose = True
        enviadosGridView.OptionsView.ColumnAutoWidth = True
        ' Best-fit runs before the widths below, so the fixed width of the first column overrides
        ' it.
        enviadosGridView.BestFitColumns()

        ' contador walks the generated columns in order: 0 Sel, 1 Evento, 2 validity start, 3
        ' operation, 4 description, 5 status, 6 IdESocial, 7 protocol, 8 receipt number. The
        ' source type needs at least nine properties in this order, or a later index falls outside
        ' the collection.
        Dim contador As Integer = 0

        enviadosGridView.Columns(contador).Caption = "Sel"
        enviadosGridView.Columns(contador).OptionsColumn.AllowEdit = True
        enviadosGridView.Columns(contador).OptionsColumn.AllowMove = False
        enviadosGridView.Columns(contador).Width = 20
        contador += 1


        enviadosGridView.Columns(contador).Caption = "Evento"
        enviadosGridView.Columns(contador).OptionsColumn.AllowEdit = False
        enviadosGridView.Columns(contador).OptionsColumn.AllowMove = False
        contador += 1


        enviadosGridView.Columns(contador).Caption = "Inicio Da Validade"
        enviadosGridView.Columns(contador).OptionsColumn.AllowEdit = False
        enviadosGridView.Columns(contador).OptionsColumn.AllowMove = False
        contador += 1

        enviadosGridView.Columns(contador).Caption = "Operacao"
        enviadosGridView.Columns(contador).OptionsColumn.AllowEdit = False
        enviadosGridView.Columns(contador).OptionsColumn.AllowMove = False
        contador += 1

        enviadosGridView.Columns(contador).Caption = "Descricao"
        enviadosGridView.Columns(contador).OptionsColumn.AllowEdit = False
        enviadosGridView.Columns(contador).OptionsColumn.AllowMove = False
        contador += 1

        enviadosGridView.Columns(contador).Caption = "Status"
        enviadosGridView.Columns(contador).OptionsColumn.AllowEdit = False
        enviadosGridView.Columns(contador).OptionsColumn.AllowMove = False
        ' Status stays in the grid as data but is hidden from view.
        enviadosGridView.Columns(contador).Visible = False
        contador += 1

        enviadosGridView.Columns(contador).Caption = "IdESocial"
        enviadosGridView.Columns(contador).OptionsColumn.AllowEdit = False
        enviadosGridView.Columns(contador).OptionsColumn.AllowMove = False
        contador += 1

        enviadosGridView.Columns(contador).Caption = "Protocolo"
        enviadosGridView.Columns(contador).OptionsColumn.AllowEdit = False
        enviadosGridView.Columns(contador).OptionsColumn.AllowMove = False
        contador += 1

        enviadosGridView.Columns(contador).Caption = "Número do Recibo"
        enviadosGridView.Columns(contador).OptionsColumn.AllowEdit = False
        enviadosGridView.Columns(contador).OptionsColumn.AllowMove = False


        ' Adds an unbound column named "TradeButton" after the nine generated ones. The text
        ' editor is disabled so the cell acts only as a button, and ShowAlways draws that button
        ' on every row, not just the focused one.
        Dim TradeButoncolu As GridColumn = enviadosGridView.Columns.AddVisible("TradeButton", "XML")
        TradeButoncolu.Width = 35
        repositorioEnviados.TextEditStyle = TextEditStyles.DisableTextEditor
        enviadosGridControl.RepositoryItems.Add(repositorioEnviados)
        TradeButoncolu.ColumnEdit = repositorioEnviados
        TradeButoncolu.ShowButtonMode = ShowButtonModeEnum.ShowAlways

        ' BeginSort and EndSort batch both sort changes into one re-sort. Finally ensures EndSort
        ' runs even if a column lookup by name fails. Rows end up ordered by event name
        ' descending, then by id descending within the same event.
        enviadosGridView.BeginSort()
        Try

            enviadosGridView.ClearSorting()
            enviadosGridView.Columns("Evento").SortOrder = ColumnSortOrder.Descending
            enviadosGridView.Columns("IdESocial").SortOrder = ColumnSortOrder.Descending

        Finally
            enviadosGridView.EndSort()
        End Try

        ' The "Conferencia" button column is added only when the selected event name is one of
        ' these six codes. The empty Catch lets the grid load without that column if adding it
        ' fails.
        If NomeEventoSelecionado = "S5001" Or NomeEventoSelecionado = "S5002" Or NomeEventoSelecionado = "S5003" Or NomeEventoSelecionado = "S5011" Or NomeEventoSelecionado = "S5012" Or NomeEventoSelecionado = "S5013" Then
            Try
                Dim compararButtoncolu As GridColumn = enviadosGridView.Columns.AddVisible("compararButton", "Conferencia")
                repositorioEnviados3.TextEditStyle = TextEditStyles.DisableTextEditor
                compararButtoncolu.Width = 35
                enviadosGridControl.RepositoryItems.Add(repositorioEnviados3)
                compararButtoncolu.ColumnEdit = repositorioEnviados3
                compararButtoncolu.ShowButtonMode = ShowButtonModeEnum.ShowAlways
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Keeps only events whose return type is not SUCCESS and maps each one into a row. Example: an
    ''' event with idTipoRetorno REJEITADOS and IDOperacao 4 gives Operacao "Exclusão" and Status
    ''' "Rejeitado". An operation or return code with no matching branch leaves that property at its
    ''' default. An empty input list gives an empty result.
    ''' </summary>
    Public Function MONTA_SITUACAO_GRID(lista As List(Of Evento)) As List(Of SituacaoGrid)

        Dim listaenviados As New List(Of SituacaoGrid)
        For count As Integer = 0 To lista.Count - 1

            If lista(count).idTipoRetorno <> TipoRetorno.SUCESSO Then

                Dim obj As New SituacaoGrid

                obj.Evento = lista(count).Nome
                If lista(count).IDOperacao = OperacaoEvento.INCLUSAO Then
                    obj.Operacao = "Inclusão"
                End If

                If lista(count).IDOperacao = OperacaoEvento.ALTERACAO Then
                    obj.Operacao = "Alteração"
                End If

                ' Codes 3 and 4 are compared as literal numbers, while codes 1 and 2 use the
                ' OperacaoEvento names.
                If lista(count).IDOperacao = 3 Then
                    obj.Operacao = "Retificação"
                End If

                If lista(count).IDOperacao = 4 Then
                    obj.Operacao = "Exclusão"
                End If

                If lista(count).idTipoRetorno = TipoRetorno.SUCESSO Then
                    obj.Status = "Enviado com Sucesso"
                End If

                If lista(count).idTipoRetorno = TipoRetorno.REJEITADOS Then
                    obj.Status = "Rejeitado"
                End If

                If lista(count).idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                    obj.Status = "Aguardando Processamento"
                End If

                If lista(count).idTipoRetorno = TipoRetorno.NAO_GERADO Then
                    obj.Status = "Aguardando Envio"
                End If

                ' The row property is IDSocial, and the sort below looks the column up by that
                ' exact name.
                obj.IDSocial = lista(count).Id
                obj.Protocolo = lista(count).Protocolo
                obj.Descricao = lista(count).Observacao
                listaenviados.Add(obj)
            End If
        Next
        Return listaenviados
    End Function

    ''' <summary>
    ''' Uses the whole eventoList, not a per-event query. The filtering is done in
    ''' MONTA_SITUACAO_GRID.
    ''' </summary>
    Private Sub CarregaGridSemSucesso()

        Me.situacaoGridView.Columns.Clear()

        Me.situacaoGridControl.DataSource = Nothing
        Me.situacaoGridControl.RefreshDataSource()
        Me.situacaoGridView.RefreshData()

        Dim lista = MONTA_SITUACAO_GRID(Me.eventoList)
        situacaoGridControl.DataSource = lista

        situacaoGridView.OptionsFind.ClearFindOnClose = True
        situacaoGridView.OptionsView.ColumnAutoWidth = True

        ' i starts at -1 and is incremented before each block, so the first block uses index 0.
        ' Seven generated columns (0 to 6) are expected, in the order Sel, Evento, Operacao,
        ' Descricao, Status, IDSocial, Protocolo.
        Dim i = -1

        i = i + 1
        situacaoGridView.Columns(i).Caption = "Sel"
        situacaoGridView.Columns(i).Width = 5
        situacaoGridView.Columns(i).OptionsColumn.AllowEdit = True
        situacaoGridView.Columns(i).OptionsColumn.AllowMove = False

        i = i + 1
        situacaoGridView.Columns(i).Caption = "Evento"
        situacaoGridView.Columns(i).Width = 30
        situacaoGridView.Columns(i).OptionsColumn.AllowEdit = False
        situacaoGridView.Columns(i).OptionsColumn.AllowMove = False

        i = i + 1
        situacaoGridView.Columns(i).Caption = "Operacao"
        situacaoGridView.Columns(i).Width = 30
        situacaoGridView.Columns(i).OptionsColumn.AllowEdit = False
        situacaoGridView.Columns(i).OptionsColumn.AllowMove = False

        i = i + 1
        situacaoGridView.Columns(i).Caption = "Descricao"
        situacaoGridView.Columns(i).Width = 120
        situacaoGridView.Columns(i).OptionsColumn.AllowEdit = False
        situacaoGridView.Columns(i).OptionsColumn.AllowMove = False


        i = i + 1
        situacaoGridView.Columns(i).Caption = "Status"
        situacaoGridView.Columns(i).Width = 80
        situacaoGridView.Columns(i).OptionsColumn.AllowEdit = False
        situacaoGridView.Columns(i).OptionsColumn.AllowMove = False

        i = i + 1
        situacaoGridView.Columns(i).Caption = "IDSocial"
        situacaoGridView.Columns(i).Width = 30
        situacaoGridView.Columns(i).OptionsColumn.AllowEdit = False
        situacaoGridView.Columns(i).OptionsColumn.AllowMove = False

        i = i + 1
        situacaoGridView.Columns(i).Caption = "Protocolo"
        situacaoGridView.Columns(i).Width = 30
        situacaoGridView.Columns(i).OptionsColumn.AllowEdit = False
        situacaoGridView.Columns(i).OptionsColumn.AllowMove = False

        ' Same XML button column as in the success grid, but backed by its own repository item,
        ' repositorioEnviados2.
        Dim TradeButoncolu As GridColumn = situacaoGridView.Columns.AddVisible("TradeButton", "XML")
        repositorioEnviados2.TextEditStyle = TextEditStyles.DisableTextEditor
        TradeButoncolu.Width = 35
        situacaoGridControl.RepositoryItems.Add(repositorioEnviados2)
        TradeButoncolu.ColumnEdit = repositorioEnviados2
        TradeButoncolu.ShowButtonMode = ShowButtonModeEnum.ShowAlways

        ' Same batched two-key descending sort as the success grid. The key here is "IDSocial",
        ' matching this row type's property name.
        situacaoGridView.BeginSort()
        Try

            situacaoGridView.ClearSorting()
            situacaoGridView.Columns("Evento").SortOrder = ColumnSortOrder.Descending
            situacaoGridView.Columns("IDSocial").SortOrder = ColumnSortOrder.Descending

        Finally
            situacaoGridView.EndSort()
        End Try

    End Sub

    ''' <summary>
    ''' Disables the form and shows the wait form, then calls DoEvents so it paints before
    ''' validation starts. Each event is checked against the schema through VerificaXml, and an
    ''' empty ValidacaoXsd string means no errors. The Finally block restores the form and closes
    ''' the wait form even when an exception occurs.
    ''' </summary>
    Private Sub ValidarXMLButton_Click(sender As Object, e As EventArgs)
        Me.Enabled = False
        Try

        SplashScreenManager.ShowForm(GetType(AguardeWaitForm), True, True)
        Application.DoEvents()

        ' flagAux keeps its default of 0 when eventoList is empty, so the transmit button is not
        ' enabled in that case.
        Dim flagAux As Integer

        For Each eventoAtual As Evento In eventoList

            Dim msgErroNoXML As ValidacaoXsd = New Utils().VerificaXml(eventoAtual)

            Dim xmlFormatado As String = New Utils().XmlBeautifier(eventoAtual.Xml)

            ' The text box is overwritten on each pass, so it ends up showing the last event
            ' processed. If the beautifier returns an empty string, the raw XML is shown instead.
            If Not IsNothing(eventoAtual.Xml) Then
                If xmlFormatado = "" Then
                    xmlTextBox.Text = eventoAtual.Xml.ToString
                Else
                    xmlTextBox.Text = xmlFormatado
                End If
            End If

            If msgErroNoXML.ToString = "" Then
                flagAux = 1
            End If

            ' On the first event with schema errors, the log of every event in the list is
            ' removed, not just the failing one. The errors are then written to erroTextBox and
            ' the error panel is shown. Exit Sub skips the remaining events, and the Finally block
            ' still runs afterwards.
            If msgErroNoXML.ToString <> "" Then


                For Each eventoRemover As Evento In eventoList
                    Dim ini As New InitiationBusiness
                    ini.RemoveLOG(eventoRemover)
                Next

                Utils.MsgBox10(eventoAtual.Nome.ToUpper + " - A estrutura do arquivo XML está em desconformidade com o esquema XSD!", "Confira a lista de erros e gere novamente os arquivos", MsgBoxStyle.OkCancel)

                erroTextBox.Text = "Erros encontrados no evento " + eventoAtual.Nome.ToUpper + " - " + eventoAtual.Descricao.ToString + vbCrLf + msgErroNoXML.ToString


                Me.exibirErro(True)


                Cursor.Current = System.Windows.Forms.Cursors.Arrow

                flagAux = 0
                Application.DoEvents()
                SplashScreenManager.CloseForm(False, True)
                Me.Enabled = True
                Exit Sub

            End If

        Next

        ' This is reached only when no event failed, because a failure exits early. Transmission
        ' is therefore enabled only after every event passes.
        If flagAux = 1 Then
            transmitirButton.Enabled = True
        End If

        Finally
        Application.DoEvents()
        SplashScreenManager.CloseForm(False, True)
        Me.Enabled = True
        End Try

    End Sub


End Class
