''' <summary>
''' Cadastro de Estabelecimentos. Leiaute do evento S-1005.
''' </summary>
Public Class S1005

    Public Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            ' FileMode.Open with no access or share arguments asks for read/write access with no
            ' sharing. The stream is closed at once, so the call only probes whether the file can
            ' be opened exclusively.
            Using fs As IO.FileStream = IO.File.Open(arquivo, IO.FileMode.Open)
            End Using
        Catch ex As IO.IOException
            ' GetHRForException returns an HRESULT, and And &HFFFF keeps only its low 16 bits.
            ' Only the values 32 and 33 count as in use, so any other IOException falls through to
            ' the final False, including the FileNotFoundException raised when the file does not
            ' exist yet.
            Dim errorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(ex) And &HFFFF
            Return errorCode = 32 OrElse errorCode = 33
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Geracao das versões S-1.0, S-1.1 e S-1.2
    ''' </summary>
    Public Function GeraVs1_0(ByVal eventoList As List(Of Evento)) As List(Of S1005Mapping)
        ' The size of the caller's list is taken before any work, so both failure paths can cut
        ' the list back to this length. For example, if it held 3 events and 2 were added before
        ' an error, RemoveRange(3, 2) restores the original 3.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim listaGeral As New List(Of S1005Mapping)

            ' Only records whose return status is REJEITADOS or NAO_GERADO are regenerated.
            ' Records in any other status never reach the loop, and an empty result returns an
            ' empty list.
            Dim mapping = New S1005Business().RETORNA_DADOSVs1_0 _
                .Where(Function(x) x.idTipoRetorno = TipoRetorno.REJEITADOS Or x.idTipoRetorno = TipoRetorno.NAO_GERADO).ToList

            ' MaxID is read once, before the loop. The local copy is then incremented per record,
            ' so the events built in one call get consecutive numeric suffixes.
            Dim maxID = (New S1005Business().MaxID)

            Dim evento As Evento = New Evento

            ' The progress bar is reset and sized to the number of filtered records. It advances
            ' by one per record, whether or not that record's event was kept.
            PrincipalForm.BarraCarregamento.EditValue = 0
            PrincipalForm.BarraCarregamento.Properties.Maximum = mapping.Count


            For Each registro In mapping

                evento = New Evento
                evento.Nome = "S1005"

                ' Each record is stamped with the local time of its own generation, not with a
                ' single time for the whole batch.
                registro.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                evento.Descricao = "Tabela de Estabelecimentos, Obras ou Unidades de Órgãos Públicos"
                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                ' The month is left-padded to two digits, so a month of "3" becomes "03" after the
                ' dash.
                evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabEstab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)

                Dim emUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                ' Every record rewrites the same evento.xml. That is why signing and enveloping
                ' have to finish inside the same iteration, before the next record overwrites the
                ' file.
                Using xmlDoc As New Xml.XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                    ' The event Id is the value from GetID for the employer CNPJ, followed by
                    ' maxID padded to five digits. For example, a maxID of 7 contributes "00007",
                    ' and the next record gets "00008".
                    evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) + maxID.ToString.PadLeft(5, "0"c)
                    registro.IdESocial = evento.Id
                    maxID = maxID + 1
                    xmlDoc.Formatting = Xml.Formatting.Indented
                    xmlDoc.WriteStartDocument()
                    xmlDoc.WriteStartElement("eSocial")
                    ' Writing xmlns as a plain attribute on the root makes the versioned schema
                    ' URL the default namespace of the document.
                    xmlDoc.WriteAttributeString("xmlns", evento.Schema)
                    xmlDoc.WriteStartElement(evento.XSD)
                    xmlDoc.WriteAttributeString("Id", evento.Id)

                    xmlDoc.WriteStartElement("ideEvento")
                    xmlDoc.WriteElementString("tpAmb", [Shared].TipoAmbiente)
                    xmlDoc.WriteElementString("procEmi", 1)
                    xmlDoc.WriteElementString("verProc", [Shared].VersaoAplicativoEsocial)
                    xmlDoc.WriteEndElement()

                    xmlDoc.WriteStartElement("ideEmpregador")
                    xmlDoc.WriteElementString("tpInsc", 1)
                    ' Substring(0, 8) throws if the employer CNPJ is shorter than 8 characters.
                    ' That exception is handled by the Catch, which rolls back and returns
                    ' Nothing.
                    xmlDoc.WriteElementString("nrInsc", [Shared].CNPJEmpregador.Substring(0, 8))
                    xmlDoc.WriteEndElement()

                    xmlDoc.WriteStartElement("infoEstab")

                    Dim operacao = ""
                    ' Three separate If checks map IDOperacao to an element name. A value matching
                    ' none of them leaves operacao as an empty string when the element is opened.
                    If registro.IDOperacao = OperacaoEvento.INCLUSAO Then
                        operacao = "inclusao"
                    End If
                    If registro.IDOperacao = OperacaoEvento.ALTERACAO Then
                        operacao = "alteracao"
                    End If
                    If registro.IDOperacao = 4 Then
                        operacao = "exclusao"
                    End If
                    ' The operation element wraps ideEstab and, for inclusion or alteration,
                    ' dadosEstab. The four WriteEndElement calls after it close it, then
                    ' infoEstab, the event element and eSocial, in that order.
                    xmlDoc.WriteStartElement(operacao)
                    xmlDoc.WriteStartElement("ideEstab")
                    xmlDoc.WriteElementString("tpInsc", 1)
                    xmlDoc.WriteElementString("nrInsc", registro.CNPJ)
                    ' During an initial load, iniValid is forced to a fixed value in the XML. The
                    ' same value is also written back to registro.IniValid, so the returned record
                    ' matches what was sent.
                    If [Shared].EnviarCargaInicialEsocial = True Then
                        registro.IniValid = "2018-01"
                        xmlDoc.WriteElementString("iniValid", "2018-01")
                    Else
                        xmlDoc.WriteElementString("iniValid", registro.IniValid)
                    End If
                    xmlDoc.WriteEndElement()

                    ' Only inclusion and alteration carry dadosEstab. An exclusion holds nothing
                    ' but ideEstab inside its operation element.
                    If registro.IDOperacao = OperacaoEvento.INCLUSAO Or registro.IDOperacao = OperacaoEvento.ALTERACAO Then
                        xmlDoc.WriteStartElement("dadosEstab")

                        xmlDoc.WriteElementString("cnaePrep", registro.CnaePrep)

                        ' Because And binds tighter than Or, aliqGilrat opens when Fap is between
                        ' 0.5 and 2.0 with a non-empty text, or whenever AliqRat has non-empty
                        ' text. For example, Fap 0.4 with a non-empty AliqRat opens aliqGilrat but
                        ' writes no fap inside it.
                        If (registro.Fap >= 0.5 And registro.Fap <= 2.0) And _
                        (Not String.IsNullOrEmpty(registro.Fap.DecimalToString)) Or (Not String.IsNullOrEmpty(registro.AliqRat.IntegerToString)) Then
                            xmlDoc.WriteStartElement("aliqGilrat")

                            ' Of the two parts of the outer test, only the Fap one is repeated
                            ' here. fap is the only child this method writes inside aliqGilrat.
                            If (registro.Fap >= 0.5 And registro.Fap <= 2.0) And _
                                            ((Not String.IsNullOrEmpty(registro.Fap.DecimalToString))) Then
                                xmlDoc.WriteElementString("fap", registro.Fap.DecimalToString)
                            End If

                            xmlDoc.WriteEndElement()
                        End If
                        xmlDoc.WriteEndElement()
                    End If
                    xmlDoc.WriteEndElement()
                    xmlDoc.WriteEndElement()
                    xmlDoc.WriteEndElement()
                    xmlDoc.WriteEndElement()

                End Using

                ' Signing runs only after the Using block has disposed the writer, so evento.xml
                ' is flushed and closed before SignXmlFile2 reads it. The signed result goes to
                ' eventoSigned.xml.
                Dim retorno As Boolean = New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)

                ' A signing failure returns Nothing at once. Records gathered so far are dropped,
                ' and events this call already added to the caller's eventoList are removed.
                If Not retorno Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                Else

                    emUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                    ' The event and its record are added together only when Envelopar returns
                    ' True. This keeps the returned list and the events added to eventoList in
                    ' step. A False result skips the record silently. A Nothing eventoList throws
                    ' here and is handled by the Catch.
                    If New Utils().Envelopar(evento) Then
                        eventoList.Add(evento)
                        listaGeral.Add(registro)
                    End If

                End If

                ' DoEvents lets the form repaint the progress bar and process input between
                ' records, because the whole loop runs on the UI thread.
                System.Windows.Forms.Application.DoEvents()

                PrincipalForm.BarraCarregamento.EditValue += 1

            Next
            ' The result holds only the records whose events were enveloped. Each record carries
            ' the IdESocial and dataHora assigned in this call.
            Return listaGeral

        Catch ex As Exception
            ' Any exception shows this message, removes the events this call added to
            ' eventoList and returns Nothing.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Utils.MsgBox10("Erro ao gerar arquivo XML do evento S1005!", "Favor informar a MILELOR Sistemas antes de efetuar o envio", MsgBoxStyle.OkCancel)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Geracao da versao S-1.0
    ''' </summary>
    Public Function ExclusaoVs1_0(ByVal eventoList As List(Of Evento), Optional ByVal listaIDesocial As List(Of EnviadosGrid) = Nothing) As List(Of S1005Mapping)
        Try

            Dim listFuncionarios As New List(Of S1005Mapping)

            Dim Business As New S1005Business

            ' The records to exclude come from the business layer, based on the rows passed in.
            ' When listaIDesocial is omitted, Nothing is handed on as it stands.
            listFuncionarios = Business.GetExcluirESocial(listaIDesocial)

            ' A Nothing or empty result shows a message and returns Nothing before any file is
            ' written. The progress bar and eventoList are left untouched.
            If IsNothing(listFuncionarios) OrElse listFuncionarios.Count = 0 Then
                Utils.MsgBox10("Não é Possivel Excluir o Registro, Pois o registro já foi excluido da base de dados do " & Environment.NewLine & "Esocial ou o Registro pois o IDeSocial Informado " & Environment.NewLine & "é Referente a Outro Periodo", "", MsgBoxStyle.OkCancel)
                Return Nothing
            End If

            PrincipalForm.BarraCarregamento.EditValue = 0
            PrincipalForm.BarraCarregamento.Properties.Maximum = listFuncionarios.Count

            Dim evento = New Evento

            evento.Nome = "S1005"
            ' Exclusion Ids always end in "00000" and do not draw on MaxID, unlike the Ids built
            ' in GeraVs1_0.
            evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) + "00000"

            evento.Descricao = "Tabela de Estabelecimentos e Obras"
            evento.Grupo = New Utils().GetGrupo(evento.Nome)
            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabEstab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
            evento.XSD = Utils.eventoXml(evento.Nome)
            evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
            evento.FimValid = ""

            Using Writter As New Xml.XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                Writter.Formatting = Xml.Formatting.Indented
                Writter.WriteStartDocument()
                Writter.WriteStartElement("eSocial")
                Writter.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtTabEstab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))
                Writter.WriteStartElement(evento.XSD)


                Writter.WriteAttributeString("Id", evento.Id)

                ' Only the first record is written into the XML and receives the Id, status and
                ' operation. Any further records in the list are returned unchanged.
                listFuncionarios(0).IdESocial = evento.Id

                Writter.WriteStartElement("ideEvento")
                Writter.WriteElementString("tpAmb", [Shared].TipoAmbiente)
                Writter.WriteElementString("procEmi", 1)
                Writter.WriteElementString("verProc", [Shared].VersaoAplicativoEsocial)
                Writter.WriteEndElement()

                Writter.WriteStartElement("ideEmpregador")

                '		<tpInsc>1</tpInsc>
                Writter.WriteElementString("tpInsc", 1)

                ' Mid returns whatever is available when the CNPJ is shorter than 8 characters, so
                ' this cannot throw the way Substring does in the generation methods.
                Writter.WriteElementString("nrInsc", Mid([Shared].CNPJEmpregador, 1, 8))
                Writter.WriteEndElement()

                Writter.WriteStartElement("infoEstab")

                Writter.WriteStartElement("exclusao")

                ' The status and operation code are set on the record before signing. The caller
                ' only receives this record if signing succeeds.
                listFuncionarios(0).idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                evento.IDOperacao = 4

                listFuncionarios(0).IDOperacao = "4"

                '<ideEstab>
                Writter.WriteStartElement("ideEstab")

                '<tpInsc>1</tpInsc>
                Writter.WriteElementString("tpInsc", 1)
                ' nrInsc here is the CNPJ taken from the first record.
                Writter.WriteElementString("nrInsc", listFuncionarios(0).CNPJ)

                '<iniValid>2017-03</iniValid>
                Writter.WriteElementString("iniValid", listFuncionarios(0).IniValid)

                Writter.WriteEndElement()

                Writter.WriteEndElement()

                Writter.WriteEndElement()

                Writter.WriteEndElement()

                Writter.WriteEndElement()

                Writter.Close()
                Writter.Dispose()
            End Using


            Dim retorno = New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)

            ' A signing failure returns Nothing. Nothing has been added to eventoList at that
            ' point, so there is nothing to roll back.
            If Not retorno Then
                Return Nothing
            End If

            ' If Envelopar returns False, no event is added, but the record list is still returned
            ' with its status already set.
            If New Utils().Envelopar(evento) Then
                eventoList.Add(evento)
            End If

            System.Windows.Forms.Application.DoEvents()

            PrincipalForm.BarraCarregamento.EditValue += 1

            Return listFuncionarios
        Catch ex As Exception
            ' Any exception shows the message and returns Nothing. Unlike the generation methods,
            ' this Catch has no eventoList to restore, because the single Add is the last step
            ' that can change it.
            Utils.MsgBox10("Erro ao gerar arquivo XML do evento S1005!", "Favor informar a MILELOR Sistemas antes de efetuar o envio", MsgBoxStyle.OkCancel)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Follows the same loop as GeraVs1_0 and has the same rollback on failure. The ideEstab and
    ''' aliqGilrat contents are built differently.
    ''' </summary>
    Public Function GeraV2_5(ByVal eventoList As List(Of Evento)) As List(Of S1005Mapping)
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim listaGeralContribuinte As New List(Of S1005Mapping)

            ' The same REJEITADOS or NAO_GERADO filter is applied, here to the version 2.5 data
            ' source.
            Dim mapping = (New S1005Business().RETORNA_DADOSv2_5 _
            .Where(Function(x) x.idTipoRetorno = TipoRetorno.REJEITADOS Or x.idTipoRetorno = TipoRetorno.NAO_GERADO).ToList)

            Dim maxID = (New S1005Business().MaxID)

            Dim evento As Evento = New Evento

            PrincipalForm.BarraCarregamento.EditValue = 0
            PrincipalForm.BarraCarregamento.Properties.Maximum = mapping.Count

            For Each registro In mapping

                evento = New Evento
                evento.Nome = "S1005"

                evento.Descricao = "Tabela de Estabelecimentos, Obras ou Unidades de Órgãos Públicos"
                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabEstab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)

                Dim emUso = ArquivoEmUso([Shared].CaminhoPastaXml & "\evento.xml")

                Using xmlDoc As New Xml.XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                    ' The Id is built the same way as in GeraVs1_0: the GetID prefix followed by
                    ' maxID padded to five digits, and maxID is incremented per record.
                    evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) + maxID.ToString.PadLeft(5, "0"c)
                    registro.IdESocial = evento.Id
                    maxID = maxID + 1
                    xmlDoc.Formatting = Xml.Formatting.Indented
                    xmlDoc.WriteStartDocument()
                    xmlDoc.WriteStartElement("eSocial")
                    xmlDoc.WriteAttributeString("xmlns", evento.Schema)
                    xmlDoc.WriteStartElement(evento.XSD)
                    xmlDoc.WriteAttributeString("Id", evento.Id)

                    xmlDoc.WriteStartElement("ideEvento")
                    xmlDoc.WriteElementString("tpAmb", [Shared].TipoAmbiente)
                    xmlDoc.WriteElementString("procEmi", 1)
                    xmlDoc.WriteElementString("verProc", [Shared].VersaoAplicativoEsocial)
                    xmlDoc.WriteEndElement()

                    xmlDoc.WriteStartElement("ideEmpregador")
                    xmlDoc.WriteElementString("tpInsc", 1)
                    xmlDoc.WriteElementString("nrInsc", [Shared].CNPJEmpregador.Substring(0, 8))
                    xmlDoc.WriteEndElement()

                    xmlDoc.WriteStartElement("infoEstab")

                    Dim operacao = ""
                    If registro.IDOperacao = OperacaoEvento.INCLUSAO Then
                        operacao = "inclusao"
                    End If
                    If registro.IDOperacao = OperacaoEvento.ALTERACAO Then
                        operacao = "alteracao"
                    End If
                    If registro.IDOperacao = 4 Then
                        operacao = "exclusao"
                    End If
                    xmlDoc.WriteStartElement(operacao)
                    xmlDoc.WriteStartElement("ideEstab")
                    xmlDoc.WriteElementString("tpInsc", 1)
                    xmlDoc.WriteElementString("nrInsc", registro.CNPJ)
                    ' iniValid comes from evento.IniValid, which is built from the shared year and
                    ' month. The record's own IniValid is not used, and there is no initial-load
                    ' override.
                    xmlDoc.WriteElementString("iniValid", evento.IniValid)
                    xmlDoc.WriteEndElement()

                    If registro.IDOperacao = OperacaoEvento.INCLUSAO Or registro.IDOperacao = OperacaoEvento.ALTERACAO Then
                        xmlDoc.WriteStartElement("dadosEstab")
                        xmlDoc.WriteElementString("cnaePrep", registro.CnaePrep)

                        ' Inclusion and alteration always write aliqGilrat with aliqRat. Here fap
                        ' only needs non-empty text and has no 0.5 to 2.0 range check.
                        xmlDoc.WriteStartElement("aliqGilrat")
                        xmlDoc.WriteElementString("aliqRat", registro.AliqRat)

                        If (Not String.IsNullOrEmpty(registro.Fap.DecimalToString())) Then
                            xmlDoc.WriteElementString("fap", registro.Fap.DecimalToString)
                        End If

                        xmlDoc.WriteEndElement()
                        xmlDoc.WriteEndElement()
                    End If
                    ' These four calls close the operation element, infoEstab, the event element
                    ' and eSocial.
                    xmlDoc.WriteEndElement()
                    xmlDoc.WriteEndElement()
                    xmlDoc.WriteEndElement()
                    xmlDoc.WriteEndElement()
                End Using

                Dim retorno As Boolean = New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)

                If Not retorno Then
                    ' Signing failure trims eventoList back to its starting size and returns
                    ' Nothing. Records built earlier in the loop are discarded with it.
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                Else
                    ' As in GeraVs1_0, the event and its record are added only when Envelopar
                    ' returns True, which keeps both lists paired.
                    If New Utils().Envelopar(evento) Then
                        eventoList.Add(evento)
                        listaGeralContribuinte.Add(registro)
                    End If
                End If

                System.Windows.Forms.Application.DoEvents()

                PrincipalForm.BarraCarregamento.EditValue += 1

            Next
            Return listaGeralContribuinte

        Catch ex As Exception
            ' Any exception restores eventoList to its starting size before the message is shown,
            ' so the caller never keeps a partial batch.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Utils.MsgBox10("Erro ao gerar arquivo XML do evento S1005!", "Favor informar a MILELOR Sistemas antes de efetuar o envio", MsgBoxStyle.OkCancel)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the same single exclusion event as ExclusaoVs1_0, covering only the first returned
    ''' record and using the fixed "00000" Id suffix.
    ''' </summary>
    Public Function ExclusaoV2_5(ByVal eventoList As List(Of Evento), Optional ByVal listaIDesocial As List(Of EnviadosGrid) = Nothing) As List(Of S1005Mapping)
        Try

            Dim listFuncionarios As New List(Of S1005Mapping)

            Dim Business As New S1005Business

            ' Returns Nothing after a message when no record qualifies for exclusion, before the
            ' XML is touched.
            listFuncionarios = Business.GetExcluirESocial(listaIDesocial)

            If IsNothing(listFuncionarios) OrElse listFuncionarios.Count = 0 Then
                Utils.MsgBox10("Não é Possivel Excluir o Registro, Pois o registro já foi excluido da base de dados do " & Environment.NewLine & "Esocial ou o Registro pois o IDeSocial Informado " & Environment.NewLine & "é Referente a Outro Periodo", "", MsgBoxStyle.OkCancel)
                Return Nothing
            End If

            PrincipalForm.BarraCarregamento.EditValue = 0
            PrincipalForm.BarraCarregamento.Properties.Maximum = listFuncionarios.Count

            Dim evento = New Evento

            evento.Nome = "S1005"
            evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) + "00000"

            evento.Descricao = "Tabela de Estabelecimentos e Obras"
            evento.Grupo = New Utils().GetGrupo(evento.Nome)
            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabEstab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
            evento.XSD = Utils.eventoXml(evento.Nome)
            evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
            evento.FimValid = ""

            Using Writter As New Xml.XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
                Writter.Formatting = Xml.Formatting.Indented
                Writter.WriteStartDocument()
                Writter.WriteStartElement("eSocial")

                Writter.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtTabEstab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))

                Writter.WriteStartElement(evento.XSD)


                Writter.WriteAttributeString("Id", evento.Id)

                ' Only the first record receives the Id, the AGUARDANDO_PROCESSAMENTO status and
                ' operation "4".
                listFuncionarios(0).IdESocial = evento.Id

                Writter.WriteStartElement("ideEvento")
                Writter.WriteElementString("tpAmb", [Shared].TipoAmbiente)
                Writter.WriteElementString("procEmi", 1)
                Writter.WriteElementString("verProc", [Shared].VersaoAplicativoEsocial)
                Writter.WriteEndElement()

                Writter.WriteStartElement("ideEmpregador")

                '		<tpInsc>1</tpInsc>
                Writter.WriteElementString("tpInsc", 1)

                Writter.WriteElementString("nrInsc", Mid([Shared].CNPJEmpregador, 1, 8))
                Writter.WriteEndElement()

                Writter.WriteStartElement("infoEstab")

                Writter.WriteStartElement("exclusao")

                listFuncionarios(0).idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                evento.IDOperacao = 4

                listFuncionarios(0).IDOperacao = "4"

                '<ideEstab>
                Writter.WriteStartElement("ideEstab")

                '<tpInsc>1</tpInsc>
                Writter.WriteElementString("tpInsc", 1)
                ' The establishment is identified by the first record's CNPJ and IniValid.
                Writter.WriteElementString("nrInsc", listFuncionarios(0).CNPJ)

                '<iniValid>2017-03</iniValid>
                Writter.WriteElementString("iniValid", listFuncionarios(0).IniValid)

                Writter.WriteEndElement()

                Writter.WriteEndElement()

                Writter.WriteEndElement()

                Writter.WriteEndElement()

                Writter.WriteEndElement()

                Writter.Close()
                Writter.Dispose()
            End Using

            ' The writer has already been closed, so SignXmlFile2 reads a complete evento.xml and
            ' writes eventoSigned.xml.
            Dim retorno = New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado)

            If Not retorno Then
                Return Nothing
            End If

            ' The record list is returned even when Envelopar returns False and no event is added.
            If New Utils().Envelopar(evento) Then
                eventoList.Add(evento)
            End If

            System.Windows.Forms.Application.DoEvents()

            PrincipalForm.BarraCarregamento.EditValue += 1

            Return listFuncionarios
        Catch ex As Exception
            Utils.MsgBox10("Erro ao gerar arquivo XML do evento S1005!", "Favor informar a MILELOR Sistemas antes de efetuar o envio", MsgBoxStyle.OkCancel)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Routes to an exclusion builder by exact match on the shared version string. Its Catch shows
    ''' the full exception text, unlike the fixed message in the inner methods.
    ''' </summary>
    Public Function Exclusao(ByVal eventoList As List(Of Evento), ByVal IDEsocial As List(Of EnviadosGrid)) As List(Of S1005Mapping)

        Try

            Dim listFuncionarios As New List(Of S1005Mapping)

            ' Version strings are compared exactly. Only "Versão 2.5", "Versão S-1.0" and "Versão S-1.3"
            ' are routed here, so any other value, S-1.1 and S-1.2 included, returns Nothing without a
            ' message.
            If [Shared].VersaoEsocial = "Versão 2.5" Then
                ' Each branch returns straight away, so at most one builder runs per call.
                listFuncionarios = ExclusaoV2_5(eventoList, IDEsocial)
                Return listFuncionarios
            End If

            If [Shared].VersaoEsocial = "Versão S-1.0" Or [Shared].VersaoEsocial = "Versão S-1.3" Then
                listFuncionarios = ExclusaoVs1_0(eventoList, IDEsocial)
                Return listFuncionarios
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Routes to a generation builder by exact match on the shared version string. Both builders
    ''' return Nothing on failure, and this result is passed on unchanged.
    ''' </summary>
    Public Function Gera(ByVal eventoList As List(Of Evento)) As List(Of S1005Mapping)

        Try
            Dim listFuncionarios As New List(Of S1005Mapping)

            ' Version 2.5 uses GeraV2_5, whose iniValid and aliqGilrat rules differ from the S-1.x
            ' layout.
            If [Shared].VersaoEsocial = "Versão 2.5" Then
                listFuncionarios = GeraV2_5(eventoList)

                Return listFuncionarios
            End If

            ' S-1.0, S-1.1, S-1.2 and S-1.3 share one layout. Any other version string falls through and
            ' returns Nothing without a message.
            If [Shared].VersaoEsocial = "Versão S-1.0" Or [Shared].VersaoEsocial = "Versão S-1.1" Or [Shared].VersaoEsocial = "Versão S-1.2" Or [Shared].VersaoEsocial = "Versão S-1.3" Then
                listFuncionarios = GeraVs1_0(eventoList)
                Return listFuncionarios
            End If

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
        ' Reached when the version string matches none of the listed values, so the caller cannot
        ' tell this case apart from a failure.
        Return Nothing
    End Function

End Class
