' Builds the rows of the S2300 grid by reconciling payroll records with records already stored for
' this eSocial event, and offers two database helpers on the S2300 table. mostraGridS2300 walks
' the payroll list and matches each row to a stored record by worker id or by autonomous id. It
' turns each match result into an Evento whose send status reflects the stored record. While
' matching, it calls RetornaIDOperacao, which reads the operation code of the stored row through
' the bancoESocial connection by id and dataHora. LimpaBase works apart from the other two and
' deletes S2300 rows filtered on tpAmb. Each method catches its own exceptions, shows them in a
' message box and returns a neutral value instead of throwing.
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S2300Business

    ''' <summary>
    ''' Returns one Evento per payroll row that needs showing, plus stored rows still awaiting
    ''' processing that have no payroll row. Example: payroll holds worker 15 and autonomous 7, and
    ''' the stored records hold worker 15 with SUCESSO and no excluido flag plus autonomous 9 in
    ''' AGUARDANDO_PROCESSAMENTO. The result is worker 15 as Concluído, autonomous 7 as Aguardando
    ''' Envio and autonomous 9 as Aguardando Processamento, in that order.
    ''' </summary>
    Public Function mostraGridS2300(listESocial As List(Of S2300Mapping), listFolha As List(Of S2300Mapping)) As List(Of Evento)

        Try

            ' ev is reused across iterations, but every branch assigns a New Evento before filling
            ' it, so no two list entries share an instance.
            Dim ev As Evento
            Dim lista As New List(Of Evento)


            ' Caso não exista lançamento no eSocial faz a comparação abaixo
            If listESocial.Count = 0 Then


                ' With nothing stored yet, every payroll row becomes a new inclusion awaiting
                ' send, with empty protocol, receipt and Id because nothing has been transmitted
                ' for it.
                For Each dados In listFolha
                    ev = New Evento
                    ev.Nome = "S2300"
                    ev.Descricao = "Trabalhador Sem Vínculo de Emprego/Estatutário - Início"
                    ev.IniValid = ""
                    ev.Grupo = New Utils().GetGrupo(ev.Nome)
                    ev.Schema = "http://www.esocial.gov.br/schema/evt/evtTSVInicio/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                    ev.XSD = Utils.eventoXml(ev.Nome)
                    ev.Protocolo = ""
                    ev.XmlRetorno = ""
                    ev.IDOperacao = OperacaoEvento.INCLUSAO
                    ev.SituacaoEnvio = "Aguardando Envio"
                    ev.idTipoRetorno = TipoRetorno.NAO_GERADO
                    ev.NumeroRecibo = ""
                    ev.Observacao = "IDTrabalhador: " & dados.IDTrabalhador & " IDAutonomo: " & dados.IDAutonomo & " - " & dados.Cpf & " - " & dados.matricula & " - " & dados.nmTrab
                    ev.Id = ""
                    lista.Add(ev)
                Next
            Else

                ' Each payroll row is matched by exactly one key. The worker id is used only when
                ' the autonomous id text is empty, and vice versa. A row with both ids or with
                ' neither keeps contaQtdePesquisa at 0 and is offered as a new inclusion.
                For Each dados In listFolha

                    ' Seleciona o id do trabalhador ou Autonomo para verificar se existe lançamento.
                    Dim contaQtdePesquisa = 0

                    If Not String.IsNullOrEmpty(dados.IDTrabalhador.IntegerToString()) And String.IsNullOrEmpty(dados.IDAutonomo.IntegerToString()) Then
                        Dim pesquisa = From S2300Mapping In listESocial Where S2300Mapping.IDTrabalhador = dados.IDTrabalhador Select S2300Mapping
                        contaQtdePesquisa = pesquisa.Count
                    End If

                    If Not String.IsNullOrEmpty(dados.IDAutonomo.IntegerToString()) And String.IsNullOrEmpty(dados.IDTrabalhador.IntegerToString()) Then
                        Dim pesquisa = From S2300Mapping In listESocial Where S2300Mapping.IDAutonomo = dados.IDAutonomo Select S2300Mapping
                        contaQtdePesquisa = pesquisa.Count
                    End If

                    'Verifica se existe lançamento 
                    If contaQtdePesquisa = 0 Then

                        ' No stored record shares the key, so the payroll row is shown as a
                        ' pending inclusion, built the same way as in the empty-list case.
                        ev = New Evento
                        ev.Nome = "S2300"
                        ev.Descricao = "Trabalhador Sem Vínculo de Emprego/Estatutário - Início"
                        ev.IniValid = ""
                        ev.Grupo = New Utils().GetGrupo(ev.Nome)
                        ev.Schema = "http://www.esocial.gov.br/schema/evt/evtTSVInicio/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                        ev.XSD = Utils.eventoXml(ev.Nome)
                        ev.Protocolo = ""
                        ev.XmlRetorno = ""
                        ev.IDOperacao = OperacaoEvento.INCLUSAO
                        ev.SituacaoEnvio = "Aguardando Envio"
                        ev.idTipoRetorno = TipoRetorno.NAO_GERADO
                        ev.NumeroRecibo = ""
                        ev.Observacao = "IDTrabalhador: " & dados.IDTrabalhador & " IDAutonomo: " & dados.IDAutonomo & " - " & dados.Cpf & " - " & dados.matricula & " - " & dados.nmTrab
                        ev.Id = ""
                        lista.Add(ev)

                    Else


                        ' This placeholder is always replaced below, because reaching this branch
                        ' needs a positive count, which only one of the two key tests can produce.
                        Dim dadosESocial As New S2300Mapping

                        If Not String.IsNullOrEmpty(dados.IDTrabalhador.IntegerToString()) And String.IsNullOrEmpty(dados.IDAutonomo.IntegerToString()) Then

                            ' SingleOrDefault throws when the same worker id appears more than
                            ' once in the stored list, and the Catch then discards the whole grid
                            ' and returns an empty list.
                            dadosESocial = (From S2300Mapping In listESocial Where S2300Mapping.IDTrabalhador = dados.IDTrabalhador).SingleOrDefault
                            ' The operation code is read again from the database with the record's
                            ' own id and dataHora, then written back onto the stored record
                            ' object; the branches below read it through IDOperacao.Value.
                            dadosESocial.IDOperacao = New S2300Business().RetornaIDOperacao(dadosESocial.IDTrabalhador, Nothing, dadosESocial.dataHora)
                        End If

                        If Not String.IsNullOrEmpty(dados.IDAutonomo.IntegerToString()) And String.IsNullOrEmpty(dados.IDTrabalhador.IntegerToString()) Then

                            dadosESocial = (From S2300Mapping In listESocial Where S2300Mapping.IDAutonomo = dados.IDAutonomo).SingleOrDefault
                            dadosESocial.IDOperacao = New S2300Business().RetornaIDOperacao(Nothing, dadosESocial.IDAutonomo, dadosESocial.dataHora)

                        End If


                        'verifica se existe lançamento.
                        If (dadosESocial.IDTipoRetorno = TipoRetorno.SUCESSO AndAlso dadosESocial.excluido) OrElse (dadosESocial.IDTipoRetorno = TipoRetorno.SUCESSO AndAlso dadosESocial.excluido = 1) Then
                            ' A stored record that succeeded but has its excluido flag set counts
                            ' as no longer present, so the payroll row is offered again as a fresh
                            ' inclusion with no protocol, receipt or Id.
                            ev = New Evento
                            ev.Nome = "S2300"
                            ev.Descricao = "Trabalhador Sem Vínculo de Emprego/Estatutário - Início"
                            ev.IniValid = ""
                            ev.Grupo = New Utils().GetGrupo(ev.Nome)
                            ev.Schema = "http://www.esocial.gov.br/schema/evt/evtTSVInicio/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                            ev.XSD = Utils.eventoXml(ev.Nome)
                            ev.Protocolo = ""
                            ev.XmlRetorno = ""
                            ev.IDOperacao = OperacaoEvento.INCLUSAO
                            ev.SituacaoEnvio = "Aguardando Envio"
                            ev.idTipoRetorno = TipoRetorno.NAO_GERADO
                            ev.NumeroRecibo = ""
                            ev.Observacao = "IDTrabalhador: " & dados.IDTrabalhador & " IDAutonomo: " & dados.IDAutonomo & " - " & dados.Cpf & " - " & dados.matricula & " - " & dados.nmTrab
                            ev.Id = ""
                            lista.Add(ev)

                        Else

                            ' Otherwise the stored status decides the row. SUCESSO, REJEITADOS and
                            ' AGUARDANDO_PROCESSAMENTO each copy the protocol, processing message,
                            ' receipt, operation and eSocial Id. Any other return type adds no row
                            ' for this payroll entry.
                            If dadosESocial.IDTipoRetorno = TipoRetorno.SUCESSO Then
                                Dim cConcluido As New Evento
                                cConcluido.Nome = "S2300"
                                cConcluido.Descricao = "Trabalhador Sem Vínculo de Emprego/Estatutário - Início"
                                cConcluido.Grupo = New Utils().GetGrupo(cConcluido.Nome)
                                cConcluido.Schema = "http://www.esocial.gov.br/schema/evt/evtTSVInicio/" & Utils.RetornaVersaoXSD(Utils.eventoXml(cConcluido.Nome), [Shared].VersaoEsocial)
                                cConcluido.XSD = Utils.eventoXml(cConcluido.Nome)
                                cConcluido.Protocolo = dadosESocial.Protocolo
                                cConcluido.XmlRetorno = dadosESocial.mensagemProcessamento
                                ' This is the value just read by RetornaIDOperacao, which is 0
                                ' when no database row matched.
                                cConcluido.IDOperacao = dadosESocial.IDOperacao.Value
                                cConcluido.SituacaoEnvio = "Concluído"
                                cConcluido.idTipoRetorno = TipoRetorno.SUCESSO
                                cConcluido.NumeroRecibo = dadosESocial.numeroRecibo
                                cConcluido.Observacao = "IDTrabalhador: " & dados.IDTrabalhador & " IDAutonomo: " & dados.IDAutonomo & " - " & dados.Cpf & " - " & dados.matricula & " - " & dados.nmTrab
                                cConcluido.Id = dadosESocial.IdESocial
                                lista.Add(cConcluido)

                            Else

                                If dadosESocial.IDTipoRetorno = TipoRetorno.REJEITADOS Then

                                    Dim cErroEnvio As New Evento
                                    cErroEnvio.Nome = "S2300"
                                    cErroEnvio.Descricao = "Trabalhador Sem Vínculo de Emprego/Estatutário - Início"
                                    cErroEnvio.Grupo = New Utils().GetGrupo(cErroEnvio.Nome)
                                    cErroEnvio.Schema = "http://www.esocial.gov.br/schema/evt/evtTSVInicio/" & Utils.RetornaVersaoXSD(Utils.eventoXml(cErroEnvio.Nome), [Shared].VersaoEsocial)
                                    cErroEnvio.XSD = Utils.eventoXml(cErroEnvio.Nome)
                                    cErroEnvio.Protocolo = dadosESocial.Protocolo
                                    cErroEnvio.XmlRetorno = dadosESocial.mensagemProcessamento
                                    cErroEnvio.IDOperacao = dadosESocial.IDOperacao.Value
                                    cErroEnvio.SituacaoEnvio = "Rejeitado"
                                    cErroEnvio.idTipoRetorno = TipoRetorno.REJEITADOS
                                    cErroEnvio.NumeroRecibo = dadosESocial.numeroRecibo
                                    cErroEnvio.Observacao = "IDTrabalhador: " & dados.IDTrabalhador & " IDAutonomo: " & dados.IDAutonomo & " - " & dados.Cpf & " - " & dados.matricula & " - " & dados.nmTrab
                                    cErroEnvio.Id = dadosESocial.IdESocial
                                    lista.Add(cErroEnvio)

                                Else

                                    If dadosESocial.IDTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then

                                        Dim cAguardandoProcessamento As New Evento
                                        cAguardandoProcessamento.Nome = "S2300"
                                        cAguardandoProcessamento.Descricao = "Trabalhador Sem Vínculo de Emprego/Estatutário - Início"
                                        cAguardandoProcessamento.Grupo = New Utils().GetGrupo(cAguardandoProcessamento.Nome)
                                        cAguardandoProcessamento.Schema = "http://www.esocial.gov.br/schema/evt/evtTSVInicio/" & Utils.RetornaVersaoXSD(Utils.eventoXml(cAguardandoProcessamento.Nome), [Shared].VersaoEsocial)
                                        cAguardandoProcessamento.XSD = Utils.eventoXml(cAguardandoProcessamento.Nome)
                                        cAguardandoProcessamento.Protocolo = dadosESocial.Protocolo
                                        cAguardandoProcessamento.XmlRetorno = dadosESocial.mensagemProcessamento
                                        cAguardandoProcessamento.IDOperacao = dadosESocial.IDOperacao.Value
                                        cAguardandoProcessamento.SituacaoEnvio = "Aguardando Processamento"
                                        cAguardandoProcessamento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                                        cAguardandoProcessamento.NumeroRecibo = dadosESocial.numeroRecibo
                                        cAguardandoProcessamento.Observacao = "IDTrabalhador: " & dados.IDTrabalhador & " IDAutonomo: " & dados.IDAutonomo & " - " & dados.Cpf & " - " & dados.matricula & " - " & dados.nmTrab
                                        cAguardandoProcessamento.Id = dadosESocial.IdESocial
                                        lista.Add(cAguardandoProcessamento)

                                    End If

                                End If

                            End If

                        End If

                    End If

                Next

                ' The second pass keeps only successful or awaiting-processing stored records. The
                ' reassignment replaces the local parameter only, so the caller's list is
                ' unchanged.
                listESocial = (From s2300Mapping In listESocial
                               Where s2300Mapping.IDTipoRetorno = TipoRetorno.SUCESSO OrElse
                                   s2300Mapping.IDTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList()

                For Each dado In listESocial
                    Dim n = 0

                    ' Same single-key rule as the first loop; a stored record with both ids or
                    ' with neither keeps n at 0.
                    If Not String.IsNullOrEmpty(dado.IDTrabalhador.IntegerToString()) And String.IsNullOrEmpty(dado.IDAutonomo.IntegerToString()) Then
                        n = (From s2300Mapping In listFolha
                             Where s2300Mapping.IDTrabalhador = dado.IDTrabalhador).Count
                    End If

                    If Not String.IsNullOrEmpty(dado.IDAutonomo.IntegerToString()) And String.IsNullOrEmpty(dado.IDTrabalhador.IntegerToString()) Then
                        n = (From s2300Mapping In listFolha
                             Where s2300Mapping.IDAutonomo = dado.IDAutonomo).Count
                    End If

                    ' Only stored records with no payroll counterpart reach this point, and only
                    ' those awaiting processing are shown. Successful ones without a payroll row
                    ' are left out of the grid.
                    If n = 0 Then
                        If dado.IDTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then

                            Dim cAguardandoProcessamento As New Evento
                            cAguardandoProcessamento.Nome = "S2300"
                            cAguardandoProcessamento.Descricao = "Trabalhador Sem Vínculo de Emprego/Estatutário - Início"
                            cAguardandoProcessamento.Grupo = New Utils().GetGrupo(cAguardandoProcessamento.Nome)
                            cAguardandoProcessamento.Schema = "http://www.esocial.gov.br/schema/evt/evtTSVInicio/" & Utils.RetornaVersaoXSD(Utils.eventoXml(cAguardandoProcessamento.Nome), [Shared].VersaoEsocial)
                            cAguardandoProcessamento.XSD = Utils.eventoXml(cAguardandoProcessamento.Nome)
                            cAguardandoProcessamento.Protocolo = dado.Protocolo
                            cAguardandoProcessamento.XmlRetorno = dado.mensagemProcessamento
                            ' This pass does not call RetornaIDOperacao, so it uses whatever
                            ' IDOperacao the stored record already carried when the caller passed
                            ' it in.
                            cAguardandoProcessamento.IDOperacao = dado.IDOperacao.Value
                            cAguardandoProcessamento.SituacaoEnvio = "Aguardando Processamento"
                            cAguardandoProcessamento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            cAguardandoProcessamento.NumeroRecibo = dado.numeroRecibo
                            cAguardandoProcessamento.Observacao = "IDTrabalhador: " & dado.IDTrabalhador & " IDAutonomo: " & dado.IDAutonomo & " - " & dado.Cpf & " - " & dado.matricula & " - " & dado.nmTrab
                            cAguardandoProcessamento.Id = dado.IdESocial
                            lista.Add(cAguardandoProcessamento)
                        End If

                    End If
                Next

            End If

            ' Order of the result: payroll-driven rows in payroll order, then the extra awaiting
            ' rows in stored-list order.
            Return lista

        Catch ex As Exception

            ' Any failure, including a duplicate key in SingleOrDefault, shows the exception text
            ' and returns an empty list, so rows built before the error are lost.
            MsgBox(ex.ToString)
            Return New List(Of Evento)

        End Try

    End Function

    ''' <summary>
    ''' Reads IDOperacao from the S2300 table for one person at one exact dataHora. The worker id
    ''' takes precedence: when its text is non-empty, the autonomous id is ignored. Returns 0 when
    ''' neither id is given, when no row matches, or on error.
    ''' </summary>
    Public Function RetornaIDOperacao(IDTrabalhador As Integer?, IDAutonomo As Integer?, DataHora As Date) As Integer


        Try

            ' The Using block disposes the connection on every exit from it, including the early
            ' returns and exceptions.
            Using conn = New Connection().bancoESocial

                If Not String.IsNullOrEmpty(IDTrabalhador.IntegerToString()) Then

                    Dim sSQL As String = "SELECT IDOperacao FROM S2300 WHERE IDTrabalhador = @IDTrabalhador AND dataHora = @dataHora"

                    ' Values go to Dapper as parameters of an anonymous object rather than into
                    ' the SQL text. SingleOrDefault yields 0 for no row and throws for more than
                    ' one, which the Catch turns into 0 after a message box.
                    Dim it = conn.Query(Of Integer)(sSQL, New With {
                                                    .IDTrabalhador = IDTrabalhador,
                                                    .dataHora = DataHora
                                                    }).SingleOrDefault()

                    Return it

                End If


                If Not String.IsNullOrEmpty(IDAutonomo.IntegerToString()) Then

                    Dim sSQL As String = "SELECT IDOperacao FROM S2300 WHERE IDAutonomo = @IDAutonomo AND dataHora = @dataHora"

                    Dim ia = conn.Query(Of Integer)(sSQL, New With {
                                                    .IDAutonomo = IDAutonomo,
                                                    .dataHora = DataHora
                                                    }).SingleOrDefault()

                    Return ia

                End If

            End Using

        Catch ex As Exception

            MsgBox(ex.ToString)
            Return 0

        End Try

        ' Reached only when the text of both ids is empty.
        Return 0

    End Function

    ''' <summary>
    ''' Deletes every S2300 row whose tpAmb column is 2 and reports whether at least one row was
    ''' removed. False means either that nothing matched or that the delete failed.
    ''' </summary>
    Public Function LimpaBase() As Boolean

        Try

            Using conn = New Connection().bancoESocial

                Dim sSQL As String = "delete from S2300 where tpAmb = 2"

                ' Execute returns the affected row count, so 3 deleted rows gives True and 0 gives
                ' False.
                Dim ia = conn.Execute(sSQL) <> 0

                Return ia

            End Using

        Catch ex As Exception

            MsgBox(ex.ToString)
            Return False

        End Try

    End Function

End Class
