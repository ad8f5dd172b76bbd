' Builds the rows of the S1000 event grid by matching the records in listFolha against those in
' listESocial on the digits of their CNPJ, and also reads a single value from the
' InformacaoEmpregador table. mostraGridS1000vs1_0 makes two passes. The first walks listFolha and
' decides, for each CNPJ, whether to queue an inclusion, queue an alteration or show the status
' already recorded for it. The second walks the listESocial records that succeeded or are awaiting
' processing and have no counterpart in listFolha, and queues exclusions for them or shows that
' they are pending. Both methods report any exception in a message box and return an empty or
' Nothing result instead of rethrowing.
Imports BraleLio.Defaults
Imports System.ServiceModel
Imports Dapper

Partial Public Class S1000Business

#Region "vs1_0"
    ''' <summary>
    ''' Returns one Evento per grid row. The rows from the listFolha pass come first, followed by
    ''' the rows from the listESocial-only pass.
    ''' </summary>
    Public Function mostraGridS1000vs1_0(listESocial As List(Of S1000Mapping), listFolha As List(Of S1000Mapping)) As List(Of Evento)
        Try

            Dim list As New List(Of Evento)

            ' With nothing in listESocial, every listFolha row becomes a fresh inclusion. The
            ' row's own fields are not read, so three listFolha rows yield three identical blank
            ' S1000 inclusion events.
            If listESocial.Count = 0 Then
                For Each row As S1000Mapping In listFolha
                    Dim eve As New Evento
                    eve.Nome = "S1000"
                    eve.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                    eve.IniValid = ""
                    ' The group, the schema and the XSD are derived from the event name "S1000" in
                    ' the same way in every branch below.
                    eve.Grupo = (New Utils).GetGrupo(eve.Nome)
                    ' The schema is the fixed evtInfoEmpregador namespace plus the version that
                    ' RetornaVersaoXSD returns for this event's XSD under the current
                    ' Shared.VersaoEsocial.
                    eve.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eve.Nome), Global.BraleLio.[Shared].VersaoEsocial)
                    eve.XSD = Utils.eventoXml(eve.Nome)
                    eve.Protocolo = ""
                    eve.XmlRetorno = ""
                    eve.IDOperacao = OperacaoEvento.INCLUSAO
                    eve.SituacaoEnvio = "Aguardando Envio"
                    eve.idTipoRetorno = TipoRetorno.NAO_GERADO
                    eve.NumeroRecibo = ""
                    eve.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                    eve.Id = ""
                    list.Add(eve)
                Next
            Else
                For Each row As S1000Mapping In listFolha
                    ' Counts the listESocial entries whose CNPJ has the same digits as this row's
                    ' CNPJ, so formatting is ignored: "12.345.678/0001-90" matches
                    ' "12345678000190".
                    Dim rowEsocial As Integer = (From x In listESocial Where Utils.RetornaSomenteNumeros(x.CNPJ) = Utils.RetornaSomenteNumeros(row.CNPJ)).Count
                    ' No matching listESocial record means this CNPJ has never been sent, so an
                    ' inclusion with empty protocol, receipt and Id is queued.
                    If rowEsocial = 0 Then
                        Dim eve As New Evento
                        eve.Nome = "S1000"
                        eve.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                        eve.IniValid = ""
                        eve.Grupo = (New Utils).GetGrupo(eve.Nome)
                        eve.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eve.Nome), Global.BraleLio.[Shared].VersaoEsocial)
                        eve.XSD = Utils.eventoXml(eve.Nome)
                        eve.Protocolo = ""
                        eve.XmlRetorno = ""
                        eve.IDOperacao = OperacaoEvento.INCLUSAO
                        eve.SituacaoEnvio = "Aguardando Envio"
                        eve.idTipoRetorno = TipoRetorno.NAO_GERADO
                        eve.NumeroRecibo = ""
                        eve.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                        eve.Id = ""
                        list.Add(eve)
                    Else
                        ' Despite its name, rowFolha is the matching listESocial record.
                        ' SingleOrDefault throws if two listESocial entries share the same CNPJ
                        ' digits, and that exception ends in the Catch below with an empty list.
                        Dim rowFolha As S1000Mapping = (From x In listESocial Where Utils.RetornaSomenteNumeros(x.CNPJ) = Utils.RetornaSomenteNumeros(row.CNPJ)).SingleOrDefault
                        ' Overwrites the record's IDOperacao with the value RetornaIDOperacao
                        ' works out from its CNPJ, IniValid and dataHora. dataHora must have a
                        ' value, or reading .Value throws.
                        rowFolha.IDOperacao = CInt(New S1000Business().RetornaIDOperacao(rowFolha.CNPJ, rowFolha.IniValid, rowFolha.dataHora.Value))

                        ' A successful operation 4 (exclusion, per the comment further down) means
                        ' the employer was removed, so it is offered for inclusion again as a new
                        ' blank event.
                        If (rowFolha.idTipoRetorno = TipoRetorno.SUCESSO And rowFolha.IDOperacao = 4) Then
                            Dim eve As New Evento
                            eve.Nome = "S1000"
                            eve.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                            eve.IniValid = ""
                            eve.Grupo = (New Utils).GetGrupo(eve.Nome)
                            eve.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eve.Nome), Global.BraleLio.[Shared].VersaoEsocial)
                            eve.XSD = Utils.eventoXml(eve.Nome)
                            eve.Protocolo = ""
                            eve.XmlRetorno = ""
                            eve.IDOperacao = OperacaoEvento.INCLUSAO
                            eve.SituacaoEnvio = "Aguardando Envio"
                            eve.idTipoRetorno = TipoRetorno.NAO_GERADO
                            eve.NumeroRecibo = ""
                            eve.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                            eve.Id = ""
                            list.Add(eve)
                        Else
                            ' Asks for an alteration only when one of the compared fields differs
                            ' from the recorded one, the last recorded operation was 1 or 2, and
                            ' that operation succeeded.
                            If ((row.indOptRegEletron <> rowFolha.indOptRegEletron) Or
                             (Utils.RetornaSomenteNumeros(row.CNPJ) <> Utils.RetornaSomenteNumeros(rowFolha.CNPJ)) Or
                             (row.classTrib <> rowFolha.classTrib) Or
                             (row.indCoop <> rowFolha.indCoop) Or
                             (row.indConstr <> rowFolha.indConstr) Or
                             (row.indDesFolha <> rowFolha.indDesFolha)) And
                             ((rowFolha.IDOperacao = "1") Or
                             (rowFolha.IDOperacao = "2")) And rowFolha.idTipoRetorno = TipoRetorno.SUCESSO Then
                                Dim eve As New Evento
                                eve.Nome = "S1000"
                                eve.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                                ' The alteration reuses the recorded IniValid, protocol, receipt
                                ' and Id, so the new event refers to the record already held.
                                eve.IniValid = rowFolha.IniValid
                                eve.Grupo = (New Utils).GetGrupo(eve.Nome)
                                eve.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eve.Nome), Global.BraleLio.[Shared].VersaoEsocial)
                                eve.XSD = Utils.eventoXml(eve.Nome)
                                eve.Protocolo = rowFolha.Protocolo
                                eve.XmlRetorno = rowFolha.mensagemProcessamento
                                eve.IDOperacao = OperacaoEvento.ALTERACAO
                                eve.SituacaoEnvio = "Aguardando Envio"
                                eve.idTipoRetorno = TipoRetorno.NAO_GERADO
                                eve.NumeroRecibo = rowFolha.numeroRecibo
                                eve.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                                eve.Id = rowFolha.idESocial
                                list.Add(eve)
                            ElseIf rowFolha.idTipoRetorno = TipoRetorno.SUCESSO Then
                                Dim eve As New Evento
                                eve.Nome = "S1000"
                                eve.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                                eve.IniValid = rowFolha.IniValid
                                eve.Grupo = (New Utils).GetGrupo(eve.Nome)
                                eve.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eve.Nome), Global.BraleLio.[Shared].VersaoEsocial)
                                eve.XSD = Utils.eventoXml(eve.Nome)
                                eve.Protocolo = rowFolha.Protocolo
                                eve.XmlRetorno = rowFolha.mensagemProcessamento
                                eve.IDOperacao = rowFolha.IDOperacao.Value
                                eve.SituacaoEnvio = "Concluído"
                                eve.idTipoRetorno = TipoRetorno.SUCESSO
                                eve.NumeroRecibo = rowFolha.numeroRecibo
                                eve.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                                eve.Id = rowFolha.idESocial
                                list.Add(eve)
                            ElseIf rowFolha.idTipoRetorno = TipoRetorno.REJEITADOS Then
                                Dim eve As New Evento
                                eve.Nome = "S1000"
                                eve.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                                eve.IniValid = rowFolha.IniValid
                                eve.Grupo = (New Utils).GetGrupo(eve.Nome)
                                eve.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eve.Nome), Global.BraleLio.[Shared].VersaoEsocial)
                                eve.XSD = Utils.eventoXml(eve.Nome)
                                eve.Protocolo = rowFolha.Protocolo
                                eve.XmlRetorno = rowFolha.mensagemProcessamento
                                eve.IDOperacao = rowFolha.IDOperacao.Value
                                eve.SituacaoEnvio = "Rejeitado"
                                eve.idTipoRetorno = TipoRetorno.REJEITADOS
                                eve.NumeroRecibo = rowFolha.numeroRecibo
                                eve.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                                eve.Id = rowFolha.idESocial
                                list.Add(eve)
                            ElseIf rowFolha.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                                Dim eve As New Evento
                                eve.Nome = "S1000"
                                eve.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                                eve.IniValid = rowFolha.IniValid
                                eve.Grupo = (New Utils).GetGrupo(eve.Nome)
                                eve.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eve.Nome), Global.BraleLio.[Shared].VersaoEsocial)
                                eve.XSD = Utils.eventoXml(eve.Nome)
                                eve.Protocolo = rowFolha.Protocolo
                                eve.XmlRetorno = rowFolha.mensagemProcessamento
                                eve.IDOperacao = rowFolha.IDOperacao.Value
                                eve.SituacaoEnvio = "Aguardando Processamento"
                                eve.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                                eve.NumeroRecibo = rowFolha.numeroRecibo
                                eve.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                                eve.Id = rowFolha.idESocial
                                list.Add(eve)
                            End If
                        End If
                    End If
                Next

                ' Only records that succeeded or are awaiting processing can give rise to
                ' exclusion or pending rows. Rejected ones and ones in any other state are dropped
                ' from this second pass.
                listESocial = listESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList
                For Each row As S1000Mapping In listESocial
                    ' Looks for this CNPJ in listFolha with the same digits-only comparison. Only
                    ' records missing there are handled, so their IDOperacao was never recomputed
                    ' by RetornaIDOperacao above.
                    Dim rowFolha As Integer = (From x In listFolha Where Utils.RetornaSomenteNumeros(x.CNPJ) = Utils.RetornaSomenteNumeros(row.CNPJ)).Count
                    If rowFolha = 0 Then
                        ' An employer that was sent successfully and not already excluded is no
                        ' longer in listFolha, so an exclusion is queued that carries the old
                        ' receipt and Id.
                        If row.idTipoRetorno = TipoRetorno.SUCESSO And row.IDOperacao <> 4 Then
                            Dim eve As New Evento
                            eve.Nome = "S1000"
                            eve.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                            eve.IniValid = row.IniValid
                            eve.Grupo = (New Utils).GetGrupo(eve.Nome)
                            eve.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eve.Nome), Global.BraleLio.[Shared].VersaoEsocial)
                            eve.XSD = Utils.eventoXml(eve.Nome)
                            eve.Protocolo = row.Protocolo
                            eve.XmlRetorno = row.mensagemProcessamento
                            eve.IDOperacao = 4 'Tem que ser Exclusão
                            eve.SituacaoEnvio = "Aguardando Envio"
                            eve.idTipoRetorno = TipoRetorno.NAO_GERADO
                            eve.NumeroRecibo = row.numeroRecibo
                            eve.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                            eve.Id = row.idESocial
                            list.Add(eve)
                        ElseIf row.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            Dim eve As New Evento
                            eve.Nome = "S1000"
                            eve.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                            eve.IniValid = row.IniValid
                            eve.Grupo = (New Utils).GetGrupo(eve.Nome)
                            eve.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eve.Nome), Global.BraleLio.[Shared].VersaoEsocial)
                            eve.XSD = Utils.eventoXml(eve.Nome)
                            eve.Protocolo = row.Protocolo
                            eve.XmlRetorno = row.mensagemProcessamento
                            eve.IDOperacao = row.IDOperacao.Value
                            eve.SituacaoEnvio = "Aguardando Processamento"
                            eve.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            eve.NumeroRecibo = row.numeroRecibo
                            eve.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                            eve.Id = row.idESocial
                            list.Add(eve)
                        End If
                    End If
                Next
            End If

            Return list
        Catch ex As Exception
            ' Any exception, including one from SingleOrDefault or a missing dataHora, is shown to
            ' the user. The caller then gets an empty list, which looks the same as having nothing
            ' to show.
            MsgBox(ex.ToString)
            Return New List(Of Evento)
        End Try
    End Function


    ''' <summary>
    ''' Returns the NaturezaJuridica column of InformacaoEmpregador, read through Dapper on the
    ''' connection from Connection().banco. The Using block disposes that connection when the read
    ''' ends.
    ''' </summary>
    Public Function RetornaNaturezaJuridica() As String
        Try
            Using conn = New Connection().banco
                Dim sql = "select InformacaoEmpregador.NaturezaJuridica FROM InformacaoEmpregador"
                ' The query has no filter, so it expects the table to hold at most one row. Zero
                ' rows gives Nothing. More than one row makes SingleOrDefault throw, which is
                ' caught below.
                Dim retorno = conn.Query(Of String)(sql).SingleOrDefault
                Return retorno
            End Using
        Catch ex As Exception
            ' A failure is shown in a message box and Nothing is returned, the same result as an
            ' empty table.
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

#End Region
End Class
