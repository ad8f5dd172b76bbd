Imports System.IO
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors
Partial Public Class PrincipalForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The WithEvents fields are what the Handles clauses below attach to, so dropping WithEvents
    ''' from any of them stops its handler from being wired.
    ''' </summary>
    Private WithEvents s2410Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s2416Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s2418Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s2420Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s1200Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s1202Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s1210Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s1207Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s1280Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s1295Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s1298Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s1299Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s1300Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents s1260Element As DevExpress.XtraBars.Navigation.AccordionControlElement
    Private WithEvents retificacaoSimpleButton As DevExpress.XtraEditors.SimpleButton

    ''' <summary>
    ''' This shows the sent event XML and the government's reply for the focused row. Any exception
    ''' ends the click with an error message and no viewer.
    ''' </summary>
    Private Sub repositorio_ButtonClick(sender As Object, e As ButtonPressedEventArgs) Handles repositorio.ButtonClick
        Try


            ' If the focused row has no IdESocial value, ToString throws here, and the catch
            ' returns before anything is shown.
            Dim xmlEsocial As String = New Utils().RetornaXLMEnvio(enviadosGridView.GetFocusedRowCellValue("IdESocial").ToString())
            Dim xmlRetorno As String = New Utils().RetornaXLMRetorno(enviadosGridView.GetFocusedRowCellValue("IdESocial").ToString())

            ' The XML is written to the temp folder on every click. The viewer gets the strings
            ' directly, not these files.
            Dim tempDirectory As String = System.IO.Path.GetTempPath()

            ' Cria um nome de arquivo único usando GUID para evitar conflitos
            Dim tempFileXmlEsocial As String = System.Guid.NewGuid().ToString() & ".xml"
            Dim tempFilePathXmlEsocial As String = System.IO.Path.Combine(tempDirectory, tempFileXmlEsocial)
            ' Caminho completo do arquivo temporário
            Dim tempDirectoryRetorno As String = System.IO.Path.GetTempPath()

            ' Cria um nome de arquivo único usando GUID para evitar conflitos
            Dim tempFileRetorno As String = System.Guid.NewGuid().ToString() & ".xml"
            Dim tempFilePathRetorno As String = System.IO.Path.Combine(tempDirectoryRetorno, tempFileRetorno)

            ' WriteAllText creates or overwrites the file, so the viewer only opens after both
            ' writes succeed.
            System.IO.File.WriteAllText(tempFilePathXmlEsocial, xmlEsocial)
            System.IO.File.WriteAllText(tempFilePathRetorno, xmlRetorno)

            ' StartPosition only applies when the form is shown, so it has to be set before
            ' ShowDialog.
            XmlViewerForm.StartPosition = FormStartPosition.CenterScreen
            ' XmlViewerForm is reused between clicks, so an empty pane is set to "" explicitly.
            ' Otherwise the previous event's XML would stay visible.
            If Not String.IsNullOrEmpty(xmlEsocial) Then
                XmlViewerForm.WebBrowser1.XmlText = xmlEsocial
            Else
                XmlViewerForm.WebBrowser1.XmlText = ""
            End If
            If Not String.IsNullOrEmpty(xmlRetorno) Then
                XmlViewerForm.WebBrowser2.XmlText = xmlRetorno
            Else
                XmlViewerForm.WebBrowser2.XmlText = ""
            End If
            ' The viewer is modal, so the grid can't change focus until it closes.
            XmlViewerForm.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' This body is the same as repositorio_ButtonClick, so a change to the lookup or the viewer
    ''' has to be repeated in all three handlers.
    ''' </summary>
    Private Sub repositorioEnviados_ButtonClick(sender As Object, e As ButtonPressedEventArgs) Handles repositorioEnviados.ButtonClick
        Try


        Dim xmlEsocial As String = New Utils().RetornaXLMEnvio(enviadosGridView.GetFocusedRowCellValue("IdESocial").ToString())
        Dim xmlRetorno As String = New Utils().RetornaXLMRetorno(enviadosGridView.GetFocusedRowCellValue("IdESocial").ToString())

        Dim tempDirectory As String = System.IO.Path.GetTempPath()

        ' Cria um nome de arquivo único usando GUID para evitar conflitos
        Dim tempFileXmlEsocial As String = System.Guid.NewGuid().ToString() & ".xml"
        Dim tempFilePathXmlEsocial As String = System.IO.Path.Combine(tempDirectory, tempFileXmlEsocial)

        ' Caminho completo do arquivo temporário
        Dim tempDirectoryRetorno As String = System.IO.Path.GetTempPath()

        ' Cria um nome de arquivo único usando GUID para evitar conflitos
        Dim tempFileRetorno As String = System.Guid.NewGuid().ToString() & ".xml"
        Dim tempFilePathRetorno As String = System.IO.Path.Combine(tempDirectoryRetorno, tempFileRetorno)

        System.IO.File.WriteAllText(tempFilePathXmlEsocial, xmlEsocial)
        System.IO.File.WriteAllText(tempFilePathRetorno, xmlRetorno)

        XmlViewerForm.StartPosition = FormStartPosition.CenterScreen
        If Not String.IsNullOrEmpty(xmlEsocial) Then
            XmlViewerForm.WebBrowser1.XmlText = xmlEsocial
        Else
            XmlViewerForm.WebBrowser1.XmlText = ""
        End If
        If Not String.IsNullOrEmpty(xmlRetorno) Then
            XmlViewerForm.WebBrowser2.XmlText = xmlRetorno
        Else
            XmlViewerForm.WebBrowser2.XmlText = ""
        End If
        XmlViewerForm.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' This follows the same steps but reads the key from a column named IDSocial. If the focused
    ''' row has no such value, the catch shows the error and the viewer does not open.
    ''' </summary>
    Private Sub repositorio2_ButtonClick(sender As Object, e As ButtonPressedEventArgs) Handles repositorio2.ButtonClick
        Try


        Dim xmlEsocial As String = New Utils().RetornaXLMEnvio(enviadosGridView.GetFocusedRowCellValue("IDSocial").ToString())
        Dim xmlRetorno As String = New Utils().RetornaXLMRetorno(enviadosGridView.GetFocusedRowCellValue("IDSocial").ToString())

        Dim tempDirectory As String = System.IO.Path.GetTempPath()

        ' Cria um nome de arquivo único usando GUID para evitar conflitos
        Dim tempFileXmlEsocial As String = System.Guid.NewGuid().ToString() & ".xml"
        Dim tempFilePathXmlEsocial As String = System.IO.Path.Combine(tempDirectory, tempFileXmlEsocial)

        ' Caminho completo do arquivo temporário
        Dim tempDirectoryRetorno As String = System.IO.Path.GetTempPath()

        ' Cria um nome de arquivo único usando GUID para evitar conflitos
        Dim tempFileRetorno As String = System.Guid.NewGuid().ToString() & ".xml"
        Dim tempFilePathRetorno As String = System.IO.Path.Combine(tempDirectoryRetorno, tempFileRetorno)

        System.IO.File.WriteAllText(tempFilePathXmlEsocial, xmlEsocial)
        System.IO.File.WriteAllText(tempFilePathRetorno, xmlRetorno)

        XmlViewerForm.StartPosition = FormStartPosition.CenterScreen
        If Not String.IsNullOrEmpty(xmlEsocial) Then
            XmlViewerForm.WebBrowser1.XmlText = xmlEsocial
        Else
            XmlViewerForm.WebBrowser1.XmlText = ""
        End If
        If Not String.IsNullOrEmpty(xmlRetorno) Then
            XmlViewerForm.WebBrowser2.XmlText = xmlRetorno
        Else
            XmlViewerForm.WebBrowser2.XmlText = ""
        End If
        XmlViewerForm.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

End Class
