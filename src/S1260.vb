' Builds, signs and envelopes one evtComProd XML event per S1260 record, describing a rural
' establishment's sales by type, with buyers, invoices and court processes. Gera writes each
' record to evento.xml in the process's current directory, signs it into eventoSigned.xml, then
' calls Utils.Envelopar. Each record overwrites the same files, so all three steps finish before
' the next record starts. Enveloped events are appended to the caller's eventoList. A signing
' failure or exception removes them again and returns Nothing.
Imports System.IO
Imports System.Xml

Public Class S1260

    ''' <summary>
    ''' Reports whether another handle holds the file. File.Open with only a mode requests
    ''' read/write with no sharing, and only Win32 codes 32 and 33 count as in use. Other
    ''' IOExceptions give False; non-IO exceptions reach the caller.
    ''' </summary>
    Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            Using File.Open(arquivo, FileMode.Open)
            End Using
        Catch exc As IOException
            ' Example: HRESULT 0x80070021 And &HFFFF = 33, a lock violation, so True.
            Dim codigoErro As Integer = Runtime.InteropServices.Marshal.GetHRForException(exc) And &HFFFF
            Return codigoErro = 32 OrElse codigoErro = 33
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the enveloped records, or Nothing when signing fails or anything throws. Both remove
    ''' the events this call added to eventoList; an exception also shows a message.
    ''' </summary>
    Function Gera(eventoList As List(Of Evento)) As List(Of S1260Mapping)

        ' Entry count of the caller's list, used to remove only this call's events on failure.
        ' With 4 events on entry and 1 added, RemoveRange(4, 1) restores the 4.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim retorno As New List(Of S1260Mapping)

            Dim listaS1260 As List(Of S1260Mapping) = New S1260Business().Get()


            Dim evento As New Evento
            ' Numbering continues from MaxID's result; each new Id takes the current value, then
            ' it is incremented.
            Dim sequencia As Integer = New S1260Business().MaxID()

            For Each item In listaS1260

                ' A fresh Evento per record, so each entry added to eventoList is a separate
                ' object.
                evento = New Evento
                evento.Nome = "S1260"
                evento.Descricao = "Comercialização da Produção Rural Pessoa Física"
                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtComProd/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                evento.FimValid = ""
                Dim arquivoOcupado As Boolean = ArquivoEmUso("evento.xml")
                ' A relative path, so evento.xml is created or truncated in the current directory.
                ' Exiting the Using, including by Continue For, releases it.
                Using writer As XmlTextWriter = New XmlTextWriter("evento.xml", Nothing)
                    Dim alterado As Boolean = False
                    ' An Id of "0" or Nothing means never sent and gets a new Id. Nothing compares
                    ' as empty, so no exception.
                    If (item.IdESocial = "0" OrElse IsNothing(item.IdESocial)) Then
                        ' Employer prefix from GetID followed by sequencia padded to five digits,
                        ' e.g. 12 becomes "00012".
                        evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & sequencia.ToString.PadLeft(5, "0")
                        sequencia += 1
                    Else
                        ' For a record already sent, Yes resends it under its existing Id. No
                        ' skips it: nothing is signed, enveloped or returned.
                        If (Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S1260 já enviado", vbYesNo) = DialogResult.Yes) Then
                            evento.Id = item.IdESocial
                            alterado = True
                        Else
                            Continue For
                        End If
                    End If
                    ' The Id attribute below reads the Id from the record, and the returned record
                    ' keeps it.
                    item.IdESocial = evento.Id
                    writer.Formatting = Formatting.Indented

                    'INICIO DO XML
                    writer.WriteStartDocument()
                    'START TAG OF THE FIRST ROOT NODE
                    writer.WriteStartElement("eSocial")
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtComProd/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))

                    'TAG COMPLEMENTAR
                    writer.WriteStartElement("evtComProd")
                    writer.WriteAttributeString("Id", item.IdESocial)

                    writer.WriteStartElement("ideEvento")
                    writer.WriteElementString("indRetif", item.indRetif.IntegerToString)
                    If Not String.IsNullOrEmpty(item.nrRecibo) Then
                        writer.WriteElementString("nrRecibo", item.nrRecibo)
                    End If

                    writer.WriteElementString("perApur", item.perApur)
                    If Not String.IsNullOrEmpty(item.indGuia.IntegerToString) Then
                        writer.WriteElementString("indGuia", item.indGuia.IntegerToString)
                    End If
                ' tpAmb comes from [Shared].TipoAmbiente, not from the record.
                writer.WriteElementString("tpAmb", [Shared].TipoAmbiente)
                    writer.WriteElementString("procEmi", item.procEmi.IntegerToString)
                    writer.WriteElementString("verProc", item.verProc)
                    writer.WriteEndElement()

                    writer.WriteStartElement("ideEmpregador")
                writer.WriteElementString("tpInsc", item.tpInsc.IntegerToString)
                writer.WriteElementString("nrInsc", item.nrInsc)
                writer.WriteEndElement()

                ' infoComProd holds a single ideEstabel, and every tpComerc entry is written
                ' inside it.
                writer.WriteStartElement("infoComProd")
                writer.WriteStartElement("ideEstabel")
                writer.WriteElementString("nrInscEstabRural", item.nrInscEstabRural)

                ' listaTpComerc must not be Nothing, or the loop throws into the Catch. Each entry
                ' writes indComerc and vrTotCom, then its buyers and court processes.
                For Each lista In item.listaTpComerc
                    writer.WriteStartElement("tpComerc")
                    writer.WriteElementString("indComerc", lista.indComerc.IntegerToString)
                    writer.WriteElementString("vrTotCom", lista.vrTotCom.DecimalToString)
                    ' Buyers are optional. Each ideAdquir writes its own nfs invoices when that
                    ' list is present.
                    If Not IsNothing(lista.listaIdeAdquir) Then

                        For Each listaIdeAdquir In lista.listaIdeAdquir
                            writer.WriteStartElement("ideAdquir")
                            writer.WriteElementString("tpInsc", listaIdeAdquir.tpInsc.IntegerToString)
                            writer.WriteElementString("nrInsc", listaIdeAdquir.nrInsc)
                            writer.WriteElementString("vrComerc", listaIdeAdquir.vrComerc.DecimalToString)

                            If Not IsNothing(listaIdeAdquir.listaNfs) Then
                                For Each listaNfs In listaIdeAdquir.listaNfs
                                    writer.WriteStartElement("nfs")
                                    writer.WriteElementString("serie", listaNfs.serie)
                                    writer.WriteElementString("nrDocto", listaNfs.nrDocto)
                                    writer.WriteElementString("dtEmisNF", listaNfs.dtEmisNF.DateToString)
                                    writer.WriteElementString("vlrBruto", listaNfs.vlrBruto.DecimalToString)
                                    writer.WriteElementString("vrCPDescPR", listaNfs.vrCPDescPR.DecimalToString)
                                    writer.WriteElementString("vrRatDescPR", listaNfs.vrRatDescPR.DecimalToString)
                                    writer.WriteElementString("vrSenarDesc", listaNfs.vrSenarDesc.DecimalToString)
                                    writer.WriteEndElement()
                                Next
                            End If
                            writer.WriteEndElement()
                        Next
                    End If
                    ' Court processes are optional. The three suspended amounts are each omitted
                    ' when their string is empty, while tpProc, nrProc and codSusp are always
                    ' written.
                    If Not IsNothing(lista.listaInfoProcJud) Then
                        For Each listaInfoProcJud In lista.listaInfoProcJud
                            writer.WriteStartElement("infoProcJud")
                            writer.WriteElementString("tpProc", listaInfoProcJud.tpProc.IntegerToString)
                            writer.WriteElementString("nrProc", listaInfoProcJud.nrProc)
                            writer.WriteElementString("codSusp", listaInfoProcJud.codSusp.IntegerToString)
                            If Not String.IsNullOrEmpty(listaInfoProcJud.vrCPSusp.DecimalToString) Then
                                writer.WriteElementString("vrCPSusp", listaInfoProcJud.vrCPSusp.DecimalToString)
                            End If
                            If Not String.IsNullOrEmpty(listaInfoProcJud.vrRatSusp.DecimalToString) Then
                                writer.WriteElementString("vrRatSusp", listaInfoProcJud.vrRatSusp.DecimalToString)
                            End If
                            If Not String.IsNullOrEmpty(listaInfoProcJud.vrSenarSusp.DecimalToString) Then
                                writer.WriteElementString("vrSenarSusp", listaInfoProcJud.vrSenarSusp.DecimalToString)
                            End If
                            writer.WriteEndElement()

                        Next
                    End If
                    writer.WriteEndElement()
                Next

                ' Closes ideEstabel, then infoComProd, evtComProd and eSocial in turn.
                writer.WriteEndElement()

                writer.WriteEndElement()

                    'END TAG OF THE FIRST ROOT NODE
                    writer.WriteEndElement()

                    'END OF THE XML
                    writer.WriteEndElement()

                    writer.Close()
                    writer.Dispose()
                End Using

                ' Signing reads the just-closed evento.xml. A False result removes this call's
                ' events and returns Nothing, discarding records already enveloped.
                Dim assinado As Boolean = New Utils().SignXmlFile2("evento.xml", "eventoSigned.xml", [Shared].Certificado)
                If Not assinado Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If
                arquivoOcupado = ArquivoEmUso("evento.xml")
                ' Only an event that envelopes successfully joins eventoList and has its record
                ' returned. On False the record is dropped and the loop continues.
                If New Utils().Envelopar(evento) Then
                    arquivoOcupado = ArquivoEmUso("evento.xml")
                    eventoList.Add(evento)
                    retorno.Add(item)
                End If
            Next

            Return retorno

        Catch ex As Exception
            ' Same rollback as the signing failure, then the exception text is shown. Nothing is
            ' returned whichever button is pressed.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S1260!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try
    End Function

End Class
