Imports System.IO
Imports System.Xml
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors
Imports System.Security.AccessControl
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraBars
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Partial Public Class PrincipalForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' These Shared fields are not ReadOnly, so any code can reassign them, and every reader then
    ''' sees the new color.
    ''' </summary>
    Public Class HighlightColors
        Public Shared HC_NODE As Color = Color.MediumBlue
        Public Shared HC_STRING As Color = Color.DarkRed
        Public Shared HC_ATTRIBUTE As Color = Color.Red
        Public Shared HC_COMMENT As Color = Color.GreenYellow
        Public Shared HC_INNERTEXT As Color = Color.Black
    End Class

    Private Sub exportarErrosSimpleButton_Click(sender As Object, e As EventArgs) Handles exportarErrosSimpleButton.Click
        ' Commits the value still in the cell editor, such as a checkbox just ticked, to the bound
        ' row and then ends the edit of the current row, so the Selecione filter below sees it.
        situacaoGridView.PostEditor()
        situacaoGridView.UpdateCurrentRow()
        Dim lista As New List(Of SituacaoGrid)
        ' The grid must be bound to a List(Of SituacaoGrid), as RealimentaGridSituacao binds it.
        ' The list created on the line above is replaced at once.
        lista = situacaoGridControl.DataSource
        lista = lista.Where(Function(x) x.Selecione).ToList

        ' With no selected rows the method does nothing and shows no message.
        If lista.Count > 0 Then
            Dim exportaLog As New ExportaIncosistenciaLogBusiness
            ' The XML text is built before the dialog opens, so it is built even when the user
            ' cancels.
            Dim erros As String = exportaLog.BuscarXmlLog(lista)
            Me.exportaRejeitadosSaveFileDialog.Title = "Salvar Arquivo Erros"
            Me.exportaRejeitadosSaveFileDialog.Filter = "XML File|*.XML"
            Me.exportaRejeitadosSaveFileDialog.FilterIndex = 0
            Me.exportaRejeitadosSaveFileDialog.DefaultExt = ".XML"
            Me.exportaRejeitadosSaveFileDialog.InitialDirectory = "C:\"
            Me.exportaRejeitadosSaveFileDialog.RestoreDirectory = True

            Dim result As Windows.Forms.DialogResult = Me.exportaRejeitadosSaveFileDialog.ShowDialog()
            If DialogResult.OK = result Then
                Dim obj As New Utils
                Dim exportou As Boolean = obj.ExportaErrosValidacaoXml(erros, exportaRejeitadosSaveFileDialog.FileName)
                ' When ExportaErrosValidacaoXml returns False, no message is shown.
                If exportou Then
                    MessageBox.Show("Arquivo Criado com Sucesso", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Dim escolha As DialogResult = MessageBox.Show("Gostaria de Abrir o local do arquivo?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    If escolha = Windows.Forms.DialogResult.Yes Then
                        ' Opens Explorer on the folder that holds the chosen file, e.g.
                        ' C:\Temp\erros.XML gives C:\Temp.
                        Dim diretorio As String = System.IO.Path.GetDirectoryName(exportaRejeitadosSaveFileDialog.FileName)
                        Process.Start("explorer.exe", diretorio)
                    End If
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' Columns are cleared and the source is set to Nothing before rebinding so the grid
    ''' regenerates its columns from SituacaoGrid. The code below assumes the first seven of them
    ''' come in the order their captions name, so reordering the properties of SituacaoGrid shifts
    ''' every caption.
    ''' </summary>
    Private Sub RealimentaGridSituacao(lista As List(Of SituacaoGrid))
        Try
            situacaoGridView.Columns.Clear()
            situacaoGridControl.DataSource = Nothing
            situacaoGridControl.RefreshDataSource()
            situacaoGridView.RefreshData()
            situacaoGridControl.DataSource = lista
            situacaoGridView.OptionsFind.ClearFindOnClose = True
            situacaoGridView.OptionsView.ColumnAutoWidth = True

            ' Starting at -1 makes the first increment address column 0.
            Dim i As Integer = -1

            i += 1
            ' This is the only column left editable.
            situacaoGridView.Columns(i).Caption = "Sel"
            situacaoGridView.Columns(i).Width = 5
            situacaoGridView.Columns(i).OptionsColumn.AllowEdit = True
            situacaoGridView.Columns(i).OptionsColumn.AllowMove = False


            i += 1
            situacaoGridView.Columns(i).Caption = "Evento"
            situacaoGridView.Columns(i).Width = 30
            situacaoGridView.Columns(i).OptionsColumn.AllowEdit = False
            situacaoGridView.Columns(i).OptionsColumn.AllowMove = False

            i += 1
            situacaoGridView.Columns(i).Caption = "Operacao"
            situacaoGridView.Columns(i).Width = 30
            situacaoGridView.Columns(i).OptionsColumn.AllowEdit = False
            situacaoGridView.Columns(i).OptionsColumn.AllowMove = False

            i += 1
            situacaoGridView.Columns(i).Caption = "Descricao"
            situacaoGridView.Columns(i).Width = 120
            situacaoGridView.Columns(i).OptionsColumn.AllowEdit = False
            situacaoGridView.Columns(i).OptionsColumn.AllowMove = False

            i += 1
            situacaoGridView.Columns(i).Caption = "Status"
            situacaoGridView.Columns(i).Width = 80
            situacaoGridView.Columns(i).OptionsColumn.AllowEdit = False
            situacaoGridView.Columns(i).OptionsColumn.AllowMove = False

            i += 1
            situacaoGridView.Columns(i).Caption = "IDSocial"
            situacaoGridView.Columns(i).Width = 30
            situacaoGridView.Columns(i).OptionsColumn.AllowEdit = False
            situacaoGridView.Columns(i).OptionsColumn.AllowMove = False

            i += 1
            situacaoGridView.Columns(i).Caption = "Protocolo"
            situacaoGridView.Columns(i).Width = 30
            situacaoGridView.Columns(i).OptionsColumn.AllowEdit = False
            situacaoGridView.Columns(i).OptionsColumn.AllowMove = False

            ' This unbound column is added after the seven generated ones. HideTextEditor shows
            ' only the editor's buttons, and ShowAlways draws them on every row, not only the
            ' focused one.
            Dim botaoColuna As GridColumn = situacaoGridView.Columns.AddVisible("TradeButton", "XML")
            repositorioEnviados2.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.HideTextEditor
            botaoColuna.Width = 35
            situacaoGridControl.RepositoryItems.Add(repositorioEnviados2)
            botaoColuna.ColumnEdit = repositorioEnviados2
            botaoColuna.ShowButtonMode = DevExpress.XtraGrid.Views.Base.ShowButtonModeEnum.ShowAlways

            ' BeginSort and EndSort batch the sort changes into one re-sort. The Finally block
            ' runs EndSort even if a column lookup by field name fails. Rows are ordered by Evento
            ' descending, and ties are ordered by IDSocial descending.
            situacaoGridView.BeginSort()
            Try
                situacaoGridView.ClearSorting()
                situacaoGridView.Columns("Evento").SortOrder = DevExpress.Data.ColumnSortOrder.Descending
                situacaoGridView.Columns("IDSocial").SortOrder = DevExpress.Data.ColumnSortOrder.Descending
            Finally
                situacaoGridView.EndSort()
            End Try
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Hides the XML and error text boxes and shows the rich text box. xmlLabel's back color is set
    ''' twice, so it ends as WhiteSmoke.
    ''' </summary>
    Private Sub relacaoErroLabel_Click(sender As Object, e As EventArgs) Handles relacaoErroLabel.Click
        Me.xmlLabel.Cursor = Cursors.Arrow
        Me.xmlLabel.BackColor = Color.White

        Me.erroLabel.Cursor = Cursors.Hand
        Me.erroLabel.BackColor = Color.WhiteSmoke

        Me.xmlLabel.BackColor = Color.WhiteSmoke

        Me.xmlTextBox.Visible = False
        Me.xmlTextBox.BackColor = Color.WhiteSmoke

        Me.erroTextBox.Visible = False
        Me.erroTextBox.BackColor = Color.WhiteSmoke

        Me.relacaoErroLabel.BackColor = Color.White
        Me.relacaoErroRichTextBox.Visible = True
        Me.relacaoErroRichTextBox.BackColor = Color.White


    End Sub
End Class
