' Builds eSocial S1020 events ("Tabela de Lotações Tributárias") as XML. Gera regenerates each
' pending record as an inclusion, change or exclusion of a lotação. Exclusao writes a single
' exclusion event for the first record selected for deletion. Each event is written to the shared
' evento.xml in CaminhoPastaXml, signed by Utils.SignXmlFile2 into eventoSigned.xml, then passed
' to Utils.Envelopar, and is added to the caller's Evento list only when enveloping succeeds. The
' nested enums name numeric codes for application type, environment and inscription type.
Imports System.Xml
Imports System.Xml.Serialization
Imports DevExpress.Utils
Imports DevExpress.XtraEditors

Public Class S1020
    Public Enum TipoAplicativo
        Empregador = 1
        Governamental = 2
    End Enum
    Public Enum TipoAmbiente
        Producao = 1
        RestritoReal = 2
        RestritolFicticio = 3
    End Enum
    Public Enum TipoInscricao
        CNPJ = 1
        CPF = 2
    End Enum

    ''' <summary>
    ''' Reports True only for an IOException with code 32 or 33; a successful open, any other
    ''' IOException or a missing file all give False.
    ''' </summary>
    Public Function ArquivoEmUso(arquivo As String) As Boolean
        Try
            Using fStream As IO.FileStream = IO.File.Open(arquivo, IO.FileMode.Open)
            End Using
        Catch ioEx As IO.IOException
            Dim errorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(ioEx) And &HFFFF
            Return errorCode = 32 OrElse errorCode = 33
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Builds one signed, enveloped event per record with idTipoRetorno 2 or 4. It returns the
    ''' records whose envelope succeeded, in the order their events were added to eventoList. Any
    ''' exception shows an error message, removes the events this call added to eventoList and
    ''' returns Nothing.
    ''' </summary>
    Public Function Gera(ByVal eventoList As List(Of Evento)) As List(Of S1020Mapping)
        ' The starting count bounds the rollback; a list of 2 grown to 6 loses the last 4 entries.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim mapping As New List(Of S1020Mapping)
            Dim mappingList As List(Of S1020Mapping) = (New S1020Business).RETORNA_DADOS
            mappingList = mappingList.Where(Function(x) x.idTipoRetorno = TipoRetorno.REJEITADOS Or x.idTipoRetorno = TipoRetorno.NAO_GERADO).ToList

            ' Ids continue from MaxId and increase by one per record in this run.
            Dim idxId As Integer = (New S1020Business).MaxId
            Dim evento As New Evento
            PrincipalForm.BarraCarregamento.EditValue = 0
            PrincipalForm.BarraCarregamento.Properties.Maximum = mappingList.Count

            For Each item As S1020Mapping In mappingList
                evento = New Evento
                evento.Nome = "S1020"
                ' Set once per record with second precision; it is not refreshed later.
                item.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                evento.Descricao = "Tabela de Lotações Tributárias"
                evento.Grupo = (New Utils).GetGrupo(evento.Nome)
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabLotacao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                evento.IniValid = Ano & "-" & Mes.PadLeft(2, "0")
                evento.FimValid = ""
                Dim usoCertificado = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                Using xml = New XmlTextWriter(CaminhoPastaXml & "\evento.xml", Nothing)
                    ' The id is GetID of the CNPJ plus the counter zero-padded to five digits,
                    ' e.g. 12 gives "00012".
                    evento.Id = Utils.GetID(CNPJEmpregador, 8) & idxId.ToString.PadLeft(5, "0")
                    item.IdESocial = evento.Id
                    idxId = idxId + 1
                    xml.Formatting = Formatting.Indented
                    xml.WriteStartDocument()
                    xml.WriteStartElement("eSocial")
                    xml.WriteAttributeString("xmlns", evento.Schema)
                    xml.WriteStartElement("evtTabLotacao")
                    xml.WriteAttributeString("Id", item.IdESocial)
                    xml.WriteStartElement("ideEvento")
                    ' Inside S1020 the bare name TipoAmbiente refers to the nested enum, so
                    ' [Shared] is needed to reach the configured environment value.
                    xml.WriteElementString("tpAmb", [Shared].TipoAmbiente)
                    xml.WriteElementString("procEmi", 1)
                    xml.WriteElementString("verProc", VersaoAplicativoEsocial)
                    xml.WriteEndElement()
                    xml.WriteStartElement("ideEmpregador")
                    xml.WriteElementString("tpInsc", 1)
                    ' Substring throws when the CNPJ is shorter than eight characters; the Catch
                    ' then rolls back.
                    xml.WriteElementString("nrInsc", CNPJEmpregador.Substring(0, 8))
                    xml.WriteEndElement()
                    xml.WriteStartElement("infoLotacao")

                    Dim TipoEvento As String = ""
                    If item.IDOperacao = OperacaoEvento.INCLUSAO Then TipoEvento = "inclusao"
                    If item.IDOperacao = OperacaoEvento.ALTERACAO Then TipoEvento = "alteracao"
                    ' Operation code 4 maps to "exclusao".
                    If item.IDOperacao = 4 Then TipoEvento = "exclusao"
                    xml.WriteStartElement(TipoEvento)
                    xml.WriteStartElement("ideLotacao")
                    xml.WriteElementString("codLotacao", item.CodLotacao)
                    ' iniValid is the record's own value here, not the current period kept in
                    ' evento.IniValid.
                    xml.WriteElementString("iniValid", item.IniValid)
                    xml.WriteEndElement()


                    ' Only inclusion and change write dadosLotacao; an exclusion carries just
                    ' ideLotacao.
                    If item.IDOperacao = OperacaoEvento.INCLUSAO Or item.IDOperacao = OperacaoEvento.ALTERACAO Then
                        xml.WriteStartElement("dadosLotacao")
                        xml.WriteElementString("tpLotacao", item.TpLotacao)
                        xml.WriteStartElement("fpasLotacao")
                        xml.WriteElementString("fpas", item.Fpas.IntegerToString)
                        ' codTercs is left-padded with zeros to four characters ("15" becomes
                        ' "0015"); longer values are kept whole.
                        xml.WriteElementString("codTercs", item.CodTercs.StringOrNothing.PadLeft(4, "0"))
                        ' The first close ends fpasLotacao, the second dadosLotacao.
                        xml.WriteEndElement()
                        xml.WriteEndElement()
                    End If
                    ' These four closes end the operation element, infoLotacao, evtTabLotacao and
                    ' eSocial.
                    xml.WriteEndElement()
                    xml.WriteEndElement()
                    xml.WriteEndElement()
                    xml.WriteEndElement()
                    xml.Close()
                    xml.Dispose()
                End Using

                ' A signing failure drops every event this call appended, including earlier
                ' records' events, and returns Nothing.
                If Not (New Utils).SignXmlFile2(CaminhoPastaXml & "\evento.xml",
                                               CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If
                usoCertificado = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")

                ' Only a True result from Envelopar keeps the event and its record; a False result
                ' skips the record without stopping the loop.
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
            ' Rollback on exception mirrors the signing-failure path; only ex.Message reaches the
            ' user.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then
                eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            End If
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S1020!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the whole looked-up list, but only its first record is written, signed and
    ''' enveloped. Only that record gets its IdESocial, status and operation updated. At most one
    ''' event is added to eventoList.
    ''' </summary>
    Public Function Exclusao(ByVal eventoList As List(Of Evento), Optional ByVal listaIDesocial As List(Of EnviadosGrid) = Nothing) As List(Of S1020Mapping)
        Try
            Dim mapping As New List(Of S1020Mapping)
            Dim business As New S1020Business
            mapping = business.GetExcluirESocial(listaIDesocial)

            ' A null or empty lookup shows a message and returns Nothing before any file is
            ' touched.
            If IsNothing(mapping) OrElse mapping.Count = 0 Then
                Call Utils.MsgBox10("Não é Possivel Excluir o Registro, Pois o registro já foi excluido da base de dados do " & Environment.NewLine _
                            & "Esocial ou o Registro pois o IDeSocial Informado " & Environment.NewLine _
                            & "é Referente a Outro Periodo", "", MsgBoxStyle.OkCancel)
                Return Nothing
            End If
            PrincipalForm.BarraCarregamento.EditValue = 0
            PrincipalForm.BarraCarregamento.Properties.Maximum = mapping.Count
            Dim evento As New Evento
            ' With a single event, the id suffix is fixed at "00000".
            evento.Id = Utils.GetID(CNPJEmpregador, 8) & "00000"
            evento.Nome = "S1020"
            evento.Descricao = "Tabela de Lotações Tributárias"
            evento.Grupo = (New Utils).GetGrupo(evento.Nome)
            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabLotacao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
            evento.XSD = Utils.eventoXml(evento.Nome)
            ' Validity comes from the first record, so the exclusion targets that record's
            ' registered period.
            evento.IniValid = mapping(0).IniValid
            Using xml = New XmlTextWriter(CaminhoPastaXml & "\evento.xml", Nothing)
                xml.Formatting = Formatting.Indented
                xml.WriteStartDocument()
                xml.WriteStartElement("eSocial")
                xml.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtTabLotacao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial))
                xml.WriteStartElement(evento.XSD)
                xml.WriteAttributeString("Id", evento.Id)
                mapping(0).IdESocial = evento.Id
                xml.WriteStartElement("ideEvento")
                xml.WriteElementString("tpAmb", [Shared].TipoAmbiente)
                xml.WriteElementString("procEmi", 1)
                xml.WriteElementString("verProc", VersaoAplicativoEsocial)
                xml.WriteEndElement()
                xml.WriteStartElement("ideEmpregador")
                xml.WriteElementString("tpInsc", 1)
                xml.WriteElementString("nrInsc", Mid(CNPJEmpregador, 1, 8))
                xml.WriteEndElement()
                xml.WriteStartElement("infoLotacao")
                xml.WriteStartElement("exclusao")
                ' The status and operation change are in-memory only and are left to the caller to
                ' store.
                mapping(0).idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                mapping(0).IDOperacao = "4"
                xml.WriteStartElement("ideLotacao")
                xml.WriteElementString("codLotacao", mapping(0).CodLotacao)
                xml.WriteElementString("iniValid", mapping(0).IniValid)
                xml.WriteEndElement()
                xml.WriteEndElement()
                xml.WriteEndElement()
                xml.WriteEndElement()
                xml.WriteEndElement()
                xml.Close()
                xml.Dispose()
            End Using
            ' The bar advances once, although its maximum was set to the full record count.
            System.Windows.Forms.Application.DoEvents()
            PrincipalForm.BarraCarregamento.EditValue += 1
            ' Nothing has been added to eventoList yet, so returning Nothing here leaves the list
            ' unchanged.
            If Not (New Utils).SignXmlFile2(CaminhoPastaXml & "\evento.xml",
                                           CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                Return Nothing
            End If
            If (New Utils).Envelopar(evento) = True Then eventoList.Add(evento)
            Return mapping
        Catch ex As Exception
            ' The exception detail is not shown; the user sees a fixed message only.
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S1020!", "Favor informar a MILELOR Sistemas antes de efetuar o envio", MsgBoxStyle.OkCancel)
            Return Nothing
        End Try
    End Function

End Class
