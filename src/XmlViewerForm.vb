' Shows two XML documents in the viewer controls WebBrowser1 and WebBrowser2, and exports both as
' one ZIP archive. On export, the text of each viewer is paired with a Tipo code and written by
' Utils as a timestamped XML file in the folder of the ZIP path the user picks. The files written
' successfully are then zipped to that path. The user sees a result message and can open the
' folder in Explorer. When the form closes, both viewers are cleared.
Imports System.IO
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports DevExpress.XtraEditors
Imports MySql.Data.MySqlClient
Imports XmlRender

Public Class XmlViewerForm
    Private Sub exportarBarButtonItem_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles exportarBarButtonItem.ItemClick

        ' Tipo 1 marks the first viewer's XML and Tipo 2 the second; the loop below uses Tipo to
        ' pick the file prefix, and Caminho here carries XML text rather than a path.
        Dim exportacaoXmlList As New List(Of ExportacaoXml)
        Dim exportacaoXml As New ExportacaoXml
        exportacaoXml.Tipo = 1
        exportacaoXml.Caminho = WebBrowser1.XmlText
        exportacaoXmlList.Add(exportacaoXml)
        exportacaoXml = New ExportacaoXml
        exportacaoXml.Tipo = 2
        exportacaoXml.Caminho = WebBrowser2.XmlText
        exportacaoXmlList.Add(exportacaoXml)

        Dim util As New Utils
        Dim arquivoCaminhos As New List(Of String)
        With exportarSaveFileDialog
            .Title = "Salvar Arquivo ZIP"
            .Filter = "ZIP File|*.ZIP"
            .FilterIndex = 0
            .DefaultExt = ".ZIP"
            .InitialDirectory = ("C:\")
            .RestoreDirectory = True
        End With

        Dim saveFormResult As DialogResult = exportarSaveFileDialog.ShowDialog()
        If DialogResult.OK = saveFormResult Then

            If Not IsNothing(exportacaoXmlList) Then

                Dim caminhoArquivo = String.Empty
                For Each item As ExportacaoXml In exportacaoXmlList
                    ' Each XML file is written beside the chosen ZIP, in the same directory.
                    Dim diretorio As String = System.IO.Path.GetDirectoryName(exportarSaveFileDialog.FileName)
                    Dim nomeArquivo As String = ""
                    If item.Tipo = 1 Then
                        ' The hyphenated time format keeps colons out of the file name;
                        ' DateTime.Now is read separately for each item, so the two suffixes can
                        ' differ if a second passes between iterations.
                        nomeArquivo = diretorio & "\" & "Envio_" & DateTime.Now.ToString("yyyy-MM-dd HH-mm-ss") & ".xml"
                    End If
                    If item.Tipo = 2 Then
                        nomeArquivo = diretorio & "\" & "Recebimento_" & DateTime.Now.ToString("yyyy-MM-dd HH-mm-ss") & ".xml"
                    End If
                    caminhoArquivo = util.CriarArquivosXmlExportacao(item.Caminho, nomeArquivo)

                    ' An empty returned path means no file was created, and that item is left out
                    ' of the archive.
                    If Not String.IsNullOrEmpty(caminhoArquivo) Then
                        arquivoCaminhos.Add(caminhoArquivo)
                    End If
                Next
            End If

            ' arquivoCaminhos is instantiated above, so this check passes whenever the dialog
            ' returned OK.
            If Not IsNothing(arquivoCaminhos) Then
                Dim nomeArquivoZip As String = exportarSaveFileDialog.FileName.ToString
                ' The Boolean from ZiparArquivo alone decides between the success and error
                ' messages.
                Dim foiCriadoArquivoZip As Boolean = util.ZiparArquivo(arquivoCaminhos, nomeArquivoZip)

                If (foiCriadoArquivoZip) Then
                    MessageBox.Show("Arquivo Criado com Sucesso", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Dim dr = MessageBox.Show("Gostaria de Abrir o local do arquivo?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    Select Case dr
                        Case DialogResult.Yes
                            ''DIRETÓRIO DINÂMICO
                            Dim Caminho As String = Path.GetDirectoryName(exportarSaveFileDialog.FileName)
                            ' The folder is derived again from the dialog's FileName and passed to
                            ' explorer.exe as its argument.
                            System.Diagnostics.Process.Start("explorer.exe", Caminho)
                    End Select
                Else
                    MessageBox.Show("Erro ao criar o arquivo", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
        End If
    End Sub

    Private Sub XmlViewerForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub XmlViewerForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown

    End Sub

    ''' <summary>
    ''' Assigning new empty XmlDocuments clears both viewers as the form closes.
    ''' </summary>
    Private Sub XmlViewerForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Dim xmlDoc1 As New XmlDocument()
        WebBrowser1.XmlDocument = xmlDoc1
        Dim xmlDoc2 As New XmlDocument()
        WebBrowser2.XmlDocument = xmlDoc2
    End Sub
End Class
