''' <summary>
''' Creates evtReabreEvPer eSocial events, one per record from S1298Business.RETORNA_DADOS, and
''' returns the records that got through Utils.SignXmlFile2 and Utils.Envelopar. Gera stamps each
''' record's dataHora and fills an Evento with schema, XSD and validity. It then writes evento.xml
''' under [Shared].CaminhoPastaXml and passes it with eventoSigned.xml from that folder to the
''' signer before calling Envelopar. ArquivoEmUso checks a path for a sharing or lock conflict by
''' opening and closing it. One evento.xml serves the whole batch, so a record's write and sign
''' steps end before the next record rewrites it.
''' </summary>
Public Class S1298

    ''' <summary>
    ''' Returns True only for an IOException whose low word is 32 or 33. An open that succeeds, a
    ''' missing file or any other I/O error returns False.
    ''' </summary>
    Public Function ArquivoEmUso(arquivo As String) As Boolean
        ArquivoEmUso = False
        Try
            Using IO.File.Open(arquivo, IO.FileMode.Open)
            End Using
        Catch ioex As IO.IOException
            ' Masking with &HFFFF drops the severity and facility bits; &H80070021, for instance,
            ' becomes 33.
            Dim errorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(ioex) And &HFFFF
            ' 32 = The process cannot access the file because it is being used by another process.
            ' 33 = The process cannot access the file because another process has locked a portion of the file.
            ' The process cannot access the file 'Filename' because it is being used by another process.
            ArquivoEmUso = (errorCode = 32 OrElse errorCode = 33)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Builds, signs and packages one S1298 per record and returns the records that were packaged.
    ''' Returns Nothing on a signing failure or any exception; both remove the events this call
    ''' added to eventoList, and an exception also shows a message.
    ''' </summary>
    Public Function Gera(eventoList As List(Of Evento)) As List(Of S1298Mapping)
        ' The count on entry marks where rollback starts. A Nothing list gives 0, and the guarded
        ' RemoveRange calls then do nothing.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim result As New List(Of S1298Mapping)
            Dim mappingList As List(Of S1298Mapping) = (New S1298Business).RETORNA_DADOS()
            Dim eventoAtual As New Evento
            ' Declared without a value, so it begins at 0 and the first new Id in a call ends in
            ' "00000".
            Dim identificador As Integer

            For Each entity In mappingList
                eventoAtual = New Evento
                eventoAtual.Nome = "S1298"
                ' Stamped from the local clock in "yyyy-MM-dd HH:mm:ss" form before the Id
                ' decision, so a record the user later declines is stamped too.
                entity.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                eventoAtual.Descricao = "Reabertura dos Eventos Periódicos"
                eventoAtual.Grupo = CStr((New Utils).GetGrupo(eventoAtual.Nome))
                eventoAtual.Schema = "http://www.esocial.gov.br/schema/evt/evtReabreEvPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoAtual.Nome), [Shared].VersaoEsocial)
                eventoAtual.XSD = Utils.eventoXml(eventoAtual.Nome)
                eventoAtual.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                eventoAtual.FimValid = ""

                ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' Opening the writer creates or overwrites evento.xml before the Id decision
                ' below.
                Using writer = New System.Xml.XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                    Dim alterandoEvento As Boolean = False
                    ' Nothing or "0" means no Id yet. Any other value, including an empty string,
                    ' triggers the already-sent prompt.
                    If entity.IdESocial = "0" OrElse IsNothing(entity.IdESocial) Then
                        eventoAtual.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & identificador.ToString().PadLeft(5, "0")
                        identificador += 1
                    Else
                        ' The prompt shows Mes unpadded, while IniValid above pads it. Yes reuses
                        ' the stored Id for the current data.
                        If Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S1298 já enviado", MsgBoxStyle.YesNo) = DialogResult.Yes Then
                            eventoAtual.Id = entity.IdESocial
                            alterandoEvento = True
                        Else
                            Continue For
                        End If
                    End If
                    entity.IdESocial = eventoAtual.Id
                    writer.Formatting = System.Xml.Formatting.Indented
                    writer.WriteStartDocument()
                    writer.WriteStartElement("eSocial")
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtReabreEvPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoAtual.Nome), [Shared].VersaoEsocial))

                    writer.WriteStartElement("evtReabreEvPer")
                    writer.WriteAttributeString("Id", entity.IdESocial)

                    writer.WriteStartElement("ideEvento")
                    writer.WriteElementString("indApuracao", entity.indApuracao.IntegerToString())
                    writer.WriteElementString("perApur", entity.perApur)
                    ' indGuia is left out when its IntegerToString text is empty.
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

                    ' Closes evtReabreEvPer; the Using block must end before the signer is given
                    ' the path.
                    writer.WriteEndElement() 'evento
                    writer.WriteEndElement() 'eSocial
                    writer.Close()
                    writer.Dispose()
                End Using

                ' A signing failure returns Nothing even after earlier records succeeded, so none
                ' of this call's records come back.
                If Not (New Utils).SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' Only records Envelopar accepts reach eventoList and result. A False skips the
                ' record without stopping the loop.
                If (New Utils).Envelopar(eventoAtual) Then
                    ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(eventoAtual)
                    result.Add(entity)
                End If
            Next
            Return result

        Catch ex As Exception
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S1298!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try
    End Function

End Class
