' Builds the list of S1000 employer records to send by comparing current payroll data with records
' already registered in eSocial, matching them by CNPJ. When eSocial has no records, every payroll
' entry becomes an inclusion. Otherwise each payroll entry becomes an inclusion, a re-inclusion,
' an alteration, a resubmission of a rejected record or a pending entry, depending on its eSocial
' counterpart. A second pass then produces exclusions or pending entries for eSocial records whose
' CNPJ no longer appears in payroll. Both source lists are loaded from fresh S1000Business
' instances, and the result is only returned, not saved.
Imports BraleLio.Shared
Imports BraleLio.Shared.Classes
Imports System.Xml.Serialization
Imports Dapper
Partial Public Class S1000Business

    ''' <summary>
    ''' Returns new S1000Mapping objects rather than the loaded ones, so callers can change the
    ''' result without touching the source lists. The only source object changed is the matched
    ''' eSocial record, whose IDOperacao is overwritten in the matching loop.
    ''' </summary>
    Public Function RETORNA_DADOSv2_5() As List(Of S1000Mapping)
        Dim Lista As New List(Of S1000Mapping)
        ' Records already registered in eSocial; their idTipoRetorno and IDOperacao drive every
        ' decision below.
        Dim vlistaESocial As List(Of S1000Mapping) = New S1000Business().ListESocialv2_5
        ' Current payroll data; this is the source of the field values sent in inclusions,
        ' alterations and resubmissions.
        Dim vlistaFolha As List(Of S1000Mapping) = New S1000Business().ListFolhav2_5
        ' Reference period used as IniValid for new inclusions; Mes is left-padded, so a month of
        ' "3" gives "<Ano>-03".
        Dim vReferencia = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
        ' With nothing registered yet, no comparison is possible, so every payroll entry is sent
        ' as an inclusion, including duplicates of the same CNPJ.
        If vlistaESocial.Count = 0 Then
            For Each item In vlistaFolha
                ' Every field, including the tracking fields idESocial, Protocolo and
                ' numeroRecibo, is copied from the payroll item; only IniValid, status and
                ' operation are set here.
                Dim obj As New S1000Mapping
                obj.CNPJ = item.CNPJ
                obj.IniValid = vReferencia
                obj.classTrib = item.classTrib
                obj.natJurid = item.natJurid
                obj.indCoop = item.indCoop
                obj.indConstr = item.indConstr
                obj.indDesFolha = item.indDesFolha
                obj.indOptRegEletron = item.indOptRegEletron
                obj.indEntEd = item.indEntEd
                obj.indEtt = item.indEtt
                obj.nrRegEtt = item.nrRegEtt
                obj.nmCtt = item.nmCtt
                obj.cpfCtt = item.cpfCtt
                obj.email = item.email
                obj.foneFixo = item.foneFixo
                obj.foneCel = item.foneCel
                obj.nrSiafi = item.nrSiafi
                obj.ideEFR = item.ideEFR
                obj.cnpjEFR = item.cnpjEFR
                obj.nmEnte = item.nmEnte
                obj.uf = item.uf
                obj.codMunic = item.codMunic
                obj.indRPPS = item.indRPPS
                obj.subteto = item.subteto
                obj.vrSubteto = item.vrSubteto
                obj.indSitPJ = item.indSitPJ
                obj.idESocial = item.idESocial
                obj.Protocolo = item.Protocolo
                obj.retornoProcessamento = item.retornoProcessamento
                obj.mensagemProcessamento = item.mensagemProcessamento
                ' "Aguardando Envio" together with NAO_GERADO marks a record that has not been
                ' generated or sent yet; every new inclusion, alteration and exclusion below uses
                ' this pair.
                obj.SituacaoEnvio = "Aguardando Envio"
                obj.idTipoRetorno = TipoRetorno.NAO_GERADO
                obj.numeroRecibo = item.numeroRecibo
                obj.IDOperacao = OperacaoEvento.INCLUSAO
                Lista.Add(obj)
            Next
        Else
            ' Each payroll item is classified against its eSocial counterpart; the Where scans the
            ' whole eSocial list for every item, so cost grows with the product of both list
            ' sizes.
            For Each item In vlistaFolha
                'Trata Inclusão
                Dim qtdItemLista = vlistaESocial.Where(Function(x) x.CNPJ = item.CNPJ).Count
                ' A CNPJ present in payroll but absent from eSocial is a plain inclusion, built
                ' exactly like the empty-eSocial case.
                If qtdItemLista = 0 Then ' nao tem registro no esocial
                    Dim obj As New S1000Mapping
                    obj.CNPJ = item.CNPJ
                    obj.IniValid = vReferencia
                    obj.classTrib = item.classTrib
                    obj.natJurid = item.natJurid
                    obj.indCoop = item.indCoop
                    obj.indConstr = item.indConstr
                    obj.indDesFolha = item.indDesFolha
                    obj.indOptRegEletron = item.indOptRegEletron
                    obj.indEntEd = item.indEntEd
                    obj.indEtt = item.indEtt
                    obj.nrRegEtt = item.nrRegEtt
                    obj.nmCtt = item.nmCtt
                    obj.cpfCtt = item.cpfCtt
                    obj.email = item.email
                    obj.foneFixo = item.foneFixo
                    obj.foneCel = item.foneCel
                    obj.nrSiafi = item.nrSiafi
                    obj.ideEFR = item.ideEFR
                    obj.cnpjEFR = item.cnpjEFR
                    obj.nmEnte = item.nmEnte
                    obj.uf = item.uf
                    obj.codMunic = item.codMunic
                    obj.indRPPS = item.indRPPS
                    obj.subteto = item.subteto
                    obj.vrSubteto = item.vrSubteto
                    obj.indSitPJ = item.indSitPJ
                    obj.idESocial = item.idESocial
                    obj.Protocolo = item.Protocolo
                    obj.retornoProcessamento = item.retornoProcessamento
                    obj.mensagemProcessamento = item.mensagemProcessamento
                    obj.SituacaoEnvio = "Aguardando Envio"
                    obj.idTipoRetorno = TipoRetorno.NAO_GERADO
                    obj.numeroRecibo = item.numeroRecibo
                    obj.IDOperacao = OperacaoEvento.INCLUSAO
                    Lista.Add(obj)
                Else 'Verifica Alteracao
                    ' Count is at least one here, so the result is never Nothing; SingleOrDefault
                    ' throws if two eSocial records share the CNPJ.
                    Dim objseraAlterado = vlistaESocial.Where(Function(x) x.CNPJ = item.CNPJ).SingleOrDefault
                    ' The operation is recomputed from CNPJ, IniValid and dataHora and written
                    ' back onto the eSocial object, replacing the loaded value; every later test
                    ' on objseraAlterado in this loop uses this recomputed value.
                    objseraAlterado.IDOperacao = CInt(New S1000Business().RetornaIDOperacao(objseraAlterado.CNPJ, objseraAlterado.IniValid, objseraAlterado.dataHora))
                    ' A successfully processed record whose operation is 4 is treated as no longer
                    ' active, so the payroll entry is registered again as a fresh inclusion. VB's
                    ' And evaluates both sides, which is harmless here.
                    Dim dif = (objseraAlterado.idTipoRetorno = TipoRetorno.SUCESSO And objseraAlterado.IDOperacao = 4)
                    If dif Then
                        ' The re-inclusion starts a new validity at the current reference and
                        ' takes its tracking fields from payroll, not from the old eSocial record.
                        Dim obj As New S1000Mapping
                        obj.CNPJ = item.CNPJ
                        obj.IniValid = vReferencia
                        obj.classTrib = item.classTrib
                        obj.natJurid = item.natJurid
                        obj.indCoop = item.indCoop
                        obj.indConstr = item.indConstr
                        obj.indDesFolha = item.indDesFolha
                        obj.indOptRegEletron = item.indOptRegEletron
                        obj.indEntEd = item.indEntEd
                        obj.indEtt = item.indEtt
                        obj.nrRegEtt = item.nrRegEtt
                        obj.nmCtt = item.nmCtt
                        obj.cpfCtt = item.cpfCtt
                        obj.email = item.email
                        obj.foneFixo = item.foneFixo
                        obj.foneCel = item.foneCel
                        obj.nrSiafi = item.nrSiafi
                        obj.ideEFR = item.ideEFR
                        obj.cnpjEFR = item.cnpjEFR
                        obj.nmEnte = item.nmEnte
                        obj.uf = item.uf
                        obj.codMunic = item.codMunic
                        obj.indRPPS = item.indRPPS
                        obj.subteto = item.subteto
                        obj.vrSubteto = item.vrSubteto
                        obj.indSitPJ = item.indSitPJ
                        obj.idESocial = item.idESocial
                        obj.Protocolo = item.Protocolo
                        obj.retornoProcessamento = item.retornoProcessamento
                        obj.mensagemProcessamento = item.mensagemProcessamento
                        obj.SituacaoEnvio = "Aguardando Envio"
                        obj.idTipoRetorno = TipoRetorno.NAO_GERADO
                        obj.numeroRecibo = item.numeroRecibo
                        obj.IDOperacao = OperacaoEvento.INCLUSAO
                        Lista.Add(obj)
                    Else
                        ' Kept in its own variable but combined into the difference test below
                        ' like the other fields.
                        Dim dif2 = item.indOptRegEletron <> objseraAlterado.indOptRegEletron
                        ' An alteration needs all three of the following: at least one of the
                        ' compared payroll fields differs, the recomputed operation is 1 or 2, and
                        ' the previous send succeeded. CNPJ and the tracking fields are not
                        ' compared. A successful record with no differences, or with any other
                        ' operation, matches no branch and adds nothing to the list.
                        If (item.classTrib <> objseraAlterado.classTrib Or item.natJurid <> objseraAlterado.natJurid Or item.indCoop <> objseraAlterado.indCoop Or item.indConstr <> objseraAlterado.indConstr Or item.indDesFolha <> objseraAlterado.indDesFolha Or dif2 = True _
        Or item.indEntEd <> objseraAlterado.indEntEd Or item.indEtt <> objseraAlterado.indEtt Or item.nrRegEtt <> objseraAlterado.nrRegEtt Or item.nmCtt <> objseraAlterado.nmCtt Or item.cpfCtt <> objseraAlterado.cpfCtt _
        Or item.email <> objseraAlterado.email Or item.foneFixo <> objseraAlterado.foneFixo Or item.foneCel <> objseraAlterado.foneCel Or item.nrSiafi <> objseraAlterado.nrSiafi Or item.ideEFR <> objseraAlterado.ideEFR _
        Or item.cnpjEFR <> objseraAlterado.cnpjEFR Or item.nmEnte <> objseraAlterado.nmEnte Or item.uf <> objseraAlterado.uf Or item.codMunic <> objseraAlterado.codMunic Or item.indRPPS <> objseraAlterado.indRPPS _
        Or item.subteto <> objseraAlterado.subteto Or item.vrSubteto <> objseraAlterado.vrSubteto Or (item.indSitPJ <> objseraAlterado.indSitPJ)) _
        And (objseraAlterado.IDOperacao = "1" Or objseraAlterado.IDOperacao = "2") And objseraAlterado.idTipoRetorno = TipoRetorno.SUCESSO Then
                            ' The alteration keeps the registered IniValid, so it targets the
                            ' existing validity period instead of the current reference. Field
                            ' values come from payroll, while idESocial, Protocolo, the processing
                            ' return and message, and numeroRecibo come from the eSocial record.
                            Dim obj As New S1000Mapping
                            obj.CNPJ = item.CNPJ
                            obj.IniValid = objseraAlterado.IniValid
                            obj.classTrib = item.classTrib
                            obj.natJurid = item.natJurid
                            obj.indCoop = item.indCoop
                            obj.indConstr = item.indConstr
                            obj.indDesFolha = item.indDesFolha
                            obj.indOptRegEletron = item.indOptRegEletron
                            obj.indEntEd = item.indEntEd
                            obj.indEtt = item.indEtt
                            obj.nrRegEtt = item.nrRegEtt
                            obj.nmCtt = item.nmCtt
                            obj.cpfCtt = item.cpfCtt
                            obj.email = item.email
                            obj.foneFixo = item.foneFixo
                            obj.foneCel = item.foneCel
                            obj.nrSiafi = item.nrSiafi
                            obj.ideEFR = item.ideEFR
                            obj.cnpjEFR = item.cnpjEFR
                            obj.nmEnte = item.nmEnte
                            obj.uf = item.uf
                            obj.codMunic = item.codMunic
                            obj.indRPPS = item.indRPPS
                            obj.subteto = item.subteto
                            obj.vrSubteto = item.vrSubteto
                            obj.indSitPJ = item.indSitPJ
                            obj.idESocial = objseraAlterado.idESocial
                            obj.Protocolo = objseraAlterado.Protocolo
                            obj.retornoProcessamento = objseraAlterado.retornoProcessamento
                            obj.mensagemProcessamento = objseraAlterado.mensagemProcessamento
                            obj.SituacaoEnvio = "Aguardando Envio"
                            obj.idTipoRetorno = TipoRetorno.NAO_GERADO
                            obj.numeroRecibo = objseraAlterado.numeroRecibo
                            ' Only this branch sets ALTERACAO; the rejected and pending branches
                            ' keep the eSocial operation instead.
                            obj.IDOperacao = OperacaoEvento.ALTERACAO
                            Lista.Add(obj)
                        ElseIf objseraAlterado.idTipoRetorno = TipoRetorno.REJEITADOS Then
                            ' Reached for any rejected record, whether or not fields changed,
                            ' because the alteration branch requires SUCESSO. The record is
                            ' rebuilt with current payroll values so a corrected version can be
                            ' resent, but it keeps status REJEITADOS and the recomputed operation
                            ' instead of being reset to NAO_GERADO.
                            Dim obj As New S1000Mapping
                            obj.CNPJ = item.CNPJ
                            obj.IniValid = objseraAlterado.IniValid
                            obj.classTrib = item.classTrib
                            obj.natJurid = item.natJurid
                            obj.indCoop = item.indCoop
                            obj.indConstr = item.indConstr
                            obj.indDesFolha = item.indDesFolha
                            obj.indOptRegEletron = item.indOptRegEletron
                            obj.indEntEd = item.indEntEd
                            obj.indEtt = item.indEtt
                            obj.nrRegEtt = item.nrRegEtt
                            obj.nmCtt = item.nmCtt
                            obj.cpfCtt = item.cpfCtt
                            obj.email = item.email
                            obj.foneFixo = item.foneFixo
                            obj.foneCel = item.foneCel
                            obj.nrSiafi = item.nrSiafi
                            obj.ideEFR = item.ideEFR
                            obj.cnpjEFR = item.cnpjEFR
                            obj.nmEnte = item.nmEnte
                            obj.uf = item.uf
                            obj.codMunic = item.codMunic
                            obj.indRPPS = item.indRPPS
                            obj.subteto = item.subteto
                            obj.vrSubteto = item.vrSubteto
                            obj.indSitPJ = item.indSitPJ
                            obj.idESocial = objseraAlterado.idESocial
                            obj.Protocolo = objseraAlterado.Protocolo
                            obj.retornoProcessamento = objseraAlterado.retornoProcessamento
                            obj.mensagemProcessamento = objseraAlterado.mensagemProcessamento
                            ' The status text follows idTipoRetorno, as in every branch, so the
                            ' pair stays consistent for whatever reads SituacaoEnvio.
                            obj.SituacaoEnvio = "Rejeitado"
                            obj.idTipoRetorno = TipoRetorno.REJEITADOS
                            obj.numeroRecibo = objseraAlterado.numeroRecibo
                            obj.IDOperacao = objseraAlterado.IDOperacao
                            Lista.Add(obj)
                        ElseIf objseraAlterado.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            ' A record still awaiting processing is reported as pending with
                            ' current payroll values, and no new operation is generated, so
                            ' nothing is sent again until its result is known.
                            Dim obj As New S1000Mapping
                            obj.CNPJ = item.CNPJ
                            obj.IniValid = objseraAlterado.IniValid
                            obj.classTrib = item.classTrib
                            obj.natJurid = item.natJurid
                            obj.indCoop = item.indCoop
                            obj.indConstr = item.indConstr
                            obj.indDesFolha = item.indDesFolha
                            obj.indOptRegEletron = item.indOptRegEletron
                            obj.indEntEd = item.indEntEd
                            obj.indEtt = item.indEtt
                            obj.nrRegEtt = item.nrRegEtt
                            obj.nmCtt = item.nmCtt
                            obj.cpfCtt = item.cpfCtt
                            obj.email = item.email
                            obj.foneFixo = item.foneFixo
                            obj.foneCel = item.foneCel
                            obj.nrSiafi = item.nrSiafi
                            obj.ideEFR = item.ideEFR
                            obj.cnpjEFR = item.cnpjEFR
                            obj.nmEnte = item.nmEnte
                            obj.uf = item.uf
                            obj.codMunic = item.codMunic
                            obj.indRPPS = item.indRPPS
                            obj.subteto = item.subteto
                            obj.vrSubteto = item.vrSubteto
                            obj.indSitPJ = item.indSitPJ
                            obj.idESocial = objseraAlterado.idESocial
                            obj.Protocolo = objseraAlterado.Protocolo
                            obj.retornoProcessamento = objseraAlterado.retornoProcessamento
                            obj.mensagemProcessamento = objseraAlterado.mensagemProcessamento
                            obj.SituacaoEnvio = "Aguardando Processamento"
                            obj.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            obj.numeroRecibo = objseraAlterado.numeroRecibo
                            obj.IDOperacao = objseraAlterado.IDOperacao
                            Lista.Add(obj)
                        End If
                    End If
                End If
            Next
            ' Only successful or still-pending eSocial records can need an exclusion or be
            ' reported as pending. Rejected and not-generated records without a payroll
            ' counterpart are dropped here and produce nothing.
            vlistaESocial = vlistaESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList()
            ' Second pass: looks for registered CNPJs that disappeared from payroll; CNPJs still
            ' in payroll were already handled above and produce nothing here.
            For Each itemExcluir In vlistaESocial
                ' Count of payroll entries with this CNPJ; zero means the employer is no longer in
                ' payroll.
                Dim qtdItemExcluido = vlistaFolha.Where(Function(x) x.CNPJ = itemExcluir.CNPJ).Count

                If qtdItemExcluido = 0 Then
                    ' An exclusion is generated only for successful records whose operation is not
                    ' already 4, so a removal that already went through is not repeated.
                    ' IDOperacao here is the value as loaded, because the recomputation above only
                    ' ran for CNPJs that appear in payroll.
                    If itemExcluir.idTipoRetorno = TipoRetorno.SUCESSO And itemExcluir.IDOperacao <> 4 Then
                        ' The exclusion is built entirely from the eSocial record, including
                        ' IniValid and the tracking fields, because there is no payroll data left
                        ' to send.
                        Dim obj As New S1000Mapping
                        obj.CNPJ = itemExcluir.CNPJ
                        obj.IniValid = itemExcluir.IniValid
                        obj.classTrib = itemExcluir.classTrib
                        obj.natJurid = itemExcluir.natJurid
                        obj.indCoop = itemExcluir.indCoop
                        obj.indConstr = itemExcluir.indConstr
                        obj.indDesFolha = itemExcluir.indDesFolha
                        obj.indOptRegEletron = itemExcluir.indOptRegEletron
                        obj.indEntEd = itemExcluir.indEntEd
                        obj.indEtt = itemExcluir.indEtt
                        obj.nrRegEtt = itemExcluir.nrRegEtt
                        obj.nmCtt = itemExcluir.nmCtt
                        obj.cpfCtt = itemExcluir.cpfCtt
                        obj.email = itemExcluir.email
                        obj.foneFixo = itemExcluir.foneFixo
                        obj.foneCel = itemExcluir.foneCel
                        obj.nrSiafi = itemExcluir.nrSiafi
                        obj.ideEFR = itemExcluir.ideEFR
                        obj.cnpjEFR = itemExcluir.cnpjEFR
                        obj.nmEnte = itemExcluir.nmEnte
                        obj.uf = itemExcluir.uf
                        obj.codMunic = itemExcluir.codMunic
                        obj.indRPPS = itemExcluir.indRPPS
                        obj.subteto = itemExcluir.subteto
                        obj.vrSubteto = itemExcluir.vrSubteto
                        obj.indSitPJ = itemExcluir.indSitPJ
                        obj.idESocial = itemExcluir.idESocial
                        obj.Protocolo = itemExcluir.Protocolo
                        obj.retornoProcessamento = itemExcluir.retornoProcessamento
                        obj.mensagemProcessamento = itemExcluir.mensagemProcessamento
                        obj.SituacaoEnvio = "Aguardando Envio"
                        obj.idTipoRetorno = TipoRetorno.NAO_GERADO
                        obj.numeroRecibo = itemExcluir.numeroRecibo
                        ' Uses the same operation value that the re-inclusion test and the check
                        ' above treat as an exclusion, so on a later run a successful result for
                        ' this record will not produce another exclusion.
                        obj.IDOperacao = 4
                        Lista.Add(obj)
                    ElseIf itemExcluir.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                        ' A missing CNPJ whose record is still being processed is reported as
                        ' pending with its current operation, not excluded, until its outcome is
                        ' known.
                        Dim obj As New S1000Mapping
                        obj.CNPJ = itemExcluir.CNPJ
                        obj.IniValid = itemExcluir.IniValid
                        obj.classTrib = itemExcluir.classTrib
                        obj.natJurid = itemExcluir.natJurid
                        obj.indCoop = itemExcluir.indCoop
                        obj.indConstr = itemExcluir.indConstr
                        obj.indDesFolha = itemExcluir.indDesFolha
                        obj.indOptRegEletron = itemExcluir.indOptRegEletron
                        obj.indEntEd = itemExcluir.indEntEd
                        obj.indEtt = itemExcluir.indEtt
                        obj.nrRegEtt = itemExcluir.nrRegEtt
                        obj.nmCtt = itemExcluir.nmCtt
                        obj.cpfCtt = itemExcluir.cpfCtt
                        obj.email = itemExcluir.email
                        obj.foneFixo = itemExcluir.foneFixo
                        obj.foneCel = itemExcluir.foneCel
                        obj.nrSiafi = itemExcluir.nrSiafi
                        obj.ideEFR = itemExcluir.ideEFR
                        obj.cnpjEFR = itemExcluir.cnpjEFR
                        obj.nmEnte = itemExcluir.nmEnte
                        obj.uf = itemExcluir.uf
                        obj.codMunic = itemExcluir.codMunic
                        obj.indRPPS = itemExcluir.indRPPS
                        obj.subteto = itemExcluir.subteto
                        obj.vrSubteto = itemExcluir.vrSubteto
                        obj.indSitPJ = itemExcluir.indSitPJ
                        obj.idESocial = itemExcluir.idESocial
                        obj.Protocolo = itemExcluir.Protocolo
                        obj.retornoProcessamento = itemExcluir.retornoProcessamento
                        obj.mensagemProcessamento = itemExcluir.mensagemProcessamento
                        obj.SituacaoEnvio = "Aguardando Processamento"
                        obj.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                        obj.numeroRecibo = itemExcluir.numeroRecibo
                        obj.IDOperacao = itemExcluir.IDOperacao
                        Lista.Add(obj)
                    End If
                End If
            Next
        End If
        ' Order: with empty eSocial the result follows payroll order; otherwise payroll-driven
        ' records come first, in payroll order, followed by exclusions and pending entries for
        ' CNPJs that left payroll, in eSocial order.
        Return Lista
    End Function

End Class
