''' <summary>
''' Lists the certificates of the current user's "My" store. The chosen one is saved as the
''' "certificado" (Subject) and "Serial" (SerialNumber) settings, which Utils.GetCertificateBySubject
''' matches together; [Shared].Serial is set here as well, because callers reload only
''' [Shared].Certificado.
''' </summary>
Public Class CertificadoForm

    Private Sub CertificadoForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim lista As New List(Of Certificado)
        Dim store As New System.Security.Cryptography.X509Certificates.X509Store("My", System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
        Try
            store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)
            For Each cert As System.Security.Cryptography.X509Certificates.X509Certificate2 In store.Certificates
                lista.Add(New Certificado With {.Nome = cert.Subject, .Serial = cert.SerialNumber})
            Next
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            store.Close()
        End Try

        certificadoGridControl.DataSource = lista
        certificadoGridView.OptionsView.ColumnAutoWidth = True
        certificadoGridView.Columns("Nome").Caption = "Certificado"
        certificadoGridView.Columns("Nome").Width = 450
        certificadoGridView.Columns("Nome").OptionsColumn.AllowEdit = False
        certificadoGridView.Columns("Serial").Width = 150
        certificadoGridView.Columns("Serial").OptionsColumn.AllowEdit = False
    End Sub

    Private Sub selecionarSimpleButton_Click(sender As Object, e As EventArgs) Handles selecionarSimpleButton.Click, certificadoGridView.DoubleClick
        Dim nome = certificadoGridView.GetFocusedRowCellValue("Nome")
        If IsNothing(nome) Then Exit Sub

        Dim serial As String = certificadoGridView.GetFocusedRowCellValue("Serial").ToString
        SaveSetting("Folha", "Padrao", "certificado", nome.ToString)
        SaveSetting("Folha", "Padrao", "Serial", serial)
        [Shared].Serial = serial
        Me.Close()
    End Sub
End Class
