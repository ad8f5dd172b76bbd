' Builds, signs and envelopes one beneficiary-change XML event for each record that
' S2405Business.RETORNA_DADOS returns. It collects the accepted records, and their Evento objects
' go into the caller's list. Each record is written to evento.xml in CaminhoPastaXml.
' Utils.SignXmlFile2 then signs it into eventoSigned.xml, and the Evento goes to Utils.Envelopar.
' These steps must run in that order, because the next record overwrites both files. The progress
' bar on PrincipalForm follows the loop.
Imports System.IO
Imports System.Xml
Imports DevExpress.XtraEditors

Public Class S2405
    ''' <summary>
    ''' Tries to open the file exclusively. File.Open with only a FileMode asks for read/write
    ''' access with no sharing, so any other open handle makes it fail. A successful open returns
    ''' False.
    ''' </summary>
    Public Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            Using key As IO.FileStream = File.Open(arquivo, FileMode.Open)

            End Using

        Catch e As IOException
            ' The mask (1 << 16) - 1 is 65535 and keeps the low 16 bits of the HRESULT. An HRESULT
            ' of 0x80070020 masks to 32 and returns True, while 0x80070002 masks to 2 and returns
            ' False. Exceptions that are not IOException propagate to the caller.
            Dim errorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(e) And ((1 << 16) - 1)
            Return errorCode = 32 OrElse errorCode = 33
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Each accepted event is added to eventoList as soon as it is built. If signing fails or an
    ''' exception is caught, the caller gets Nothing. Both remove the events
    ''' this call added to eventoList.
    ''' </summary>
    Public Function Gera(ByVal eventoList As List(Of Evento), Optional ByVal listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2405Mapping)
        ' This is the list count before this call adds anything, and rollback removes only from
        ' this index on. If 3 events were present and two were added, RemoveRange(3, 2) brings the
        ' list back to 3.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim S2405List As New List(Of S2405Mapping)

            Dim listaS2405 As New S2405Business
            Dim FilesList As List(Of S2405Mapping)
            FilesList = listaS2405.RETORNA_DADOS(listaNumeroRecibo)
            Dim evento As New Evento

            Dim sequencial As Integer = 0
            ' The bar runs from 0 to the record count. Every path through the loop adds 1,
            ' including a declined record, so the bar reaches Maximum unless signing fails or an
            ' exception ends the loop.
            PrincipalForm.BarraCarregamento.EditValue = 0
            PrincipalForm.BarraCarregamento.Properties.Maximum = FilesList.Count
            For Each file As S2405Mapping In FilesList
                evento = New Evento
                evento.Nome = "S2405"
                file.DataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")

                evento.Descricao = "Cadastro de Beneficiário - Entes Públicos - Alteração"
                evento.Grupo = CInt(New Utils().GetGrupo(evento.Nome))
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenefAlt/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                ' The month is left-padded, so a Mes of "3" gives Ano followed by "-03".
                evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                evento.FimValid = ""

                Dim sA = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                Using sw As XmlTextWriter = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                    Dim verificarAlterar As Boolean = False
                    ' VB string comparison treats Nothing as an empty string, so the "0" test does
                    ' not throw. A record without an Id gets a new one, and a record that already
                    ' has one is sent only if the user answers Yes.
                    If file.IdESocial = "0" OrElse IsNothing(file.IdESocial) Then
                        ' A new Id is the GetID prefix followed by a five-digit counter local to
                        ' this call, so the third generated Id ends in 00002. Only generated Ids
                        ' advance the counter, and it restarts at 0 on each call.
                        evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & sequencial.ToString().PadLeft(5, "0")
                        sequencial = sequencial + 1
                    Else
                        Dim escolha As DialogResult = Utils.MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S2206 já enviado", MsgBoxStyle.YesNo)
                        If escolha = DialogResult.Yes Then
                            evento.Id = file.IdESocial
                            verificarAlterar = True
                        Else
                            ' A skipped record still advances the bar. The writer has already
                            ' created or truncated evento.xml, and leaving the Using block closes
                            ' the file with nothing written.
                            PrincipalForm.BarraCarregamento.EditValue += 1
                            Continue For
                        End If
                    End If

                    ' The Id is written back so the returned record carries the Id used in the
                    ' XML.
                    file.IdESocial = evento.Id

                    sw.Formatting = Formatting.Indented
                    sw.WriteStartDocument()
                    sw.WriteStartElement("eSocial")
                    sw.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtCdBenefAlt/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))

                    sw.WriteStartElement("evtCdBenefAlt")
                    sw.WriteAttributeString("Id", file.IdESocial)

                    sw.WriteStartElement("ideEvento")
                    sw.WriteElementString("indRetif", ExtendedMethods.IntegerToString(file.indRetif))
                    If Not String.IsNullOrEmpty(file.nrRecibo) Then sw.WriteElementString("nrRecibo", file.nrRecibo)
                    sw.WriteElementString("tpAmb", CType([Shared].TipoAmbiente, String))
                    sw.WriteElementString("procEmi", ExtendedMethods.IntegerToString(file.procEmi))
                    sw.WriteElementString("verProc", [Shared].VersaoAplicativoEsocial)
                    sw.WriteEndElement()

                    sw.WriteStartElement("ideEmpregador")
                    sw.WriteElementString("tpInsc", ExtendedMethods.IntegerToString(file.tpInsc))
                    ' Takes the first 8 characters of the shared employer CNPJ.
                    sw.WriteElementString("nrInsc", Mid([Shared].CNPJEmpregador, 1, 8))
                    sw.WriteEndElement()

                    sw.WriteStartElement("ideBenef")
                    sw.WriteElementString("cpfBenef", file.Cpf)
                    sw.WriteEndElement()

                    sw.WriteStartElement("alteracao")
                    sw.WriteElementString("dtAlteracao", ExtendedMethods.DateToString(file.dtAlteracao))

                    sw.WriteStartElement("dadosBenef")
                    sw.WriteElementString("nmBenefic", file.nmBenefic)
                    sw.WriteElementString("sexo", file.sexo)
                    sw.WriteElementString("racaCor", ExtendedMethods.IntegerToString(file.racaCor))
                    ' estCiv is left out whenever IntegerToString returns an empty string for it.
                    If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(file.estCiv)) Then sw.WriteElementString("estCiv", ExtendedMethods.IntegerToString(file.estCiv))
                    sw.WriteElementString("incFisMen", file.incFisMen)

                    sw.WriteStartElement("endereco")
                    sw.WriteStartElement("brasil")
                    If Not String.IsNullOrEmpty(file.tpLograd_brasil) Then sw.WriteElementString("tpLograd", file.tpLograd_brasil)
                    sw.WriteElementString("dscLograd", file.dscLograd_brasil)
                    sw.WriteElementString("nrLograd", file.nrLograd_brasil)
                    If Not String.IsNullOrEmpty(file.complemento_brasil) Then sw.WriteElementString("complemento", file.complemento_brasil)
                    If Not String.IsNullOrEmpty(file.bairro_brasil) Then sw.WriteElementString("bairro", file.bairro_brasil)
                    sw.WriteElementString("cep", file.cep_brasil)
                    sw.WriteElementString("codMunic", ExtendedMethods.IntegerToString(file.codMunic_brasil))
                    sw.WriteElementString("uf", file.uf_brasil)
                    sw.WriteEndElement()
                    sw.WriteEndElement()

                    ' Dependents go inside dadosBenef after endereco. A list that is Nothing or
                    ' empty writes none.
                    If Not IsNothing(file.listaDependentes) Then
                        If file.listaDependentes.Count > 0 Then
                            For Each dependente As S2405Dependente In file.listaDependentes
                                sw.WriteStartElement("dependente")
                                sw.WriteElementString("tpDep", dependente.tpDep)
                                sw.WriteElementString("nmDep", ExtendedMethods.StringOrNothing(dependente.nmDep))
                                sw.WriteElementString("dtNascto", ExtendedMethods.DateToString(dependente.dtNascto))
                                sw.WriteElementString("cpfDep", ExtendedMethods.StringOrNothing(dependente.cpfDep))
                                sw.WriteElementString("sexoDep", ExtendedMethods.StringOrNothing(dependente.sexoDep))
                                sw.WriteElementString("depIRRF", ExtendedMethods.StringOrNothing(dependente.depIRRF))
                                sw.WriteElementString("incFisMen", ExtendedMethods.StringOrNothing(dependente.incFisMen))
                                sw.WriteEndElement()
                            Next
                        End If
                    End If

                    ' These four calls close dadosBenef, alteracao, evtCdBenefAlt and eSocial.
                    ' endereco and brasil were closed above.
                    sw.WriteEndElement()
                    sw.WriteEndElement()
                    sw.WriteEndElement()
                    sw.WriteEndElement()
                    sw.Close()
                    sw.Dispose()

                End Using

                ' The Using block has ended, so evento.xml is closed and complete before the
                ' signer reads it.
                Dim signed = New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)

                If signed = False Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                sA = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' The Evento and the record are kept only when Envelopar returns True. A False
                ' result drops the record and the loop continues without rollback.
                If New Utils().Envelopar(evento) Then
                    sA = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(evento)
                    S2405List.Add(file)
                End If

                ' Lets the form handle pending messages so the progress bar repaints during the
                ' loop.
                Application.DoEvents()
                PrincipalForm.BarraCarregamento.EditValue += 1
            Next
            Return S2405List

        Catch ex As Exception
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
