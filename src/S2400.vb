' Builds one S2400 start-of-benefit registration event (public-entity beneficiary) as XML for each
' record that S2400Business loads. Each record is written to evento.xml, signed into
' eventoSigned.xml and enveloped, in that fixed order, before the next one. Gera appends enveloped
' events to the caller's eventoList and removes its additions on failure. Unlike S2399, it drives
' the main form's progress bar and yields to the UI between records, and it takes the ideEvento
' and employer fields from the record rather than from Shared.
Imports System.IO
Imports System.Security.Cryptography.Xml
Imports System.Xml

Public Class S2400

    ''' <summary>
    ''' Probes whether a file is locked by opening and closing it. Only sharing (32) and lock (33)
    ''' violations return True. A missing file returns False, and non-IO exceptions propagate.
    ''' </summary>
    Function ArquivoEmUso(ByVal arquivo As String) As Boolean

        Const ERROR_SHARING_VIOLATION = 32
        Const ERROR_LOCK_VIOLATION = 33

        Try

            Using File.Open(arquivo, FileMode.Open)

            End Using

        Catch exIO As IOException
            ' Keeps the low 16 bits of the HRESULT, so 0x80070021 gives 33.
            Dim errorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(exIO) And ((1 << 16) - 1)
            Return errorCode = ERROR_SHARING_VIOLATION OrElse errorCode = ERROR_LOCK_VIOLATION
        End Try

        Return False
    End Function

    ''' <summary>
    ''' For each record, writes evento.xml, signs it into eventoSigned.xml and envelopes it. Only
    ''' enveloped records reach eventoList and the returned list. Returns Nothing if signing fails
    ''' or anything throws. Both remove the events this call added to
    ''' eventoList.
    ''' </summary>
    Function Gera(ByVal eventoList As List(Of Evento), Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2400Mapping)

        ' Snapshots the list size before anything is added, so both failure paths can trim back to
        ' exactly this count. A Nothing list counts as 0.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim resultList As List(Of S2400Mapping) = New List(Of S2400Mapping)

            Dim retorno As List(Of S2400Mapping) = New S2400Business().RETORNA_DADOS(listaNumeroRecibo)

            PrincipalForm.BarraCarregamento.EditValue = 0
            ' The bar's maximum is the record count. Each record advances it by exactly one,
            ' whether skipped, enveloped or not.
            PrincipalForm.BarraCarregamento.Properties.Maximum = retorno.Count

            Dim evento As Evento = New Evento
            Dim contId As Integer = 0

            For Each item As S2400Mapping In retorno
                evento = New Evento
                evento.Nome = "S2400"

                item.DataHora = Date.Now.ToString("yyyy-MM-dd HH:mm:ss")
                evento.Descricao = "Cadastro de Beneficiário - Entes Públicos - Início"

                evento.Grupo = New Utils().GetGrupo(evento.Nome)

                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenefIn/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)

                evento.IniValid = [Shared].Ano + "-" + [Shared].Mes.PadLeft(2, CChar("0"))
                evento.FimValid = ""

                Dim retornoEmUso As Boolean = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                Using writer As XmlTextWriter = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)

                    Dim isRetificacao As Boolean = False

                    ' "0" or Nothing means a new event. Any other value means it was already sent,
                    ' and the user is asked to confirm.
                    If (item.IdESocial = "0" OrElse IsNothing(item.IdESocial)) Then
                        ' The CNPJ prefix from GetID is followed by a five-digit counter, so the
                        ' third new record ends in "00002".
                        evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & contId.ToString.PadLeft(5, CChar("0"))

                        'aumenta o contador de Ids a serem gerados
                        contId = contId + 1
                    Else
                        'se já tiver o ID do evento que foi enviado ao eSocial

                        Dim res As DialogResult = Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" + [Shared].Mes + "?", "Evento S2400 já enviado", MsgBoxStyle.YesNo)

                        ' Yes keeps the existing Id for a resend.
                        If res = Windows.Forms.DialogResult.Yes Then
                            evento.Id = item.IdESocial
                            isRetificacao = True
                        Else
                            ' A skipped record still advances the bar, so the count stays aligned
                            ' with the maximum.
                            PrincipalForm.BarraCarregamento.EditValue += 1
                            Continue For
                        End If
                    End If

                    ' The record carries the Id it was written with.
                    item.IdESocial = evento.Id

                    writer.Formatting = Formatting.Indented
                    writer.WriteStartDocument()

                    writer.WriteStartElement("eSocial")
                    ' The same namespace and version as evento.Schema. Changing one requires
                    ' changing the other.
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtCdBenefIn/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))
                    writer.WriteStartElement("evtCdBenefIn")
                    writer.WriteAttributeString("Id", item.IdESocial)

                    'inicio ideEvento
                    writer.WriteStartElement("ideEvento")
                    writer.WriteElementString("indRetif", item.indRetif.IntegerToString())
                    If (Not String.IsNullOrEmpty(item.nrRecibo)) Then
                        writer.WriteElementString("nrRecibo", item.nrRecibo)
                    End If
                    ' tpAmb, procEmi and verProc come from the loaded record, not from Shared.
                    writer.WriteElementString("tpAmb", item.tpAmb.IntegerToString())
                    writer.WriteElementString("procEmi", item.procEmi.IntegerToString())
                    writer.WriteElementString("verProc", item.verProc)
                    writer.WriteEndElement()
                    'fim ideEvento

                    'inicio ideEmpregador
                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", item.tpInsc.IntegerToString())
                    ' The employer number is written as loaded, without truncation.
                    writer.WriteElementString("nrInsc", item.nrInsc)
                    writer.WriteEndElement()
                    'fim ideEmpregador

                    'inicio beneficiario
                    writer.WriteStartElement("beneficiario")
                    writer.WriteElementString("cpfBenef", item.Cpf)
                    writer.WriteElementString("nmBenefic", item.nmBenefic)
                    writer.WriteElementString("dtNascto", item.dtNascto.DateToString())
                    writer.WriteElementString("dtInicio", item.dtInicio.DateToString())
                    If (Not String.IsNullOrEmpty(item.sexo)) Then writer.WriteElementString("sexo", item.sexo)
                    writer.WriteElementString("racaCor", item.racaCor.IntegerToString())
                    ' estCiv and dtIncFisMen are omitted when their formatters return an empty
                    ' string.
                    If (Not String.IsNullOrEmpty(item.estCiv.IntegerToString())) Then writer.WriteElementString("estCiv", item.estCiv.IntegerToString())
                    writer.WriteElementString("incFisMen", item.incFisMen)
                    If (Not String.IsNullOrEmpty(item.dtIncFisMen.DateToString())) Then writer.WriteElementString("dtIncFisMen", item.dtIncFisMen.DateToString())

                    ' The address is always written as a Brazilian address. dscLograd, nrLograd,
                    ' cep, codMunic and uf are mandatory, and the rest are optional.
                    writer.WriteStartElement("endereco")
                    writer.WriteStartElement("brasil")
                    If (Not String.IsNullOrEmpty(item.tpLograd_brasil)) Then writer.WriteElementString("tpLograd", item.tpLograd_brasil)
                    writer.WriteElementString("dscLograd", item.dscLograd_brasil)
                    writer.WriteElementString("nrLograd", item.nrLograd_brasil)
                    If (Not String.IsNullOrEmpty(item.complemento_brasil)) Then writer.WriteElementString("complemento", item.complemento_brasil)
                    If (Not String.IsNullOrEmpty(item.bairro_brasil)) Then writer.WriteElementString("bairro", item.bairro_brasil)
                    writer.WriteElementString("cep", item.cep_brasil)
                    writer.WriteElementString("codMunic", item.codMunic_brasil.IntegerToString())
                    writer.WriteElementString("uf", item.uf_brasil)
                    writer.WriteEndElement()
                    writer.WriteEndElement()

                    ' Dependents are optional as a whole. A Nothing list writes no dependente
                    ' elements.
                    If (Not IsNothing(item.listaDependentes)) Then
                        For Each itemListaDependente As S2400Dependente In item.listaDependentes
                            writer.WriteStartElement("dependente")
                            writer.WriteElementString("tpDep", itemListaDependente.tpDep)
                            writer.WriteElementString("nmDep", itemListaDependente.nmDep)
                            writer.WriteElementString("dtNascto", itemListaDependente.dtNascto.DateToString())
                            If (Not String.IsNullOrEmpty(itemListaDependente.cpfDep)) Then writer.WriteElementString("cpfDep", itemListaDependente.cpfDep)
                            If (Not String.IsNullOrEmpty(itemListaDependente.sexoDep)) Then writer.WriteElementString("sexoDep", itemListaDependente.sexoDep)
                            writer.WriteElementString("depIRRF", itemListaDependente.depIRRF)
                            writer.WriteElementString("incFisMen", itemListaDependente.incFisMen)
                            writer.WriteEndElement()
                        Next
                    End If

                    writer.WriteEndElement()
                    'fim beneficiario

                    writer.WriteEndElement()
                    ' These close evtCdBenefIn and then the eSocial root.
                    writer.WriteEndElement()

                    ' Flushes and releases evento.xml so signing reads the complete document.
                    writer.Close()
                    writer.Dispose()
                End Using

                Dim resultAssinatura As Boolean = New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)
                If Not resultAssinatura Then
                    ' Trims this call's additions. For example, with qtdInicial 2 and Count 4, two
                    ' events are removed. The bar is left where it stopped.
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If
                retornoEmUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                ' A False result drops the record but the loop continues.
                Dim isEnveloped = New Utils().Envelopar(evento)
                If isEnveloped = True Then

                    retornoEmUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                    ' eventoList must not be Nothing here. Adding both entries together keeps
                    ' eventoList's new tail and resultList the same length and order.
                    eventoList.Add(evento)
                    resultList.Add(item)

                End If

                ' Lets the form repaint and handle input during a long batch, before the bar
                ' advances for this record.
                Application.DoEvents()
                PrincipalForm.BarraCarregamento.EditValue += 1
            Next

            Return resultList
        Catch ex As Exception
            ' Any exception trims eventoList back to its entry size, shows the full exception
            ' text, and returns Nothing.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function
End Class
