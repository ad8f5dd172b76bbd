''' <summary>
''' Turns records from S1295Business.Get into evtTotConting eSocial events and returns the records
''' that got through Utils.SignXmlFile2 and Utils.Envelopar. For each record, Gera fills an Evento
''' with name, schema, XSD and validity. It then writes evento.xml and passes it, together with
''' eventoSigned.xml and the shared certificate, to the signer. After that it calls Envelopar and,
''' on success, appends the Evento to the caller's list. Both file names are relative, so they
''' resolve against the current directory and are reused by every record in a call. ArquivoEmUso
''' probes a file for a sharing or lock conflict by opening and closing it.
''' </summary>
Public Class S1295

    ''' <summary>
    ''' File.Open with only a FileMode asks for read/write access with no sharing. A successful
    ''' open, a missing file or any other IOException gives False, and exceptions outside
    ''' IOException propagate.
    ''' </summary>
    Public Function ArquivoEmUso(arquivo As String) As Boolean
        ArquivoEmUso = False


        Try
            Using IO.File.Open(arquivo, IO.FileMode.Open)
            End Using
        Catch ioex As IO.IOException
            ' The mask keeps the HRESULT's low 16 bits, which hold the Win32 code: an HRESULT of
            ' &H80070020 leaves &H20, which is 32.
            Dim errorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(ioex) And &HFFFF
            ' 32 = The process cannot access the file because it is being used by another process.
            ' 33 = The process cannot access the file because another process has locked a portion of the file.
            ' The process cannot access the file 'Filename' because it is being used by another process.
            ArquivoEmUso = (errorCode = 32 OrElse errorCode = 33)
            Exit Function
        End Try


    End Function

    ''' <summary>
    ''' Builds, signs and packages one S1295 per record. Returns only records whose packaging
    ''' succeeded. Returns Nothing if any signing fails or any exception occurs, so callers must
    ''' tell Nothing apart from an empty list; both remove the events this call added to eventoList,
    ''' and an exception also shows a message.
    ''' </summary>
    Public Function Gera(eventoList As List(Of Evento)) As List(Of S1295Mapping)
        ' Captured before any work so both failure paths can trim back: 4 events on entry and 2
        ' added before a failure give RemoveRange(4, 2), restoring the original 4.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try

            Dim result As New List(Of S1295Mapping)
            Dim mappingList As List(Of S1295Mapping) = (New S1295Business).Get()
            Dim eventoAtual As New Evento
            ' Advances only when a record gets a new Id, so new Ids in one call stay consecutive
            ' even when other records are resent or declined.
            Dim identificador As Int32 = CInt((New S1295Business).MaxID())

            For Each entity In mappingList

                eventoAtual = New Evento
                eventoAtual.Nome = "S1295"
                eventoAtual.Descricao = "Solicitação de Totalização para Pagamento em Contingência"
                eventoAtual.Grupo = CStr((New Utils).GetGrupo(eventoAtual.Nome))
                eventoAtual.Schema = "http://www.esocial.gov.br/schema/evt/evtTotConting/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoAtual.Nome), [Shared].VersaoEsocial)
                eventoAtual.XSD = Utils.eventoXml(eventoAtual.Nome)
                eventoAtual.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                eventoAtual.FimValid = ""
                ArquivoEmUso("evento.xml")
                Using writer = New System.Xml.XmlTextWriter("evento.xml", Nothing)
                    Dim AlterandoEvento As Boolean = False
                    ' VB string equality treats Nothing as empty, so this test does not throw. An
                    ' empty IdESocial matches neither check and goes to the already-sent prompt.
                    If entity.IdESocial = "0" OrElse IsNothing(entity.IdESocial) Then
                        ' The GetID prefix is followed by the counter padded to five digits: 7
                        ' gives "00007", while 123456 stays six digits because PadLeft never
                        ' truncates.
                        eventoAtual.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & identificador.ToString().PadLeft(5, "0")
                        identificador += 1
                    Else
                        If Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S1295 já enviado", MsgBoxStyle.YesNo) = DialogResult.Yes Then
                            eventoAtual.Id = entity.IdESocial
                            AlterandoEvento = True
                        Else
                            ' Declining skips signing, packaging and the result for this record,
                            ' though the Using block still disposes the writer already opened on
                            ' evento.xml.
                            Continue For
                        End If
                    End If
                    ' Written back so the returned record carries the Id used in the XML.
                    entity.IdESocial = eventoAtual.Id
                    writer.Formatting = System.Xml.Formatting.Indented
                    writer.WriteStartDocument()
                    writer.WriteStartElement("eSocial")
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtTotConting/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoAtual.Nome), [Shared].VersaoEsocial))
                    writer.WriteStartElement("evtTotConting")
                    writer.WriteAttributeString("Id", entity.IdESocial)

                    writer.WriteStartElement("ideEvento")
                    writer.WriteElementString("indApuracao", entity.indApuracao.IntegerToString())
                    writer.WriteElementString("perApur", entity.perApur)
                    writer.WriteElementString("tpAmb", entity.tpAmb.IntegerToString())
                    writer.WriteElementString("procEmi", entity.procEmi.IntegerToString())
                    writer.WriteElementString("verProc", entity.verProc)
                    writer.WriteEndElement() 'ideEvento

                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", entity.tpInsc.IntegerToString())
                    writer.WriteElementString("nrInsc", entity.nrInsc)
                    writer.WriteEndElement() 'ideEmpregador


                    ' ideRespInf appears when any contact field is set. nmResp, cpfResp and
                    ' telefone are then written unconditionally, and email only when non-empty.
                    If Not IsNothing(entity.nmResp) Or Not IsNothing(entity.cpfResp) Or Not IsNothing(entity.telefone) Or Not IsNothing(entity.email) Then
                        writer.WriteStartElement("ideRespInf")
                        writer.WriteElementString("nmResp", entity.nmResp)
                        writer.WriteElementString("cpfResp", entity.cpfResp)
                        writer.WriteElementString("telefone", entity.telefone)
                        If Not String.IsNullOrEmpty(entity.email) Then
                            writer.WriteElementString("email", entity.email)
                        End If
                        writer.WriteEndElement() 'ideRespInf
                    End If


                    ' Closes evtTotConting. Leaving the Using block before signing hands
                    ' SignXmlFile2 a finished, closed file.
                    writer.WriteEndElement() 'evento
                    writer.WriteEndElement() 'eSocial
                    writer.Close()
                    writer.Dispose()
                End Using

                ' Nothing also discards records already handled earlier in this call, not just the
                ' failing one.
                If Not (New Utils).SignXmlFile2("evento.xml", "eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                ArquivoEmUso("evento.xml")
                If (New Utils).Envelopar(eventoAtual) Then
                    ArquivoEmUso("evento.xml")
                    eventoList.Add(eventoAtual)
                    result.Add(entity)
                End If
            Next

            Return result

        Catch ex As Exception
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S1295!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try
    End Function

End Class
