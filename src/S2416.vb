' Builds, signs and envelopes one benefit-change XML event for each record that
' S2416Business.RETORNA_DADOS returns. It returns the accepted records and appends their Evento
' objects to the caller's list. Each record goes to evento.xml, then to eventoSigned.xml through
' Utils.SignXmlFile2, then to Utils.Envelopar, and the next record overwrites both files. A record
' that already has an eSocial Id is sent under that Id only if the user answers Yes. Answering No
' skips it.
Imports System.Xml
Imports System.IO

Public Class S2416

    ''' <summary>
    ''' Returns True only when the exclusive open fails with an IOException whose HRESULT low 16
    ''' bits are 32 or 33. For example, 0x80070020 And 65535 gives 32. A successful open or any
    ''' other IOException code returns False.
    ''' </summary>
    Public Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            Using key As IO.FileStream = File.Open(arquivo, FileMode.Open)

            End Using

        Catch e As IOException
            Dim errorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(e) And ((1 << 16) - 1)
            Return errorCode = 32 OrElse errorCode = 33
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Unlike S2405 and S2410, this method does not touch the progress bar. A caught exception
    ''' shows a message and returns Nothing. As in those methods, a signing failure or a caught
    ''' exception removes the events this call added to eventoList.
    ''' </summary>
    Public Function Gera(ByVal eventoList As List(Of Evento), Optional ByVal listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2416Mapping)

        ' This is the rollback point. With 2 events already present and 4 added before a failure,
        ' RemoveRange(2, 4) removes those 4 and leaves the original 2.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try

            Dim S2416List As New List(Of S2416Mapping)

            Dim listaS2416 As New S2416Business
            Dim FilesList As List(Of S2416Mapping)
            FilesList = listaS2416.RETORNA_DADOS(listaNumeroRecibo)

            Dim evento As New Evento
            For Each file As S2416Mapping In FilesList

                evento = New Evento
                evento.Nome = "S2416"
                file.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                evento.Descricao = "Cadastro de Benefício - Entes Públicos - Alteração"
                evento.Grupo = CInt(New Utils().GetGrupo(evento.Nome))
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenAlt/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                ' A Mes of "11" needs no padding, while "9" becomes "09".
                evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                evento.FimValid = ""
                ' The variable is declared inside the loop without an initializer, so VB keeps its
                ' value from one iteration to the next. It starts at 0, and only generated Ids
                ' advance it.
                Dim sequencial As Integer
                Dim sA = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                Using sw As XmlTextWriter = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                    Dim verificarAlterar As Boolean = False
                    ' VB compares Nothing as equal to "", so the "0" test does not throw when the
                    ' Id is missing.
                    If file.IdESocial = "0" OrElse IsNothing(file.IdESocial) Then
                        ' A generated Id ends in the counter padded to five digits, so 3 becomes
                        ' 00003.
                        evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & sequencial.ToString().PadLeft(5, "0")
                        sequencial = sequencial + 1
                    Else
                        Dim escolha As DialogResult = Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S2206 já enviado", MsgBoxStyle.YesNo)
                        If escolha = DialogResult.Yes Then
                            evento.Id = file.IdESocial
                            verificarAlterar = True
                        Else
                            ' The skip happens inside the Using block. The writer has already
                            ' created or truncated evento.xml, and the file is closed with nothing
                            ' written.
                            Continue For
                        End If
                    End If

                    ' Stores the chosen Id on the record so the returned list matches the XML.
                    file.IdESocial = evento.Id

                    sw.Formatting = Formatting.Indented
                    sw.WriteStartDocument()
                    sw.WriteStartElement("eSocial")
                    sw.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtCdBenAlt/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))

                    sw.WriteStartElement("evtCdBenAlt")
                    sw.WriteAttributeString("Id", file.IdESocial)

                    sw.WriteStartElement("ideEvento")
                    sw.WriteElementString("indRetif", ExtendedMethods.IntegerToString(file.indRetif))
                    If Not String.IsNullOrEmpty(file.nrRecibo) Then sw.WriteElementString("nrRecibo", file.nrRecibo)
                    sw.WriteElementString("tpAmb", CType([Shared].TipoAmbiente, String))
                    sw.WriteElementString("procEmi", ExtendedMethods.IntegerToString(file.procEmi))
                    sw.WriteElementString("verProc", file.verProc)
                    sw.WriteEndElement()

                    sw.WriteStartElement("ideEmpregador")
                    sw.WriteElementString("tpInsc", ExtendedMethods.IntegerToString(file.tpInsc))
                    ' nrInsc comes from the record, not from the shared CNPJ.
                    sw.WriteElementString("nrInsc", file.nrInsc)
                    sw.WriteEndElement()

                    sw.WriteStartElement("ideBeneficio")
                    sw.WriteElementString("cpfBenef", file.Cpf)
                    sw.WriteElementString("nrBeneficio", file.nrBeneficio)
                    sw.WriteEndElement()

                    sw.WriteStartElement("infoBenAlteracao")

                    sw.WriteElementString("dtAltBeneficio", ExtendedMethods.DateToString(file.dtAltBeneficio))

                    sw.WriteStartElement("dadosBeneficio")
                    sw.WriteElementString("tpBeneficio", file.tpBeneficio)
                    sw.WriteElementString("tpPlanRP", ExtendedMethods.IntegerToString(file.tpPlanRP))
                    If Not String.IsNullOrEmpty(file.dsc) Then sw.WriteElementString("dsc", file.dsc)
                    sw.WriteElementString("indSuspensao", file.indSuspensao)

                    ' infoPenMorte is written only when tpPenMorte converts to non-empty text.
                    If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(file.tpPenMorte)) Then
                        sw.WriteStartElement("infoPenMorte")
                        sw.WriteElementString("tpPenMorte", ExtendedMethods.IntegerToString(file.tpPenMorte))
                        sw.WriteEndElement()
                    End If

                    ' If either suspension field has text, suspensao opens and both children are
                    ' written.
                    If Not String.IsNullOrEmpty(file.mtvSuspensao) Or Not String.IsNullOrEmpty(file.dscSuspensao) Then
                        sw.WriteStartElement("suspensao")

                        sw.WriteElementString("mtvSuspensao", file.mtvSuspensao)
                        sw.WriteElementString("dscSuspensao", file.dscSuspensao)

                        sw.WriteEndElement()
                    End If

                    ' Closes dadosBeneficio. The next three calls close infoBenAlteracao,
                    ' evtCdBenAlt and eSocial.
                    sw.WriteEndElement()

                    sw.WriteEndElement()
                    sw.WriteEndElement()
                    sw.WriteEndElement()
                    sw.Close()
                    sw.Dispose()

                End Using

                ' Runs after the Using block, so the writer has flushed and released evento.xml.
                Dim signed = New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)

                If signed = False Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                sA = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' Only a True result keeps the Evento and the record. A False result moves on to
                ' the next record with no rollback.
                If New Utils().Envelopar(evento) Then
                    sA = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(evento)
                    S2416List.Add(file)
                End If

            Next
            Return S2416List
        Catch ex As Exception

            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            ' The partial S2416List is dropped, and only ex.Message, not the full exception text,
            ' is passed to MsgBox10.
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S2416!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing

        End Try

    End Function

End Class
