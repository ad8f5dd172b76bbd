' Builds the S1000 employer-information grid rows by reconciling payroll records (listFolha) with
' records already held on the eSocial side (listESocial). Records are matched on the pair CNPJ
' plus IniValid. A first pass over payroll records yields, for each one, a pending inclusion, a
' pending alteration or a status row copied from the matching eSocial record. A second pass over
' eSocial records that have no payroll counterpart yields pending exclusions or still-processing
' rows. Every row is a new Evento whose name, group, schema and XSD all derive from the code
' "S1000", and any exception ends the work with a message box and an empty list.
Imports System.ServiceModel
Imports System.Xml.Serialization
Imports System.Web.Services

Imports BraleLio.S5002Business.ConsultarLoteEventosResponse

Partial Public Class S1000Business

    ''' <summary>
    ''' Rows come out in two runs: first zero or one per payroll record, in listFolha order, then
    ''' the exclusion-pass rows in listESocial order. When listESocial is empty only inclusion rows
    ''' are made, so an empty listFolha then gives an empty result. A Nothing argument raises an
    ''' exception inside the Try and so also yields an empty list.
    ''' </summary>
    Public Function mostraGridS1000vs1_2(ByVal listESocial As List(Of S1000Mapping), ByVal listFolha As List(Of S1000Mapping)) As List(Of Evento)
        Dim listEventos As List(Of Evento) = New List(Of Evento)

        Try
            ' With no eSocial history at all, every payroll record becomes a new inclusion waiting
            ' to be sent. Its IniValid, protocol, receipt and Id are blank because nothing has
            ' been transmitted for it.
            If listESocial.Count() = 0 Then
                For Each itemFolha In listFolha
                    Dim objEvento As Evento
                    objEvento = New Evento()
                    objEvento.Nome = "S1000"
                    objEvento.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                    objEvento.IniValid = ""
                    objEvento.Grupo = New Utils().GetGrupo(objEvento.Nome)
                    ' The schema namespace is the fixed base address followed by the version
                    ' Utils.RetornaVersaoXSD picks for this event's XML name and
                    ' [Shared].VersaoEsocial. Every branch below builds Schema and XSD the same
                    ' way, so a change here must be repeated in each of them.
                    objEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objEvento.Nome), [Shared].VersaoEsocial)
                    objEvento.XSD = Utils.eventoXml(objEvento.Nome)
                    objEvento.Protocolo = ""
                    objEvento.XmlRetorno = ""
                    objEvento.IDOperacao = OperacaoEvento.INCLUSAO
                    objEvento.SituacaoEnvio = "Aguardando Envio"
                    objEvento.idTipoRetorno = TipoRetorno.NAO_GERADO
                    objEvento.NumeroRecibo = ""
                    objEvento.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                    objEvento.Id = ""
                    listEventos.Add(objEvento)
                Next
            Else

                For Each itemFolha In listFolha
                    ' Counts eSocial records sharing both CNPJ and IniValid with this payroll
                    ' record. The exclusion pass uses the same two-field key, so both passes agree
                    ' on what a match is. And (not AndAlso) evaluates both comparisons.
                    Dim quantidade As Integer = listESocial.Where(Function(x) x.CNPJ = itemFolha.CNPJ And x.IniValid = itemFolha.IniValid).Count()

                    ' A payroll record with no eSocial counterpart for its CNPJ and IniValid gets
                    ' the same blank inclusion row as in the empty-history case.
                    If quantidade = 0 Then
                        Dim objEvento As Evento
                        objEvento = New Evento()
                        objEvento.Nome = "S1000"
                        objEvento.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                        objEvento.IniValid = ""
                        objEvento.Grupo = New Utils().GetGrupo(objEvento.Nome)
                        objEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objEvento.Nome), [Shared].VersaoEsocial)
                        objEvento.XSD = Utils.eventoXml(objEvento.Nome)
                        objEvento.Protocolo = ""
                        objEvento.XmlRetorno = ""
                        objEvento.IDOperacao = OperacaoEvento.INCLUSAO
                        objEvento.SituacaoEnvio = "Aguardando Envio"
                        objEvento.idTipoRetorno = TipoRetorno.NAO_GERADO
                        objEvento.NumeroRecibo = ""
                        objEvento.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                        objEvento.Id = ""
                        listEventos.Add(objEvento)
                    Else
                        ' SingleOrDefault allows at most one eSocial record per CNPJ and IniValid.
                        ' With two or more it throws, and the Catch below turns that into a
                        ' message box and an empty grid.
                        Dim itemESocial = listESocial.Where(Function(x) x.CNPJ = itemFolha.CNPJ And x.IniValid = itemFolha.IniValid).SingleOrDefault()
                        ' Replaces the record's IDOperacao with what RetornaIDOperacao computes
                        ' from CNPJ, IniValid and dataHora, so every check in this branch sees
                        ' that value rather than the one supplied. Only matched records are
                        ' refreshed here; the exclusion pass reads IDOperacao of unmatched records
                        ' as the caller supplied it.
                        itemESocial.IDOperacao = New S1000Business().RetornaIDOperacao(itemESocial.CNPJ, itemESocial.IniValid, itemESocial.dataHora)

                        'inclusão
                        Dim foiIncluido As Boolean? = itemESocial.idTipoRetorno = TipoRetorno.SUCESSO                 'evento teve sucesso
                        ' Operation code 4 is the code the exclusion pass assigns to exclusion
                        ' events, so this flags a record whose last operation was an exclusion.
                        Dim envioInclusao As Boolean? = itemESocial.IDOperacao = 4                  'Opção de exclusão
                        ' Both flags are Boolean?, and If treats a Nothing result as False. An
                        ' accepted exclusion of a record that payroll still holds restarts it as a
                        ' fresh inclusion. For example, SUCESSO with IDOperacao 4 gives a pending
                        ' inclusion row with a blank Id and receipt.
                        If foiIncluido AndAlso envioInclusao Then
                            Dim objEvento As Evento
                            objEvento = New Evento()
                            objEvento.Nome = "S1000"
                            objEvento.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                            objEvento.IniValid = ""
                            objEvento.Grupo = New Utils().GetGrupo(objEvento.Nome)
                            objEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objEvento.Nome), [Shared].VersaoEsocial)
                            objEvento.XSD = Utils.eventoXml(objEvento.Nome)
                            objEvento.Protocolo = ""
                            objEvento.XmlRetorno = ""
                            objEvento.IDOperacao = OperacaoEvento.INCLUSAO
                            objEvento.SituacaoEnvio = "Aguardando Envio"
                            objEvento.idTipoRetorno = TipoRetorno.NAO_GERADO
                            objEvento.NumeroRecibo = ""
                            objEvento.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                            objEvento.Id = ""
                            listEventos.Add(objEvento)
                        Else

                            ' indOptRegEletron is compared on its own and then folded into the
                            ' change test on the next statement.
                            Dim alterarClasseTrib As Boolean? = itemFolha.indOptRegEletron <> itemESocial.indOptRegEletron
                            ' True when any listed field differs between payroll and eSocial. Or
                            ' evaluates every comparison. A difference in a field not listed here
                            ' never triggers an alteration.
                            Dim enviarinc_alt As Boolean? = (itemFolha.CNPJ <> itemESocial.CNPJ Or
                                                             itemFolha.classTrib <> itemESocial.classTrib Or
                                                             itemFolha.indCoop <> itemESocial.indCoop Or
                                                             itemFolha.indConstr <> itemESocial.indConstr Or
                                                             itemFolha.indDesFolha <> itemESocial.indDesFolha Or
                                                             alterarClasseTrib) 'ENVIAR APENAS SE ALGUMA INF FOI ALTERADA
                            ' An alteration is offered only when the operation code equals "1" or
                            ' "2" and the record was accepted, so IDOperacao is compared against
                            ' strings under VB's conversion rules. Example: classTrib differs,
                            ' IDOperacao 2, SUCESSO gives an alteration row. With no field
                            ' differing, the record falls through to the status rows.
                            Dim enviarinc_alt2 As Boolean? = ((itemESocial.IDOperacao = "1" Or itemESocial.IDOperacao = "2") AndAlso itemESocial.idTipoRetorno = TipoRetorno.SUCESSO)

                            If enviarinc_alt AndAlso enviarinc_alt2 Then
                                Dim objEvento As Evento
                                objEvento = New Evento()
                                objEvento.Nome = "S1000"
                                objEvento.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                                ' The alteration row reuses the eSocial record's IniValid,
                                ' protocol, processing message, receipt and Id, tying it to the
                                ' event already on file, while its status is reset to waiting to
                                ' be sent.
                                objEvento.IniValid = itemESocial.IniValid
                                objEvento.Grupo = New Utils().GetGrupo(objEvento.Nome)
                                objEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objEvento.Nome), [Shared].VersaoEsocial)
                                objEvento.XSD = Utils.eventoXml(objEvento.Nome)
                                objEvento.Protocolo = itemESocial.Protocolo
                                objEvento.XmlRetorno = itemESocial.mensagemProcessamento
                                objEvento.IDOperacao = OperacaoEvento.ALTERACAO
                                objEvento.SituacaoEnvio = "Aguardando Envio"
                                objEvento.idTipoRetorno = TipoRetorno.NAO_GERADO
                                objEvento.NumeroRecibo = itemESocial.numeroRecibo
                                objEvento.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                                objEvento.Id = itemESocial.idESocial
                                listEventos.Add(objEvento)

                            Else
                                'CADASTRADO COM SUCESSO 
                                If (itemESocial.idTipoRetorno = TipoRetorno.SUCESSO) Then
                                    ' Nothing to send, so the row mirrors the eSocial record's own
                                    ' operation and state. SUCESSO shows "Concluído", REJEITADOS
                                    ' "Rejeitado" and AGUARDANDO_PROCESSAMENTO "Aguardando
                                    ' Processamento". Any other return type yields no row for this
                                    ' payroll record. A SUCESSO record with changed fields but an
                                    ' operation code other than 1, 2 or 4 also lands here as
                                    ' "Concluído".
                                    Dim objEvento As Evento
                                    objEvento = New Evento()
                                    objEvento.Nome = "S1000"
                                    objEvento.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                                    objEvento.IniValid = itemESocial.IniValid
                                    objEvento.Grupo = New Utils().GetGrupo(objEvento.Nome)
                                    objEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objEvento.Nome), [Shared].VersaoEsocial)
                                    objEvento.XSD = Utils.eventoXml(objEvento.Nome)
                                    objEvento.Protocolo = itemESocial.Protocolo
                                    objEvento.XmlRetorno = itemESocial.mensagemProcessamento
                                    objEvento.IDOperacao = itemESocial.IDOperacao
                                    objEvento.SituacaoEnvio = "Concluído"
                                    objEvento.idTipoRetorno = TipoRetorno.SUCESSO
                                    objEvento.NumeroRecibo = itemESocial.numeroRecibo
                                    objEvento.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                                    objEvento.Id = itemESocial.idESocial
                                    listEventos.Add(objEvento)

                                ElseIf (itemESocial.idTipoRetorno = TipoRetorno.REJEITADOS) Then
                                    ' A rejected record always reaches this row, whether or not
                                    ' its fields changed, because an alteration requires SUCESSO.
                                    ' Its mensagemProcessamento is carried into XmlRetorno.
                                    Dim objEvento As Evento
                                    objEvento = New Evento()
                                    objEvento.Nome = "S1000"
                                    objEvento.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                                    objEvento.IniValid = itemESocial.IniValid
                                    objEvento.Grupo = New Utils().GetGrupo(objEvento.Nome)
                                    objEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objEvento.Nome), [Shared].VersaoEsocial)
                                    objEvento.XSD = Utils.eventoXml(objEvento.Nome)
                                    objEvento.Protocolo = itemESocial.Protocolo
                                    objEvento.XmlRetorno = itemESocial.mensagemProcessamento
                                    objEvento.IDOperacao = itemESocial.IDOperacao
                                    objEvento.SituacaoEnvio = "Rejeitado"
                                    objEvento.idTipoRetorno = TipoRetorno.REJEITADOS
                                    objEvento.NumeroRecibo = itemESocial.numeroRecibo
                                    objEvento.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                                    objEvento.Id = itemESocial.idESocial
                                    listEventos.Add(objEvento)

                                ElseIf (itemESocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO) Then
                                    ' Likewise, a record still awaiting processing is never
                                    ' re-sent as an alteration. It stays listed as pending until
                                    ' its return type changes.
                                    Dim objEvento As Evento
                                    objEvento = New Evento()
                                    objEvento.Nome = "S1000"
                                    objEvento.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                                    objEvento.IniValid = itemESocial.IniValid
                                    objEvento.Grupo = New Utils().GetGrupo(objEvento.Nome)
                                    objEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objEvento.Nome), [Shared].VersaoEsocial)
                                    objEvento.XSD = Utils.eventoXml(objEvento.Nome)
                                    objEvento.Protocolo = itemESocial.Protocolo
                                    objEvento.XmlRetorno = itemESocial.mensagemProcessamento
                                    objEvento.IDOperacao = itemESocial.IDOperacao
                                    objEvento.SituacaoEnvio = "Aguardando Processamento"
                                    objEvento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                                    objEvento.NumeroRecibo = itemESocial.numeroRecibo
                                    objEvento.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                                    objEvento.Id = itemESocial.idESocial
                                    listEventos.Add(objEvento)
                                End If
                            End If

                        End If

                    End If
                Next

                'exclusão
                listESocial = listESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList()
                ' Only accepted or still-processing eSocial records can become exclusion
                ' candidates; rejected ones are dropped here. Reassigning listESocial changes only
                ' the local parameter, not the caller's reference.
                For Each itemESocial In listESocial
                    ' Reverse check: an eSocial record with no payroll record for the same CNPJ
                    ' and IniValid. With an empty listFolha, every remaining record is a
                    ' candidate.
                    Dim quantidade As Integer = listFolha.Where(Function(x) x.CNPJ = itemESocial.CNPJ And x.IniValid = itemESocial.IniValid).Count()
                    If quantidade = 0 Then
                        Dim foiIncluido As Boolean? = itemESocial.idTipoRetorno = TipoRetorno.SUCESSO                  'evento teve sucesso
                        ' For unmatched records, IDOperacao is the caller-supplied value, and 4
                        ' means an exclusion was already the last operation. Example: SUCESSO with
                        ' IDOperacao 1 gives an exclusion row, while SUCESSO with IDOperacao 4
                        ' gives no row.
                        Dim envioExclusao As Boolean? = itemESocial.IDOperacao <> 4
                        If foiIncluido AndAlso envioExclusao Then
                            Dim objEvento As Evento
                            objEvento = New Evento()
                            objEvento.Nome = "S1000"
                            objEvento.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                            objEvento.IniValid = itemESocial.IniValid
                            objEvento.Grupo = New Utils().GetGrupo(objEvento.Nome)
                            objEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objEvento.Nome), [Shared].VersaoEsocial)
                            objEvento.XSD = Utils.eventoXml(objEvento.Nome)
                            objEvento.Protocolo = itemESocial.Protocolo
                            objEvento.XmlRetorno = itemESocial.mensagemProcessamento
                            ' The exclusion keeps the record's IniValid, protocol, receipt and Id
                            ' so it refers to the event on file. Its operation code 4 is set
                            ' directly rather than through OperacaoEvento.
                            objEvento.IDOperacao = 4
                            objEvento.SituacaoEnvio = "Aguardando Envio"
                            objEvento.idTipoRetorno = TipoRetorno.NAO_GERADO
                            objEvento.NumeroRecibo = itemESocial.numeroRecibo
                            objEvento.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                            objEvento.Id = itemESocial.idESocial
                            listEventos.Add(objEvento)
                        Else
                            ' Unmatched records still awaiting processing are shown as they are.
                            ' An unmatched SUCESSO record whose operation is already 4 produces no
                            ' row at all.
                            If (itemESocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO) Then
                                Dim objEvento As Evento
                                objEvento = New Evento()
                                objEvento.Nome = "S1000"
                                objEvento.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                                objEvento.IniValid = itemESocial.IniValid
                                objEvento.Grupo = New Utils().GetGrupo(objEvento.Nome)
                                objEvento.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(objEvento.Nome), [Shared].VersaoEsocial)
                                objEvento.XSD = Utils.eventoXml(objEvento.Nome)
                                objEvento.Protocolo = itemESocial.Protocolo
                                objEvento.XmlRetorno = itemESocial.mensagemProcessamento
                                objEvento.IDOperacao = itemESocial.IDOperacao
                                objEvento.SituacaoEnvio = "Aguardando Processamento"
                                objEvento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                                objEvento.NumeroRecibo = itemESocial.numeroRecibo
                                objEvento.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                                objEvento.Id = itemESocial.idESocial
                                listEventos.Add(objEvento)
                            End If
                        End If
                    End If
                Next
            End If

            ' listEventos is only appended to; it is never sorted or deduplicated, so its order is
            ' the pass order described above.
            Return listEventos

        Catch ex As Exception
            ' Any failure, including the SingleOrDefault case above, shows the exception text in a
            ' message box. It then returns an empty list, which the caller cannot tell apart from
            ' a grid with nothing to show.
            MsgBox(ex.ToString())
            Dim listNew As New List(Of Evento)
            Return listNew
        End Try
    End Function

End Class
