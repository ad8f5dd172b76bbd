' Builds eSocial process-table events: RETORNA_DADOS compares the records from
' S1070Business.ListFolha with those from ListESocial and labels each as an inclusion, alteration
' or exclusion. Gera takes the rejected and not-generated entries from that list and writes one
' XML per record. The second Exclusao writes exclusion-only XML for the records the business layer
' returns for the given ids. Both generators write to the same evento.xml and eventoSigned.xml
' paths in the shared XML folder for every record, so signing and Utils.Envelopar must finish
' before the next record overwrites them. Progress goes to PrincipalForm's loading bar, and
' Application.DoEvents runs after each record.
Imports System.Xml

Public Class S1070
    Enum TipoAmbiente
        Producao = 1
        RestritoReal = 2
        RestritolFicticio = 3
    End Enum
    ''' <summary>
    ''' tpInsc is written as the literal 1 below, which equals CNPJ here, and nrInsc is cut from
    ''' [Shared].CNPJEmpregador to match.
    ''' </summary>
    Enum TipoInscricao
        CNPJ = 1
        CPF = 2
    End Enum
    Enum TipoAplicativo
        Empregador = 1
        Governamental = 2
    End Enum
    ''' <summary>
    ''' Opens the file exclusively to probe it and closes it at once. Only a sharing or lock failure
    ''' counts as in use. Any other IOException returns False, including the file not existing.
    ''' Exceptions that are not IOException, such as access denied, are not caught and reach the
    ''' caller.
    ''' </summary>
    Public Function ArquivoEmUso(ByVal arquivo As String) As Boolean
        Try
            Using fs As System.IO.FileStream = System.IO.File.Open(arquivo, System.IO.FileMode.Open)
                'O arquivo esta livre
            End Using
        Catch _exception As System.IO.IOException
            'Retorna True caso o arquivo estiver em uso
            Dim _errorCode As Integer = System.Runtime.InteropServices.Marshal.GetHRForException(_exception) And &HFFFF
            ' The low 16 bits of the HRESULT hold the Win32 error code. For example, 0x80070020
            ' And &HFFFF is 0x20, which is 32, a sharing violation, and 33 is a lock violation. A
            ' missing file gives 0x80070002, so the low bits are 2 and the result is False.
            Return _errorCode = 32 OrElse _errorCode = 33
        End Try
        'Arquivo livre
        Return False
    End Function

    ''' <summary>
    ''' Returns the mappings for the events it appended, in the same order, so mapping k belongs to
    ''' eventoList(qtdInicial + k). It returns Nothing on a signing failure or any exception, and a
    ''' possibly empty list otherwise.
    ''' </summary>
    Public Function Gera(ByVal eventoList As List(Of Evento)) As List(Of S1070Mapping)
        ' The caller's list may already hold events from other generators, so this count marks
        ' where this call's additions begin and lets a rollback remove only those.
        Dim qtdInicial As Integer = If(eventoList Is Nothing, 0, eventoList.Count)
        Try
            Dim mappingList As List(Of S1070Mapping) = New List(Of S1070Mapping)()
            Dim rjroList As List(Of S1070Mapping) = RETORNA_DADOS()
            ' Entries that RETORNA_DADOS marks as awaiting processing are dropped here, so only
            ' rejected or never-generated records are rewritten.
            rjroList = rjroList.Where(Function(x) x.idTipoRetorno = TipoRetorno.REJEITADOS Or x.idTipoRetorno = TipoRetorno.NAO_GERADO).ToList()
            ' Ids continue from the business layer's current maximum. Each record written uses one
            ' number, even when Envelopar later fails for it.
            Dim maxID = New S1070Business().MaxId()

            Dim evento = New Evento()

            PrincipalForm.BarraCarregamento.EditValue = 0
            ' The bar's maximum is the filtered count, which matches the number of increments the
            ' loop makes when nothing fails.
            PrincipalForm.BarraCarregamento.Properties.Maximum = rjroList.Count
            For Each projudPro In rjroList
                evento = New Evento()
                evento.Nome = "S1070"
                evento.Descricao = "Tabela de Processos Administrativos/Judiciais"
                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                ' The same schema URL is written below as the root's default namespace, so the
                ' file and the event record agree.
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabProcesso/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                ' The validity start is the working period in "yyyy-MM" form, with the month
                ' padded, so Mes "3" becomes "03".
                evento.IniValid = [Shared].Ano + "-" + [Shared].Mes.PadLeft(2, "0")
                evento.FimValid = ""

                'Verfica se o arquivo está em uso
                Dim i = ArquivoEmUso([Shared].CaminhoPastaXml + "\evento.xml")

                ' Passing Nothing as the encoding makes XmlTextWriter write UTF-8. The file is
                ' created or overwritten on each iteration.
                Using writer As XmlTextWriter = New XmlTextWriter([Shared].CaminhoPastaXml + "\evento.xml", Nothing)
                    ' The Id is Utils.GetID of the employer CNPJ followed by the counter padded to
                    ' five digits, so maxID 42 gives "...00042". PadLeft never truncates, so
                    ' values above 99999 make the Id longer.
                    evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) + maxID.ToString.PadLeft(5, "0")
                    maxID += 1
                    ' The id and period are stored on the mapping so the list returned to the
                    ' caller carries what was actually sent.
                    projudPro.IdESocial = evento.Id
                    projudPro.IniValid = evento.IniValid

                    writer.Formatting = Formatting.Indented
                    writer.WriteStartDocument()
                    writer.WriteStartElement("eSocial")
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtTabProcesso/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))

                    writer.WriteStartElement("evtTabProcesso")
                    writer.WriteAttributeString("Id", projudPro.IdESocial)

                    writer.WriteStartElement("ideEvento")
                    ' Integer arguments such as procEmi 1 are converted to their string form when
                    ' passed to WriteElementString.
                    writer.WriteElementString("tpAmb", [Shared].TipoAmbiente)
                    writer.WriteElementString("procEmi", 1)
                    writer.WriteElementString("verProc", [Shared].VersaoAplicativoEsocial)
                    writer.WriteEndElement()

                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", 1)
                    ' Only the first eight characters, the root of the CNPJ, are sent. A CNPJ
                    ' shorter than eight characters makes Substring throw, and the outer Catch
                    ' then rolls back.
                    writer.WriteElementString("nrInsc", [Shared].CNPJEmpregador.Substring(0, 8))
                    writer.WriteEndElement()

                    writer.WriteStartElement("infoProcesso")
                    ' The child element of infoProcesso is chosen from the operation code:
                    ' INCLUSAO, ALTERACAO or the value 4 for exclusion.
                    Dim stnode As String = ""
                    If projudPro.IDOperacao = OperacaoEvento.INCLUSAO Then
                        stnode = "inclusao"
                    End If

                    If projudPro.IDOperacao = OperacaoEvento.ALTERACAO Then
                        stnode = "alteracao"
                    End If

                    If projudPro.IDOperacao = 4 Then 'Exclusão de Registro
                        stnode = "exclusao"
                    End If

                    writer.WriteStartElement(stnode)
                    writer.WriteStartElement("ideProcesso")
                    writer.WriteElementString("tpProc", projudPro.TpProc)
                    writer.WriteElementString("nrProc", projudPro.NrProc)
                    ' This is the period set just above, not the value the record had when it was
                    ' loaded.
                    writer.WriteElementString("iniValid", projudPro.IniValid)
                    writer.WriteEndElement()

                    ' Exclusion carries only ideProcesso. The dadosProc block is written for
                    ' inclusion and alteration only.
                    If projudPro.IDOperacao = OperacaoEvento.INCLUSAO Or projudPro.IDOperacao = OperacaoEvento.ALTERACAO Then
                        writer.WriteStartElement("dadosProc")
                        ' Because the first test already accepts any non-empty value, indAutoria
                        ' is written whenever it has a value and is left out when null or empty.
                        If (String.IsNullOrEmpty(projudPro.IndAutoria) = False) Or projudPro.IndAutoria = "2" Then
                            writer.WriteElementString("indAutoria", projudPro.IndAutoria)
                        End If
                        ' For TpProc 3 the stored IndMatProc is ignored and 6 is always sent.
                        If projudPro.TpProc = 3 Then
                            writer.WriteElementString("indMatProc", 6)
                        Else
                            writer.WriteElementString("indMatProc", projudPro.IndMatProc)
                        End If

                        If String.IsNullOrEmpty(projudPro.Observacao) = False Then
                            writer.WriteElementString("observacao", projudPro.Observacao)
                        End If

                        ' dadosProcJud is written for every inclusion or alteration, whatever the
                        ' TpProc.
                        writer.WriteStartElement("dadosProcJud")
                        writer.WriteElementString("ufVara", projudPro.ufVara)
                        writer.WriteElementString("codMunic", projudPro.CodMunic)
                        writer.WriteElementString("idVara", projudPro.IdVara)
                        writer.WriteEndElement()

                        ' One infoSusp element is written per suspension entry. An empty list
                        ' writes none.
                        For Each suspms In projudPro.listaInfoSusp
                            writer.WriteStartElement("infoSusp")
                            writer.WriteElementString("codSusp", suspms.CodSusp)
                            writer.WriteElementString("indSusp", suspms.IndSusp)
                            writer.WriteElementString("dtDecisao", suspms.DtDecisao.DateToString)
                            ' Every branch writes the stored IndDeposito, so each infoSusp always
                            ' contains indDeposito.
                            If (suspms.IndSusp = "90") And (suspms.IndDeposito <> "1" Or suspms.IndDeposito <> "2") Then
                                writer.WriteElementString("indDeposito", suspms.IndDeposito)
                            ElseIf (suspms.IndSusp = "02" Or suspms.IndSusp = "03") And (suspms.IndDeposito <> "1" Or suspms.IndDeposito <> "2") Then
                                writer.WriteElementString("indDeposito", suspms.IndDeposito)
                            Else
                                writer.WriteElementString("indDeposito", suspms.IndDeposito)
                            End If
                            writer.WriteEndElement()
                        Next
                        writer.WriteEndElement()
                    End If

                    ' These four calls close, in order, the operation node, infoProcesso,
                    ' evtTabProcesso and eSocial.
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.WriteEndElement()

                    ' Closing flushes the file to disk before SignXmlFile2 reads it below.
                    writer.Close()
                    writer.Dispose()
                End Using

                ' A signing failure ends the whole run with Nothing. Events this call already added
                ' to eventoList are removed, and the mapping list is discarded.
                If New Utils().SignXmlFile2([Shared].CaminhoPastaXml + "\evento.xml", [Shared].CaminhoPastaXml + "\eventoSigned.xml", [Shared].Certificado) = False Then
                    If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
                    Return Nothing
                End If

                'Verfica se o arquivo está em uso
                i = ArquivoEmUso([Shared].CaminhoPastaXml + "\evento.xml")

                ' The event and its mapping are added only when Envelopar succeeds. A record whose
                ' envelope fails is skipped without a message, so the returned list can be shorter
                ' than rjroList.
                If New Utils().Envelopar(evento) Then
                    i = ArquivoEmUso([Shared].CaminhoPastaXml + "\evento.xml")
                    eventoList.Add(evento)
                    mappingList.Add(projudPro)
                End If
                Application.DoEvents()
                PrincipalForm.BarraCarregamento.EditValue += 1
            Next
            Return mappingList
        Catch _error As Exception
            ' Any failure removes the events this call appended, shows the message, and returns
            ' Nothing. This lets callers tell a failure apart from an empty result.
            If eventoList IsNot Nothing AndAlso eventoList.Count > qtdInicial Then eventoList.RemoveRange(qtdInicial, eventoList.Count - qtdInicial)
            Call Utils.MsgBox10("Erro ao gerar arquivo XML do evento S1070!", _error.Message, MsgBoxStyle.OkCancel)
            Return Nothing
        End Try
    End Function

    Public Function Exclusao(ByVal eventoList As List(Of Evento)) As List(Of S1070Mapping)
        Try
            Using connection = New Connection().bancoESocial
            End Using
        Catch _error As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reconciles the source list with the eSocial list on the key TpProc, NrProc and IniValid.
    ''' Every entry it produces takes the current period as IniValid. If nothing was ever recorded,
    ''' every source record becomes an inclusion. Otherwise each source record is classified against
    ''' its recorded match, and recorded rows with no source match are turned into exclusions or
    ''' kept as awaiting.
    ''' </summary>
    Public Function RETORNA_DADOS() As List(Of S1070Mapping)

        Dim mappingList As List(Of S1070Mapping) = New List(Of S1070Mapping)()
        Dim eSocialList As List(Of S1070Mapping) = New S1070Business().ListESocial()
        Dim loadList As List(Of S1070Mapping) = New S1070Business().ListFolha()
        Dim periodo = [Shared].Ano + "-" + [Shared].Mes.PadLeft(2, "0")

        ' In this first-run branch the source ID and IdESocial are carried over, which the later
        ' inclusion paths do not do.
        If eSocialList.Count = 0 Then
            For Each projudPro In loadList
                Dim existsMapping = New S1070Mapping With {
                        .ID = projudPro.ID,
                        .TpProc = projudPro.TpProc,
                        .NrProc = projudPro.NrProc,
                        .IniValid = periodo,
                        .IndAutoria = projudPro.IndAutoria,
                        .IndMatProc = projudPro.IndMatProc,
                        .Observacao = projudPro.Observacao,
                        .ufVara = projudPro.ufVara,
                        .CodMunic = projudPro.CodMunic,
                        .IdVara = projudPro.IdVara,
                        .listaInfoSusp = projudPro.listaInfoSusp,
                        .IdESocial = projudPro.IdESocial,
                        .Protocolo = projudPro.Protocolo,
                        .retornoProcessamento = projudPro.retornoProcessamento,
                        .mensagemProcessamento = projudPro.mensagemProcessamento,
                        .SituacaoEnvio = "Aguardando Envio",
                        .idTipoRetorno = TipoRetorno.NAO_GERADO,
                        .numeroRecibo = projudPro.numeroRecibo,
                        .IDOperacao = OperacaoEvento.INCLUSAO}
                mappingList.Add(existsMapping)
            Next
        Else
            For Each xProjudPro In loadList
                ' Matching uses the source record's own IniValid, not the current period, so a
                ' record stored under an earlier period only matches a source row with that same
                ' period.
                Dim qtde = eSocialList.Where(Function(x) x.TpProc = xProjudPro.TpProc And x.NrProc = xProjudPro.NrProc And x.IniValid = xProjudPro.IniValid).Count()
                If qtde = 0 Then
                    Dim new_projudPro = New S1070Mapping
                    new_projudPro.TpProc = xProjudPro.TpProc
                    new_projudPro.NrProc = xProjudPro.NrProc
                    new_projudPro.IniValid = periodo
                    new_projudPro.IndAutoria = xProjudPro.IndAutoria
                    new_projudPro.IndMatProc = xProjudPro.IndMatProc
                    new_projudPro.Observacao = xProjudPro.Observacao
                    new_projudPro.ufVara = xProjudPro.ufVara
                    new_projudPro.CodMunic = xProjudPro.CodMunic
                    new_projudPro.IdVara = xProjudPro.IdVara
                    new_projudPro.listaInfoSusp = xProjudPro.listaInfoSusp
                    new_projudPro.Protocolo = xProjudPro.Protocolo
                    new_projudPro.retornoProcessamento = xProjudPro.retornoProcessamento
                    new_projudPro.mensagemProcessamento = xProjudPro.mensagemProcessamento
                    new_projudPro.SituacaoEnvio = "Aguardando Envio"
                    new_projudPro.idTipoRetorno = TipoRetorno.NAO_GERADO
                    new_projudPro.numeroRecibo = xProjudPro.numeroRecibo
                    new_projudPro.IDOperacao = OperacaoEvento.INCLUSAO
                    mappingList.Add(new_projudPro)
                Else

                    ' qtde is at least 1 here, so the result is never Nothing. SingleOrDefault
                    ' throws if two recorded rows share the key, and that exception reaches the
                    ' caller.
                    Dim projudPro = eSocialList.SingleOrDefault(Function(x) x.TpProc = xProjudPro.TpProc And x.NrProc = xProjudPro.NrProc And x.IniValid = xProjudPro.IniValid)
                    ' The recorded row's operation is replaced by the business layer's answer for
                    ' this key and timestamp. Because this changes the object held in eSocialList,
                    ' the later checks in this method see the new value.
                    projudPro.IDOperacao = New S1070Business().RetornaIDOperacao(projudPro.TpProc, projudPro.NrProc, projudPro.IniValid, projudPro.dataHora)
                    ' A record that was excluded successfully but still appears in the source is
                    ' offered again as a new inclusion.
                    If projudPro.idTipoRetorno = TipoRetorno.SUCESSO And projudPro.IDOperacao = 4 Then  'ja existe e é para excluir 
                        Dim existsMapping = New S1070Mapping With {
                            .TpProc = xProjudPro.TpProc,
                            .NrProc = xProjudPro.NrProc,
                            .IniValid = periodo,
                            .IndAutoria = xProjudPro.IndAutoria,
                            .IndMatProc = xProjudPro.IndMatProc,
                            .Observacao = xProjudPro.Observacao,
                            .ufVara = xProjudPro.ufVara,
                            .CodMunic = xProjudPro.CodMunic,
                            .IdVara = xProjudPro.IdVara,
                            .listaInfoSusp = xProjudPro.listaInfoSusp,
                            .IdESocial = xProjudPro.IdESocial,
                            .Protocolo = xProjudPro.Protocolo,
                            .retornoProcessamento = xProjudPro.retornoProcessamento,
                            .mensagemProcessamento = xProjudPro.mensagemProcessamento,
                            .SituacaoEnvio = "Aguardando Envio",
                            .idTipoRetorno = TipoRetorno.NAO_GERADO,
                            .numeroRecibo = xProjudPro.numeroRecibo,
                            .IDOperacao = OperacaoEvento.INCLUSAO}
                        mappingList.Add(existsMapping)
                    Else
                        ' Set to 1 when any difference is found. Only then is an alteration
                        ' produced.
                        Dim processado As Integer = 0

                        ' The suspension clause opens the comparison when either side has
                        ' suspensions and the last successful operation was 1 or 2. The string
                        ' literals are converted for the comparison with IDOperacao.
                        If (xProjudPro.TpProc = projudPro.TpProc) = False Or
                        xProjudPro.NrProc <> projudPro.NrProc Or
                        (xProjudPro.IndAutoria = projudPro.IndAutoria) = False Or
                        (xProjudPro.IndMatProc = projudPro.IndMatProc) = False Or
                        xProjudPro.Observacao <> projudPro.Observacao Or
                        xProjudPro.ufVara <> projudPro.ufVara Or
                        (xProjudPro.CodMunic = projudPro.CodMunic) = False Or
                        (xProjudPro.IdVara = projudPro.IdVara) = False Or
                        ((xProjudPro.listaInfoSusp.Count > 0 Or projudPro.listaInfoSusp.Count > 0) And (projudPro.IDOperacao = "1" Or projudPro.IDOperacao = "2") And projudPro.idTipoRetorno = TipoRetorno.SUCESSO) Then
                            For ix = 0 To xProjudPro.listaInfoSusp.Count - 1
                                For ip As Integer = 0 To projudPro.listaInfoSusp.Count - 1
                                    ' Suspension entries are paired by IdESocial and code. An
                                    ' entry with no partner on the other side is caught after
                                    ' the loops.
                                    If xProjudPro.listaInfoSusp(ix).IdESocial = projudPro.listaInfoSusp(ip).IdESocial And xProjudPro.listaInfoSusp(ix).CodSusp = projudPro.listaInfoSusp(ip).CodSusp Then
                                        'verifica o nó inteiro
                                        If xProjudPro.listaInfoSusp(ix).CodSusp <> projudPro.listaInfoSusp(ip).CodSusp Or xProjudPro.listaInfoSusp(ix).IndSusp <> projudPro.listaInfoSusp(ip).IndSusp Or xProjudPro.listaInfoSusp(ix).DtDecisao <> projudPro.listaInfoSusp(ip).DtDecisao Or xProjudPro.listaInfoSusp(ix).IndDeposito <> projudPro.listaInfoSusp(ip).IndDeposito Then
                                            processado = 1
                                        End If
                                    End If
                                Next ip
                            Next ix

                            If S1070Business.TemSuspensaoSemPar(xProjudPro.listaInfoSusp, projudPro.listaInfoSusp) Then
                                processado = 1
                            End If

                            ' The header is checked again because the outer gate may have opened
                            ' only through the suspension clause. With equal headers, no
                            ' differing pair and no unpaired entry, no entry is produced.
                            If (xProjudPro.TpProc = projudPro.TpProc) = False Or
                            xProjudPro.NrProc <> projudPro.NrProc Or
                            (xProjudPro.IndAutoria = projudPro.IndAutoria) = False Or
                            (xProjudPro.IndMatProc = projudPro.IndMatProc) = False Or
                            xProjudPro.Observacao <> projudPro.Observacao Or
                            xProjudPro.ufVara <> projudPro.ufVara Or
                            (xProjudPro.CodMunic = projudPro.CodMunic) = False Or
                            (xProjudPro.IdVara = projudPro.IdVara) = False Then
                                processado = 1
                            End If

                            If processado = 1 Then
                                ' The alteration takes its data from the source, and its
                                ' IdESocial, Protocolo and receipt number from the recorded row.
                                Dim existsMapping = New S1070Mapping With {
                                    .TpProc = xProjudPro.TpProc,
                                    .NrProc = xProjudPro.NrProc,
                                    .IniValid = periodo,
                                    .IndAutoria = xProjudPro.IndAutoria,
                                    .IndMatProc = xProjudPro.IndMatProc,
                                    .Observacao = xProjudPro.Observacao,
                                    .ufVara = xProjudPro.ufVara,
                                    .CodMunic = xProjudPro.CodMunic,
                                    .IdVara = xProjudPro.IdVara,
                                    .listaInfoSusp = xProjudPro.listaInfoSusp,
                                    .IdESocial = projudPro.IdESocial,
                                    .Protocolo = projudPro.Protocolo,
                                    .retornoProcessamento = projudPro.retornoProcessamento,
                                    .mensagemProcessamento = projudPro.mensagemProcessamento,
                                    .SituacaoEnvio = "Aguardando Envio",
                                    .idTipoRetorno = TipoRetorno.NAO_GERADO,
                                    .numeroRecibo = projudPro.numeroRecibo,
                                    .IDOperacao = OperacaoEvento.ALTERACAO}
                                mappingList.Add(existsMapping)
                            End If
                        Else
                            ' With no difference found, a rejected row is offered again with its
                            ' previous operation, so Gera will regenerate it. A successful row
                            ' with no difference produces nothing.
                            If (projudPro.idTipoRetorno = TipoRetorno.REJEITADOS) Then 'Aguardando Envio / Rejeitado -> Rejeitado
                                Dim existsMapping = New S1070Mapping With {
                                    .TpProc = xProjudPro.TpProc,
                                    .NrProc = xProjudPro.NrProc,
                                    .IniValid = periodo,
                                    .IndAutoria = xProjudPro.IndAutoria,
                                    .IndMatProc = xProjudPro.IndMatProc,
                                    .Observacao = xProjudPro.Observacao,
                                    .ufVara = xProjudPro.ufVara,
                                    .CodMunic = xProjudPro.CodMunic,
                                    .IdVara = xProjudPro.IdVara,
                                    .listaInfoSusp = xProjudPro.listaInfoSusp,
                                    .IdESocial = projudPro.IdESocial,
                                    .Protocolo = projudPro.Protocolo,
                                    .retornoProcessamento = projudPro.retornoProcessamento,
                                    .mensagemProcessamento = projudPro.mensagemProcessamento,
                                    .SituacaoEnvio = "Rejeitado",
                                    .idTipoRetorno = TipoRetorno.REJEITADOS,
                                    .numeroRecibo = projudPro.numeroRecibo,
                                    .IDOperacao = projudPro.IDOperacao}
                                mappingList.Add(existsMapping)
                            ElseIf (projudPro.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO) Then 'Rej/Envio-> Envio
                                Dim existsMapping = New S1070Mapping With {
                                    .TpProc = xProjudPro.TpProc,
                                    .NrProc = xProjudPro.NrProc,
                                    .IniValid = periodo,
                                    .IndAutoria = xProjudPro.IndAutoria,
                                    .IndMatProc = xProjudPro.IndMatProc,
                                    .Observacao = xProjudPro.Observacao,
                                    .ufVara = xProjudPro.ufVara,
                                    .CodMunic = xProjudPro.CodMunic,
                                    .IdVara = xProjudPro.IdVara,
                                    .listaInfoSusp = xProjudPro.listaInfoSusp,
                                    .IdESocial = projudPro.IdESocial,
                                    .Protocolo = projudPro.Protocolo,
                                    .retornoProcessamento = projudPro.retornoProcessamento,
                                    .mensagemProcessamento = projudPro.mensagemProcessamento,
                                    .SituacaoEnvio = "Aguardando Processamento",
                                    .idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO,
                                    .numeroRecibo = projudPro.numeroRecibo,
                                    .IDOperacao = projudPro.IDOperacao}
                                mappingList.Add(existsMapping)
                            End If
                        End If
                    End If
                End If
            Next

            ' Only rows sent successfully or awaiting processing can lead to an exclusion.
            ' Rejected or never-generated rows that are missing from the source are dropped.
            eSocialList = eSocialList.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList()

            For Each xProjudPro In eSocialList
                ' This is the reverse match: a recorded row with a source counterpart under the
                ' same key was already handled in the loop above.
                Dim qtde = loadList.Where(Function(x) x.TpProc = xProjudPro.TpProc And x.NrProc = xProjudPro.NrProc And x.IniValid = xProjudPro.IniValid).Count()
                If qtde = 0 Then
                    ' A successfully recorded row that no longer exists in the source becomes an
                    ' exclusion (operation 4), unless its last operation was already an exclusion.
                    If (xProjudPro.idTipoRetorno = TipoRetorno.SUCESSO) And (xProjudPro.IDOperacao <> 4) Then 'se msbase existir e origem não, para excluir no cnjt
                        Dim existsMapping = New S1070Mapping With {
                            .TpProc = xProjudPro.TpProc,
                            .NrProc = xProjudPro.NrProc,
                            .IniValid = periodo,
                            .IndAutoria = xProjudPro.IndAutoria,
                            .IndMatProc = xProjudPro.IndMatProc,
                            .Observacao = xProjudPro.Observacao,
                            .ufVara = xProjudPro.ufVara,
                            .CodMunic = xProjudPro.CodMunic,
                            .IdVara = xProjudPro.IdVara,
                            .listaInfoSusp = xProjudPro.listaInfoSusp,
                            .IdESocial = xProjudPro.IdESocial,
                            .Protocolo = xProjudPro.Protocolo,
                            .retornoProcessamento = xProjudPro.retornoProcessamento,
                            .mensagemProcessamento = xProjudPro.mensagemProcessamento,
                            .SituacaoEnvio = "Aguardando Envio",
                            .idTipoRetorno = TipoRetorno.NAO_GERADO,
                            .numeroRecibo = xProjudPro.numeroRecibo,
                            .IDOperacao = 4}
                        mappingList.Add(existsMapping)
                    ElseIf xProjudPro.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then '"Aguardando processamento" para excluir
                        Dim existsMapping = New S1070Mapping With {
                            .TpProc = xProjudPro.TpProc,
                            .NrProc = xProjudPro.NrProc,
                            .IniValid = periodo,
                            .IndAutoria = xProjudPro.IndAutoria,
                            .IndMatProc = xProjudPro.IndMatProc,
                            .Observacao = xProjudPro.Observacao,
                            .ufVara = xProjudPro.ufVara,
                            .CodMunic = xProjudPro.CodMunic,
                            .IdVara = xProjudPro.IdVara,
                            .listaInfoSusp = xProjudPro.listaInfoSusp,
                            .IdESocial = xProjudPro.IdESocial,
                            .Protocolo = xProjudPro.Protocolo,
                            .retornoProcessamento = xProjudPro.retornoProcessamento,
                            .mensagemProcessamento = xProjudPro.mensagemProcessamento,
                            .SituacaoEnvio = "Aguardando Processamento",
                            .idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO,
                            .numeroRecibo = xProjudPro.numeroRecibo,
                            .IDOperacao = xProjudPro.IDOperacao}
                        mappingList.Add(existsMapping)
                    End If
                End If
            Next
        End If
        ' The result can be empty when nothing changed. It is never Nothing.
        Return mappingList
    End Function

    ''' <summary>
    ''' Sends exclusion events for the records GetExcluirESocial returns for the given ids. It
    ''' returns those records with their new Id, operation 4 and status set to awaiting processing,
    ''' or Nothing when there is nothing to exclude, signing fails or an exception occurs.
    ''' </summary>
    Public Function Exclusao(ByVal eventoList As List(Of Evento), Optional ByVal listaIDesocial As List(Of EnviadosGrid) = Nothing) As List(Of S1070Mapping)
        Try
            Dim mappingList As List(Of S1070Mapping) = New List(Of S1070Mapping)()
            Dim business As S1070Business = New S1070Business()
            mappingList = business.GetExcluirESocial(listaIDesocial)

            ' Numbering starts at 0 on each call rather than at the business layer's maximum, so
            ' Ids end in 00000, 00001 and so on.
            Dim maxID = 0

            If IsNothing(mappingList) OrElse mappingList.Count = 0 Then
                Utils.MsgBox10("Não é Possivel Excluir o Registro, Pois o registro já foi excluido da base de dados do " + Environment.NewLine +
                         "Esocial ou o Registro pois o IDeSocial Informado " + Environment.NewLine + "é Referente a Outro Periodo", "", MsgBoxStyle.OkCancel)
                Return Nothing
            End If

            PrincipalForm.BarraCarregamento.EditValue = 0
            PrincipalForm.BarraCarregamento.Properties.Maximum = mappingList.Count

            For Each projudPro In mappingList
                Dim evento = New Evento()
                evento.Nome = "S1070"
                evento.Descricao = "Tabela de Processo Administrativos / Judiciais"
                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabProcesso/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                evento.IniValid = [Shared].Ano + "-" + [Shared].Mes.PadLeft(2, "0")
                ' Both the event and the iniValid written below carry the record's stored period,
                ' not the current one.
                evento.IniValid = projudPro.IniValid

                evento.FimValid = ""
                evento.Id = Utils.GetID([Shared].CNPJEmpregador, 8) + maxID.ToString.PadLeft(5, "0")
                maxID += 1
                Using writer As XmlTextWriter = New XmlTextWriter([Shared].CaminhoPastaXml + "\evento.xml", Nothing)
                    writer.Formatting = Formatting.Indented
                    writer.WriteStartDocument()
                    writer.WriteStartElement("eSocial")
                    writer.WriteAttributeString("xmlns", "http://www.esocial.gov.br/schema/evt/evtTabProcesso/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial))

                    ' The element name comes from Utils.eventoXml for "S1070" rather than from a
                    ' literal.
                    writer.WriteStartElement(evento.XSD)
                    writer.WriteAttributeString("Id", evento.Id)
                    ' The record's previous IdESocial is replaced with the new event Id.
                    projudPro.IdESocial = evento.Id
                    writer.WriteStartElement("ideEvento")
                    writer.WriteElementString("tpAmb", [Shared].TipoAmbiente)
                    writer.WriteElementString("procEmi", 1)
                    writer.WriteElementString("verProc", [Shared].VersaoAplicativoEsocial)
                    writer.WriteEndElement()

                    writer.WriteStartElement("ideEmpregador")
                    writer.WriteElementString("tpInsc", 1)
                    ' Mid is 1-based and returns a shorter string instead of throwing when the
                    ' CNPJ has fewer than eight characters.
                    writer.WriteElementString("nrInsc", Mid([Shared].CNPJEmpregador, 1, 8))
                    writer.WriteEndElement()

                    writer.WriteStartElement("infoProcesso")
                    writer.WriteStartElement("exclusao")

                    ' These values are set on the objects that the method returns, so the caller
                    ' sees each record as an exclusion awaiting processing.
                    projudPro.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                    evento.IDOperacao = 4
                    projudPro.IDOperacao = 4

                    writer.WriteStartElement("ideProcesso")
                    writer.WriteElementString("tpProc", projudPro.TpProc)
                    writer.WriteElementString("nrProc", projudPro.NrProc)
                    writer.WriteElementString("iniValid", projudPro.IniValid)
                    writer.WriteEndElement()

                    ' These four calls close exclusao, infoProcesso, evtTabProcesso and eSocial,
                    ' in that order.
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.WriteEndElement()
                    writer.WriteEndElement()

                    writer.Close()
                    writer.Dispose()
                End Using

                ' Unlike Gera, this path keeps the events that earlier iterations already appended
                ' to eventoList.
                If New Utils().SignXmlFile2([Shared].CaminhoPastaXml + "\evento.xml", [Shared].CaminhoPastaXml + "\eventoSigned.xml", [Shared].Certificado) = False Then
                    Return Nothing
                End If

                ' The record stays in the returned list even when Envelopar fails, so the mapping
                ' list and the added events can differ in length.
                If New Utils().Envelopar(evento) Then
                    eventoList.Add(evento)
                End If
                Application.DoEvents()
                PrincipalForm.BarraCarregamento.EditValue += 1
            Next
            Return mappingList
        Catch ex As Exception
            ' The full exception text, including its stack, is shown before Nothing is returned.
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
