' Builds an evtIrrfBenef XML event for each S5002Mapping row that S5002Business supplies. It
' follows the same write, sign into eventoSigned.xml and Envelopar sequence as S5001, sharing the
' same evento.xml in Shared.CaminhoPastaXml. Unlike S5001, when signing fails or an exception
' occurs it removes every event this call added to eventoList before returning Nothing.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Xml.Serialization
Imports Dapper

Public Class S5002

    ''' <summary>
    ''' Opens and immediately closes the file. It returns True only for an IOException whose
    ''' HRESULT, masked to its low 16 bits, is 32 or 33, and False otherwise.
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
    ''' Returns the enveloped rows, or Nothing if signing fails or any exception occurs. Both
    ''' remove the events this call appended to eventoList.
    ''' </summary>
    Public Function Gera(eventoList As List(Of Evento)) As List(Of S5002Mapping)
        ' Records the list size on entry so that rollback removes only this call's additions. For
        ' example, with 4 events on entry and 2 added, RemoveRange(4, 2) restores the original 4.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim mapping As New List(Of S5002Mapping)

            ' Rows are loaded here by S5002Business().Get() instead of being passed in by the
            ' caller.
            Dim s5002List As List(Of S5002Mapping) = New S5002Business().Get()

            Dim evt As New Evento
            Dim i As Integer = 0
            For Each s5002 As S5002Mapping In s5002List

                evt = New Evento

                evt.Nome = "S5002"
                evt.Descricao = "- Imposto de Renda Retido na Fonte"
                evt.Grupo = New Utils().GetGrupo(evt.Nome)
                evt.Schema = "http://www.esocial.gov.br/schema/evt/evtIrrfBenef/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evt.Nome), [Shared].VersaoEsocial)
                evt.XSD = Utils.eventoXml(evt.Nome)
                evt.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                evt.FimValid = ""

                Dim ret As Boolean = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                Using writer As XmlTextWriter = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)

                    Dim retificacao As Boolean = False

                    ' Same Id rule as S5001: "0" or Nothing gets a new GetID-plus-counter Id. Any
                    ' other value prompts the user, and No skips the row.
                    If s5002.IdESocial = "0" OrElse IsNothing(s5002.IdESocial) Then
                        evt.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & i.ToString.PadLeft(5, "0")
                        i += 1
                    Else
                        If Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S5002 já enviado", vbYesNo) = Windows.Forms.DialogResult.Yes Then
                            evt.Id = s5002.IdESocial
                            retificacao = True
                        Else
                            Continue For
                        End If
                    End If

                    s5002.IdESocial = evt.Id

                    writer.Formatting = Formatting.Indented
                    writer.WriteStartDocument()
                    writer.WriteStartElement("eSocial")
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtIrrfBenef/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evt.Nome), [Shared].VersaoEsocial))
                    writer.WriteStartElement("evtIrrfBenef")
                    writer.WriteAttributeString("Id", s5002.IdESocial)

                    writer.WriteStartElement("ideEvento")
                    ' nrRecArqBase and nrInsc are written as stored, with no StringOrNothing
                    ' wrapper, and ideEvento has no indApuracao.
                    writer.WriteElementString("nrRecArqBase", s5002.nrRecArqBase)
                    writer.WriteElementString("perApur", s5002.perApur)
                    writer.WriteEndElement()

                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", IntegerToString(s5002.tpInsc))
                    writer.WriteElementString("nrInsc", s5002.nrInsc)
                    writer.WriteEndElement()

                    writer.WriteStartElement("ideTrabalhador")
                    writer.WriteElementString("cpfBenef", s5002.cpf)

                    ' listaDmDev and each listaInforIR are iterated without a Nothing check. A
                    ' Nothing list throws, which leads to the rollback in the Catch block.
                    For Each dmDev As S5002DmDev In s5002.listaDmDev
                        writer.WriteStartElement("dmDev")
                        writer.WriteElementString("perRef", dmDev.perRef)
                        writer.WriteElementString("ideDmDev", dmDev.ideDmDev)
                        writer.WriteElementString("tpPgto", IntegerToString(dmDev.tpPgto))
                        writer.WriteElementString("dtPgto", DateToString(dmDev.dtPgto))
                        writer.WriteElementString("codCateg", IntegerToString(dmDev.codCateg))

                        For Each inforIR As S5002InfoIR In dmDev.listaInforIR
                            writer.WriteStartElement("infoIR")
                            writer.WriteElementString("tpInfoIR", IntegerToString(inforIR.tpInfoIR))
                            writer.WriteElementString("valor", DecimalToString(inforIR.valor))
                            writer.WriteEndElement()
                        Next

                        writer.WriteEndElement()
                    Next

                    ' Closes ideTrabalhador after all dmDev children. The next two ends close
                    ' evtIrrfBenef and eSocial.
                    writer.WriteEndElement()

                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.Close()
                    writer.Dispose()
                End Using

                If Not New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    ' When signing fails, this call's events are removed from eventoList, and Exit
                    ' Function then returns Nothing.
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Exit Function
                End If
                ret = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                ' The event and row are recorded only when Envelopar returns True. Otherwise the
                ' row is dropped without a message.
                If New Utils().Envelopar(evt) Then
                    ret = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(evt)
                    mapping.Add(s5002)
                End If

            Next

            Return mapping
        Catch ex As Exception
            ' Rolls back this call's appended events before showing the exception text and
            ' returning Nothing.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

End Class
