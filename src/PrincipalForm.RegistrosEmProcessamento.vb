' Lets the main form show an event's sent and returned XML, open a detail form for the selected
' result event, and rebuild the event list. The first handler looks up both XML texts by the
' focused row's IDSocial, writes each to a temp file and shows them side by side in XmlViewerForm.
' The second opens one of five detail forms, chosen by NomeEventoSelecionado, for the focused row
' of enviadosGridView. VerificaRegistrosEmProcessamento also branches on NomeEventoSelecionado: it
' loads that event's lists, lets the business class merge them into the shared eventoList field,
' and then runs the two grid loads.
Imports System.Data.OleDb
Imports Ionic.Zip
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports BraleLio.BraleLio.WsRetornoEvento
Imports BraleLio.Assinatura
Imports System.Security.Cryptography.Xml
Imports DevExpress.XtraGrid
Imports System.Security.Cryptography.X509Certificates
Imports BraleLio.WsLoteEvento
Imports System.Runtime.Remoting.Messaging
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraBars
Imports Dapper
Imports BraleLio.WsDownloadEvento
Imports DevExpress.XtraEditors.Controls

Partial Public Class PrincipalForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The XML is fetched by the IDSocial of the focused row in situacaoGridView. If no row is
    ''' focused, the cell value is Nothing and ToString throws. The Catch turns that, and any
    ''' failure in the lookup or file writes, into a message box.
    ''' </summary>
    Private Sub repositorioEnviados2_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles repositorioEnviados2.ButtonClick
        Try

            Dim xml As String
            Dim xmlretorno As String

            ' Sent and returned XML are fetched separately with the same key, each through its own
            ' Utils instance, so either one can be empty on its own.
            xml = New Utils().RetornaXLMEnvio(situacaoGridView.GetFocusedRowCellValue("IDSocial").ToString())
            xmlretorno = New Utils().RetornaXLMRetorno(situacaoGridView.GetFocusedRowCellValue("IDSocial").ToString())

            ' A fresh GUID gives each file its own name in the temp folder, so repeated clicks
            ' never overwrite an earlier file.
            Dim tempFolder As String = System.IO.Path.GetTempPath()
            Dim tempFileName As String = System.Guid.NewGuid().ToString() & ".xml"
            Dim tempFilePath As String = System.IO.Path.Combine(tempFolder, tempFileName)

            Dim tempFolder2 As String = System.IO.Path.GetTempPath()
            Dim tempFileName2 As String = System.Guid.NewGuid().ToString() & ".xml"
            Dim tempFilePath2 As String = System.IO.Path.Combine(tempFolder2, tempFileName2)
            ' Both files are written before the viewer is set up. If either write fails, control
            ' jumps to the Catch and the viewer is never shown.
            System.IO.File.WriteAllText(tempFilePath, xml)
            System.IO.File.WriteAllText(tempFilePath2, xmlretorno)

            XmlViewerForm.StartPosition = FormStartPosition.CenterScreen

            ' Each browser is set on every click, to an empty string when there is no XML, so text
            ' from an earlier display is always replaced.
            If Not String.IsNullOrEmpty(xml) Then
                XmlViewerForm.WebBrowser1.XmlText = xml
            Else
                XmlViewerForm.WebBrowser1.XmlText = ""
            End If

            If Not String.IsNullOrEmpty(xmlretorno) Then
                XmlViewerForm.WebBrowser2.XmlText = xmlretorno
            Else
                XmlViewerForm.WebBrowser2.XmlText = ""
            End If

            ' ShowDialog blocks until the viewer is closed, so the handler returns only after the
            ' user dismisses it.
            XmlViewerForm.ShowDialog()

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the handler above, this one reads the focused row of enviadosGridView and its
    ''' IdESocial column. The Ifs are independent but compare against distinct literals, so at most
    ''' one form opens. Any other event name falls through and nothing is shown.
    ''' </summary>
    Private Sub repositorio3_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles repositorioEnviados3.ButtonClick

        Try

            'Captura o ID do Esocial que foi clicado
            If NomeEventoSelecionado = "S5001" Then
                ' With no focused row, GetFocusedRowCellValue returns Nothing and ToString throws,
                ' which the Catch shows as a message.
                Dim EventIdEsocial = enviadosGridView.GetFocusedRowCellValue("IdESocial").ToString()
                Dim formS5001 As New S5001Form

                formS5001.idEsocial = EventIdEsocial.ToString()
                formS5001.ShowDialog()
                ' A form shown with ShowDialog is only hidden when closed, so it is disposed
                ' explicitly once the dialog returns.
                formS5001.Dispose()

            End If

            If NomeEventoSelecionado = "S5002" Then
                Dim EventIdEsocial = enviadosGridView.GetFocusedRowCellValue("IdESocial").ToString()
                Dim formS5002 As New S5002Form

                formS5002.idEsocial = EventIdEsocial.ToString()

                formS5002.ShowDialog()
                formS5002.Dispose()
            End If

            If NomeEventoSelecionado = "S5003" Then
                Dim EventIdEsocial = enviadosGridView.GetFocusedRowCellValue("IdESocial").ToString()
                Dim formS5003 As New S5003Form

                formS5003.idEsocial = EventIdEsocial.ToString()

                formS5003.ShowDialog()
                formS5003.Dispose()
            End If

            If NomeEventoSelecionado = "S5011" Then
                Dim EventIdEsocial = enviadosGridView.GetFocusedRowCellValue("IdESocial").ToString()
                Dim formS5011 As New S5011Form

                formS5011.idEsocial = EventIdEsocial.ToString()

                formS5011.ShowDialog()
                formS5011.Dispose()
            End If

            If NomeEventoSelecionado = "S5013" Then
                Dim EventIdEsocial = enviadosGridView.GetFocusedRowCellValue("IdESocial").ToString()
                Dim formS5013 As New S5013Form

                formS5013.idEsocial = EventIdEsocial.ToString()

                formS5013.ShowDialog()
                formS5013.Dispose()
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Rebuilds eventoList for the event named in NomeEventoSelecionado. Most branches pass an
    ''' eSocial list and a Folha list from the same business class to its mostraGrid method. Some
    ''' add a third eSocial list from a related event, and some pass only the eSocial list. The Ifs
    ''' are not chained, so every condition is tested, but the literals are distinct and at most one
    ''' branch runs. If no branch matches, eventoList keeps its previous value and the grid loads
    ''' below still run.
    ''' </summary>
    Public Sub VerificaRegistrosEmProcessamento()

        ' S1000 is the only event whose lists depend on [Shared].VersaoEsocial. A version string
        ' other than the four tested leaves eventoList unchanged for S1000.
        If NomeEventoSelecionado = "S1000" Then

            If [Shared].VersaoEsocial = "Versão 2.5" Then

                Dim listESocialFiltro1000v2_5LayOut1000 = New S1000Business().ListESocialv2_5()
                Dim listFolhaFiltro1000v2_5 = New S1000Business().ListFolhav2_5()

                eventoList = New S1000Business().mostraGridS1000v2_5(listESocialFiltro1000v2_5LayOut1000, listFolhaFiltro1000v2_5)

            End If

            If [Shared].VersaoEsocial = "Versão S-1.0" Then

                Dim listESocialFiltro1000vs1_0 = New S1000Business().ListESocialVs1_0()
                Dim listFolhaFiltro1000vs1_0 = New S1000Business().ListFolhaVs1_0()

                eventoList = New S1000Business().mostraGridS1000vs1_0(listESocialFiltro1000vs1_0, listFolhaFiltro1000vs1_0)

            End If

            ' S-1.2 and S-1.3 share the same list and grid methods.
            If [Shared].VersaoEsocial = "Versão S-1.2" Or [Shared].VersaoEsocial = "Versão S-1.3" Then

                Dim listESocialFiltro1000vs1_2 = New S1000Business().ListESocialVs1_2()
                Dim listFolhaFiltro1000vs1_2 = New S1000Business().ListFolhaVs1_2()

                eventoList = New S1000Business().mostraGridS1000vs1_2(listESocialFiltro1000vs1_2, listFolhaFiltro1000vs1_2)

            End If

        End If

        If NomeEventoSelecionado = "S1005" Then

            ' S1005 always uses the Vs1_0 lists, whatever VersaoEsocial holds.
            Dim listESocialFiltro1005 = New S1005Business().ListESocialVs1_0()
            Dim listFolhaFiltro1005 = New S1005Business().ListFolhaVs1_0()

            eventoList = New S1005Business().mostraGridS1005(listESocialFiltro1005, listFolhaFiltro1005)

        End If

        If NomeEventoSelecionado = "S1010" Then

            Dim listESocialFiltro = New S1010Business().ListESocial()
            Dim listFolhaFiltro = New S1010Business().ListFolha()

            eventoList = New S1010Business().mostraGridS1010(listESocialFiltro, listFolhaFiltro)

        End If

        If NomeEventoSelecionado = "S1020" Then

            Dim listESocialFiltro = New S1020Business().ListESocial()
            Dim listFolhaFiltro = New S1020Business().ListFolha()

            eventoList = New S1020Business().mostraGridS1020(listESocialFiltro, listFolhaFiltro)

        End If

        If NomeEventoSelecionado = "S1070" Then

            Dim listESocialFiltro = New S1070Business().ListESocial()
            Dim listFolhaFiltro = New S1070Business().ListFolha()

            eventoList = New S1070Business().mostraGridS1070(listESocialFiltro, listFolhaFiltro)

        End If

        If NomeEventoSelecionado = "S2190" Then

            Dim listESocialFiltro = New S2190Business().ListESocial()
            Dim listFolhaFiltro = New S2190Business().ListFolha()

            eventoList = New S2190Business().mostraGridS2190(listESocialFiltro, listFolhaFiltro)

        End If

        If NomeEventoSelecionado = "S2200" Then

            Dim listESocialFiltro As List(Of S2200Mapping) = New S2200Business().ListESocial()
            Dim listFolhaFiltro As List(Of S2200Mapping) = New S2200Business().ListFolha()

            eventoList = New S2200Business().mostraGridS2200(listESocialFiltro, listFolhaFiltro)

        End If

        If NomeEventoSelecionado = "S2205" Then

            ' The variable names here do not match their contents. listESocialFiltro holds the
            ' S2200 Folha list, and listESocialFiltro22002 holds the S2200 eSocial list.
            ' mostraGridS2205 receives the S2205 eSocial list first, then the S2200 Folha list,
            ' then the S2200 eSocial list.
            Dim listESocialFiltro As List(Of S2200Mapping) = New S2200Business().ListFolha()
            Dim listESocialFiltro22002 = New S2200Business().ListESocial()
            Dim listESocialFiltro22052 = New S2205Business().ListESocial()

            eventoList = New S2205Business().mostraGridS2205(listESocialFiltro22052, listESocialFiltro, listESocialFiltro22002)

        End If

        If NomeEventoSelecionado = "S2206" Then

            ' S2206 also gets the S2200 eSocial list as a third argument, alongside its own two
            ' lists.
            Dim listESocialFiltro = New S2206Business().ListESocial()
            Dim listFolhaFiltro = New S2206Business().ListFolha()
            Dim listESocialFiltro22002 = New S2200Business().ListESocial()


            eventoList = New S2206Business().mostraGridS2206(listESocialFiltro, listFolhaFiltro, listESocialFiltro22002)

        End If

        If NomeEventoSelecionado = "S2230" Then

            ' The names are swapped: listESocialFiltro receives ListFolha and listFolhaFiltro
            ' receives ListESocial. The call passes listFolhaFiltro first, so mostraGridS2230
            ' still gets the eSocial list first and the Folha list second, the same order as the
            ' other branches.
            Dim listESocialFiltro = New S2230Business().ListFolha()
            Dim listFolhaFiltro = New S2230Business().ListESocial()

            eventoList = New S2230Business().mostraGridS2230(listFolhaFiltro, listESocialFiltro)

        End If

        If NomeEventoSelecionado = "S2231" Then

            Dim listESocialFiltro = New S2231Business().ListESocial()
            Dim listFolhaFiltro = New S2231Business().ListFolha()

            eventoList = New S2231Business().mostraGridS2231(listESocialFiltro, listFolhaFiltro)

        End If

        If NomeEventoSelecionado = "S2298" Then

            ' S2298 is built from its own two lists plus the eSocial list of S2299.
            Dim listESocialFiltro = New S2298Business().ListESocial()
            Dim listFolhaFiltro = New S2298Business().ListFolha()
            Dim listESocialFiltro22992 = New S2299Business().ListESocial()

            eventoList = New S2298Business().mostraGridS2298(listESocialFiltro, listFolhaFiltro, listESocialFiltro22992)

        End If

        If NomeEventoSelecionado = "S2299" Then

            ' S2299 draws its third list from S2200, the same related list S2206 uses.
            Dim listESocialFiltro = New S2299Business().ListESocial()
            Dim listFolhaFiltro = New S2299Business().ListFolha()
            Dim listESocialFiltro22002 = New S2200Business().ListESocial()

            eventoList = New S2299Business().mostraGridS2299(listESocialFiltro, listFolhaFiltro, listESocialFiltro22002)

        End If

        If NomeEventoSelecionado = "S2300" Then

            Dim listESocialFiltro = New S2300Business().ListESocial()
            Dim listFolhaFiltro = New S2300Business().ListFolha()

            eventoList = New S2300Business().mostraGridS2300(listESocialFiltro, listFolhaFiltro)

        End If

        If NomeEventoSelecionado = "S2306" Then

            ' S2306 and S2399 both take the S2300 eSocial list as their third argument.
            Dim listESocialFiltro = New S2306Business().ListESocial()
            Dim listFolhaFiltro = New S2306Business().ListFolha()
            Dim listESocialFiltro23002 = New S2300Business().ListESocial()

            eventoList = New S2306Business().mostraGridS2306(listESocialFiltro, listFolhaFiltro, listESocialFiltro23002)

        End If

        If NomeEventoSelecionado = "S2399" Then

            Dim listESocialFiltro = New S2399Business().ListESocial()
            Dim listFolhaFiltro = New S2399Business().ListFolha()
            Dim listESocialFiltro23002 = New S2300Business().ListESocial()

            eventoList = New S2399Business().mostraGridS2399(listESocialFiltro, listFolhaFiltro, listESocialFiltro23002)

        End If

        If NomeEventoSelecionado = "S2400" Then

            Dim listESocialFiltro = New S2400Business().ListESocial()
            Dim listFolhaFiltro = New S2400Business().ListFolha()

            eventoList = New S2400Business().mostraGridS2400(listESocialFiltro, listFolhaFiltro)

        End If

        If NomeEventoSelecionado = "S2405" Then

            ' S2405 adds the S2400 eSocial list. S2416 and S2420 below add the S2410 eSocial list
            ' in the same way.
            Dim listESocialFiltro = New S2405Business().ListESocial()
            Dim listFolhaFiltro = New S2405Business().ListFolha()
            Dim listESocialFiltro24002 = New S2400Business().ListESocial()

            eventoList = New S2405Business().mostraGridS2405(listESocialFiltro, listFolhaFiltro, listESocialFiltro24002)

        End If

        If NomeEventoSelecionado = "S2410" Then

            Dim listESocialFiltro = New S2410Business().ListESocial()
            Dim listFolhaFiltro = New S2410Business().ListFolha()

            eventoList = New S2410Business().mostraGridS2410(listESocialFiltro, listFolhaFiltro)

        End If

        If NomeEventoSelecionado = "S2416" Then

            Dim listESocialFiltro = New S2416Business().ListESocial()
            Dim listFolhaFiltro = New S2416Business().ListFolha()
            Dim listESocialFiltro24102 = New S2410Business().ListESocial()

            eventoList = New S2416Business().mostraGridS2416(listESocialFiltro, listFolhaFiltro, listESocialFiltro24102)

        End If

        If NomeEventoSelecionado = "S2418" Then

            Dim listESocialFiltro = New S2418Business().ListESocial()
            Dim listFolhaFiltro = New S2418Business().ListFolha()

            eventoList = New S2418Business().mostraGridS2418(listESocialFiltro, listFolhaFiltro)

        End If

        If NomeEventoSelecionado = "S2420" Then

            ' As in S2230, the names are swapped: listESocialFiltro holds the Folha list and
            ' listFolhaFiltro the eSocial list. mostraGridS2420 therefore receives eSocial, Folha,
            ' then the S2410 eSocial list.
            Dim listESocialFiltro = New S2420Business().ListFolha()
            Dim listFolhaFiltro = New S2420Business().ListESocial()
            Dim listESocialFiltro24102 = New S2410Business().ListESocial()

            eventoList = New S2420Business().mostraGridS2420(listFolhaFiltro, listESocialFiltro, listESocialFiltro24102)

        End If

        If NomeEventoSelecionado = "S3000" Then

            ' S3000 has no Folha side. Only its eSocial list reaches mostraGridS3000.
            Dim listESocialFiltro = New S3000Business().ListESocial()

            eventoList = New S3000Business().mostraGridS3000(listESocialFiltro)

        End If

        If NomeEventoSelecionado = "S1200" Then

            Dim listESocialFiltro = New S1200Business().ListESocial()
            Dim listFolhaFiltro = New S1200Business().ListFolha()

            eventoList = New S1200Business().mostraGridS1200(listESocialFiltro, listFolhaFiltro)

        End If

        If NomeEventoSelecionado = "S1202" Then

            Dim listESocialFiltro = New S1202Business().ListESocial()
            Dim listFolhaFiltro = New S1202Business().ListFolha()

            eventoList = New S1202Business().mostraGridS1202(listESocialFiltro, listFolhaFiltro)

        End If

        If NomeEventoSelecionado = "S1207" Then

            Dim listESocialFiltro = New S1207Business().ListESocial()
            Dim listFolhaFiltro = New S1207Business().ListFolha()

            eventoList = New S1207Business().mostraGridS1207(listESocialFiltro, listFolhaFiltro)

        End If

        If NomeEventoSelecionado = "S1210" Then

            Dim listESocialFiltro = New S1210Business().ListESocial()
            Dim listFolhaFiltro = New S1210Business().ListFolha()

            eventoList = New S1210Business().mostraGridS1210(listESocialFiltro, listFolhaFiltro)

        End If

        If NomeEventoSelecionado = "S1299" Then

            Dim listESocialFiltro = New S1299Business().ListESocial()
            Dim listFolhaFiltro = New S1299Business().ListFolha()

            eventoList = New S1299Business().mostraGridS1299(listESocialFiltro, listFolhaFiltro)

        End If

        If NomeEventoSelecionado = "S1298" Then

            ' S1298 pairs its own two lists with the S1299 eSocial list, which is loaded again
            ' here rather than shared with the S1299 branch above.
            Dim listESocialFiltro = New S1298Business().ListESocial()
            Dim listFolhaFiltro = New S1298Business().ListFolha()
            Dim listESocialFiltro1299 = New S1299Business().ListESocial()

            eventoList = New S1298Business().mostraGridS1298(listESocialFiltro, listFolhaFiltro, listESocialFiltro1299)

        End If

        If NomeEventoSelecionado = "S5001" Then

            ' S5001 through S5013 each pass only their eSocial list. Their business classes expose
            ' no Folha list in these calls.
            Dim listESocialFiltro = New S5001Business().ListESocial()

            eventoList = New S5001Business().mostraGridS5001(listESocialFiltro)

        End If

        If NomeEventoSelecionado = "S5002" Then

            Dim listESocialFiltro = New S5002Business().ListESocial()

            eventoList = New S5002Business().mostraGridS5002(listESocialFiltro)

        End If

        If NomeEventoSelecionado = "S5003" Then

            Dim listESocialFiltro = New S5003Business().ListESocial()

            eventoList = New S5003Business().mostraGridS5003(listESocialFiltro)

        End If

        If NomeEventoSelecionado = "S5011" Then

            Dim listESocialFiltro = New S5011Business().ListESocial()

            eventoList = New S5011Business().mostraGridS5011(listESocialFiltro)

        End If

        If NomeEventoSelecionado = "S5012" Then

            Dim listESocialFiltro = New S5012Business().ListESocial()

            eventoList = New S5012Business().mostraGridS5012(listESocialFiltro)

        End If
        If NomeEventoSelecionado = "S5013" Then

            Dim listESocialFiltro = New S5013Business().ListESocial()

            eventoList = New S5013Business().mostraGridS5013(listESocialFiltro)

        End If
        If NomeEventoSelecionado = "S2210" Then

            Dim listESocialFiltro = New S2210Business().ListESocial()
            Dim listFolhaFiltro = New S2210Business().ListFolha()

            eventoList = New S2210Business().mostraGridS2210(listESocialFiltro, listFolhaFiltro)

        End If
        If NomeEventoSelecionado = "S2220" Then

            Dim listESocialFiltro = New S2220Business().ListESocial()
            Dim listFolhaFiltro = New S2220Business().ListFolha()

            eventoList = New S2220Business().mostraGridS2220(listESocialFiltro, listFolhaFiltro)

        End If
        If NomeEventoSelecionado = "S2240" Then

            Dim listESocialFiltro = New S2240Business().ListESocial()
            Dim listFolhaFiltro = New S2240Business().ListFolha()

            eventoList = New S2240Business().mostraGridS2240(listESocialFiltro, listFolhaFiltro)

        End If

        ' Both grid loads run after eventoList has been assigned, in this order, for every event
        ' name, including one that matched no branch.
        CarregaGridComSucesso(NomeEventoSelecionado)

        CarregaGridSemSucesso()

    End Sub

End Class
