' Generates occupational health-monitoring events. For each record from S2220Business, it fills an
' Evento, writes the record's exam data to evento.xml, signs the file through Utils.SignXmlFile2
' and envelopes the event through Utils.Envelopar. Records go one at a time through the same
' scratch file, so each record's steps finish before the next begins. Unlike the accident-report
' generator, it reuses an existing Id without asking, sets no validity period or progress bar, and
' repeats exams inside aso.
Imports System.IO
Imports System.Xml
Imports BraleLio.Utils

Public Class S2220

    Function ArquivoEmUso(arquivo As String) As Boolean
        Try
            Using f As FileStream = File.Open(arquivo, FileMode.Open)
            End Using
        Catch ex As IOException
            Dim errorCode = System.Runtime.InteropServices.Marshal.GetHRForException(ex) And ((1 << 16) - 1)
            ' An exclusive open that fails with Win32 code 32 or 33, taken from the low word of
            ' the HRESULT, means in use. Any other IOException, including a missing file, gives
            ' False.
            Return errorCode = 32 OrElse errorCode = 33
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the records whose envelope succeeded. Returns Nothing on a signing failure or an
    ''' exception. Both remove the events this call already added to eventoList.
    ''' </summary>
    Function Gera(eventoList As List(Of Evento), Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2220Mapping)
        ' Count before the call, so rollback removes only this call's additions; with 3 entries
        ' before and 1 added, RemoveRange(3, 1) runs.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim toEnvList As New List(Of S2220Mapping)
            Dim S2220List As New List(Of S2220Mapping)
            ' listaNumeroRecibo goes straight to RETORNA_DADOS. A Nothing result fails at the For
            ' Each and lands in the Catch.
            S2220List = (New S2220Business).RETORNA_DADOS(listaNumeroRecibo)

            Dim i As New Evento
            ' Numbers the new Ids within this call, starting from 00000 on every call.
            Dim idIni As Integer = 0

            For Each m In S2220List
                i = New Evento
                i.Nome = "S2220"
                m.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                i.Descricao = "Monitoramento da Saúde do Trabalhador"
                i.Grupo = CInt(New Utils().GetGrupo(i.Nome))
                i.Schema = "http://www.esocial.gov.br/schema/evt/evtMonit/" & RetornaVersaoXSD(eventoXml(i.Nome), VersaoEsocial)
                i.XSD = eventoXml(i.Nome)
                '<XML EVENTO>
                Dim useXml = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                Using xWrite As New XmlTextWriter(CaminhoPastaXml & "\evento.xml", Nothing)
                    Dim atualizarApenasInfoComplementar As Boolean = False

                    ' A record that already has an Id is resent under that Id with no
                    ' confirmation, unlike S2210 and S2221.
                    If m.IdESocial = "0" OrElse IsNothing(m.IdESocial) Then
                        ' For example, the second new record in a call gets GetID's prefix
                        ' followed by 00001.
                        i.Id = GetID(CNPJEmpregador, 8) & idIni.ToString.PadLeft(5, "0")
                        idIni += 1
                    Else
                        i.Id = m.IdESocial
                    End If
                    ' Written back so the returned record carries the Id used in the XML.
                    m.IdESocial = i.Id

                    xWrite.Formatting = Formatting.Indented

                    xWrite.WriteStartDocument()
                    xWrite.WriteStartElement("eSocial")
                    xWrite.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtMonit/" & RetornaVersaoXSD(eventoXml(i.Nome), VersaoEsocial))

                    xWrite.WriteStartElement("evtMonit")
                    xWrite.WriteAttributeString("Id", m.IdESocial)

                    xWrite.WriteStartElement("ideEvento")
                    xWrite.WriteElementString("indRetif", IntegerToString(m.indRetif))
                    If Not String.IsNullOrEmpty(m.nrRecibo) Then
                        xWrite.WriteElementString("nrRecibo", m.nrRecibo)
                    End If
                    xWrite.WriteElementString("tpAmb", TipoAmbiente)
                    xWrite.WriteElementString("procEmi", IntegerToString(m.procEmi))
                    xWrite.WriteElementString("verProc", m.verProc)
                    xWrite.WriteEndElement() 'fim ideEvento

                    xWrite.WriteStartElement("ideEmpregador")
                    xWrite.WriteElementString("tpInsc", IntegerToString(m.tpInsc))
                    xWrite.WriteElementString("nrInsc", m.nrInsc)
                    xWrite.WriteEndElement() 'fim ideEmpregador

                    xWrite.WriteStartElement("ideVinculo")
                    xWrite.WriteElementString("cpfTrab", m.Cpf)
                    If Not String.IsNullOrEmpty(m.matricula) Then
                        xWrite.WriteElementString("matricula", m.matricula)
                    End If
                    If Not String.IsNullOrEmpty(IntegerToString(m.codCateg)) Then
                        xWrite.WriteElementString("codCateg", IntegerToString(m.codCateg))
                    End If
                    xWrite.WriteEndElement() 'fim ideVinculo

                    xWrite.WriteStartElement("exMedOcup")
                    xWrite.WriteElementString("tpExameOcup", IntegerToString(m.tpExameOcup))

                    xWrite.WriteStartElement("aso")
                    xWrite.WriteElementString("dtAso", DateToString(m.dtAso))
                    xWrite.WriteElementString("resAso", IntegerToString(m.resAso))

                    ' Writes one exame element per list entry, in list order. An empty list writes
                    ' none, and a Nothing list throws and ends the run through the Catch.
                    For Each e In m.listaExame
                        xWrite.WriteStartElement("exame")
                        xWrite.WriteElementString("dtExm", DateToString(e.dtExm))
                        xWrite.WriteElementString("procRealizado", StringOrNothing(e.procRealizado))
                        If Not String.IsNullOrEmpty(e.obsProc) Then
                            xWrite.WriteElementString("obsProc", e.obsProc)
                        End If
                        ' ordExame and indResult are omitted when IntegerToString returns an empty
                        ' string.
                        If Not String.IsNullOrEmpty(IntegerToString(e.ordExame)) Then
                            xWrite.WriteElementString("ordExame", IntegerToString(e.ordExame))
                        End If
                        If Not String.IsNullOrEmpty(IntegerToString(e.indResult)) Then
                            xWrite.WriteElementString("indResult", IntegerToString(e.indResult))
                        End If
                        xWrite.WriteEndElement() 'fim exame
                    Next

                    ' medico closes before aso, so the exams and the doctor are both children of
                    ' aso.
                    xWrite.WriteStartElement("medico")
                    xWrite.WriteElementString("nmMed", m.nmMed)
                    xWrite.WriteElementString("nrCRM", m.nrCRM_medico)
                    xWrite.WriteElementString("ufCRM", m.ufCRM_medico)
                    xWrite.WriteEndElement() 'fim medico
                    xWrite.WriteEndElement() 'fim aso

                    ' Or evaluates all four tests, and respMonit is written if any one of them has
                    ' a value. Inside it, nmResp, nrCRM and ufCRM are always written, even when
                    ' empty, while cpfResp stays optional.
                    If Not String.IsNullOrEmpty(m.cpfResp) Or Not String.IsNullOrEmpty(m.nmResp) Or Not String.IsNullOrEmpty(m.nrCRM_respMonit) Or Not String.IsNullOrEmpty(m.ufCRM_respMonit) Then
                        xWrite.WriteStartElement("respMonit")
                        If Not String.IsNullOrEmpty(m.cpfResp) Then
                            xWrite.WriteElementString("cpfResp", m.cpfResp)
                        End If
                        xWrite.WriteElementString("nmResp", m.nmResp)
                        xWrite.WriteElementString("nrCRM", m.nrCRM_respMonit)
                        xWrite.WriteElementString("ufCRM", m.ufCRM_respMonit)
                        xWrite.WriteEndElement() 'fim respMonit
                    End If

                    xWrite.WriteEndElement() 'fim exMedOcup

                    xWrite.WriteEndElement() 'fim evtMonit            
                    xWrite.WriteEndElement() 'fim eSocial

                    xWrite.Close()
                    xWrite.Dispose()
                End Using

                '<SIGN FILE EVENTO.XML>
                Dim retorno1 = New Utils().SignXmlFile2(CaminhoPastaXml & "\evento.xml", CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)
                ' A signing failure ends the whole run: this call's earlier events are removed and
                ' Nothing is returned.
                If Not retorno1 Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If
                '</SIGN FILE EVENTO.XML>

                '<ENVELOPAR EVENTO XML>
                useXml = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                Dim retorno2 = New Utils().Envelopar(i)
                ' Event and record are appended together so their positions line up. A False
                ' envelope result drops the record without a message.
                If retorno2 Then
                    useXml = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                    '<PREENCHIMENTO LISTA EVENTOS PARA ENVIO>
                    eventoList.Add(i)
                    toEnvList.Add(m)
                End If
            Next
            ' An empty list means no record was enveloped, which is different from Nothing, the
            ' failure result.
            Return toEnvList
        Catch ex As Exception
            ' Rolls back this call's events, then shows the full exception text to the user.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
