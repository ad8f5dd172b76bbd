' Builds eSocial S2300 events (the evtTSVInicio XML) for the records returned by
' S2300Business.RETORNA_DADOS, and signs and envelopes each one. For each record, Gera fills an
' Evento, writes the XML to evento.xml in CaminhoPastaXml, signs it into eventoSigned.xml with
' [Shared].Certificado, and passes the event to Utils.Envelopar. Every record reuses the same two
' file paths, so one record's write, sign and envelope steps must finish before the next record
' starts. The method also reads shared values it does not set: Ano, Mes, VersaoEsocial,
' CNPJEmpregador and TipoAmbiente. ArquivoEmUso probes whether a file can be opened exclusively.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

Public Class S2300

    ''' <summary>
    ''' Opens the file with FileMode.Open and, by default, no sharing, then closes it at once.
    ''' Success returns False. A missing file raises FileNotFoundException, an IOException whose
    ''' code is not one of the two tested values, so it also returns False. Exceptions that are not
    ''' IOException propagate to the caller.
    ''' </summary>
    Public Function ArquivoEmUso(arquivo As String) As Boolean

        Try
            Using File.Open(arquivo, FileMode.Open)
            End Using

        Catch ex As IOException
            ' The mask keeps the low 16 bits of the HRESULT. For example, an HRESULT of 0x80070020
            ' yields 0x20. Only 0x20 and 0x21 are reported as "in use".
            Dim errorCode As Integer = Marshal.GetHRForException(ex) And &HFFFF
            Return errorCode = &H20 OrElse errorCode = &H21
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns the mappings that were signed and enveloped, or Nothing when signing fails or any
    ''' exception occurs. eventoList belongs to the caller and grows as each record succeeds; a
    ''' signing failure or an exception removes the events this call added.
    ''' </summary>
    Public Function Gera(eventoList As List(Of Evento), Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2300Mapping)

        ' Defaults to 0 and numbers only newly generated IDs within this call. It restarts at 0 on
        ' every call to Gera.
        Dim i As Integer

        ' Records the caller's list size before any Add, so that both rollback paths can trim back
        ' to exactly this point. A Nothing list counts as 0.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim listaRetorno As New List(Of S2300Mapping)
            ' listaNumeroRecibo is passed through unchanged and can be Nothing when the caller
            ' omits it.
            Dim lista As List(Of S2300Mapping) = New S2300Business().RETORNA_DADOS(listaNumeroRecibo)
            Dim evt As New Evento

            For Each item In lista
                ' A fresh Evento for each record keeps the entries added to eventoList distinct.
                ' Reusing one instance would make every entry point at the last record's data.
                evt = New Evento
                evt.Nome = "S2300"
                ' Stamps the record with the current local time in a fixed 24-hour,
                ' four-digit-year format.
                item.dataHora = Date.Now.ToString("yyyy-MM-dd HH:mm:ss")
                evt.Descricao = "Trabalhador Sem Vínculo de Emprego/Estatútario - Início"
                ' Group, schema URI and XSD name are all derived from Nome. The schema URI built
                ' here is the same string written as the root's xmlns below, so the two stay in
                ' step only if both keep using eventoXml and VersaoEsocial.
                evt.Grupo = New Utils().GetGrupo(evt.Nome)
                evt.Schema = "http://www.esocial.gov.br/schema/evt/evtTSVInicio/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evt.Nome), VersaoEsocial)
                evt.XSD = Utils.eventoXml(evt.Nome)

                ' Mes is zero-padded to two digits, so a Mes of "3" gives "<Ano>-03". Both this
                ' value and the prompt text below use Ano and Mes, but the prompt uses the
                ' unpadded Mes.
                evt.IniValid = Ano & "-" & Mes.PadLeft(2, "0")
                evt.FimValid = ""

                Dim bUsed As Boolean = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                ' The same evento.xml path is rewritten for every record. With a Nothing encoding,
                ' XmlTextWriter writes UTF-8 and omits the encoding attribute from the
                ' declaration.
                Using writer As XmlTextWriter = New XmlTextWriter(CaminhoPastaXml & "\evento.xml", Nothing)
                    Dim criaNovo As Boolean = False

                    ' VB string equality treats Nothing as an empty string, so the "0" test does
                    ' not throw when IdESocial is Nothing. Either case makes the record count as
                    ' never sent.
                    If item.IdESocial = "0" OrElse IsNothing(item.IdESocial) Then
                        ' The new ID is the GetID prefix followed by a five-digit counter. The
                        ' first new record in a call gets "00000", the next "00001". Records that
                        ' reuse a stored ID do not advance the counter.
                        evt.Id = Utils.GetID(CNPJEmpregador, 8) & i.ToString.PadLeft(5, "0")
                        i += 1
                    Else
                        ' A record that already has an ID asks the user before it is resent with
                        ' that same ID. Answering No skips the record entirely: it is neither
                        ' added to eventoList nor returned, and the Using block disposes the
                        ' writer as the loop moves on.
                        If Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & Ano & "-" & Mes & "?", "Evento S2300 já enviado", MsgBoxStyle.YesNo) = DialogResult.Yes Then
                            evt.Id = item.IdESocial
                            criaNovo = True
                        Else
                            Continue For
                        End If
                    End If
                    ' Writes the chosen ID back into the mapping, so the returned records carry
                    ' the ID actually used in the XML.
                    item.IdESocial = evt.Id

                    writer.Formatting = Formatting.Indented

                    ' The element order from here down follows the sequence the writer calls make.
                    ' Moving a block changes the element order in the signed document.
                    writer.WriteStartDocument()
                    writer.WriteStartElement("eSocial")
                    ' Sets the root's default namespace to the same URI stored in evt.Schema.
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtTSVInicio/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evt.Nome), VersaoEsocial))
                    writer.WriteStartElement("evtTSVInicio")
                    ' item.IdESocial equals evt.Id at this point, because it was assigned just
                    ' above.
                    writer.WriteAttributeString("Id", item.IdESocial)

                    writer.WriteStartElement("ideEvento")
                    writer.WriteElementString("indRetif", item.indRetif.IntegerToString)
                    ' nrRecibo is written only when present. An empty or Nothing value leaves the
                    ' element out rather than writing it empty.
                    If Not String.IsNullOrEmpty(item.nrRecibo) Then
                        writer.WriteElementString("nrRecibo", item.nrRecibo)
                    End If
                    writer.WriteElementString("tpAmb", TipoAmbiente)
                    writer.WriteElementString("procEmi", item.procEmi.IntegerToString)
                    writer.WriteElementString("verProc", item.verProc)
                    writer.WriteEndElement()

                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", item.tpInsc.IntegerToString)
                    ' Mid is 1-based, so this takes the first eight characters of CNPJEmpregador.
                    ' For a 14-digit number, only the first eight digits are sent.
                    writer.WriteElementString("nrInsc", Mid(CNPJEmpregador, 1, 8))
                    writer.WriteEndElement()

                    ' trabalhador stays open through nascimento, endereco, the optional groups and
                    ' contato. It is closed after contato.
                    writer.WriteStartElement("trabalhador")
                    writer.WriteElementString("cpfTrab", item.Cpf)
                    writer.WriteElementString("nmTrab", item.nmTrab)
                    writer.WriteElementString("sexo", item.sexo)
                    writer.WriteElementString("racaCor", item.racaCor.IntegerToString)
                    ' Optional numeric fields follow one pattern throughout: they count as absent
                    ' when their IntegerToString form is empty, and they are then omitted.
                    If Not String.IsNullOrEmpty(item.estCiv.IntegerToString) Then
                        writer.WriteElementString("estCiv", item.estCiv.IntegerToString)
                    End If
                    writer.WriteElementString("grauInstr", item.grauInstr)
                    If Not String.IsNullOrEmpty(item.nmSoc) Then
                        writer.WriteElementString("nmSoc", item.nmSoc)
                    End If
                    writer.WriteStartElement("nascimento")
                    writer.WriteElementString("dtNascto", item.dtNascto.DateToString)
                    writer.WriteElementString("paisNascto", item.paisNascto)
                    writer.WriteElementString("paisNac", item.paisNac)
                    writer.WriteEndElement()

                    writer.WriteStartElement("endereco")
                    writer.WriteStartElement("brasil")
                    ' The test uses the StringOrNothing form, but the element is written from the
                    ' raw field.
                    If Not String.IsNullOrEmpty(item.tpLograd_brasil.StringOrNothing) Then
                        writer.WriteElementString("tpLograd", item.tpLograd_brasil)
                    End If
                    writer.WriteElementString("dscLograd", item.dscLograd_brasil)
                    writer.WriteElementString("nrLograd", item.nrLograd_brasil)
                    If Not String.IsNullOrEmpty(item.complemento_brasil) Then
                        writer.WriteElementString("complemento", item.complemento_brasil)
                    End If
                    If Not String.IsNullOrEmpty(item.bairro_brasil) Then
                        writer.WriteElementString("bairro", item.bairro_brasil)
                    End If
                    writer.WriteElementString("cep", item.cep_brasil)
                    writer.WriteElementString("codMunic", item.codMunic_brasil.IntegerToString)
                    writer.WriteElementString("uf", item.uf_brasil)
                    writer.WriteEndElement()
                    writer.WriteEndElement()

                    ' trabImig opens when either field is set. Inside it, condIng is always
                    ' written, while tmpResid is written only when non-empty.
                    If Not String.IsNullOrEmpty(item.tmpResid.IntegerToString) Or Not String.IsNullOrEmpty(item.condIng.IntegerToString) Then
                        writer.WriteStartElement("trabImig")
                        If Not String.IsNullOrEmpty(item.tmpResid.IntegerToString) Then
                            writer.WriteElementString("tmpResid", item.tmpResid)
                        End If
                        writer.WriteElementString("condIng", item.condIng)
                        writer.WriteEndElement()
                    End If

                    ' Any one of the seven fields opens infoDeficiencia. Once it is open, the six
                    ' indicator elements are always written, even if empty, and only observacao is
                    ' optional.
                    If Not String.IsNullOrEmpty(item.defFisica) Or Not String.IsNullOrEmpty(item.defVisual) Or Not String.IsNullOrEmpty(item.defAuditiva) Or Not String.IsNullOrEmpty(item.defMental) Or Not String.IsNullOrEmpty(item.defIntelectual) Or Not String.IsNullOrEmpty(item.reabReadap) Or Not String.IsNullOrEmpty(item.observacao) Then
                        writer.WriteStartElement("infoDeficiencia")
                        writer.WriteElementString("defFisica", item.defFisica)
                        writer.WriteElementString("defVisual", item.defVisual)
                        writer.WriteElementString("defAuditiva", item.defAuditiva)
                        writer.WriteElementString("defMental", item.defMental)
                        writer.WriteElementString("defIntelectual", item.defIntelectual)
                        writer.WriteElementString("reabReadap", item.reabReadap)
                        If Not String.IsNullOrEmpty(item.observacao) Then
                            writer.WriteElementString("observacao", item.observacao)
                        End If
                        writer.WriteEndElement()
                    End If

                    ' Writes one sibling dependente element per list entry, in list order. A
                    ' Nothing list writes none.
                    If Not IsNothing(item.listaDependente) Then
                        For Each dep In item.listaDependente
                            writer.WriteStartElement("dependente")
                            writer.WriteElementString("tpDep", dep.tpDep)
                            writer.WriteElementString("nmDep", dep.nmDep)
                            writer.WriteElementString("dtNascto", dep.dtNascto.DateToString)
                            If Not String.IsNullOrEmpty(dep.cpfDep) Then
                                writer.WriteElementString("cpfDep", dep.cpfDep)
                            End If
                            writer.WriteElementString("depIRRF", dep.depIRRF)
                            writer.WriteElementString("depSF", dep.depSf)
                            writer.WriteElementString("incTrab", dep.incTrab)
                            writer.WriteEndElement()
                        Next
                    End If

                    If Not String.IsNullOrEmpty(item.fonePrinc) Or Not String.IsNullOrEmpty(item.emailPrinc) Then
                        writer.WriteStartElement("contato")
                        If Not String.IsNullOrEmpty(item.fonePrinc) Then
                            writer.WriteElementString("fonePrinc", item.fonePrinc)
                        End If
                        If Not String.IsNullOrEmpty(item.emailPrinc) Then
                            writer.WriteElementString("emailPrinc", item.emailPrinc)
                        End If
                        writer.WriteEndElement()
                    End If

                    ' Closes trabalhador. Everything after this belongs to infoTSVInicio.
                    writer.WriteEndElement()

                    writer.WriteStartElement("infoTSVInicio")
                    ' cadIni, codCateg and dtInicio are always written. matricula and natAtividade
                    ' are written only when set.
                    writer.WriteElementString("cadIni", item.cadIni)
                    If Not String.IsNullOrEmpty(item.matricula) Then
                        writer.WriteElementString("matricula", item.matricula)
                    End If
                    writer.WriteElementString("codCateg", item.codCateg.IntegerToString)
                    writer.WriteElementString("dtInicio", item.dtInicio.DateToString)
                    If Not String.IsNullOrEmpty(item.natAtividade.IntegerToString) Then
                        writer.WriteElementString("natAtividade", item.natAtividade.IntegerToString)
                    End If
                    ' infoComplementares opens only when a field of one of its groups is set. Each
                    ' group inside is then written only when its own fields are set.
                    If Not String.IsNullOrEmpty(item.nmCargo) Or Not String.IsNullOrEmpty(item.CBOCargo) Or Not String.IsNullOrEmpty(item.nmFuncao) Or Not String.IsNullOrEmpty(item.CBOFuncao) Or Not String.IsNullOrEmpty(item.vrSalFx.DecimalToString) Or Not String.IsNullOrEmpty(item.undSalFixo.IntegerToString) Or Not String.IsNullOrEmpty(item.dscSalVar) Or Not String.IsNullOrEmpty(item.dtOpcFGTS.DateToString) Or Not String.IsNullOrEmpty(item.categOrig_infoDirigenteSindical.IntegerToString) Or Not String.IsNullOrEmpty(item.tpInsc_infoDirigenteSindical.IntegerToString) Or Not String.IsNullOrEmpty(item.nrInsc_infoDirigenteSindical) Or Not String.IsNullOrEmpty(item.dtAdmOrig_infoDirigenteSindical.DateToString) Or Not String.IsNullOrEmpty(item.matricOrig_infoDirigenteSindical) Or Not String.IsNullOrEmpty(item.tpRegTrab_infoDirigenteSindical.IntegerToString) Or Not String.IsNullOrEmpty(item.tpRegPrev_infoDirigenteSindical.IntegerToString) Or Not String.IsNullOrEmpty(item.categOrig_infoTrabCedido.IntegerToString) Or Not String.IsNullOrEmpty(item.cnpjCednt_infoTrabCedido) Or Not String.IsNullOrEmpty(item.matricCed_infoTrabCedido) Or Not String.IsNullOrEmpty(item.dtAdmCed_infoTrabCedido.DateToString) Or Not String.IsNullOrEmpty(item.tpRegTrab_infoTrabCedido.IntegerToString) Or Not String.IsNullOrEmpty(item.tpRegPrev_infoTrabCedido.IntegerToString) Or Not String.IsNullOrEmpty(item.natEstagio) Or Not String.IsNullOrEmpty(item.nivEstagio.IntegerToString) Or Not String.IsNullOrEmpty(item.areaAtuacao) Or Not String.IsNullOrEmpty(item.nrApol) Or Not String.IsNullOrEmpty(item.dtPrevTerm.DateToString) Or Not String.IsNullOrEmpty(item.localTrabGeral_tpInsc.IntegerToString) Or Not String.IsNullOrEmpty(item.localTrabGeral_nrInsc) Then
                        writer.WriteStartElement("infoComplementares")
                        If Not String.IsNullOrEmpty(item.nmCargo) Or Not String.IsNullOrEmpty(item.CBOCargo) Or Not String.IsNullOrEmpty(item.nmFuncao) Or Not String.IsNullOrEmpty(item.CBOFuncao) Then
                            writer.WriteStartElement("cargoFuncao")
                            If Not String.IsNullOrEmpty(item.nmCargo) Then
                                writer.WriteElementString("nmCargo", item.nmCargo)
                            End If
                            If Not String.IsNullOrEmpty(item.CBOCargo) Then
                                writer.WriteElementString("CBOCargo", item.CBOCargo)
                            End If
                            If Not String.IsNullOrEmpty(item.nmFuncao) Then
                                writer.WriteElementString("nmFuncao", item.nmFuncao)
                            End If
                            If Not String.IsNullOrEmpty(item.CBOFuncao) Then
                                writer.WriteElementString("CBOFuncao", item.CBOFuncao)
                            End If
                            writer.WriteEndElement()
                        End If
                        ' Once remuneracao opens, vrSalFx and undSalFixo are both written, even if
                        ' only dscSalVar was set. Only dscSalVar itself is optional inside the
                        ' group.
                        If Not String.IsNullOrEmpty(item.vrSalFx.DecimalToString) Or Not String.IsNullOrEmpty(item.undSalFixo.IntegerToString) Or Not String.IsNullOrEmpty(item.dscSalVar) Then
                            writer.WriteStartElement("remuneracao")
                            writer.WriteElementString("vrSalFx", item.vrSalFx.DecimalToString)
                            writer.WriteElementString("undSalFixo", item.undSalFixo.IntegerToString)
                            If Not String.IsNullOrEmpty(item.dscSalVar) Then
                                writer.WriteElementString("dscSalVar", item.dscSalVar)
                            End If
                            writer.WriteEndElement()
                        End If
                        ' The inner check repeats the outer one, so fgts always contains dtOpcFGTS
                        ' when it is written.
                        If Not String.IsNullOrEmpty(item.dtOpcFGTS.DateToString) Then
                            writer.WriteStartElement("fgts")
                            If Not String.IsNullOrEmpty(item.dtOpcFGTS.DateToString) Then
                                writer.WriteElementString("dtOpcFGTS", item.dtOpcFGTS.DateToString)
                            End If
                            writer.WriteEndElement()
                        End If
                        ' Once this group opens, categOrig is always written. Each of the other
                        ' six fields is written only when set.
                        If Not String.IsNullOrEmpty(item.categOrig_infoDirigenteSindical.IntegerToString) Or Not String.IsNullOrEmpty(item.tpInsc_infoDirigenteSindical.IntegerToString) Or Not String.IsNullOrEmpty(item.nrInsc_infoDirigenteSindical) Or Not String.IsNullOrEmpty(item.dtAdmOrig_infoDirigenteSindical.DateToString) Or Not String.IsNullOrEmpty(item.matricOrig_infoDirigenteSindical) Or Not String.IsNullOrEmpty(item.tpRegTrab_infoDirigenteSindical.IntegerToString) Or Not String.IsNullOrEmpty(item.tpRegPrev_infoDirigenteSindical.IntegerToString) Then
                            writer.WriteStartElement("infoDirigenteSindical")
                            writer.WriteElementString("categOrig", item.categOrig_infoDirigenteSindical.IntegerToString)

                            If Not String.IsNullOrEmpty(item.tpInsc_infoDirigenteSindical.IntegerToString) Then
                                writer.WriteElementString("tpInsc", item.tpInsc_infoDirigenteSindical.IntegerToString)
                            End If

                            If Not String.IsNullOrEmpty(item.nrInsc_infoDirigenteSindical) Then
                                writer.WriteElementString("nrInsc", item.nrInsc_infoDirigenteSindical)
                            End If

                            If Not String.IsNullOrEmpty(item.dtAdmOrig_infoDirigenteSindical.DateToString) Then
                                writer.WriteElementString("dtAdmOrig", item.dtAdmOrig_infoDirigenteSindical.DateToString)
                            End If

                            If Not String.IsNullOrEmpty(item.matricOrig_infoDirigenteSindical) Then
                                writer.WriteElementString("matricOrig", item.matricOrig_infoDirigenteSindical)
                            End If

                            If Not String.IsNullOrEmpty(item.tpRegTrab_infoDirigenteSindical.IntegerToString) Then
                                writer.WriteElementString("tpRegTrab", item.tpRegTrab_infoDirigenteSindical.IntegerToString)
                            End If

                            If Not String.IsNullOrEmpty(item.tpRegPrev_infoDirigenteSindical.IntegerToString) Then
                                writer.WriteElementString("tpRegPrev", item.tpRegPrev_infoDirigenteSindical.IntegerToString)
                            End If

                            writer.WriteEndElement()
                        End If
                        ' Any one of the six fields opens infoTrabCedido. All six are then
                        ' written, empty or not.
                        If Not String.IsNullOrEmpty(item.categOrig_infoTrabCedido.IntegerToString) Or Not String.IsNullOrEmpty(item.cnpjCednt_infoTrabCedido) Or Not String.IsNullOrEmpty(item.matricCed_infoTrabCedido) Or Not String.IsNullOrEmpty(item.dtAdmCed_infoTrabCedido.DateToString) Or Not String.IsNullOrEmpty(item.tpRegTrab_infoTrabCedido.IntegerToString) Or Not String.IsNullOrEmpty(item.tpRegPrev_infoTrabCedido.IntegerToString) Then
                            writer.WriteStartElement("infoTrabCedido")
                            writer.WriteElementString("categOrig", item.categOrig_infoTrabCedido.IntegerToString)
                            writer.WriteElementString("cnpjCednt", item.cnpjCednt_infoTrabCedido)
                            writer.WriteElementString("matricCed", item.matricCed_infoTrabCedido)
                            writer.WriteElementString("dtAdmCed", item.dtAdmCed_infoTrabCedido.DateToString)
                            writer.WriteElementString("tpRegTrab", item.tpRegTrab_infoTrabCedido.IntegerToString)
                            writer.WriteElementString("tpRegPrev", item.tpRegPrev_infoTrabCedido.IntegerToString)
                            writer.WriteEndElement()
                        End If
                        ' Once infoEstagiario opens, natEstagio, nivEstagio and dtPrevTerm are
                        ' always written. areaAtuacao and nrApol are optional.
                        If Not String.IsNullOrEmpty(item.natEstagio) Or Not String.IsNullOrEmpty(item.nivEstagio.IntegerToString) Or Not String.IsNullOrEmpty(item.areaAtuacao) Or Not String.IsNullOrEmpty(item.nrApol) Or Not String.IsNullOrEmpty(item.dtPrevTerm.DateToString) Then
                            writer.WriteStartElement("infoEstagiario")
                            writer.WriteElementString("natEstagio", item.natEstagio)
                            writer.WriteElementString("nivEstagio", item.nivEstagio.IntegerToString)
                            If Not String.IsNullOrEmpty(item.areaAtuacao) Then
                                writer.WriteElementString("areaAtuacao", item.areaAtuacao)
                            End If
                            If Not String.IsNullOrEmpty(item.nrApol) Then
                                writer.WriteElementString("nrApol", item.nrApol)
                            End If
                            writer.WriteElementString("dtPrevTerm", item.dtPrevTerm.DateToString)
                            ' instEnsino is always opened inside infoEstagiario, so it is written
                            ' as an empty element when none of its eight fields are set.
                            writer.WriteStartElement("instEnsino")
                            If Not String.IsNullOrEmpty(item.cnpjInstEnsino_instEnsino) Then
                                writer.WriteElementString("cnpjInstEnsino", item.cnpjInstEnsino_instEnsino)
                            End If
                            If Not String.IsNullOrEmpty(item.nmRazao_instEnsino) Then
                                writer.WriteElementString("nmRazao", item.nmRazao_instEnsino)
                            End If
                            If Not String.IsNullOrEmpty(item.dscLograd_instEnsino) Then
                                writer.WriteElementString("dscLograd", item.dscLograd_instEnsino)
                            End If
                            If Not String.IsNullOrEmpty(item.nrLograd_instEnsino) Then
                                writer.WriteElementString("nrLograd", item.nrLograd_instEnsino)
                            End If
                            If Not String.IsNullOrEmpty(item.bairro_instEnsino) Then
                                writer.WriteElementString("bairro", item.bairro_instEnsino)
                            End If
                            If Not String.IsNullOrEmpty(item.cep_instEnsino) Then
                                writer.WriteElementString("cep", item.cep_instEnsino)
                            End If
                            If Not String.IsNullOrEmpty(item.codMunic_instEnsino.IntegerToString) Then
                                writer.WriteElementString("codMunic", item.codMunic_instEnsino.IntegerToString)
                            End If
                            If Not String.IsNullOrEmpty(item.uf_instEnsino) Then
                                writer.WriteElementString("uf", item.uf_instEnsino)
                            End If
                            writer.WriteEndElement()

                            ' ageIntegracao and supervisorEstagio each appear only when their
                            ' single field is set. Both close before infoEstagiario ends.
                            If Not String.IsNullOrEmpty(item.cnpjAgntInteg_ageIntegracao) Then
                                writer.WriteStartElement("ageIntegracao")
                                writer.WriteElementString("cnpjAgntInteg", item.cnpjAgntInteg_ageIntegracao)
                                writer.WriteEndElement()
                            End If
                            If Not String.IsNullOrEmpty(item.cpfSupervisor) Then
                                writer.WriteStartElement("supervisorEstagio")
                                writer.WriteElementString("cpfSupervisor", item.cpfSupervisor)
                                writer.WriteEndElement()
                            End If
                            writer.WriteEndElement()
                        End If
                        ' localTrabGeral opens when either field is set and writes each of the two
                        ' fields only if that field is set.
                        If Not String.IsNullOrEmpty(item.localTrabGeral_tpInsc.IntegerToString) Or Not String.IsNullOrEmpty(item.localTrabGeral_nrInsc) Then
                            writer.WriteStartElement("localTrabGeral")
                            If Not String.IsNullOrEmpty(item.localTrabGeral_tpInsc.IntegerToString) Then
                                writer.WriteElementString("tpInsc", item.localTrabGeral_tpInsc.IntegerToString)
                            End If
                            If Not String.IsNullOrEmpty(item.localTrabGeral_nrInsc) Then
                                writer.WriteElementString("nrInsc", item.localTrabGeral_nrInsc)
                            End If
                            writer.WriteEndElement()
                        End If

                        ' Closes infoComplementares.
                        writer.WriteEndElement()
                    End If

                    ' Any one of the four fields opens mudancaCPF. cpfAnt and dtAltCPF are then
                    ' always written, while matricAnt and observacao are optional.
                    If Not String.IsNullOrEmpty(item.cpfAnt) Or Not String.IsNullOrEmpty(item.matricAnt) Or Not String.IsNullOrEmpty(item.dtAltCPF.DateToString) Or Not String.IsNullOrEmpty(item.observacao_mudancaCPF) Then
                        writer.WriteStartElement("mudancaCPF")
                        writer.WriteElementString("cpfAnt", item.cpfAnt)
                        If Not String.IsNullOrEmpty(item.matricAnt) Then
                            writer.WriteElementString("matricAnt", item.matricAnt)
                        End If
                        writer.WriteElementString("dtAltCPF", item.dtAltCPF.DateToString)
                        If Not String.IsNullOrEmpty(item.observacao_mudancaCPF) Then
                            writer.WriteElementString("observacao", item.observacao_mudancaCPF)
                        End If
                        writer.WriteEndElement()
                    End If

                    ' Either field opens afastamento, and both elements are then written.
                    If Not String.IsNullOrEmpty(item.dtIniAfast.DateToString) Or Not String.IsNullOrEmpty(item.codMotAfast) Then
                        writer.WriteStartElement("afastamento")
                        writer.WriteElementString("dtIniAfast", item.dtIniAfast.DateToString)
                        writer.WriteElementString("codMotAfast", item.codMotAfast)
                        writer.WriteEndElement()
                    End If

                    ' termino is written only when dtTerm has a date.
                    If Not String.IsNullOrEmpty(item.dtTerm.DateToString) Then
                        writer.WriteStartElement("termino")
                        writer.WriteElementString("dtTerm", item.dtTerm.DateToString)
                        writer.WriteEndElement()
                    End If

                    ' These two calls close infoTSVInicio and then evtTSVInicio. The eSocial root
                    ' is still open at this point.
                    writer.WriteEndElement()
                    writer.WriteEndElement()

                    ' Close ends any element still open, here the eSocial root, and flushes the
                    ' file so the signing step reads the finished document.
                    writer.Close()
                    writer.Dispose()
                End Using

                ' Signs the unsigned file into eventoSigned.xml. A failure aborts the whole call:
                ' it discards even the records already enveloped in this call and trims eventoList
                ' back. For example, if the caller passed 3 events and this call had added 2,
                ' RemoveRange(3, 2) restores the original 3.
                If Not New Utils().SignXmlFile2(CaminhoPastaXml & "\evento.xml", CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                bUsed = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")

                ' An envelope failure skips only this record and the loop continues. A signing
                ' failure, by contrast, aborts the call.
                If New Utils().Envelopar(evt) Then

                    bUsed = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")

                    ' Events are added only after enveloping succeeds, so everything past
                    ' qtdInicial was added by this call. Both rollbacks rely on that to remove
                    ' exactly those entries.
                    eventoList.Add(evt)
                    listaRetorno.Add(item)
                End If

            Next

            ' Returns only the records that were both signed and enveloped. The result is empty,
            ' not Nothing, when every record was skipped or failed to envelope.
            Return listaRetorno

        Catch ex As Exception
            ' Any exception, including one thrown from the writer or the business layer, gets the
            ' same rollback as a signing failure. The full exception text is then shown to the
            ' user before the method returns Nothing.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

End Class
