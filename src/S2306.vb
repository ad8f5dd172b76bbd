' Builds eSocial S2306 XML events from the records that S2306Business returns and handles them one
' record at a time. For each record, Gera writes the fixed file evento.xml in
' [Shared].CaminhoPastaXml, has Utils sign it into eventoSigned.xml, and then hands the Evento to
' Utils.Envelopar. Every record reuses the same file names, so writing, signing and enveloping
' must all finish for one record before the next record overwrites the file. Events that pass
' these steps are appended to the caller's eventoList, and their records are collected for return.
' ArquivoEmUso probes whether a file is held open by another handle.
Imports System.IO
Imports System.Xml

Public Class S2306
    ''' <summary>
    ''' Tries to open the file with FileMode.Open, which asks for read/write access with no sharing,
    ''' and closes it at once. A successful open returns False. An IOException returns True only
    ''' when its Win32 code is 32 or 33, the sharing and lock violations. Any other IOException,
    ''' such as a missing file, returns False. Exceptions that are not IOException, such as
    ''' UnauthorizedAccessException, reach the caller.
    ''' </summary>
    Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            Using fs As FileStream = File.Open(arquivo, FileMode.Open)
            End Using
        Catch ex As IOException
            ' The mask (1 << 16) - 1 is 65535 and keeps the low 16 bits of the HRESULT, which hold
            ' the Win32 error code; for example 0x80070020 And 0xFFFF gives 32.
            Dim ErrorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(ex) And ((1 << 16) - 1)
            Return ErrorCode = 32 OrElse ErrorCode = 33
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns only the records whose event was signed and enveloped. It returns Nothing if signing
    ''' fails or anything throws. Both remove the events already added to eventoList; an exception
    ''' also shows a message.
    ''' </summary>
    Public Function Gera(ByVal eventoList As List(Of Evento),
                         Optional ByVal listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2306Mapping)
        ' Records the caller's list size before anything is added, and a Nothing list counts as 0.
        ' Both failure paths trim the list back to this size with RemoveRange, so events the
        ' caller added earlier stay.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim resultado As New List(Of S2306Mapping)
            ' listaNumeroRecibo goes straight to RETORNA_DADOS, and each record it returns can
            ' become one event.
            Dim lista = New S2306Business().RETORNA_DADOS(listaNumeroRecibo)
            Dim evento As New Evento
            ' id starts at 0 on every call and grows only when a fresh ID is generated. New IDs
            ' within one call therefore end in 00000, 00001 and so on, and reused IDs do not use
            ' up a number.
            Dim id As Integer
            For Each item In lista
                evento = New Evento
                evento.Nome = "S2306"
                ' dataHora gets the current local time in yyyy-MM-dd HH:mm:ss. This happens for
                ' every record, including records that are skipped later.
                item.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                evento.Descricao = "Trabalhador Sem Vínculo de Emprego/Estatutário - Alteração Contratual"
                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                evento.Schema = ("http://www.esocial.gov.br/schema/evt/evtTSVAltContr/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))

                evento.XSD = Utils.eventoXml(evento.Nome)
                ' Mes is left-padded to two digits, so "3" becomes "03" after Ano and a hyphen.
                ' FimValid stays empty.
                evento.IniValid = [Shared].Ano & "-" + [Shared].Mes.PadLeft(2, "0")
                evento.FimValid = ""
                Dim ss As Boolean

                ss = ArquivoEmUso([Shared].CaminhoPastaXml + "\evento.xml")
                ' Passing a path creates or overwrites evento.xml, and the Nothing encoding makes
                ' XmlTextWriter write UTF-8. The file is overwritten before the ID decision below,
                ' so a skipped record still replaces the previous file content.
                Using writer As New System.Xml.XmlTextWriter([Shared].CaminhoPastaXml + "\evento.xml", Nothing)
                    Dim substituir = False

                    ' A record whose ID is Nothing or "0" is treated as new. Any other ID counts
                    ' as already sent, and the user must confirm before it is sent again under
                    ' that same ID.
                    If item.IdESocial = "0" OrElse IsNothing(item.IdESocial) Then
                        evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & id.ToString.PadLeft(5, "0")
                        id += 1
                    Else
                        ' The prompt shows Mes unpadded, while IniValid pads it. Answering No runs
                        ' Continue For, which leaves the Using block and disposes the writer, so
                        ' this record is never signed, enveloped or returned.
                        If Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S2306 já enviado", MsgBoxStyle.YesNo) = DialogResult.Yes Then
                            evento.Id = item.IdESocial
                            substituir = True
                        Else
                            Continue For
                        End If
                    End If
                    ' Writing the ID back into the record makes the returned S2306Mapping carry
                    ' the same ID as the Id attribute in the XML.
                    item.IdESocial = evento.Id
                    writer.Formatting = Formatting.Indented
                    writer.WriteStartDocument()
                    writer.WriteStartElement("eSocial")
                    ' This namespace is built the same way as evento.Schema above, so the two must
                    ' change together.
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtTSVAltContr/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))
                    writer.WriteStartElement("evtTSVAltContr")
                    writer.WriteAttributeString("Id", item.IdESocial)
                    writer.WriteStartElement("ideEvento")
                    ' indRetif, tpAmb, procEmi, verProc, tpInsc and nrInsc are always written; in
                    ' ideEvento only nrRecibo depends on having a value.
                    writer.WriteElementString("indRetif", item.indRetif.IntegerToString())
                    If Not String.IsNullOrEmpty(item.nrRecibo) Then writer.WriteElementString("nrRecibo", item.nrRecibo)
                    writer.WriteElementString("tpAmb", item.tpAmb)
                    writer.WriteElementString("procEmi", item.procEmi.IntegerToString)
                    writer.WriteElementString("verProc", item.verProc)
                    writer.WriteEndElement()
                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", item.tpInsc.IntegerToString)
                    writer.WriteElementString("nrInsc", item.nrInsc)
                    writer.WriteEndElement()

                    writer.WriteStartElement("ideTrabSemVinculo")
                    writer.WriteElementString("cpfTrab", item.Cpf)
                    If Not String.IsNullOrEmpty(item.matricula.StringOrNothing()) Then writer.WriteElementString("matricula", item.matricula.StringOrNothing())
                    If Not String.IsNullOrEmpty(item.codCateg.IntegerToString()) Then writer.WriteElementString("codCateg", item.codCateg.IntegerToString())
                    writer.WriteEndElement()

                    writer.WriteStartElement("infoTSVAlteracao")
                    writer.WriteElementString("dtAlteracao", item.dtAlteracao.DateToString())
                    If Not String.IsNullOrEmpty(item.natAtividade.IntegerToString()) Then writer.WriteElementString("natAtividade", item.natAtividade.IntegerToString)

                    ' infoComplementares is opened only when a field of one of its groups has a
                    ' value. Each group inside is then written only when its own fields have one.
                    If Not String.IsNullOrEmpty(item.nmCargo) Or
                   Not String.IsNullOrEmpty(item.CBOCargo) Or
                   Not String.IsNullOrEmpty(item.nmFuncao) Or
                   Not String.IsNullOrEmpty(item.CBOFuncao) Or
                   Not String.IsNullOrEmpty(item.vrSalFx.DecimalToString()) Or
                   Not String.IsNullOrEmpty(item.undSalFixo.IntegerToString()) Or
                   Not String.IsNullOrEmpty(item.dscSalVar) Or
                   Not String.IsNullOrEmpty(item.tpRegPrev_infoDirigenteSindical.IntegerToString()) Or
                   Not String.IsNullOrEmpty(item.tpRegPrev_infoTrabCedido.IntegerToString()) Or
                   Not String.IsNullOrEmpty(item.indRemunCargo_infoMandElet) Or
                   Not String.IsNullOrEmpty(item.tpRegPrev_infoMandElet.IntegerToString()) Or
                   Not String.IsNullOrEmpty(item.natEstagio) Or
                   Not String.IsNullOrEmpty(item.nivEstagio.IntegerToString) Or
                   Not String.IsNullOrEmpty(item.areaAtuacao) Or
                   Not String.IsNullOrEmpty(item.dtPrevTerm.DateToString()) Or
                   Not String.IsNullOrEmpty(item.cnpjInstEnsino_instEnsino) Or
                   Not String.IsNullOrEmpty(item.nmRazao_instEnsino) Or
                   Not String.IsNullOrEmpty(item.dscLograd_instEnsino) Or
                   Not String.IsNullOrEmpty(item.nrLograd_instEnsino) Or
                   Not String.IsNullOrEmpty(item.bairro_instEnsino) Or
                   Not String.IsNullOrEmpty(item.cep_instEnsino) Or
                   Not String.IsNullOrEmpty(item.codMunic_instEnsino.IntegerToString) Or
                   Not String.IsNullOrEmpty(item.uf_instEnsino) Or
                   Not String.IsNullOrEmpty(item.cnpjAgntInteg_ageIntegracao) Or
                   Not String.IsNullOrEmpty(item.cpfSupervisor) Then
                        writer.WriteStartElement("infoComplementares")

                        If Not String.IsNullOrEmpty(item.nmCargo) Or
                       Not String.IsNullOrEmpty(item.CBOCargo) Or
                       Not String.IsNullOrEmpty(item.nmFuncao) Or
                       Not String.IsNullOrEmpty(item.CBOFuncao) Then
                            writer.WriteStartElement("cargoFuncao")
                            If Not String.IsNullOrEmpty(item.nmCargo) Then writer.WriteElementString("nmCargo", item.nmCargo.StringOrNothing)
                            If Not String.IsNullOrEmpty(item.CBOCargo) Then writer.WriteElementString("CBOCargo", item.CBOCargo)
                            If Not String.IsNullOrEmpty(item.nmFuncao) Then writer.WriteElementString("nmFuncao", item.nmFuncao)
                            If Not String.IsNullOrEmpty(item.CBOFuncao) Then writer.WriteElementString("CBOFuncao", item.CBOFuncao)
                            writer.WriteEndElement()
                        End If

                        ' remuneracao opens when any one of its three fields has a value. Once it
                        ' is open, vrSalFx and undSalFixo are written even if they are empty, and
                        ' only dscSalVar is optional.
                        If Not String.IsNullOrEmpty(item.vrSalFx.DecimalToString()) Or
                       Not String.IsNullOrEmpty(item.undSalFixo.IntegerToString()) Or
                       Not String.IsNullOrEmpty(item.dscSalVar) Then
                            writer.WriteStartElement("remuneracao")
                            writer.WriteElementString("vrSalFx", item.vrSalFx.DecimalToString())
                            writer.WriteElementString("undSalFixo", item.undSalFixo.IntegerToString())
                            If Not String.IsNullOrEmpty(item.dscSalVar) Then writer.WriteElementString("dscSalVar", item.dscSalVar)
                            writer.WriteEndElement()
                        End If

                        If Not String.IsNullOrEmpty(item.tpRegPrev_infoDirigenteSindical.IntegerToString()) Then
                            writer.WriteStartElement("infoDirigenteSindical")
                            ' This tpRegPrev is cast to Decimal? and formatted with
                            ' DecimalToString, while the other tpRegPrev values use
                            ' IntegerToString.
                            writer.WriteElementString("tpRegPrev", CType(item.tpRegPrev_infoDirigenteSindical, Decimal?).DecimalToString())
                            writer.WriteEndElement()
                        End If

                        If Not String.IsNullOrEmpty(item.tpRegPrev_infoTrabCedido.IntegerToString()) Then
                            writer.WriteStartElement("infoTrabCedido")
                            writer.WriteElementString("tpRegPrev", item.tpRegPrev_infoTrabCedido.IntegerToString())
                            writer.WriteEndElement()
                        End If

                        ' Inside infoMandElet, tpRegPrev is always written and indRemunCargo only
                        ' when it is set.
                        If Not String.IsNullOrEmpty(item.indRemunCargo_infoMandElet) Or Not String.IsNullOrEmpty(item.tpRegPrev_infoMandElet.IntegerToString()) Then
                            writer.WriteStartElement("infoMandElet")
                            If Not String.IsNullOrEmpty(item.indRemunCargo_infoMandElet) Then writer.WriteElementString("indRemunCargo", item.indRemunCargo_infoMandElet)
                            writer.WriteElementString("tpRegPrev", item.tpRegPrev_infoMandElet.IntegerToString)
                            writer.WriteEndElement()
                        End If

                        ' nrApol is not among the fields tested here, so it is written only when
                        ' some other field opens the block.
                        If Not String.IsNullOrEmpty(item.natEstagio) Or
                       Not String.IsNullOrEmpty(item.natEstagio) Or
                       Not String.IsNullOrEmpty(item.nivEstagio.IntegerToString) Or
                       Not String.IsNullOrEmpty(item.areaAtuacao) Or
                       Not String.IsNullOrEmpty(item.dtPrevTerm.DateToString()) Or
                       Not String.IsNullOrEmpty(item.cnpjInstEnsino_instEnsino) Or
                       Not String.IsNullOrEmpty(item.nmRazao_instEnsino) Or
                       Not String.IsNullOrEmpty(item.dscLograd_instEnsino) Or
                       Not String.IsNullOrEmpty(item.nrLograd_instEnsino) Or
                       Not String.IsNullOrEmpty(item.bairro_instEnsino) Or
                       Not String.IsNullOrEmpty(item.cep_instEnsino) Or
                       Not String.IsNullOrEmpty(item.codMunic_instEnsino.IntegerToString) Or
                       Not String.IsNullOrEmpty(item.uf_instEnsino) Or
                       Not String.IsNullOrEmpty(item.cnpjAgntInteg_ageIntegracao) Or
                       Not String.IsNullOrEmpty(item.cpfSupervisor) Then
                            ' Once the block is open, natEstagio, nivEstagio and dtPrevTerm are
                            ' always written. instEnsino is always emitted too, even when none of
                            ' its children has a value.
                            writer.WriteStartElement("infoEstagiario")
                            writer.WriteElementString("natEstagio", item.natEstagio)
                            writer.WriteElementString("nivEstagio", item.nivEstagio.IntegerToString)
                            If Not String.IsNullOrEmpty(item.areaAtuacao) Then writer.WriteElementString("areaAtuacao", item.areaAtuacao)
                            If Not String.IsNullOrEmpty(item.nrApol) Then writer.WriteElementString("nrApol", item.nrApol)
                            writer.WriteElementString("dtPrevTerm", item.dtPrevTerm.DateToString)
                            writer.WriteStartElement("instEnsino")
                            If Not String.IsNullOrEmpty(item.cnpjInstEnsino_instEnsino) Then writer.WriteElementString("cnpjInstEnsino", item.cnpjInstEnsino_instEnsino)
                            If Not String.IsNullOrEmpty(item.nmRazao_instEnsino) Then writer.WriteElementString("nmRazao", item.nmRazao_instEnsino)
                            If Not String.IsNullOrEmpty(item.dscLograd_instEnsino) Then writer.WriteElementString("dscLograd", item.dscLograd_instEnsino)
                            If Not String.IsNullOrEmpty(item.nrLograd_instEnsino) Then writer.WriteElementString("nrLograd", item.nrLograd_instEnsino)
                            If Not String.IsNullOrEmpty(item.bairro_instEnsino) Then writer.WriteElementString("bairro", item.bairro_instEnsino)
                            If Not String.IsNullOrEmpty(item.cep_instEnsino) Then writer.WriteElementString("cep", item.cep_instEnsino)
                            If Not String.IsNullOrEmpty(item.codMunic_instEnsino.IntegerToString) Then writer.WriteElementString("codMunic", item.codMunic_instEnsino.IntegerToString)
                            If Not String.IsNullOrEmpty(item.uf_instEnsino) Then writer.WriteElementString("uf", item.uf_instEnsino)
                            writer.WriteEndElement() 'Instituição de Ensino

                            ' ageIntegracao and supervisorEstagio each depend on their single
                            ' field and are written after instEnsino closes.
                            If Not String.IsNullOrEmpty(item.cnpjAgntInteg_ageIntegracao) Then
                                writer.WriteStartElement("ageIntegracao")
                                writer.WriteElementString("cnpjAgntInteg", item.cnpjAgntInteg_ageIntegracao)
                                writer.WriteEndElement() 'ageIntegracao
                            End If
                            If Not String.IsNullOrEmpty(item.cpfSupervisor) Then
                                writer.WriteStartElement("supervisorEstagio")
                                writer.WriteElementString("cpfSupervisor", item.cpfSupervisor)
                                writer.WriteEndElement() 'supervisorEstagio
                            End If
                            writer.WriteEndElement() 'estagiario
                        End If 'infoEstagiario
                        ' This closes infoComplementares; the next two calls close
                        ' infoTSVAlteracao and evtTSVAltContr. The eSocial root is left open here.
                        writer.WriteEndElement()
                    End If 'infoComplementares
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    ' XmlTextWriter.Close closes any elements still open, which ends the eSocial
                    ' root, and flushes evento.xml so the signer reads a complete document.
                    writer.Close()
                    writer.Dispose()
                End Using

                ' Signs evento.xml into eventoSigned.xml with [Shared].Certificado. If signing
                ' fails, the events added by earlier records in this call are removed and Nothing
                ' is returned, so records already processed are lost. For example, a list that
                ' arrived with 3 events and reached 5 gets RemoveRange(3, 2).
                If Not New Utils().SignXmlFile2([Shared].CaminhoPastaXml + "\evento.xml", [Shared].CaminhoPastaXml + "\eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                ss = ArquivoEmUso([Shared].CaminhoPastaXml + "\evento.xml")


                ' The event and its record are kept only when Envelopar returns True. A False
                ' result drops the record without a message, and the loop continues.
                ' eventoList.Add needs a list that is not Nothing; with Nothing it throws, and the
                ' catch block handles it.
                If New Utils().Envelopar(evento) Then
                    ss = ArquivoEmUso([Shared].CaminhoPastaXml + "\evento.xml")
                    eventoList.Add(evento)
                    resultado.Add(item)
                End If
            Next
            Return resultado
        Catch ex As Exception
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S2306!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try
    End Function
End Class
