' Builds one signed, enveloped S2418 benefit-reactivation event for each record that
' S2418Business.RETORNA_DADOS returns for the given receipt list. Each finished Evento is appended
' to the caller's eventoList, and the matching records are returned. Every record is written to
' the same evento.xml in the shared XML folder, signed into eventoSigned.xml and then passed to
' Utils.Envelopar. Those three steps must finish for one record before the next record overwrites
' the file. On a signing failure or any exception, events added during this call are removed from
' eventoList and the method returns Nothing.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

Public Class S2418

    ''' <summary>
    ''' Reports whether the file is locked by opening it with FileMode.Open and closing it at once.
    ''' If no exception is raised, the result is False. An IOException is reduced to the low 16 bits
    ''' of its HRESULT, and only the values 32 and 33 give True, so any other IOException also gives
    ''' False. Exceptions of other types propagate to the caller.
    ''' </summary>
    Public Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            Using fs As FileStream = File.Open(arquivo, FileMode.Open)
            End Using
        Catch ex As IOException
            ' Masking with (1 << 16) - 1, which is &HFFFF, keeps the low word: an HRESULT of
            ' &H80070020 becomes &H20, which is 32.
            Dim errorCode As Integer = Marshal.GetHRForException(ex) And ((1 << 16) - 1)

            Return errorCode = 32 OrElse errorCode = 33
        End Try

        Return False
    End Function

    'Reativação de Benefício - Entes Públicos
    Public Function Gera(eventoList As List(Of Evento), Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2418Mapping)
        ' Counts eventoList before any work, outside the Try, so both failure paths can trim back
        ' to it; a Nothing list counts as 0. For example, 4 entries from the caller plus 2 added
        ' here gives RemoveRange(4, 2).
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim ListRest As List(Of S2418Mapping) = New List(Of S2418Mapping)

            ' Starts at 0 and advances only when a fresh Id is generated, so the first new record
            ' ends in 00000 and the next in 00001. Records that reuse an existing Id take no
            ' number.
            Dim sequencia As Integer

            ' Records come from the business layer filtered by listaNumeroRecibo, which may be
            ' Nothing. Each record is changed in place (dataHora, IdESocial), and the same object
            ' goes into the returned list.
            Dim reativBenList As List(Of S2418Mapping) = New S2418Business().RETORNA_DADOS(listaNumeroRecibo)
            Dim evento As Evento = New Evento()

            For Each ReativBen As S2418Mapping In reativBenList
                evento = New Evento()
                evento.Nome = "S2418"
                ReativBen.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                evento.Descricao = "Reativação de Benefício - Entes Públicos"
                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtReativBen/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                ' Validity start is the shared year and month joined by a dash, with the month
                ' padded to two digits, so month "3" becomes "03".
                evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                evento.FimValid = ""

                Dim emUso As Boolean = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' With a Nothing encoding, XmlTextWriter writes UTF-8 and creates or overwrites
                ' evento.xml, replacing the previous record's file.
                Using oWriter As New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)

                    Dim Excluir As Boolean = False

                    ' A record with no Id, or with "0", gets a new Id from Utils.GetID on the
                    ' employer CNPJ plus the five-digit sequence. In VB, comparing Nothing with
                    ' "0" gives False rather than an error, so the IsNothing test still runs.
                    If ReativBen.IdESocial = "0" OrElse IsNothing(ReativBen.IdESocial) Then
                        evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & sequencia.ToString().PadLeft(5, "0")
                        sequencia += 1
                    Else
                        ' An already-sent record needs the user's answer. Yes keeps its existing
                        ' Id, and No skips the record, so it is neither signed nor returned.
                        If Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S2418 já enviado", MsgBoxStyle.YesNo) = Windows.Forms.DialogResult.Yes Then
                            evento.Id = ReativBen.IdESocial
                            Excluir = True
                        Else
                            Continue For
                        End If
                    End If
                    ' Writing the chosen Id back means the returned record carries the same Id as
                    ' the XML.
                    ReativBen.IdESocial = evento.Id

                    With oWriter
                        .Formatting = Formatting.Indented
                        .WriteStartDocument()
                        .WriteStartElement("eSocial")

                        ' The namespace is the evtReativBen base URI plus the XSD version resolved
                        ' for this event and the shared eSocial version, the same value stored in
                        ' evento.Schema.
                        .WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtReativBen/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))

                        .WriteStartElement("evtReativBen")
                        .WriteAttributeString("Id", ReativBen.IdESocial)

                        .WriteStartElement("ideEvento")
                        .WriteElementString("indRetif", IntegerToString(ReativBen.indRetif))
                        ' nrRecibo appears only when the record has one; an empty or Nothing value
                        ' omits the element.
                        If Not String.IsNullOrEmpty(ReativBen.nrRecibo) Then
                            .WriteElementString("nrRecibo", ReativBen.nrRecibo)
                        End If
                        ' tpAmb comes from the shared setting, not from the record.
                        .WriteElementString("tpAmb", [Shared].TipoAmbiente)
                        .WriteElementString("procEmi", IntegerToString(ReativBen.procEmi))
                        .WriteElementString("verProc", ReativBen.verProc)
                        .WriteEndElement()

                        .WriteStartElement("ideEmpregador")
                        .WriteElementString("tpInsc", IntegerToString(ReativBen.tpInsc))
                        .WriteElementString("nrInsc", ReativBen.nrInsc)
                        .WriteEndElement()

                        .WriteStartElement("ideBeneficio")
                        .WriteElementString("cpfBenef", ReativBen.Cpf)
                        .WriteElementString("nrBeneficio", ReativBen.nrBeneficio)
                        .WriteEndElement()

                        .WriteStartElement("infoReativ")
                        .WriteElementString("dtEfetReativ", DateToString(ReativBen.dtEfetReativ))
                        .WriteElementString("dtEfeito", DateToString(ReativBen.dtEfeito))
                        .WriteEndElement()

                        .WriteEndElement()

                        .WriteEndElement()
                        ' Closing flushes evento.xml and releases it before SignXmlFile2 reads it.
                        .Close()
                    End With
                    oWriter.Dispose()
                End Using

                ' A signing failure ends the whole call with Nothing. Events this call already
                ' added to eventoList are removed.
                If Not New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                emUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' Only when Envelopar returns True are the event and the record kept. A record
                ' that fails enveloping is left out without any message.
                If New Utils().Envelopar(evento) Then
                    emUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                    eventoList.Add(evento)
                    ListRest.Add(ReativBen)
                End If
            Next

            ' Holds only the records that were signed and enveloped, in source order. It is empty
            ' when no records came back or every record was skipped.
            Return ListRest
        Catch ex As Exception
            ' Any exception, from the business call, the file writes or enveloping, trims
            ' eventoList back to its starting size before the message box, so the caller does not
            ' keep events from a failed batch.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S2418!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try

    End Function
End Class
