' Produces reinstatement XML events the same way: each row from S2298Business.RETORNA_DADOS gets
' an Id and is written to evento.xml. The file is signed into eventoSigned.xml and the event is
' passed to Utils.Envelopar; events that succeed are appended to the caller's list. All rows share
' those two file names, so each row is finished and signed before the next one overwrites it.
' ArquivoEmUso reports whether an exclusive open fails with a lock-type error code.
Imports System.Xml

Public Class S2298

    ''' <summary>
    ''' Returns True only when an exclusive open fails with an IOException whose HRESULT low word is
    ''' 32 or 33; a successful open or any other IOException returns False.
    ''' </summary>
    Public Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            Using fs As IO.Stream = IO.File.Open(arquivo, IO.FileMode.Open)
            End Using
        Catch ex As System.IO.IOException
            ' And-ing with 65535 strips the upper HRESULT bits, e.g. 0x80070020 leaves 32.
            Dim errorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(ex) And ((1 << 16) - 1)

            Return errorCode = 32 OrElse errorCode = 33
        End Try

        Return False
    End Function

    ''' <summary>
    ''' listaNumeroRecibo is passed unchanged to RETORNA_DADOS. Returns Nothing on a signing failure
    ''' or any exception; both remove the events this call added to eventoList.
    ''' </summary>
    Public Function Gera(ByVal eventoList As List(Of Evento), Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2298Mapping)

        ' Snapshot of the list size; rollback trims the list back to exactly this count.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim EventosEnviados As New List(Of S2298Mapping)
            Dim S2298MappingItems As List(Of S2298Mapping) = New S2298Business().RETORNA_DADOS(listaNumeroRecibo)
            Dim Evento As New Evento
            ' No starting value is assigned, so it begins at 0, and the fresh Ids in each call end
            ' 00000, 00001 and so on.
            Dim countID As Integer

            For Each itemS2298Mapping In S2298MappingItems
                Evento = New Evento
                Evento.Nome = "S2298"
                Evento.Descricao = "S-2298 - Reintegração"
                Evento.Grupo = New Utils().GetGrupo(Evento.Nome)
                Evento.Schema = "http://www.esocial.gov.br/schema/evt/evtReintegr/" & Utils.RetornaVersaoXSD(Utils.eventoXml(Evento.Nome), VersaoEsocial)
                Evento.XSD = Utils.eventoXml(Evento.Nome)
                Evento.IniValid = Ano & "-" & Mes.PadLeft(2, "0")
                Evento.FimValid = ""

                Dim Aberta As Boolean = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                Using newXml As New XmlTextWriter(CaminhoPastaXml & "\evento.xml", Nothing)
                    Dim isAlteracao As Boolean = False

                    ' An Id of "0" or Nothing builds a fresh Id; otherwise the user confirms
                    ' sending again under the stored Id, and answering No skips the row.
                    If itemS2298Mapping.IdESocial = "0" OrElse IsNothing(itemS2298Mapping.IdESocial) Then
                        Evento.Id = Utils.GetID(CNPJEmpregador, 8) & countID.ToString.PadLeft(5, "0")
                        countID += 1
                    Else
                        '----------------------------------------------------------------------------------------------------------------------
                        If Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & Ano & "-" & Mes & "?", "Evento S2206 já enviado", MsgBoxStyle.YesNo) = DialogResult.Yes Then
                            Evento.Id = itemS2298Mapping.IdESocial
                            isAlteracao = True
                        Else
                            Continue For
                        End If

                    End If

                    ' The mapping keeps the Id used in the XML, and the caller receives that Id in
                    ' the result.
                    itemS2298Mapping.IdESocial = Evento.Id

                    '------------------------------------------------------------------------------------
                    With newXml

                        .Formatting = Formatting.Indented
                        .WriteStartDocument()

                        .WriteStartElement("eSocial")
                        ' The root's default namespace equals the Evento.Schema set above.
                        .WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtReintegr/" & Utils.RetornaVersaoXSD(Utils.eventoXml(Evento.Nome), VersaoEsocial))
                        .WriteStartElement("evtReintegr")
                        .WriteAttributeString("Id", itemS2298Mapping.IdESocial)

                        .WriteStartElement("ideEvento")
                        .WriteElementString("indRetif", itemS2298Mapping.indRetif.IntegerToString)
                        ' nrRecibo is written only when present; under ideVinculo, cpfTrab comes
                        ' from the Cpf field and matricula is always written.
                        If Not String.IsNullOrEmpty(itemS2298Mapping.nrRecibo) Then .WriteElementString("nrRecibo", itemS2298Mapping.nrRecibo)
                        .WriteElementString("tpAmb", CInt(TipoAmbiente))
                        .WriteElementString("procEmi", itemS2298Mapping.procEmi.IntegerToString)
                        .WriteElementString("verProc", itemS2298Mapping.verProc)
                        .WriteEndElement() 'Fim Ideevento

                        .WriteStartElement("ideEmpregador")
                        .WriteElementString("tpInsc", itemS2298Mapping.tpInsc.IntegerToString)
                        .WriteElementString("nrInsc", itemS2298Mapping.nrInsc)
                        .WriteEndElement() 'Fim IdeEmpregador

                        .WriteStartElement("ideVinculo")
                        .WriteElementString("cpfTrab", itemS2298Mapping.Cpf)
                        .WriteElementString("matricula", itemS2298Mapping.matricula)
                        .WriteEndElement() 'fim idevinculo

                        .WriteStartElement("infoReintegr")
                        .WriteElementString("tpReint", itemS2298Mapping.tpReint.IntegerToString)
                        ' nrProcJud and nrLeiAnistia are each written only when their
                        ' StringOrNothing result is non-empty; the raw field value is what gets
                        ' written.
                        If Not String.IsNullOrEmpty(itemS2298Mapping.nrProcJud.StringOrNothing) Then .WriteElementString("nrProcJud", itemS2298Mapping.nrProcJud)
                        If Not String.IsNullOrEmpty(itemS2298Mapping.nrLeiAnistia.StringOrNothing) Then .WriteElementString("nrLeiAnistia", itemS2298Mapping.nrLeiAnistia)
                        .WriteElementString("dtEfetRetorno", itemS2298Mapping.dtEfetRetorno.DateToString)
                        .WriteElementString("dtEfeito", itemS2298Mapping.dtEfeito.DateToString)
                        .WriteEndElement() 'fim infoReintegr

                        .WriteEndElement() 'fim evtReintegr

                        .WriteEndElement() 'Fim eSocial

                        ' Closing here flushes evento.xml to disk before SignXmlFile2 reads it;
                        ' the Using block then disposes the writer again.
                        .Close()
                        .Dispose()
                    End With
                End Using
                '------------------------------------------------------------------------------------

                If Not New Utils().SignXmlFile2(CaminhoPastaXml & "\evento.xml", CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    ' A signing failure aborts the loop, trims eventoList back to qtdInicial and
                    ' drops EventosEnviados.
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                Aberta = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")

                ' Events that Envelopar rejects are left out without notice, and the loop moves on
                ' to the next row.
                If New Utils().Envelopar(Evento) Then
                    Aberta = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(Evento)
                    EventosEnviados.Add(itemS2298Mapping)
                End If
            Next

            Return EventosEnviados
        Catch ex As Exception
            ' Any exception rolls back the appended events and reports ex.Message before returning
            ' Nothing.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S2298!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try

    End Function

End Class
