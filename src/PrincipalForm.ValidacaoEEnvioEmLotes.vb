' Validates and transmits batches of generated events from the main form, and asks for
' confirmation before the form closes. VALIDA_XSD checks every item of eventoList against its
' schema, fills the XML and error text boxes, and then either offers to export or print the errors
' or asks whether to transmit. EnviaXMLComMais50 reads loteEventos.xml from CaminhoPastaXml and
' sends its events in batches of at most fifty, using the configured client certificate. Each
' accepted batch gets its protocol and event ids stored and logged. Both routines report failures
' through message boxes and the shared erroTextBox, using exibirErro to show it.
Imports System.Deployment.Application
Imports BraleLio.TabelaBusiness
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.Win32
Imports System.ServiceModel
Imports BraleLio.[Shared]
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing.Printing
Imports System.Security.Permissions
Imports System.Security
Imports System.Security.Principal
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Xml.Schema
Imports DevExpress.XtraEditors
Imports System.Xml.Linq

Imports DevExpress.Utils.Menu
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Menu
Imports DevExpress.Data
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Docking
Imports System.Globalization.NumberStyles
Imports System.Threading.Thread
Imports System.Xml.XPath
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraEditors.Controls
Imports System.Xml.Serialization.XmlSerializer
Imports System.Security.Cryptography
Imports System.ServiceModel.Description
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ServiceModel.Channels
Imports System.Net.Mail
Imports System.Windows.Forms

Partial Public Class PrincipalForm
    Inherits System.Windows.Forms.Form


