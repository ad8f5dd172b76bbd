' Builds eSocial S1010 events ("Tabela de Rubricas") as XML. Gera regenerates each pending record
' from S1010Business as an inclusion, change or exclusion event. Exclusao builds exclusion events
' for records chosen for deletion. For each record, both methods write the same evento.xml in
' CaminhoPastaXml, have Utils.SignXmlFile2 sign it into eventoSigned.xml, and then call
' Utils.Envelopar, so each record's file overwrites the previous one and the write, sign, envelope
' order must hold. Progress goes to PrincipalForm.BarraCarregamento, and Application.DoEvents
' keeps the form painting during the loops.
Imports System.Xml
Imports System.Xml.Serialization
Imports DevExpress.Data.Helpers
Imports DevExpress.Utils
Imports DevExpress.XtraEditors


Public Class S1010
    ''' <summary>
    ''' Returns the records whose events were enveloped, in the same order as the events added to
    ''' eventoList. Returns Nothing on a signing failure, removing the events this call added to
    ''' eventoList, and on any exception.
    ''' </summary>
    Public Function Gera(ByVal eventoList As List(Of Evento)) As List(Of S1010Mapping)
        ' The caller's list size is stored so a rollback removes only what this call appended; a
        ' list of 3 that has grown to 5 gets RemoveRange(3, 2).
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try

            Dim mapping As New List(Of S1010Mapping)
            Dim mappingList As List(Of S1010Mapping) = (New S1010Business).RETORNA_DADOS
            ' Only rejected or never-generated records are regenerated; records in any other state
            ' are left out of the progress count and the result.
            mappingList = mappingList.Where(Function(x) x.idTipoRetorno = TipoRetorno.REJEITADOS Or x.idTipoRetorno = TipoRetorno.NAO_GERADO).ToList
            ' Ids continue from the business layer's MaxId and go up by one per record, so every
            ' event in one run gets its own numeric suffix.
            Dim idxId As Integer = (New S1010Business).MaxId
            Dim evento As New Evento
            PrincipalForm.BarraCarregamento.EditValue = 0
            ' The bar's maximum is the filtered count; it advances once per record whether or not
            ' enveloping succeeds.
            PrincipalForm.BarraCarregamento.Properties.Maximum = mappingList.Count

            For Each item As S1010Mapping In mappingList
                evento = New Evento
                evento.Nome = "S1010"
                ' This value is overwritten further down with a millisecond-precision timestamp
                ' once the writer is open.
                item.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                evento.Descricao = "Tabela de Rubricas"
                evento.Grupo = (New Utils).GetGrupo(evento.Nome)
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabRubrica/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                ' Validity is year-month of the current period; Mes "3" is padded to "03", giving
                ' Ano & "-03".
                evento.IniValid = Ano & "-" & Mes.PadLeft(2, "0")
                evento.FimValid = ""
                Dim usoCertificado = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                ' The writer recreates evento.xml for every record, replacing the previous
                ' record's content.
                Using xml = New XmlTextWriter(CaminhoPastaXml & "\evento.xml", Nothing)

                    Dim usoCertificado2 As Boolean = False

                    ' The id is GetID of the employer CNPJ followed by the counter zero-padded to
                    ' five digits (idxId 7 gives "00007"); PadLeft never truncates, so counters
                    ' above 99999 yield six digits.
                    evento.Id = Utils.GetID(CNPJEmpregador, 8) & idxId.ToString.PadLeft(5, "0")
                    item.IdESocial = evento.Id
                    idxId = idxId + 1
                    item.IniValid = evento.IniValid
                    item.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
                    xml.Formatting = Formatting.Indented
                    xml.WriteStartDocument()
                    xml.WriteStartElement("eSocial")
                    ' Writing xmlns as a plain attribute sets the default namespace, so the
                    ' unprefixed elements below belong to the evtTabRubrica schema of the
                    ' configured version.
                    xml.WriteAttributeString("xmlns", evento.Schema)
                    xml.WriteStartElement("evtTabRubrica")
                    xml.WriteAttributeString("Id", item.IdESocial)
                    xml.WriteStartElement("ideEvento")
                    xml.WriteElementString("tpAmb", TipoAmbiente)
                    xml.WriteElementString("procEmi", 1)
                    xml.WriteElementString("verProc", VersaoAplicativoEsocial)
                    xml.WriteEndElement()
                    xml.WriteStartElement("ideEmpregador")
                    xml.WriteElementString("tpInsc", 1)
                    ' nrInsc is the first eight characters of the CNPJ; a shorter CNPJ makes
                    ' Substring throw, which lands in the Catch and rolls back.
                    xml.WriteElementString("nrInsc", CNPJEmpregador.Substring(0, 8))
                    xml.WriteEndElement()
                    xml.WriteStartElement("infoRubrica")

                    Dim tpEvento As String = ""
                    If item.IDOperacao = OperacaoEvento.INCLUSAO Then tpEvento = "inclusao"
                    If item.IDOperacao = OperacaoEvento.ALTERACAO Then tpEvento = "alteracao"
                    ' Operation code 4 is written as an "exclusao" element.
                    If item.IDOperacao = 4 Then tpEvento = "exclusao"

                    xml.WriteStartElement(tpEvento)
                    xml.WriteStartElement("ideRubrica")
                    xml.WriteElementString("codRubr", item.CodRubr)
                    xml.WriteElementString("ideTabRubr", item.IdeTabRubr)
                    ' iniValid uses the current Ano/Mes, the same value stored in evento.IniValid
                    ' and item.IniValid.
                    xml.WriteElementString("iniValid", Ano & "-" & Mes.PadLeft(2, "0"))
                    xml.WriteEndElement()

                    ' Only inclusion and change carry dadosRubrica; an exclusion holds just the
                    ' ideRubrica block.
                    If item.IDOperacao = OperacaoEvento.INCLUSAO Or item.IDOperacao = OperacaoEvento.ALTERACAO Then
                        xml.WriteStartElement("dadosRubrica")
                        xml.WriteElementString("dscRubr", item.dscRubr)
                        xml.WriteElementString("natRubr", item.natRubr.IntegerToString)
                        xml.WriteElementString("tpRubr", item.tpRubr.IntegerToString)
                        xml.WriteElementString("codIncCP", item.codIncCP)

                        ' The stored code "09" is emitted as "9"; every other code is written as
                        ' stored.
                        If item.codIncIRRF = "09" Then
                            xml.WriteElementString("codIncIRRF", "9")
                        Else
                            xml.WriteElementString("codIncIRRF", item.codIncIRRF)
                        End If

                        xml.WriteElementString("codIncFGTS", item.codIncFGTS)
                        ' Optional fields are omitted entirely when null or empty instead of being
                        ' written as empty elements.
                        If Not String.IsNullOrEmpty(item.codIncCPRP) Then xml.WriteElementString("codIncCPRP", item.codIncCPRP)
                        If Not String.IsNullOrEmpty(item.codIncPisPasep) Then xml.WriteElementString("codIncPisPasep", item.codIncPisPasep)
                        If Not String.IsNullOrEmpty(item.tetoRemun) Then xml.WriteElementString("tetoRemun", item.tetoRemun)
                        If Not String.IsNullOrEmpty(item.observacao) Then xml.WriteElementString("observacao", item.observacao)
                        If IsNothing(item.listaideProcessoCP) = False Then
                            For Each itemCP In item.listaideProcessoCP
                                xml.WriteStartElement("ideProcessoCP")
                                xml.WriteElementString("tpProc", itemCP.tpProc.IntegerToString)
                                xml.WriteElementString("nrProc", itemCP.nrProc)
                                xml.WriteElementString("extDecisao", itemCP.extDecisao.IntegerToString)
                                xml.WriteElementString("codSusp", itemCP.codSusp)
                                xml.WriteEndElement()
                            Next
                        End If
                        ' Select Case False with Case IsNothing(...) enters the loop only when the
                        ' list is not Nothing, the same test as the If above.
                        Select Case False
                            Case IsNothing(item.listaideProcessoIRRF)
                                For Each itemIRRF In item.listaideProcessoIRRF
                                    xml.WriteStartElement("ideProcessoIRRF")
                                    xml.WriteElementString("nrProc", itemIRRF.nrPRoc)
                                    xml.WriteElementString("codSusp", itemIRRF.codSusp)
                                    xml.WriteEndElement()
                                Next
                        End Select
                        Select Case False
                            Case IsNothing(item.listaideProcessoFGTS)
                                For Each itemFGTS In item.listaideProcessoFGTS
                                    xml.WriteStartElement("ideProcessoFGTS")
                                    xml.WriteElementString("nrProc", itemFGTS.nrProc)
                                    xml.WriteEndElement()
                                Next
                        End Select
                        ' Closes dadosRubrica.
                        xml.WriteEndElement()
                    End If
                    ' These four closes end, in order, the operation element, infoRubrica,
                    ' evtTabRubrica and eSocial.
                    xml.WriteEndElement()
                    xml.WriteEndElement()
                    xml.WriteEndElement()
                    xml.WriteEndElement()
                    ' The file must be closed and flushed before SignXmlFile2 reads it.
                    xml.Close()
                    xml.Dispose()
                End Using
                ' A signing failure ends the whole run: every event this call appended, including
                ' those of earlier records, is removed and Nothing is returned.
                If Not (New Utils).SignXmlFile2(CaminhoPastaXml & "\evento.xml",
                                               CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If
                usoCertificado = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                ' Event and record are kept only when Envelopar returns True; otherwise the record
                ' is skipped and the loop goes on.
                If (New Utils).Envelopar(evento) = True Then
                    usoCertificado = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(evento)
                    mapping.Add(item)
                End If
                System.Windows.Forms.Application.DoEvents()
                PrincipalForm.BarraCarregamento.EditValue += 1
            Next
            Return mapping
        Catch ex As Exception
            ' Same rollback as on signing failure, then the full exception text is shown.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Looks up the records to delete from the grid selection and builds one exclusion event per
    ''' record. It returns every looked-up record, with IdESocial, IDOperacao 4 and status
    ''' AGUARDANDO_PROCESSAMENTO set in memory, whether or not its envelope succeeded. Events it
    ''' added are not removed when signing fails or an exception occurs.
    ''' </summary>
    Public Function Exclusao(ByVal eventoList As List(Of Evento), Optional ByVal listaIDesocial As List(Of EnviadosGrid) = Nothing)
        Try
            Dim mapping As New List(Of S1010Mapping)
            Dim business As New S1010Business
            mapping = business.GetExcluirESocial(listaIDesocial)

            ' An empty or missing lookup shows a message and returns Nothing before any file is
            ' written.
            If IsNothing(mapping) OrElse mapping.Count = 0 Then
                Call Utils.MsgBox10("Não é Possivel Excluir o Registro, Pois o registro já foi excluido da base de dados do " & Environment.NewLine _
                            & "Esocial ou o Registro pois o IDeSocial Informado " & Environment.NewLine _
                            & "é Referente a Outro Periodo", "", MsgBoxStyle.OkCancel)
                Return Nothing
            End If

            PrincipalForm.BarraCarregamento.EditValue = 0
            PrincipalForm.BarraCarregamento.Properties.Maximum = mapping.Count
            ' The suffix counter starts at 0 here instead of MaxId, so ids run "00000", "00001",
            ' and so on.
            Dim idx As Integer = 0
            For Each itm In mapping
                Dim evento As New Evento
                evento.Nome = "S1010"
                evento.Descricao = "Tabela de Rubricas"
                evento.Grupo = (New Utils).GetGrupo(evento.Nome)
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabRubrica/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                evento.IniValid = Ano & "-" & Mes.PadLeft(2, "0")
                evento.FimValid = ""

                evento.Id = Utils.GetID(CNPJEmpregador, 8) & idx.ToString.PadLeft(5, "0")
                idx += 1
                Using xml = New XmlTextWriter(CaminhoPastaXml & "\evento.xml", Nothing)
                    xml.Formatting = Formatting.Indented
                    xml.WriteStartDocument()
                    xml.WriteStartElement("eSocial")
                    xml.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtTabRubrica/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial))
                    ' The event element name comes from Utils.eventoXml for "S1010", not from a
                    ' literal as in Gera.
                    xml.WriteStartElement(evento.XSD)
                    xml.WriteAttributeString("Id", evento.Id)
                    itm.IdESocial = evento.Id
                    xml.WriteStartElement("ideEvento")
                    xml.WriteElementString("tpAmb", TipoAmbiente)
                    xml.WriteElementString("procEmi", 1)
                    xml.WriteElementString("verProc", VersaoAplicativoEsocial)
                    xml.WriteEndElement()
                    xml.WriteStartElement("ideEmpregador")
                    xml.WriteElementString("tpInsc", 1)
                    xml.WriteElementString("nrInsc", Mid(CNPJEmpregador, 1, 8))
                    xml.WriteEndElement()
                    xml.WriteStartElement("infoRubrica")

                    xml.WriteStartElement("exclusao")
                    ' Status and operation are set on the in-memory record only; storing them is
                    ' left to the caller, which receives the list.
                    itm.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                    evento.IDOperacao = 4
                    itm.IDOperacao = 4
                    xml.WriteStartElement("ideRubrica")
                    xml.WriteElementString("codRubr", itm.CodRubr)
                    xml.WriteElementString("ideTabRubr", itm.IdeTabRubr)
                    ' iniValid comes from the stored record, so the exclusion names the period the
                    ' rubric was registered under, while evento.IniValid holds the current period.
                    xml.WriteElementString("iniValid", itm.IniValid)
                    xml.WriteEndElement()

                    xml.WriteEndElement()
                    xml.WriteEndElement()
                    xml.WriteEndElement()
                    xml.WriteEndElement()
                    xml.Close()
                    xml.Dispose()
                End Using
                If Not (New Utils).SignXmlFile2(CaminhoPastaXml & "\evento.xml",
                                               CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    ' Returns Nothing with any events already appended in this loop still in
                    ' eventoList.
                    Return Nothing
                End If
                If (New Utils).Envelopar(evento) = True Then eventoList.Add(evento)
                System.Windows.Forms.Application.DoEvents()
                PrincipalForm.BarraCarregamento.EditValue += 1
            Next
            Return mapping
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when opening the file fails with an IOException whose code is 32 or 33. A
    ''' successful open returns False, as does any other IOException, such as a missing file. Non-IO
    ''' exceptions propagate to the caller.
    ''' </summary>
    Public Function ArquivoEmUso(arquivo As String) As Boolean
        Try
            Using fStream As IO.FileStream = IO.File.Open(arquivo, IO.FileMode.Open)
            End Using
        Catch ioEx As IO.IOException
            ' Masking with &HFFFF keeps the low 16 bits of the HRESULT, where the error code sits.
            Dim errorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(ioEx) And &HFFFF
            Return errorCode = 32 OrElse errorCode = 33
        End Try

        Return False
    End Function


End Class
