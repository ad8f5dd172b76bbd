' Turns each S5001Mapping row passed in into an evtBasesTrab XML event that is signed, enveloped
' and handed back to the caller. Gera fills an Evento header for each row and writes the XML body
' into evento.xml under Shared.CaminhoPastaXml. Utils.SignXmlFile2 then signs it into
' eventoSigned.xml, and Utils.Envelopar(evt) is called next. Every row reuses the same two files,
' so each row must be fully written, signed and enveloped before the next iteration overwrites
' them. A row is added to eventoList and to the returned list only after Envelopar succeeds. A
' signing failure or any exception makes Gera return Nothing.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Xml.Serialization
Imports Dapper

Public Class S5001

    ''' <summary>
    ''' Opens the file and closes it at once to probe whether it can be opened. The result is True
    ''' only when the open throws an IOException whose HRESULT, masked to its low 16 bits, equals 32
    ''' or 33. Any other IOException, or a successful open, gives False, and exceptions that are not
    ''' IOException propagate to the caller.
    ''' </summary>
    Public Function ArquivoEmUso(arquivo As String) As Boolean
        Try
            Using stream As FileStream = File.Open(arquivo, FileMode.Open)
            End Using
        Catch ex As IOException
            Dim errorCode As Integer = Marshal.GetHRForException(ex) And &HFFFF
            Return errorCode = 32 OrElse errorCode = 33
        End Try

        Return False
    End Function

    ''' <summary>
    ''' eventoList is appended to in place, and s5001ListAux is used directly, so each row's
    ''' IdESocial is overwritten on the caller's own objects. The result holds only the rows whose
    ''' event was enveloped, in input order.
    ''' </summary>
    Public Function Gera(eventoList As List(Of Evento), s5001ListAux As List(Of S5001Mapping)) As List(Of S5001Mapping)
        Try
            Dim mapping As New List(Of S5001Mapping)

            Dim s5001List As List(Of S5001Mapping) = s5001ListAux

            Dim evt As New Evento
            ' i counts only newly generated Ids and restarts at 0 on every call. For example, with
            ' three rows where only the second already has an Id, the first and third rows get the
            ' suffixes 00000 and 00001.
            Dim i As Integer = 0
            For Each s5001 As S5001Mapping In s5001List

                evt = New Evento

                evt.Nome = "S5001"
                evt.Descricao = "Informações das contribuições sociais por trabalhador"
                evt.Grupo = New Utils().GetGrupo(evt.Nome)
                ' The schema namespace is the fixed evtBasesTrab URL followed by the version that
                ' Utils.RetornaVersaoXSD picks for this event's XSD and Shared.VersaoEsocial. The
                ' same expression is rebuilt for the xmlns attribute below, so the two must be
                ' changed together.
                evt.Schema = "http://www.esocial.gov.br/schema/evt/evtBasesTrab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evt.Nome), [Shared].VersaoEsocial)
                evt.XSD = Utils.eventoXml(evt.Nome)

                ' IniValid is Shared.Ano, a hyphen, and Shared.Mes left-padded to two characters.
                ' For example, Mes "3" gives Ano & "-03", while "11" stays as it is.
                evt.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                evt.FimValid = ""

                Dim ret As Boolean = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                ' With a Nothing encoding, XmlTextWriter writes UTF-8 and recreates evento.xml,
                ' replacing whatever the previous row left there.
                Using writer As XmlTextWriter = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)

                    Dim retificacao As Boolean = False

                    ' VB string comparison treats Nothing as an empty string, so the "0" test does
                    ' not throw when IdESocial is Nothing. Both "0" and Nothing mark a row that
                    ' has no Id yet.
                    If s5001.IdESocial = "0" OrElse IsNothing(s5001.IdESocial) Then
                        ' A new Id is the Utils.GetID result for Shared.CNPJEmpregador followed by
                        ' i padded to five digits. For example, i = 7 appends "00007".
                        evt.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & i.ToString.PadLeft(5, "0")
                        i += 1
                    Else
                        ' A row that already has an Id goes to the user as a Yes/No question. Yes
                        ' reuses the stored Id. No skips the row: Continue For leaves the Using
                        ' block, so the row is never signed, enveloped or returned.
                        If Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S5001 já enviado", vbYesNo) = Windows.Forms.DialogResult.Yes Then
                            evt.Id = s5001.IdESocial
                            retificacao = True
                        Else
                            Continue For
                        End If
                    End If

                    ' The chosen Id is written back to the row, so the Id attribute and the
                    ' returned mapping both carry it.
                    s5001.IdESocial = evt.Id

                    writer.Formatting = Formatting.Indented
                    writer.WriteStartDocument()
                    ' Elements are written in a fixed order and each start element is paired with
                    ' a later WriteEndElement. The order is: eSocial, then evtBasesTrab, then
                    ' ideEvento, ideEmpregador, ideTrabalhador, any infoCpCalc elements and an
                    ' optional infoCp.
                    writer.WriteStartElement("eSocial")
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtBasesTrab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evt.Nome), [Shared].VersaoEsocial))
                    writer.WriteStartElement("evtBasesTrab")
                    writer.WriteAttributeString("Id", s5001.IdESocial)
                    writer.WriteStartElement("ideEvento")
                    writer.WriteElementString("nrRecArqBase", StringOrNothing(s5001.nrRecArqBase))
                    writer.WriteElementString("indApuracao", IntegerToString(s5001.indApuracao))
                    writer.WriteElementString("perApur", s5001.perApur)
                    writer.WriteEndElement()
                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", IntegerToString(s5001.tpInsc))
                    writer.WriteElementString("nrInsc", StringOrNothing(s5001.nrInsc))
                    writer.WriteEndElement()
                    writer.WriteStartElement("ideTrabalhador")
                    writer.WriteElementString("cpfTrab", s5001.Cpf)

                    ' infoCompl opens when any succession field yields text or either list is not
                    ' Nothing. A list that exists but is empty still produces an empty infoCompl
                    ' element.
                    If Not String.IsNullOrEmpty(IntegerToString(s5001.tpInsc_sucessaoVinc)) Or
                            Not String.IsNullOrEmpty(s5001.nrInsc_sucessaoVinc) Or
                              Not String.IsNullOrEmpty(s5001.matricAnt) Or
                                Not String.IsNullOrEmpty(DateToString(s5001.dtAdm)) Or
                                   Not IsNothing(s5001.listainfoInterm) Or
                                   Not IsNothing(s5001.listaInfoComplCont) Then

                        writer.WriteStartElement("infoCompl")

                        ' sucessaoVinc is written when any of its four sources has text. Inside
                        ' it, tpInsc, nrInsc and dtAdm are always written, even if empty, and only
                        ' matricAnt is optional.
                        If Not String.IsNullOrEmpty(IntegerToString(s5001.tpInsc_sucessaoVinc)) Or
                           Not String.IsNullOrEmpty(s5001.nrInsc_sucessaoVinc) Or
                               Not String.IsNullOrEmpty(s5001.matricAnt) Or
                               Not String.IsNullOrEmpty(DateToString(s5001.dtAdm)) Then
                            writer.WriteStartElement("sucessaoVinc")
                            writer.WriteElementString("tpInsc", IntegerToString(s5001.tpInsc_sucessaoVinc))
                            writer.WriteElementString("nrInsc", s5001.nrInsc_sucessaoVinc)
                            If Not String.IsNullOrEmpty(s5001.matricAnt) Then
                                writer.WriteElementString("matricAnt", s5001.matricAnt)
                            End If

                            writer.WriteElementString("dtAdm", DateToString(s5001.dtAdm))

                            writer.WriteEndElement()
                        End If

                        If Not IsNothing(s5001.listainfoInterm) Then

                            For Each infoInterm As S5001InfoInterm In s5001.listainfoInterm
                                writer.WriteStartElement("infoInterm")
                                writer.WriteElementString("dia", IntegerToString(infoInterm.dia))
                                writer.WriteEndElement()
                            Next

                        End If

                        If Not IsNothing(s5001.listaInfoComplCont) Then
                            For Each infoComplCont As S5001InfoComplCont In s5001.listaInfoComplCont
                                writer.WriteStartElement("infoComplCont")
                                writer.WriteElementString("codCBO", infoComplCont.codCBO)
                                ' natAtividade and qtdDiasTrab are converted with CType to Integer
                                ' and then CStr instead of IntegerToString, so they follow VB's
                                ' own conversion rules.
                                writer.WriteElementString("natAtividade", CStr(CType(infoComplCont.natAtividade, Integer)))
                                writer.WriteElementString("qtdDiasTrab", CStr(CType(infoComplCont.qtdDiasTrab, Integer)))
                                writer.WriteEndElement()
                            Next
                        End If
                        ' Closes infoCompl. This line is reached only on the branch that opened
                        ' it.
                        writer.WriteEndElement()
                    End If

                    ' procJudTrab goes after infoCompl closes, as a sibling under
                    ' ideTrabalhador. It is written whether or not infoCompl was.
                    If Not IsNothing(s5001.listaProcJudTrab) Then
                        For Each procJudTrab As S5001ProcJudTrab In s5001.listaProcJudTrab
                            writer.WriteStartElement("procJudTrab")
                            writer.WriteElementString("nrProcJud", procJudTrab.nrProcJud)
                            writer.WriteElementString("codSusp", IntegerToString(CType(procJudTrab.codSusp, Integer)))
                            writer.WriteEndElement()
                        Next
                    End If

                    ' Closes ideTrabalhador, after infoCompl and any procJudTrab children.
                    writer.WriteEndElement()


                    ' Each infoCpCalc item becomes its own element directly under evtBasesTrab,
                    ' with no wrapping element.
                    If Not IsNothing(s5001.listaInfoCpCalc) Then

                        For Each infoCpCalc As S5001InfoCpCalc In s5001.listaInfoCpCalc
                            writer.WriteStartElement("infoCpCalc")
                            writer.WriteElementString("tpCR", IntegerToString(infoCpCalc.tpCR))
                            writer.WriteElementString("vrCpSeg", DecimalToString(infoCpCalc.vrCpSeg))
                            writer.WriteElementString("vrDescSeg", DecimalToString(infoCpCalc.vrDescSeg))
                            writer.WriteEndElement()
                        Next

                    End If

                    ' infoCp is opened only when listaIdeEstabLot is not Nothing. The nested
                    ' listaInfoCategIncid, listaInfoPerRef and listaDetInfoPerRef are iterated
                    ' without a Nothing check, so a Nothing there throws, and the outer Catch then
                    ' makes Gera return Nothing.
                    If Not IsNothing(s5001.listaIdeEstabLot) Then

                        writer.WriteStartElement("infoCp")

                        For Each ideEstabLot As S5001IdeEstabLot In s5001.listaIdeEstabLot

                            writer.WriteStartElement("ideEstabLot")
                            writer.WriteElementString("tpInsc", IntegerToString(ideEstabLot.tpInsc))
                            writer.WriteElementString("nrInsc", ideEstabLot.nrInsc)
                            writer.WriteElementString("codLotacao", ideEstabLot.codLotacao)

                            For Each infoCategIncid As S5001InfoCategIncid In ideEstabLot.listaInfoCategIncid

                                writer.WriteStartElement("infoCategIncid")
                                If Not String.IsNullOrEmpty(infoCategIncid.matricula) Then
                                    writer.WriteElementString("matricula", infoCategIncid.matricula)
                                End If
                                writer.WriteElementString("codCateg", IntegerToString(infoCategIncid.codCateg))
                                ' indSimples is omitted when IntegerToString gives an empty or
                                ' Nothing string. matricula on the lines above follows the same
                                ' rule for its own value.
                                If Not String.IsNullOrEmpty(IntegerToString(infoCategIncid.indSimples)) Then
                                    writer.WriteElementString("indSimples", IntegerToString(infoCategIncid.indSimples))
                                End If

                                If Not IsNothing(infoCategIncid.listaInfoBaseCS) Then
                                    For Each infoBaseCS As S5001InfoBaseCS In infoCategIncid.listaInfoBaseCS
                                        writer.WriteStartElement("infoBaseCS")
                                        writer.WriteElementString("ind13", IntegerToString(infoBaseCS.ind13))
                                        ' tpValor is cast to Decimal? so it can go through
                                        ' DecimalToString like the other amounts.
                                        writer.WriteElementString("tpValor", DecimalToString(CType(infoBaseCS.tpValor, Decimal?)))
                                        writer.WriteElementString("valor", DecimalToString(infoBaseCS.valor))
                                        writer.WriteEndElement()
                                    Next
                                End If

                                If Not IsNothing(infoCategIncid.listaCalcTerc) Then
                                    For Each calcTerc As S5001CalcTerc In infoCategIncid.listaCalcTerc
                                        writer.WriteStartElement("calcTerc")
                                        writer.WriteElementString("tpCR", IntegerToString(calcTerc.tpCR))
                                        writer.WriteElementString("vrCsSegTerc", DecimalToString(calcTerc.vrCsSegTerc))
                                        writer.WriteElementString("vrDescTerc", DecimalToString(calcTerc.vrDescTerc))
                                        writer.WriteEndElement()
                                    Next
                                End If

                                For Each infoPerRef As S5001InfoPerRef In infoCategIncid.listaInfoPerRef
                                    writer.WriteStartElement("infoPerRef")
                                    writer.WriteElementString("perRef", infoPerRef.perRef)

                                    If Not IsNothing(infoPerRef.listaIdeADC) Then
                                        For Each ideADC As S5001IdeADC In infoPerRef.listaIdeADC
                                            writer.WriteStartElement("ideADC")
                                            ' dtAcConv and remunSuc are optional and left out when
                                            ' empty, while tpAcConv and dsc are always written.
                                            If Not String.IsNullOrEmpty(DateToString(ideADC.dtAcConv)) Then
                                                writer.WriteElementString("dtAcConv", DateToString(ideADC.dtAcConv))
                                            End If
                                            writer.WriteElementString("tpAcConv", ideADC.tpAcConv)
                                            writer.WriteElementString("dsc", ideADC.dsc)
                                            If Not String.IsNullOrEmpty(ideADC.remunSuc) Then
                                                writer.WriteElementString("remunSuc", ideADC.remunSuc)
                                            End If
                                            writer.WriteEndElement()
                                        Next
                                    End If

                                    For Each detInfoPerRef As S5001DetInfoPerRef In infoPerRef.listaDetInfoPerRef
                                        writer.WriteStartElement("detInfoPerRef")
                                        writer.WriteElementString("ind13", IntegerToString(detInfoPerRef.ind13))
                                        writer.WriteElementString("tpVrPerRef", IntegerToString(detInfoPerRef.tpVrPerRef))
                                        writer.WriteElementString("vrPerRef", DecimalToString(detInfoPerRef.vrPerRef))
                                        writer.WriteEndElement()
                                    Next

                                    ' Closes infoPerRef after its ideADC and detInfoPerRef
                                    ' children.
                                    writer.WriteEndElement()

                                Next

                                ' Closes infoCategIncid. The next two ends close ideEstabLot and
                                ' then infoCp.
                                writer.WriteEndElement()

                            Next

                            writer.WriteEndElement()

                        Next

                        writer.WriteEndElement()
                    End If

                    ' These two ends close evtBasesTrab and eSocial. Close flushes the file to
                    ' disk before signing reads it, and the Using block then disposes the writer
                    ' again.
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.Close()
                    writer.Dispose()
                End Using

                ' Signs evento.xml into eventoSigned.xml with Shared.Certificado. If signing
                ' fails, Exit Function returns Nothing: events appended by earlier rows stay in
                ' eventoList, and the rows collected so far are not returned.
                Dim ret2 As Boolean = New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)

                If Not ret2 Then
                    Exit Function
                End If

                ret = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' Only when Envelopar returns True are the event and its row recorded. On False
                ' the row is skipped with no message, and the loop moves on.
                If New Utils().Envelopar(evt) Then

                    ret = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(evt)
                    mapping.Add(s5001)
                End If

            Next

            Return mapping
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

End Class
