' Builds, signs and envelopes eSocial cession (evtCessao) XML events, one for each record returned
' by S2231Business.RETORNA_DADOS. For each record, Gera writes evento.xml in the shared XML folder
' and signs it into eventoSigned.xml. It then passes the Evento to Utils.Envelopar, and on success
' appends it to eventoList and adds the record to the returned list. Every record reuses the same
' file path, so each one must be fully processed before the next iteration recreates the file.
' ArquivoEmUso works like the one in S2230.
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Xml

Public Class S2231
    ''' <summary>
    ''' Returns True only when an IOException's HRESULT masked to its low 16 bits equals 32 or 33. A
    ''' successful open or any other IOException returns False.
    ''' </summary>
    Public Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            Using (IO.File.Open(arquivo, IO.FileMode.Open))
            End Using
        Catch ex As IO.IOException
            Dim errorCode As Integer = Marshal.GetHRForException(ex) And (65535)
            Return errorCode = 32 OrElse errorCode = 33
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Unlike S2230.Gera, this has no selection filter and no progress bar. It returns the records
    ''' whose events were enveloped, or Nothing on a signing failure or an exception.
    ''' </summary>
    Public Function Gera(eventoList As List(Of Evento), Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2231Mapping)

        ' The rollback cut point. For example, entering with 5 events and adding 1 before a
        ' failure removes just that 1.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim _listaS2231 As New List(Of S2231Mapping)

            ' Records come straight from the data layer; the receipt list only influences what it
            ' returns.
            Dim listaFiltrada = New S2231Business().RETORNA_DADOS(listaNumeroRecibo)

            ' An exception here shows an error message, removes the events this call added to
            ' eventoList, and the caller receives Nothing.
            Dim s2231 As New Evento
            Dim erro As Integer

            For Each item In listaFiltrada
                s2231 = New Evento()
                s2231.Nome = "S2231"
                ' Every record is stamped with the current time, including those the user later
                ' declines.
                item.dataHora = (DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                s2231.Descricao = "Cessão/Exercício em Outro Órgão"

                s2231.Grupo = New Utils().GetGrupo(s2231.Nome)
                s2231.Schema = "http://www.esocial.gov.br/schema/evt/evtCessao/" & RetornaVersaoXSD(eventoXml(s2231.Nome), VersaoEsocial)
                s2231.XSD = eventoXml(s2231.Nome)

                ' A month of "3" is padded to "03" in the validity start.
                s2231.IniValid = [Shared].Ano & "-" & Mes.PadLeft(2, "0")
                s2231.FimValid = ""


                Dim isFileLocked = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' Opening the writer recreates evento.xml before the ID decision, so a declined
                ' record still leaves the file truncated.
                Using writer As New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                    Dim sobrescreveu As Boolean = False
                    ' New records get GetID(...) followed by a five-digit counter. For example,
                    ' the second new record ends in "00001".
                    If item.IdESocial = "0" OrElse IsNothing(item.IdESocial) Then
                        s2231.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & erro.ToString.PadLeft(5, "0")
                        erro += 1
                    Else
                        ' Yes resends under the stored ID; No skips the record, leaving it out of
                        ' both eventoList and the returned list.
                        If Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?",
                                "Evento S2206 já enviado",
                                MsgBoxStyle.YesNo) = DialogResult.Yes Then
                            s2231.Id = item.IdESocial
                            sobrescreveu = True
                        Else
                            Continue For
                        End If
                    End If
                    ' The chosen ID is stored back on the mapping and becomes the Id attribute
                    ' below.
                    item.IdESocial = s2231.Id

                    writer.Formatting = Formatting.Indented

                    ' Write the Xml declaration. The XmlTextWriter will use
                    ' the encoding specified in the constructor.
                    writer.WriteStartDocument()

                    ' Write the root element.
                    writer.WriteStartElement("eSocial")
                    ' Must match s2231.Schema, which is built from the same XSD version lookup.
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtCessao/" & RetornaVersaoXSD(eventoXml(s2231.Nome), VersaoEsocial))

                    'Writer do Node - evtCessao () Evento Cessão/Exercício em Outro Órgão
                    writer.WriteStartElement("evtCessao")
                    writer.WriteAttributeString("Id", item.IdESocial)


                    'ideEvento () Informações de Identificação do Evento

                    writer.WriteStartElement("ideEvento")

                    writer.WriteElementString("indRetif", item.indRetif.IntegerToString())

                    If Not String.IsNullOrEmpty(item.nrRecibo) Then
                        writer.WriteElementString("nrRecibo", item.nrRecibo)
                    End If

                    writer.WriteElementString("tpAmb", [Shared].TipoAmbiente)

                    writer.WriteElementString("procEmi", item.procEmi.IntegerToString)

                    writer.WriteElementString("verProc", item.verProc)

                    writer.WriteEndElement() 'ideEvento


                    'ideEmpregador () Identificação do Empregador

                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", item.tpInsc.IntegerToString)
                    writer.WriteElementString("nrInsc", item.nrInsc)
                    writer.WriteEndElement() ' ideEmpregador


                    'ideVinculo () - Identificação do Vínculo

                    writer.WriteStartElement("ideVinculo")
                    writer.WriteElementString("cpfTrab", item.cpf)
                    ' Unlike S2230, matricula is always written here, even when empty.
                    writer.WriteElementString("matricula", item.matricula)
                    writer.WriteEndElement() ' ideVinculo


                    ' infoCessao () - Informações de cessão/exercicio em outro órgão
                    writer.WriteStartElement("infoCessao")

                    'iniCessao () - Inicio de cessão
                    If Not String.IsNullOrEmpty(DateToString(item.dtIniCessao)) Or Not String.IsNullOrEmpty(StringOrNothing(item.cnpjCess)) Or Not String.IsNullOrEmpty(StringOrNothing(item.respRemun)) Then
                        writer.WriteStartElement("iniCessao")
                        writer.WriteElementString("dtIniCessao", DateToString(item.dtIniCessao))
                        writer.WriteElementString("cnpjCess", StringOrNothing(item.cnpjCess))
                        writer.WriteElementString("respRemun", StringOrNothing(item.respRemun))
                        writer.WriteEndElement() ' iniCessao
                    End If

                    'fimCessao () - Fim do periodo de cessão

                    If Not String.IsNullOrEmpty(DateToString(item.dtTermCessao)) Then
                        writer.WriteStartElement("fimCessao")
                        writer.WriteElementString("dtTermCessao", DateToString(item.dtTermCessao))
                        writer.WriteEndElement() ' fimCessao
                    End If

                    writer.WriteEndElement() 'infoCessao

                    ' infoCessao was already ended above, so these two calls end evtCessao and
                    ' then the root.
                    writer.WriteEndElement() 'evtCessao
                    writer.WriteEndElement() 'eSocial
                    writer.Close()
                    writer.Dispose()
                End Using


                ' Returns Nothing for the whole batch; events already added to eventoList are removed.
                If Not New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                isFileLocked = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' Only a successful Envelopar adds the event and the record to the outputs; a
                ' False result drops the record without any message.
                If New Utils().Envelopar(s2231) Then
                    isFileLocked = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(s2231)
                    _listaS2231.Add(item)
                End If

            Next

            Return _listaS2231

        Catch ex As Exception
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            ' The message shows only ex.Message, and the dialog's result is ignored.
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S2231!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try

    End Function

    Enum Regime
        Celetista = 1
        Estatutario = 2
    End Enum
End Class
