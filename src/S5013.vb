' Turns S5013 records loaded through S5013Business into eSocial evtFGTS XML events, one record at
' a time, through the fixed files evento.xml and eventoSigned.xml in CaminhoPastaXml. For each
' record, Gera builds an Evento, writes evento.xml, signs it into eventoSigned.xml with
' [Shared].Certificado, and then hands the Evento to Utils.Envelopar. Every record reuses the same
' two files, so these steps must finish for one record before the next starts. ArquivoEmUso checks
' whether a file can be opened for exclusive use. Accepted events are appended to the caller's
' eventoList, and their mappings are returned in the same order; on a signing failure or any
' exception, the appended events are removed and Nothing is returned.
Imports System.Xml
Imports System.IO
Imports System.Runtime.InteropServices

Public Class S5013

    ''' <summary>
    ''' Returns True only when opening the file fails with an IOException whose HRESULT low word is
    ''' 32 or 33. A successful open, a missing file or any other IOException gives False, and
    ''' exceptions outside IOException reach the caller. File.Open with only FileMode.Open asks for
    ''' read/write access with no sharing, so any other open handle makes it fail.
    ''' </summary>
    Public Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            Using f As FileStream = File.Open(arquivo, FileMode.Open)
            End Using
        Catch ioEx As IOException
            ' And &HFFFF keeps only the low 16 bits of the HRESULT; for example, 0x80070020 masks
            ' to 32 and returns True.
            Select Case Marshal.GetHRForException(ioEx) And &HFFFF
                Case 32, 33
                    Return True
                Case Else
                    Return False
            End Select
        End Try
        Return False
    End Function

    Public Function Gera(eventoList As List(Of Evento)) As List(Of S5013Mapping)
        ' Size of the caller's list on entry; every rollback below trims eventoList back to this
        ' count, so events present before the call are kept. A Nothing list counts as 0.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try

            Dim s5013List As New List(Of S5013Mapping)
            Dim bus As New S5013Business
            Dim s5013BindingList As List(Of S5013Mapping) = bus.Get()
            Dim baseEvento As New Evento
            ' Running counter for new event IDs, seeded from S5012Business().MaxID and advanced
            ' only when a record gets a fresh ID.
            Dim ideEventoId As Integer = CInt(New S5012Business().MaxID)

            For Each s5013Bind As S5013Mapping In s5013BindingList

                baseEvento = New Evento
                baseEvento.Nome = "S5013"
                baseEvento.Descricao = "Informações do FGTS consolidadas por contribuinte"
                baseEvento.Grupo = New Utils().GetGrupo(baseEvento.Nome)
                ' Schema here and the root xmlns written below are built the same way, so both
                ' follow VersaoEsocial.
                baseEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtFGTS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(baseEvento.Nome), VersaoEsocial)
                baseEvento.XSD = Utils.eventoXml(baseEvento.Nome)
                'Array de Data (Início de Validade)
                baseEvento.IniValid = CStr(Ano & "-" & Mes.PadLeft(2, Chr(48)))
                ' IniValid above pads the month with Chr(48), the '0' character: Ano "2021" and
                ' Mes "3" give "2021-03". FimValid stays empty.
                baseEvento.FimValid = ""

                ArquivoEmUso(CaminhoPastaXml & "\evento.xml")

                ' Encoding Nothing makes XmlTextWriter write UTF-8 and omit the encoding
                ' attribute; the file is created or truncated as soon as the writer opens.
                Using writer As New XmlTextWriter(CaminhoPastaXml & "\evento.xml", Nothing)

                    'S5013 JÁ SE TRANSMITIDO
                    Dim JaTransmitido As Boolean = False

                    ' A record whose IdESocial is "0" or Nothing is treated as never sent and gets
                    ' a new ID: GetID(CNPJEmpregador, 8) followed by the counter padded to five
                    ' digits, so counter 42 gives the suffix "00042".
                    If s5013Bind.IdESocial = "0" OrElse IsNothing(s5013Bind.IdESocial) Then
                        baseEvento.Id = Utils.GetID(CNPJEmpregador, 8) & ideEventoId.ToString.PadLeft(5, "0")
                        ideEventoId += 1
                    Else
                        'Evento Já Enviado
                        If Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & Ano & "-" & Mes & "?", "Evento S5012 já enviado", MsgBoxStyle.YesNo) = DialogResult.Yes Then
                            ' On Yes the stored ID is reused, so the regenerated XML carries the
                            ' same Id as the earlier transmission.
                            baseEvento.Id = s5013Bind.IdESocial
                            JaTransmitido = True
                        Else
                            ' On No the record is skipped: Using disposes the writer, and nothing
                            ' is signed, added to eventoList or returned for it.
                            Continue For
                        End If

                    End If
                    ' Writes the chosen ID back to the mapping, which feeds the evtFGTS Id
                    ' attribute and is what the caller gets in the returned list.
                    s5013Bind.IdESocial = baseEvento.Id

                    'Start the XMLTextWriter at the Root
                    writer.Formatting = Formatting.Indented

                    'Write empty data to the file using the 
                    'WriteStartDocument, WriteStartElement, 
                    'WriteEndElement, and WriteEndDocument methods
                    writer.WriteStartDocument()

                    'Começa do evento, antes não tinha colocado mas agora passei o LOTE ESocial gera  mais de um evento
                    writer.WriteStartElement("eSocial")
                    ' Sets the default namespace on the root, so evtFGTS and every child below
                    ' belong to the evtFGTS schema namespace.
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtFGTS/" & Utils.RetornaVersaoXSD(Utils.eventoXml(baseEvento.Nome), VersaoEsocial))

                    writer.WriteStartElement("evtFGTS")
                    'Nós Adicionamos um Atributo no Elemento Usuario
                    writer.WriteAttributeString("Id", s5013Bind.IdESocial)
                    writer.WriteStartElement("ideEvento")
                    writer.WriteElementString("indApuracao", IntegerToString(s5013Bind.indApuracao))
                    writer.WriteElementString("perApur", s5013Bind.perApur)
                    writer.WriteEndElement()

                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", IntegerToString(s5013Bind.tpInsc))
                    writer.WriteElementString("nrInsc", s5013Bind.nrInsc)
                    writer.WriteEndElement()

                    writer.WriteStartElement("infoFGTS")
                    writer.WriteElementString("nrRecArqBase", s5013Bind.nrRecArqBase)
                    writer.WriteElementString("indExistInfo", IntegerToString(s5013Bind.indExistInfo))
                    ' A Nothing listaIdeEstab yields infoFGTS with only nrRecArqBase and
                    ' indExistInfo. The inner lists listaIdeLotacao and listaBasePerAntE are
                    ' iterated directly, so they must not be Nothing.
                    If Not IsNothing(s5013Bind.listaIdeEstab) Then
                        For Each ideEstab As S5013IdeEstab In s5013Bind.listaIdeEstab
                            writer.WriteStartElement("ideEstab")
                            writer.WriteElementString("tpInsc", IntegerToString(ideEstab.tpInsc))
                            writer.WriteElementString("nrInsc", ideEstab.nrInsc)
                            For Each ideLotacao As S5013IdeLotacao In ideEstab.listaIdeLotacao
                                writer.WriteStartElement("ideLotacao")
                                writer.WriteElementString("codLotacao", ideLotacao.codLotacao)
                                writer.WriteElementString("tpLotacao", ideLotacao.tpLotacao)
                                ' tpInsc and nrInsc of a lotação are optional and are written only
                                ' when their text is non-empty.
                                If Not String.IsNullOrEmpty(IntegerToString(ideLotacao.tpInsc)) Then writer.WriteElementString("tpInsc", IntegerToString(ideLotacao.tpInsc))
                                If Not String.IsNullOrEmpty(ideLotacao.nrInsc) Then writer.WriteElementString("nrInsc", ideLotacao.nrInsc)
                                ' infoBaseFGTS is opened when either list exists, even if both are
                                ' empty, and is closed only after both loops.
                                If Not IsNothing(ideLotacao.listaBasePerApur) Or Not IsNothing(ideLotacao.listaInfoBasePerAntE) Then
                                    writer.WriteStartElement("infoBaseFGTS")
                                    'basePerApur
                                    If Not IsNothing(ideLotacao.listaBasePerApur) Then
                                        For Each basePerApur As S5013BasePerApur In ideLotacao.listaBasePerApur
                                            writer.WriteStartElement("basePerApur")
                                            writer.WriteElementString("tpValor", IntegerToString(basePerApur.tpValor))
                                            writer.WriteElementString("indIncid", IntegerToString(basePerApur.indIncid))
                                            writer.WriteElementString("baseFGTS", DecimalToString(basePerApur.baseFGTS))
                                            ' vrFGTS is left out when its formatted text is empty
                                            ' or Nothing.
                                            If Not String.IsNullOrEmpty(DecimalToString(basePerApur.vrFGTS)) Then writer.WriteElementString("vrFGTS", DecimalToString(basePerApur.vrFGTS))
                                            writer.WriteEndElement()
                                        Next
                                    End If

                                    'basePerAntE
                                    'infoBasePerAntE
                                    If Not IsNothing(ideLotacao.listaInfoBasePerAntE) Then
                                        For Each infoBasePerAntE As S5013InfoBasePerAntE In ideLotacao.listaInfoBasePerAntE
                                            writer.WriteStartElement("infoBasePerAntE")
                                            writer.WriteElementString("perRef", infoBasePerAntE.perRef)
                                            For Each basePerAntE As S5013BasePerAntE In infoBasePerAntE.listaBasePerAntE
                                                writer.WriteStartElement("basePerAntE")
                                                writer.WriteElementString("tpValorE", IntegerToString(basePerAntE.tpValorE))
                                                writer.WriteElementString("indIncidE", IntegerToString(basePerAntE.indIncidE))
                                                writer.WriteElementString("baseFGTSE", DecimalToString(basePerAntE.baseFGTSE))
                                                ' vrFGTSE is tested with IsNothing, so it is left
                                                ' out only when DecimalToString returns Nothing; an
                                                ' empty string still produces an empty element.
                                                If Not IsNothing(DecimalToString(basePerAntE.vrFGTSE)) Then writer.WriteElementString("vrFGTSE", DecimalToString(basePerAntE.vrFGTSE))
                                                writer.WriteEndElement()
                                            Next
                                            writer.WriteEndElement()
                                        Next
                                    End If

                                    writer.WriteEndElement()
                                End If    'nothing infoBaseFGTS
                                writer.WriteEndElement()
                            Next
                            writer.WriteEndElement()
                        Next
                    End If

                    ' These three closes end infoFGTS, evtFGTS and eSocial, in that order.
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.WriteEndElement()

                    ' Closing here, before leaving Using, flushes evento.xml and releases it so
                    ' that SignXmlFile2 can read the complete file.
                    writer.Close()
                    writer.Dispose()

                End Using

                ' A signing failure ends the whole run with Nothing and removes the events already
                ' added to eventoList for earlier records.
                If Not (New Utils().SignXmlFile2(CaminhoPastaXml & "\evento.xml", CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)) Then
                    'Condições de Sair com Erro
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                ArquivoEmUso(CaminhoPastaXml & "\evento.xml")

                ' If Envelopar returns False, the record is dropped without a message and the loop
                ' continues. Only enveloped events are added, so the new tail of eventoList and
                ' s5013List stay in the same order.
                If New Utils().Envelopar(baseEvento) Then

                    ArquivoEmUso(CaminhoPastaXml & "\evento.xml")

                    ' When eventoList is Nothing, this Add throws, and the Catch turns that into a
                    ' Nothing result.
                    eventoList.Add(baseEvento)
                    s5013List.Add(s5013Bind)
                End If

            Next

            Return s5013List

        Catch ex As Exception

            ' Same rollback as for a signing failure; after the message is shown, control falls
            ' through to Return Nothing.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S5013!", ex.Message, MsgBoxStyle.OkCancel)
        End Try

        Return Nothing

    End Function

End Class
