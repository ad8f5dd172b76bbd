' Builds evtAvPrevio event XML for each record that S2250Business returns, following the same path
' as S2245: assign or reuse an ID, write evento.xml, sign it into eventoSigned.xml, envelope it
' and collect the results. Each record's TipoDeAviso chooses whether a detAvPrevio or a
' cancAvPrevio block is written. The files under [Shared].CaminhoPastaXml are rewritten for every
' record, so one record's steps finish before the next record begins.
Imports System.Xml
Public Class S2250

    ''' <summary>
    ''' Gera compares these values with item.TipoDeAviso: 1 writes detAvPrevio and 2 writes
    ''' cancAvPrevio.
    ''' </summary>
    Public Enum TipoDeAviso
        Confirma = 1
        Cancelamento = 2
    End Enum

    ''' <summary>
    ''' Returns True only for an IOException whose HRESULT low 16 bits equal 32 or 33. Any other
    ''' IOException, or a successful open, gives False.
    ''' </summary>
    Public Function ArquivoEmUso(arquivo As String) As Boolean
        Try
            'verifica se o arquivo está em uso
            Using System.IO.File.Open(arquivo, IO.FileMode.Open)
            End Using
        Catch ex As IO.IOException
            ' For example, &H80070021 masked with 65535 leaves 33, which returns True.
            Dim errorCode As Integer = System.Runtime.InteropServices.Marshal.GetHRForException(ex) And ((1 << 16) - 1)
            Return errorCode = 32 OrElse errorCode = 33
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns the enveloped records, or Nothing when signing fails or an exception occurs. Both of
    ''' those paths remove the events this call added to eventoList.
    ''' </summary>
    Public Function Gera(eventoList As List(Of Evento)) As List(Of S2250Mapping)
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim dadosLista As New List(Of S2250Mapping)
            Dim dados = New S2250Business().Get()

            Dim evento As New Evento
            ' Read once. The counter advances only when a record needs a new ID, giving each new
            ' ID in this run a distinct five-digit suffix.
            Dim maxId As Integer = New S2250Business().MaxID()
            For Each item In dados
                evento = New Evento
                evento.Nome = "S2250"

                evento.Descricao = "Treinamentos, Capacitações, Exercícios Simulados e Outras Anotações"
                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtAvPrevio/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                ' The month is zero-padded, so Mes "7" gives a value ending in -07.
                evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                evento.FimValid = ""

                ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                Using tw = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                    Dim confirmaModificacao = False
                    ' VB treats Nothing as an empty string in this comparison, so a missing ID
                    ' fails the "0" test without throwing and is caught by IsNothing.
                    If (item.IdESocial = "0") OrElse IsNothing(item.IdESocial) Then
                        ' For example, maxId 7 yields the GetID prefix followed by 00007.
                        evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & maxId.ToString().PadLeft(5, "0")
                        maxId = maxId + 1
                    Else
                        'PERGUNTA SE QUER FAZER UMA RETIFICAÇÃO MODIFICAÇÃO OU ENVIA UMA NOVA REQUISIÇÃO DE CADASTRO 
                        Dim retorno = Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S2206 já enviado", MsgBoxStyle.YesNo)
                        If retorno = DialogResult.Yes Then
                            evento.Id = item.IdESocial
                            confirmaModificacao = True
                        Else
                            ' Skipping leaves the Using block, which disposes the writer. The
                            ' record is neither signed nor returned.
                            Continue For
                        End If
                    End If
                    ' The record keeps the ID written into the XML, so callers receive it with the
                    ' returned record.
                    item.IdESocial = evento.Id

                    tw.Formatting = Formatting.Indented

                    tw.WriteStartDocument()
                    tw.WriteStartElement("eSocial")
                    tw.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtAvPrevio/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))
                    tw.WriteStartElement("evtAvPrevio")
                    tw.WriteAttributeString("Id", item.IdESocial)
                    tw.WriteStartElement("ideEvento")
                    tw.WriteElementString("indRetif", ExtendedMethods.IntegerToString(item.indRetif))
                    If Not String.IsNullOrEmpty(item.nrRecibo) Then
                        tw.WriteElementString("nrRecibo", item.nrRecibo)
                    End If
                    tw.WriteElementString("tpAmb", [Shared].TipoAmbiente)
                    tw.WriteElementString("procEmi", ExtendedMethods.IntegerToString(item.procEmi))
                    tw.WriteElementString("verProc", item.verProc)
                    tw.WriteEndElement()
                    tw.WriteStartElement("ideEmpregador")
                    tw.WriteElementString("tpInsc", ExtendedMethods.IntegerToString(item.tpInsc))
                    tw.WriteElementString("nrInsc", item.nrInsc)
                    tw.WriteEndElement()
                    tw.WriteStartElement("ideVinculo")
                    tw.WriteElementString("cpfTrab", item.cpfTrab)
                    If Not String.IsNullOrEmpty(item.nisTrab) Then
                        tw.WriteElementString("nisTrab", item.nisTrab)
                    End If
                    If Not String.IsNullOrEmpty(item.matricula) Then
                        tw.WriteElementString("matricula", item.matricula)
                    End If
                    tw.WriteEndElement()
                    tw.WriteStartElement("infoAvPrevio")
                    ' The two checks are independent. Value 1 writes only detAvPrevio, value 2
                    ' writes only cancAvPrevio, and any other value leaves infoAvPrevio empty.
                    If item.TipoDeAviso = TipoDeAviso.Confirma Then
                        tw.WriteStartElement("detAvPrevio")
                        tw.WriteElementString("dtAvPrv", ExtendedMethods.DateToString(item.dtAvPrv))
                        tw.WriteElementString("dtPrevDeslig", ExtendedMethods.DateToString(item.dtPrevDeslig))
                        tw.WriteElementString("tpAvPrevio", ExtendedMethods.IntegerToString(item.tpAvPrevio))
                        If Not String.IsNullOrEmpty(item.observacao_detAvPrevio) Then
                            tw.WriteElementString("observacao", item.observacao_detAvPrevio)
                        End If
                        tw.WriteEndElement()
                    End If
                    If item.TipoDeAviso = TipoDeAviso.Cancelamento Then
                        tw.WriteStartElement("cancAvPrevio")
                        tw.WriteElementString("dtCancAvPrv", ExtendedMethods.DateToString(item.dtCancAvPrv))
                        If Not String.IsNullOrEmpty(item.observacao_cancAvPrevio) Then
                            ' observacao is optional here and is written between dtCancAvPrv and
                            ' mtvCancAvPrevio.
                            tw.WriteElementString("observacao", item.observacao_cancAvPrevio)
                        End If
                        tw.WriteElementString("mtvCancAvPrevio", ExtendedMethods.IntegerToString(item.mtvCancAvPrevio))
                        tw.WriteEndElement()
                    End If

                    ' These close infoAvPrevio, evtAvPrevio and eSocial, the innermost first.
                    tw.WriteEndElement()
                    tw.WriteEndElement()
                    tw.WriteEndElement()
                    ' Closing flushes evento.xml before the signing step reads it.
                    tw.Close()
                    tw.Dispose()
                End Using

                ' A False result ends the run. Records gathered so far are dropped, and this
                ' call's events are removed from eventoList.
                Dim assinouEvento = New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)
                If Not assinouEvento Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' Only a successful Envelopar keeps the event and the record. If eventoList is
                ' Nothing, Add throws, and the Catch returns Nothing.
                Dim ok = New Utils().Envelopar(evento)
                If ok Then
                    ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(evento)
                    dadosLista.Add(item)
                End If
            Next

            Return dadosLista
        Catch ex As Exception
            ' Errors show a message, remove the events this call appended to eventoList and
            ' return Nothing.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S2250!", ex.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try
    End Function
End Class
