' Builds one signed eSocial S1207 benefit event file for each record returned by
' S1207Business.RETORNA_DADOS, and returns the records that Utils.Envelopar accepts. For each
' record, Gera overwrites evento.xml in [Shared].CaminhoPastaXml, signs it into eventoSigned.xml
' with [Shared].Certificado, and only then passes the Evento to Envelopar. The shared files force
' these steps to run in that order, one record at a time. Accepted events go to the caller's
' eventoList, and PrincipalForm's progress bar follows the loop. ArquivoEmUso checks whether a
' path is held open by another handle.
Imports System.IO
Imports System.Xml

Public Class S1207
    ''' <summary>
    ''' Returns True only when opening the file fails with Win32 error 32 or 33, a sharing or lock
    ''' violation taken from the low 16 bits of the HRESULT. An open that succeeds and a missing
    ''' file both give False, and exceptions that are not IOException propagate.
    ''' </summary>
    Public Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Dim emUso As Boolean

        Try
            Using f = File.Open(arquivo, FileMode.Open)
            End Using
        Catch e As IOException
            Dim errorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(e) And (&HFFFF)
            emUso = errorCode = 32 OrElse errorCode = 33
        End Try

        Return emUso
    End Function

    ''' <summary>
    ''' Returns the enveloped mappings, or Nothing. An exception shows an error message and removes
    ''' the events this call added to eventoList. A signing failure removes them too.
    ''' </summary>
    Public Function Gera(eventoList As List(Of Evento), Optional ByVal listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S1207Mapping)
        ' Suffix counter for new Ids. It restarts at zero on each call and advances only when a
        ' new Id is generated.
        Dim contadorXml As Integer
        ' Size of eventoList on entry. Both rollbacks remove everything from this index on, e.g. 5
        ' entries after starting at 3 means RemoveRange(3, 2).
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim listaXmlGerado = New List(Of S1207Mapping)
            ' One event file is produced for each returned S1207Mapping. listaNumeroRecibo is
            ' forwarded unchanged to the data layer.
            Dim retPesquisaXml As List(Of S1207Mapping) = New S1207Business().RETORNA_DADOS(listaNumeroRecibo)

            PrincipalForm.BarraCarregamento.EditValue = 0
            PrincipalForm.BarraCarregamento.Properties.Maximum = retPesquisaXml.Count

            PrincipalForm.statusLabel.Text = "Status: Gerando Arquivo Xml ...."
            Dim evento As Evento = New Evento

            'GERA O ARQUIVO XML PARA CADA CPF
            For Each itemXml In retPesquisaXml
                evento = New Evento
                evento.Nome = "S1207"
                itemXml.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                evento.Descricao = "Benefícios - Entes Públicos"
                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtBenPrRP/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                ' The validity start is the year, a dash and the month padded to two digits, e.g.
                ' Mes "7" becomes "07".
                evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                evento.FimValid = ""
                Dim fileInUse As Boolean = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                ' Creating the writer truncates or creates evento.xml, replacing the previous
                ' record's file.
                Dim writer As XmlTextWriter = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                Try
                    Dim retificar As Boolean = False
                    ' Nothing or "0" marks a record without an Id. Any other value, including an
                    ' empty string, leads to the confirmation prompt.
                    If itemXml.IdESocial = "0" OrElse IsNothing(itemXml.IdESocial) Then
                        ' The new Id is Utils.GetID for the employer's CNPJ with the counter
                        ' appended as five digits, e.g. 3 becomes "00003".
                        evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & contadorXml.ToString.PadLeft(5, "0")

                        contadorXml += 1
                    Else
                        ' Answering No skips the record with Continue For. The Finally still
                        ' disposes the writer, and the record is neither signed nor returned.
                        Dim msgResult = Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S1207 já enviado", MsgBoxStyle.YesNo)
                        If msgResult = Windows.Forms.DialogResult.Yes Then
                            evento.Id = itemXml.IdESocial
                            retificar = True
                        Else
                            Continue For
                        End If
                    End If

                    itemXml.IdESocial = evento.Id

                    writer.Formatting = Formatting.Indented
                    writer.WriteStartDocument()
                    writer.WriteStartElement("eSocial")
                    ' The root namespace is built the same way as evento.Schema above, so a change
                    ' to one must be repeated in the other.
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtBenPrRP/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))
                    writer.WriteStartElement("evtBenPrRP")
                    writer.WriteAttributeString("Id", itemXml.IdESocial)

                    writer.WriteStartElement("ideEvento")
                    writer.WriteElementString("indRetif", IntegerToString(itemXml.indRetif))


                    ' nrRecibo is emitted only when it has text.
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

                    ' The beneficiary block holds only the CPF and closes at once, so dmDev
                    ' follows it under evtBenPrRP.
                    writer.WriteStartElement("ideBenef")
                    writer.WriteElementString("cpfBenef", itemXml.Cpf)
                    writer.WriteEndElement()


                    ' Each dmDev carries its ideDmDev and nrBeneficio, then infoPerApur and
                    ' infoPerAnt only when their lists are not Nothing. An empty but existing list
                    ' still writes the wrapper.
                    For Each itemDmDev As S1207DmDev In itemXml.listaDmDev
                        writer.WriteStartElement("dmDev")
                        writer.WriteElementString("ideDmDev", itemDmDev.ideDmDev)
                        writer.WriteElementString("nrBeneficio", itemDmDev.nrBeneficio)

                        If Not IsNothing(itemDmDev.listaInfoPerApur_IdeEstab) Then


                            writer.WriteStartElement("infoPerApur")
                            For Each itemInfoPerApur As S1207InfoPerApur_IdeEstab In itemDmDev.listaInfoPerApur_IdeEstab
                                writer.WriteStartElement("ideEstab")
                                writer.WriteElementString("tpInsc", IntegerToString(itemInfoPerApur.tpInsc)) 'CNPJ
                                writer.WriteElementString("nrInsc", itemInfoPerApur.nrInsc)

                                ' Items sit directly under ideEstab, with no remunPerApur level
                                ' between them.
                                For Each itemItensRemun As S1207InfoPerApur_ItensRemun In itemInfoPerApur.listaInfoPerApur_ItensRemun
                                    writer.WriteStartElement("itensRemun")
                                    writer.WriteElementString("codRubr", itemItensRemun.codRubr)
                                    writer.WriteElementString("ideTabRubr", itemItensRemun.ideTabRubr)

                                    ' qtdRubr and fatorRubr are left out when DecimalToString
                                    ' gives no text. vrRubr and indApurIR are always written.
                                    If Not String.IsNullOrEmpty(DecimalToString(itemItensRemun.qtdRubr)) Then
                                        writer.WriteElementString("qtdRubr", DecimalToString(itemItensRemun.qtdRubr))
                                    End If

                                    If Not String.IsNullOrEmpty(DecimalToString(itemItensRemun.fatorRubr)) Then
                                        writer.WriteElementString("fatorRubr", DecimalToString(itemItensRemun.fatorRubr))
                                    End If

                                    writer.WriteElementString("vrRubr", DecimalToString(itemItensRemun.vrRubr))
                                    writer.WriteElementString("indApurIR", IntegerToString(itemItensRemun.indApurIR)) 'campo obrigatório
                                    writer.WriteEndElement()
                                Next

                                writer.WriteEndElement()
                            Next
                            writer.WriteEndElement()
                        End If


                        ' Earlier periods follow the same shape: each idePeriodo holds
                        ' establishments, and each establishment holds its items.
                        If Not IsNothing(itemDmDev.listaInfoPerAnt_IdePeriodo) Then
                            writer.WriteStartElement("infoPerAnt")
                            For Each itemInfoPerAnt As S1207InfoPerAnt_IdePeriodo In itemDmDev.listaInfoPerAnt_IdePeriodo
                                writer.WriteStartElement("idePeriodo")
                                writer.WriteElementString("perRef", itemInfoPerAnt.perRef)

                                For Each itemIdeEstab As S1207InfoPerAnt_IdeEstab In itemInfoPerAnt.listaInfoPerAnt_IdeEstab
                                    writer.WriteStartElement("ideEstab")
                                    writer.WriteElementString("tpInsc", IntegerToString(itemIdeEstab.tpInsc)) 'CNPJ
                                    writer.WriteElementString("nrInsc", itemIdeEstab.nrInsc)

                                    For Each itensRemun As S1207InfoPerAnt_ItensRemun In itemIdeEstab.listaInfoPerAnt_ItensRemun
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
                                        ' This indApurIR reads the property's Value and converts
                                        ' it with CStr, instead of going through IntegerToString
                                        ' as the other item writes do.
                                        writer.WriteElementString("indApurIR", CStr(itensRemun.indApurIR.Value))

                                        writer.WriteEndElement()
                                    Next

                                    writer.WriteEndElement()
                                Next
                                writer.WriteEndElement()
                            Next
                            writer.WriteEndElement()

                        End If
                        ' Fim infoPerAnt

                        writer.WriteEndElement()
                    Next

                    ' Closes evtBenPrRP and eSocial. Close flushes evento.xml to disk so the
                    ' signing step reads the complete document.
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.Close()
                    writer.Dispose()
                Finally
                    ' Disposing here releases the file handle even after an exception or a skipped
                    ' record.
                    If Not writer Is Nothing Then
                        writer.Dispose()
                    End If
                End Try

                ' A signing failure returns Nothing and removes every event this call added,
                ' including events already enveloped for earlier records.
                If Not New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                fileInUse = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                ' Only an accepted envelope adds the event and its mapping. A False result drops
                ' just this record.
                If New Utils().Envelopar(evento) Then
                    fileInUse = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(evento)
                    listaXmlGerado.Add(itemXml)
                End If

                ' Lets the form repaint the progress bar before the next record.
                Application.DoEvents()
                PrincipalForm.BarraCarregamento.EditValue += 1
            Next

            Return listaXmlGerado
        Catch ex As Exception
            ' On any exception, this call's additions are removed and MsgBox10 shows the exception
            ' message. The button the user presses does not change the outcome, which is Nothing.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S1207!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try
    End Function
End Class
