' Turns each record returned by S2190Business().RETORNA_DADOS into an eSocial S-2190 preliminary
' admission event, written as indented XML to evento.xml in CaminhoPastaXml. Each event is then
' signed into eventoSigned.xml and enveloped through Utils. Both files are overwritten on every
' pass, so write, sign and envelope must finish for one record before the next begins. A record
' counts only when enveloping succeeds: its Evento is appended to the caller's eventoList and the
' record goes into the returned list. On any exception, the entries this call appended are trimmed
' away and Nothing is returned.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

Public Class S2190

#Region "Enums"

    Public Enum TipoInscricao
        CNPJ = 1
        CPF = 2
    End Enum

    Public Enum TipoAplicativo
        Empregador = 1
        Governamental = 2
    End Enum


#End Region

    ''' <summary>
    ''' Opens the file with File.Open defaults (read/write, no sharing) and closes it at once. It
    ''' returns True only when the IOException's code is 32 or 33, the Windows sharing and lock
    ''' violations. Any other IOException, such as a missing file, gives False, and exceptions that
    ''' are not IOExceptions propagate.
    ''' </summary>
    Public Function ArquivoEmUso(arquivo As String) As Boolean
        Try
            Using File.Open(arquivo, FileMode.Open)
            End Using
        Catch ex As IOException
            ' Masking with 65535 keeps the low word of the HRESULT. For example, 0x80070020
            ' becomes 0x20, which is 32.
            Dim codigoErro As Integer = Marshal.GetHRForException(ex) And 65535
            Return codigoErro = 32 OrElse codigoErro = 33
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Gerar Evento de Cadastro Preliminar
    ''' </summary>
    ''' <param name="eventoList">Lista de Eventos preenchida afora para retorno</param>
    Public Function Gera(eventoList As List(Of Evento), Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2190Mapping)
        ' This baseline count lets both failure paths cut eventoList back to its size on entry. A
        ' Nothing list counts as 0.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            'Objeto lista para retorno
            Dim lista As New List(Of S2190Mapping)
            'Lista para funcionário
            Dim s2190List As List(Of S2190Mapping) = New S2190Business().RETORNA_DADOS(listaNumeroRecibo)

            'Objeto Evento
            Dim evento As Evento = New Evento
            'Contador para nomear pk
            Dim contador = 0

            ' The progress bar runs from 0 to the number of records and is advanced once per
            ' record at the end of the loop.
            PrincipalForm.BarraCarregamento.EditValue = 0
            PrincipalForm.BarraCarregamento.Properties.Maximum = s2190List.Count
            'Tags do S-2190
            For Each item In s2190List

                evento = New Evento
                evento.Nome = "S2190"
                evento.Descricao = "Admissão de Trabalhador - Registros Preliminar"
                evento.Grupo = CInt(New Utils().GetGrupo(evento.Nome))
                ' The same namespace string is rebuilt for the xmlns attribute when writing. Both
                ' places must change together or the document will not match its declared schema.
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtAdmPrelim/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                ' The month is zero-padded, so Mes "3" yields "-03".
                evento.IniValid = Ano & "-" & Mes.PadLeft(2, "0")
                evento.FimValid = ""

                Dim um = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                'Carrega a Tag do S-2190
                Using writer As New XmlTextWriter(CaminhoPastaXml & "\evento.xml", Nothing)

                    ' The Id is GetID(CNPJEmpregador, 8) followed by a five-digit counter, for
                    ' example contador 7 gives "00007". The counter restarts at 0 on every call.
                    ' The Id is also stored on the record and written as the evtAdmPrelim Id
                    ' attribute.
                    evento.Id = Utils.GetID(CNPJEmpregador, 8) & contador.ToString.PadLeft(5, "0")
                    contador += 1

                    'Para o XML
                    item.IdESocial = evento.Id

                    writer.Formatting = Formatting.Indented
                    writer.WriteStartDocument()
                    writer.WriteStartElement("eSocial")
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtAdmPrelim/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial))
                    writer.WriteStartElement("evtAdmPrelim") '-------------------------------------------------------> evtAdmPrelim
                    writer.WriteAttributeString("Id", item.IdESocial)
                    writer.WriteStartElement("ideEvento")
                    writer.WriteElementString("indRetif", ExtendedMethods.IntegerToString(item.indRetif))
                    ' nrRecibo is written only when the record carries one.
                    If Not String.IsNullOrEmpty(item.nrRecibo) Then writer.WriteElementString("nrRecibo", item.nrRecibo)
                    writer.WriteElementString("tpAmb", TipoAmbiente.Value)
                    writer.WriteElementString("procEmi", item.procEmi.Value)
                    writer.WriteElementString("verProc", VersaoAplicativoEsocial)
                    writer.WriteEndElement()
                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", item.tpInsc.Value)
                    ' For a CNPJ only the first 8 characters of nrInsc are sent. A shorter value,
                    ' or a CPF, is passed through whole.
                    writer.WriteElementString("nrInsc", If(CInt(item.tpInsc.Value) = TipoInscricao.CNPJ, Mid(item.nrInsc, 1, 8), item.nrInsc))
                    writer.WriteEndElement() '-------------------------------------------------------> ideEmpregador
                    writer.WriteStartElement("infoRegPrelim")
                    writer.WriteElementString("cpfTrab", item.Cpf)
                    writer.WriteElementString("dtNascto", ExtendedMethods.DateToString(item.dtNascto))
                    writer.WriteElementString("dtAdm", ExtendedMethods.DateToString(item.dtAdm))
                    ' matricula is always written, even when StringOrNothing yields nothing.
                    writer.WriteElementString("matricula", ExtendedMethods.StringOrNothing(item.Matricula))
                    writer.WriteElementString("codCateg", ExtendedMethods.IntegerToString(item.codCateg))
                    ' natAtividade is left out when its integer converts to an empty string.
                    If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(item.natAtividade)) Then writer.WriteElementString("natAtividade", ExtendedMethods.IntegerToString(item.natAtividade))
                    ' Or does not short-circuit, so all five conversions run. The infoRegCTPS
                    ' group is opened when any one of them has a value. Once it is open, the first
                    ' four fields are written even if empty, and only dtTerm stays optional.
                    If Not String.IsNullOrEmpty(ExtendedMethods.StringOrNothing(item.CBOCargo)) Or
                                Not String.IsNullOrEmpty(ExtendedMethods.DecimalToString(item.vrSalFx)) Or
                                Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(item.undSalFixo)) Or
                                Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(item.tpContr)) Or
                                Not String.IsNullOrEmpty(ExtendedMethods.DateToString(item.dtTerm)) Then
                        writer.WriteStartElement("infoRegCTPS")
                        writer.WriteElementString("CBOCargo", ExtendedMethods.StringOrNothing(item.CBOCargo))
                        writer.WriteElementString("vrSalFx", ExtendedMethods.DecimalToString(item.vrSalFx))
                        writer.WriteElementString("undSalFixo", ExtendedMethods.IntegerToString(item.undSalFixo))
                        writer.WriteElementString("tpContr", ExtendedMethods.IntegerToString(item.tpContr))
                        If Not String.IsNullOrEmpty(ExtendedMethods.DateToString(item.dtTerm)) Then writer.WriteElementString("dtTerm", ExtendedMethods.DateToString(item.dtTerm))
                        writer.WriteEndElement()
                    End If
                    ' These end calls close infoRegPrelim, evtAdmPrelim and eSocial in that order.
                    ' Each one must stay paired with its start element.
                    writer.WriteEndElement() '-------------------------------------------------------> infoRegPrelim
                    writer.WriteEndElement() '-------------------------------------------------------> evtAdmPrelim
                    writer.WriteEndElement() '-------------------------------------------------------> eSocial
                    ' Closing here flushes evento.xml before signing reads it, instead of waiting
                    ' for End Using.
                    writer.Close()
                    writer.Dispose()

                End Using

                ' A signing failure ends the whole run with Nothing. Employees already processed
                ' are dropped from the result, and their events are removed from eventoList.
                If Not New Utils().SignXmlFile2(CaminhoPastaXml & "\evento.xml", CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If
                um = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                'Envelopa o XML
                If New Utils().Envelopar(evento) Then
                    um = ArquivoEmUso(CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(evento)
                    lista.Add(item)
                End If

                ' DoEvents lets the form repaint the progress bar and respond during a long run.
                Application.DoEvents()

                PrincipalForm.BarraCarregamento.EditValue += 1

            Next

            'Retorna a lista após o processo
            Return lista

        Catch ex As Exception
            ' Same rollback as the signing failure path. The full exception text is shown to the
            ' user, and the caller gets Nothing in both cases.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
