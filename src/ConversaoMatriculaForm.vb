''' <summary>
''' Maintains the deparaMatriculas table, which maps a registration number of the previous system
''' (text) to the payroll's registration number (int). Double-clicking a row loads it for editing;
''' "Novo" goes back to adding a new pair.
''' </summary>
Public Class ConversaoMatriculaForm

    ''' <summary>
    ''' id of the pair being edited; 0 while a new pair is being typed.
    ''' </summary>
    Private idSelecionado As Integer = 0

    ''' <summary>
    ''' The grid is filled once when the form opens. After that, only a save or delete that succeeds
    ''' reloads it, so rows added elsewhere appear only after one of those.
    ''' </summary>
    Private Sub ConversaoMatriculaForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CarregaGrid()
    End Sub

    Private Sub CarregaGrid()
        ' Clearing the columns before rebinding lets the grid build them again from the
        ' DeparaMatricula properties, so the captions below are set on fresh columns on every
        ' reload.
        deparaGridView.Columns.Clear()
        deparaGridControl.DataSource = New DeparaMatriculaBusiness().List()
        deparaGridControl.RefreshDataSource()
        deparaGridView.RefreshData()
        deparaGridView.OptionsView.ColumnAutoWidth = True

        ' Columns(name) gives Nothing for a column the grid did not create. A missing column
        ' therefore throws, which stops the captioning at that point, and the Catch leaves the
        ' remaining columns as the grid made them.
        Try
            deparaGridView.Columns("id").Visible = False
            deparaGridView.Columns("idMatriculaAnterior").Caption = "Matricula Anterior"
            deparaGridView.Columns("idMatriculaAnterior").OptionsColumn.AllowEdit = False
            deparaGridView.Columns("idMatriculaBW").Caption = "Matricula BW"
            deparaGridView.Columns("idMatriculaBW").OptionsColumn.AllowEdit = False
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Limpar()
        idSelecionado = 0
        matriculaAnteriorTextBox.Text = ""
        matriculaBWTextBox.Text = ""
        matriculaAnteriorTextBox.Focus()
    End Sub

    Private Sub novoBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles novoBarButtonItem.ItemClick
        Limpar()
    End Sub

    Private Sub deparaGridView_DoubleClick(sender As Object, e As EventArgs) Handles deparaGridView.DoubleClick
        Dim id = deparaGridView.GetFocusedRowCellValue("id")
        ' With no focused row, as on an empty grid, the value is Nothing, and both idSelecionado
        ' and the text boxes keep what they had.
        If IsNothing(id) Then Exit Sub
        idSelecionado = CInt(id)
        ' Appending an empty string turns a null cell into empty text, so the box is never
        ' assigned Nothing.
        matriculaAnteriorTextBox.Text = deparaGridView.GetFocusedRowCellValue("idMatriculaAnterior") & ""
        matriculaBWTextBox.Text = deparaGridView.GetFocusedRowCellValue("idMatriculaBW") & ""
    End Sub

    Private Sub salvarBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles salvarBarButtonItem.ItemClick
        If String.IsNullOrEmpty(matriculaAnteriorTextBox.Text.Trim) Then
            MessageBox.Show("Digite a matricula anterior", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            matriculaAnteriorTextBox.Focus()
            Return
        End If
        ' Only a whole number that fits in an Integer passes, so the CInt below cannot fail. For
        ' example, "0012" is saved as 12, while "12a" or "99999999999" is refused.
        If Not Integer.TryParse(matriculaBWTextBox.Text.Trim, Nothing) Then
            MessageBox.Show("Digite a matricula BW (somente números)", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            matriculaBWTextBox.Focus()
            Return
        End If

        Dim depara As New DeparaMatricula
        depara.id = idSelecionado
        depara.idMatriculaAnterior = matriculaAnteriorTextBox.Text.Trim
        depara.idMatriculaBW = CInt(matriculaBWTextBox.Text.Trim)

        Dim business As New DeparaMatriculaBusiness
        ' idSelecionado picks the call: 0 inserts a new pair, and any other value updates the row
        ' loaded by a double-click. When the call returns False, the typed values and the edit
        ' state stay as they are.
        Dim salvou = If(idSelecionado = 0, business.Insert(depara), business.Update(depara))
        If salvou Then
            Limpar()
            CarregaGrid()
        End If
    End Sub

    Private Sub excluirBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles excluirBarButtonItem.ItemClick
        ' The row removed is the focused one, which can differ from the pair loaded for editing.
        ' Limpar afterwards drops an edit state that may point at the deleted id.
        Dim id = deparaGridView.GetFocusedRowCellValue("id")
        If IsNothing(id) Then Exit Sub
        If MsgBox("Deseja realmente excluir este registro?", vbQuestion + vbYesNo) = vbNo Then Exit Sub

        If New DeparaMatriculaBusiness().Delete(CInt(id)) Then
            Limpar()
            CarregaGrid()
        End If
    End Sub
End Class
