' Builds one admission event XML per worker record, signs it and passes it to an envelope step,
' collecting the events and their records for the caller. Gera fetches the records through
' S2200Business, then for each one writes evento.xml in the shared XML folder with an
' XmlTextWriter, signs it into eventoSigned.xml through Utils, and calls Envelopar; only records
' whose envelope step succeeds reach the caller's event list and the returned mapping list.
' ArquivoEmUso checks whether a file can be opened. Values in [Shared] (folder, employer number,
' certificate, period, environment, schema version) and the progress bar on PrincipalForm are
' state that the loop reads and updates. The same two file names are reused for every record, so
' records are handled strictly one after another and each file is overwritten. After a signing
' failure or any exception, Gera trims the caller's list back to its starting length and returns
' Nothing.
Imports System.IO
Imports System.Xml

Public Class S2200
    ''' <summary>
    ''' Reports whether a file is held by another handle. It does this by opening the file with
    ''' FileMode.Open and closing it at once. Only an IOException whose HRESULT, masked to its low
    ''' 16 bits, equals 32 or 33 gives True. Any other IOException gives False, as does a successful
    ''' open. Exceptions that are not IOException are not caught here and reach the caller.
    ''' </summary>
    Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            Using File.Open(arquivo, FileMode.Open)
            End Using

        Catch E As IOException
            ' Masking with 65535 (0xFFFF) keeps only the low word of the HRESULT, which is where
            ' the numeric code compared below is found.
            Dim errorCode As Integer = System.Runtime.InteropServices.Marshal.GetHRForException(E) And 65535

            Return errorCode = 32 OrElse errorCode = 33
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Turns each record returned by RETORNA_DADOS into a signed, enveloped event. It appends the
    ''' Evento objects to eventoList and returns, in the same order, the records that produced them.
    ''' Index i of the returned list matches eventoList(qtdInicial + i), because both lists grow
    ''' together only when Envelopar succeeds. The result is Nothing when signing fails or an
    ''' exception occurs.
    ''' </summary>
    Public Function Gera(ByVal eventoList As List(Of Evento),
                         Optional ByVal listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2200Mapping)
        ' The caller's starting count is the rollback point. Both failure paths remove only the
        ' entries past this index, so events already in the list before the call are kept. A
        ' Nothing list counts as 0.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim listaS2200Mapping As New List(Of S2200Mapping)
            ' listaNumeroRecibo is passed on unchanged, even when it is Nothing. The loop is
            ' driven only by what RETORNA_DADOS returns, not by eventoList.
            Dim listaRetorno As List(Of S2200Mapping) = New S2200Business().RETORNA_DADOS(listaNumeroRecibo)
            Dim myEvento As New Evento

            ' The progress bar runs from 0 to the number of fetched records. It is advanced once
            ' per record whether or not that record is enveloped, so it reaches Maximum when the
            ' loop ends normally.
            PrincipalForm.BarraCarregamento.EditValue = 0
            PrincipalForm.BarraCarregamento.Properties.Maximum = listaRetorno.Count

            ' The counter starts at 0 and is the sequence suffix of each event Id. It is advanced
            ' once per record before signing, so a record that later fails Envelopar still uses up
            ' its number.
            Dim cont As Integer
            For Each item In listaRetorno

                myEvento = New Evento

                myEvento.Nome = "S2200"

                ' Formatting to text and parsing back with CDate drops the fractional seconds. For
                ' example, a clock reading of 10:15:30.789 is stored as 10:15:30.
                item.dataHora = CDate(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                myEvento.Descricao = "Cadastramento Inicial do Vínculo e Admissão/Ingresso de Trabalhador"
                myEvento.Grupo = New Utils().GetGrupo(myEvento.Nome)
                ' The schema string computed here is rebuilt identically as the xmlns attribute
                ' below. Both come from the event name and [Shared].VersaoEsocial, so a change to
                ' one must also be made to the other.
                myEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtAdmissao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(myEvento.Nome), [Shared].VersaoEsocial)
                myEvento.XSD = Utils.eventoXml(myEvento.Nome)
                ' The month is zero-padded to two digits. A Mes of "3" gives "-03" after the year,
                ' and a two-digit month is left unchanged.
                myEvento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0"c)
                myEvento.FimValid = ""

                Dim emUso As Boolean = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' Each record rewrites evento.xml from the start. The Using block closes the file
                ' before SignXmlFile2 reads it below.
                Using writer As New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                    ' The Id is the result of Utils.GetID over the employer number, followed by
                    ' the counter padded to five digits. The first record ends in "00000" and the
                    ' second in "00001". A counter of 100000 or more gives six digits, because
                    ' PadLeft never shortens.
                    myEvento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & (cont.ToString().PadLeft(5, "0"c))
                    cont += 1
                    item.IdESocial = myEvento.Id

                    writer.Formatting = Formatting.Indented
                    writer.WriteStartDocument()
                    writer.WriteStartElement("eSocial")
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtAdmissao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(myEvento.Nome), [Shared].VersaoEsocial))
                    writer.WriteStartElement("evtAdmissao")
                    ' The same Id is stored on the record, so each mapping returned to the caller
                    ' carries the Id of the event built from it.
                    writer.WriteAttributeString("Id", item.IdESocial)

                    writer.WriteStartElement("ideEvento")
                    writer.WriteElementString("indRetif", item.indRetif.IntegerToString)

                    ' The receipt number is written only when it has a value, so an empty nrRecibo
                    ' leaves the element out altogether.
                    If Not String.IsNullOrEmpty(item.nrRecibo) Then
                        writer.WriteElementString("nrRecibo", item.nrRecibo)
                    End If

                    writer.WriteElementString("tpAmb", [Shared].TipoAmbiente)
                    writer.WriteElementString("procEmi", item.procEmi.IntegerToString)
                    writer.WriteElementString("verProc", item.verProc)
                    writer.WriteEndElement()
                    ' Fim - ideEvento 

                    ' Início - ideEmpregador 
                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", item.tpInsc.IntegerToString)
                    ' Mid takes the first eight characters of the employer number. A 14-character
                    ' value yields its leading 8, and a shorter value yields whatever is there.
                    writer.WriteElementString("nrInsc", Mid([Shared].CNPJEmpregador, 1, 8))
                    writer.WriteEndElement()
                    ' Fim - ideEmpregador 

                    ' Início - trabalhador 
                    writer.WriteStartElement("trabalhador")
                    writer.WriteElementString("cpfTrab", item.Cpf)
                    writer.WriteElementString("nmTrab", item.nmTrab)
                    writer.WriteElementString("sexo", item.sexo)
                    writer.WriteElementString("racaCor", item.racaCor.IntegerToString)


                    ' Optional numeric and date fields throughout are tested on the text produced
                    ' by IntegerToString, DateToString or DecimalToString. An element is written
                    ' only when that text is non-empty.
                    If Not String.IsNullOrEmpty(item.estCiv.IntegerToString) Then
                        writer.WriteElementString("estCiv", item.estCiv.IntegerToString)
                    End If

                    writer.WriteElementString("grauInstr", item.grauInstr)

                    If Not String.IsNullOrEmpty(item.nmSoc) Then
                        writer.WriteElementString("nmSoc", item.nmSoc)
                    End If

                    writer.WriteStartElement("nascimento")
                    ' dtNascto, paisNascto and paisNac are always written inside nascimento, even
                    ' when their values are empty.
                    writer.WriteElementString("dtNascto", item.dtNascto_Trab.DateToString)
                    writer.WriteElementString("paisNascto", item.paisNascto_Trab)
                    writer.WriteElementString("paisNac", item.paisNac_Trab)
                    writer.WriteEndElement()
                    ' Fim - nascimento
                    If String.IsNullOrEmpty(item.dtDeslig.DateToString) Then
                        ' The address group opens if any one of its eight fields has text. Once it
                        ' is open, dscLograd, nrLograd, cep, codMunic and uf are written
                        ' regardless, so an empty value becomes an empty element.
                        If Not String.IsNullOrEmpty(item.tpLograd_brasil) Or
                                    Not String.IsNullOrEmpty(item.dscLograd_brasil) Or
                                    Not String.IsNullOrEmpty(item.nrLograd_brasil) Or
                                    Not String.IsNullOrEmpty(item.complemento_brasil) Or
                                    Not String.IsNullOrEmpty(item.bairro_brasil) Or
                                    Not String.IsNullOrEmpty(item.cep_brasil) Or
                                    Not String.IsNullOrEmpty(item.codMunic_brasil.IntegerToString) Or
                                    Not String.IsNullOrEmpty(item.uf_brasil) Then
                            writer.WriteStartElement("endereco")
                            writer.WriteStartElement("brasil")
                            If Not String.IsNullOrEmpty(item.tpLograd_brasil) Then
                                ' Only the street type is trimmed before it is written; the other
                                ' address values go out as stored.
                                writer.WriteElementString("tpLograd", item.tpLograd_brasil.Trim())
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
                        End If
                    End If

                    ' The group opens if any of its eight fields has text. The six flags from
                    ' defFisica to reabReadap are then always written, and only infoCota and
                    ' observacao are optional.
                    If Not String.IsNullOrEmpty(item.defFisica) Or
                       Not String.IsNullOrEmpty(item.defVisual) Or
                               Not String.IsNullOrEmpty(item.defAuditiva) Or
                               Not String.IsNullOrEmpty(item.defMental) Or
                               Not String.IsNullOrEmpty(item.defIntelectual) Or
                               Not String.IsNullOrEmpty(item.reabReadap) Or
                               Not String.IsNullOrEmpty(item.infoCota) Or
                               Not String.IsNullOrEmpty(item.observacao) Then
                        writer.WriteStartElement("infoDeficiencia")
                        writer.WriteElementString("defFisica", item.defFisica)
                        writer.WriteElementString("defVisual", item.defVisual)
                        writer.WriteElementString("defAuditiva", item.defAuditiva)
                        writer.WriteElementString("defMental", item.defMental)
                        writer.WriteElementString("defIntelectual", item.defIntelectual)
                        writer.WriteElementString("reabReadap", item.reabReadap)
                        If Not String.IsNullOrEmpty(item.infoCota) Then
                            writer.WriteElementString("infoCota", item.infoCota)
                        End If

                        If Not String.IsNullOrEmpty(item.observacao) Then
                            writer.WriteElementString("observacao", item.observacao)
                        End If
                        writer.WriteEndElement()
                        ' Fim - infoDeficiencia
                    End If

                    ' One dependente element is written per list entry. A Nothing list writes
                    ' none. Inside each entry, cpfDep and sexoDep are the only optional children.
                    If Not IsNothing(item.listaDependente) Then
                        For Each it In item.listaDependente
                            writer.WriteStartElement("dependente")
                            writer.WriteElementString("tpDep", it.tpDep)
                            writer.WriteElementString("nmDep", it.nmDep)
                            writer.WriteElementString("dtNascto", it.dtNascto.DateToString)
                            If Not String.IsNullOrEmpty(it.cpfDep) Then
                                writer.WriteElementString("cpfDep", it.cpfDep)
                            End If
                            If Not String.IsNullOrEmpty(it.sexoDep) Then
                                writer.WriteElementString("sexoDep", it.sexoDep)
                            End If
                            writer.WriteElementString("depIRRF", it.depIRRF)
                            writer.WriteElementString("depSF", it.depSF)
                            writer.WriteElementString("incTrab", it.incTrab)
                            writer.WriteEndElement()
                        Next
                    End If

                    ' Contato is written only when a phone or an e-mail is present, and each child
                    ' appears only if it has its own value.
                    If Not String.IsNullOrEmpty(item.fonePrinc) Or
                       Not String.IsNullOrEmpty(item.emailPrinc) Then
                        writer.WriteStartElement("contato")
                        If Not String.IsNullOrEmpty(item.fonePrinc) Then
                            writer.WriteElementString("fonePrinc", item.fonePrinc)
                        End If
                        If Not String.IsNullOrEmpty(item.emailPrinc) Then
                            writer.WriteElementString("emailPrinc", item.emailPrinc)
                        End If
                        writer.WriteEndElement()
                    End If
                    writer.WriteEndElement()
                    ' Fim - trabalhador 

                    ' Início - vinculo 
                    writer.WriteStartElement("vinculo")
                    writer.WriteElementString("matricula", item.matricula)

                    ' The numeric value of tpRegTrab is written here, and the same value then
                    ' chooses the regime block below.
                    writer.WriteElementString("tpRegTrab", item.tpRegTrab.IntegerToString)
                    writer.WriteElementString("tpRegPrev", item.tpRegPrev.IntegerToString)
                    writer.WriteElementString("cadIni", item.cadIni)

                    writer.WriteStartElement("infoRegimeTrab")

                    ' A value of 1 gives infoCeletista. Every other value, including 0, gives
                    ' infoEstatutario, so exactly one of the two is written inside infoRegimeTrab.
                    If item.tpRegTrab = 1 Then

                        ' Início - infoCeletista
                        writer.WriteStartElement("infoCeletista")

                        writer.WriteElementString("dtAdm", item.dtAdm.DateToString)
                        writer.WriteElementString("tpAdmissao", item.tpAdmissao.IntegerToString)
                        writer.WriteElementString("indAdmissao", item.indAdmissao.IntegerToString)

                        If Not String.IsNullOrEmpty(item.nrProcTrab) Then
                            writer.WriteElementString("nrProcTrab", item.nrProcTrab)
                        End If

                        writer.WriteElementString("tpRegJor", item.tpRegJor.IntegerToString)
                        writer.WriteElementString("natAtividade", item.natAtividade.IntegerToString)

                        If Not String.IsNullOrEmpty(item.dtBase.IntegerToString) Then
                            writer.WriteElementString("dtBase", item.dtBase.IntegerToString)
                        End If

                        writer.WriteElementString("cnpjSindCategProf", item.cnpjSindCategProf)

                        ' The FGTS wrapper is written only when an option date exists. It then
                        ' contains just that date.
                        If Not String.IsNullOrEmpty(item.dtOpcFGTS.DateToString) Then
                            writer.WriteStartElement("FGTS")
                            writer.WriteElementString("dtOpcFGTS", item.dtOpcFGTS.DateToString)
                            writer.WriteEndElement()
                        End If

                        ' The temporary-work group opens if any listed field has text, or if the
                        ' substituted-worker list is not Nothing. An empty but non-Nothing list
                        ' therefore still opens it. Inside, hipLeg, justContr and the whole
                        ' ideEstabVinc block are always written.
                        If Not String.IsNullOrEmpty(item.hipLeg.IntegerToString) Or
                                   Not String.IsNullOrEmpty(item.justContr) Or
                                   Not String.IsNullOrEmpty(item.tpInsc_ideEstabVinc.IntegerToString) Or
                                   Not String.IsNullOrEmpty(item.nrInsc_ideEstabVinc) Or
                                   Not IsNothing(item.listaIdeTrabSubstituido) Then
                            writer.WriteStartElement("trabTemporario")

                            writer.WriteElementString("hipLeg", item.hipLeg.IntegerToString)
                            writer.WriteElementString("justContr", item.justContr)

                            writer.WriteStartElement("ideEstabVinc")
                            writer.WriteElementString("tpInsc", item.tpInsc_ideEstabVinc.IntegerToString)
                            writer.WriteElementString("nrInsc", item.nrInsc_ideEstabVinc)
                            writer.WriteEndElement()
                            If Not IsNothing(item.listaIdeTrabSubstituido) Then
                                ' One ideTrabSubstituido element is written per entry, each
                                ' holding a single CPF.
                                For Each it In item.listaIdeTrabSubstituido
                                    ' ideTrabSubstituido
                                    writer.WriteStartElement("ideTrabSubstituido")
                                    writer.WriteElementString("cpfTrabSubst", it.cpfTrabSubst)
                                    writer.WriteEndElement()
                                Next
                            End If
                            writer.WriteEndElement()
                            ' Fim - trabTemporario
                        End If

                        ' The apprentice block is written when either its type or its number has
                        ' text, and both children are then written.
                        If Not String.IsNullOrEmpty(item.tpInsc_aprend.IntegerToString) Or
                                   Not String.IsNullOrEmpty(item.nrInsc_aprend) Then

                            ' Início - aprend 
                            writer.WriteStartElement("aprend")
                            writer.WriteElementString("tpInsc", item.tpInsc_aprend.IntegerToString)
                            writer.WriteElementString("nrInsc", item.nrInsc_aprend)
                            writer.WriteEndElement()
                        End If
                        writer.WriteEndElement()
                        ' Fim - infoCeletista
                    Else
                        ' Início - infoEstatutario
                        writer.WriteStartElement("infoEstatutario")
                        writer.WriteElementString("tpProv", item.tpProv.IntegerToString)
                        writer.WriteElementString("dtExercicio", item.dtExercicio.DateToString)

                        ' In the statutory branch, tpProv and dtExercicio are always written, and
                        ' the remaining four fields appear only when they have text.
                        If Not String.IsNullOrEmpty(item.tpPlanRP.IntegerToString) Then
                            writer.WriteElementString("tpPlanRP", item.tpPlanRP.IntegerToString)
                        End If

                        If Not String.IsNullOrEmpty(item.indTetoRGPS) Then
                            writer.WriteElementString("indTetoRGPS", item.indTetoRGPS)
                        End If

                        If Not String.IsNullOrEmpty(item.indAbonoPerm) Then
                            writer.WriteElementString("indAbonoPerm", item.indAbonoPerm)
                        End If

                        If Not String.IsNullOrEmpty(item.dtIniAbono.DateToString) Then
                            writer.WriteElementString("dtIniAbono", item.dtIniAbono.DateToString)
                        End If

                        writer.WriteEndElement()
                        ' Fim - infoEstatutario
                    End If
                    writer.WriteEndElement()
                    ' Fim - infoRegimeTrab

                    ' Início - infoContrato
                    writer.WriteStartElement("infoContrato")

                    ' StringOrNothing is applied only after the emptiness test, so these elements
                    ' are reached only for non-empty values.
                    If Not String.IsNullOrEmpty(item.nmCargo) Then
                        writer.WriteElementString("nmCargo", item.nmCargo.StringOrNothing)
                    End If

                    If Not String.IsNullOrEmpty(item.CBOCargo) Then
                        writer.WriteElementString("CBOCargo", item.CBOCargo.StringOrNothing)
                    End If

                    If Not String.IsNullOrEmpty(item.dtIngrCargo.DateToString) Then
                        writer.WriteElementString("dtIngrCargo", item.dtIngrCargo.DateToString)
                    End If

                    If Not String.IsNullOrEmpty(item.nmFuncao) Then
                        writer.WriteElementString("nmFuncao", item.nmFuncao.StringOrNothing)
                    End If

                    If Not String.IsNullOrEmpty(item.CBOFuncao) Then
                        writer.WriteElementString("CBOFuncao", item.CBOFuncao.StringOrNothing)
                    End If

                    If Not String.IsNullOrEmpty(item.acumCargo) Then
                        writer.WriteElementString("acumCargo", item.acumCargo)
                    End If

                    ' codCateg is the one infoContrato child written without any condition.
                    writer.WriteElementString("codCateg", item.codCateg.IntegerToString)

                    If String.IsNullOrEmpty(item.dtDeslig.DateToString) Then
                        ' The remuneration block needs any one of the fixed salary, its unit or
                        ' the variable description. vrSalFx and undSalFixo are then both written,
                        ' even if only dscSalVar had text.
                        If Not String.IsNullOrEmpty(item.vrSalFx.DecimalToString) _
                                    Or Not String.IsNullOrEmpty(item.undSalFixo.IntegerToString) _
                                    Or Not String.IsNullOrEmpty(item.dscSalVar) Then

                            ' Início - remuneracao
                            writer.WriteStartElement("remuneracao")
                            writer.WriteElementString("vrSalFx", item.vrSalFx.DecimalToString)
                            writer.WriteElementString("undSalFixo", item.undSalFixo.IntegerToString)

                            If Not String.IsNullOrEmpty(item.dscSalVar) Then
                                writer.WriteElementString("dscSalVar", item.dscSalVar)
                            End If
                            writer.WriteEndElement()
                            ' Fim - remuneracao
                        End If
                    End If
                    ' Início - duracao 
                    If String.IsNullOrEmpty(item.dtDeslig.DateToString) Then
                        ' The duration block opens if any of its four fields has text. tpContr is
                        ' then always written, while dtTerm, clauAssec and objDet are each
                        ' optional.
                        If Not String.IsNullOrEmpty(item.tpContr.IntegerToString) Or
                        Not String.IsNullOrEmpty(item.dtTerm.DateToString) Or
                        Not String.IsNullOrEmpty(item.clauAssec) Or
                        Not String.IsNullOrEmpty(item.objDet) Then
                            writer.WriteStartElement("duracao")
                            writer.WriteElementString("tpContr", item.tpContr.IntegerToString)

                            If Not String.IsNullOrEmpty(item.dtTerm.DateToString) Then
                                writer.WriteElementString("dtTerm", item.dtTerm.DateToString)
                            End If

                            If Not String.IsNullOrEmpty(item.clauAssec) Then
                                writer.WriteElementString("clauAssec", item.clauAssec)
                            End If

                            If Not String.IsNullOrEmpty(item.objDet) Then
                                writer.WriteElementString("objDet", item.objDet)
                            End If
                            writer.WriteEndElement()
                        End If
                    End If
                    ' Fim - duracao
                    ' Início - localTrabalho
                    If Not String.IsNullOrEmpty(item.tpInsc_localTrabGeral.IntegerToString) Or
                    Not String.IsNullOrEmpty(item.nrInsc_localTrabGeral) Or
                    Not String.IsNullOrEmpty(item.descComp) Or
                    Not String.IsNullOrEmpty(item.tpLograd_LocalTempDom) Or
                    Not String.IsNullOrEmpty(item.dscLograd_LocalTempDom) Or
                    Not String.IsNullOrEmpty(item.nrLograd_LocalTempDom) Or
                    Not String.IsNullOrEmpty(item.complemento_LocalTempDom) Or
                    Not String.IsNullOrEmpty(item.bairro_LocalTempDom) Or
                    Not String.IsNullOrEmpty(item.cep_LocalTempDom) Or
                    Not String.IsNullOrEmpty(item.codMunic_LocalTempDom.IntegerToString) Or
                    Not String.IsNullOrEmpty(item.uf_LocalTempDom) Then
                        ' Any workplace field being present is not enough on its own; an empty
                        ' dtDeslig is also needed. The two sub-blocks inside are each written only
                        ' when one of their own fields has text.
                        If String.IsNullOrEmpty(item.dtDeslig.DateToString) Then
                            writer.WriteStartElement("localTrabalho")
                            If Not String.IsNullOrEmpty(item.tpInsc_localTrabGeral.IntegerToString) Or
                            Not String.IsNullOrEmpty(item.nrInsc_localTrabGeral) Or
                            Not String.IsNullOrEmpty(item.descComp) Then
                                writer.WriteStartElement("localTrabGeral")
                                writer.WriteElementString("tpInsc ", item.tpInsc_localTrabGeral.IntegerToString)
                                writer.WriteElementString("nrInsc", item.nrInsc_localTrabGeral)
                                writer.WriteElementString("descComp", item.descComp)
                                writer.WriteEndElement()
                            End If

                            ' The home-workplace address follows the same pattern as the worker
                            ' address. Only tpLograd, complemento and bairro are optional, and
                            ' this tpLograd is written without trimming.
                            If Not String.IsNullOrEmpty(item.tpLograd_LocalTempDom) Or
                            Not String.IsNullOrEmpty(item.dscLograd_LocalTempDom) Or
                            Not String.IsNullOrEmpty(item.nrLograd_LocalTempDom) Or
                            Not String.IsNullOrEmpty(item.complemento_LocalTempDom) Or
                            Not String.IsNullOrEmpty(item.bairro_LocalTempDom) Or
                            Not String.IsNullOrEmpty(item.cep_LocalTempDom) Or
                            Not String.IsNullOrEmpty(item.codMunic_LocalTempDom.IntegerToString) Or
                            Not String.IsNullOrEmpty(item.uf_LocalTempDom) Then
                                writer.WriteStartElement("localTempDom")
                                If Not String.IsNullOrEmpty(item.tpLograd_LocalTempDom) Then
                                    writer.WriteElementString("tpLograd", item.tpLograd_LocalTempDom)
                                End If

                                writer.WriteElementString("dscLograd", item.dscLograd_LocalTempDom)
                                writer.WriteElementString("nrLograd", item.nrLograd_LocalTempDom)

                                If Not String.IsNullOrEmpty(item.complemento_LocalTempDom) Then
                                    writer.WriteElementString("complemento", item.complemento_LocalTempDom)
                                End If

                                If Not String.IsNullOrEmpty(item.bairro_LocalTempDom) Then
                                    writer.WriteElementString("bairro", item.bairro_LocalTempDom)
                                End If

                                writer.WriteElementString("cep", item.cep_LocalTempDom)
                                writer.WriteElementString("codMunic", item.codMunic_LocalTempDom.IntegerToString)
                                writer.WriteElementString("uf", item.uf_LocalTempDom)
                                writer.WriteEndElement()
                            End If
                            writer.WriteEndElement()
                        End If
                    End If
                    ' Início - horContratual
                    If Not String.IsNullOrEmpty(item.qtdHrsSem.IntegerToString) Or
                        Not String.IsNullOrEmpty(item.tpJornada.IntegerToString) Or
                        Not String.IsNullOrEmpty(item.tmpParc.IntegerToString) Or
                        Not String.IsNullOrEmpty(item.horNoturno) Or
                        Not String.IsNullOrEmpty(item.dscJorn) Then
                        writer.WriteStartElement("horContratual")
                        If Not String.IsNullOrEmpty(item.qtdHrsSem.IntegerToString) Then
                            writer.WriteElementString("qtdHrsSem", item.qtdHrsSem.IntegerToString)
                        End If

                        writer.WriteElementString("tpJornada", item.tpJornada.IntegerToString)
                        writer.WriteElementString("tmpParc", item.tmpParc.IntegerToString)
                        writer.WriteElementString("horNoturno", item.horNoturno)
                        writer.WriteElementString("dscJorn", item.dscJorn)
                        writer.WriteEndElement()
                    End If
                    ' The court-order wrapper exists only to hold nrProcJud, so it is written only
                    ' when that number is present.
                    If Not String.IsNullOrEmpty(item.nrProcJud) Then
                        writer.WriteStartElement("alvaraJudicial")
                        writer.WriteElementString("nrProcJud", item.nrProcJud)
                        writer.WriteEndElement()
                    End If
                    ' Each observation entry gets its own observacoes wrapper, and each training
                    ' code its own treiCap wrapper. Nothing lists write neither.
                    If Not IsNothing(item.listaObservacoes) Then
                        For Each it In item.listaObservacoes
                            writer.WriteStartElement("observacoes")
                            writer.WriteElementString("observacao", it.observacao)
                            writer.WriteEndElement()
                        Next
                    End If
                    If Not IsNothing(item.listaTreiCap) Then
                        For Each it In item.listaTreiCap
                            writer.WriteStartElement("treiCap")
                            writer.WriteElementString("codTreiCap", it.codTreiCap.IntegerToString)
                            writer.WriteEndElement()
                        Next
                    End If
                    ' This closes infoContrato. The groups that follow sit directly under vinculo.
                    writer.WriteEndElement()
                    ' Fim - infoContrato

                    ' Início - sucessaoVinc
                    If Not String.IsNullOrEmpty(item.tpInsc_sucessaoVinc.IntegerToString) Or
                               Not String.IsNullOrEmpty(item.nrInsc_sucessaoVinc) Or
                               Not String.IsNullOrEmpty(item.matricAnt_sucessaoVinc) Or
                               Not String.IsNullOrEmpty(item.dtTransf_sucessaoVinc.DateToString) Or
                               Not String.IsNullOrEmpty(item.observacao_sucessaoVinc) Then
                        writer.WriteStartElement("sucessaoVinc")
                        writer.WriteElementString("tpInsc", item.tpInsc_sucessaoVinc.IntegerToString)
                        writer.WriteElementString("nrInsc", item.nrInsc_sucessaoVinc)

                        If Not String.IsNullOrEmpty(item.matricAnt_sucessaoVinc) Then
                            writer.WriteElementString("matricAnt", item.matricAnt_sucessaoVinc)
                        End If

                        writer.WriteElementString("dtTransf", item.dtTransf_sucessaoVinc.DateToString)
                        writer.WriteElementString("observacao", item.observacao_sucessaoVinc)
                        writer.WriteEndElement()
                    End If


                    ' Fim - sucessaoVinc
                    ' Início - transfDom
                    If Not String.IsNullOrEmpty(item.cpfSubstituido_TransfDom) Or
                        Not String.IsNullOrEmpty(item.matricAnt_TransfDom) Or
                        Not String.IsNullOrEmpty(item.dtTransf_TransfDom.DateToString) Then
                        writer.WriteStartElement("transfDom")
                        writer.WriteElementString("cpfSubstituido", item.cpfSubstituido_TransfDom)
                        writer.WriteElementString("matricAnt", item.matricAnt_TransfDom)
                        writer.WriteElementString("dtTransf", item.dtTransf_TransfDom.DateToString)
                        writer.WriteEndElement()
                    End If

                    ' Fim - transfDom

                    ' Início - mudancaCPF
                    If Not String.IsNullOrEmpty(item.cpfAnt_mudancaCPF) Or
                       Not String.IsNullOrEmpty(item.matricAnt_mudancaCPF) Or
                       Not String.IsNullOrEmpty(item.dtAltCPF_mudancaCPF.DateToString) Or
                       Not String.IsNullOrEmpty(item.observacao_mudancaCPF) Then
                        writer.WriteStartElement("mudancaCPF")
                        writer.WriteElementString("cpfAnt", item.cpfAnt_mudancaCPF)
                        writer.WriteElementString("matricAnt", item.matricAnt_mudancaCPF)
                        writer.WriteElementString("dtAltCPF", item.dtAltCPF_mudancaCPF.DateToString)
                        writer.WriteElementString("observacao", item.observacao_mudancaCPF)
                        writer.WriteEndElement()
                    End If

                    ' Fim - mudancaCPF

                    ' Início - afastamento
                    If Not String.IsNullOrEmpty(item.dtIniAfast_afastamento.DateToString) Or
                        Not String.IsNullOrEmpty(item.codMotAfast_afastamento) Then
                        writer.WriteStartElement("afastamento")
                        writer.WriteElementString("dtIniAfast", item.dtIniAfast_afastamento.DateToString)
                        writer.WriteElementString("codMotAfast", item.codMotAfast_afastamento.StringOrNothing)
                        writer.WriteEndElement()
                    End If


                    ' Fim - afastamento

                    ' Início - desligamento
                    If Not String.IsNullOrEmpty(item.dtDeslig.DateToString) Then
                        writer.WriteStartElement("desligamento")
                        writer.WriteElementString("dtDeslig", item.dtDeslig.DateToString)
                        writer.WriteEndElement()
                    End If

                    ' Fim - desligamento

                    ' Início - cessao
                    If Not String.IsNullOrEmpty(item.dtIniCessao.DateToString) Then
                        writer.WriteStartElement("cessao")
                        writer.WriteElementString("dtIniCessao", item.dtIniCessao.DateToString)
                        writer.WriteEndElement()
                    End If
                    ' Fim - cessao

                    writer.WriteEndElement()
                    ' Fim - vinculo
                    writer.WriteEndElement()
                    ' Fim - evtAdmissao
                    writer.WriteEndElement()
                    ' Fim - eSocial
                    writer.Close()
                    writer.Dispose()
                End Using

                ' The signed copy is written to a separate file, eventoSigned.xml, while
                ' evento.xml keeps the unsigned document. Both names are fixed, so the next record
                ' overwrites both.
                Dim signed As Boolean = New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)

                ' A signing failure ends the whole batch with Nothing. Events added to eventoList
                ' for earlier records are removed from the caller's list, as is their mapping
                ' list.
                If signed = False Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If
                emUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' Only a True result keeps the record. In that case the event and its mapping are
                ' appended together, which keeps the two lists aligned. A False result drops the
                ' record quietly, and the loop goes on to the next one.
                If New Utils().Envelopar(myEvento) Then
                    emUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(myEvento)
                    listaS2200Mapping.Add(item)
                End If
                ' DoEvents lets the form process pending messages inside this long loop, so the
                ' progress bar visibly advances between records.
                Application.DoEvents()
                PrincipalForm.BarraCarregamento.EditValue += 1
            Next

            ' The list holds only the enveloped records, in processing order. It is empty when
            ' RETORNA_DADOS returns no records.
            Return listaS2200Mapping
        Catch ex As Exception
            ' Any exception, whether from writing, signing, enveloping or the UI, rolls the
            ' caller's list back to qtdInicial and shows the full exception text. Nothing is
            ' returned, just as on a signing failure.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

End Class
