' Builds one signed XML event for each record returned by S5003Business and collects the records
' whose event could be enveloped. Gera writes each record to evento.xml in the shared XML folder
' with XmlTextWriter, signs it into eventoSigned.xml, then passes the Evento to Envelopar. Only
' after that succeeds are the event added to the caller's eventoList and the record added to the
' returned list. Each record overwrites the same evento.xml, so writing, signing and enveloping
' must all finish within one loop pass. A signing failure or any exception removes the events this
' call appended and makes Gera return Nothing. ArquivoEmUso reports whether that file is locked by
' another process.
Imports System.IO
Imports System.Xml


Public Class S5003

    ''' <summary>
    ''' Tries to open the file with File.Open(path, mode), which asks for read/write access and no
    ''' sharing, and closes it at once. It returns True only when the open fails with a sharing or
    ''' lock violation. A missing file raises an IOException with another code, so the result is
    ''' False. Exceptions that are not IOException, such as access denied, propagate to the caller.
    ''' </summary>
    Function ArquivoEmUso(arquivo As String) As Boolean
        Try
            Using fs As FileStream = File.Open(arquivo, FileMode.Open)
            End Using
        Catch ioe As IOException
            ' The low 16 bits of the HRESULT hold the Win32 error code. For example, a sharing
            ' violation HRESULT of &H80070020 masks to &H20.
            Dim errorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(ioe) And &HFFFF

            ' &H20 is the Win32 sharing-violation code and &H21 is the lock-violation code. Every
            ' other IO failure counts as "not in use".
            Return errorCode = &H20 OrElse errorCode = &H21
        End Try

        Return False
    End Function


    ''' <summary>
    ''' Returns the records whose event was enveloped, each with IdESocial set to the Id used.
    ''' Returns an empty list when no records exist, and Nothing on failure, so callers must check
    ''' for Nothing before using the result.
    ''' </summary>
    Public Function Gera(eventoList As List(Of Evento)) As List(Of S5003Mapping)

        ' Counter for newly generated Ids. It starts at 0 on each call and advances only when a
        ' record has no previous Id.
        Dim i As Integer

        ' Remembers how many events the caller already had. The rollbacks can then remove only the
        ' events appended during this call and keep earlier entries intact.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try

            Dim lista As New List(Of S5003Mapping)

            ' Each record from this source produces at most one event and one evento.xml write.
            Dim listaS5003 As List(Of S5003Mapping) = New S5003Business().Get()
            Dim evento As New Evento

            For Each item As S5003Mapping In listaS5003

                ' A fresh Evento on every pass keeps each object added to eventoList distinct. The
                ' instance created before the loop is never used.
                evento = New Evento
                evento.Nome = "S5003"
                evento.Descricao = "Informações do FGTS por Trabalhador"

                evento.Grupo = New Utils().GetGrupo(evento.Nome)

                ' The namespace built here is the same one written as the xmlns attribute of the
                ' root element.
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtBasesFGTS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                ' The month is left-padded so that month "3" becomes "03", giving the year-month
                ' form of the validity start. FimValid stays empty.
                evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                evento.FimValid = ""

                Dim fileInUse As Boolean = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' Opening the writer creates or truncates evento.xml before the Id decision below.
                ' A skipped record therefore still replaces the previous file content. Passing
                ' Nothing as the encoding makes the writer use UTF-8.
                Using writer As XmlTextWriter = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                    Dim isRetificacao As Boolean = False

                    ' A missing Id or the value "0" means the record gets a brand new Id.
                    ' Comparing Nothing with "0" does not throw in VB, because Nothing compares as
                    ' an empty string.
                    If item.IdESocial = "0" OrElse IsNothing(item.IdESocial) Then

                        ' The new Id is the GetID result followed by the counter padded to five
                        ' digits. For example, the third new record in a call gets the suffix
                        ' "00002".
                        evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) + i.ToString().PadLeft(5, "0")
                        i += 1

                    Else
                        ' An existing Id triggers a Yes/No prompt. Yes reuses the stored Id. No
                        ' skips the record entirely: it is not signed, enveloped or returned.
                        If Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S2206 já enviado", MsgBoxStyle.YesNo) = DialogResult.Yes Then
                            evento.Id = item.IdESocial
                            isRetificacao = True
                        Else
                            Continue For
                        End If

                    End If

                    ' Writes the chosen Id back so that the returned mapping and the Id attribute
                    ' below carry the same value as evento.Id.
                    item.IdESocial = evento.Id


                    writer.Formatting = Formatting.Indented

                    writer.WriteStartDocument()
                    writer.WriteStartElement("eSocial")
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtBasesFGTS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))

                    writer.WriteStartElement("evtBasesFGTS")

                    writer.WriteAttributeString("Id", item.IdESocial)

                    ' IDE Evento
                    writer.WriteStartElement("ideEvento")
                    ' The ideEvento children are always written, even when the source values are
                    ' empty.
                    writer.WriteElementString("nrRecArqBase", StringOrNothing(item.nrRecArqBase))
                    writer.WriteElementString("indApuracao", StringOrNothing(item.indApuracao))
                    writer.WriteElementString("perApur", StringOrNothing(item.perApur))
                    writer.WriteEndElement()

                    ' IDE Empregador 
                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", IntegerToString(item.tpInsc))
                    writer.WriteElementString("nrInsc", StringOrNothing(item.nrInsc))
                    writer.WriteEndElement()

                    ' IDE Trabalhador

                    writer.WriteStartElement("ideTrabalhador")
                    writer.WriteElementString("cpfTrab", StringOrNothing(item.Cpf))
                    writer.WriteEndElement()

                    ' IDE Trabalhador / FGTS

                    writer.WriteStartElement("infoFGTS")
                    ' All establishment content depends on dtVenc converting to non-empty text.
                    ' Without it, infoFGTS is written as an empty element.
                    If Not String.IsNullOrEmpty(DateToString(item.dtVenc)) Then
                        writer.WriteElementString("dtVenc", DateToString(item.dtVenc))

                        ' Nesting runs ideEstab, then ideLotacao, then infoTrabFGTS. Each level's
                        ' optional scalar elements come before its child lists, and each start
                        ' element is closed by a matching WriteEndElement further down.
                        For Each ideEstabLot In item.listaIdeEstabLot

                            writer.WriteStartElement("ideEstab")

                            'ideEstab
                            If Not String.IsNullOrEmpty(IntegerToString(ideEstabLot.tpInsc)) Then writer.WriteElementString("tpInsc", IntegerToString(ideEstabLot.tpInsc))
                            If Not String.IsNullOrEmpty(ideEstabLot.nrInsc) Then writer.WriteElementString("nrInsc", ideEstabLot.nrInsc)

                            For Each ideLotacao In ideEstabLot.listaIdeLotacao

                                writer.WriteStartElement("ideLotacao")
                                'ideLotacao
                                If Not String.IsNullOrEmpty(ideLotacao.codLotacao) Then writer.WriteElementString("codLotacao", ideLotacao.codLotacao)
                                If Not String.IsNullOrEmpty(ideLotacao.tpLotacao) Then writer.WriteElementString("tpLotacao", ideLotacao.tpLotacao)
                                If Not String.IsNullOrEmpty(IntegerToString(ideLotacao.tpInsc)) Then writer.WriteElementString("tpInsc", IntegerToString(ideLotacao.tpInsc))
                                If Not String.IsNullOrEmpty(ideLotacao.nrInsc) Then writer.WriteElementString("nrInsc", ideLotacao.nrInsc)

                                ' infoTrabFGTS
                                For Each infoTrabFGTS In ideLotacao.listaInfoTrabFGTS
                                    writer.WriteStartElement("infoTrabFGTS")

                                    If Not String.IsNullOrEmpty(infoTrabFGTS.matricula) Then writer.WriteElementString("matricula", infoTrabFGTS.matricula)
                                    ' codCateg is written for every worker, unlike the optional
                                    ' fields around it, which are skipped when empty.
                                    writer.WriteElementString("codCateg", IntegerToString(infoTrabFGTS.codCateg))
                                    If Not String.IsNullOrEmpty(IntegerToString(infoTrabFGTS.categOrig)) Then writer.WriteElementString("categOrig", IntegerToString(infoTrabFGTS.categOrig))
                                    If Not String.IsNullOrEmpty(IntegerToString(infoTrabFGTS.tpRegTrab)) Then writer.WriteElementString("tpRegTrab", IntegerToString(infoTrabFGTS.tpRegTrab))
                                    If Not String.IsNullOrEmpty(infoTrabFGTS.remunSuc) Then writer.WriteElementString("remunSuc", infoTrabFGTS.remunSuc)
                                    If Not String.IsNullOrEmpty(DateToString(infoTrabFGTS.dtDeslig)) Then writer.WriteElementString("dtDeslig", DateToString(infoTrabFGTS.dtDeslig))
                                    If Not String.IsNullOrEmpty(infoTrabFGTS.mtvDeslig) Then writer.WriteElementString("mtvDeslig", infoTrabFGTS.mtvDeslig)
                                    If Not String.IsNullOrEmpty(DateToString(infoTrabFGTS.dtTerm)) Then writer.WriteElementString("dtTerm", DateToString(infoTrabFGTS.dtTerm))
                                    If Not String.IsNullOrEmpty(infoTrabFGTS.mtvDesligTSV) Then writer.WriteElementString("mtvDesligTSV", infoTrabFGTS.mtvDesligTSV)

                                    ' Any one of these four fields being present causes the whole
                                    ' sucessaoVinc block to be written. Inside it, tpInsc, nrInsc
                                    ' and dtAdm are written even when they are empty; only
                                    ' matricAnt stays optional.
                                    If Not String.IsNullOrEmpty(IntegerToString(infoTrabFGTS.tpInsc)) Or Not String.IsNullOrEmpty(infoTrabFGTS.nrInsc) Or Not String.IsNullOrEmpty(infoTrabFGTS.matricAnt) Or Not String.IsNullOrEmpty(DateToString(infoTrabFGTS.dtAdm)) Then
                                        writer.WriteStartElement("sucessaoVinc")
                                        writer.WriteElementString("tpInsc", IntegerToString(infoTrabFGTS.tpInsc))
                                        writer.WriteElementString("nrInsc", infoTrabFGTS.nrInsc)
                                        If Not String.IsNullOrEmpty(infoTrabFGTS.matricAnt) Then writer.WriteElementString("matricAnt", infoTrabFGTS.matricAnt)
                                        writer.WriteElementString("dtAdm", DateToString(infoTrabFGTS.dtAdm))
                                        writer.WriteEndElement()

                                    End If

                                    ' The block appears when either list reference is set, even if
                                    ' that list is empty, in which case infoBaseFGTS is written
                                    ' with no children.
                                    If Not IsNothing(infoTrabFGTS.listaBasePerApur) Or Not IsNothing(infoTrabFGTS.listaInfoBasePerAntE) Then
                                        writer.WriteStartElement("infoBaseFGTS")
                                        If Not IsNothing(infoTrabFGTS.listaBasePerApur) Then
                                            For Each basePerApur In infoTrabFGTS.listaBasePerApur
                                                writer.WriteStartElement("basePerApur")
                                                writer.WriteElementString("tpValor", IntegerToString(basePerApur.tpValor))
                                                writer.WriteElementString("indIncid", IntegerToString(basePerApur.indIncid))
                                                ' remFGTS is always written, while dpsFGTS is
                                                ' written only when it converts to non-empty text.
                                                writer.WriteElementString("remFGTS", DecimalToString(basePerApur.remFGTS))
                                                If Not String.IsNullOrEmpty(DecimalToString(basePerApur.dpsFGTS)) Then writer.WriteElementString("dpsFGTS", DecimalToString(basePerApur.dpsFGTS))
                                                If Not IsNothing(basePerApur.listaDetRubrSusp) Then
                                                    For Each detRubrSusp In basePerApur.listaDetRubrSusp
                                                        writer.WriteStartElement("detRubrSusp")
                                                        writer.WriteElementString("codRubr", detRubrSusp.codRubr)
                                                        writer.WriteElementString("ideTabRubr", detRubrSusp.ideTabRubr)
                                                        writer.WriteElementString("vrRubr", DecimalToString(detRubrSusp.vrRubr))
                                                        ' Every suspended item lists its process numbers as
                                                        ' ideProcessoFGTS children inside its detRubrSusp
                                                        ' element.
                                                        For Each ideProcessoFGTS In detRubrSusp.listaIdeProcessoFGTS
                                                            writer.WriteStartElement("ideProcessoFGTS")
                                                            writer.WriteElementString("nrProc", ideProcessoFGTS.nrProc)
                                                            writer.WriteEndElement()
                                                        Next
                                                        writer.WriteEndElement()

                                                    Next
                                                End If

                                                writer.WriteEndElement()
                                            Next
                                        End If


                                        ' infoBasePerAntE
                                        If Not IsNothing(infoTrabFGTS.listaInfoBasePerAntE) Then
                                            For Each infoBasePerAntE In infoTrabFGTS.listaInfoBasePerAntE
                                                writer.WriteStartElement("infoBasePerAntE")
                                                ' Each earlier-period group writes its perRef first,
                                                ' then its basePerAntE entries, which mirror the
                                                ' structure of basePerApur.
                                                writer.WriteElementString("perRef", infoBasePerAntE.perRef)

                                                For Each basePerAntE In infoBasePerAntE.listaBasePerAntE
                                                    writer.WriteStartElement("basePerAntE")
                                                    writer.WriteElementString("tpValorE", IntegerToString(basePerAntE.tpValorE))
                                                    writer.WriteElementString("indIncidE", IntegerToString(basePerAntE.indIncidE))
                                                    writer.WriteElementString("remFGTSE", DecimalToString(basePerAntE.remFGTSE))
                                                    ' dpsFGTSE is optional in the same way as dpsFGTS
                                                    ' above.
                                                    If Not String.IsNullOrEmpty(DecimalToString(basePerAntE.dpsFGTSE)) Then writer.WriteElementString("dpsFGTSE", DecimalToString(basePerAntE.dpsFGTSE))
                                                    If Not IsNothing(basePerAntE.listaDetRubrSusp) Then
                                                        For Each detRubrSusp In basePerAntE.listaDetRubrSusp
                                                            writer.WriteStartElement("detRubrSusp")
                                                            writer.WriteElementString("codRubr", detRubrSusp.codRubr)
                                                            writer.WriteElementString("ideTabRubr", detRubrSusp.ideTabRubr)
                                                            writer.WriteElementString("vrRubr", DecimalToString(detRubrSusp.vrRubr))
                                                            For Each ideProcessoFGTS In detRubrSusp.listaIdeProcessoFGTS
                                                                writer.WriteStartElement("ideProcessoFGTS")
                                                                writer.WriteElementString("nrProc", ideProcessoFGTS.nrProc)
                                                                writer.WriteEndElement()
                                                            Next
                                                            writer.WriteEndElement()

                                                        Next
                                                    End If

                                                    writer.WriteEndElement()
                                                Next
                                                writer.WriteEndElement()
                                            Next
                                        End If
                                        writer.WriteEndElement()
                                    End If

                                    ' procCS
                                    If Not String.IsNullOrEmpty(infoTrabFGTS.nrProcJud) Then
                                        ' procCS is written only when a process number exists, and
                                        ' it is the last child of infoTrabFGTS.
                                        writer.WriteStartElement("procCS")
                                        writer.WriteElementString("nrProcJud", infoTrabFGTS.nrProcJud)
                                        writer.WriteEndElement()
                                    End If

                                    writer.WriteEndElement() 'End infoTrabFGTS
                                Next
                                writer.WriteEndElement() 'End ideLotacao
                            Next

                            writer.WriteEndElement() 'End ideEstab
                        Next
                    End If

                    ' These three closes must follow this order so that infoFGTS, evtBasesFGTS and
                    ' the eSocial root are properly nested before the writer closes.
                    writer.WriteEndElement() 'End infoFGTS
                    writer.WriteEndElement() 'End evtBasesFGTS

                    writer.WriteEndElement() 'End ESocial

                    ' Closing flushes the file before the signing step below reads evento.xml.
                    writer.Close()
                    writer.Dispose()

                End Using

                ' A signing failure aborts the whole call with Nothing and removes the events added
                ' to eventoList for earlier records.
                If Not New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    ' Rollback uses the count saved on entry, so events from earlier records of
                    ' this call are removed as well.
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                fileInUse = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")


                ' Only an enveloped event is kept. If Envelopar returns False, the record is
                ' silently left out of both lists, and the loop moves on to the next record.
                If New Utils().Envelopar(evento) Then
                    fileInUse = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    ' The event and its record are added together, so each call adds as many
                    ' events to eventoList as records it returns.
                    eventoList.Add(evento)
                    lista.Add(item)
                End If


            Next

            ' Skipped and non-enveloped records are absent here, but their IdESocial may already
            ' have been changed by the write-back above.
            Return lista

        Catch ex As Exception
            ' Any exception is shown to the user as text instead of propagating. The partial
            ' additions are rolled back, and the caller sees Nothing, the same result as a signing
            ' failure.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
