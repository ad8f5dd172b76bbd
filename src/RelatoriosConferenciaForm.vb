''' <summary>
''' Lists the conference report of the chosen totalizer event for the selected period
''' ([Shared].Ano/Mes) in a read-only grid.
''' </summary>
Public Class RelatoriosConferenciaForm

    Private Sub RelatoriosConferenciaForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim lista As List(Of RelatorioConferenciaComboBox) = New RelatorioConferenciaBusiness().ListaCombo()
        If IsNothing(lista) Then Exit Sub
        relatorioComboBox.DataSource = lista
        relatorioComboBox.ValueMember = "evento"
        relatorioComboBox.DisplayMember = "nome"
    End Sub

    ''' <summary>
    ''' S5001 is asked for every calculation type its report reads (monthly and admission 10-13 and
    ''' 40, 13th salary 20-22, termination 30-31). Type 99 is left out: its payroll query joins
    ''' tables it does not name, so asking for it would empty the whole report.
    ''' </summary>
    Private Sub gerarBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles gerarBarButtonItem.ItemClick
        If IsNothing(relatorioComboBox.SelectedValue) Then Exit Sub

        Cursor.Current = Cursors.WaitCursor
        Dim lista As Object = Nothing
        Select Case relatorioComboBox.SelectedValue.ToString
            Case "S5001"
                lista = New S5001Business().ListaRelatorioConferencia(New List(Of Integer) From {10, 11, 12, 13, 20, 21, 22, 30, 31, 40})
            Case "S5002"
                lista = New S5002Business().ListaRelatorioConferencia()
            Case "S5003"
                lista = New S5003Business().ListaRelatorioConferencia()
            Case "S5011"
                lista = New S5011Business().GeraRelatorioValores()
            Case "S5012"
                lista = New S5012Business().ListRelatorio()
            Case "S5013"
                lista = New S5013Business().ListRelatorio()
        End Select

        relatorioGridView.Columns.Clear()
        relatorioGridControl.DataSource = lista
        relatorioGridControl.RefreshDataSource()
        relatorioGridView.RefreshData()
        relatorioGridView.BestFitColumns()
        Cursor.Current = Cursors.Arrow
    End Sub
End Class
