''' <summary>
''' Edits the change-date parameter of ValoresParametros: while possuiAlteracaoData is set, the XML
''' of S2205, S2206, S2306, S2405 and S2416 carries DataAlteracao as its change date. Saving also
''' updates the [Shared] copies, so the next generation uses the new value without a restart.
''' </summary>
Public Class AlteracaoInformacaoForm

    Private Sub AlteracaoInformacaoForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim valor = New Business.ValorParametroBusiness().Item()
        If IsNothing(valor) Then Exit Sub
        possuiAlteracaoDataCheckBox.Checked = valor.possuiAlteracaoData
        If valor.dataAlteracao.HasValue Then dataAlteracaoDateTimePicker.Value = valor.dataAlteracao.Value
        dataAlteracaoDateTimePicker.Enabled = possuiAlteracaoDataCheckBox.Checked
    End Sub

    Private Sub possuiAlteracaoDataCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles possuiAlteracaoDataCheckBox.CheckedChanged
        dataAlteracaoDateTimePicker.Enabled = possuiAlteracaoDataCheckBox.Checked
    End Sub

    ''' <summary>
    ''' The stored row is read again and only the two change-date fields are replaced, so the other
    ''' parameters keep their stored values. As in ValroesForm, the date is written only while the
    ''' box is checked.
    ''' </summary>
    Private Sub salvarBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles salvarBarButtonItem.ItemClick
        Dim parametroBusiness As New Business.ValorParametroBusiness
        Dim valor = parametroBusiness.Item()
        If IsNothing(valor) Then Exit Sub

        valor.possuiAlteracaoData = possuiAlteracaoDataCheckBox.Checked
        If possuiAlteracaoDataCheckBox.Checked Then valor.dataAlteracao = dataAlteracaoDateTimePicker.Value.Date

        If parametroBusiness.Salvar(valor) Then
            [Shared].possuiAlteracaoData = valor.possuiAlteracaoData
            [Shared].DataAlteracao = valor.dataAlteracao
            MessageBox.Show("Valores Salvo com sucesso", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("Erro ao gravar", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub
End Class
