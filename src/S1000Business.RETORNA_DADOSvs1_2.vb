' Builds the list of S1000Mapping entries for the current validity month by reconciling
' payroll-side records with records already held from earlier submissions. Both sources are
' matched on CNPJ plus a year-month validity string built from the shared Ano and Mes. For each
' record the function decides whether to emit a new inclusion, an alteration, or a carried-over
' rejected or awaiting-processing entry. It also emits an operation 4 entry for a previously
' accepted CNPJ that no longer appears in the payroll. Payroll-driven entries come first in the
' result, followed by entries for submitted records with no payroll counterpart.
Imports System.Web.Services.Protocols
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Collections.Generic
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography

Partial Public Class S1000Business
        ''' <summary>
        ''' Returns a new list on each call; neither source list is returned. When nothing has been
        ''' submitted yet, every payroll record becomes an inclusion. Otherwise each payroll record
        ''' is matched against the submitted ones, and then the submitted ones are checked for CNPJs
        ''' the payroll no longer has.
        ''' </summary>
        Public Function RETORNA_DADOSvs1_2() As List(Of S1000Mapping)
            Dim S1000ReturnList As New List(Of S1000Mapping)
            ' Previously submitted records with their return status, operation and receipt data;
            ' the list is narrowed later to successful and awaiting-processing records.
            Dim S1000Retorno As List(Of S1000Mapping) = (New S1000Business).ListESocialVs1_2
            ' Payroll-side records that supply the classification and indicator values copied into
            ' new entries.
            Dim folhaList As List(Of S1000Mapping) = (New S1000Business).ListFolhaVs1_2

            ' Validity key compared against IniValid: the year, a hyphen and the month padded to
            ' two digits, so a Mes of "3" yields a key ending in "-03". Matching is a plain string
            ' comparison, so IniValid must use this same format to be found.
            Dim dataValidacao As String = [Shared].Ano + "-" + [Shared].Mes.PadLeft(2, "0"c)

            ' With no submitted history, every payroll record is emitted as an inclusion pending
            ' send, keeping the payroll's own eSocial id, protocol, processing messages and
            ' receipt.
            If S1000Retorno.Count() = 0 Then
                For Each folha In folhaList
                    Dim c As New S1000Mapping
                    c.CNPJ = folha.CNPJ
                    c.IniValid = dataValidacao
                    c.classTrib = folha.classTrib
                    c.indCoop = folha.indCoop
                    c.indConstr = folha.indConstr
                    c.indDesFolha = folha.indDesFolha
                    c.indOptRegEletron = folha.indOptRegEletron
                    c.cnpjEFR = folha.cnpjEFR

                    c.idESocial = folha.idESocial
                    c.Protocolo = folha.Protocolo
                    c.retornoProcessamento = folha.retornoProcessamento
                    c.mensagemProcessamento = folha.mensagemProcessamento
                    c.SituacaoEnvio = "Aguardando Envio"
                    c.idTipoRetorno = TipoRetorno.NAO_GERADO
                    c.numeroRecibo = folha.numeroRecibo
                    c.IDOperacao = OperacaoEvento.INCLUSAO
                    S1000ReturnList.Add(c)
                Next

            Else
                For Each folha In folhaList
                    ' Existing records match on both CNPJ and the current validity key; a record
                    ' for the same CNPJ under another validity does not count, so the payroll
                    ' record is treated as new.
                    Dim identical = S1000Retorno.Where(Function(x) x.CNPJ = folha.CNPJ And
                                                           x.IniValid = dataValidacao).Count()
                    If identical = 0 Then
                        Dim c As New S1000Mapping
                        c.CNPJ = folha.CNPJ
                        c.IniValid = dataValidacao
                        c.classTrib = folha.classTrib
                        c.indCoop = folha.indCoop
                        c.indConstr = folha.indConstr
                        c.indDesFolha = folha.indDesFolha
                        c.indOptRegEletron = folha.indOptRegEletron
                        c.cnpjEFR = folha.cnpjEFR

                        c.idESocial = folha.idESocial
                        c.Protocolo = folha.Protocolo
                        c.retornoProcessamento = folha.retornoProcessamento
                        c.mensagemProcessamento = folha.mensagemProcessamento
                        c.SituacaoEnvio = "Aguardando Envio"
                        c.idTipoRetorno = TipoRetorno.NAO_GERADO
                        c.numeroRecibo = folha.numeroRecibo
                        c.IDOperacao = OperacaoEvento.INCLUSAO
                        S1000ReturnList.Add(c)
                    Else

                        ' Reached only when at least one match exists, so s is not Nothing.
                        ' SingleOrDefault throws if two submitted records share the same CNPJ and
                        ' validity, so the source must hold at most one per pair.
                        Dim s = S1000Retorno.Where(Function(x) x.CNPJ = folha.CNPJ And
                                                         x.IniValid = dataValidacao).SingleOrDefault()

                        ' The stored operation is replaced by the one RetornaIDOperacao gives for
                        ' this CNPJ, validity and timestamp before any decision below uses it.
                        ' dataHora must have a value, or .Value throws.
                        s.IDOperacao = CInt((New S1000Business).RetornaIDOperacao(s.CNPJ, s.IniValid, s.dataHora.Value))

                        ' A successful submission whose operation is 4 leads to a fresh inclusion
                        ' from payroll data, carrying the payroll's identifiers rather than those
                        ' of the old submission.
                        Dim isIncluir As Boolean? = s.idTipoRetorno = TipoRetorno.SUCESSO
                        Dim isInclusao As Boolean? = s.IDOperacao = 4
                        Dim criaNovoNaFolha As Boolean? = isIncluir And isInclusao

                        If criaNovoNaFolha Then

                            Dim c As New S1000Mapping
                            c.CNPJ = folha.CNPJ
                            c.IniValid = dataValidacao
                            c.classTrib = folha.classTrib
                            c.indCoop = folha.indCoop
                            c.indConstr = folha.indConstr
                            c.indDesFolha = folha.indDesFolha
                            c.indOptRegEletron = folha.indOptRegEletron
                            c.cnpjEFR = folha.cnpjEFR

                            c.idESocial = folha.idESocial
                            c.Protocolo = folha.Protocolo
                            c.retornoProcessamento = folha.retornoProcessamento
                            c.mensagemProcessamento = folha.mensagemProcessamento
                            c.SituacaoEnvio = "Aguardando Envio"
                            c.idTipoRetorno = TipoRetorno.NAO_GERADO
                            c.numeroRecibo = folha.numeroRecibo
                            c.IDOperacao = OperacaoEvento.INCLUSAO
                            S1000ReturnList.Add(c)

                        Else
                            ' Any difference in the classification or indicator fields marks the
                            ' payroll record as changed; cnpjEFR is copied into new entries but
                            ' not compared.
                            Dim idDiferente As Boolean? = folha.indOptRegEletron <> s.indOptRegEletron

                            Dim atualizaFolha As Boolean? = folha.CNPJ <> s.CNPJ Or
                                                folha.classTrib <> s.classTrib Or
                                                folha.indCoop <> s.indCoop Or
                                                folha.indConstr <> s.indConstr Or
                                                folha.indDesFolha <> s.indDesFolha Or
                                                idDiferente

                            ' An alteration is produced only when the data changed, the last
                            ' operation was 1 or 2, and the return was a success. Example: a
                            ' successful record with operation 1 whose classTrib differs from the
                            ' payroll yields an ALTERACAO entry; the same record with identical
                            ' fields yields nothing.
                            Dim criaNovaOpExcl As Boolean? = (atualizaFolha And ("1" = s.IDOperacao Or "2" = s.IDOperacao) And s.idTipoRetorno = TipoRetorno.SUCESSO)

                            If criaNovaOpExcl Then
                                Dim c As New S1000Mapping
                                c.CNPJ = folha.CNPJ
                                ' Alterations keep the submitted record's validity, eSocial id,
                                ' protocol and receipt while taking the new classification and
                                ' indicators from the payroll.
                                c.IniValid = s.IniValid
                                c.classTrib = folha.classTrib
                                c.indCoop = folha.indCoop
                                c.indConstr = folha.indConstr
                                c.indDesFolha = folha.indDesFolha
                                c.indOptRegEletron = folha.indOptRegEletron
                                c.cnpjEFR = folha.cnpjEFR

                                c.idESocial = s.idESocial
                                c.Protocolo = s.Protocolo
                                c.retornoProcessamento = s.retornoProcessamento
                                c.mensagemProcessamento = s.mensagemProcessamento
                                c.SituacaoEnvio = "Aguardando Envio"
                                c.idTipoRetorno = TipoRetorno.NAO_GERADO
                                c.numeroRecibo = s.numeroRecibo
                                c.IDOperacao = OperacaoEvento.ALTERACAO
                                S1000ReturnList.Add(c)
                            Else
                                ' Rejected records are re-emitted with payroll data but keep the
                                ' rejected status and their operation, so they stay visible as
                                ' rejected instead of becoming new inclusions.
                                If s.idTipoRetorno = TipoRetorno.REJEITADOS Then

                                    'Where idTipoRetorno = 2
                                    Dim c As New S1000Mapping
                                    c.CNPJ = folha.CNPJ
                                    c.IniValid = s.IniValid
                                    c.classTrib = folha.classTrib
                                    c.indCoop = folha.indCoop
                                    c.indConstr = folha.indConstr
                                    c.indDesFolha = folha.indDesFolha
                                    c.cnpjEFR = folha.cnpjEFR

                                    c.indOptRegEletron = folha.indOptRegEletron
                                    c.idESocial = s.idESocial
                                    c.Protocolo = s.Protocolo
                                    c.retornoProcessamento = s.retornoProcessamento
                                    c.mensagemProcessamento = s.mensagemProcessamento
                                    c.SituacaoEnvio = "Rejeitado"
                                    c.idTipoRetorno = TipoRetorno.REJEITADOS
                                    c.numeroRecibo = s.numeroRecibo
                                    c.IDOperacao = s.IDOperacao
                                    S1000ReturnList.Add(c)
                                Else
                                    ' Awaiting-processing records are carried forward with that
                                    ' status. Any other status reaching this branch adds no entry,
                                    ' such as a success with unchanged data or a not-generated
                                    ' record.
                                    If s.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                                        'Where idTipoRetorno = 3
                                        Dim c As New S1000Mapping
                                        c.CNPJ = folha.CNPJ
                                        c.IniValid = s.IniValid
                                        c.classTrib = folha.classTrib
                                        c.indCoop = folha.indCoop
                                        c.indConstr = folha.indConstr
                                        c.indDesFolha = folha.indDesFolha
                                        c.cnpjEFR = folha.cnpjEFR

                                        c.indOptRegEletron = folha.indOptRegEletron
                                        c.idESocial = s.idESocial
                                        c.Protocolo = s.Protocolo
                                        c.retornoProcessamento = s.retornoProcessamento
                                        c.mensagemProcessamento = s.mensagemProcessamento
                                        c.SituacaoEnvio = "Aguardando Processamento"
                                        c.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                                        c.numeroRecibo = s.numeroRecibo
                                        c.IDOperacao = s.IDOperacao
                                        S1000ReturnList.Add(c)
                                    End If
                                End If
                            End If

                        End If

                    End If


                Next

                ' Filtering happens only after the payroll loop. If it ran earlier, rejected
                ' records would not be found there, and their payroll counterparts would be
                ' re-included as new entries.
                S1000Retorno = S1000Retorno.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or
                                              x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList()

                ' Second pass: submitted records whose CNPJ has disappeared from the payroll.
                For Each s In S1000Retorno


                    ' A submitted record counts as still present when its CNPJ matches; IniValid
                    ' and the indicators are not compared here.
                    Dim identical = folhaList.Where(Function(x) x.CNPJ = s.CNPJ).Count()
                    If identical = 0 Then

                        ' A successful record whose operation is not already 4 gets an operation 4
                        ' entry pending send, built entirely from the submitted record since there
                        ' is no payroll data. Example: CNPJ B accepted with operation 1 and absent
                        ' from the payroll yields one entry for B with IDOperacao 4; if B's last
                        ' operation was already 4, nothing is added.
                        Dim isIncluir As Boolean? = s.idTipoRetorno = TipoRetorno.SUCESSO
                        Dim isInclusao As Boolean? = s.IDOperacao <> 4
                        If isIncluir And isInclusao Then
                            Dim c As New S1000Mapping
                            c.CNPJ = s.CNPJ
                            c.IniValid = s.IniValid
                            c.classTrib = s.classTrib
                            c.indCoop = s.indCoop
                            c.indConstr = s.indConstr
                            c.indDesFolha = s.indDesFolha
                            c.cnpjEFR = s.cnpjEFR
                            c.indOptRegEletron = s.indOptRegEletron

                            c.idESocial = s.idESocial
                            c.Protocolo = s.Protocolo
                            c.retornoProcessamento = s.retornoProcessamento
                            c.mensagemProcessamento = s.mensagemProcessamento
                            c.SituacaoEnvio = "Aguardando Envio"
                            c.idTipoRetorno = TipoRetorno.NAO_GERADO
                            c.numeroRecibo = s.numeroRecibo
                            c.IDOperacao = 4
                            S1000ReturnList.Add(c)
                        Else
                            ' A record still awaiting processing is carried forward as is, so it
                            ' remains tracked until its return arrives.
                            Dim isTec1 As Boolean? = s.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            If isTec1 Then
                                Dim c As New S1000Mapping
                                c.CNPJ = s.CNPJ
                                c.IniValid = s.IniValid
                                c.classTrib = s.classTrib
                                c.indCoop = s.indCoop
                                c.indConstr = s.indConstr
                                c.indDesFolha = s.indDesFolha
                                c.cnpjEFR = s.cnpjEFR
                                c.indOptRegEletron = s.indOptRegEletron

                                c.idESocial = s.idESocial
                                c.Protocolo = s.Protocolo
                                c.retornoProcessamento = s.retornoProcessamento
                                c.mensagemProcessamento = s.mensagemProcessamento
                                c.SituacaoEnvio = "Aguardando Processamento"
                                c.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                                c.numeroRecibo = s.numeroRecibo
                                c.IDOperacao = s.IDOperacao
                                S1000ReturnList.Add(c)
                            End If

                        End If

                    End If
                Next

            End If

            ' Result order: payroll-driven entries in payroll order, then second-pass entries in
            ' the order of the filtered submitted list.
            Return S1000ReturnList

        End Function

End Class
