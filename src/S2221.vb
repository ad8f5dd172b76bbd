' Generates toxicology-exam events for professional drivers. S2221Business supplies the records,
' and each one becomes an Evento plus an evento.xml file, which is signed through
' Utils.SignXmlFile2 and enveloped through Utils.Envelopar. As in the other generators, records go
' one at a time through the same scratch file. A Yes/No prompt comes before resending any record
' that already has an Id. Laboratory and doctor details are written only when the exam was not
' refused.
Imports System.IO
Imports System.Xml
Imports BraleLio.Utils

Public Class S2221

    Function ArquivoEmUso(arquivo As String) As Boolean
        Try
            Using f As FileStream = File.Open(arquivo, FileMode.Open)
            End Using
        Catch ex As IOException
            Dim errorCode = System.Runtime.InteropServices.Marshal.GetHRForException(ex) And ((1 << 16) - 1)
            ' Win32 code 32 or 33 in the HRESULT's low word means the file is held elsewhere; a
            ' missing file or a successful open gives False.
            Return errorCode = 32 OrElse errorCode = 33
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the records whose envelope succeeded. Any exception shows an error message, removes
    ''' the events this call added to eventoList and returns Nothing.
    ''' </summary>
    Function Gera(eventoList As List(Of Evento)) As List(Of S2221Mapping)
        ' Count before the call, so the Catch and the signing-failure exit remove only the events
        ' this call appended.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim toEnvList As New List(Of S2221Mapping)
            Dim S2221List As New List(Of S2221Mapping)
            ' Get is bracketed because it is a Visual Basic keyword; this loader takes no receipt
            ' list.
            S2221List = (New S2221Business).[Get]()

            Dim i As New Evento
            ' Counter for new Ids in this call, padded to five digits when used.
            Dim idIni As Integer = 0

            For Each m In S2221List
                i = New Evento

                i.Nome = "S2221"
                m.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                i.Descricao = "Exame Toxicológico do Motorista Profissional"
                i.Grupo = CInt(New Utils().GetGrupo(i.Nome))
                i.Schema = "http://www.esocial.gov.br/schema/evt/evtToxic/" & RetornaVersaoXSD(eventoXml(i.Nome), VersaoEsocial)
                i.XSD = eventoXml(i.Nome)
                ' Validity start as year-month with the month padded: "7" becomes "07", and "11"
                ' stays "11".
                i.IniValid = Ano & "-" & Mes.PadLeft(2, "0")
                i.FimValid = ""
                '<XML EVENTO>


                Dim useXml = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                ' A Continue For inside this block still disposes the writer before the next
                ' iteration.
                Using xWrite As New XmlTextWriter(CaminhoPastaXml & "\evento.xml", Nothing)
                    Dim atualizarApenasInfoComplementar As Boolean = False

                    If m.IdESocial = "0" OrElse IsNothing(m.IdESocial) Then
                        i.Id = GetID(CNPJEmpregador, 8) & idIni.ToString.PadLeft(5, "0")
                        idIni += 1
                    Else
                        ' For an already-sent record, Yes resends it under the stored Id, and No
                        ' skips it without adding to either list.
                        Dim retificarEvento = MsgBox10($"Deseja enviar as informações atuais com validade a partir de: {Ano}-{Mes}?", "Evento S2221 já enviado", MsgBoxStyle.YesNo)
                        If retificarEvento = Windows.Forms.DialogResult.Yes Then
                            i.Id = m.IdESocial
                            atualizarApenasInfoComplementar = True
                        Else
                            Continue For
                        End If
                    End If
                    m.IdESocial = i.Id

                    xWrite.Formatting = Formatting.Indented

                    xWrite.WriteStartDocument()
                    xWrite.WriteStartElement("eSocial")
                    xWrite.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtToxic/" & RetornaVersaoXSD(eventoXml(i.Nome), VersaoEsocial))

                    xWrite.WriteStartElement("evtToxic")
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
                    xWrite.WriteElementString("cpfTrab", m.cpfTrab)
                    If Not String.IsNullOrEmpty(m.nisTrab) Then
                        xWrite.WriteElementString("nisTrab", m.nisTrab)
                    End If
                    If Not String.IsNullOrEmpty(m.matricula) Then
                        xWrite.WriteElementString("matricula", m.matricula)
                    End If
                    If Not String.IsNullOrEmpty(IntegerToString(m.codCateg)) Then
                        xWrite.WriteElementString("codCateg", IntegerToString(m.codCateg))
                    End If
                    xWrite.WriteEndElement() 'fim ideVinculo

                    xWrite.WriteStartElement("toxicologico")
                    xWrite.WriteElementString("dtExame", DateToString(m.dtExame))
                    ' Only the exact value "N" writes the laboratory and doctor fields. Any other
                    ' value, including Nothing or a lowercase "n", leaves dtExame followed
                    ' directly by indRecusa.
                    If m.indRecusa = "N" Then
                        xWrite.WriteElementString("cnpjLab", m.cnpjLab)
                        xWrite.WriteElementString("codSeqExame", m.codSeqExame)
                        xWrite.WriteElementString("nmMed", m.nmMed)
                        xWrite.WriteElementString("nrCRM", m.nrCRM)
                        xWrite.WriteElementString("ufCRM", m.ufCRM)
                    End If
                    ' indRecusa is written last in every case, after the optional group.
                    xWrite.WriteElementString("indRecusa", m.indRecusa)
                    xWrite.WriteEndElement() 'fim toxicologico


                    xWrite.WriteEndElement() 'fim evtToxic            
                    xWrite.WriteEndElement() 'fim eSocial

                    xWrite.Close()
                    xWrite.Dispose()
                End Using

                '<SIGN FILE EVENTO.XML>
                Dim retorno1 = New Utils().SignXmlFile2(CaminhoPastaXml & "\evento.xml", CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)
                ' A signing failure ends the run and removes the events already added to eventoList.
                If Not retorno1 Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If
                '</SIGN FILE EVENTO.XML>

                '<ENVELOPAR EVENTO XML>
                useXml = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                Dim retorno2 = New Utils().Envelopar(i)
                ' Event and record are appended together so their positions line up. A False
                ' envelope result skips the record silently.
                If retorno2 Then
                    useXml = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                    '<PREENCHIMENTO LISTA EVENTOS PARA ENVIO>
                    eventoList.Add(i)
                    toEnvList.Add(m)
                End If
            Next
            Return toEnvList
        Catch ex As Exception
            ' Rolls back this call's events, then shows a short message with ex.Message only, not
            ' the full exception text shown by the other generators.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Call MsgBox10("Erro ao gerar arquivo XML do evento S2221!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try
    End Function

End Class
