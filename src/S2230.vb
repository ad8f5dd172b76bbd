' Builds, signs and envelopes eSocial temporary-leave (evtAfastTemp) XML events, one for each
' record returned by S2230Business.RETORNA_DADOS, optionally narrowed to the records the caller
' selected. For each record, Gera writes evento.xml in the shared XML folder and signs it into
' eventoSigned.xml. It then hands the Evento to Utils.Envelopar, and only records that envelope
' successfully are added to eventoList and to the returned list. Every record reuses the same file
' path, so each one must be written, signed and enveloped before the next iteration recreates the
' file. The main form's progress bar tracks the loop.
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Xml

Public Class S2230

    ''' <summary>
    ''' Opens the file for read/write with no sharing and closes it at once, so success returns
    ''' False. Exceptions other than IOException propagate to the caller.
    ''' </summary>
    Public Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            Using (IO.File.Open(arquivo, IO.FileMode.Open))
            End Using
        Catch ex As IO.IOException
            ' Only the low 16 bits of the HRESULT are compared. For example, a low word of 0x0021
            ' masks to 33 and returns True, while any other IOException code returns False.
            Dim errorCode As Integer = Marshal.GetHRForException(ex) And (65535)
            Return errorCode = 32 OrElse errorCode = 33
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the records that produced enveloped events, or Nothing after a signing failure or
    ''' any exception. Each returned mapping has idESocial and dataHora set by this call.
    ''' </summary>
    Public Function Gera(eventoList As List(Of Evento), Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing, Optional listaSelecionadoEnviar As List(Of S2230Mapping) = Nothing) As List(Of S2230Mapping)

        ' The event count on entry, which both rollback paths use as the cut point. For example,
        ' entering with 3 events, adding 2 and then failing runs RemoveRange(3, 2), so the
        ' caller's original 3 events are kept.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try

            Dim _listaS2230 As New List(Of S2230Mapping)
            Dim listaFiltrada As List(Of S2230Mapping)

            ' The receipt list is only passed through to the data layer; any filtering it causes
            ' happens there.
            listaFiltrada = New S2230Business().RETORNA_DADOS(listaNumeroRecibo)


            ' A Nothing or empty selection keeps every loaded record. A non-empty selection
            ' replaces the list with the loaded records that match each selected item.
            If Not IsNothing(listaSelecionadoEnviar) Then
                If listaSelecionadoEnviar.Count > 0 Then
                    Dim ListaFiltrada_auxiliar As New List(Of S2230Mapping)
                    For Each item In listaSelecionadoEnviar
                        Dim dadosCadastrados As S2230Mapping = New S2230Mapping()

                        If Not IsNothing(item.IDFerias) And Not IsNothing(item.IDTrabalhador) Then
                            ' SingleOrDefault throws when more than one loaded record matches,
                            ' which lands in the outer Catch and returns Nothing for the whole
                            ' batch.
                            dadosCadastrados = listaFiltrada.Where(Function(dados) dados.IDTrabalhador = item.IDTrabalhador AndAlso dados.IDFerias = item.IDFerias).Select(Function(dados) dados).SingleOrDefault
                        End If
                        ' When an item has both IDFerias and IDAfastamento, this lookup runs
                        ' second and its result replaces the vacation match.
                        If Not IsNothing(item.IDAfastamento) And Not IsNothing(item.IDTrabalhador) Then
                            dadosCadastrados = listaFiltrada.Where(Function(dados) dados.IDTrabalhador = item.IDTrabalhador AndAlso dados.IDAfastamento = item.IDAfastamento).Select(Function(dados) dados).SingleOrDefault
                        End If

                        If Not IsNothing(dadosCadastrados) Then
                            ListaFiltrada_auxiliar.Add(dadosCadastrados)

                        End If
                    Next
                    ' If no selected item matched, the list becomes empty, so the loop creates no
                    ' events and an empty list is returned.
                    If Not IsNothing(ListaFiltrada_auxiliar) Then
                        If ListaFiltrada_auxiliar.Count > 0 Then
                            listaFiltrada = ListaFiltrada_auxiliar
                        Else
                            listaFiltrada = New List(Of S2230Mapping)
                        End If
                    End If
                End If


            End If

            Dim s2230 As New Evento

            ' The bar is reset here and advanced once per record, whether the record is skipped or
            ' processed, so it ends at Maximum.
            PrincipalForm.BarraCarregamento.EditValue = 0
            PrincipalForm.BarraCarregamento.Properties.Maximum = listaFiltrada.Count

            Dim erro As Integer

            For Each item In listaFiltrada
                s2230 = New Evento()
                s2230.Nome = "S2230"
                ' The timestamp is written into the record before any skip decision, so declined
                ' records are stamped as well.
                item.dataHora = (DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                s2230.Descricao = "Afastamento Temporário"

                s2230.Grupo = New Utils().GetGrupo(s2230.Nome)
                ' Schema must stay identical to the xmlns written on the root element below, since
                ' both are built from the same XSD version lookup.
                s2230.Schema = "http://www.esocial.gov.br/schema/evt/evtAfastTemp/" & RetornaVersaoXSD(eventoXml(s2230.Nome), VersaoEsocial)
                s2230.XSD = eventoXml(s2230.Nome)

                ' Mes is left-padded to two digits, so a month of "7" gives a validity suffix of
                ' "-07".
                s2230.IniValid = [Shared].Ano & "-" & Mes.PadLeft(2, "0")
                s2230.FimValid = ""


                Dim isFileLocked = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' Creating the writer truncates and recreates evento.xml for every record, even
                ' one that is skipped by Continue For below.
                Using writer As New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                    Dim sobrescreveu As Boolean = False
                    ' A record with no previous eSocial ID gets a fresh ID. The counter erro only
                    ' advances here, so suffixes stay consecutive among new records.
                    If item.idESocial = "0" OrElse IsNothing(item.idESocial) Then
                        ' The suffix is the counter padded to five digits: the first new record
                        ' gets GetID(...) & "00000", the third gets "00002".
                        s2230.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & erro.ToString.PadLeft(5, "0")
                        erro += 1
                    Else
                        ' A record that already has an ID needs user confirmation. Yes resends it
                        ' under the existing ID; No advances the bar and skips the record, which
                        ' then appears in neither output list.
                        If Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?",
                                "Evento S2206 já enviado",
                                MsgBoxStyle.YesNo) = DialogResult.Yes Then
                            s2230.Id = item.idESocial
                            sobrescreveu = True
                        Else
                            PrincipalForm.BarraCarregamento.EditValue += 1
                            Continue For
                        End If
                    End If
                    ' Copies the chosen ID back into the mapping, which the Id attribute below and
                    ' the returned list both use.
                    item.idESocial = s2230.Id

                    writer.Formatting = Formatting.Indented

                    ' Write the Xml declaration. The XmlTextWriter will use
                    ' the encoding specified in the constructor.
                    writer.WriteStartDocument()

                    ' Write the root element.
                    writer.WriteStartElement("eSocial")
                    ' Set through WriteAttributeString, this xmlns only writes the attribute; the
                    ' element names themselves stay in no namespace within the writer.
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtAfastTemp/" & RetornaVersaoXSD(eventoXml(s2230.Nome), VersaoEsocial))

                    writer.WriteStartElement("evtAfastTemp")
                    writer.WriteAttributeString("Id", item.idESocial)

                    'ideEvento
                    writer.WriteStartElement("ideEvento")
                    writer.WriteElementString("indRetif", item.indRetif.IntegerToString())
                    If Not String.IsNullOrEmpty(item.nrRecibo) Then
                        writer.WriteElementString("nrRecibo", item.nrRecibo)
                    End If
                    writer.WriteElementString("tpAmb", [Shared].TipoAmbiente)
                    writer.WriteElementString("procEmi", item.procEmi.IntegerToString)
                    writer.WriteElementString("verProc", item.verProc)
                    writer.WriteEndElement()

                    'ideEmpregador
                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", item.tpInsc.IntegerToString)
                    writer.WriteElementString("nrInsc", item.nrInsc)
                    writer.WriteEndElement()

                    'ideVinculo
                    writer.WriteStartElement("ideVinculo")
                    writer.WriteElementString("cpfTrab", item.Cpf)
                    If Not String.IsNullOrEmpty(item.matricula) Then
                        writer.WriteElementString("matricula", item.matricula)
                    End If

                    ' codCateg is emitted only when there is no matricula, so the two identifiers
                    ' never appear together.
                    If Not String.IsNullOrEmpty(IntegerToString(item.codCateg)) And String.IsNullOrEmpty(item.matricula) Then
                        writer.WriteElementString("codCateg", IntegerToString(item.codCateg))
                    End If

                    writer.WriteEndElement()

                    'infoAfastamento
                    writer.WriteStartElement("infoAfastamento")

                    ' If any one of these fields is present, the iniAfastamento block is written.
                    ' Otherwise infoAfastamento stays empty, and infoRetif and fimAfastamento are
                    ' also omitted because they sit inside this If.
                    If Not String.IsNullOrEmpty(DateToString(item.dtIniAfast)) Or Not String.IsNullOrEmpty(item.codMotAfast) Or Not String.IsNullOrEmpty(item.infoMesmoMtv) Or Not String.IsNullOrEmpty(IntegerToString(item.tpAcidTransito)) Or Not String.IsNullOrEmpty(item.observacao) Then

                        'iniAfastamento
                        writer.WriteStartElement("iniAfastamento")
                        ' Both required children are written once the block is entered, even if
                        ' only one of the trigger fields was filled.
                        writer.WriteElementString("dtIniAfast", DateToString(item.dtIniAfast))
                        writer.WriteElementString("codMotAfast", item.codMotAfast)

                        If Not String.IsNullOrEmpty(item.infoMesmoMtv) Then
                            writer.WriteElementString("infoMesmoMtv", item.infoMesmoMtv)
                        End If

                        'observacao  Caso alguma informação deva ser passada para o preenchimento do campo observacao, os registros do leiauteS-3000 não serão atualizados na ocasião do envio do evento

                        If Not String.IsNullOrEmpty(item.observacao) Then
                            writer.WriteElementString("observacao", StringOrNothing(item.observacao))
                        End If

                        'perAquis
                        If Not String.IsNullOrEmpty(DateToString(item.dtInicio)) Or Not String.IsNullOrEmpty(DateToString(item.dtFim)) Then
                            writer.WriteStartElement("perAquis")
                            writer.WriteElementString("dtInicio", DateToString(item.dtInicio))
                            If Not String.IsNullOrEmpty(DateToString(item.dtFim)) Then
                                writer.WriteElementString("dtFim", DateToString(item.dtFim))
                            End If
                            writer.WriteEndElement()
                        End If

                        'infoCessao
                        If Not String.IsNullOrEmpty(item.cnpjCess) Or Not String.IsNullOrEmpty(IntegerToString(item.infOnus)) Then
                            writer.WriteStartElement("infoCessao")
                            writer.WriteElementString("cnpjCess", item.cnpjCess)
                            writer.WriteElementString("infOnus", IntegerToString(item.infOnus))
                            writer.WriteEndElement()
                        End If

                        'infoMandSind
                        If Not String.IsNullOrEmpty(item.cnpjSind) Or Not String.IsNullOrEmpty(IntegerToString(item.infOnusRemun)) Then
                            writer.WriteStartElement("infoMandSind")
                            writer.WriteElementString("cnpjSind", item.cnpjSind)
                            writer.WriteElementString("infOnusRemun", IntegerToString(item.infOnusRemun))
                            writer.WriteEndElement()
                        End If

                        If Not String.IsNullOrEmpty(StringOrNothing(item.cnpjMandElet)) Or Not String.IsNullOrEmpty(StringOrNothing(item.indRemunCargo)) Then
                            writer.WriteStartElement("infoMandElet")
                            writer.WriteElementString("cnpjMandElet", item.cnpjMandElet)
                            If Not String.IsNullOrEmpty(StringOrNothing(item.indRemunCargo)) Then
                                writer.WriteElementString("indRemunCargo", item.indRemunCargo)
                            End If
                            writer.WriteEndElement()
                        End If
                        ' This ends iniAfastamento, so infoRetif and fimAfastamento become
                        ' siblings of it inside infoAfastamento.
                        writer.WriteEndElement()

                        'infoRetif
                        If Not String.IsNullOrEmpty(IntegerToString(item.origRetif)) Or Not String.IsNullOrEmpty(IntegerToString(item.tpProc)) Or Not String.IsNullOrEmpty(item.nrProc) Then
                            writer.WriteStartElement("infoRetif")
                            writer.WriteElementString("origRetif", IntegerToString(item.origRetif))
                            If Not String.IsNullOrEmpty(IntegerToString(item.tpProc)) Then
                                writer.WriteElementString("tpProc", IntegerToString(item.tpProc))
                            End If

                            If Not String.IsNullOrEmpty(item.nrProc) Then
                                writer.WriteElementString("nrProc", item.nrProc)
                            End If
                            writer.WriteEndElement()
                        End If

                        'fimAfastamento
                        If Not String.IsNullOrEmpty(DateToString(item.dtTermAfast)) Then
                            writer.WriteStartElement("fimAfastamento")
                            writer.WriteElementString("dtTermAfast", DateToString(item.dtTermAfast))
                            writer.WriteEndElement()
                        End If
                    End If

                    ' Three elements are open at this point: infoAfastamento, evtAfastTemp and
                    ' eSocial. These two calls end the first two, and Close ends the root.
                    writer.WriteEndElement() 'evtAfastTemp
                    writer.WriteEndElement() 'eSocial

                    writer.Close()
                    writer.Dispose()
                End Using

                ' A signing failure abandons the whole batch and removes the events already added
                ' to eventoList for earlier records.
                If Not New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                isFileLocked = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' A False result from Envelopar drops the record without error, so it is neither
                ' added to eventoList nor returned.
                If New Utils().Envelopar(s2230) Then
                    isFileLocked = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(s2230)
                    _listaS2230.Add(item)
                End If

                ' Lets the UI process pending messages so the progress bar repaints during a long
                ' batch.
                Application.DoEvents()
                PrincipalForm.BarraCarregamento.EditValue += 1

            Next

            Return _listaS2230

        Catch ex As Exception
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            ' The full exception text is shown, and the earlier rollback has already removed this
            ' call's events.
            MsgBox(ex.ToString())
            Return Nothing
        End Try

    End Function

End Class
