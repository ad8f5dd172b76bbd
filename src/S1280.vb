' Writes one evtInfoComplPer XML event per S1280 record, with optional substitution and
' concurrent-activity blocks, into evento.xml in the configured XML folder. Each event is signed
' into eventoSigned.xml and passed to Utils.Envelopar. Because both files are reused for every
' record, each record is signed and enveloped before the next overwrites them. Events that
' envelope successfully join the caller's eventoList, and a signing failure or exception removes
' them again.
Imports System.IO
Imports System.Xml

Public Class S1280

    ''' <summary>
    ''' Only Win32 codes 32 and 33 from an IOException count as in use, e.g. 0x80070020 And
    ''' &amp;HFFFF = 32. File.Open asks for exclusive read/write access, so any open handle
    ''' elsewhere triggers them.
    ''' </summary>
    Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            Using File.Open(arquivo, FileMode.Open)
            End Using
        Catch exc As IOException
            Dim codigoErro As Integer = Runtime.InteropServices.Marshal.GetHRForException(exc) And &HFFFF
            Return codigoErro = 32 OrElse codigoErro = 33
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the enveloped records, or Nothing when signing fails or anything throws. Both remove
    ''' the events this call added to eventoList; an exception also shows a message.
    ''' </summary>
    Function Gera(eventoList As List(Of Evento)) As List(Of S1280Mapping)

        ' Lets failure paths remove only this call's events, e.g. RemoveRange(2, 3) when 2 existed
        ' and 3 were added.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim retorno As New List(Of S1280Mapping)

            Dim listaS1280 As List(Of S1280Mapping) = New S1280Business().Get()


            Dim evento As New Evento
            ' New Ids continue from MaxID's result, padded to five digits after the employer
            ' prefix.
            Dim sequencia As Integer = New S1280Business().MaxID()

            For Each item In listaS1280

                evento = New Evento
                evento.Nome = "S1280"
                evento.Descricao = "Informações Complementares aos Eventos Periódicos"
                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoComplPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                evento.FimValid = ""
                Dim arquivoOcupado As Boolean = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                Using writer As XmlTextWriter = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                    Dim alterado As Boolean = False
                    ' An Id of "0" or Nothing gets a new Id. Any other Id prompts: Yes reuses it,
                    ' No skips the record without signing or returning it.
                    If (item.IdESocial = "0" OrElse IsNothing(item.IdESocial)) Then
                        evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & sequencia.ToString.PadLeft(5, "0")
                        sequencia += 1
                    Else
                        If (Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S1280 já enviado", vbYesNo) = DialogResult.Yes) Then
                            evento.Id = item.IdESocial
                            alterado = True
                        Else
                            Continue For
                        End If
                    End If
                    ' The Id attribute reads this value, and the returned record keeps it.
                    item.IdESocial = evento.Id
                    writer.Formatting = Formatting.Indented

                    'INICIO DO XML
                    writer.WriteStartDocument()
                    'START TAG OF THE FIRST ROOT NODE
                    writer.WriteStartElement("eSocial")
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtInfoComplPer/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))

                    'TAG COMPLEMENTAR
                    writer.WriteStartElement("evtInfoComplPer")
                    writer.WriteAttributeString("Id", item.IdESocial)

                    writer.WriteStartElement("ideEvento")
                    writer.WriteElementString("indRetif", item.indRetif.IntegerToString)
                    If Not String.IsNullOrEmpty(item.nrRecibo) Then
                        writer.WriteElementString("nrRecibo", item.nrRecibo)
                    End If

                    ' indApuracao precedes perApur inside ideEvento. tpAmb comes from
                    ' [Shared].TipoAmbiente.
                    writer.WriteElementString("indApuracao", item.indApuracao.IntegerToString)
                    writer.WriteElementString("perApur", item.perApur)
                    writer.WriteElementString("tpAmb", [Shared].TipoAmbiente)
                    writer.WriteElementString("procEmi", item.procEmi.IntegerToString)
                    writer.WriteElementString("verProc", item.verProc)
                    writer.WriteEndElement()

                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", item.tpInsc.IntegerToString)
                    writer.WriteElementString("nrInsc", item.nrInsc)
                    writer.WriteEndElement()

                    ' Or evaluates both sides, and the block appears when either value is
                    ' non-empty. Both children are then written, so if only percRedContrib has a
                    ' value, indSubstPatr is still written with no content.
                    If Not String.IsNullOrEmpty(item.indSubstPatr.IntegerToString) Or
                       Not String.IsNullOrEmpty(item.percRedContrib.DecimalToString) Then
                        writer.WriteStartElement("infoSubstPatr")
                        writer.WriteElementString("indSubstPatr", item.indSubstPatr.IntegerToString)
                        writer.WriteElementString("percRedContrib", item.percRedContrib.DecimalToString)
                        writer.WriteEndElement()
                    End If

                    ' One infoSubstPatrOpPort per entry, each holding just codLotacao. A Nothing
                    ' list writes none.
                    If Not IsNothing(item.listaInfoSubstPatrOpPort) Then
                        For Each infoSubstPatrOpPort In item.listaInfoSubstPatrOpPort
                            writer.WriteStartElement("infoSubstPatrOpPort")
                            writer.WriteElementString("codLotacao", infoSubstPatrOpPort.codLotacao)
                            writer.WriteEndElement()
                        Next

                    End If

                    ' Same rule as infoSubstPatr: a value in either fatorMes or fator13 writes
                    ' both.
                    If Not String.IsNullOrEmpty(item.fatorMes.DecimalToString) Or
                    Not String.IsNullOrEmpty(item.fator13.DecimalToString) Then
                        writer.WriteStartElement("infoAtivConcom")
                        writer.WriteElementString("fatorMes", item.fatorMes.DecimalToString)
                        writer.WriteElementString("fator13", item.fator13.DecimalToString)
                        writer.WriteEndElement()
                    End If

                    ' Closes evtInfoComplPer; the next call closes eSocial.
                    writer.WriteEndElement()

                    'END TAG OF THE FIRST ROOT NODE
                    writer.WriteEndElement()

                    writer.Close()
                    writer.Dispose()
                End Using

                ' Signing reads evento.xml after the Using block released it. A False result
                ' removes this call's events and returns Nothing.
                Dim assinado As Boolean = New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)
                If Not assinado Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If
                arquivoOcupado = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                ' Only a True result adds the event to eventoList and the record to retorno.
                If New Utils().Envelopar(evento) Then
                    arquivoOcupado = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(evento)
                    retorno.Add(item)
                End If
            Next

            Return retorno

        Catch ex As Exception
            ' Rolls back this call's events and shows the exception text; Nothing is returned
            ' either way.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S1280!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try
    End Function

End Class
