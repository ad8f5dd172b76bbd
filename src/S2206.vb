' Builds, signs and envelopes one eSocial contract-change event (evtAltContratual) for each record
' returned by S2206Business.RETORNA_DADOS. It uses the same per-record pipeline as S2205: write
' evento.xml in the shared folder, sign it into eventoSigned.xml, then envelope the Evento. Only
' enveloped records are appended to the caller's event list and to the returned mapping list. The
' employment block branches on the mapping's regime, comparing it with the Regime enum. The main
' form's progress bar is reset at the start and advanced once per record, skipped ones included,
' with Application.DoEvents letting the form repaint during the loop.
Imports Stimulsoft.Report.StiParser
Imports System.IO

Imports System.Reflection.Assembly
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.Xml
Imports System.Xml

Imports BraleLio.Utils
Imports BraleLio.S2206Mapping
Imports VersaoEventos = BraleLio.Utils

Public Class S2206


    ''' <summary>
    ''' Compared against mapping.tpRegTrab when the vinculo block is built. Only Celetista is tested
    ''' explicitly; every other value takes the statutory branch.
    ''' </summary>
    Public Enum Regime


        Celetista = 1
        Estatutario = 2

    End Enum

    ''' <summary>
    ''' Returns True only when File.Open fails with an IOException whose low-16-bit Win32 code is
    ''' 0x20 or 0x21. A successful open, a missing file, or any other IOException gives False.
    ''' Non-IO exceptions propagate.
    ''' </summary>
    Public Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            Using fs As FileStream = System.IO.File.Open(arquivo, FileMode.Open)


            End Using
        Catch ioEx As IOException
            ' Example: an HRESULT of &H80070021 And &HFFFF gives &H21.
            Dim intRet As Integer = Marshal.GetHRForException(ioEx) And &HFFFF

            Return (intRet = &H20 OrElse intRet = &H21)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns the mappings that were signed and enveloped, in the same order as the Evento objects
    ''' appended to eventoList. It returns Nothing when signing fails or any exception occurs, and
    ''' in both cases removes the events this call appended.
    ''' </summary>
    Function Gera(eventoList As List(Of Evento), Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2206Mapping)

        ' The count before this call marks where rollback starts, so the caller's earlier events
        ' survive. A Nothing list counts as 0.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try

            Dim s2206List As New List(Of S2206Mapping)
            Dim _s2206 = New S2206Business().RETORNA_DADOS(listaNumeroRecibo)
            My.Forms.PrincipalForm.BarraCarregamento.EditValue = 0
            ' The bar's Maximum equals the record count. Each record, sent or skipped, adds one
            ' below, so a run without errors fills the bar exactly.
            My.Forms.PrincipalForm.BarraCarregamento.Properties.Maximum = _s2206.Count
            Dim eventoEnvio = New Evento
            ' Suffix counter for newly generated Ids. It is local, so every call restarts at
            ' "00000", and it only advances when an Id is generated.
            Dim sequencia = 0
            For Each mapeamento In _s2206
                eventoEnvio = New Evento
                eventoEnvio.Nome = "S2206"
                mapeamento.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                eventoEnvio.Descricao = "Alteração De Contrato de Trabalhado"
                eventoEnvio.Grupo = New Utils().GetGrupo(eventoEnvio.Nome)
                ' The schema URL is the evtAltContratual prefix plus the version from
                ' RetornaVersaoXSD. The identical expression is written as xmlns further down, so
                ' they must stay equal.
                eventoEnvio.Schema = "http://www.esocial.gov.br/schema/evt/evtAltContratual/" & RetornaVersaoXSD(Utils.eventoXml(eventoEnvio.Nome), [Shared].VersaoEsocial)
                eventoEnvio.XSD = Utils.eventoXml(eventoEnvio.Nome)
                ' Builds year-month with a two-digit month: Mes "11" stays "11" and Mes "4"
                ' becomes "04".
                eventoEnvio.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                eventoEnvio.FimValid = ""
                Dim varArquivoemUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' Opening the writer creates or truncates evento.xml for this record before the Id
                ' is chosen, overwriting the previous record's file.
                Using xmlWrite = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                    Dim alterarInformacoes As Boolean = False
                    ' "0" or Nothing means no event has been sent yet, so a new Id is built from
                    ' GetID on the employer CNPJ with 8, plus the zero-padded counter. Comparing
                    ' Nothing with "0" in VB is a string comparison against "" and does not throw.
                    If mapeamento.IdESocial = "0" OrElse IsNothing(mapeamento.IdESocial) Then
                        eventoEnvio.Id = GetID([Shared].CNPJEmpregador, 8) & sequencia.ToString.PadLeft(5, "0")
                        sequencia += 1
                    Else
                        ' Declining skips the record without signing or enveloping. It still
                        ' advances the progress bar so the bar stays in step with the record
                        ' count.
                        If MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S2206 já enviado", MsgBoxStyle.YesNo) = DialogResult.Yes Then
                            eventoEnvio.Id = mapeamento.IdESocial
                            alterarInformacoes = True
                        Else
                            Application.DoEvents()
                            My.Forms.PrincipalForm.BarraCarregamento.EditValue += 1
                            Continue For
                        End If

                    End If
                    ' The Id written to the XML is also stored back on the mapping the caller
                    ' receives.
                    mapeamento.IdESocial = eventoEnvio.Id
                    xmlWrite.Formatting = Formatting.Indented
                    xmlWrite.WriteStartDocument()
                    xmlWrite.WriteStartElement("eSocial")
                    xmlWrite.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtAltContratual/" & RetornaVersaoXSD(Utils.eventoXml(eventoEnvio.Nome), [Shared].VersaoEsocial))
                    xmlWrite.WriteStartElement("evtAltContratual")
                    xmlWrite.WriteAttributeString("Id", mapeamento.IdESocial)
                    xmlWrite.WriteStartElement("ideEvento")
                    ' indRetif, tpInsc and the other integer fields pass through IntegerToString,
                    ' while procEmi and codTreiCap are written through .Value.
                    xmlWrite.WriteElementString("indRetif", ExtendedMethods.IntegerToString(mapeamento.indRetif))
                    If Not String.IsNullOrEmpty(mapeamento.nrRecibo) Then
                        xmlWrite.WriteElementString("nrRecibo", mapeamento.nrRecibo)
                    End If
                    xmlWrite.WriteElementString("tpAmb", [Shared].TipoAmbiente.Value)
                    xmlWrite.WriteElementString("procEmi", mapeamento.procEmi.Value)
                    xmlWrite.WriteElementString("verProc", [Shared].VersaoAplicativoEsocial)
                    xmlWrite.WriteEndElement() 'ideEvento

                    xmlWrite.WriteStartElement("ideEmpregador")
                    xmlWrite.WriteElementString("tpInsc", ExtendedMethods.IntegerToString(mapeamento.tpInsc))
                    ' nrInsc is the first eight characters of the employer CNPJ. A shorter value
                    ' makes Substring throw and sends control to the Catch.
                    xmlWrite.WriteElementString("nrInsc", [Shared].CNPJEmpregador.Substring(0, 8).ToString)
                    xmlWrite.WriteEndElement() 'ideEmpregador

                    ' The employment link is identified by the worker's CPF together with
                    ' matricula.
                    xmlWrite.WriteStartElement("ideVinculo")
                    xmlWrite.WriteElementString("cpfTrab", mapeamento.Cpf)
                    xmlWrite.WriteElementString("matricula", mapeamento.matricula)
                    xmlWrite.WriteEndElement() 'ideVinculo

                    xmlWrite.WriteStartElement("altContratual")
                    xmlWrite.WriteElementString("dtAlteracao", ExtendedMethods.DateToString(mapeamento.dtAlteracao))

                    ' dtEf is written only when DateToString gives non-empty text, whereas
                    ' dtAlteracao above is always written.
                    If Not String.IsNullOrEmpty(ExtendedMethods.DateToString(mapeamento.dtEf)) Then
                        xmlWrite.WriteElementString("dtEf", ExtendedMethods.DateToString(mapeamento.dtEf))
                    End If

                    If Not String.IsNullOrEmpty(mapeamento.dscAlt) Then
                        xmlWrite.WriteElementString("dscAlt", mapeamento.dscAlt)
                    End If

                    xmlWrite.WriteStartElement("vinculo")
                    xmlWrite.WriteElementString("tpRegPrev", ExtendedMethods.IntegerToString(mapeamento.tpRegPrev))
                    ' Example: tpRegTrab = 1 writes infoCeletista. Any other value writes
                    ' infoEstatutario only when tpPlanRp, indTetoRGPS and indAbonoPerm all have
                    ' text; otherwise the vinculo has no infoRegimeTrab at all.
                    If mapeamento.tpRegTrab = Regime.Celetista Then
                        xmlWrite.WriteStartElement("infoRegimeTrab")
                        xmlWrite.WriteStartElement("infoCeletista")
                        xmlWrite.WriteElementString("tpRegJor", ExtendedMethods.IntegerToString(mapeamento.tpRegJor))
                        xmlWrite.WriteElementString("natAtividade", ExtendedMethods.IntegerToString(mapeamento.natAtividade))
                        If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(mapeamento.dtBase)) Then
                            xmlWrite.WriteElementString("dtBase", ExtendedMethods.IntegerToString(mapeamento.dtBase))
                        End If

                        xmlWrite.WriteElementString("cnpjSindCategProf", mapeamento.cnpjSindCategProf)

                        If Not String.IsNullOrEmpty(mapeamento.justProrr) Then
                            xmlWrite.WriteStartElement("trabTemporario ")
                            xmlWrite.WriteElementString("justProrr", mapeamento.justProrr)
                            xmlWrite.WriteEndElement() 'trabTemporario
                        End If
                        ' aprend is opened when either the inscription type or the number has
                        ' text, and both children are then written even if one is empty.
                        If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(mapeamento.tpInsc_aprend)) Or Not String.IsNullOrEmpty(mapeamento.nrInsc_aprend) Then
                            xmlWrite.WriteStartElement("aprend")
                            xmlWrite.WriteElementString("tpInsc", ExtendedMethods.IntegerToString(mapeamento.tpInsc_aprend))
                            xmlWrite.WriteElementString("nrInsc", mapeamento.nrInsc_aprend)
                            xmlWrite.WriteEndElement() 'aprend
                        End If

                        xmlWrite.WriteEndElement() 'infoCeletista
                        xmlWrite.WriteEndElement() 'infoRegimeTrab
                    Else
                        ' And, unlike the Or tests elsewhere, requires all three values before the
                        ' statutory block is written.
                        If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(mapeamento.tpPlanRp)) And Not String.IsNullOrEmpty(mapeamento.indTetoRGPS) And Not String.IsNullOrEmpty(mapeamento.indAbonoPerm) Then
                            xmlWrite.WriteStartElement("infoRegimeTrab")
                            xmlWrite.WriteStartElement("infoEstatutario")
                            xmlWrite.WriteElementString("tpPlanRP", ExtendedMethods.IntegerToString(mapeamento.tpPlanRp))
                            xmlWrite.WriteElementString("indTetoRGPS", mapeamento.indTetoRGPS)
                            xmlWrite.WriteElementString("indAbonoPerm", mapeamento.indAbonoPerm)
                            xmlWrite.WriteEndElement() 'infoEstatutario
                            xmlWrite.WriteEndElement() 'infoRegimeTrab
                        End If
                    End If

                    ' infoContrato always opens. The five cargo and function fields inside it are
                    ' each optional on their own.
                    xmlWrite.WriteStartElement("infoContrato")

                    If Not String.IsNullOrEmpty(mapeamento.nmCargo) Then
                        xmlWrite.WriteElementString("nmCargo", mapeamento.nmCargo)
                    End If
                    If Not String.IsNullOrEmpty(mapeamento.CBOCargo) Then
                        xmlWrite.WriteElementString("CBOCargo", mapeamento.CBOCargo)
                    End If
                    If Not String.IsNullOrEmpty(mapeamento.nmFuncao) Then
                        xmlWrite.WriteElementString("nmFuncao", mapeamento.nmFuncao)
                    End If
                    If Not String.IsNullOrEmpty(mapeamento.CBOFuncao) Then
                        xmlWrite.WriteElementString("CBOFuncao", mapeamento.CBOFuncao)
                    End If
                    If Not String.IsNullOrEmpty(mapeamento.acumCargo) Then
                        xmlWrite.WriteElementString("acumCargo", mapeamento.acumCargo)
                    End If

                    ' codCateg is always written. remuneracao opens when any of its three values
                    ' has text, and vrSalFx and undSalFixo are then always written.
                    xmlWrite.WriteElementString("codCateg", ExtendedMethods.IntegerToString(mapeamento.codCateg))
                    If Not String.IsNullOrEmpty(ExtendedMethods.DecimalToString(mapeamento.vrSalFx)) Or Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(mapeamento.undSalFixo)) Or Not String.IsNullOrEmpty(mapeamento.dscSalVar) Then
                        xmlWrite.WriteStartElement("remuneracao")
                        xmlWrite.WriteElementString("vrSalFx", ExtendedMethods.DecimalToString(mapeamento.vrSalFx))
                        xmlWrite.WriteElementString("undSalFixo", ExtendedMethods.IntegerToString(mapeamento.undSalFixo))
                        If Not String.IsNullOrEmpty(mapeamento.dscSalVar) Then
                            xmlWrite.WriteElementString("dscSalVar", mapeamento.dscSalVar)
                        End If
                        xmlWrite.WriteEndElement() 'remuneracao
                    End If
                    ' duracao opens when any of its three values exists. tpContr is then always
                    ' written, while dtTerm and objDet stay conditional.
                    If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(mapeamento.tpContr)) Or Not String.IsNullOrEmpty(ExtendedMethods.DateToString(mapeamento.dtTerm)) Or Not String.IsNullOrEmpty(mapeamento.objDet) Then
                        xmlWrite.WriteStartElement("duracao")
                        xmlWrite.WriteElementString("tpContr", ExtendedMethods.IntegerToString(mapeamento.tpContr))
                        If Not String.IsNullOrEmpty(ExtendedMethods.DateToString(mapeamento.dtTerm)) Then
                            xmlWrite.WriteElementString("dtTerm", ExtendedMethods.DateToString(mapeamento.dtTerm))
                        End If
                        If Not String.IsNullOrEmpty(mapeamento.objDet) Then
                            xmlWrite.WriteElementString("objDet", mapeamento.objDet)
                        End If
                        xmlWrite.WriteEndElement() 'duracao
                    End If

                    ' localTrabalho is always written and can stay empty when neither
                    ' localTrabGeral nor localTrabDom qualifies.
                    xmlWrite.WriteStartElement("localTrabalho")
                    If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(mapeamento.tpInsc_localTrabGeral)) Or Not String.IsNullOrEmpty(mapeamento.nrInsc_localTrabGeral) Or Not String.IsNullOrEmpty(mapeamento.descComp_localTabGeral) Then
                        xmlWrite.WriteStartElement("localTrabGeral")
                        xmlWrite.WriteElementString("tpInsc", ExtendedMethods.IntegerToString(mapeamento.tpInsc_localTrabGeral))
                        xmlWrite.WriteElementString("nrInsc", mapeamento.nrInsc_localTrabGeral)
                        If Not String.IsNullOrEmpty(mapeamento.descComp_localTabGeral) Then
                            xmlWrite.WriteElementString("descComp", mapeamento.descComp_localTabGeral)
                        End If

                        xmlWrite.WriteEndElement() 'localTrabGeral
                    End If

                    ' The domestic workplace address is written when any of its eight fields has
                    ' text. Inside it, only complemento and bairro are optional; the other six are
                    ' always written.
                    If Not String.IsNullOrEmpty(mapeamento.tpLograd_LocalTempDom) Or Not String.IsNullOrEmpty(mapeamento.dscLograd_LocalTempDom) Or Not String.IsNullOrEmpty(mapeamento.nrLograd_LocalTempDom) Or Not String.IsNullOrEmpty(mapeamento.complemento_LocalTempDom) Or Not String.IsNullOrEmpty(mapeamento.bairro_LocalTempDom) Or Not String.IsNullOrEmpty(mapeamento.cep_LocalTempDom) Or Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(mapeamento.codMunic_LocalTempDom)) Or Not String.IsNullOrEmpty(mapeamento.uf_LocalTempDom) Then
                        xmlWrite.WriteStartElement("localTrabDom")
                        xmlWrite.WriteElementString("tpLograd", mapeamento.tpLograd_LocalTempDom)
                        xmlWrite.WriteElementString("dscLograd", mapeamento.dscLograd_LocalTempDom)
                        xmlWrite.WriteElementString("nrLograd", mapeamento.nrLograd_LocalTempDom)
                        If Not String.IsNullOrEmpty(mapeamento.complemento_LocalTempDom) Then
                            xmlWrite.WriteElementString("complemento", mapeamento.complemento_LocalTempDom)
                        End If
                        If Not String.IsNullOrEmpty(mapeamento.bairro_LocalTempDom) Then
                            xmlWrite.WriteElementString("bairro", mapeamento.bairro_LocalTempDom)
                        End If
                        xmlWrite.WriteElementString("cep", mapeamento.cep_LocalTempDom)
                        xmlWrite.WriteElementString("codMunic", ExtendedMethods.IntegerToString(mapeamento.codMunic_LocalTempDom))
                        xmlWrite.WriteElementString("uf", mapeamento.uf_LocalTempDom)
                        xmlWrite.WriteEndElement() 'localTrabDom
                    End If

                    xmlWrite.WriteEndElement() 'localTrabalho

                    ' horContratual opens when any of the listed values has text. Inside it only
                    ' qtdHrsSem is conditional; tpJornada, tmpParc, horNoturno and dscJorn are
                    ' always written.
                    If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(mapeamento.qtdHrsSem)) Or Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(mapeamento.tpJornada)) Or Not String.IsNullOrEmpty(mapeamento.dscTpJorn) Or Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(mapeamento.tmpParc)) Or Not String.IsNullOrEmpty(ExtendedMethods.StringOrNothing(mapeamento.horNoturno)) Or Not String.IsNullOrEmpty(ExtendedMethods.StringOrNothing(mapeamento.dscJorn)) Then
                        xmlWrite.WriteStartElement("horContratual")

                        If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(mapeamento.qtdHrsSem)) Then
                            xmlWrite.WriteElementString("qtdHrsSem", ExtendedMethods.IntegerToString(mapeamento.qtdHrsSem))
                        End If
                        xmlWrite.WriteElementString("tpJornada", ExtendedMethods.IntegerToString(mapeamento.tpJornada))
                        xmlWrite.WriteElementString("tmpParc", ExtendedMethods.IntegerToString(mapeamento.tmpParc))
                        xmlWrite.WriteElementString("horNoturno", ExtendedMethods.StringOrNothing(mapeamento.horNoturno))
                        xmlWrite.WriteElementString("dscJorn", ExtendedMethods.StringOrNothing(mapeamento.dscJorn))
                        xmlWrite.WriteEndElement() 'horContratual
                    End If
                    If Not String.IsNullOrEmpty(mapeamento.cnpjSindTrab) Then
                        xmlWrite.WriteStartElement("filiacaoSindical")
                        xmlWrite.WriteElementString("cnpjSindTrab", mapeamento.cnpjSindTrab)
                        xmlWrite.WriteEndElement() 'filiacaoSindical
                    End If
                    If Not String.IsNullOrEmpty(mapeamento.nrProcJud) Then
                        xmlWrite.WriteStartElement("alvaraJudicial")
                        xmlWrite.WriteElementString("nrProcJud", mapeamento.nrProcJud)
                        xmlWrite.WriteEndElement() 'alvaraJudicial
                    End If
                    ' Each entry produces its own observacoes element wrapping a single
                    ' observacao.
                    If Not IsNothing(mapeamento.listaObservacoes) Then
                        For Each observacao In mapeamento.listaObservacoes
                            xmlWrite.WriteStartElement("observacoes")
                            xmlWrite.WriteElementString("observacao", observacao.Observacao)
                            xmlWrite.WriteEndElement() 'observacoes
                        Next
                    End If
                    ' Each training entry produces one treiCap element with its code.
                    If Not IsNothing(mapeamento.listaTreiCap) Then
                        For Each treiCap In mapeamento.listaTreiCap
                            xmlWrite.WriteStartElement("treiCap")
                            xmlWrite.WriteElementString("codTreiCap", treiCap.codTreiCap.Value)
                            xmlWrite.WriteEndElement() 'treiCap
                        Next
                    End If

                    ' The closes run innermost first: infoContrato, vinculo, altContratual,
                    ' evtAltContratual, and finally eSocial. They must balance before the file is
                    ' signed.
                    xmlWrite.WriteEndElement() 'infoContrato 

                    xmlWrite.WriteEndElement() 'vinculo
                    xmlWrite.WriteEndElement() 'altContratual
                    xmlWrite.WriteEndElement() 'evtAltContratual

                    xmlWrite.WriteEndElement()
                    xmlWrite.Close()
                    xmlWrite.Dispose()
                End Using

                ' A signing failure ends the whole call. Events enveloped earlier in this call are
                ' removed, and the progress bar is not advanced for this record.
                If Not New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Exit Function
                End If
                varArquivoemUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' On a successful envelope, the Evento and its mapping are appended together,
                ' keeping both lists aligned. A False result leaves both unchanged but still
                ' advances the progress bar below.
                If New Utils().Envelopar(eventoEnvio) Then
                    varArquivoemUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(eventoEnvio)
                    s2206List.Add(mapeamento)
                End If


                ' DoEvents processes pending window messages, so the progress bar repaints while
                ' the loop keeps the UI thread busy.
                Application.DoEvents()
                My.Forms.PrincipalForm.BarraCarregamento.EditValue += 1
            Next

            Return s2206List

        Catch Exception As System.Exception
            ' Any exception shows an error message, removes the events this call appended to
            ' eventoList and returns Nothing.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            ' The fixed error text and the exception's message go to MsgBox10. The button the user
            ' picks does not change the result.
            Call MsgBox10("Erro ao gerar arquivo XML do evento S2206!", Exception.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try

    End Function

End Class
