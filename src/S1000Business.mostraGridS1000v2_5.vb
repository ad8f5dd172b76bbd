' Builds the rows of the S1000 event grid by reconciling employer records from payroll (listFolha)
' with records already held for eSocial (listESocial), matched by CNPJ. A payroll CNPJ with no
' eSocial record becomes a pending inclusion. A matched CNPJ becomes a pending alteration when its
' fields differ and its last return succeeded; otherwise it becomes a row showing its current
' status. A second pass over successful or still-processing eSocial records whose CNPJ is missing
' from payroll produces either a pending event with operation code 4 or a processing-status row.
' Any exception is shown in a message box, and an empty list is returned.
Imports BraleLio.Shared
Imports System.ServiceModel
Imports System.Data.SqlClient

Partial Public Class S1000Business

    ''' <summary>
    ''' The result lists payroll-driven rows first, in listFolha order, and then rows for
    ''' eSocial-only records. Every Evento gets Nome "S1000", and its Grupo, Schema and XSD come
    ''' from Utils using that name and the class member VersaoEsocial.
    ''' </summary>
    Public Function mostraGridS1000v2_5(listESocial As List(Of S1000Mapping), listFolha As List(Of S1000Mapping)) As List(Of Evento)

        Try

        Dim retorno As New List(Of Evento)

        ' With no eSocial records, every payroll row becomes a pending inclusion and the
        ' reconciliation passes are skipped. An empty listFolha then yields an empty list.
        If listESocial.Count = 0 Then

            For Each item As S1000Mapping In listFolha

                Dim evento As New Evento

                evento.Nome = "S1000"
                evento.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                ' Inclusion rows leave IniValid, Protocolo, XmlRetorno, NumeroRecibo and Id empty,
                ' because there is no earlier submission to refer to.
                evento.IniValid = ""
                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                ' The schema string is the fixed namespace followed by the version
                ' Utils.RetornaVersaoXSD returns for this event's XSD and VersaoEsocial.
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                evento.Protocolo = ""
                evento.XmlRetorno = ""
                evento.IDOperacao = OperacaoEvento.INCLUSAO
                evento.SituacaoEnvio = "Aguardando Envio"
                evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                evento.NumeroRecibo = ""
                evento.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                evento.Id = ""

                retorno.Add(evento)

            Next

            Return retorno

        End If

        For Each itemFolha As S1000Mapping In listFolha

            ' Counts eSocial records whose CNPJ equals this payroll CNPJ. Zero means the employer
            ' has never been registered, so an inclusion is queued.
            Dim qtd As Integer = listESocial.Where(Function(x) x.CNPJ = itemFolha.CNPJ).Count

            If qtd = 0 Then

                Dim evento As New Evento

                evento.Nome = "S1000"
                evento.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                evento.IniValid = ""
                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                evento.XSD = Utils.eventoXml(evento.Nome)
                evento.Protocolo = ""
                evento.XmlRetorno = ""
                evento.IDOperacao = OperacaoEvento.INCLUSAO
                evento.SituacaoEnvio = "Aguardando Envio"
                evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                evento.NumeroRecibo = ""
                evento.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                evento.Id = ""

                retorno.Add(evento)

            Else

                ' At least one match exists here. If two eSocial records share the CNPJ,
                ' SingleOrDefault throws, and the Catch then turns the whole result into an empty
                ' list.
                Dim itemESocial As S1000Mapping = listESocial.Where(Function(x) x.CNPJ = itemFolha.CNPJ).SingleOrDefault
                ' Replaces the record's IDOperacao with the value RetornaIDOperacao looks up from
                ' CNPJ, IniValid and dataHora, so every check below reads that refreshed code
                ' rather than the loaded one.
                itemESocial.IDOperacao = New S1000Business().RetornaIDOperacao(itemESocial.CNPJ, itemESocial.IniValid, itemESocial.dataHora)

                Dim isInclusao As Boolean? = Nothing
                Dim isAlteracao As Boolean? = Nothing

                isInclusao = (itemESocial.idTipoRetorno = TipoRetorno.SUCESSO)
                isAlteracao = (itemESocial.IDOperacao = 4)
                ' A successful record whose refreshed code is 4 is treated as needing a new
                ' inclusion. Continue For skips the field comparison, so such a CNPJ gets exactly
                ' one row.
                If isInclusao = True AndAlso isAlteracao = True Then

                    Dim evento As New Evento

                    evento.Nome = "S1000"
                    evento.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                    evento.IniValid = ""
                    evento.Grupo = New Utils().GetGrupo(evento.Nome)
                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                    evento.XSD = Utils.eventoXml(evento.Nome)
                    evento.Protocolo = ""
                    evento.XmlRetorno = ""
                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                    evento.SituacaoEnvio = "Aguardando Envio"
                    evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                    evento.NumeroRecibo = ""
                    evento.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                    evento.Id = ""

                    retorno.Add(evento)
                    Continue For
                End If


                ' Compare is True when any of the 24 listed fields differs between payroll and
                ' eSocial. Fields outside this list, such as IniValid or dataHora, never trigger
                ' an alteration. Plain Or evaluates every comparison.
                Dim compare As Boolean? = Nothing

                compare = (itemFolha.indOptRegEletron <> itemESocial.indOptRegEletron) _
             Or (itemFolha.classTrib <> itemESocial.classTrib) _
             Or (itemFolha.natJurid <> itemESocial.natJurid) _
             Or (itemFolha.indCoop <> itemESocial.indCoop) _
             Or (itemFolha.indConstr <> itemESocial.indConstr) _
             Or (itemFolha.indDesFolha <> itemESocial.indDesFolha) _
             Or (itemFolha.indEntEd <> itemESocial.indEntEd) _
             Or (itemFolha.indEtt <> itemESocial.indEtt) _
             Or (itemFolha.nrRegEtt <> itemESocial.nrRegEtt) _
             Or (itemFolha.nmCtt <> itemESocial.nmCtt) _
             Or (itemFolha.cpfCtt <> itemESocial.cpfCtt) _
             Or (itemFolha.email <> itemESocial.email) _
             Or (itemFolha.foneFixo <> itemESocial.foneFixo) _
             Or (itemFolha.foneCel <> itemESocial.foneCel) _
             Or (itemFolha.nrSiafi <> itemESocial.nrSiafi) _
             Or (itemFolha.ideEFR <> itemESocial.ideEFR) _
             Or (itemFolha.cnpjEFR <> itemESocial.cnpjEFR) _
             Or (itemFolha.nmEnte <> itemESocial.nmEnte) _
             Or (itemFolha.uf <> itemESocial.uf) _
             Or (itemFolha.codMunic <> itemESocial.codMunic) _
             Or (itemFolha.indRPPS <> itemESocial.indRPPS) _
             Or (itemFolha.subteto <> itemESocial.subteto) _
             Or (itemFolha.vrSubteto <> itemESocial.vrSubteto) _
             Or (itemFolha.indSitPJ <> itemESocial.indSitPJ)

                ' The flags are reused, now testing the codes "1" and "2" in string form. An
                ' alteration needs a field difference, one of these two codes, and a successful
                ' last return.
                isAlteracao = (itemESocial.IDOperacao = "1")
                isInclusao = (itemESocial.IDOperacao = "2")

                ' Example: payroll CNPJ B has a different email from its eSocial record, which has
                ' code 1 and return SUCESSO. That gives compare True, isAlteracao True and
                ' success, so an ALTERACAO row is queued.
                If compare = True AndAlso (isAlteracao = True OrElse isInclusao = True) AndAlso itemESocial.idTipoRetorno = TipoRetorno.SUCESSO Then

                    Dim evento As New Evento

                    evento.Nome = "S1000"
                    evento.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                    ' Unlike an inclusion, the alteration row carries the existing record's
                    ' IniValid, Protocolo, return message, receipt number and idESocial, so the
                    ' change refers to what was already submitted.
                    evento.IniValid = itemESocial.IniValid
                    evento.Grupo = New Utils().GetGrupo(evento.Nome)
                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                    evento.XSD = Utils.eventoXml(evento.Nome)
                    evento.Protocolo = itemESocial.Protocolo
                    evento.XmlRetorno = itemESocial.mensagemProcessamento
                    evento.IDOperacao = OperacaoEvento.ALTERACAO
                    evento.SituacaoEnvio = "Aguardando Envio"
                    evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                    evento.NumeroRecibo = itemESocial.numeroRecibo
                    evento.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                    evento.Id = itemESocial.idESocial

                    retorno.Add(evento)

                Else

                    ' When no alteration is due, the row mirrors the record's last return. For
                    ' example, with equal fields and SUCESSO the row shows "Concluído". A record
                    ' in any other return state, such as NAO_GERADO, adds no row for its CNPJ.
                    Dim isSucesso As Boolean? = (itemESocial.idTipoRetorno = TipoRetorno.SUCESSO)
                    Dim isRejeitado As Boolean? = (itemESocial.idTipoRetorno = TipoRetorno.REJEITADOS)
                    Dim isAguardarRetorno As Boolean? = (itemESocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO)

                    If isSucesso = True Then

                        Dim eventoS1000 As New Evento

                        eventoS1000.Nome = "S1000"
                        eventoS1000.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                        eventoS1000.IniValid = itemESocial.IniValid
                        eventoS1000.Grupo = New Utils().GetGrupo(eventoS1000.Nome)
                        eventoS1000.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoS1000.Nome), VersaoEsocial)
                        eventoS1000.XSD = Utils.eventoXml(eventoS1000.Nome)
                        eventoS1000.Protocolo = itemESocial.Protocolo
                        eventoS1000.XmlRetorno = itemESocial.mensagemProcessamento
                        ' Status rows keep the record's own refreshed IDOperacao instead of
                        ' setting a new operation.
                        eventoS1000.IDOperacao = itemESocial.IDOperacao
                        eventoS1000.SituacaoEnvio = "Concluído"
                        eventoS1000.idTipoRetorno = TipoRetorno.SUCESSO
                        eventoS1000.NumeroRecibo = itemESocial.numeroRecibo
                        eventoS1000.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                        eventoS1000.Id = itemESocial.idESocial

                        retorno.Add(eventoS1000)

                    ElseIf isRejeitado = True Then

                        Dim eventoS1000 As New Evento

                        eventoS1000.Nome = "S1000"
                        eventoS1000.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                        eventoS1000.IniValid = itemESocial.IniValid
                        eventoS1000.Grupo = New Utils().GetGrupo(eventoS1000.Nome)
                        eventoS1000.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoS1000.Nome), VersaoEsocial)
                        eventoS1000.XSD = Utils.eventoXml(eventoS1000.Nome)
                        eventoS1000.Protocolo = itemESocial.Protocolo
                        eventoS1000.XmlRetorno = itemESocial.mensagemProcessamento
                        eventoS1000.IDOperacao = itemESocial.IDOperacao
                        eventoS1000.SituacaoEnvio = "Rejeitado"
                        eventoS1000.idTipoRetorno = TipoRetorno.REJEITADOS
                        eventoS1000.NumeroRecibo = itemESocial.numeroRecibo
                        eventoS1000.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                        eventoS1000.Id = itemESocial.idESocial

                        retorno.Add(eventoS1000)

                    ElseIf isAguardarRetorno = True Then

                        Dim eventoS1000 As New Evento

                        eventoS1000.Nome = "S1000"
                        eventoS1000.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                        eventoS1000.IniValid = itemESocial.IniValid
                        eventoS1000.Grupo = New Utils().GetGrupo(eventoS1000.Nome)
                        eventoS1000.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoS1000.Nome), VersaoEsocial)
                        eventoS1000.XSD = Utils.eventoXml(eventoS1000.Nome)
                        eventoS1000.Protocolo = itemESocial.Protocolo
                        eventoS1000.XmlRetorno = itemESocial.mensagemProcessamento
                        eventoS1000.IDOperacao = itemESocial.IDOperacao
                        eventoS1000.SituacaoEnvio = "Aguardando Processamento"
                        eventoS1000.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                        eventoS1000.NumeroRecibo = itemESocial.numeroRecibo
                        eventoS1000.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                        eventoS1000.Id = itemESocial.idESocial

                        retorno.Add(eventoS1000)

                    End If

                End If

            End If
        Next

        ' Only successful or still-processing records are considered for removal. Reassigning the
        ' ByVal parameter changes only the local reference, not the caller's variable.
        listESocial = listESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList

        For Each itemESocial As S1000Mapping In listESocial

            ' Zero matches means the CNPJ exists in eSocial but no longer appears in payroll.
            Dim qtd As Integer = listFolha.Where(Function(x) x.CNPJ = itemESocial.CNPJ).Count

            If qtd = 0 Then

                ' Example: CNPJ C is absent from payroll, with SUCESSO and code 1. Both flags are
                ' True, so a pending event with code 4 is added that reuses C's validity,
                ' protocol, receipt and id.
                Dim isExclusao As Boolean? = (itemESocial.idTipoRetorno = TipoRetorno.SUCESSO)
                Dim isAlteracao As Boolean? = (itemESocial.IDOperacao <> 4)

                If isExclusao = True AndAlso isAlteracao = True Then

                    Dim eventoS1000 As New Evento

                    eventoS1000.Nome = "S1000"
                    eventoS1000.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                    eventoS1000.IniValid = itemESocial.IniValid
                    eventoS1000.Grupo = New Utils().GetGrupo(eventoS1000.Nome)
                    eventoS1000.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoS1000.Nome), VersaoEsocial)
                    eventoS1000.XSD = Utils.eventoXml(eventoS1000.Nome)
                    eventoS1000.Protocolo = itemESocial.Protocolo
                    eventoS1000.XmlRetorno = itemESocial.mensagemProcessamento
                    ' This sets operation code 4 directly, the same value the earlier checks
                    ' compare IDOperacao against.
                    eventoS1000.IDOperacao = 4
                    eventoS1000.SituacaoEnvio = "Aguardando Envio"
                    eventoS1000.idTipoRetorno = TipoRetorno.NAO_GERADO
                    eventoS1000.NumeroRecibo = itemESocial.numeroRecibo
                    eventoS1000.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                    eventoS1000.Id = itemESocial.idESocial
                    retorno.Add(eventoS1000)

                Else
                    ' A successful record that already carries code 4 falls through here and, not
                    ' being in processing, adds nothing. A still-processing record gets a status
                    ' row instead.
                    Dim isAguardandoRetorno As Boolean? = (itemESocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO)

                    If isAguardandoRetorno Then
                        Dim eventoS1000 As New Evento

                        eventoS1000.Nome = "S1000"
                        eventoS1000.Descricao = "Informações do Empregador / Contribuinte / Orgão Público"
                        eventoS1000.IniValid = itemESocial.IniValid
                        eventoS1000.Grupo = New Utils().GetGrupo(eventoS1000.Nome)
                        eventoS1000.Schema = "http://www.esocial.gov.br/schema/evt/evtInfoEmpregador/" & Utils.RetornaVersaoXSD(Utils.eventoXml(eventoS1000.Nome), VersaoEsocial)
                        eventoS1000.XSD = Utils.eventoXml(eventoS1000.Nome)
                        eventoS1000.Protocolo = itemESocial.Protocolo
                        eventoS1000.XmlRetorno = itemESocial.mensagemProcessamento
                        eventoS1000.IDOperacao = itemESocial.IDOperacao
                        eventoS1000.SituacaoEnvio = "Aguardando Processamento"
                        eventoS1000.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                        eventoS1000.NumeroRecibo = itemESocial.numeroRecibo
                        eventoS1000.Observacao = "Informações do Empregador / Contribuinte / Orgão Público"
                        eventoS1000.Id = itemESocial.idESocial

                        retorno.Add(eventoS1000)
                    End If
                End If
            End If
        Next

        ' The list combines the payroll pass and the eSocial-only pass. A CNPJ can appear at most
        ' once from each pass.
        Return retorno

        Catch ex As Exception
            ' The error text is shown in a blocking message box. Callers then get an empty list,
            ' the same result they get when there are no input rows.
            MsgBox(ex.ToString)
            Return New List(Of Evento)
        End Try

    End Function

End Class
