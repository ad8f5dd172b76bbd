' Builds, signs and envelopes one eSocial worker-registration-change event (evtAltCadastral) for
' each record returned by S2205Business.RETORNA_DADOS. For each mapping, Gera fills an Evento
' header and writes the event XML to evento.xml in the shared XML folder. It then signs that file
' into eventoSigned.xml with Utils.SignXmlFile2 and passes the Evento to Utils.Envelopar. Only
' when enveloping succeeds does it append the Evento to the caller's list and the mapping to the
' returned list. Every record reuses the same two file paths, so writing, signing and enveloping
' must finish for one record before the loop starts the next.
Imports Stimulsoft.Base.Drawing
Imports Stimulsoft.Report.StiParser
Imports System.IO

Imports System.Reflection.Assembly
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.Xml
Imports System.Xml

Imports BraleLio.Utils
Imports BraleLio.S2205Mapping

Public Class S2205


    ''' <summary>
    ''' Numbered from 1; the constants are fixed explicitly, so reordering the members does not
    ''' change their values.
    ''' </summary>
    Public Enum TipoAmbiente


        Producao = 1
        ProducaoRestita = 2

    End Enum

    Public Enum TipoAplicativo


        Empregador = 1
        Governamental = 2

    End Enum

    Public Enum TipoInscricao


        CNPJ = 1
        CPF = 2

    End Enum
    ''' <summary>
    ''' Opens the file and closes it at once. It returns True only when File.Open raises an
    ''' IOException whose Win32 code, the low 16 bits of its HRESULT, is 0x20 or 0x21. A successful
    ''' open returns False. So does any other IOException, such as FileNotFoundException for a
    ''' missing file. Exceptions that are not IOException, such as UnauthorizedAccessException,
    ''' propagate to the caller.
    ''' </summary>
    Public Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            Using fs As FileStream = System.IO.File.Open(arquivo, FileMode.Open)


            End Using
        Catch ioEx As IOException
            ' Masking keeps only the Win32 error code: an HRESULT of &H80070020 And &HFFFF gives
            ' &H20.
            Dim intRet As Integer = Marshal.GetHRForException(ioEx) And &HFFFF

            Return (intRet = &H20 OrElse intRet = &H21)
        End Try

        Return False

    End Function
    ''' <summary>
    ''' Returns the mappings whose event was signed and enveloped, and appends each matching Evento
    ''' to eventoList in the same order. Returns Nothing when signing fails or any exception occurs.
    ''' Both remove the events this call appended to eventoList.
    ''' </summary>
    Function Gera(eventoList As List(Of Evento), Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2205Mapping)
        ' Starts at 0 and advances only when a new Id is generated. The first new event of a call
        ' gets suffix "00000" and the second "00001". The counter is local, so it restarts at zero
        ' on every call.
        Dim sequencial As Integer

        ' The list's size before this call. Rollback removes only the entries from this index on,
        ' so events the caller already held are kept. A Nothing list counts as 0.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try

            Dim s2205list As New List(Of S2205Mapping)
            ' The returned collection drives both the loop and the progress bar's Maximum.
            Dim _s2205 = New S2205Business().RETORNA_DADOS(listaNumeroRecibo)
            Dim eventoEnvio = New Evento
            My.Forms.PrincipalForm.BarraCarregamento.EditValue = 0
            My.Forms.PrincipalForm.BarraCarregamento.Properties.Maximum = _s2205.Count
            For Each mapeamento In _s2205

                eventoEnvio = New Evento
                eventoEnvio.Nome = "S2205"
                ' The timestamp is stored on the mapping itself in 24-hour local time. It is set
                ' before the Id decision, so mappings the user later skips are stamped too.
                mapeamento.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                eventoEnvio.Descricao = " Alteração De Dados Cadastrais do Trabalhador"
                eventoEnvio.Grupo = New Utils().GetGrupo(eventoEnvio.Nome)
                ' The schema URL is the fixed namespace prefix plus the version that
                ' RetornaVersaoXSD derives from this event's XSD name and the shared eSocial
                ' version. The same expression becomes the xmlns written below, so the two must
                ' change together.
                eventoEnvio.Schema = "http://www.esocial.gov.br/schema/evt/evtAltCadastral/" & RetornaVersaoXSD(Utils.eventoXml(eventoEnvio.Nome), [Shared].VersaoEsocial)
                eventoEnvio.XSD = Utils.eventoXml(eventoEnvio.Nome)
                ' The validity start is year-month, with the month padded to two digits: Mes "3"
                ' becomes "03". The unpadded month is used in the confirmation prompt below.
                eventoEnvio.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                eventoEnvio.FimValid = ""
                Dim varArquivoemUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                ' The writer creates or truncates evento.xml before the Id decision is made.
                ' Passing Nothing as the encoding makes XmlTextWriter write UTF-8.
                Using xmlWrite = New XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                    Dim alterarInformacoes As Boolean = False
                    ' An IdESocial of "0" or Nothing marks a worker with no event sent yet. VB
                    ' string equality treats Nothing as "", so testing "0" first cannot throw. The
                    ' new Id is GetID's result for the employer CNPJ with 8, followed by the
                    ' five-digit counter.
                    If mapeamento.IdESocial = "0" OrElse IsNothing(mapeamento.IdESocial) Then
                        eventoEnvio.Id = GetID([Shared].CNPJEmpregador, 8) & sequencial.ToString.PadLeft(5, "0")
                        sequencial += 1
                    Else
                        ' For an already-sent record, Yes reuses the stored Id. No skips the
                        ' record entirely: nothing is signed or enveloped, and neither list grows.
                        If MsgBox10("Deseja enviar as informações atuais com validade a partir de: " & [Shared].Ano & "-" & [Shared].Mes & "?", "Evento S2205 já enviado", MsgBoxStyle.YesNo) = DialogResult.Yes Then
                            eventoEnvio.Id = mapeamento.IdESocial
                            alterarInformacoes = True
                        Else
                            Continue For
                        End If
                    End If
                    ' Writing the chosen Id back means the caller's mapping carries the same value
                    ' as the Id attribute of the XML. This also happens for records that later
                    ' fail to envelope.
                    mapeamento.IdESocial = eventoEnvio.Id
                    xmlWrite.Formatting = Formatting.Indented
                    xmlWrite.WriteStartDocument()
                    xmlWrite.WriteStartElement("eSocial")
                    xmlWrite.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtAltCadastral/" & RetornaVersaoXSD(Utils.eventoXml(eventoEnvio.Nome), [Shared].VersaoEsocial))
                        xmlWrite.WriteStartElement("evtAltCadastral")
                        xmlWrite.WriteAttributeString("Id", mapeamento.IdESocial)
                        xmlWrite.WriteStartElement("ideEvento")
                    xmlWrite.WriteElementString("indRetif", mapeamento.indRetif.Value)
                    If Not String.IsNullOrEmpty(mapeamento.nrRecibo) Then
                        xmlWrite.WriteElementString("nrRecibo", mapeamento.nrRecibo)
                    End If
                    ' tpInsc is fixed at 1, the same value as TipoInscricao.CNPJ. nrInsc takes the
                    ' first eight characters of the employer CNPJ. A shorter CNPJ makes Substring
                    ' throw, which ends in the Catch below.
                    xmlWrite.WriteElementString("tpAmb", [Shared].TipoAmbiente.Value)
                        xmlWrite.WriteElementString("procEmi", 1)
                        xmlWrite.WriteElementString("verProc", [Shared].VersaoAplicativoEsocial)
                        xmlWrite.WriteEndElement()
                        xmlWrite.WriteStartElement("ideEmpregador")
                        xmlWrite.WriteElementString("tpInsc", 1)
                        xmlWrite.WriteElementString("nrInsc", [Shared].CNPJEmpregador.Substring(0, 8))
                        xmlWrite.WriteEndElement()
                        xmlWrite.WriteStartElement("ideTrabalhador")
                        xmlWrite.WriteElementString("cpfTrab", mapeamento.Cpf)
                        xmlWrite.WriteEndElement()
                        xmlWrite.WriteStartElement("alteracao")
                    xmlWrite.WriteElementString("dtAlteracao", ExtendedMethods.DateToString(mapeamento.dtAlteracao))
                        xmlWrite.WriteStartElement("dadosTrabalhador")
                    xmlWrite.WriteElementString("nmTrab", mapeamento.nmTrab)
                    xmlWrite.WriteElementString("sexo", mapeamento.sexo)
                    xmlWrite.WriteElementString("racaCor", ExtendedMethods.IntegerToString(mapeamento.racaCor))
                    ' Optional numeric fields are gated on the converted string. Any value that
                    ' IntegerToString turns into an empty string is left out rather than written
                    ' as an empty element.
                    If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(mapeamento.estCiv)) Then
                        xmlWrite.WriteElementString("estCiv", ExtendedMethods.IntegerToString(mapeamento.estCiv))
                    End If
                    xmlWrite.WriteElementString("grauInstr", mapeamento.grauInstr)
                    If Not String.IsNullOrEmpty(mapeamento.nmSoc) Then
                        xmlWrite.WriteElementString("nmSoc", mapeamento.nmSoc)
                    End If
                    xmlWrite.WriteElementString("paisNac", mapeamento.paisNac)
                    xmlWrite.WriteStartElement("endereco")
                    xmlWrite.WriteStartElement("brasil")
                    xmlWrite.WriteElementString("tpLograd", mapeamento.tpLograd_brasil)
                    xmlWrite.WriteElementString("dscLograd", mapeamento.dscLograd_brasil)
                    xmlWrite.WriteElementString("nrLograd", mapeamento.nrLograd_brasil)
                    If Not String.IsNullOrEmpty(mapeamento.complemento_brasil) Then
                        xmlWrite.WriteElementString("complemento", mapeamento.complemento_brasil)
                    End If
                    If Not String.IsNullOrEmpty(mapeamento.bairro_brasil) Then
                        xmlWrite.WriteElementString("bairro", mapeamento.bairro_brasil)
                    End If
                    xmlWrite.WriteElementString("cep", mapeamento.cep_brasil)
                    xmlWrite.WriteElementString("codMunic", ExtendedMethods.IntegerToString(mapeamento.codMunic_brasil))
                    xmlWrite.WriteElementString("uf", mapeamento.uf_brasil)
                    xmlWrite.WriteEndElement() 'brasil
                    xmlWrite.WriteEndElement() 'endereco
                    ' trabImig is written only when condIng, its required child, has a value.
                    ' Inside it, tmpResid is optional.
                    If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(mapeamento.condIng)) Then
                        xmlWrite.WriteStartElement("trabImig")
                        If Not String.IsNullOrEmpty(ExtendedMethods.IntegerToString(mapeamento.tmpResid)) Then
                            xmlWrite.WriteElementString("tmpResid", mapeamento.tmpResid.Value)
                        End If
                        xmlWrite.WriteElementString("condIng", mapeamento.condIng.Value)
                        xmlWrite.WriteEndElement()
                    End If
                    ' The block is opened when any of the eight fields has text. Once it is open,
                    ' the five deficiency flags and reabReadap are always written, even if empty,
                    ' while infoCota and observacao appear only when present.
                    If Not String.IsNullOrEmpty(mapeamento.defFisica) Or Not String.IsNullOrEmpty(mapeamento.defVisual) Or Not String.IsNullOrEmpty(mapeamento.defAuditiva) Or Not String.IsNullOrEmpty(mapeamento.defMental) Or Not String.IsNullOrEmpty(mapeamento.defIntelectual) Or Not String.IsNullOrEmpty(mapeamento.reabReadap) Or Not String.IsNullOrEmpty(mapeamento.infoCota) Or Not String.IsNullOrEmpty(mapeamento.observacao) Then
                        xmlWrite.WriteStartElement("infoDeficiencia")
                        xmlWrite.WriteElementString("defFisica", mapeamento.defFisica)
                        xmlWrite.WriteElementString("defVisual", mapeamento.defVisual)
                        xmlWrite.WriteElementString("defAuditiva", mapeamento.defAuditiva)
                        xmlWrite.WriteElementString("defMental", mapeamento.defMental)
                        xmlWrite.WriteElementString("defIntelectual", mapeamento.defIntelectual)
                        xmlWrite.WriteElementString("reabReadap", mapeamento.reabReadap)
                        If Not String.IsNullOrEmpty(mapeamento.infoCota) Then
                            xmlWrite.WriteElementString("infoCota", mapeamento.infoCota)
                        End If
                        If Not String.IsNullOrEmpty(mapeamento.observacao) Then
                            xmlWrite.WriteElementString("observacao", mapeamento.observacao)
                        End If
                        xmlWrite.WriteEndElement()
                    End If

                    ' One dependente element is written per list entry. tpDep is written only when
                    ' it has text and depIRRF is exactly "S", so a dependent with a type but
                    ' depIRRF "N" omits tpDep. The depIRRF, depSF and incTrab elements are always
                    ' written.
                    If Not IsNothing(mapeamento.listaDependente) Then

                        For Each dependente In mapeamento.listaDependente
                            xmlWrite.WriteStartElement("dependente")
                            If Not String.IsNullOrEmpty(dependente.tpDep) Then
                                If dependente.depIRRF = "S" Then
                                    xmlWrite.WriteElementString("tpDep", dependente.tpDep)
                                End If
                            End If
                            xmlWrite.WriteElementString("nmDep", dependente.nmDep)
                            xmlWrite.WriteElementString("dtNascto", ExtendedMethods.DateToString(dependente.dtNascto))
                            If Not String.IsNullOrEmpty(dependente.cpfDep) Then
                                xmlWrite.WriteElementString("cpfDep", dependente.cpfDep)
                            End If
                            If Not String.IsNullOrEmpty(dependente.sexoDep) Then
                                xmlWrite.WriteElementString("sexoDep", dependente.sexoDep)
                            End If
                            xmlWrite.WriteElementString("depIRRF", dependente.depIRRF)
                            xmlWrite.WriteElementString("depSF", dependente.depSf)
                            xmlWrite.WriteElementString("incTrab", dependente.incTrab)
                            xmlWrite.WriteEndElement()
                        Next
                    End If

                    If Not String.IsNullOrEmpty(mapeamento.trabAposent) Then
                        xmlWrite.WriteStartElement("aposentadoria")
                        xmlWrite.WriteElementString("trabAposent", mapeamento.trabAposent)
                        xmlWrite.WriteEndElement()
                    End If
                    ' The contato element appears only when a phone or an email exists, and holds
                    ' only the ones present.
                    If Not String.IsNullOrEmpty(mapeamento.fonePrinc) Or Not String.IsNullOrEmpty(mapeamento.emailPrinc) Then
                        xmlWrite.WriteStartElement("contato")
                        If Not String.IsNullOrEmpty(mapeamento.fonePrinc) Then
                            xmlWrite.WriteElementString("fonePrinc", mapeamento.fonePrinc)
                        End If
                        If Not String.IsNullOrEmpty(mapeamento.emailPrinc) Then
                            xmlWrite.WriteElementString("emailPrinc", mapeamento.emailPrinc)
                        End If
                        xmlWrite.WriteEndElement()
                    End If
                    ' The closes run innermost first: dadosTrabalhador, alteracao,
                    ' evtAltCadastral, then eSocial. The writer must be closed and flushed before
                    ' SignXmlFile2 reads evento.xml.
                    xmlWrite.WriteEndElement() 'dadosTrabalhador
                    xmlWrite.WriteEndElement()
                    xmlWrite.WriteEndElement()
                    xmlWrite.WriteEndElement()
                    xmlWrite.Close()
                    xmlWrite.Dispose()
                End Using

                ' On a signing failure, events enveloped earlier in this same call are discarded
                ' too. Mappings whose IdESocial was already overwritten keep the new value.
                If Not New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Exit Function
                End If
                varArquivoemUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' Both lists grow only on success and always together, so the appended part of
                ' eventoList lines up index by index with the returned list. A False result drops
                ' the record silently and the loop continues.
                If New Utils().Envelopar(eventoEnvio) Then
                    varArquivoemUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")
                    eventoList.Add(eventoEnvio)
                    s2205list.Add(mapeamento)
                End If

            Next

            Return s2205list

        Catch Exception As System.Exception
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            MsgBox(Exception.ToString)
            Return Nothing
        End Try

    End Function

End Class
