' Builds the list of S1000 events a screen can act on by comparing payroll records with records
' already in the eSocial table, matched by CNPJ, and also reads or clears that table through
' Dapper. RETORNA_DADOSvs1_0 first calls ListESocialVs1_0 and ListFolhaVs1_0. It then walks the
' payroll records to queue inclusions, changes, rejected resends and pending items. A second pass
' over the eSocial records adds entries for CNPJs that payroll no longer has. The queries and the
' new validity start read shared state from [Shared]: TipoAmbiente, Ano and Mes.
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S1000Business
    ''' <summary>
    ''' Returns the S1000 rows whose idTipoRetorno is 1 in the current environment, oldest dataHora
    ''' first. On any error it shows a message box and returns Nothing rather than an empty list, so
    ''' callers must check for Nothing.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S1000Mapping)
        Try

            Using banco = New Connection().bancoESocial
                ' cnpjEFR and mensagemProcessamento are not selected, so those properties keep
                ' their default values in the returned objects.
                Dim map = "SELECT S.CNPJ, S.classTrib, S.indCoop, S.indConstr, s.indDesFolha, s.indOptRegEletron, S.iniValid, S.protocolo, " _
                & "S.retornoProcessamento, S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo, s.idOperacao" _
                & " FROM S1000 S" _
                & " WHERE S.idTipoRetorno = 1 and s.tpAmb = @tpAmb"

                map = map & " ORDER BY S.dataHora"

                ' The anonymous object binds @tpAmb. With buffered set to True, every row is read
                ' before the Using block closes the connection.
                Dim mapper = banco.Query(Of S1000Mapping)(map, New With {.tpAmb = [Shared].TipoAmbiente}, buffered:=True).ToList()
                Return mapper
            End Using

        Catch ex As Exception
            Call MsgBox("Erro ao carregar eventos pendentes!", 16)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Produces one entry per CNPJ that needs attention, each with a SituacaoEnvio text, an
    ''' idTipoRetorno and an IDOperacao. Entries driven by payroll come first, in payroll order,
    ''' followed by eSocial-only entries.
    ''' </summary>
    Public Function RETORNA_DADOSvs1_0() As List(Of S1000Mapping)
        Dim lista As New List(Of S1000Mapping)
        Dim listaesocial As List(Of S1000Mapping) = (New S1000Business).ListESocialVs1_0()

        Dim listafolha As List(Of S1000Mapping) = (New S1000Business).ListFolhaVs1_0()


        ' Validity start for new inclusions, as year, hyphen and zero-padded month. For example,
        ' Mes "7" becomes "07", giving Ano & "-07". PadLeft never truncates, so a longer Mes
        ' string is kept as it is.
        Dim IniValid As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0"c)

        ' With no eSocial records, every payroll record becomes an inclusion awaiting send, and
        ' the method returns early. The second pass would have nothing to process anyway.
        If listaesocial.Count = 0 Then
            For Each item In listafolha
                Dim novoeSocial As New S1000Mapping
                novoeSocial.CNPJ = item.CNPJ
                novoeSocial.IniValid = IniValid
                novoeSocial.classTrib = item.classTrib
                novoeSocial.indCoop = item.indCoop
                novoeSocial.indConstr = item.indConstr
                novoeSocial.indDesFolha = item.indDesFolha
                novoeSocial.indOptRegEletron = item.indOptRegEletron
                novoeSocial.cnpjEFR = item.cnpjEFR
                novoeSocial.idESocial = item.idESocial
                novoeSocial.Protocolo = item.Protocolo
                novoeSocial.retornoProcessamento = item.retornoProcessamento
                novoeSocial.mensagemProcessamento = item.mensagemProcessamento
                novoeSocial.SituacaoEnvio = "Aguardando Envio"
                novoeSocial.idTipoRetorno = TipoRetorno.NAO_GERADO
                novoeSocial.numeroRecibo = item.numeroRecibo
                novoeSocial.IDOperacao = OperacaoEvento.INCLUSAO

                lista.Add(novoeSocial)
            Next
            Return lista
        End If
        For Each itemfolha In listafolha
            ' Zero matches means this CNPJ has never been recorded on the eSocial side, so it is
            ' queued as an inclusion with the current period's IniValid.
            Dim countitens As Integer = listaesocial.Where(Function(x) x.CNPJ = itemfolha.CNPJ).Count

            If countitens = 0 Then

                Dim novoesocial As New S1000Mapping
                novoesocial.CNPJ = itemfolha.CNPJ
                novoesocial.IniValid = IniValid
                novoesocial.classTrib = itemfolha.classTrib
                novoesocial.indCoop = itemfolha.indCoop
                novoesocial.indConstr = itemfolha.indConstr
                novoesocial.indDesFolha = itemfolha.indDesFolha
                novoesocial.indOptRegEletron = itemfolha.indOptRegEletron
                novoesocial.cnpjEFR = itemfolha.cnpjEFR
                novoesocial.idESocial = itemfolha.idESocial
                novoesocial.Protocolo = itemfolha.Protocolo
                novoesocial.retornoProcessamento = itemfolha.retornoProcessamento
                novoesocial.mensagemProcessamento = itemfolha.mensagemProcessamento
                novoesocial.SituacaoEnvio = "Aguardando Envio"
                novoesocial.idTipoRetorno = TipoRetorno.NAO_GERADO
                novoesocial.numeroRecibo = itemfolha.numeroRecibo
                novoesocial.IDOperacao = OperacaoEvento.INCLUSAO


                lista.Add(novoesocial)
            Else
                ' SingleOrDefault throws if two eSocial records share this CNPJ. Because the count
                ' above is non-zero here, retorno is never Nothing.
                Dim retorno = listaesocial.Where(Function(x) x.CNPJ = itemfolha.CNPJ).SingleOrDefault

                ' Overwrites the loaded operation with a recomputed one, and every test below uses
                ' that value. The object is shared with listaesocial, but the second pass only
                ' handles CNPJs without a payroll match, and those are never recomputed.
                retorno.IDOperacao = New S1000Business().RetornaIDOperacao(retorno.CNPJ, retorno.IniValid, retorno.dataHora)

                ' An accepted record whose operation is 4 while payroll still has the CNPJ leads
                ' to a fresh inclusion starting at the current period. The value 4 is the same one
                ' the second pass assigns at the end.
                If retorno.idTipoRetorno = TipoRetorno.SUCESSO And retorno.IDOperacao = 4 Then
                    Dim novoesocial As New S1000Mapping
                    novoesocial.CNPJ = itemfolha.CNPJ
                    novoesocial.IniValid = IniValid
                    novoesocial.classTrib = itemfolha.classTrib
                    novoesocial.indCoop = itemfolha.indCoop
                    novoesocial.indConstr = itemfolha.indConstr
                    novoesocial.indDesFolha = itemfolha.indDesFolha
                    novoesocial.indOptRegEletron = itemfolha.indOptRegEletron
                    novoesocial.cnpjEFR = itemfolha.cnpjEFR
                    novoesocial.idESocial = itemfolha.idESocial
                    novoesocial.Protocolo = itemfolha.Protocolo
                    novoesocial.retornoProcessamento = itemfolha.retornoProcessamento
                    novoesocial.mensagemProcessamento = itemfolha.mensagemProcessamento
                    novoesocial.SituacaoEnvio = "Aguardando Envio"
                    novoesocial.idTipoRetorno = TipoRetorno.NAO_GERADO
                    novoesocial.numeroRecibo = itemfolha.numeroRecibo
                    novoesocial.IDOperacao = OperacaoEvento.INCLUSAO

                    lista.Add(novoesocial)
                ElseIf ((itemfolha.indOptRegEletron <> retorno.indOptRegEletron) Or
                (itemfolha.CNPJ <> retorno.CNPJ) Or
                (itemfolha.classTrib <> retorno.classTrib) Or
                (itemfolha.indCoop <> retorno.indCoop) Or
                (itemfolha.indConstr <> retorno.indConstr) Or
                (itemfolha.indDesFolha <> retorno.indDesFolha)) And
                (retorno.IDOperacao = "1" Or
                retorno.IDOperacao = "2") And
                retorno.idTipoRetorno = TipoRetorno.SUCESSO Then

                    ' Payroll fields differ from an accepted new or changed record, so a change
                    ' event is queued.
                    Dim novoesocial As New S1000Mapping
                    novoesocial.CNPJ = itemfolha.CNPJ
                    ' Unlike inclusions, a change keeps the IniValid, receipt and identifiers of
                    ' the accepted record and takes only the descriptive fields from payroll.
                    novoesocial.IniValid = retorno.IniValid
                    novoesocial.classTrib = itemfolha.classTrib
                    novoesocial.indCoop = itemfolha.indCoop
                    novoesocial.indConstr = itemfolha.indConstr
                    novoesocial.indDesFolha = itemfolha.indDesFolha
                    novoesocial.indOptRegEletron = itemfolha.indOptRegEletron
                    novoesocial.cnpjEFR = itemfolha.cnpjEFR
                    novoesocial.idESocial = retorno.idESocial
                    novoesocial.Protocolo = retorno.Protocolo
                    novoesocial.retornoProcessamento = retorno.retornoProcessamento
                    novoesocial.mensagemProcessamento = retorno.mensagemProcessamento
                    novoesocial.SituacaoEnvio = "Aguardando Envio"
                    novoesocial.idTipoRetorno = TipoRetorno.NAO_GERADO
                    novoesocial.numeroRecibo = retorno.numeroRecibo
                    novoesocial.IDOperacao = OperacaoEvento.ALTERACAO

                    lista.Add(novoesocial)

                Else
                    ' A rejected record is offered again with the current payroll fields. It keeps
                    ' the eSocial identifiers and its operation, and SituacaoEnvio shows
                    ' "Rejeitado" instead of awaiting send.
                    If retorno.idTipoRetorno = TipoRetorno.REJEITADOS Then
                        Dim novoesocial As New S1000Mapping
                        novoesocial.CNPJ = itemfolha.CNPJ
                        novoesocial.IniValid = retorno.IniValid
                        novoesocial.classTrib = itemfolha.classTrib
                        novoesocial.indCoop = itemfolha.indCoop
                        novoesocial.indConstr = itemfolha.indConstr
                        novoesocial.indDesFolha = itemfolha.indDesFolha
                        novoesocial.cnpjEFR = itemfolha.cnpjEFR
                        novoesocial.indOptRegEletron = itemfolha.indOptRegEletron
                        novoesocial.idESocial = retorno.idESocial
                        novoesocial.Protocolo = retorno.Protocolo
                        novoesocial.retornoProcessamento = retorno.retornoProcessamento
                        novoesocial.mensagemProcessamento = retorno.mensagemProcessamento
                        novoesocial.SituacaoEnvio = "Rejeitado"
                        novoesocial.idTipoRetorno = TipoRetorno.REJEITADOS
                        novoesocial.numeroRecibo = retorno.numeroRecibo
                        novoesocial.IDOperacao = retorno.IDOperacao

                        lista.Add(novoesocial)
                    Else
                        ' A record still awaiting processing is listed as such with its own
                        ' operation. An accepted record that matches payroll on every compared
                        ' field adds no entry. cnpjEFR is not compared, so a difference only there
                        ' also adds nothing.
                        If retorno.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            Dim novoesocial As New S1000Mapping
                            novoesocial.CNPJ = itemfolha.CNPJ
                            novoesocial.IniValid = retorno.IniValid
                            novoesocial.classTrib = itemfolha.classTrib
                            novoesocial.indCoop = itemfolha.indCoop
                            novoesocial.indConstr = itemfolha.indConstr
                            novoesocial.indDesFolha = itemfolha.indDesFolha
                            novoesocial.cnpjEFR = itemfolha.cnpjEFR
                            novoesocial.indOptRegEletron = itemfolha.indOptRegEletron
                            novoesocial.idESocial = retorno.idESocial
                            novoesocial.Protocolo = retorno.Protocolo
                            novoesocial.retornoProcessamento = retorno.retornoProcessamento
                            novoesocial.mensagemProcessamento = retorno.mensagemProcessamento
                            novoesocial.SituacaoEnvio = "Aguardando Processamento"
                            novoesocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            novoesocial.numeroRecibo = retorno.numeroRecibo
                            novoesocial.IDOperacao = retorno.IDOperacao

                            lista.Add(novoesocial)
                        End If
                    End If

                End If
            End If
        Next

        ' Only accepted or pending records go into the second pass. Rejected records whose CNPJ
        ' has left payroll produce no entry.
        listaesocial = listaesocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList

        For Each item In listaesocial
            Dim countitens As Integer = listafolha.Where(Function(x) x.CNPJ = item.CNPJ).Count

            ' Here the CNPJ exists on the eSocial side but not in payroll.
            If countitens = 0 Then

                ' For example, CNPJ A accepted with operation 1 and now absent from payroll gives
                ' an entry built from its own eSocial data, with IDOperacao 4 and "Aguardando
                ' Envio". If A already has operation 4, this branch is skipped, so the entry is
                ' not queued twice.
                If item.idTipoRetorno = TipoRetorno.SUCESSO And item.IDOperacao <> 4 Then
                    Dim novoesocial As New S1000Mapping
                    novoesocial.CNPJ = item.CNPJ
                    novoesocial.IniValid = item.IniValid
                    novoesocial.classTrib = item.classTrib
                    novoesocial.indCoop = item.indCoop
                    novoesocial.indConstr = item.indConstr
                    novoesocial.indDesFolha = item.indDesFolha
                    novoesocial.cnpjEFR = item.cnpjEFR
                    novoesocial.indOptRegEletron = item.indOptRegEletron
                    novoesocial.idESocial = item.idESocial
                    novoesocial.Protocolo = item.Protocolo
                    novoesocial.retornoProcessamento = item.retornoProcessamento
                    novoesocial.mensagemProcessamento = item.mensagemProcessamento
                    novoesocial.SituacaoEnvio = "Aguardando Envio"
                    novoesocial.idTipoRetorno = TipoRetorno.NAO_GERADO
                    novoesocial.numeroRecibo = item.numeroRecibo
                    novoesocial.IDOperacao = 4


                    lista.Add(novoesocial)
                Else
                    ' An accepted record that already has operation 4 falls through both tests and
                    ' adds nothing.
                    If item.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                        Dim novoesocial As New S1000Mapping
                        novoesocial.CNPJ = item.CNPJ
                        novoesocial.IniValid = item.IniValid
                        novoesocial.classTrib = item.classTrib
                        novoesocial.indCoop = item.indCoop
                        novoesocial.indConstr = item.indConstr
                        novoesocial.indDesFolha = item.indDesFolha
                        novoesocial.cnpjEFR = item.cnpjEFR
                        novoesocial.indOptRegEletron = item.indOptRegEletron
                        novoesocial.idESocial = item.idESocial
                        novoesocial.Protocolo = item.Protocolo
                        novoesocial.retornoProcessamento = item.retornoProcessamento
                        novoesocial.mensagemProcessamento = item.mensagemProcessamento
                        novoesocial.SituacaoEnvio = "Aguardando Processamento"
                        novoesocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                        novoesocial.numeroRecibo = item.numeroRecibo
                        novoesocial.IDOperacao = item.IDOperacao

                        lista.Add(novoesocial)
                    End If
                End If

            End If

        Next

        Return lista
    End Function

    ''' <summary>
    ''' Deletes every S1000 row with tpAmb 2, whatever [Shared].TipoAmbiente holds. Returns True
    ''' only when at least one row was removed. It returns False when nothing matched, or after
    ''' showing the full exception text on error.
    ''' </summary>
    Public Function LimpaBase() As Boolean
        Try
            Using banco = New Connection().bancoESocial
                Dim map = "delete from S1000 where tpAmb = 2"

                ' Execute returns the number of affected rows, and the Nothing argument is passed
                ' in the transaction position.
                Return banco.Execute(map,,, Nothing) <> 0
            End Using

        Catch ex As Exception
            Call MsgBox(ex.ToString)
            Return False
        End Try
    End Function


End Class
