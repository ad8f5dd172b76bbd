' Builds one intermittent-work call-up XML event for each mapping row, signs it and hands it on
' for enveloping, collecting the events in the caller's list. Gera walks the rows from
' S2260Business and gives each row a new or reused Id. It writes the document to evento.xml in
' CaminhoPastaXml, then calls Utils.SignXmlFile2 to produce eventoSigned.xml, then
' Utils.Envelopar. Every row reuses the same two file names, so each row must be written, closed
' and signed before the next one overwrites them. ArquivoEmUso checks whether a file can be opened
' exclusively.
Imports System.Xml

Public Class S2260

    ''' <summary>
    ''' Opens the file exclusively and closes it at once, returning True only when the open fails
    ''' with an IOException whose low error word is 32 or 33. Other IOExceptions fall through to
    ''' False, including a missing file, whose HRESULT low word is 2. Exceptions that are not
    ''' IOExceptions, such as UnauthorizedAccessException, propagate to the caller.
    ''' </summary>
    Public Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            Using fs As IO.Stream = IO.File.Open(arquivo, IO.FileMode.Open)
            End Using
        Catch ex As System.IO.IOException
            ' GetHRForException gives the HRESULT, and masking with (1 << 16) - 1 = 65535 keeps
            ' only its low 16 bits, e.g. 0x80070020 becomes 0x20 = 32.
            Dim errorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(ex) And ((1 << 16) - 1)

            Return errorCode = 32 OrElse errorCode = 33
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns the mappings whose event was signed and enveloped. Returns Nothing if signing fails
    ''' or any exception is raised, so Nothing means failure, not an empty batch. Both remove the
    ''' events this call added to eventoList.
    ''' </summary>
    Public Function Gera(ByVal eventoList As List(Of Evento)) As List(Of S2260Mapping)

        ' Records the count on entry so that rollback removes only the events this call appended;
        ' a Nothing list counts as 0.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim EventosEnviados As New List(Of S2260Mapping)
            Dim S2260MappingItems As List(Of S2260Mapping) = New S2260Business().Get()
            Dim Evento As New Evento
            ' New Ids continue from the number returned by MaxID rather than restarting at zero.
            Dim countID As Integer = New S2260Business().MaxID()

            For Each itemS2260Mapping In S2260MappingItems
                Evento = New Evento
                Evento.Nome = "S2260"
                Evento.Descricao = "S-2260 - Convocação para Trabalho Intermitente"
                Evento.Grupo = New Utils().GetGrupo(Evento.Nome)
                ' The same namespace is written below as the root xmlns, so Evento.Schema matches
                ' the document's namespace.
                Evento.Schema = "http://www.esocial.gov.br/schema/evt/evtConvInterm/" & Utils.RetornaVersaoXSD(Utils.eventoXml(Evento.Nome), VersaoEsocial)
                Evento.XSD = Utils.eventoXml(Evento.Nome)
                ' The validity start is Ano, a dash, then Mes padded to two characters, e.g. Mes
                ' "3" becomes "03".
                Evento.IniValid = Ano & "-" & Mes.PadLeft(2, "0")
                Evento.FimValid = ""

                Dim Aberta As Boolean = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                ' Creating the writer creates or truncates evento.xml; with a Nothing encoding,
                ' XmlTextWriter writes UTF-8 and omits the encoding declaration.
                Using newXml As New XmlTextWriter(CaminhoPastaXml & "\evento.xml", Nothing)
                    Dim isAlteracao As Boolean = False

                    ' A stored Id of "0" or Nothing means a fresh Id is built; any other Id asks
                    ' the user whether to send again under that stored Id.
                    If itemS2260Mapping.IdESocial = "0" OrElse IsNothing(itemS2260Mapping.IdESocial) Then
                        ' Appends countID padded to five digits to GetID's result, e.g. countID 42
                        ' appends "00042"; countID advances only when a fresh Id is built.
                        Evento.Id = Utils.GetID(CNPJEmpregador, 8) & countID.ToString.PadLeft(5, "0")
                        countID += 1
                    Else
                        '----------------------------------------------------------------------------------------------------------------------
                        If Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & Ano & "-" & Mes & "?", "Evento S2206 já enviado", MsgBoxStyle.YesNo) = DialogResult.Yes Then
                            Evento.Id = itemS2260Mapping.IdESocial
                            isAlteracao = True
                        Else
                            ' Answering No skips the row: the Using block still disposes the
                            ' writer, and the row is neither signed nor returned.
                            Continue For
                        End If

                    End If

                    ' Writes the chosen Id back into the mapping, so the Id attribute below and
                    ' the returned row carry the same value.
                    itemS2260Mapping.IdESocial = Evento.Id

                    '------------------------------------------------------------------------------------
                    With newXml

                        .Formatting = Formatting.Indented
                        .WriteStartDocument()

                        .WriteStartElement("eSocial")
                        .WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtConvInterm/" & Utils.RetornaVersaoXSD(Utils.eventoXml(Evento.Nome), VersaoEsocial))
                        .WriteStartElement("evtConvInterm")
                        .WriteAttributeString("Id", itemS2260Mapping.IdESocial)

                        .WriteStartElement("ideEvento")
                        .WriteElementString("indRetif", itemS2260Mapping.indRetif.IntegerToString)
                        ' nrRecibo, nisTrab, matricula and the jornada children are written only
                        ' when non-empty; the remaining fields are always written, even as empty
                        ' elements.
                        If Not String.IsNullOrEmpty(itemS2260Mapping.nrRecibo) Then .WriteElementString("nrRecibo", itemS2260Mapping.nrRecibo)
                        .WriteElementString("tpAmb", CInt(TipoAmbiente))
                        .WriteElementString("procEmi", itemS2260Mapping.procEmi.IntegerToString)
                        .WriteElementString("verProc", itemS2260Mapping.verProc)
                        .WriteEndElement()

                        .WriteStartElement("ideEmpregador")
                        .WriteElementString("tpInsc", itemS2260Mapping.tpInsc.IntegerToString)
                        .WriteElementString("nrInsc", itemS2260Mapping.nrInsc)
                        .WriteEndElement()

                        .WriteStartElement("ideVinculo")
                        .WriteElementString("cpfTrab", itemS2260Mapping.cpfTrab)
                        If Not String.IsNullOrEmpty(itemS2260Mapping.nisTrab) Then .WriteElementString("nisTrab", itemS2260Mapping.nisTrab)
                        If Not String.IsNullOrEmpty(itemS2260Mapping.matricula) Then .WriteElementString("matricula", itemS2260Mapping.matricula)
                        .WriteEndElement()

                        .WriteStartElement("infoConvInterm")
                        .WriteElementString("codConv", itemS2260Mapping.codConv)
                        .WriteElementString("dtInicio", itemS2260Mapping.dtInicio.DateToString)
                        .WriteElementString("dtFim", itemS2260Mapping.dtFim.DateToString)
                        .WriteElementString("dtPrevPgto", itemS2260Mapping.dtPrevPgto.DateToString)

                        .WriteStartElement("jornada")
                        If Not String.IsNullOrEmpty(itemS2260Mapping.codHorContrat) Then .WriteElementString("codHorContrat", itemS2260Mapping.codHorContrat)
                        If Not String.IsNullOrEmpty(itemS2260Mapping.dscJornada) Then .WriteElementString("dscJornada", itemS2260Mapping.dscJornada)
                        .WriteEndElement()

                        .WriteStartElement("localTrab")
                        .WriteElementString("indLocal", itemS2260Mapping.indLocal.IntegerToString)

                        ' Uses Or rather than OrElse, so every field is tested; localTrabInterm is
                        ' written when at least one address field has text.
                        If Not String.IsNullOrEmpty(itemS2260Mapping.tpLograd) Or
                            Not String.IsNullOrEmpty(itemS2260Mapping.dscLograd) Or
                            Not String.IsNullOrEmpty(itemS2260Mapping.nrLograd) Or
                            Not String.IsNullOrEmpty(itemS2260Mapping.complem) Or
                            Not String.IsNullOrEmpty(itemS2260Mapping.bairro) Or
                            Not String.IsNullOrEmpty(itemS2260Mapping.cep) Or
                            Not String.IsNullOrEmpty(itemS2260Mapping.codMunic.IntegerToString) Or
                            Not String.IsNullOrEmpty(itemS2260Mapping.uf) Then

                            .WriteStartElement("localTrabInterm")
                            ' Inside this block only complem and bairro are optional; the other
                            ' address elements are written even when empty.
                            .WriteElementString("tpLograd", itemS2260Mapping.tpLograd)
                            .WriteElementString("dscLograd", itemS2260Mapping.dscLograd)
                            .WriteElementString("nrLograd", itemS2260Mapping.nrLograd)
                            If Not String.IsNullOrEmpty(itemS2260Mapping.complem) Then .WriteElementString("complem", itemS2260Mapping.complem)
                            If Not String.IsNullOrEmpty(itemS2260Mapping.bairro) Then .WriteElementString("bairro", itemS2260Mapping.bairro)
                            .WriteElementString("cep", itemS2260Mapping.cep)
                            .WriteElementString("codMunic", itemS2260Mapping.codMunic.IntegerToString)
                            .WriteElementString("uf", itemS2260Mapping.uf)
                            .WriteEndElement()

                        End If

                        ' These four calls close, in order, localTrab, infoConvInterm,
                        ' evtConvInterm and eSocial.
                        .WriteEndElement()

                        .WriteEndElement()

                        .WriteEndElement()

                        .WriteEndElement()

                        ' Close flushes the writer and releases evento.xml, so SignXmlFile2 reads
                        ' the complete document.
                        .Close()
                        .Dispose()
                    End With
                End Using
                '------------------------------------------------------------------------------------

                If Not New Utils().SignXmlFile2(CaminhoPastaXml & "\evento.xml", CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    ' A signing failure stops the whole batch and discards EventosEnviados; the
                    ' events appended so far are trimmed, e.g. qtdInicial 3 and Count 5 removes
                    ' indexes 3 and 4.
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                Aberta = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")

                ' Only when Envelopar succeeds are the event added to eventoList and the row added
                ' to the result; a False result leaves that row out, and the loop continues.
                If New Utils().Envelopar(Evento) Then
                    Aberta = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(Evento)
                    EventosEnviados.Add(itemS2260Mapping)
                End If
            Next

            ' Rows the user skipped or that were not enveloped are absent, so the result can be
            ' empty while still being a success.
            Return EventosEnviados
        Catch ex As Exception
            ' Performs the same rollback as a signing failure, then shows ex.Message before
            ' returning Nothing.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S2260!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try

    End Function

End Class
