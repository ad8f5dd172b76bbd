''' <summary>
''' Informações do Empregador/Contribuinte/Órgão Público. Leiaute do evento S-1000.
''' Every record is written to the same evento.xml and signed into the same eventoSigned.xml, so
''' each one is signed and enveloped before the next overwrites them.
''' </summary>
Public Class S1000

    ''' <summary>
    ''' Returns the records whose events were enveloped, in the order of the events added to
    ''' eventoList. Nothing when the version is not recognised, signing fails or anything throws.
    ''' </summary>
    Public Function Gera(ByVal eventoList As List(Of Evento)) As List(Of S1000Mapping)
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim mapping As List(Of S1000Mapping)

            ' The same data source per version as the grid (PrincipalForm.RegistrosEmProcessamento.vb); S-1.1 shares the
            ' S-1.0 layout, as in S1005.Gera, and S-1.3 the S-1.2 layout.
            If [Shared].VersaoEsocial = "Versão 2.5" Then
                mapping = New S1000Business().RETORNA_DADOSv2_5
            ElseIf [Shared].VersaoEsocial = "Versão S-1.0" Or [Shared].VersaoEsocial = "Versão S-1.1" Then
                mapping = New S1000Business().RETORNA_DADOSvs1_0
            ElseIf [Shared].VersaoEsocial = "Versão S-1.2" Or [Shared].VersaoEsocial = "Versão S-1.3" Then
                mapping = New S1000Business().RETORNA_DADOSvs1_2
            Else
                Return Nothing
            End If

            ' Only rejected (2) and waiting (4) records become events.
            mapping = mapping.Where(Function(x) x.idTipoRetorno = TipoRetorno.REJEITADOS Or x.idTipoRetorno = TipoRetorno.NAO_GERADO).ToList

            Dim listaGeral As New List(Of S1000Mapping)
            PrincipalForm.BarraCarregamento.EditValue = 0
            PrincipalForm.BarraCarregamento.Properties.Maximum = mapping.Count

            Dim sequencia As Integer = 0
            For Each registro In mapping
                ' On an initial load iniValid is fixed to 2018-01, the period ListESocial reads
                ' in that mode; the record is updated too, so what is stored matches what is signed.
                If [Shared].EnviarCargaInicialEsocial = True Then registro.IniValid = "2018-01"
                ' After the test base was cleaned (LimparBaseEsocial), classTrib 00 asks eSocial
                ' to remove the employer from the restricted-production base.
                If [Shared].LimparBaseEsocial = True Then registro.classTrib = "00"

                Dim evento = GeraEvento(registro, sequencia)
                sequencia += 1
                If IsNothing(evento) Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                If New Utils().Envelopar(evento) Then
                    eventoList.Add(evento)
                    listaGeral.Add(registro)
                End If

                System.Windows.Forms.Application.DoEvents()
                PrincipalForm.BarraCarregamento.EditValue += 1
            Next
            Return listaGeral

        Catch ex As Exception
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one exclusion event per record GetExcluirESocial returns for the chosen grid rows,
    ''' and marks each record with idTipoRetorno 3 and IDOperacao 4.
    ''' </summary>
    Public Function Exclusao(ByVal eventoList As List(Of Evento), Optional ByVal listaIDesocial As List(Of EnviadosGrid) = Nothing) As List(Of S1000Mapping)
        Try
            Dim mapping As List(Of S1000Mapping) = New S1000Business().GetExcluirESocial(listaIDesocial)

            If IsNothing(mapping) OrElse mapping.Count = 0 Then
                Utils.MsgBox10("Não é Possivel Excluir o Registro, Pois o registro já foi excluido da base de dados do " & Environment.NewLine & "Esocial ou o Registro pois o IDeSocial Informado " & Environment.NewLine & "é Referente a Outro Periodo", "", MsgBoxStyle.OkCancel)
                Return Nothing
            End If

            PrincipalForm.BarraCarregamento.EditValue = 0
            PrincipalForm.BarraCarregamento.Properties.Maximum = mapping.Count

            Dim sequencia As Integer = 0
            For Each registro In mapping
                registro.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                registro.IDOperacao = 4

                Dim evento = GeraEvento(registro, sequencia)
                sequencia += 1
                If IsNothing(evento) Then Return Nothing

                If New Utils().Envelopar(evento) Then eventoList.Add(evento)

                System.Windows.Forms.Application.DoEvents()
                PrincipalForm.BarraCarregamento.EditValue += 1
            Next
            Return mapping

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes registro as evento.xml (IDOperacao 1 inclusao, 2 alteracao, 4 exclusao), signs it into
    ''' eventoSigned.xml and returns its Evento; Nothing when signing fails. The Id is the GetID
    ''' prefix plus sequencia padded to five digits, and is also stored in registro.
    ''' </summary>
    Private Function GeraEvento(ByVal registro As S1000Mapping, ByVal sequencia As Integer) As Evento
        Dim evento As New Evento
        evento.Nome = "S1000"
        evento.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
        evento.Grupo = New Utils().GetGrupo(evento.Nome)
        evento.IniValid = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
        evento.FimValid = ""
        evento.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
        evento.XSD = Utils.eventoXml(evento.Nome)
        evento.IDOperacao = registro.IDOperacao
        evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) & sequencia.ToString.PadLeft(5, "0"c)
        registro.idESocial = evento.Id
        registro.dataHora = DateTime.Now

        Dim operacao = ""
        If registro.IDOperacao = OperacaoEvento.INCLUSAO Then operacao = "inclusao"
        If registro.IDOperacao = OperacaoEvento.ALTERACAO Then operacao = "alteracao"
        If registro.IDOperacao = 4 Then operacao = "exclusao"
        Dim v2_5 As Boolean = [Shared].VersaoEsocial = "Versão 2.5"

        Using writer As New Xml.XmlTextWriter([Shared].CaminhoPastaXml & "\evento.xml", Nothing)
            writer.Formatting = Xml.Formatting.Indented
            writer.WriteStartDocument()
            writer.WriteStartElement("eSocial")
            writer.WriteAttributeString("xmlns", evento.Schema)
            writer.WriteStartElement(evento.XSD)
            writer.WriteAttributeString("Id", evento.Id)

            writer.WriteStartElement("ideEvento")
            writer.WriteElementString("tpAmb", [Shared].TipoAmbiente)
            writer.WriteElementString("procEmi", 1)
            writer.WriteElementString("verProc", [Shared].VersaoAplicativoEsocial)
            writer.WriteEndElement()

            writer.WriteStartElement("ideEmpregador")
            writer.WriteElementString("tpInsc", 1)
            writer.WriteElementString("nrInsc", [Shared].CNPJEmpregador.Substring(0, 8))
            writer.WriteEndElement()

            writer.WriteStartElement("infoEmpregador")
            ' An IDOperacao other than 1, 2 or 4 leaves operacao empty, and the writer throws.
            writer.WriteStartElement(operacao)
            writer.WriteStartElement("idePeriodo")
            writer.WriteElementString("iniValid", registro.IniValid)
            writer.WriteEndElement()

            If registro.IDOperacao = OperacaoEvento.INCLUSAO Or registro.IDOperacao = OperacaoEvento.ALTERACAO Then
                ' Optional fields are left out when empty, in the order DeserializeXML reads them.
                writer.WriteStartElement("infoCadastro")
                writer.WriteElementString("classTrib", registro.classTrib)
                If Not String.IsNullOrEmpty(registro.indCoop) Then writer.WriteElementString("indCoop", registro.indCoop)
                If Not String.IsNullOrEmpty(registro.indConstr) Then writer.WriteElementString("indConstr", registro.indConstr)
                writer.WriteElementString("indDesFolha", registro.indDesFolha)
                writer.WriteElementString("indOptRegEletron", registro.indOptRegEletron.IntegerToString)
                If v2_5 Then
                    ' Layout 2.5 carries the contact, public-body and legal-situation groups the
                    ' 2.5 queries fill.
                    If Not String.IsNullOrEmpty(registro.indEntEd) Then writer.WriteElementString("indEntEd", registro.indEntEd)
                    writer.WriteElementString("indEtt", registro.indEtt)
                    If Not String.IsNullOrEmpty(registro.nrRegEtt) Then writer.WriteElementString("nrRegEtt", registro.nrRegEtt)
                    writer.WriteStartElement("contato")
                    writer.WriteElementString("nmCtt", registro.nmCtt)
                    writer.WriteElementString("cpfCtt", registro.cpfCtt)
                    If Not String.IsNullOrEmpty(registro.foneFixo) Then writer.WriteElementString("foneFixo", registro.foneFixo)
                    If Not String.IsNullOrEmpty(registro.foneCel) Then writer.WriteElementString("foneCel", registro.foneCel)
                    If Not String.IsNullOrEmpty(registro.email) Then writer.WriteElementString("email", registro.email)
                    writer.WriteEndElement()
                    If Not String.IsNullOrEmpty(registro.nrSiafi) Then
                        writer.WriteStartElement("infoOP")
                        writer.WriteElementString("nrSiafi", registro.nrSiafi)
                        If Not String.IsNullOrEmpty(registro.ideEFR) Then
                            writer.WriteStartElement("infoEFR")
                            writer.WriteElementString("ideEFR", registro.ideEFR)
                            If Not String.IsNullOrEmpty(registro.cnpjEFR) Then writer.WriteElementString("cnpjEFR", registro.cnpjEFR)
                            writer.WriteEndElement()
                        End If
                        If Not String.IsNullOrEmpty(registro.nmEnte) Then
                            writer.WriteStartElement("infoEnte")
                            writer.WriteElementString("nmEnte", registro.nmEnte)
                            writer.WriteElementString("uf", registro.uf)
                            If registro.codMunic.HasValue Then writer.WriteElementString("codMunic", registro.codMunic.IntegerToString)
                            writer.WriteElementString("indRPPS", registro.indRPPS)
                            writer.WriteElementString("subteto", registro.subteto.IntegerToString)
                            If registro.vrSubteto.HasValue Then writer.WriteElementString("vrSubteto", registro.vrSubteto.DecimalToString)
                            writer.WriteEndElement()
                        End If
                        writer.WriteEndElement()
                    End If
                    If Not String.IsNullOrEmpty(registro.indSitPJ) Then
                        writer.WriteStartElement("infoComplementares")
                        writer.WriteStartElement("situacaoPJ")
                        writer.WriteElementString("indSitPJ", registro.indSitPJ)
                        writer.WriteEndElement()
                        writer.WriteEndElement()
                    End If
                ElseIf Not String.IsNullOrEmpty(registro.cnpjEFR) Then
                    writer.WriteElementString("cnpjEFR", registro.cnpjEFR)
                End If
                writer.WriteEndElement()
            End If

            ' Closes the operation, infoEmpregador, the event and eSocial.
            writer.WriteEndElement()
            writer.WriteEndElement()
            writer.WriteEndElement()
            writer.WriteEndElement()
        End Using

        If Not New Utils().SignXmlFile2([Shared].CaminhoPastaXml & "\evento.xml", [Shared].CaminhoPastaXml & "\eventoSigned.xml", [Shared].Certificado) Then Return Nothing
        Return evento
    End Function

End Class
