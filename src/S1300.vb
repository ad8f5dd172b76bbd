' Generates evtContrSindPatr eSocial events, one per record from S1300Business.Get, each listing
' its contribSind entries. It returns the records that passed Utils.SignXmlFile2 and
' Utils.Envelopar. Gera numbers new events from S1300Business.MaxID and writes each event to
' evento.xml relative to the current directory. It passes that file with eventoSigned.xml and the
' shared certificate to the signer, then calls Envelopar and, on success, appends the Evento to
' the caller's list. ArquivoEmUso, which relies on this System.IO import, tests a file for sharing
' or lock conflicts. Every record reuses the same two file names, so one record's write and sign
' steps complete before the next overwrites them.
Imports System.IO

Public Class S1300

    ''' <summary>
    ''' The open requests read/write access with no sharing, so another open handle makes it fail.
    ''' Codes 32 and 33 map to True, and every other IOException caught maps to False.
    ''' </summary>
    Public Function ArquivoEmUso(arquivo As String) As Boolean
        ArquivoEmUso = False


        Try
            Using File.Open(arquivo, FileMode.Open)
            End Using
        Catch ioex As IOException
            ' An HRESULT of &H80070021 masked with &HFFFF leaves &H21, which is 33.
            Dim errorCode As Integer = System.Runtime.InteropServices.Marshal.GetHRForException(ioex) And &HFFFF
            ' 32 = The process cannot access the file because it is being used by another process.
            ' 33 = The process cannot access the file because another process has locked a portion of the file.
            ' The process cannot access the file 'Filename' because it is being used by another process.
            ArquivoEmUso = (errorCode = 32 OrElse errorCode = 33)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Builds, signs and packages one S1300 per record and returns those that were packaged.
    ''' Returns Nothing on a signing failure or any exception; both remove the events this call
    ''' added to eventoList, and an exception also shows a message.
    ''' </summary>
    Public Function Gera(eventoList As List(Of Evento)) As List(Of S1300Mapping)
        ' Entry count used by both rollback paths; no events have been added yet when it is read.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim result As List(Of S1300Mapping) = New List(Of S1300Mapping)()
            Dim mappingList As List(Of S1300Mapping) = (New S1300Business).Get()
            Dim eventoAtual As Evento = New Evento()
            ' CInt throws on a MaxID value it cannot convert, and the Catch below handles that.
            Dim Identificador As Int32 = CInt((New S1300Business).MaxID())

            For Each entity In mappingList
                eventoAtual = New Evento()
                eventoAtual.Nome = "S1300"
                eventoAtual.Descricao = "Contribuição Sindical Patronal"
                eventoAtual.Grupo = (New Utils).GetGrupo(eventoAtual.Nome)
                eventoAtual.Schema = "http://www.esocial.gov.br/schema/evt/evtContrSindPatr/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoAtual.Nome), [Shared].VersaoEsocial)

                eventoAtual.XSD = Utils.eventoXml(eventoAtual.Nome)
                eventoAtual.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                eventoAtual.FimValid = ""
                ArquivoEmUso("evento.xml")
                Using writer = New System.Xml.XmlTextWriter("evento.xml", Nothing)

                    Dim AlterandoEvento As Boolean = False

                    ' Nothing or "0" means not yet sent. Any other IdESocial, even an empty
                    ' string, leads to the prompt.
                    If entity.IdESocial = "0" OrElse IsNothing(entity.IdESocial) Then
                        'we give the event an Id since it doesn't exist yet!
                        eventoAtual.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & Identificador.ToString().PadLeft(5, "0")
                        ' Incremented only on this branch, so resent events consume no numbers:
                        ' with a seed of 40, the first two new records get "00040" and "00041".
                        Identificador += 1
                    Else

                        If Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S1300 já enviado", MsgBoxStyle.YesNo) = DialogResult.Yes Then
                            eventoAtual.Id = entity.IdESocial
                            AlterandoEvento = True
                        Else
                            ' Skipping after the writer opened leaves this record unsigned and out
                            ' of result; the Using block still closes the writer.
                            Continue For
                        End If
                    End If

                    ' Stored on the record so the returned mapping and the Id attribute below
                    ' agree.
                    entity.IdESocial = eventoAtual.Id

                    writer.Formatting = System.Xml.Formatting.Indented
                    writer.WriteStartDocument()
                    writer.WriteStartElement("eSocial")
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtContrSindPatr/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoAtual.Nome), [Shared].VersaoEsocial))

                    writer.WriteStartElement("evtContrSindPatr")
                    writer.WriteAttributeString("Id", entity.IdESocial)

                    writer.WriteStartElement("ideEvento") 'ideEvento
                    ' indRetif comes first, then nrRecibo only when non-empty, then the remaining
                    ' ideEvento fields in fixed order.
                    writer.WriteElementString("indRetif", entity.indRetif.IntegerToString())

                    If Not String.IsNullOrEmpty(entity.nrRecibo) Then
                        writer.WriteElementString("nrRecibo", entity.nrRecibo)
                    End If

                    writer.WriteElementString("indApuracao", entity.indApuracao.IntegerToString())
                    writer.WriteElementString("perApur", entity.perApur)
                    writer.WriteElementString("tpAmb", entity.tpAmb.IntegerToString())
                    writer.WriteElementString("procEmi", entity.procEmi.IntegerToString())
                    writer.WriteElementString("verProc", entity.verProc)
                    writer.WriteEndElement() 'ideEvento

                    writer.WriteStartElement("ideEmpregador") 'ideEmpregador
                    writer.WriteElementString("tpInsc", entity.tpInsc.IntegerToString())
                    writer.WriteElementString("nrInsc", entity.nrInsc)
                    writer.WriteEndElement() 'ideEmpregador

                    ' Writes one contribSind per list item, in list order. An empty list writes
                    ' none, while a Nothing list throws in For Each and is handled by the Catch.
                    For Each item In entity.listaContribSind
                        writer.WriteStartElement("contribSind")
                        writer.WriteElementString("cnpjSindic", item.cnpjSindic)
                        writer.WriteElementString("tpContribSind", item.tpContribSind.IntegerToString())
                        writer.WriteElementString("vlrContribSind", item.vlrContribSind.DecimalToString())
                        writer.WriteEndElement() 'contribSind
                    Next

                    ' Both end calls run before Using ends, so evento.xml is complete when passed
                    ' to SignXmlFile2.
                    writer.WriteEndElement() 'evtContrSindPatr
                    writer.WriteEndElement() 'eSocial
                    writer.Close()
                    writer.Dispose()
                End Using

                ' Nothing here also discards records packaged earlier in this loop.
                If Not (New Utils).SignXmlFile2("evento.xml", "eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                ArquivoEmUso("evento.xml")
                ' Records rejected by Envelopar are skipped without ending the loop and never
                ' reach eventoList.
                If (New Utils).Envelopar(eventoAtual) Then
                    ArquivoEmUso("evento.xml")
                    eventoList.Add(eventoAtual)
                    result.Add(entity)
                End If

            Next

            Return result
        Catch ex As Exception
            ' Trims the list to its entry count, for example from 7 back to 5 after two events
            ' were added, then shows the error message.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S1300!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try
    End Function

End Class
