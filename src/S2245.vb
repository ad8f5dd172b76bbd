' Builds evtTreiCap event XML for each record that S2245Business returns, then signs it and wraps
' it with Envelopar. Gera assigns or reuses each record's ID, writes evento.xml with
' XmlTextWriter, signs it into eventoSigned.xml, and keeps the record and its Evento once
' Envelopar succeeds. Both files sit under [Shared].CaminhoPastaXml and are overwritten for every
' record, so one record must be signed and enveloped before the next one is written. ArquivoEmUso
' probes evento.xml for a lock between these steps.
Imports System.Xml
Public Class S2245

    ''' <summary>
    ''' Returns True only when opening the file throws an IOException whose HRESULT low word is 32
    ''' or 33. A successful open, or an IOException with any other code, returns False. Exceptions
    ''' of other types reach the caller.
    ''' </summary>
    Public Function ArquivoEmUso(arquivo As String) As Boolean
        Try
            'verifica se o arquivo está em uso
            Using System.IO.File.Open(arquivo, IO.FileMode.Open)
            End Using
        Catch ex As IO.IOException
            ' Masking with (1 << 16) - 1 = 65535 keeps the low 16 bits: an HRESULT of &H80070020
            ' leaves &H20 = 32, so the method returns True.
            Dim errorCode As Integer = System.Runtime.InteropServices.Marshal.GetHRForException(ex) And ((1 << 16) - 1)
            Return errorCode = 32 OrElse errorCode = 33
        End Try
        Return False
    End Function

    Public Function Gera(eventoList As List(Of Evento), Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2245Mapping)
        ' Records how many events the caller already had, so the rollback removes only what this
        ' call appended. A Nothing list counts as 0.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim dadosLista As New List(Of S2245Mapping)
            Dim dados = New S2245Business().Get()

            Dim evento As New Evento
            ' MaxID is read once. The counter then grows by one only for records that need a new
            ' ID, so each new ID in this run gets a different five-digit suffix.
            Dim maxId As Integer = New S2245Business().MaxID()
            For Each item In dados
                evento = New Evento
                evento.Nome = "S2245"
                ' Stamps the record itself with the current local time in yyyy-MM-dd HH:mm:ss
                ' form.
                item.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                evento.Descricao = "Treinamentos, Capacitações, Exercícios Simulados e Outras Anotações"
                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTreiCap/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                ' Validity start is year-month with the month zero-padded, so Mes "7" ends in -07.
                ' FimValid stays empty.
                evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                evento.FimValid = ""

                ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                ' Creating the writer creates or truncates evento.xml, so the previous record's
                ' file is gone from here on. A Nothing encoding makes the writer use UTF-8.
                Using tw = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                    Dim confirmaModificacao = False
                    ' In VB, comparing Nothing with "0" treats Nothing as an empty string, so the
                    ' first test is False rather than throwing. IsNothing then catches a missing
                    ' ID.
                    If (item.IdESocial = "0") OrElse IsNothing(item.IdESocial) Then
                        ' A new ID is the GetID prefix followed by maxId padded to five digits.
                        ' For example, maxId 42 gives suffix 00042, and the next new record gets
                        ' 00043.
                        evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & maxId.ToString().PadLeft(5, "0")
                        maxId = maxId + 1
                    Else
                        'PERGUNTA SE QUER FAZER UMA RETIFICAÇÃO MODIFICAÇÃO OU ENVIA UMA NOVA REQUISIÇÃO DE CADASTRO 
                        Dim retorno = Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S2206 já enviado", MsgBoxStyle.YesNo)
                        If retorno = DialogResult.Yes Then
                            evento.Id = item.IdESocial
                            confirmaModificacao = True
                        Else
                            ' Declining skips the record. Leaving the Using block disposes the
                            ' writer, nothing is signed, and the record is not returned.
                            Continue For
                        End If
                    End If
                    ' Writes the chosen ID back into the record, so the returned records carry the
                    ' ID that went into the XML.
                    item.IdESocial = evento.Id

                    tw.Formatting = Formatting.Indented
                    tw.WriteStartDocument()
                    tw.WriteStartElement("eSocial")
                    ' Sets the default namespace to the same URI that is stored in evento.Schema.
                    tw.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtTreiCap/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))
                    tw.WriteStartElement("evtTreiCap")
                    tw.WriteAttributeString("Id", item.IdESocial)
                    tw.WriteStartElement("ideEvento")
                    tw.WriteElementString("indRetif", ExtendedMethods.IntegerToString(item.indRetif))
                    If Not String.IsNullOrEmpty(item.nrRecibo) Then
                        tw.WriteElementString("nrRecibo", item.nrRecibo)
                    End If
                    tw.WriteElementString("tpAmb", [Shared].TipoAmbiente)
                    tw.WriteElementString("procEmi", ExtendedMethods.IntegerToString(item.procEmi))
                    tw.WriteElementString("verProc", item.verProc)
                    tw.WriteEndElement()
                    tw.WriteStartElement("ideEmpregador")
                    tw.WriteElementString("tpInsc", ExtendedMethods.IntegerToString(item.tpInsc))
                    tw.WriteElementString("nrInsc", item.nrInsc)
                    tw.WriteEndElement()
                    tw.WriteStartElement("ideVinculo")
                    tw.WriteElementString("cpfTrab", item.cpfTrab)
                    If Not String.IsNullOrEmpty(item.nisTrab) Then
                        tw.WriteElementString("nisTrab", item.nisTrab)
                    End If
                    If Not String.IsNullOrEmpty(item.matricula) Then
                        tw.WriteElementString("matricula", item.matricula)
                    End If
                    'Caso o empregado possua mais de um vínculo, informar o código da categoria a que se refere o ASO.
                    'Para obrigatoriedade: Vigência a partir da competência 07/2016 de acordo com a versão de leiaute vigente estabelecida na tabela de "Períodos de Implementação".
                    If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(item.codCateg)) Then
                        tw.WriteElementString("codCateg", ExtendedMethods.IntegerToString(item.codCateg))
                    End If
                    tw.WriteEndElement()
                    tw.WriteStartElement("treiCap")
                    'Preencher com o código correspondente ao treinamento realizado.
                    tw.WriteElementString("codTreiCap", item.codTreiCap)
                    'Detalhamento do treinamento realizado, em situação que o software que gera o Evento julgue conveniente. Sem validação. 
                    'Não utilizar para fins de classificação do treinamento ou capacitação. Utilizar, neste caso, a tabela própria de classificação interna do empregador.
                    If Not String.IsNullOrEmpty(item.obsTreiCap) Then
                        tw.WriteElementString("obsTreiCap", item.obsTreiCap)
                    End If
                    ' The group opens when at least one of the four converted strings is
                    ' non-empty. All four elements are then written, so an empty string yields an
                    ' empty element.
                    If Not String.IsNullOrEmpty(ExtendedMethods.DateToString(item.dtTreiCap)) Or Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(item.durTreiCap)) Or Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(item.modTreiCap)) Or Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(item.tpTreiCap)) Then
                        tw.WriteStartElement("infoComplem")
                        'Data de realização da capacitação ou do treinamento.
                        tw.WriteElementString("dtTreiCap", ExtendedMethods.DateToString(item.dtTreiCap))
                        'Duração do treinamento em hora-aula. 
                        tw.WriteElementString("durTreiCap", ExtendedMethods.IntegerToString(item.durTreiCap))
                        'Modalidade do treinamento ou da capacitação.
                        tw.WriteElementString("modTreiCap", ExtendedMethods.IntegerToString(item.modTreiCap))
                        'Tipo de treinamento ou capacitação realizada.
                        tw.WriteElementString("tpTreiCap", ExtendedMethods.IntegerToString(item.tpTreiCap))

                        'Instrutor, profissional de SST ou médico que ministrou o treinamento, curso ou capacitação.
                        For Each ideProfResp In item.listaIdeProfResp
                            tw.WriteStartElement("ideProfResp")

                            ' cpfProf is written only when nacProf is 1. nacProf itself is always
                            ' written below.
                            If ideProfResp.nacProf = 1 Then
                                tw.WriteElementString("cpfProf", ideProfResp.cpfProf)
                            End If
                            tw.WriteElementString("nmProf", ideProfResp.nmProf)
                            tw.WriteElementString("tpProf", ExtendedMethods.IntegerToString(ideProfResp.tpProf))
                            tw.WriteElementString("formProf", ideProfResp.formProf)
                            tw.WriteElementString("codCBO", ideProfResp.codCBO)
                            tw.WriteElementString("nacProf", ExtendedMethods.IntegerToString(ideProfResp.nacProf))
                            tw.WriteEndElement()
                        Next
                        tw.WriteEndElement()
                    End If
                    ' These close treiCap, evtTreiCap and eSocial in that order. WriteEndElement
                    ' closes the innermost open element, so the count must match the elements
                    ' opened above.
                    tw.WriteEndElement()
                    tw.WriteEndElement()
                    tw.WriteEndElement()
                    ' Flushes and releases evento.xml before SignXmlFile2 reads it.
                    tw.Close()
                    tw.Dispose()
                End Using

                ' A False result aborts the whole run. Records collected so far are discarded, and
                ' the events this call appended are removed.
                Dim assinouEvento = New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)
                If Not assinouEvento Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' The event and record are kept only when Envelopar succeeds. A False result drops
                ' just this record and the loop goes on. If eventoList is Nothing, Add throws, and
                ' the Catch below returns Nothing.
                Dim ok = New Utils().Envelopar(evento)
                If ok Then
                    ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(evento)
                    dadosLista.Add(item)
                End If
            Next

            ' Records keep the order in which S2245Business returned them, minus those that were
            ' declined or failed to envelope.
            Return dadosLista
        Catch ex As Exception
            ' Errors show a message, remove the events this call added to eventoList and return
            ' Nothing.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S2245!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try
    End Function
End Class
