Imports System.IO
Imports System.Xml

Public Class ImportaXmlForm

    ''' <summary>
    ''' Fills the type combo from parametrosBusiness.ListarTiposImportacao, showing each item's
    ''' Descricao and using its ID as the value; the import handler later reads the selected item
    ''' and its ID.
    ''' </summary>
    Private Sub ImportaXmlForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim listaTipo As New List(Of ParametrosS3000)
        Dim pbus As New parametrosBusiness
        listaTipo = pbus.ListarTiposImportacao
        tipoComboBox.DataSource = listaTipo
        tipoComboBox.DisplayMember = "Descricao"
        tipoComboBox.ValueMember = "ID"
    End Sub

    Private Sub ImportarBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ImportarBarButtonItem.ItemClick
        ' InputBox returns an empty string on Cancel or an empty entry, so either one ends the
        ' import before any file is touched.
        Dim senha As String = InputBox("Digite a senha", "BWFolhaPagamento")

        If String.IsNullOrEmpty(senha) Then Exit Sub
        ' The expected password changes every day: (day + month) * 9512, compared as text, so on 5
        ' March it is (5 + 3) * 9512 = 76096.
        Dim number = (Date.Now.Day + Date.Now.Month) * 9512

        If senha <> CStr(number) Then
            MsgBox("Senha inválida!", MsgBoxStyle.Information)
            Exit Sub
        End If

        Dim importa As New S3000
        Dim parametros = TryCast(tipoComboBox.SelectedItem, ParametrosS3000)
        ' The table name for the chosen type is looked up once and then passed to DeserializeXML
        ' for every selected file.
        Dim nomeTabela As String = New parametrosBusiness().GetNomeTabela(parametros.ID.ToString)
        Dim nomeCodigo As String = New parametrosBusiness().GetNomeCodigo(parametros.ID.ToString)
        With importarOpenFileDialog
            .Multiselect = True
            .Title = "Selecionar Arquivos"
            .InitialDirectory = "C:\"
            .Filter = "File (*.XML)|*.XML"
            .CheckFileExists = True
            .CheckPathExists = True
            .FilterIndex = 2
            .RestoreDirectory = True
            .ReadOnlyChecked = True
            .ShowReadOnly = True
            Dim result As DialogResult = importarOpenFileDialog.ShowDialog()

            If result = DialogResult.OK Then
                ' Each file is handled on its own. A general failure shows that file's name and
                ' message and moves on to the next file. A SecurityException shows the full
                ' details and ends the handler, so the closing message never appears.
                For Each entry As String In importarOpenFileDialog.FileNames
                    Try
                        Dim imp As New ImportaXmlBusiness
                        Dim xd1 As New XmlDocument()
                        ' With no resolver, external DTDs and entities are not fetched while the
                        ' document loads.
                        xd1.XmlResolver = Nothing
                        xd1.Load(entry)
                        ' The loaded document is written back into a string, so DeserializeXML
                        ' receives XML text rather than a file path.
                        Dim sw1 As New StringWriter()
                        Dim xtw1 As New XmlTextWriter(sw1)
                        xd1.WriteTo(xtw1)
                        Dim xmlstring1 = sw1.ToString()
                        imp.DeserializeXML(xmlstring1, nomeTabela)
                    Catch ex As System.Security.SecurityException
                        MsgBox(ex.ToString)
                        Exit Sub
                    Catch ex As Exception
                        MsgBox(entry & ": " & ex.Message, MsgBoxStyle.Exclamation)
                    End Try
                Next
                MessageBox.Show("Acabou", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End With

    End Sub


End Class
