''' <summary>
''' Builds evtFechaEvPer eSocial events, one per record from S1299Business.RETORNA_DADOS, each with
''' ideEvento, ideEmpregador and an infoFech block. It returns the records that passed
''' Utils.SignXmlFile2 and Utils.Envelopar. The caller's eventoList both feeds RETORNA_DADOS and
''' receives each packaged Evento. Files live under [Shared].CaminhoPastaXml, where evento.xml is
''' rewritten for every record and handed with eventoSigned.xml to the signer. ArquivoEmUso opens
''' and closes a path to tell a sharing or lock conflict apart from other I/O outcomes.
''' </summary>
Public Class S1299

    ''' <summary>
    ''' Another handle holding the file makes the no-sharing open fail; that case is reported as
    ''' True instead of thrown.
    ''' </summary>
    Public Function ArquivoEmUso(arquivo As String) As Boolean
        ArquivoEmUso = False
        Try


            Using IO.File.Open(arquivo, IO.FileMode.Open)
            End Using
        Catch ioex As IO.IOException
            Dim errorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(ioex) And &HFFFF
            ' 32 = The process cannot access the file because it is being used by another process.
            ' 33 = The process cannot access the file because another process has locked a portion of the file.
            ' The process cannot access the file 'Filename' because it is being used by another process.
            ArquivoEmUso = (errorCode = 32 OrElse errorCode = 33)
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Returns the packaged records, or Nothing after a signing failure or any exception. Both of
    ''' those trim eventoList back to its entry size, and an exception also shows a message box. An
    ''' empty list, not Nothing, results when no record is packaged.
    ''' </summary>
    Public Function Gera(eventoList As List(Of Evento)) As List(Of S1299Mapping)
        ' Taken before RETORNA_DADOS receives the list, so anything appended to it from here on,
        ' by that call or by the loop, is removed on rollback.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim result As New List(Of S1299Mapping)
            Dim mappingList As List(Of S1299Mapping) = (New S1299Business).RETORNA_DADOS(eventoList)
            Dim eventoAtual As New Evento
            Dim identificador As Integer

            For Each entity In mappingList
                eventoAtual = New Evento
                eventoAtual.Nome = "S1299"
                ' Stamped before the Id check, so a record the user declines is still stamped.
                entity.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                eventoAtual.Descricao = "Fechamento dos Eventos Periódicos"
                eventoAtual.Grupo = CStr((New Utils).GetGrupo(eventoAtual.Nome))
                eventoAtual.Schema = "http://www.esocial.gov.br/schema/evt/evtFechaEvPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoAtual.Nome), [Shared].VersaoEsocial)
                eventoAtual.XSD = Utils.eventoXml(eventoAtual.Nome)
                ' Year-month validity, where a Mes of "9" becomes "09". FimValid keeps whatever a
                ' new Evento holds.
                eventoAtual.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                Using writer = New System.Xml.XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                    Dim alterandoEvento As Boolean = False
                    ' An Id of Nothing or "0" gets a fresh one, and the = test on Nothing does not
                    ' throw. The counter starts at the Integer default of 0.
                    If entity.IdESocial = "0" OrElse IsNothing(entity.IdESocial) Then
                        eventoAtual.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & identificador.ToString().PadLeft(5, "0")
                        identificador += 1
                    Else
                        If Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S1299 já enviado", MsgBoxStyle.YesNo) = DialogResult.Yes Then
                            eventoAtual.Id = entity.IdESocial
                            alterandoEvento = True
                        Else
                            ' Skipping leaves this record out of result and eventoList, with
                            ' nothing signed.
                            Continue For
                        End If
                    End If
                    entity.IdESocial = eventoAtual.Id
                    writer.Formatting = System.Xml.Formatting.Indented
                    writer.WriteStartDocument()
                    writer.WriteStartElement("eSocial")
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtFechaEvPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoAtual.Nome), [Shared].VersaoEsocial))

                    writer.WriteStartElement("evtFechaEvPer")
                    writer.WriteAttributeString("Id", entity.IdESocial)

                    writer.WriteStartElement("ideEvento")
                    writer.WriteElementString("indApuracao", entity.indApuracao.IntegerToString())
                    writer.WriteElementString("perApur", entity.perApur.StringOrNothing())
                    ' An empty text form of indGuia leaves the element out.
                    If Not String.IsNullOrEmpty(entity.indGuia.IntegerToString()) Then
                        writer.WriteElementString("indGuia", entity.indGuia.IntegerToString())
                    End If
                    writer.WriteElementString("tpAmb", entity.tpAmb.IntegerToString())
                    writer.WriteElementString("procEmi", entity.procEmi.IntegerToString())
                    writer.WriteElementString("verProc", entity.verProc)
                    writer.WriteEndElement() 'ideEvento

                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", entity.tpInsc.IntegerToString())
                    writer.WriteElementString("nrInsc", entity.nrInsc)
                    writer.WriteEndElement() 'ideEmpregador

                    ' evtRemun through evtInfoComplPer are always written, in this order.
                    ' transDCTFWeb follows only when non-empty.
                    writer.WriteStartElement("infoFech")
                    writer.WriteElementString("evtRemun", entity.evtRemun)
                    writer.WriteElementString("evtPgtos", entity.evtPgtos)
                    writer.WriteElementString("evtComProd", entity.evtComProd)
                    writer.WriteElementString("evtContratAvNP", entity.evtContratAvNP)
                    writer.WriteElementString("evtInfoComplPer", entity.evtInfoComplPer)
                    If Not String.IsNullOrEmpty(entity.transDCTFWeb) Then
                        writer.WriteElementString("transDCTFWeb", entity.transDCTFWeb)
                    End If
                    writer.WriteEndElement() 'infoFech

                    ' Closes evtFechaEvPer. The writer is closed by the end of Using before
                    ' SignXmlFile2 is given the path.
                    writer.WriteEndElement() 'evento
                    writer.WriteEndElement() 'eSocial
                    writer.Close()
                    writer.Dispose()
                End Using

                ' Failing here returns Nothing for the whole call, so records handled before it
                ' are not reported either.
                If Not (New Utils).SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                If (New Utils).Envelopar(eventoAtual) Then
                    ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(eventoAtual)
                    result.Add(entity)
                End If

            Next
            Return result
        Catch ex As Exception
            ' Rollback relies on qtdInicial, so events appended for earlier records in this call
            ' are removed before the message is shown.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S1299!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try
    End Function

End Class
