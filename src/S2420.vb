' Produces an S2420 benefit-termination event for each record supplied by
' S2420Business.RETORNA_DADOS. It writes the XML to the shared evento.xml, signs it into
' eventoSigned.xml and envelopes it through Utils. Successful events are appended to the caller's
' eventoList, and the records behind them are returned. Because every record reuses the same file
' names, each record's write, sign and envelope steps must complete before the loop moves on. A
' signing failure or an exception removes the events added in this call and yields Nothing.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

Public Class S2420

    ''' <summary>
    ''' Tries to open the file in FileMode.Open and closes it at once, returning True only for an
    ''' IOException whose HRESULT low word is 32 or 33. Other IOExceptions and a successful open
    ''' give False, and non-IO exceptions reach the caller.
    ''' </summary>
    Public Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            Using fs As FileStream = File.Open(arquivo, FileMode.Open)
            End Using
        Catch ex As IOException
            ' The mask (1 << 16) - 1 equals 65535, so an HRESULT of &H80070021 leaves &H21, which
            ' is 33.
            Dim errorCode As Integer = Marshal.GetHRForException(ex) And ((1 << 16) - 1)

            Return errorCode = 32 OrElse errorCode = 33
        End Try

        Return False
    End Function

    'Cadastro de Benefício - Entes Públicos - Término

    Public Function Gera(eventoList As List(Of Evento), Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2420Mapping)
        ' Captured before the Try so the Catch block can see it. If the caller passed 3 events and
        ' this call added 2 before failing, RemoveRange(3, 2) restores the original 3. A Nothing
        ' eventoList counts as 0.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim ListRest As List(Of S2420Mapping) = New List(Of S2420Mapping)

            ' Defaults to 0 and grows only for records that receive a newly generated Id, giving
            ' suffixes 00000, 00001 and so on within one call.
            Dim sequencia As Integer

            ' listaNumeroRecibo may be Nothing and is passed through unchanged. The returned
            ' records are updated in place and reused as the result items.
            Dim BeneTerList As List(Of S2420Mapping) = New S2420Business().RETORNA_DADOS(listaNumeroRecibo)
            Dim evento As Evento = New Evento()

            For Each BeneTer As S2420Mapping In BeneTerList
                evento = New Evento()
                evento.Nome = "S2420"
                BeneTer.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                evento.Descricao = "Cadastro de Benefício - Entes Públicos - Término"
                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenTerm/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                ' Mes is left-padded to two characters, so year "Y" and month "7" give "Y-07".
                evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                evento.FimValid = ""

                Dim emUso As Boolean = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' The writer creates or overwrites evento.xml in UTF-8 because the encoding is
                ' Nothing, discarding what the previous record left there.
                Using oWriter As New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)

                    Dim Excluir As Boolean = False

                    ' A Nothing or "0" Id means the record has not been sent. It gets a new Id
                    ' from Utils.GetID on the employer CNPJ, with the sequence padded to five
                    ' digits.
                    If BeneTer.IdESocial = "0" OrElse IsNothing(BeneTer.IdESocial) Then
                        evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & sequencia.ToString().PadLeft(5, "0")
                        sequencia += 1
                    Else
                        ' For a record that already has an Id, answering Yes reuses that Id. Any
                        ' other answer skips the record with Continue For, so it is not signed or
                        ' returned.
                        If Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S2420 já enviado", MsgBoxStyle.YesNo) = Windows.Forms.DialogResult.Yes Then
                            evento.Id = BeneTer.IdESocial
                            Excluir = True
                        Else
                            Continue For
                        End If
                    End If
                    ' The record carries the Id used in the XML, both for the Id attribute below
                    ' and for the caller.
                    BeneTer.IdESocial = evento.Id

                    With oWriter
                        .Formatting = Formatting.Indented
                        .WriteStartDocument()
                        .WriteStartElement("eSocial")

                        ' Same namespace value as evento.Schema: the evtCdBenTerm base URI plus
                        ' the version from RetornaVersaoXSD.
                        .WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtCdBenTerm/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))

                        .WriteStartElement("evtCdBenTerm")
                        .WriteAttributeString("Id", BeneTer.IdESocial)

                        .WriteStartElement("ideEvento")
                        .WriteElementString("indRetif", IntegerToString(BeneTer.indRetif))
                        ' nrRecibo is written only when it has a value.
                        If Not String.IsNullOrEmpty(BeneTer.nrRecibo) Then
                            .WriteElementString("nrRecibo", BeneTer.nrRecibo)
                        End If
                        .WriteElementString("tpAmb", [Shared].TipoAmbiente)
                        .WriteElementString("procEmi", IntegerToString(BeneTer.procEmi))
                        .WriteElementString("verProc", BeneTer.verProc)
                        .WriteEndElement()

                        .WriteStartElement("ideEmpregador")
                        .WriteElementString("tpInsc", IntegerToString(BeneTer.tpInsc))
                        .WriteElementString("nrInsc", BeneTer.nrInsc)
                        .WriteEndElement()

                        .WriteStartElement("ideBeneficio")
                        .WriteElementString("cpfBenef", BeneTer.Cpf)
                        .WriteElementString("nrBeneficio", BeneTer.nrBeneficio)
                        .WriteEndElement()

                        .WriteStartElement("infoBenTermino")
                        .WriteElementString("dtTermBeneficio", DateToString(BeneTer.dtTermBeneficio))
                        ' mtvTermino is always written, even when empty; the two elements after it
                        ' are optional.
                        .WriteElementString("mtvTermino", BeneTer.mtvTermino)
                        ' The successor body's CNPJ and the new CPF are each emitted only when
                        ' non-empty, so either, both or neither may appear inside infoBenTermino.
                        If Not String.IsNullOrEmpty(BeneTer.cnpjOrgaoSuc) Then
                            .WriteElementString("cnpjOrgaoSuc", BeneTer.cnpjOrgaoSuc)
                        End If
                        If Not String.IsNullOrEmpty(BeneTer.novoCPF) Then
                            .WriteElementString("novoCPF", BeneTer.novoCPF)
                        End If
                        .WriteEndElement()

                        .WriteEndElement()

                        .WriteEndElement()
                        ' Closing flushes and releases evento.xml before SignXmlFile2 opens it.
                        .Close()
                    End With
                    oWriter.Dispose()
                End Using

                ' If signing fails, the call returns Nothing at once. Events queued for earlier
                ' records are removed from eventoList.
                If Not New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                emUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' Only a True result from Envelopar adds the event to eventoList and the record to
                ' the result. A False result drops the record silently.
                If New Utils().Envelopar(evento) Then
                    emUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                    eventoList.Add(evento)
                    ListRest.Add(BeneTer)
                End If
            Next

            ' Contains only the records whose events were signed and enveloped, in source order.
            ' It can be empty if every record was skipped or failed enveloping.
            Return ListRest
        Catch ex As Exception
            ' Rolls eventoList back to the size captured at entry, then shows the error text and
            ' returns Nothing.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S2420!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try

    End Function
End Class
