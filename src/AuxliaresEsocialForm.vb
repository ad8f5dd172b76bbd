''' <summary>
''' Loads a list of deadlines into a grid when the form opens, and handles toolbar buttons that
''' either open a web page through Process.Start or open another form. CarregaGridPrazo takes the
''' rows from PrazosBusiness.Get and sets captions and widths on the grid columns by their position.
''' Forms opened with ShowDialog block this form until closed and are then disposed. Forms opened
''' with Show stay open beside it and are not disposed here. CarregaGridPrazo is public, so it can
''' be called again to reload the grid.
''' </summary>
Public Class AuxliaresEsocialForm

    Private Sub PrazoEsocialForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CarregaGridPrazo()
    End Sub
    Public Sub CarregaGridPrazo()

        Try

            ' Clearing the columns and the data source first makes the grid build its columns
            ' again from the new data. The index-based setup below relies on those columns
            ' appearing in the field order of the returned data.
            prazoGridView.Columns.Clear()

            prazoGridControl.DataSource = Nothing
            prazoGridControl.RefreshDataSource()
            prazoGridView.RefreshData()

            Dim PrazosBO As New PrazosBusiness

            prazoGridControl.DataSource = PrazosBO.Get

            prazoGridView.OptionsFind.ClearFindOnClose = True
            prazoGridView.OptionsView.ColumnAutoWidth = True

            ' i starts at -1 so each block's increment moves to the next index: 0 is ID, 1 Evento,
            ' 2 Descricao and 3 Prazo. If the data has fewer than four columns, Columns.Item
            ' throws. Any columns past index 3 keep their defaults.
            Dim i As Integer = -1

            i += 1 'ID
            prazoGridView.Columns.Item(i).Caption = "ID"
            prazoGridView.Columns.Item(i).Width = 20
            prazoGridView.Columns.Item(i).OptionsColumn.AllowEdit = False
            prazoGridView.Columns.Item(i).OptionsColumn.AllowMove = False
            ' The ID stays in the grid's data but is hidden from the user.
            prazoGridView.Columns.Item(i).Visible = False

            i += 1 'Evento
            prazoGridView.Columns.Item(i).Caption = "Evento"
            prazoGridView.Columns.Item(i).Width = 30
            prazoGridView.Columns.Item(i).OptionsColumn.AllowEdit = False
            prazoGridView.Columns.Item(i).OptionsColumn.AllowMove = False


            i += 1 'Descricao
            prazoGridView.Columns.Item(i).Caption = "Descricao"
            prazoGridView.Columns.Item(i).Width = 150
            prazoGridView.Columns.Item(i).OptionsColumn.AllowEdit = False
            prazoGridView.Columns.Item(i).OptionsColumn.AllowMove = False

            i += 1 'Prazo
            prazoGridView.Columns.Item(i).Caption = "Prazo"
            prazoGridView.Columns.Item(i).Width = 150
            prazoGridView.Columns.Item(i).OptionsColumn.AllowEdit = False
            prazoGridView.Columns.Item(i).OptionsColumn.AllowMove = False


        Catch ex As Exception
            ' Any failure, including missing columns, shows the full exception text. The grid is
            ' left in whatever state it had reached.
            MsgBox(ex.ToString)
        End Try

    End Sub

    Private Sub consultaCpfBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles consultaCpfBarButtonItem.ItemClick
        ' An error from Process.Start is not caught in this handler.
        Process.Start("https://servicos.receita.fazenda.gov.br/servicos/cpf/consultasituacao/consultapublica.asp")
    End Sub

    Private Sub consultaCnpjBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles consultaCnpjBarButtonItem.ItemClick
        Process.Start("https://servicos.receita.fazenda.gov.br/servicos/cnpjreva/cnpjreva_solicitacao.asp")
    End Sub

    Private Sub documentacaoEsocialBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles documentacaoEsocialBarButtonItem.ItemClick
        Process.Start("https://www.gov.br/esocial/pt-br/documentacao-tecnica/leiautes-esocial-html/index.html")
    End Sub

    Private Sub valoresBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles valoresBarButtonItem.ItemClick
        Dim f As New ValroesForm
        f.ShowDialog()
        ' Dispose is called explicitly because a form shown with ShowDialog is not disposed when
        ' it closes.
        f.Dispose()
    End Sub

    Private Sub siteBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles siteBarButtonItem.ItemClick
        Process.Start("https://www.gov.br/esocial/pt-br")
    End Sub

    Private Sub importarXmlBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles importarXmlBarButtonItem.ItemClick

        Dim f As New ImportaXmlForm
        f.ShowDialog()
        f.Dispose()

    End Sub

    Private Sub relatoriosBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles relatoriosBarButtonItem.ItemClick

        Dim f As New RelatoriosConferenciaForm
        ' The form opens non-modally. Each click creates a new instance, so several can be open at
        ' once.
        f.Show()

    End Sub

    Private Sub consultaProtocoloBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles consultaProtocoloBarButtonItem.ItemClick

        Dim f As New ConsultaProtocoloForm
        f.Show()

    End Sub

    Private Sub deparaBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles deparaBarButtonItem.ItemClick

        Dim f As New ConversaoMatriculaForm
        f.Show()

    End Sub
End Class
