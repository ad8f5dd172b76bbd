' Builds one signed eSocial S1202 event file for each remuneration record returned by
' S1202Business.RETORNA_DADOS, and collects the records that Utils.Envelopar accepts. For each
' record, Gera writes a fixed evento.xml in [Shared].CaminhoPastaXml with an XmlTextWriter. It
' then signs that file into eventoSigned.xml with [Shared].Certificado and passes the Evento to
' Envelopar. Every record reuses the same two files, so these steps must finish for one record
' before the next record starts. Accepted events are appended to the caller's eventoList and their
' mappings to the returned list, while PrincipalForm's progress bar and status label follow the
' loop. ArquivoEmUso checks whether a path is locked by another handle.
Imports System.IO
Imports System.Xml

Public Class S1202
    ''' <summary>
    ''' Reports whether opening the file fails with a Windows sharing or lock violation. A file that
    ''' opens returns False. A missing file also raises an IOException, but with a different error
    ''' code, so it also returns False. Exceptions that are not IOException, such as access denied,
    ''' propagate to the caller.
    ''' </summary>
    Public Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Dim emUso As Boolean

        Try
            ' File.Open with only a FileMode requests read/write access and no sharing, so any
            ' other open handle on the file makes it fail; Using releases the probe handle at
            ' once.
            Using f = File.Open(arquivo, FileMode.Open)
            End Using
        Catch e As IOException
            ' The low 16 bits of the HRESULT hold the Win32 error code, e.g. 0x80070020 And 0xFFFF
            ' gives 32, the sharing-violation code; 33 is the lock-violation code.
            Dim errorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(e) And (&HFFFF)
            emUso = errorCode = 32 OrElse errorCode = 33
        End Try

        Return emUso
    End Function

    ''' <summary>
    ''' Returns the mappings whose envelope succeeded, in input order. Returns Nothing if signing
    ''' fails or any exception is raised; both remove the events this call added to eventoList.
    ''' </summary>
    Public Function Gera(eventoList As List(Of Evento), Optional ByVal listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S1202Mapping)
        ' Sequence for the suffix of newly generated Ids. It restarts at zero on every call and
        ' advances only for records without a previous Id, so the first two new records of a run
        ' get 00000 and 00001.
        Dim contadorXml As Integer
        ' Size of eventoList before this call adds anything. The rollbacks below cut the list back
        ' to it, e.g. a list of 3 that gains 2 events before a failure is trimmed with
        ' RemoveRange(3, 2).
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim listaXmlGerado = New List(Of S1202Mapping)
            ' Each returned S1202Mapping becomes one event file. listaNumeroRecibo goes straight
            ' to the data layer, which decides which records come back.
            Dim retPesquisaXml As List(Of S1202Mapping) = New S1202Business().RETORNA_DADOS(listaNumeroRecibo)

            ' The bar's maximum is the record count. It is advanced only at the end of the loop
            ' body, after the envelope step.
            PrincipalForm.BarraCarregamento.EditValue = 0
            PrincipalForm.BarraCarregamento.Properties.Maximum = retPesquisaXml.Count

            PrincipalForm.statusLabel.Text = "Status: Gerando Arquivo Xml ...."
            Dim evento As Evento = New Evento

            'GERA O ARQUIVO XML PARA CADA CPF
            For Each itemXml In retPesquisaXml
                ' A new Evento for every record, because each instance added to eventoList must
                ' keep its own Id and metadata.
                evento = New Evento
                evento.Nome = "S1202"
                ' Records the generation time on the mapping in a sortable 24-hour format.
                itemXml.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                evento.Descricao = "Remuneração de servidor vinculado a Regime Próprio de Previd. Social"
                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                ' The namespace ends with the XSD version that Utils.RetornaVersaoXSD picks for
                ' this event's XSD and the configured eSocial version. The same string is written
                ' as the root xmlns below, so the two must stay in step.
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtRmnRPPS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                ' The start of validity is Ano, a dash, and the month left-padded to two digits,
                ' so a Mes of "3" becomes "03". No end of validity is set.
                evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                evento.FimValid = ""
                Dim fileInUse As Boolean = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                ' Creating the writer creates or truncates evento.xml, so the previous record's
                ' content is lost from here on. A Nothing encoding makes it write UTF-8.
                Dim writer As XmlTextWriter = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                Try
                    Dim retificar As Boolean = False
                    ' A record counts as new when IdESocial is Nothing or "0". An empty string
                    ' matches neither and goes to the confirmation prompt.
                    If itemXml.IdESocial = "0" OrElse IsNothing(itemXml.IdESocial) Then
                        ' A new Id is what Utils.GetID returns for the employer's CNPJ, followed
                        ' by the counter as five zero-padded digits, e.g. counter 12 appends
                        ' "00012".
                        evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & contadorXml.ToString.PadLeft(5, "0")

                        contadorXml += 1
                    Else
                        ' A record that already has an Id needs the user's confirmation. Yes
                        ' reuses the stored Id. No skips the record through Continue For, after
                        ' the Finally disposes the writer, so nothing is signed, enveloped or
                        ' returned for it.
                        Dim msgResult = Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S1202 já enviado", MsgBoxStyle.YesNo)
                        If msgResult = Windows.Forms.DialogResult.Yes Then
                            evento.Id = itemXml.IdESocial
                            retificar = True
                        Else
                            Continue For
                        End If
                    End If

                    ' Stores the Id back on the mapping, so the returned list carries the same
                    ' value as the Id attribute written next.
                    itemXml.IdESocial = evento.Id

                    ' Every WriteStartElement below is matched by a WriteEndElement in strict
                    ' nesting order; removing or moving one shifts all later content into the
                    ' wrong parent. Indentation affects only the layout.
                    writer.Formatting = Formatting.Indented
                    writer.WriteStartDocument()
                    writer.WriteStartElement("eSocial")
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtRmnRPPS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))
                    writer.WriteStartElement("evtRmnRPPS")
                    writer.WriteAttributeString("Id", itemXml.IdESocial)

                    writer.WriteStartElement("ideEvento")
                    writer.WriteElementString("indRetif", IntegerToString(itemXml.indRetif))


                    ' nrRecibo is optional and is emitted between indRetif and indApuracao only
                    ' when it has text.
                    If Not String.IsNullOrEmpty(itemXml.nrRecibo) Then
                        writer.WriteElementString("nrRecibo", itemXml.nrRecibo)
                    End If
                    writer.WriteElementString("indApuracao", IntegerToString(itemXml.indApuracao))
                    writer.WriteElementString("perApur", itemXml.perApur)
                    writer.WriteElementString("tpAmb", IntegerToString(itemXml.tpAmb))
                    writer.WriteElementString("procEmi", IntegerToString(itemXml.procEmi))
                    writer.WriteElementString("verProc", itemXml.verProc)
                    writer.WriteEndElement()

                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", IntegerToString(itemXml.tpInsc)) 'CNPJ
                    writer.WriteElementString("nrInsc", itemXml.nrInsc)
                    writer.WriteEndElement()

                    writer.WriteStartElement("ideTrabalhador")
                    writer.WriteElementString("cpfTrab", itemXml.cpf)


                    ' infoComplem opens when any one of these six values is non-empty. Once it is
                    ' open, nmTrab and dtNascto are always written, even as empty elements. The
                    ' succession group also needs cnpjOrgaoAnt.
                    If Not String.IsNullOrEmpty(itemXml.nmTrab) Or Not String.IsNullOrEmpty(DateToString(itemXml.dtNascto)) Or Not String.IsNullOrEmpty(itemXml.cnpjOrgaoAnt) Or
                        Not String.IsNullOrEmpty(itemXml.matricAnt) Or Not String.IsNullOrEmpty(DateToString(itemXml.dtExercicio)) Or Not String.IsNullOrEmpty(itemXml.observacao) Then
                        writer.WriteStartElement("infoComplem")
                        writer.WriteElementString("nmTrab", itemXml.nmTrab)
                        writer.WriteElementString("dtNascto", DateToString(itemXml.dtNascto))
                        If Not String.IsNullOrEmpty(itemXml.cnpjOrgaoAnt) Then
                            ' Inside sucessaoVinc, matricAnt and observacao are optional, but
                            ' dtExercicio is written even when empty.
                            writer.WriteStartElement("sucessaoVinc")
                            writer.WriteElementString("cnpjOrgaoAnt", itemXml.cnpjOrgaoAnt)
                            If Not String.IsNullOrEmpty(itemXml.matricAnt) Then
                                writer.WriteElementString("matricAnt", itemXml.matricAnt)
                            End If
                            writer.WriteElementString("dtExercicio", DateToString(itemXml.dtExercicio))
                            If Not String.IsNullOrEmpty(itemXml.observacao) Then
                                writer.WriteElementString("observacao", itemXml.observacao)
                            End If
                            writer.WriteEndElement()
                        End If
                        writer.WriteEndElement()

                    End If


                    ' Closes ideTrabalhador, so the dmDev blocks that follow are its siblings
                    ' under evtRmnRPPS.
                    writer.WriteEndElement()

                    ' One dmDev per entry. infoPerApur and infoPerAnt are nested only when their
                    ' lists are not Nothing, and a list that exists but is empty still yields an
                    ' empty wrapper element.
                    For Each itemDmDev As S1202DmDev In itemXml.listaDmDev
                        writer.WriteStartElement("dmDev")
                        writer.WriteElementString("ideDmDev", StringOrNothing(itemDmDev.ideDmDev))
                        writer.WriteElementString("codCateg", IntegerToString(itemDmDev.codCateg))

                        If Not IsNothing(itemDmDev.listaInfoPerApur) Then
                            writer.WriteStartElement("infoPerApur")
                            For Each itemInfoPerApur As S1202InfoPerApurIdeEstab In itemDmDev.listaInfoPerApur
                                writer.WriteStartElement("ideEstab")
                                writer.WriteElementString("tpInsc", IntegerToString(itemInfoPerApur.tpInsc)) 'CNPJ
                                writer.WriteElementString("nrInsc", itemInfoPerApur.nrInsc)

                                For Each itemRemunPerApur As S1202InfoPerApurRenumPerApur In itemInfoPerApur.listaInfoPerApurRemunPerApur
                                    writer.WriteStartElement("remunPerApur")

                                    ' matricula is written only when it has text. Each
                                    ' remunPerApur then holds one itensRemun per item in its list.
                                    If Not String.IsNullOrEmpty(itemRemunPerApur.matricula) Then
                                        writer.WriteElementString("matricula", itemRemunPerApur.matricula)
                                    End If

                                    For Each itemItensRemun As S1202InfoPerApurItensRemun In itemRemunPerApur.listaInfoPerApurItensRemun
                                        writer.WriteStartElement("itensRemun")
                                        writer.WriteElementString("codRubr", itemItensRemun.codRubr)
                                        writer.WriteElementString("ideTabRubr", itemItensRemun.ideTabRubr)

                                        ' qtdRubr and fatorRubr appear only when DecimalToString
                                        ' returns text, while vrRubr and indApurIR below are
                                        ' written even when their text is empty.
                                        If Not String.IsNullOrEmpty(DecimalToString(itemItensRemun.qtdRubr)) Then
                                            writer.WriteElementString("qtdRubr", DecimalToString(itemItensRemun.qtdRubr))
                                        End If

                                        If Not String.IsNullOrEmpty(DecimalToString(itemItensRemun.fatorRubr)) Then
                                            writer.WriteElementString("fatorRubr", DecimalToString(itemItensRemun.fatorRubr))
                                        End If

                                        writer.WriteElementString("vrRubr", DecimalToString(itemItensRemun.vrRubr))
                                        writer.WriteElementString("indApurIR", IntegerToString(itemItensRemun.indApurIR)) 'campo obrigatório
                                        '14.02.18 descFolha só será enviada quando for Seguro
                                        If Not IsNothing(itemItensRemun.descFolha) Then
                                            ' The descFolha group is written only when the item
                                            ' has one and its natRubr equals "9253". In every
                                            ' other case it is left out with no message.
                                            If itemItensRemun.natRubr = "9253" Then
                                                writer.WriteStartElement("descFolha")
                                                writer.WriteElementString("tpDesc", IntegerToString(itemItensRemun.descFolha.tpDesc))
                                                writer.WriteElementString("instFinanc", StringOrNothing(itemItensRemun.descFolha.instFinanc))
                                                writer.WriteElementString("nrDoc", StringOrNothing(itemItensRemun.descFolha.nrDoc))
                                                If Not String.IsNullOrEmpty(itemItensRemun.descFolha.observacao) Then
                                                    writer.WriteElementString("observacao", StringOrNothing(itemItensRemun.descFolha.observacao))
                                                End If
                                                writer.WriteEndElement()
                                            End If
                                        End If
                                        writer.WriteEndElement()
                                    Next

                                    writer.WriteEndElement()
                                Next
                                writer.WriteEndElement()
                            Next
                            writer.WriteEndElement()
                        End If


                        If Not IsNothing(itemDmDev.listaInfoPerAnt_IdePeriodo) Then
                            writer.WriteStartElement("infoPerAnt")
                            ' remunOrgSuc is written once for the whole infoPerAnt, before its
                            ' list of reference periods.
                            writer.WriteElementString("remunOrgSuc", itemDmDev.remunOrgSuc)
                            For Each itemInfoPerAnt As S1202InfoPerAntIdePeriodo In itemDmDev.listaInfoPerAnt_IdePeriodo
                                writer.WriteStartElement("idePeriodo")
                                writer.WriteElementString("perRef", itemInfoPerAnt.perRef)

                                ' Each period nests establishments, then remunPerAnt entries, then
                                ' items, mirroring the infoPerApur tree above but without
                                ' descFolha.
                                For Each itemIdeEstab As S1202InfoPerAntIdeEstab In itemInfoPerAnt.listaInfoPerAnt_IdeEstab
                                    writer.WriteStartElement("ideEstab")
                                    writer.WriteElementString("tpInsc", IntegerToString(itemIdeEstab.tpInsc)) 'CNPJ
                                    writer.WriteElementString("nrInsc", itemIdeEstab.nrInsc)

                                    For Each itemRemunPerAnt As S1202InfoPerAntRemunPerAnt In itemIdeEstab.listaInfoPerAntRenumPerAnt
                                        writer.WriteStartElement("remunPerAnt")

                                        If Not String.IsNullOrEmpty(itemRemunPerAnt.matricula) Then
                                            writer.WriteElementString("matricula", itemRemunPerAnt.matricula)
                                        End If

                                        For Each itensRemun As S1202InfoPerAntItensRenum In itemRemunPerAnt.listaInfoPerAntItensRemun
                                            writer.WriteStartElement("itensRemun")


                                            writer.WriteElementString("codRubr", itensRemun.codRubr)
                                            writer.WriteElementString("ideTabRubr", itensRemun.ideTabRubr)

                                            If Not String.IsNullOrEmpty(DecimalToString(itensRemun.qtdRubr)) Then
                                                writer.WriteElementString("qtdRubr", DecimalToString(itensRemun.qtdRubr))
                                            End If

                                            If Not String.IsNullOrEmpty(DecimalToString(itensRemun.fatorRubr)) Then
                                                writer.WriteElementString("fatorRubr", DecimalToString(itensRemun.fatorRubr))
                                            End If

                                            writer.WriteElementString("vrRubr", DecimalToString(itensRemun.vrRubr))
                                            writer.WriteElementString("indApurIR", IntegerToString(itensRemun.indApurIR))

                                            writer.WriteEndElement()
                                        Next

                                        writer.WriteEndElement()
                                    Next
                                    writer.WriteEndElement()
                                Next
                                writer.WriteEndElement()
                            Next
                            writer.WriteEndElement()
                        End If

                        writer.WriteEndElement()
                    Next

                    ' Closes evtRmnRPPS and then eSocial. Close flushes and releases evento.xml,
                    ' which must happen before SignXmlFile2 reads the file.
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.Close()
                    writer.Dispose()
                Finally
                    ' Disposing in Finally releases the file handle even when writing throws or
                    ' the record is skipped, so the next record can recreate evento.xml.
                    If Not writer Is Nothing Then
                        writer.Dispose()
                    End If
                End Try

                ' Signing reads evento.xml and writes eventoSigned.xml with the configured
                ' certificate. A failure ends the whole call and removes every event added earlier
                ' in this run, including ones already enveloped.
                If Not New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                fileInUse = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                ' The event and its mapping are recorded only when Envelopar returns True. A False
                ' result drops this record but keeps the earlier ones.
                If New Utils().Envelopar(evento) Then
                    fileInUse = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(evento)
                    listaXmlGerado.Add(itemXml)
                End If

                ' Processes pending window messages so the progress bar and status label can
                ' repaint between records.
                Application.DoEvents()
                PrincipalForm.BarraCarregamento.EditValue += 1
            Next

            Return listaXmlGerado
        Catch ex As Exception
            ' Any exception, whether from the data layer, a prompt, the writer or the envelope
            ' step, rolls back this call's additions, shows the full exception text and returns
            ' Nothing.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            MsgBox(ex.ToString)

            Return Nothing
        End Try
    End Function
End Class
