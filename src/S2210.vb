' Builds, signs and envelopes work-accident events one record at a time, using the same scratch
' file evento.xml in CaminhoPastaXml for every record. Gera loads the records and, for each one,
' fills an Evento and writes that record's XML with an XmlTextWriter. It then passes the file
' paths to Utils.SignXmlFile2 and the Evento to Utils.Envelopar. Only records whose envelope step
' returns True are kept and returned. Because every record reuses evento.xml, each record's write,
' sign and envelope steps must finish before the next record starts.
Imports System.IO
Imports System.Xml
Imports BraleLio.Utils

Public Class S2210

    ''' <summary>
    ''' Reports whether another handle blocks an exclusive open. File.Open with FileMode.Open asks
    ''' for read-write access with no sharing, and the stream is closed at once, so a successful
    ''' open returns False.
    ''' </summary>
    Function ArquivoEmUso(arquivo As String) As Boolean
        Try
            Using f As FileStream = File.Open(arquivo, FileMode.Open)
            End Using
        Catch ex As IOException
            ' The mask (1 << 16) - 1 is 65535, which keeps only the low word of the HRESULT; a
            ' Win32 error wrapped as 0x80070020 becomes 32.
            Dim errorCode = System.Runtime.InteropServices.Marshal.GetHRForException(ex) And ((1 << 16) - 1)
            ' Only 32 (sharing violation) and 33 (lock violation) mean in use. A missing file
            ' throws FileNotFoundException, an IOException with another code, so it also gives
            ' False. Non-IO exceptions such as UnauthorizedAccessException reach the caller.
            Return errorCode = 32 OrElse errorCode = 33
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns the records whose envelope succeeded, in step with the events appended to
    ''' eventoList. Returns Nothing when signing fails or any exception is raised; both remove the
    ''' events this call appended to eventoList.
    ''' </summary>
    Function Gera(eventoList As List(Of Evento), Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2210Mapping)
        ' Taken before the Try so that both the signing-failure exit and the Catch can trim
        ' eventoList back to this count. For example, 4 entries before the call and 2 added gives
        ' RemoveRange(4, 2). A Nothing list counts as 0.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim toEnvList As New List(Of S2210Mapping)
            Dim S2210List As New List(Of S2210Mapping)
            ' The empty list is replaced at once by the records from S2210Business, and
            ' listaNumeroRecibo is passed through unchanged. A Nothing result makes the Count
            ' below throw, which lands in the Catch.
            S2210List = (New S2210Business).RETORNA_DADOS(listaNumeroRecibo)

            Dim i As New Evento
            ' Counter for new Ids within this call only. It restarts at 0 on every call and
            ' advances only when a record gets a new Id, so reused Ids don't consume numbers.
            Dim idIni As Integer = 0
            PrincipalForm.BarraCarregamento.EditValue = 0
            ' One step per loaded record. The loop adds 1 for records that are enveloped, rejected
            ' by Envelopar or skipped at the prompt, so the bar reaches Maximum unless the run
            ' ends early.
            PrincipalForm.BarraCarregamento.Properties.Maximum = S2210List.Count
            For Each m In S2210List
                i = New Evento
                i.Nome = "S2210"

                ' Stamped in local 24-hour time before the Id decision, so a record skipped at the
                ' prompt still carries the new stamp.
                m.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                i.Descricao = "Comunicação de Acidente de Trabalho"
                i.Grupo = CInt(New Utils().GetGrupo(i.Nome))
                ' The namespace is the evtCAT base plus the version from RetornaVersaoXSD. The
                ' same expression is written as the root's xmlns below, so the two stay equal only
                ' while both expressions match.
                i.Schema = "http://www.esocial.gov.br/schema/evt/evtCAT/" & RetornaVersaoXSD(eventoXml(i.Nome), VersaoEsocial)
                i.XSD = eventoXml(i.Nome)
                ' Validity start is year, a dash and the month padded to two digits, so Mes "3"
                ' becomes "03".
                i.IniValid = Ano & "-" & Mes.PadLeft(2, "0")
                i.FimValid = ""

                Dim useXml = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")

                ' Each record overwrites evento.xml. The Nothing encoding makes the writer emit
                ' UTF-8 without an encoding attribute in the XML declaration. End Using closes the
                ' file, and it must be closed before signing reads it.
                Using xWrite As New XmlTextWriter(CaminhoPastaXml & "\evento.xml", Nothing)
                    ' VB's string = treats Nothing as empty, so the first test doesn't throw on a
                    ' missing Id. Either "0" or Nothing means the record has no Id yet.
                    If m.IdESocial = "0" OrElse IsNothing(m.IdESocial) Then
                        ' A new Id is GetID's result for the employer plus the counter padded to
                        ' five digits, so the third new record in a call ends in 00002.
                        i.Id = GetID(CNPJEmpregador, 8) & idIni.ToString.PadLeft(5, "0")
                        idIni += 1
                    Else
                        ' A record that already has an Id needs a Yes before it is resent under
                        ' that Id. No skips it: the record is counted on the progress bar but
                        ' added to neither list.
                        Dim retificarEvento = MsgBox10($"Deseja enviar as informações atuais com validade a partir de: {Ano}-{Mes}?", "Evento S2210 já enviado", MsgBoxStyle.YesNo)
                        If retificarEvento = Windows.Forms.DialogResult.Yes Then
                            i.Id = m.IdESocial
                        Else
                            PrincipalForm.BarraCarregamento.EditValue += 1
                            Continue For
                        End If
                    End If
                    ' Written back so the record returned in toEnvList carries the Id used in the
                    ' XML, whether new or reused.
                    m.IdESocial = i.Id

                    ' Set before any output so the whole document is indented.
                    xWrite.Formatting = Formatting.Indented

                    xWrite.WriteStartDocument()

                    xWrite.WriteStartElement("eSocial")
                    ' Declaring the default namespace only on the root places every child element
                    ' in that namespace.
                    xWrite.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtCAT/" & RetornaVersaoXSD(eventoXml(i.Nome), VersaoEsocial))

                    xWrite.WriteStartElement("evtCAT")
                    xWrite.WriteAttributeString("Id", m.IdESocial)

                    ' nrRecibo appears only when it has a value. The order of these writes is the
                    ' element order in the file, so a new element must be written at its place in
                    ' the sequence.
                    xWrite.WriteStartElement("ideEvento")
                    xWrite.WriteElementString("indRetif", IntegerToString(m.indRetif))
                    If Not String.IsNullOrEmpty(m.nrRecibo) Then
                        xWrite.WriteElementString("nrRecibo", m.nrRecibo)
                    End If
                    xWrite.WriteElementString("tpAmb", TipoAmbiente)
                    xWrite.WriteElementString("procEmi", IntegerToString(m.procEmi))
                    xWrite.WriteElementString("verProc", m.verProc)
                    xWrite.WriteEndElement()

                    xWrite.WriteStartElement("ideEmpregador")
                    xWrite.WriteElementString("tpInsc", IntegerToString(m.tpInsc))
                    xWrite.WriteElementString("nrInsc", StringOrNothing(m.nrInsc))
                    xWrite.WriteEndElement()

                    xWrite.WriteStartElement("ideVinculo")
                    xWrite.WriteElementString("cpfTrab", StringOrNothing(m.cpf))
                    If Not String.IsNullOrEmpty(m.matricula) Then
                        xWrite.WriteElementString("matricula", m.matricula)
                    End If
                    ' Presence depends on IntegerToString's result: when it returns an empty
                    ' string, codCateg is omitted. The same rule applies to codMunic and to the
                    ' DateToString checks below.
                    If Not String.IsNullOrEmpty(IntegerToString(m.codCateg)) Then
                        xWrite.WriteElementString("codCateg", IntegerToString(m.codCateg))
                    End If
                    xWrite.WriteEndElement()

                    ' Inside cat, fields without an IsNullOrEmpty guard are written even when
                    ' empty; only the guarded fields can be left out.
                    xWrite.WriteStartElement("cat")
                    xWrite.WriteElementString("dtAcid", DateToString(m.dtAcid))
                    xWrite.WriteElementString("tpAcid", IntegerToString(m.tpAcid))
                    If Not String.IsNullOrEmpty(m.hrAcid) Then
                        xWrite.WriteElementString("hrAcid", m.hrAcid)
                    End If
                    If Not String.IsNullOrEmpty(StringOrNothing(m.hrsTrabAntesAcid)) Then
                        xWrite.WriteElementString("hrsTrabAntesAcid", StringOrNothing(m.hrsTrabAntesAcid))
                    End If
                    xWrite.WriteElementString("tpCat", IntegerToString(m.tpCat))
                    xWrite.WriteElementString("indCatObito", StringOrNothing(m.indCatObito))
                    If Not String.IsNullOrEmpty(DateToString(m.dtObito)) Then
                        xWrite.WriteElementString("dtObito", DateToString(m.dtObito))
                    End If
                    xWrite.WriteElementString("indComunPolicia", StringOrNothing(m.indComunPolicia))
                    xWrite.WriteElementString("codSitGeradora", IntegerToString(m.codSitGeradora))
                    xWrite.WriteElementString("iniciatCAT", IntegerToString(m.iniciatCAT))
                    If Not String.IsNullOrEmpty(m.obsCAT) Then
                        xWrite.WriteElementString("obsCAT", m.obsCAT)
                    End If
                    If Not String.IsNullOrEmpty(DateToString(m.ultDiaTrab)) Then
                        xWrite.WriteElementString("ultDiaTrab", DateToString(m.ultDiaTrab))
                    End If
                    If Not String.IsNullOrEmpty(m.houveAfast) Then
                        xWrite.WriteElementString("houveAfast", StringOrNothing(m.houveAfast))
                    End If

                    xWrite.WriteStartElement("localAcidente")
                    xWrite.WriteElementString("tpLocal", IntegerToString(m.tpLocal))
                    If Not String.IsNullOrEmpty(m.dscLocal) Then
                        xWrite.WriteElementString("dscLocal", m.dscLocal)
                    End If
                    If Not String.IsNullOrEmpty(m.tpLograd) Then
                        xWrite.WriteElementString("tpLograd", StringOrNothing(m.tpLograd))
                    End If
                    xWrite.WriteElementString("dscLograd", StringOrNothing(m.dscLograd))
                    If Not String.IsNullOrEmpty(m.nrLograd) Then
                        xWrite.WriteElementString("nrLograd", m.nrLograd)
                    End If
                    If Not String.IsNullOrEmpty(m.complemento) Then
                        xWrite.WriteElementString("complemento", m.complemento)
                    End If
                    If Not String.IsNullOrEmpty(m.bairro) Then
                        xWrite.WriteElementString("bairro", m.bairro)
                    End If
                    If Not String.IsNullOrEmpty(m.cep) Then
                        xWrite.WriteElementString("cep", m.cep)
                    End If
                    If Not String.IsNullOrEmpty(IntegerToString(m.codMunic)) Then
                        xWrite.WriteElementString("codMunic", IntegerToString(m.codMunic))
                    End If
                    If Not String.IsNullOrEmpty(m.uf) Then
                        xWrite.WriteElementString("uf", m.uf)
                    End If
                    If Not String.IsNullOrEmpty(m.pais) Then
                        xWrite.WriteElementString("pais", m.pais)
                    End If
                    If Not String.IsNullOrEmpty(m.codPostal) Then
                        xWrite.WriteElementString("codPostal", m.codPostal)
                    End If
                    ' Or evaluates both tests. If either the inscription type or the number has a
                    ' value, ideLocalAcid is written with both children, even if one of them is
                    ' empty.
                    If Not String.IsNullOrEmpty(IntegerToString(m.tpInsc_ideLocalAcid)) Or Not String.IsNullOrEmpty(m.nrInsc_ideLocalAcid) Then
                        xWrite.WriteStartElement("ideLocalAcid")
                        xWrite.WriteElementString("tpInsc", IntegerToString(m.tpInsc_ideLocalAcid))
                        xWrite.WriteElementString("nrInsc", m.nrInsc_ideLocalAcid)
                        xWrite.WriteEndElement()
                    End If
                    xWrite.WriteEndElement()

                    xWrite.WriteStartElement("parteAtingida")
                    xWrite.WriteElementString("codParteAting", IntegerToString(m.codParteAting))
                    xWrite.WriteElementString("lateralidade", IntegerToString(m.lateralidade))
                    xWrite.WriteEndElement()

                    xWrite.WriteStartElement("agenteCausador")
                    xWrite.WriteElementString("codAgntCausador", IntegerToString(m.codAgntCausador))
                    xWrite.WriteEndElement()

                    xWrite.WriteStartElement("atestado")
                    xWrite.WriteElementString("dtAtendimento", DateToString(m.dtAtendimento))
                    xWrite.WriteElementString("hrAtendimento", StringOrNothing(m.hrAtendimento))
                    xWrite.WriteElementString("indInternacao", StringOrNothing(m.indInternacao))
                    xWrite.WriteElementString("durTrat", IntegerToString(m.durTrat))
                    xWrite.WriteElementString("indAfast", StringOrNothing(m.indAfast))
                    xWrite.WriteElementString("dscLesao", IntegerToString(m.dscLesao))
                    If Not String.IsNullOrEmpty(m.dscCompLesao) Then
                        xWrite.WriteElementString("dscCompLesao", m.dscCompLesao)
                    End If
                    If Not String.IsNullOrEmpty(m.diagProvavel) Then
                        xWrite.WriteElementString("diagProvavel", m.diagProvavel)
                    End If
                    xWrite.WriteElementString("codCID", m.codCID)
                    If Not String.IsNullOrEmpty(m.observacao) Then
                        xWrite.WriteElementString("observacao", m.observacao)
                    End If
                    ' emitente is nested inside atestado, which is why two end calls follow.
                    xWrite.WriteStartElement("emitente")
                    xWrite.WriteElementString("nmEmit", m.nmEmit)
                    xWrite.WriteElementString("ideOC", IntegerToString(m.ideOC))
                    xWrite.WriteElementString("nrOC", m.nrOC)
                    If Not String.IsNullOrEmpty(m.ufOC) Then
                        xWrite.WriteElementString("ufOC", m.ufOC)
                    End If
                    xWrite.WriteEndElement() '/emitente

                    xWrite.WriteEndElement() '/atestado

                    ' catOrigem is written only when nrRecCatOrig has a value, and it comes after
                    ' atestado inside cat.
                    If Not String.IsNullOrEmpty(m.nrRecCatOrig) Then
                        xWrite.WriteStartElement("catOrigem")
                        xWrite.WriteElementString("nrRecCatOrig", m.nrRecCatOrig)
                        xWrite.WriteEndElement() '/catOrigem
                    End If

                    ' These three calls close cat, evtCAT and eSocial; every open element needs a
                    ' matching end call for the file to be complete.
                    xWrite.WriteEndElement() 'fim cat
                    xWrite.WriteEndElement() 'fim evtCAT
                    xWrite.WriteEndElement() 'fim eSocial

                    xWrite.Close()
                    xWrite.Dispose()
                End Using


                '<SIGN FILE EVENTO.XML>
                Dim retorno1 = New Utils().SignXmlFile2(CaminhoPastaXml & "\evento.xml", CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)
                ' A signing failure abandons the whole run, not just this record. Events added by
                ' earlier iterations are removed and Nothing is returned, so the caller never gets
                ' a partial list.
                If Not retorno1 Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If
                '</SIGN FILE EVENTO.XML>

                '<ENVELOPAR EVENTO XML>
                useXml = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                ' Envelopar receives only the Evento. A False result drops this record without a
                ' message, and the loop continues with the next one.
                Dim retorno2 = New Utils().Envelopar(i)
                ' eventoList and toEnvList grow together, so the n-th event this call appends
                ' matches toEnvList's n-th record. A Nothing eventoList makes the Add throw, which
                ' sends control to the Catch.
                If retorno2 Then
                    useXml = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                    '<PREENCHIMENTO LISTA EVENTOS PARA ENVIO>
                    eventoList.Add(i)
                    toEnvList.Add(m)
                End If

                ' Processes pending window messages so the progress bar can repaint between
                ' records.
                Application.DoEvents()

                PrincipalForm.BarraCarregamento.EditValue += 1
            Next

            ' An empty list means no record was enveloped, which is different from Nothing, the
            ' failure result.
            Return toEnvList
        Catch ex As Exception
            ' Same rollback as the signing failure; the full exception text, including the stack
            ' trace, is then shown to the user.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            MsgBox(ex.ToString)

            Return Nothing
        End Try
    End Function
End Class
