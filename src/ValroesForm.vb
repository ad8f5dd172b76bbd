' Edits one stored parameter record. Carregar reads it through ValorParametroBusiness.Item and
' fills the text boxes and check boxes. The save handler checks the fields in a fixed order,
' builds a ValorParametro with ID 1, passes it to Salvar, and reloads after a successful save.
' Date text boxes filter key presses through SoNumeros and ToDate, and each date picker writes its
' chosen date into its paired text box. Carregar and the save handler share values such as
' DataObrigatoriedadeFase1 to 4, DataAlteracao and Grupo.
Imports BraleLio.Business
Imports BraleLio.Global.Enumerador

Public Class ValroesForm


    ''' <summary>
    ''' Handles the phase 1 date box. A zero from SoNumeros marks the key as rejected, and setting
    ''' e.Handled keeps it out of the box. ToDate is still called with the sender and the code, even
    ''' when that code is zero.
    ''' </summary>
    Private Sub dataTextBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles dataObrigatoriedadeFase1TextBox.KeyPress
        Dim ch As Short = Asc(e.KeyChar)

        ch = SoNumeros(ch)
        If ch = 0 Then
            e.Handled = True
        End If
        ToDate(sender, ch)
    End Sub

    ''' <summary>
    ''' Uses the same digit filter as the date boxes but does not call ToDate, so the group stays
    ''' plain digits.
    ''' </summary>
    Private Sub grupoTextBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles grupoTextBox.KeyPress
        Dim ch As Short = Asc(e.KeyChar)

        ch = SoNumeros(ch)
        If ch = 0 Then
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Phase 2 handler. It repeats the phase 1 pattern of filtering the key and then passing it to
    ''' ToDate.
    ''' </summary>
    Private Sub dataObrigatoriedadeFase2TextBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles dataObrigatoriedadeFase2TextBox.KeyPress
        Dim ch As Short = Asc(e.KeyChar)

        ch = SoNumeros(ch)
        If ch = 0 Then
            e.Handled = True
        End If
        ToDate(sender, ch)
    End Sub

    ''' <summary>
    ''' Phase 3 handler, with the same filter and ToDate call.
    ''' </summary>
    Private Sub dataObrigatoriedadeFase3TextBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles dataObrigatoriedadeFase3TextBox.KeyPress
        Dim ch As Short = Asc(e.KeyChar)

        ch = SoNumeros(ch)
        If ch = 0 Then
            e.Handled = True
        End If
        ToDate(sender, ch)
    End Sub

    ''' <summary>
    ''' Phase 4 handler, with the same filter and ToDate call.
    ''' </summary>
    Private Sub dataObrigatoriedadeFase4TextBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles dataObrigatoriedadeFase4TextBox.KeyPress
        Dim ch As Short = Asc(e.KeyChar)

        ch = SoNumeros(ch)
        If ch = 0 Then
            e.Handled = True
        End If
        ToDate(sender, ch)
    End Sub

    ''' <summary>
    ''' Overwrites whatever was typed in the phase 1 box. In a .NET custom format the "/" is the
    ''' current culture's date separator, so the text can show another separator on some cultures.
    ''' </summary>
    Private Sub dataObrigatoriedadeFase1DateTimePicker_ValueChanged(sender As Object, e As EventArgs) Handles dataObrigatoriedadeFase1DateTimePicker.ValueChanged

        Dim selectedDate As Date = dataObrigatoriedadeFase1DateTimePicker.Value
        dataObrigatoriedadeFase1TextBox.Text = selectedDate.ToString("dd/MM/yyyy")

    End Sub

    Private Sub dataObrigatoriedadeFase2DateTimePicker_ValueChanged(sender As Object, e As EventArgs) Handles dataObrigatoriedadeFase2DateTimePicker.ValueChanged
        Dim selectedDate As Date = dataObrigatoriedadeFase2DateTimePicker.Value
        dataObrigatoriedadeFase2TextBox.Text = selectedDate.ToString("dd/MM/yyyy")
    End Sub

    Private Sub dataObrigatoriedadeFase3DateTimePicker_ValueChanged(sender As Object, e As EventArgs) Handles dataObrigatoriedadeFase3DateTimePicker.ValueChanged
        Dim selectedDate As Date = dataObrigatoriedadeFase3DateTimePicker.Value
        dataObrigatoriedadeFase3TextBox.Text = selectedDate.ToString("dd/MM/yyyy")
    End Sub

    Private Sub dataObrigatoriedadeFase4DateTimePicker_ValueChanged(sender As Object, e As EventArgs) Handles dataObrigatoriedadeFase4DateTimePicker.ValueChanged
        Dim selectedDate As Date = dataObrigatoriedadeFase4DateTimePicker.Value
        dataObrigatoriedadeFase4TextBox.Text = selectedDate.ToString("dd/MM/yyyy")
    End Sub

    ''' <summary>
    ''' Loads the stored record before the user edits anything, so the save handler starts from
    ''' saved values.
    ''' </summary>
    Private Sub ValroesForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Carregar()

    End Sub

    ''' <summary>
    ''' Checks run in order: phases 1 to 4, group, import date, then the alteration date when its
    ''' check box is on. The first empty field shows a message and returns, so nothing is saved.
    ''' Most checks also move focus to the field, but the import date check does not. The phase and
    ''' import dates are only checked for being non-empty, not parsed.
    ''' </summary>
    Private Sub BarButtonItem1_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles salvarBarButtonItem.ItemClick

        If String.IsNullOrEmpty(dataObrigatoriedadeFase1TextBox.Text) Then
            MessageBox.Show("Digite a data para a fase 1", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            dataObrigatoriedadeFase1TextBox.Focus()
            Return
        End If

        If String.IsNullOrEmpty(dataObrigatoriedadeFase2TextBox.Text) Then
            MessageBox.Show("Digite a data para a fase 2", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            dataObrigatoriedadeFase2TextBox.Focus()
            Return
        End If

        If String.IsNullOrEmpty(dataObrigatoriedadeFase3TextBox.Text) Then
            MessageBox.Show("Digite a data para a fase 3", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            dataObrigatoriedadeFase3TextBox.Focus()
            Return
        End If

        If String.IsNullOrEmpty(dataObrigatoriedadeFase4TextBox.Text) Then
            MessageBox.Show("Digite a data para a fase 4", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            dataObrigatoriedadeFase4TextBox.Focus()
            Return
        End If

        If String.IsNullOrEmpty(grupoTextBox.Text) Then
            MessageBox.Show("Digite o grupo", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            grupoTextBox.Focus()
            Return
        End If

        If String.IsNullOrEmpty(dataImportacaoTextBox.Text) Then
            MessageBox.Show("Digite a data de Importacao", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The alteration date is required and must parse only while the check box is checked.
        ' Date.TryParse uses the current culture.
        If dataAlteracaoCheckBox.Checked Then
            If String.IsNullOrEmpty(dataAlteracaoTextBox.Text) Then
                MessageBox.Show("A data de Alteracao é Obrigatoria", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                dataAlteracaoTextBox.Focus()
                Return
            End If
            Dim dataAlteracaoValida As Date
            If Not Date.TryParse(dataAlteracaoTextBox.Text, dataAlteracaoValida) Then
                MessageBox.Show("A data de Alteracao é invalida", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                dataAlteracaoTextBox.Focus()
                Return
            End If

        End If


        ' The record is always saved with ID 1. Carregar reads it back with Item(), which takes no
        ' ID argument.
        Dim valor As New ValorParametro
        valor.ID = 1
        ' Dates are passed on as the text shown in the boxes, not as parsed Date values.
        valor.dataObrigatoriedade1 = dataObrigatoriedadeFase1TextBox.Text
        valor.dataObrigatoriedade2 = dataObrigatoriedadeFase2TextBox.Text
        valor.dataObrigatoriedade3 = dataObrigatoriedadeFase3TextBox.Text
        valor.dataObrigatoriedade4 = dataObrigatoriedadeFase4TextBox.Text
        valor.possuiLiquido = possuiLiquidoCheckBox.Checked
        valor.grupo = grupoTextBox.Text
        valor.dataImportacao = dataImportacaoTextBox.Text
        valor.possuiAlteracaoData = dataAlteracaoCheckBox.Checked
        valor.geraPeriodoAquisitivoInicial = periodoAquisitivoInicialCheckBox.Checked
        valor.geraPeriodoAquisitivoFinal = periodoAquisitivoFinalCheckBox.Checked
        ' When the box is unchecked, dataAlteracao is not assigned here, and only
        ' possuiAlteracaoData tells the stored record that there is no alteration date.
        If dataAlteracaoCheckBox.Checked Then
            ' Convert.ToDateTime parses with the current culture. The checks above have already
            ' confirmed that the text parses as a date.
            valor.dataAlteracao = Convert.ToDateTime(dataAlteracaoTextBox.Text)
            ' Updates the shared DataAlteracao right away, before Salvar runs, so it matches the
            ' value being saved.
            DataAlteracao = valor.dataAlteracao
        End If


        Dim parametroBusiness As New Business.ValorParametroBusiness
        ' The result of Salvar picks the message and decides whether the form reloads.
        Dim salvou = parametroBusiness.Salvar(valor)
        If salvou Then
            MessageBox.Show("Valores Salvo com sucesso", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("Erro ao gravar", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        ' This reloads only when the save succeeded. After a failed save, the values typed by
        ' the user stay in the form.
        If salvou Then
            Carregar()
        End If
    End Sub

    ''' <summary>
    ''' Copies the record into the shared values first and then fills the text boxes from them. That
    ''' order is why the phase boxes and the group box show the shared values, not the record fields
    ''' directly.
    ''' </summary>
    Private Function Carregar()
        Dim parametroBusiness As New Business.ValorParametroBusiness
        Dim valor = parametroBusiness.Item()
        DataObrigatoriedadeFase1 = valor.dataObrigatoriedade1
        DataObrigatoriedadeFase2 = valor.dataObrigatoriedade2
        DataObrigatoriedadeFase3 = valor.dataObrigatoriedade3
        DataObrigatoriedadeFase4 = valor.dataObrigatoriedade4
        possuiAlteracaoData = valor.possuiAlteracaoData
        ' When possuiAlteracaoData is false, DataAlteracao keeps its previous value. The
        ' alteration check box and its text box are not changed here.
        If possuiAlteracaoData Then
            DataAlteracao = valor.dataAlteracao
        End If

        ' A Nothing import date leaves the current text in the box instead of clearing it.
        If Not IsNothing(valor.dataImportacao) Then
            dataImportacaoTextBox.Text = valor.dataImportacao
        End If

        Grupo = valor.grupo
        dataObrigatoriedadeFase1TextBox.Text = DataObrigatoriedadeFase1
        dataObrigatoriedadeFase2TextBox.Text = DataObrigatoriedadeFase2
        dataObrigatoriedadeFase3TextBox.Text = DataObrigatoriedadeFase3
        dataObrigatoriedadeFase4TextBox.Text = DataObrigatoriedadeFase4
        grupoTextBox.Text = Grupo
        ' The environment type comes from TipoAmbiente.Value. It is not part of the ValorParametro
        ' that the save handler builds.
        tipoAmbienteTextBox.Text = TipoAmbiente.Value
        periodoAquisitivoInicialCheckBox.Checked = valor.geraPeriodoAquisitivoInicial
        periodoAquisitivoFinalCheckBox.Checked = valor.geraPeriodoAquisitivoFinal

        ' The check box is updated only when possuiLiquido is not Nothing. Otherwise it keeps its
        ' current state.
        If Not IsNothing(valor.possuiLiquido) Then
            possuiLiquidoCheckBox.Checked = valor.possuiLiquido
        End If

    End Function

    ''' <summary>
    ''' Reloads the stored record and overwrites any unsaved edits in the filled fields.
    ''' </summary>
    Private Sub BarButtonItem2_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BarButtonItem2.ItemClick
        Carregar()
    End Sub
    ''' <summary>
    ''' Accepts digits through SoNumeros only. It makes no ToDate call.
    ''' </summary>
    Private Sub tipoAmbienteTextBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles tipoAmbienteTextBox.KeyPress
        Dim ch As Short = Asc(e.KeyChar)

        ch = SoNumeros(ch)
        If ch = 0 Then
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Writes the picked import date into dataImportacaoTextBox, whose text is saved as is.
    ''' </summary>
    Private Sub dataImportacaoDateTimePicker_ValueChanged(sender As Object, e As EventArgs) Handles dataImportacaoDateTimePicker.ValueChanged
        Dim selectedDate As Date = dataImportacaoDateTimePicker.Value
        dataImportacaoTextBox.Text = selectedDate.ToString("dd/MM/yyyy")

    End Sub

    ''' <summary>
    ''' Uses the same filter and ToDate path as the phase date boxes.
    ''' </summary>
    Private Sub dataImportacaoTextBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles dataImportacaoTextBox.KeyPress
        Dim ch As Short = Asc(e.KeyChar)

        ch = SoNumeros(ch)
        If ch = 0 Then
            e.Handled = True
        End If
        ToDate(sender, ch)
    End Sub

    ''' <summary>
    ''' Show opens the form modelessly, so this form stays usable while it is open.
    ''' </summary>
    Private Sub alteracaoXmlBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles alteracaoXmlBarButtonItem.ItemClick
        Dim form As New AlteracaoInformacaoForm()
        form.Show()
    End Sub

    ''' <summary>
    ''' Uses the same filter and ToDate path for the alteration date.
    ''' </summary>
    Private Sub dataAlteracaoTextBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles dataAlteracaoTextBox.KeyPress
        Dim ch As Short = Asc(e.KeyChar)

        ch = SoNumeros(ch)
        If ch = 0 Then
            e.Handled = True
        End If
        ToDate(sender, ch)

    End Sub

    ''' <summary>
    ''' Unchecking clears and disables the date box, so no stale date is left behind. Checking only
    ''' enables the box, which stays empty until a date is typed, and the save handler then requires
    ''' one.
    ''' </summary>
    Private Sub dataAlteracaoCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles dataAlteracaoCheckBox.CheckedChanged
        If dataAlteracaoCheckBox.Checked = False Then
            dataAlteracaoTextBox.Text = ""
            dataAlteracaoTextBox.Enabled = False
        Else
            dataAlteracaoTextBox.Enabled = True
        End If
    End Sub
End Class
