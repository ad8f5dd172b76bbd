' Turns each S1210 payment record into one signed XML event. Gera writes a record to evento.xml in
' the configured XML folder, has it signed into eventoSigned.xml, and passes the matching Evento
' to Utils.Envelopar. Every record reuses those two files, so each record is written, signed and
' enveloped before the next one overwrites them. Records that envelope successfully have their
' events appended to the caller's eventoList and are returned; a signing failure or any exception
' removes this call's appended events again.
Imports System.IO
Imports System.Xml

Public Class S1210

    ''' <summary>
    ''' Reports whether another handle holds the file. File.Open with only a mode asks for
    ''' read/write access with no sharing, so any open handle elsewhere makes it fail. A missing
    ''' file or any other IOException gives False, and exceptions that are not IOException reach the
    ''' caller.
    ''' </summary>
    Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            Using File.Open(arquivo, FileMode.Open)
            End Using
        Catch exc As IOException
            ' The low 16 bits of the HRESULT hold the Win32 error code, e.g. 0x80070020 And &HFFFF
            ' = 32. Only 32 and 33 (sharing and lock violations) count as in use; 2, for a missing
            ' file, does not.
            Dim codigoErro As Integer = Runtime.InteropServices.Marshal.GetHRForException(exc) And &HFFFF
            Return codigoErro = 32 OrElse codigoErro = 33
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns only the records whose event was enveloped. Returns Nothing if signing fails or
    ''' anything throws. Both remove the events this call added to eventoList; an exception also
    ''' shows a message.
    ''' </summary>
    Function Gera(eventoList As List(Of Evento), Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S1210Mapping)

        ' Counts the caller's events on entry so both failure paths remove only this call's
        ' additions. Example: 3 events on entry and 2 added before a later failure give
        ' RemoveRange(3, 2), leaving the original 3. A Nothing list counts as 0.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim retorno As New List(Of S1210Mapping)

            Dim listaS1210 As List(Of S1210Mapping) = New S1210Business().RETORNA_DADOS(listaNumeroRecibo)

            ' The bar runs from 0 to the record count and advances once per record, whether the
            ' record is skipped or completed.
            PrincipalForm.BarraCarregamento.EditValue = 0
            PrincipalForm.BarraCarregamento.Properties.Maximum = listaS1210.Count
            Dim evento As New Evento
            ' Starts at 0 on every call, so new Ids in one call end in 00000, 00001 and so on, in
            ' record order; reused Ids do not consume a number.
            Dim sequencia As Integer

            For Each item In listaS1210

                ' A fresh Evento per record, because each one added to eventoList must stay a
                ' separate object.
                evento = New Evento
                evento.Nome = "S1210"
                item.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                evento.Descricao = "Pagamentos de Rendimentos do Trabalho"
                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtPgtos/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                ' Mes is zero-padded, so a Mes of "3" gives an IniValid ending in "-03".
                evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                evento.FimValid = ""
                Dim arquivoOcupado As Boolean = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                ' Creating the writer creates or truncates evento.xml, and a Nothing encoding
                ' gives UTF-8. Leaving the Using, Continue For included, disposes the writer and
                ' releases the file.
                Using writer As XmlTextWriter = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                    Dim alterado As Boolean = False
                    ' An Id of "0" or Nothing marks a record never sent. VB string equality treats
                    ' Nothing as empty, so the first test does not throw.
                    If (item.IdESocial = "0" OrElse IsNothing(item.IdESocial)) Then
                        ' GetID's result for the employer's CNPJ plus sequencia padded to five
                        ' digits, e.g. 7 becomes "00007".
                        evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & sequencia.ToString.PadLeft(5, "0")
                        sequencia += 1
                    Else
                        ' Asks before resending an already sent record. Yes keeps its Id; No skips
                        ' it, so nothing is signed, enveloped or returned for it.
                        If (Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S1210 já enviado", vbYesNo) = DialogResult.Yes) Then
                            evento.Id = item.IdESocial
                            alterado = True
                        Else
                            PrincipalForm.BarraCarregamento.EditValue += 1
                            Continue For
                        End If
                    End If
                    ' Writing the chosen Id back lets the Id attribute below read it and makes the
                    ' returned record carry it.
                    item.IdESocial = evento.Id
                    writer.Formatting = Formatting.Indented

                    'INICIO DO XML
                    writer.WriteStartDocument()
                    'START TAG OF THE FIRST ROOT NODE
                    writer.WriteStartElement("eSocial")
                    ' Uses the same namespace expression as evento.Schema, so the two must change
                    ' together.
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtPgtos/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))

                    'TAG COMPLEMENTAR
                    writer.WriteStartElement("evtPgtos")
                    writer.WriteAttributeString("Id", item.IdESocial)

                    writer.WriteStartElement("ideEvento")
                    ' Only nrRecibo and indGuia are optional, each omitted when its string is
                    ' empty. tpAmb comes from the record itself.
                    writer.WriteElementString("indRetif", item.indRetif.IntegerToString)
                    If Not String.IsNullOrEmpty(item.nrRecibo) Then
                        writer.WriteElementString("nrRecibo", item.nrRecibo)
                    End If
                    writer.WriteElementString("perApur", item.perApur)
                    If Not String.IsNullOrEmpty(item.indGuia.IntegerToString) Then
                        writer.WriteElementString("indGuia", item.indGuia.IntegerToString)
                    End If
                    writer.WriteElementString("tpAmb", item.tpAmb.IntegerToString)
                    writer.WriteElementString("procEmi", item.procEmi.IntegerToString)
                    writer.WriteElementString("verProc", item.verProc)
                    writer.WriteEndElement()

                    writer.WriteStartElement("ideEmpregador")
                writer.WriteElementString("tpInsc", item.tpInsc.IntegerToString)
                writer.WriteElementString("nrInsc", item.nrInsc)
                writer.WriteEndElement()
                    writer.WriteStartElement("ideBenef")
                    writer.WriteElementString("cpfBenef", item.Cpf)

                    ' One infoPgto per payment. listaInfoPgto must not be Nothing; iterating a
                    ' Nothing list throws and ends in the Catch.
                    For Each InfoPgto In item.listaInfoPgto
                    writer.WriteStartElement("infoPgto")
                    writer.WriteElementString("dtPgto", InfoPgto.dtPgto.DateToString)
                    writer.WriteElementString("tpPgto", InfoPgto.tpPgto.IntegerToString)
                    writer.WriteElementString("perRef", InfoPgto.perRef)
                    writer.WriteElementString("ideDmDev", InfoPgto.ideDmDev)
                    writer.WriteElementString("vrLiq", InfoPgto.vrLiq.DecimalToString)
                    writer.WriteEndElement()
                    Next

                    ' infoIRComplem is written only when infoIRCR has at least one entry.
                    ' planSaude sits inside that test, so it is dropped when infoIRCR is absent or
                    ' empty.
                    If Not IsNothing(item.infoIRComplem) Then
                        If Not IsNothing(item.infoIRComplem.infoIRCR) Then
                            If item.infoIRComplem.infoIRCR.Count > 0 Then
                                writer.WriteStartElement("infoIRComplem")
                                ' Makes the record's penAlim entries go into the first infoIRCR
                                ' only. Example: two infoIRCR and three penAlim entries put all
                                ' three penAlim in the first infoIRCR and none in the second.
                                Dim primeiroIRCR As Boolean = True
                                For Each info In item.infoIRComplem.infoIRCR
                                    writer.WriteStartElement("infoIRCR")
                                    writer.WriteElementString("tpCR", info.tpCR.StringOrNothing)
                                    If Not IsNothing(info.dedDepen) Then
                                        If info.dedDepen.Count > 0 Then
                                            For Each dedDepen In info.dedDepen
                                                writer.WriteStartElement("dedDepen")
                                                writer.WriteElementString("tpRend", dedDepen.tpRend.IntegerToString)
                                                writer.WriteElementString("cpfDep", dedDepen.cpfDep.StringOrNothing)
                                                writer.WriteElementString("vlrDedDep", dedDepen.vlrDedDep.DecimalToString)
                                                writer.WriteEndElement()
                                            Next
                                        End If
                                    End If
                                    If Not IsNothing(item.infoIRComplem.penAlim) AndAlso primeiroIRCR Then
                                        If item.infoIRComplem.penAlim.Count > 0 Then
                                            For Each penAlim In item.infoIRComplem.penAlim
                                                writer.WriteStartElement("penAlim")
                                                writer.WriteElementString("tpRend", penAlim.tpRend.IntegerToString)
                                                writer.WriteElementString("cpfDep", penAlim.cpfDep.StringOrNothing)
                                                writer.WriteElementString("vlrDedPenAlim", penAlim.vlrDedPenAlim.DecimalToString)
                                                writer.WriteEndElement()
                                            Next
                                        End If
                                    End If
                                    writer.WriteEndElement()
                                    primeiroIRCR = False
                                Next
                                ' planSaude follows all infoIRCR elements, still inside
                                ' infoIRComplem. Each plan lists its own infoDepSau dependents.
                                If Not IsNothing(item.infoIRComplem.planSaude) Then
                                    If item.infoIRComplem.planSaude.Count > 0 Then
                                        For Each planSaude In item.infoIRComplem.planSaude
                                            writer.WriteStartElement("planSaude")
                                            writer.WriteElementString("cnpjOper", planSaude.cnpjOper)
                                            If Not String.IsNullOrEmpty(planSaude.regANS.StringOrNothing) Then
                                                writer.WriteElementString("regANS", planSaude.regANS.StringOrNothing)
                                            End If
                                            writer.WriteElementString("vlrSaudeTit", planSaude.vlrSaudeTit.DecimalToString)
                                            If Not IsNothing(planSaude.infoDepSau) Then
                                                If planSaude.infoDepSau.Count > 0 Then
                                                    For Each infoDepSau In planSaude.infoDepSau
                                                        writer.WriteStartElement("infoDepSau")
                                                        writer.WriteElementString("cpfDep", infoDepSau.cpfDep.StringOrNothing)
                                                        writer.WriteElementString("vlrSaudeDep", infoDepSau.vlrSaudeDep.DecimalToString)

                                                        writer.WriteEndElement()
                                                    Next
                                                End If
                                            End If
                                            writer.WriteEndElement()
                                        Next
                                    End If
                                End If
                                writer.WriteEndElement()
                            End If
                        End If

                    End If

                    ' These three calls close ideBenef, evtPgtos and eSocial in turn.
                    writer.WriteEndElement()

                    'END TAG OF THE FIRST ROOT NODE
                    writer.WriteEndElement()

                    'END OF THE XML
                    writer.WriteEndElement()

                    ' evento.xml must be complete and released here, because signing reads it
                    ' right after the Using block.
                    writer.Close()
                    writer.Dispose()
                End Using

                Dim assinado As Boolean = New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)
                ' Returning here drops retorno for earlier records and removes their events from
                ' eventoList.
                If Not assinado Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If
                arquivoOcupado = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                ' Only when this returns True does the event join eventoList and the record join
                ' retorno. On False the record is dropped and the loop moves on.
                If New Utils().Envelopar(evento) Then
                    arquivoOcupado = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(evento)
                    retorno.Add(item)
                End If
                ' Lets the form handle pending messages so the bar repaints between records.
                Application.DoEvents()
                PrincipalForm.BarraCarregamento.EditValue += 1
            Next

            ' An empty list means nothing was enveloped, which differs from the Nothing that
            ' signals failure.
            Return retorno

        Catch ex As Exception
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            ' The caller gets Nothing whichever button is pressed.
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S1210!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try
    End Function
End Class
