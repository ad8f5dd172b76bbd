' Generates S3000 event-exclusion XML for records the caller obtains from GeraAux and passes back
' into Gera. Each record is written to the shared evento.xml, signed into eventoSigned.xml and
' enveloped, and successful events are appended to eventoList. The main form's progress bar
' advances one step per record. Unlike the record-based generators, every record always gets a
' freshly generated Id, with no user prompt. A signing failure or an exception rolls eventoList
' back to its size on entry and returns Nothing.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

Public Class S3000

    ''' <summary>
    ''' Opens and immediately closes the file. The result is True only when an IOException carries
    ''' 32 or 33 in the low 16 bits of its HRESULT; any other IOException, or a successful open,
    ''' gives False.
    ''' </summary>
    Public Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            Using fs As FileStream = File.Open(arquivo, FileMode.Open)
            End Using
        Catch ex As IOException
            ' Keeps the low word: &H80070020 And &HFFFF gives &H20, which is 32.
            Dim errorCode As Integer = Marshal.GetHRForException(ex) And ((1 << 16) - 1)

            Return errorCode = 32 OrElse errorCode = 33
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Passes the code, table and receipt list to S3000Business.RetornaDados and returns its list.
    ''' Any exception is swallowed and turned into Nothing, so callers must check for Nothing.
    ''' </summary>
    Public Function GeraAux(ByVal codigo As String, ByVal tabela As String, ByVal listaNumeroRecibo As List(Of PesquisaRecibo)) As List(Of S3000Mapping)
        Try
            Dim listagem As List(Of S3000Mapping) = New S3000Business().RetornaDados(codigo, tabela, listaNumeroRecibo)

            Return listagem
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function Gera(eventoList As List(Of Evento), s3000ListAux As List(Of S3000Mapping)) As List(Of S3000Mapping)
        ' Taken before the Try so both failure paths can trim eventoList back. If 5 events were
        ' present and 2 were added, RemoveRange(5, 2) runs. A Nothing list counts as 0.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try

            Dim s3000List As List(Of S3000Mapping) = s3000ListAux
            Dim Sequencia As Integer = 0

            PrincipalForm.BarraCarregamento.EditValue = 0
            ' Progress runs from 0 to the record count, advancing one step per loop pass. A
            ' Nothing s3000ListAux fails here, which the Catch turns into a message and Nothing.
            PrincipalForm.BarraCarregamento.Properties.Maximum = s3000List.Count

            For Each registro As S3000Mapping In s3000List
                Dim EventoLista As New Evento
                ' Every record gets a new Id, the CNPJ-based prefix plus the sequence padded to
                ' five digits, so the first is …00000. The Id is written back to the record for
                ' the caller.
                EventoLista.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & Sequencia.ToString.PadLeft(5, "0")
                registro.IdESocial = EventoLista.Id
                Sequencia = Sequencia + 1
                EventoLista.Nome = "S3000"
                registro.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                EventoLista.Descricao = "Exclusão de eventos"
                EventoLista.Grupo = New Utils().GetGrupo(EventoLista.Nome)
                EventoLista.Schema = "http://www.esocial.gov.br/schema/evt/evtExclusao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(EventoLista.Nome), [Shared].VersaoEsocial)
                EventoLista.XSD = Utils.eventoXml(EventoLista.Nome)
                EventoLista.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                Dim emUso As Boolean = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                Using oWriter As New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                    With oWriter
                        .Formatting = Formatting.Indented
                        .WriteStartDocument()
                        .WriteStartElement("eSocial")
                        .WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtExclusao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(EventoLista.Nome), [Shared].VersaoEsocial))
                        ' The event element is named after Utils.eventoXml for "S3000", the same
                        ' value kept in EventoLista.XSD.
                        .WriteStartElement(EventoLista.XSD)
                        .WriteAttributeString("Id", EventoLista.Id)

                        .WriteStartElement("ideEvento")
                        ' Here tpAmb comes from the record's own value, not from the shared
                        ' setting.
                        .WriteElementString("tpAmb", IntegerToString(registro.tpAmb))
                        .WriteElementString("procEmi", IntegerToString(registro.procEmi))
                        .WriteElementString("verProc", registro.verProc)
                        .WriteEndElement

                        .WriteStartElement("ideEmpregador")
                        .WriteElementString("tpInsc", IntegerToString(registro.tpInsc))
                        .WriteElementString("nrInsc", registro.nrInsc)
                        .WriteEndElement

                        .WriteStartElement("infoExclusao")
                        .WriteElementString("tpEvento", registro.tpEvento)
                        .WriteElementString("nrRecEvt", registro.nrRecEvt)
                        ' ideTrabalhador is written only when the record has a CPF.
                        If Not String.IsNullOrEmpty(registro.Cpf) Then
                            .WriteStartElement("ideTrabalhador")
                            .WriteElementString("cpfTrab", registro.Cpf)
                            .WriteEndElement
                        End If
                        ' ideFolhaPagto is written when either the text for indApuracao or perApur
                        ' is non-empty. Inside it, indApuracao is optional, while perApur is
                        ' always written, even as an empty element when only indApuracao has a
                        ' value.
                        If Not String.IsNullOrEmpty(IntegerToString(registro.indApuracao)) Or Not String.IsNullOrEmpty(registro.perApur) Then
                            .WriteStartElement("ideFolhaPagto")
                            If Not String.IsNullOrEmpty(IntegerToString(registro.indApuracao)) Then
                                .WriteElementString("indApuracao", IntegerToString(registro.indApuracao))
                            End If
                            .WriteElementString("perApur", registro.perApur)
                            .WriteEndElement
                        End If
                        .WriteEndElement
                        .WriteEndElement
                        .WriteEndElement
                        .WriteEndDocument()
                        .Close()
                    End With
                    oWriter.Dispose()
                End Using

                ' A signing failure returns Nothing, and events queued for earlier records are
                ' removed from eventoList.
                If Not New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                emUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' Only events that Envelopar accepts are added to eventoList; a rejected event
                ' still counts toward progress.
                If New Utils().Envelopar(EventoLista) Then
                    emUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                    eventoList.Add(EventoLista)
                End If
                ' Lets the form process pending messages so the progress bar repaints during a
                ' long batch.
                Windows.Forms.Application.DoEvents
                PrincipalForm.BarraCarregamento.EditValue += 1
            Next
            ' Returns the whole input list, including records whose envelope failed, each with its
            ' IdESocial and dataHora updated in place.
            Return s3000List
        Catch ex As Exception
            ' Removes only the events added by this call, then shows the exception text and
            ' returns Nothing.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S3000!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try
    End Function

End Class