#Region "METODOS"

    ''' <summary>
    ''' maps a generated element name to its event code by a case-by-case match, e.g. "s2200Element"
    ''' gives "S2200"; only the names listed below are known.
    ''' </summary>
    Public Function RetornaNomeEvento(ByVal NomeEventoSelecionado As String) As String
        Try
            Select Case NomeEventoSelecionado
                Case "s1000Element"
                    Return "S1000"
                Case "s1005Element"
                    Return "S1005"
                Case "s1010Element"
                    Return "S1010"
                Case "s1020Element"
                    Return "S1020"
                Case "s1035Element"
                    Return "S1035"
                Case "s1040Element"
                    Return "S1040"
                Case "s1050Element"
                    Return "S1050"
                Case "s1060Element"
                    Return "S1060"
                Case "s1070Element"
                    Return "S1070"
                Case "s2190Element"
                    Return "S2190"
                Case "s2200Element"
                    Return "S2200"
                Case "s2205Element"
                    Return "S2205"
                Case "s2206Element"
                    Return "S2206"
                Case "s2210Element"
                    Return "S2210"
                Case "s2220Element"
                    Return "S2220"
                Case "s2230Element"
                    Return "S2230"
                Case "s2231Element"
                    Return "S2231"
                Case "s2240Element"
                    Return "S2240"
                Case "s2298Element"
                    Return "S2298"
                Case "s2299Element"
                    Return "S2299"
                Case "s2300Element"
                    Return "S2300"
                Case "s2305Element"
                    Return "S2305"
                Case "s2306Element"
                    Return "S2306"
                Case "s2399Element"
                    Return "S2399"
                Case "s2400Element"
                    Return "S2400"
                Case "s2405Element"
                    Return "S2405"
                Case "s2410Element"
                    Return "S2410"
                Case "s2416Element"
                    Return "S2416"
                Case "s2418Element"
                    Return "S2418"
                Case "s2420Element"
                    Return "S2420"
                Case "s3000Element"
                    Return "S3000"
                Case "s5001Element"
                    Return "S5001"
                Case "s5002Element"
                    Return "S5002"
                Case "s5003Element"
                    Return "S5003"
                Case "s5012Element"
                    Return "S5012"
                Case "s5011Element"
                    Return "S5011"
                Case "s5013Element"
                    Return "S5013"
                Case "s1200Element"
                    Return "S1200"
                Case "s1202Element"
                    Return "S1202"
                Case "s1207Element"
                    Return "S1207"
                Case "s1210Element"
                    Return "S1210"
                Case "s1260Element"
                    Return "S1260"
                Case "s1270Element"
                    Return "S1270"
                Case "s1280Element"
                    Return "S1280"
                Case "s1298Element"
                    Return "S1298"
                Case "s1299Element"
                    Return "S1299"
            End Select
            ' any name not listed, including an empty one, falls through to here, so callers get
            ' Nothing rather than an exception.
            Return Nothing
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    Private Sub enviadosGridView_RowCellClick(sender As System.Object, e As DevExpress.XtraGrid.Views.Grid.RowCellClickEventArgs) Handles enviadosGridView.RowCellClick

    End Sub


    ''' <summary>
    ''' sends the lot file in batches of up to 50 events: it consumes events from one copy of the
    ''' file and rebuilds a second copy as the envelope for each batch. A batch whose reply reports
    ''' errors is shown to the user and the loop goes on with the next batch.
    ''' </summary>
    Private Sub EnviaXMLComMais50()

        Try
            Dim additionalProperties As Object
            ' the certificate is attached to the SOAP client once, before the loop, so every batch
            ' is signed with the same certificate.
            Dim certificadoDigital = (New Utils).GetCertificateBySubject([Shared].Certificado)
            Dim soapClient = (New Utils).EnviarLoteEventos()

            soapClient.ClientCredentials.ClientCertificate.Certificate = certificadoDigital

            Dim xmlSave As XmlDocument = New XmlDocument()
            ' xmlSave is the source copy whose events are removed 50 at a time.
            xmlSave.Load(CaminhoPastaXml & "\loteEventos.xml")


            Dim xmlSave2 As XmlDocument = New XmlDocument()
            ' xmlSave2 is the envelope copy that is emptied and refilled for each batch.
            xmlSave2.Load(CaminhoPastaXml & "\loteEventos.xml")

            ' verifica quantos eventos existem
            Dim count As Integer = xmlSave.GetElementsByTagName("evento").Count
            ' the number of batches is rounded up, e.g. 120 events give 2.4 and then 3 batches
            ' (50, 50, 20). With 0 events the loop below never runs and nothing is sent.
            Dim TotalDivididoPor50 As Decimal = count / 50

            TotalDivididoPor50 = Math.Ceiling(TotalDivididoPor50)
            ' GetElementsByTagName returns a live list, so removing events from xmlSave shrinks it
            ' and the next batch starts again at index 0.
            Dim eventos As XmlNodeList = xmlSave.GetElementsByTagName("evento")


            For contador As Decimal = 1 To TotalDivididoPor50
                Dim eventosAntigos As XmlNodeList = xmlSave2.GetElementsByTagName("evento")

                ' loop para remover todos eventos do doc
                For retiraEventoDoc As Integer = 0 To eventosAntigos.Count - 1 Step 1
                    Dim evento_old As XmlNode
                    ' always Item(0), because each removal shifts the live list down by one.
                    evento_old = xmlSave2.GetElementsByTagName("evento").Item(0)
                    ' remove evento antigo do doc que sera enviado
                    xmlSave2.GetElementsByTagName("eventos").Item(0).RemoveChild(evento_old)
                Next

                ' EventosXml and ids are rebuilt for every batch, so each protocol is stored only
                ' with the ids sent under it.
                Dim EventosXml As String = ""
                ' Loop para adicionar eventos no doc
                Dim ids As New List(Of String)
                ' the bound eventos.Count is read once at loop start, and the loop leaves with
                ' Exit For right after the removals, so the shrinking list is never indexed past
                ' its end.
                For GetInnerContent As Integer = 0 To eventos.Count - 1 Step 1
                    Dim evento_new As XmlNode
                    evento_new = xmlSave.GetElementsByTagName("evento").Item(GetInnerContent)
                    Dim idEvento = xmlSave.GetElementsByTagName("evento").Item(GetInnerContent).Attributes("Id").Value
                    ids.Add(idEvento)

                    EventosXml = EventosXml & evento_new.OuterXml

                    ' after the 50th event (index 49), the 50 collected events are removed from
                    ' the source so the next batch begins at the 51st. The last, shorter batch
                    ' ends with the loop instead and is not removed, which does no harm because no
                    ' batch follows it.
                    If GetInnerContent >= 49 Then

                        ' retira evento apos somar
                        For I As Integer = 0 To 49
                            Dim evento_rem As XmlNode
                            evento_rem = xmlSave.GetElementsByTagName("evento").Item(0)
                            ' remove evento antigo do doc que sera enviado
                            xmlSave.GetElementsByTagName("eventos").Item(0).RemoveChild(evento_rem)
                        Next
                        Exit For
                    End If
                Next

                'adiciona o evento no doc de envio
                xmlSave2.ChildNodes(1). _
                    ChildNodes(0). _
                    ChildNodes(0). _
                    ChildNodes(0). _
                    ChildNodes(0). _
                    ChildNodes(0).ChildNodes(2). _
                    InnerXml = EventosXml

                ' the batch has just been written as the InnerXml of a node reached by a fixed
                ' child path (second document node, first child five times, then third child).
                ' That path relies on the exact node layout of loteEventos.xml, including its
                ' declaration. The filled envelope is then saved to loteEventosAux.xml.
                Dim caminhoAux As String = CaminhoPastaXml & "\loteEventosAux.xml"
                Dim existefile As Boolean = System.IO.File.Exists(caminhoAux)
                Dim xDoc = New System.Xml.XmlDocument

                ' when the auxiliary file already exists, it is simply overwritten with the
                ' current envelope.
                If existefile Then
                    Dim xDoc1 As String = xDoc.BaseURI

                    xmlSave2.Save(CaminhoPastaXml & "\loteEventosAux.xml")
                    xDoc.Load(CaminhoPastaXml & "\loteEventosAux.xml")
                Else
                    Try

                        ' otherwise a placeholder document is created first and then overwritten
                        ' by the save below. Any failure here shows a message and ends the whole
                        ' send, skipping all remaining batches.
                        Dim xTWriter = New XmlTextWriter(caminhoAux, Nothing)
                        xTWriter.WriteStartDocument()
                        xTWriter.WriteStartElement("teste")
                        xTWriter.WriteEndElement()
                        xTWriter.Close()

                        Dim xDoc1 As String = xDoc.BaseURI
                        xmlSave2.Save(CaminhoPastaXml & "\loteEventosAux.xml")
                        xDoc.Load(CaminhoPastaXml & "\loteEventosAux.xml")

                    Catch ex As Exception
                        MsgBox("Falha ao criar Documento XML Auxiliar")
                        Exit Sub
                    End Try
                End If

                ' envia para o webservice
                Dim root As XmlElement = xDoc.DocumentElement
                Dim xm As System.Xml.Linq.XElement
                ' what is sent is the file just saved, reloaded as an XElement; xDoc is loaded but
                ' never used for sending.
                xm = System.Xml.Linq.XElement.Load(CaminhoPastaXml & "\loteEventosAux.xml")
                ' one web service call is made per batch; the reply is turned into a string and
                ' parsed as XML below.
                additionalProperties = soapClient.EnviarLoteEventos(xm)


                'retorno do webservice
                Dim retorno = additionalProperties.ToString

                'cria novo xmldocument com retorno
                Dim check As New XmlDocument
                Dim mensagemString As String = "Erros encontrados ao enviar Lote de Eventos:" & vbNewLine

                ' a reply that is not well-formed XML throws here and is caught by the outer
                ' handler, which stops all remaining batches.
                check.LoadXml(retorno)

                Dim listaStatus As XmlNodeList = check.GetElementsByTagName("status")
                Try


                    ' success means exactly one status element whose first child reads 201; any
                    ' other count or code goes to the error branch.
                    If ((listaStatus.Count = 1) AndAlso (listaStatus(0).ChildNodes.Item(0).InnerText.Trim = "201")) Then

                        listaStatus = check.GetElementsByTagName("dadosRecepcaoLote")
                        ' the protocol is read by position as the third child of the first
                        ' dadosRecepcaoLote element, so a change in the reply layout changes what
                        ' is read.
                        Dim ProtocoloEnvioLote As String = listaStatus(0).ChildNodes.Item(2).InnerText.Trim

                        ' an empty protocol records nothing for the batch and shows no error.
                        If Not String.IsNullOrEmpty(ProtocoloEnvioLote) Then


                            Dim operacao As Integer = 3
                            ' operation 3 together with the protocol and this batch's ids is how
                            ' sent events are stored.
                            InserirEventosNoBanco(operacao, ProtocoloEnvioLote, ids)
                            Dim ipMaq As String = Utils.RetonaIPInternet()
                            Dim nomeMaquina As String = Utils.GetLocalIPAddress()
                            ' the history entry pairs the protocol with the selected event name,
                            ' the two machine values just read, the current time and the shared
                            ' firm and MAC values.
                            Utils.GravaHistoricosProtocoloEnviadosEsocial(NomeEventoSelecionado, ProtocoloEnvioLote, nomeMaquina, ipMaq, Date.Now, [Shared].cnpjGravalog, [Shared].mac)



                            ' the protocol is also saved against the same id list.
                            GravarProtocolo(ProtocoloEnvioLote, ids)

                        End If
                    Else
                        ' each status contributes "code - description" from its first and second
                        ' children, e.g. a status with children 401 and a text gives "401 - text".
                        For b As Integer = 0 To listaStatus.Count - 1 Step 1
                            mensagemString = mensagemString & vbNewLine & listaStatus.Item(b).ChildNodes.Item(0).InnerText.Trim & " - " & listaStatus.Item(b).ChildNodes.Item(1).InnerText.Trim & vbNewLine
                        Next
                        Utils.MsgBox10("Erro ao transmitir XML!", "Verifique as inconsistências a seguir", MsgBoxStyle.OkCancel)
                        erroTextBox.Text = mensagemString
                        exibirErro(True)
                        Cursor.Current = Cursors.Arrow
                    End If

                Catch ex As Exception
                    ' errors in reading the reply are shown and the loop moves on to the next
                    ' batch.
                    MessageBox.Show(ex.Message.ToString)
                End Try


            Next


        Catch ex As Exception
            ' anything else, such as the lot file failing to load or the send throwing, shows the
            ' full exception and stops at the current batch.
            MsgBox(ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' prints the validation errors through a Stimulsoft report template loaded from the reports
    ''' folder; the firm data and the error list are registered as its data sources.
    ''' </summary>
    Private Sub ImprimirRelacaoErros(listaErros As List(Of RelacaoErro))
        'codigo de impresao do stimulsoft
        Dim report As New Stimulsoft.Report.StiReport
        Dim firma = (New FirmaBusiness()).GetFirma
        Dim caminhoRelatorio = CaminhoPastaRelatorios & "\incosistencias.mrt"
        report.Load(caminhoRelatorio)
        ' the template's own database connections are cleared, so the report draws only on the
        ' data registered below.
        report.Dictionary.Databases.Clear()
        report.Dictionary.Variables("usuario").Value = Usuario
        report.RegData("firma", firma)
        report.RegData("list", listaErros)
        report.Show()
    End Sub

    ''' <summary>
    ''' validates each generated event against its schema. It collects the XML text, the error text
    ''' and a RelacaoErro list, then either handles the errors (export, print, return) or asks for
    ''' confirmation to transmit.
    ''' </summary>
    Public Sub VALIDA_XSD()
        statusLabel.Text = "Status: Validando Arquivo Xml ...."
        Try
            Dim aux As String = ""
            Dim auxMsgErros As String = ""
            Dim nameEvento As String = "" 'guarda o nome do evento para ser apresentado no txt de eventoss que deram erros
            Dim certificacao As String = ""   'guarda o ID do evento que gerou o erro
            Dim auxeventoerro11 As String = ""
            Dim eventoerro As String = ""
            xmlTextBox.Text = ""
            erroTextBox.Text = ""
            relacaoErroRichTextBox.Text = ""
            Dim listaErros As New List(Of RelacaoErro)
            ' the field points to the same list object, so errors added during the loop are
            ' visible through ultimaListaErros too.
            ultimaListaErros = listaErros
            BarraCarregamento.EditValue = 0
            ' the progress bar is advanced once per event, so its maximum is the event count.
            BarraCarregamento.Properties.Maximum = eventoList.Count

            Dim erroBusiness As New RelacaoErroBusiness()
            For Each item As Evento In eventoList 'exibindo os eventos gerados
                Dim VerificaXml As ValidacaoXsd = New Utils().VerificaXml(item)
                If Not IsNothing(item.Xml) Then
                    Dim stringXml = item.Xml
                    Dim xmlFormatado = New Utils().XmlBeautifier(stringXml)
                    ' when beautifying yields nothing, the raw XML is shown instead, so no event
                    ' is dropped from the XML text box.
                    If String.IsNullOrEmpty(xmlFormatado) Then
                        aux = aux & vbNewLine & " ------------------------------------------------------------------------------------------------------------------------------------------------------------------ " & vbNewLine & item.Xml.ToString
                    Else
                        aux = aux & vbNewLine & " ------------------------------------------------------------------------------------------------------------------------------------------------------------------ " & vbNewLine & xmlFormatado
                    End If
                End If

                ' a non-empty validation message means the event failed; an empty one means it
                ' passed.
                If Not (String.IsNullOrEmpty(VerificaXml.msgValidaXml.ToString)) Then 'verificando se ta duplicado
                    'se não for null  exibir as mensagens

                    For Each remover As Evento In eventoList
                        ' on each failing event, RemoveLOG is called for every event in the list,
                        ' not just the failing one, so with two failures every event is handled
                        ' twice.
                        Dim removerLOg As Integer = New InitiationBusiness().RemoveLOG(remover)

                    Next
                    ' name and description are overwritten on each failure, so the error header
                    ' shows only the last failing event, e.g. failures in A and C give a header
                    ' naming C.
                    nameEvento = item.Nome.ToUpper.ToString
                    eventoerro = eventoerro & VerificaXml.msgValidaXml.ToString & vbNewLine & " Para o IdEsocial = " & item.Id & vbNewLine & " ------------------------------------------------------------------------------------------------------------------------------------------------------------------ " & vbNewLine
                    ' this text is the same as eventoerro plus the formatted XML of the event; it
                    ' feeds both the error tab and the exported file.
                    auxeventoerro11 = auxeventoerro11 & VerificaXml.msgValidaXml.ToString & vbNewLine & " Para o IdEsocial = " & item.Id & vbNewLine & vbNewLine & New Utils().XmlBeautifier(item.Xml) & vbNewLine & " ------------------------------------------------------------------------------------------------------------------------------------------------------------------ " & vbNewLine
                    certificacao = item.Descricao.ToString
                    exibirErro(True)
                    Cursor.Current = Cursors.Arrow


                    ' a RelacaoErro is built for each failing event using the shared error
                    ' descriptions, and the list is later given to the printed report.
                    Dim erroEncontrado = erroBusiness.ListaErros(item, VerificaXml, listaDescricaoErrosRelatorio)
                    listaErros.Add(erroEncontrado)
                End If
                ' lets the form repaint so the progress bar and labels update during a long
                ' validation.
                Application.DoEvents()
                BarraCarregamento.EditValue += 1
            Next
            xmlTextBox.Text = aux
            erroTextBox.Text = "Erros encontrados no evento " & nameEvento & " - " & certificacao & vbNewLine & eventoerro
            relacaoErroRichTextBox.Text = auxeventoerro11

            ' any failure leads here: the user is warned, the lists are cleared and the method
            ' returns without ever offering to transmit.
            If ((Not String.IsNullOrEmpty(eventoerro))) Then 'verificando se wxiste erro

                Utils.MsgBox10(nameEvento & " - " & "A estrutura do arquivo XML está em desconformidade com o esquema XSD!", "Confira a lista de erros e gere novamente os arquivos", MsgBoxStyle.OkCancel)
                ' the lists are cleared before export and print, which still work because they use
                ' the local strings and listaErros built above.
                LimparListas()
                ' exporta os erros
                Dim respostaExportar As DialogResult = MessageBox.Show("Gostaria de Importar encontradas? ", "Erros Encontrados", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If respostaExportar = DialogResult.Yes Then
                    errosXmlSaveFileDialog.Filter = "txt files (*.txt)|*.txt|All files (*.*)|*.*"
                    errosXmlSaveFileDialog.FilterIndex = 1
                    errosXmlSaveFileDialog.RestoreDirectory = True
                    If errosXmlSaveFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then

                        ' the file is written from auxeventoerro11, so it holds each error
                        ' together with the XML of its event.
                        Dim grav = New Utils().ExportaErrosValidacaoXml(auxeventoerro11, errosXmlSaveFileDialog.FileName)

                        If grav = True Then
                            MessageBox.Show("Arquivo Criado com Sucesso", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Dim dialogResult2 As DialogResult = MessageBox.Show("Gostaria de Abrir o local do arquivo?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                            If dialogResult2 = DialogResult.Yes Then
                                Dim directorio As String = System.IO.Path.GetDirectoryName(errosXmlSaveFileDialog.FileName)
                                ' opens Explorer on the folder of the saved file, not on the file
                                ' itself.
                                Process.Start("explorer.exe", directorio)

                            End If
                        End If

                    End If


                End If
                ' printing is offered whether or not the export was accepted.
                Dim result As DialogResult = MessageBox.Show("Gostaria de Imprimir encontradas? ", "Erros Encontrados", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If result = DialogResult.Yes Then
                    ImprimirRelacaoErros(listaErros)
                End If
                Return


            ElseIf String.IsNullOrEmpty(eventoerro) And (eventoList.Count > 0) Then

                ' reached only when no event failed and at least one exists; with an empty list
                ' the method ends without asking anything.
                Dim result As DialogResult = MessageBox.Show("Deseja Realmente Transmitir ao Esocial as informações para o Esocial? ", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

                ' answering No clears the lists, while Yes returns with eventoList intact.
                If result = DialogResult.No Then

                    LimparListas()

                    Exit Sub

                End If

            End If
        Catch ex As Exception
            ' an exception during validation is shown in full and the lists are cleared, as on the
            ' failure path.
            MsgBox(ex.ToString())
            LimparListas()
        End Try

    End Sub


    Private Sub prazoSimpleButton_Click(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' every close attempt asks for confirmation; answering No cancels the close, any other answer
    ''' lets it proceed.
    ''' </summary>
    Private Sub PrincipalForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Dim x = Utils.MsgBox10("Você esta saindo do Esocial!", "Deseja realmente sair?", MsgBoxStyle.YesNo)
        If x = DialogResult.No Then
            e.Cancel = True
        End If
    End Sub

    Private Sub XtraTabControl1_SelectedPageChanging(sender As Object, e As DevExpress.XtraTab.TabPageChangingEventArgs) Handles principalXtraTabControl.SelectedPageChanging
    End Sub


#End Region

End Class
