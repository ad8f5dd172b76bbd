' Generates eSocial S-2299 termination events as XML files. For each mapping returned by
' S2299Business.RETORNA_DADOS it builds an Evento, writes evento.xml in the shared XML folder, and
' signs that file into eventoSigned.xml. It then passes the Evento to Utils.Envelopar. Both file
' paths are fixed and rewritten on every iteration, so each item must be written, closed, signed
' and enveloped before the next one starts. ArquivoEmUso probes whether evento.xml is held open by
' another handle. The PrincipalForm progress bar advances once per mapping, including mappings the
' user chooses to skip.
Imports System.IO
Imports System.Xml

Public Class S2299

    ''' <summary>
    ''' Returns True only when opening the file for exclusive access fails with one of two specific
    ''' low-level error codes. A file that opens and closes normally returns False.
    ''' </summary>
    Function ArquivoEmUso(arquivo As String) As Boolean
        Try
            ' File.Open with only a FileMode requests read/write access with no sharing, so any
            ' other open handle on the file makes this call throw.
            Using File.Open(arquivo, FileMode.Open)
            End Using
        Catch e As IOException
            ' Masking with 65535 keeps the low 16 bits of the HRESULT, where a Win32 error code
            ' sits when the exception wraps one. For example, &H80070020 And 65535 gives 32. A
            ' missing file raises an IOException whose masked code is neither 32 nor 33, so it
            ' ends up returning False.
            Dim errorCode As Integer = System.Runtime.InteropServices.Marshal.GetHRForException(e) And 65535
            Return errorCode = 32 OrElse errorCode = 33
        End Try

        ' Exceptions that are not IOException, such as an access-denied error, are not caught here
        ' and reach the caller.
        Return False
    End Function

    ''' <summary>
    ''' Appends each successfully wrapped event to eventoList in place and returns the matching
    ''' mappings. Returns Nothing if signing fails or any exception occurs; both remove the events
    ''' this call added to eventoList.
    ''' </summary>
    Function Gera(ByVal eventoList As List(Of Evento), Optional ByVal listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2299Mapping)
        ' Starts at 0 and is incremented only when a fresh ID is generated. The first new event in
        ' a call therefore gets the suffix "00000", the second "00001", and so on. Reused IDs do
        ' not consume a number.
        Dim numero As Int32
        ' Records how many events the caller's list held on entry. Both failure paths cut the list
        ' back to this length, which removes only the events appended during this call. A Nothing
        ' list counts as 0.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try

            Dim listaS1299Mapping As New List(Of S2299Mapping)

            ' The optional receipt list is passed straight through, and the business layer decides
            ' which rows to return. If this returns Nothing, the Count on the next lines throws
            ' and the outer Catch handles it.
            Dim listaMapping As List(Of S2299Mapping) = New S2299Business().RETORNA_DADOS(listaNumeroRecibo)

            Dim ev As New Evento
            PrincipalForm.BarraCarregamento.EditValue = 0
            ' The progress bar range equals the number of mappings, and every path through the
            ' loop body adds exactly 1 to it.
            PrincipalForm.BarraCarregamento.Properties.Maximum = listaMapping.Count
            For Each item As S2299Mapping In listaMapping
                ev = New Evento
                ev.Nome = "S2299"
                ' Stamps the mapping with local time in a sortable "yyyy-MM-dd HH:mm:ss" form, so
                ' the returned mapping records when its XML was built.
                item.dataHora = Now.ToString("yyyy-MM-dd HH:mm:ss")
                ev.Descricao = "S-2299 - Desligamento"
                ev.Grupo = New Utils().GetGrupo(ev.Nome)
                ev.Schema = String.Concat("http://www.esocial.gov.br/schema/evt/evtDeslig/", Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial))
                ev.XSD = Utils.eventoXml(ev.Nome)
                ' The validity start is year-month with the month left-padded to two digits. For
                ' example, Mes "3" yields "<Ano>-03".
                ev.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                ev.FimValid = ""

                Dim EmUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' With Nothing as the encoding, XmlTextWriter writes UTF-8. Creating the writer
                ' truncates any evento.xml left over from the previous item.
                Dim xml = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                Using (xml)
                    Dim earlier As Boolean = False
                    ' An IdESocial of "0" or Nothing marks an event that has not been sent yet, so
                    ' it gets a new ID. The ID is built from the employer CNPJ via GetID plus the
                    ' five-digit counter.
                    If item.IdESocial = "0" OrElse IsNothing(item.IdESocial) Then
                        ev.Id = Utils.GetID([Shared].CNPJEmpregador, 8) + numero.ToString().PadLeft(5, "0")
                        numero = numero + 1
                    Else
                        ' For an event that was already sent, the user is asked once per item. Yes
                        ' reuses the existing ID. No skips the item entirely: it still advances
                        ' the progress bar, and the Using block disposes the writer.
                        If Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " + [Shared].Ano & "-" & [Shared].Mes + "?", "Evento S2299 já enviado", MsgBoxStyle.YesNo) = DialogResult.Yes Then
                            ev.Id = item.IdESocial
                            earlier = True
                        Else
                            PrincipalForm.BarraCarregamento.EditValue += 1
                            Continue For
                        End If
                    End If
                    ' Writes the chosen ID back onto the mapping, so the returned mapping and the
                    ' Id attribute of the XML always agree.
                    item.IdESocial = ev.Id
                    xml.Formatting = Formatting.Indented
                    xml.WriteStartDocument()
                    xml.WriteStartElement("eSocial")
                    xml.WriteAttributeString("xmlns", String.Concat("http://www.esocial.gov.br/schema/evt/evtDeslig/", Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)))

                    xml.WriteStartElement("evtDeslig")
                    xml.WriteAttributeString("Id", item.IdESocial)

                    ' START SEÇÃO 1 TAG ideEvento
                    xml.WriteStartElement("ideEvento")
                    ' Throughout the document, optional elements are written only when the
                    ' ExtendedMethods conversion returns a non-empty string. Required elements
                    ' like this one are written unconditionally, even if the result is empty.
                    xml.WriteElementString("indRetif", ExtendedMethods.IntegerToString(item.indRetif))

                    If Not String.IsNullOrEmpty(item.nrRecibo) Then
                        xml.WriteElementString("nrRecibo", item.nrRecibo)
                    End If

                    If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(item.indGuia)) Then
                        xml.WriteElementString("indGuia", ExtendedMethods.IntegerToString(item.indGuia))
                    End If

                    ' Reads tpAmb.Value directly, so tpAmb must be set. A missing value throws,
                    ' and the outer Catch then rolls back the whole call.
                    xml.WriteElementString("tpAmb", CStr(item.tpAmb.Value))
                    xml.WriteElementString("procEmi", ExtendedMethods.IntegerToString(item.procEmi))
                    xml.WriteElementString("verProc", item.verProc)
                    xml.WriteEndElement()
                    ' END SEÇÃO 1 TAG ideEvento

                    ' START SEÇÃO 2 TAG ideEmpregador
                    xml.WriteStartElement("ideEmpregador")
                    xml.WriteElementString("tpInsc", ExtendedMethods.IntegerToString(item.tpInsc))
                    xml.WriteElementString("nrInsc", item.nrInsc)
                    xml.WriteEndElement()
                    ' END SEÇÃO 2 TAG ideEmpregador

                    ' START SEÇÃO 3 TAG ideVinculo
                    xml.WriteStartElement("ideVinculo")
                    xml.WriteElementString("cpfTrab", item.cpf)
                    xml.WriteElementString("matricula", item.matricula)
                    xml.WriteEndElement()
                    ' END SEÇÃO 3 TAG ideVinculo

                    ' START SEÇÃO 4 TAG infoDeslig
                    xml.WriteStartElement("infoDeslig")
                    xml.WriteElementString("mtvDeslig", item.mtvDeslig)
                    xml.WriteElementString("dtDeslig", ExtendedMethods.DateToString(item.dtDeslig))

                    If Not String.IsNullOrEmpty(ExtendedMethods.DateToString(item.dtAvPrv)) Then
                        xml.WriteElementString("dtAvPrv", ExtendedMethods.DateToString(item.dtAvPrv))
                    End If

                    xml.WriteElementString("indPagtoAPI", item.indPagtoAPI)

                    If Not String.IsNullOrEmpty(ExtendedMethods.DateToString(item.dtProjFimAPI)) Then
                        xml.WriteElementString("dtProjFimAPI", ExtendedMethods.DateToString(item.dtProjFimAPI))
                    End If

                    If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(item.pensAlim)) Then
                        xml.WriteElementString("pensAlim", ExtendedMethods.IntegerToString(item.pensAlim))
                    End If

                    If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(item.percAliment)) Then
                        xml.WriteElementString("percAliment", ExtendedMethods.IntegerToString(item.percAliment))
                    End If

                    If Not String.IsNullOrEmpty(ExtendedMethods.DecimalToString(item.vrAlim)) Then
                        xml.WriteElementString("vrAlim", ExtendedMethods.DecimalToString(item.vrAlim))
                    End If


                    If Not String.IsNullOrEmpty(item.nrProcTrab) Then
                        xml.WriteElementString("nrProcTrab", item.nrProcTrab)
                    End If

                    ' Writes one infoInterm element per entry, each holding that entry's dia
                    ' value; the Value read requires dia to be set.
                    If Not IsNothing(item.listaInfoInterm) Then
                        For Each interm As S2299InfoInterm In item.listaInfoInterm
                            xml.WriteStartElement("infoInterm")
                            xml.WriteElementString("dia", CStr(interm.dia.Value))
                            xml.WriteEndElement()
                        Next
                    End If

                    If Not IsNothing(item.listaObservacoes) Then
                        For Each obs As S2299Observacoes In item.listaObservacoes
                            xml.WriteStartElement("observacoes")
                            xml.WriteElementString("observacao", obs.observacao)
                            xml.WriteEndElement()
                        Next
                    End If

                    ' The block is written if either the successor's inscription type or number is
                    ' present. Once open, both child elements are written, even when one of them
                    ' is empty.
                    If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(item.tpInsc_vinc)) = True Or Not String.IsNullOrEmpty(item.nrInsc_vinc) = True Then
                        xml.WriteStartElement("sucessaoVinc")
                        xml.WriteElementString("tpInscSuc", ExtendedMethods.IntegerToString(item.tpInsc_vinc))
                        xml.WriteElementString("cnpjSucessora", item.nrInsc_vinc)
                        xml.WriteEndElement()
                    End If

                    ' Follows the same rule as sucessaoVinc: either the substitute CPF or the
                    ' birth date opens transfTit, and then both children are written.
                    If Not String.IsNullOrEmpty(item.cpfSubstituto) = True Or Not String.IsNullOrEmpty(ExtendedMethods.DateToString(item.dtNascto)) = True Then
                        xml.WriteStartElement("transfTit")
                        xml.WriteElementString("cpfSubstituto", item.cpfSubstituto)
                        xml.WriteElementString("dtNascto", ExtendedMethods.DateToString(item.dtNascto))
                        xml.WriteEndElement()
                    End If

                    If Not String.IsNullOrEmpty(item.novoCPF) Then
                        xml.WriteStartElement("mudancaCPF")
                        xml.WriteElementString("novoCPF", item.novoCPF)
                        xml.WriteEndElement()
                    End If

                    ' verbasResc is opened when either list has entries. Inside it, however,
                    ' infoMV depends on indMV rather than on the count of listaRemunOutrEmpr.
                    If (Not IsNothing(item.listaDmDev) AndAlso item.listaDmDev.Count > 0) Or (Not IsNothing(item.listaRemunOutrEmpr) AndAlso item.listaRemunOutrEmpr.Count > 0) Then
                        xml.WriteStartElement("verbasResc")
                        If Not IsNothing(item.listaDmDev) Then
                            For Each dmDev As S2299DmDev In item.listaDmDev
                                xml.WriteStartElement("dmDev")
                                xml.WriteElementString("ideDmDev", dmDev.ideDmDev)
                                ' infoPerApur is written whenever the list object exists, even if
                                ' it is empty. In that case the element has no ideEstabLot
                                ' children.
                                If Not IsNothing(dmDev.listaInfoPerApur_IdeEstabLot) Then
                                    xml.WriteStartElement("infoPerApur")

                                    For Each inf As S2299InfoPerApur_IdeEstabLot In dmDev.listaInfoPerApur_IdeEstabLot
                                        xml.WriteStartElement("ideEstabLot")
                                        xml.WriteElementString("tpInsc", ExtendedMethods.IntegerToString(inf.tpInsc))
                                        xml.WriteElementString("nrInsc", inf.nrInsc)
                                        xml.WriteElementString("codLotacao", inf.codLotacao)
                                        ' listaDetVerbas is iterated without a Nothing check, so
                                        ' every establishment/lotação entry must carry a list,
                                        ' even if it is empty.
                                        For Each infoVerb As S2299InfoPerApur_DetVerbas In inf.listaDetVerbas
                                            xml.WriteStartElement("detVerbas")
                                            xml.WriteElementString("codRubr", infoVerb.codRubr)
                                            xml.WriteElementString("ideTabRubr", infoVerb.ideTabRubr)
                                            If Not String.IsNullOrEmpty(ExtendedMethods.DecimalToString(infoVerb.qtdRubr)) Then
                                                xml.WriteElementString("qtdRubr", ExtendedMethods.DecimalToString(infoVerb.qtdRubr))
                                            End If

                                            If Not String.IsNullOrEmpty(ExtendedMethods.DecimalToString(infoVerb.fatorRubr)) Then
                                                xml.WriteElementString("fatorRubr", ExtendedMethods.DecimalToString(infoVerb.fatorRubr))
                                            End If
                                            xml.WriteElementString("vrRubr", ExtendedMethods.DecimalToString(infoVerb.vrRubr))
                                            If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(infoVerb.indApurIR)) Then
                                                xml.WriteElementString("indApurIR", ExtendedMethods.IntegerToString(infoVerb.indApurIR))
                                            End If

                                            If Not IsNothing(infoVerb.descFolha) Then
                                                ' descFolha is written only for rubrics whose
                                                ' natRubr is exactly "9253". For any other nature
                                                ' the descFolha data is ignored even when present.
                                                If infoVerb.descFolha.natRubr = "9253" Then
                                                    xml.WriteStartElement("descFolha")
                                                    xml.WriteElementString("tpDesc", ExtendedMethods.IntegerToString(infoVerb.descFolha.tpDesc))
                                                    xml.WriteElementString("instFinanc", ExtendedMethods.StringOrNothing(infoVerb.descFolha.instFinanc))
                                                    xml.WriteElementString("nrDoc", ExtendedMethods.StringOrNothing(infoVerb.descFolha.nrDoc))
                                                    If Not String.IsNullOrEmpty(infoVerb.descFolha.observacao) Then
                                                        xml.WriteElementString("observacao", ExtendedMethods.StringOrNothing(infoVerb.descFolha.observacao))
                                                    End If
                                                    xml.WriteEndElement()
                                                End If
                                            End If
                                            xml.WriteEndElement()
                                        Next

                                        ' infoAgNocivo and infoSimples follow all detVerbas
                                        ' elements of the same ideEstabLot, preserving the element
                                        ' order the writer produces.
                                        If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(inf.grauExp)) Then
                                            xml.WriteStartElement("infoAgNocivo")
                                            xml.WriteElementString("grauExp", ExtendedMethods.IntegerToString(inf.grauExp))
                                            xml.WriteEndElement()
                                        End If

                                        If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(inf.indSimples)) Then
                                            xml.WriteStartElement("infoSimples")
                                            xml.WriteElementString("indSimples", ExtendedMethods.IntegerToString(inf.indSimples))
                                            xml.WriteEndElement()
                                        End If

                                        xml.WriteEndElement()
                                    Next

                                    xml.WriteEndElement()

                                End If
                                xml.WriteEndElement()
                            Next
                        End If

                        ' When indMV is set, listaRemunOutrEmpr is iterated without a Nothing
                        ' check, so it must be non-Nothing in that case.
                        If Not String.IsNullOrEmpty(item.indMV) Then
                            xml.WriteStartElement("infoMV")
                            xml.WriteElementString("indMV", item.indMV)

                            For Each remun As S2299RemunOutrEmpr In item.listaRemunOutrEmpr
                                xml.WriteStartElement("remunOutrEmpr")
                                xml.WriteElementString("tpInsc", ExtendedMethods.IntegerToString(remun.tpInsc))
                                xml.WriteElementString("nrInsc", remun.nrInsc)
                                xml.WriteElementString("codCateg", ExtendedMethods.IntegerToString(remun.codCateg))
                                xml.WriteElementString("vlrRemunOE", ExtendedMethods.DecimalToString(remun.vlrRemunOE))
                                xml.WriteEndElement()
                            Next

                            xml.WriteEndElement()

                            ' procCS is reachable only inside the indMV branch. A process number
                            ' on an item without indMV is never written.
                            If Not String.IsNullOrEmpty(item.nrProcJud) Then
                                xml.WriteStartElement("procCS")
                                xml.WriteElementString("nrProcJud", item.nrProcJud)
                                xml.WriteEndElement()
                            End If
                        End If

                        xml.WriteEndElement()
                    End If

                    ' quarentena and consigFGTS are siblings of verbasResc inside infoDeslig,
                    ' written after it regardless of whether verbasResc appeared.
                    If Not String.IsNullOrEmpty(ExtendedMethods.DateToString(item.dtFimQuar)) Then
                        xml.WriteStartElement("quarentena")
                        xml.WriteElementString("dtFimQuar", ExtendedMethods.DateToString(item.dtFimQuar))
                        xml.WriteEndElement()
                    End If

                    If Not IsNothing(item.listaConsigFGTS) Then
                        For Each consignacao As S2299ConsigFGTS In item.listaConsigFGTS
                            xml.WriteStartElement("consigFGTS")
                            xml.WriteElementString("insConsig", consignacao.insConsig)
                            xml.WriteElementString("nrContr", consignacao.nrContr)
                            xml.WriteEndElement()
                        Next
                    End If
                    ' These three end calls close infoDeslig, evtDeslig and eSocial in that order.
                    ' Adding or removing an element earlier in the method without balancing its
                    ' end call would shift this nesting.
                    xml.WriteEndElement()
                    xml.WriteEndElement()
                    xml.WriteEndElement()
                    ' Closing flushes the file to disk before signing reads it. The signer must
                    ' see a complete document.
                    xml.Close()
                    xml.Dispose()
                End Using

                ' Signs the just-closed evento.xml into eventoSigned.xml with the configured
                ' certificate. A failure aborts the whole run: events added in this call are
                ' removed, Nothing is returned, and mappings already collected are discarded.
                If Not New Utils().SignXmlFile2([Shared].CaminhoPastaXml + "\evento.xml", [Shared].CaminhoPastaXml + "\eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If
                EmUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                ' Only when Envelopar returns True are the event and its mapping kept. Otherwise
                ' the item is left out of both lists without a message, but the progress bar still
                ' advances.
                If New Utils().Envelopar(ev) Then
                    EmUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    ' If the caller passed Nothing as eventoList, this throws. The outer Catch
                    ' then reports it and returns Nothing.
                    eventoList.Add(ev)

                    listaS1299Mapping.Add(item)

                End If
                ' Lets the UI process pending messages so the progress bar repaints during long
                ' runs, since the loop runs on the calling thread.
                Application.DoEvents()
                PrincipalForm.BarraCarregamento.EditValue += 1

            Next

            ' The returned list contains, in input order, only the mappings whose events were
            ' signed and enveloped. It can be empty but not Nothing on this path.
            Return listaS1299Mapping
        Catch ex As Exception
            ' Any exception, including one from the writer or the data layer, restores eventoList
            ' to its entry length. The full exception text is shown to the user, and Nothing tells
            ' the caller the run failed.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
