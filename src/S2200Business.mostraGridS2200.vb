' Builds the S2200 rows for the grid by matching workers in the payroll list against records
' already reported to eSocial, and provides small database helpers on the S2200 table.
' mostraGridS2200 first walks listFolha and adds a row for each worker. A worker with no eSocial
' record gets a pending inclusion row; otherwise the row reflects the status of that worker's
' latest eSocial record. It then adds awaiting-processing rows for eSocial records whose worker is
' not in the payroll list. Each matched worker triggers one RetornaIDOperacao query. Every method
' catches exceptions, shows them in a message box and returns an empty or default value instead of
' throwing.
Imports System.Data.SqlClient
Imports BraleLioBase
Imports Dapper
Imports DevExpress.XtraGrid.Columns
Imports Stimulsoft.Report
Imports Stimulsoft.Report.CloudServices


Partial Public Class S2200Business

    ''' <summary>
    ''' Each payroll worker yields at most one row, and eSocial-only workers can add more. For
    ''' example, payroll holds workers 1 and 2, and eSocial holds worker 2 as SUCESSO and not
    ''' excluded. The result is a pending "Aguardando Envio" row for worker 1 and a "Concluído" row
    ''' for worker 2.
    ''' </summary>
    Public Function mostraGridS2200(listESocial As List(Of S2200Mapping), listFolha As List(Of S2200Mapping)) As List(Of Evento)
        Try
            Dim listEventos As New List(Of Evento)
            ' With nothing reported yet, every payroll worker gets a pending inclusion row with
            ' empty protocol, receipt and Id.
            If (listESocial.Count = 0) Then
                For Each item In listFolha

                    Dim evento As New Evento
                    evento.Nome = "S2200"
                    evento.Descricao = "Cadastramento Inicial do Vínculo e Admissão/Ingresso de Trabalhador"
                    evento.IniValid = ""
                    evento.Grupo = New Utils().GetGrupo(evento.Nome)
                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtAdmissao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                    evento.XSD = Utils.eventoXml(evento.Nome)
                    evento.Protocolo = ""
                    evento.XmlRetorno = ""
                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                    evento.SituacaoEnvio = "Aguardando Envio"
                    evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                    evento.NumeroRecibo = ""
                    ' Because Id is empty on rows not yet sent, this joined text of ID, CPF,
                    ' registration and name is what identifies the worker in the grid.
                    evento.Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.matricula & " - " & item.nmTrab
                    evento.Id = ""
                    listEventos.Add(evento)

                Next
            Else
                For Each item In listFolha
                    ' Matching is by IDTrabalhador only, and a count of zero means the worker has
                    ' never been reported.
                    Dim cont As Integer = listESocial.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count
                    If (cont = 0) Then
                        Dim evento As New Evento
                        evento.Nome = "S2200"
                        evento.Descricao = "Cadastramento Inicial do Vínculo e Admissão/Ingresso de Trabalhador"
                        evento.IniValid = ""
                        evento.Grupo = New Utils().GetGrupo(evento.Nome)
                        evento.Schema = "http://www.esocial.gov.br/schema/evt/evtAdmissao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                        evento.XSD = Utils.eventoXml(evento.Nome)
                        evento.Protocolo = ""
                        evento.XmlRetorno = ""
                        evento.IDOperacao = OperacaoEvento.INCLUSAO
                        evento.SituacaoEnvio = "Aguardando Envio"
                        evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                        evento.NumeroRecibo = ""
                        evento.Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.matricula & " - " & item.nmTrab
                        evento.Id = ""
                        listEventos.Add(evento)
                    Else

                        ' cont > 0 here, so this never yields Nothing. If several reported records
                        ' share one IDTrabalhador, the most recent one by dataHora is used.
                        Dim esocial As S2200Mapping = listESocial.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).OrderByDescending(Function(x) x.dataHora).FirstOrDefault
                        ' Overwrites IDOperacao with the value stored for this exact worker and
                        ' dataHora. The result is 0 when no row matches or the lookup fails.
                        esocial.IDOperacao = New S2200Business().RetornaIDOperacao(esocial.IDTrabalhador, esocial.dataHora)
                        Dim uf As Boolean? = (esocial.idTipoRetorno = TipoRetorno.SUCESSO)
                        Dim uf2 As Boolean? = esocial.excluido

                        ' When excluido is Nothing, the AndAlso result is Nothing, which If treats
                        ' as False, so the else branch runs. A successful record flagged as
                        ' excluded is handled like an unreported worker and gets a fresh pending
                        ' inclusion row.
                        If (uf AndAlso uf2) Then
                            Dim evento As New Evento
                            evento.Nome = "S2200"
                            evento.Descricao = "Cadastramento Inicial do Vínculo e Admissão/Ingresso de Trabalhador"
                            evento.IniValid = ""
                            evento.Grupo = New Utils().GetGrupo(evento.Nome)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtAdmissao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = ""
                            evento.XmlRetorno = ""
                            evento.IDOperacao = OperacaoEvento.INCLUSAO
                            evento.SituacaoEnvio = "Aguardando Envio"
                            evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                            evento.NumeroRecibo = ""
                            evento.Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.matricula & " - " & item.nmTrab
                            evento.Id = ""
                            listEventos.Add(evento)


                        Else
                            ' Here the row mirrors the stored record: protocol, processing
                            ' message, operation, receipt and Id. A status other than these three
                            ' adds no row for the worker.
                            If (esocial.idTipoRetorno = TipoRetorno.SUCESSO) Then

                                Dim evento As New Evento
                                evento.Nome = "S2200"
                                evento.Descricao = "Cadastramento Inicial do Vínculo e Admissão/Ingresso de Trabalhador"
                                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtAdmissao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                                evento.XSD = Utils.eventoXml(evento.Nome)
                                evento.Protocolo = esocial.Protocolo
                                evento.XmlRetorno = esocial.mensagemProcessamento
                                evento.IDOperacao = esocial.IDOperacao
                                evento.SituacaoEnvio = "Concluído"
                                evento.idTipoRetorno = TipoRetorno.SUCESSO
                                evento.NumeroRecibo = esocial.numeroRecibo
                                evento.Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.matricula & " - " & item.nmTrab
                                evento.Id = esocial.idEsocial
                                listEventos.Add(evento)

                            ElseIf (esocial.idTipoRetorno = TipoRetorno.REJEITADOS) Then
                                Dim evento As New Evento
                                evento.Nome = "S2200"
                                evento.Descricao = "Cadastramento Inicial do Vínculo e Admissão/Ingresso de Trabalhador"
                                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtAdmissao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                                evento.XSD = Utils.eventoXml(evento.Nome)
                                evento.Protocolo = esocial.Protocolo
                                evento.XmlRetorno = esocial.mensagemProcessamento
                                evento.IDOperacao = esocial.IDOperacao
                                evento.SituacaoEnvio = "Rejeitado"
                                evento.idTipoRetorno = TipoRetorno.REJEITADOS
                                evento.NumeroRecibo = esocial.numeroRecibo
                                evento.Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.matricula & " - " & item.nmTrab
                                evento.Id = esocial.idEsocial
                                listEventos.Add(evento)

                            ElseIf (esocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO) Then

                                Dim evento As New Evento
                                evento.Nome = "S2200"
                                ' Awaiting-processing rows carry a different description from the
                                ' other branches, and the same text is used in the eSocial-only
                                ' loop below.
                                evento.Descricao = "Registro Preliminar de Trabalhador"
                                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtAdmissao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                                evento.XSD = Utils.eventoXml(evento.Nome)
                                evento.Protocolo = esocial.Protocolo
                                evento.XmlRetorno = esocial.mensagemProcessamento
                                evento.IDOperacao = esocial.IDOperacao
                                evento.SituacaoEnvio = "Aguardando Processamento"
                                evento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                                evento.NumeroRecibo = esocial.numeroRecibo
                                evento.Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.matricula & " - " & item.nmTrab
                                evento.Id = esocial.idEsocial

                                listEventos.Add(evento)


                            End If
                        End If

                    End If

                Next

                ' The parameter is reassigned only locally. Only accepted or awaiting records are
                ' checked against payroll, so rejected records whose worker left the payroll list
                ' never appear.
                listESocial = listESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO OrElse x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList()

                For Each item In listESocial

                    ' Successful records absent from payroll are skipped, and only awaiting ones
                    ' add a row. Records are not grouped, so two awaiting records for the same
                    ' absent worker produce two rows.
                    Dim cont As Integer = listFolha.Where(Function(x) x.IDTrabalhador = item.IDTrabalhador).Count
                    If (cont = 0) Then
                        If (item.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO) Then

                            Dim evento As New Evento
                            evento.Nome = "S2200"
                            evento.Descricao = "Registro Preliminar de Trabalhador"
                            evento.Grupo = New Utils().GetGrupo(evento.Nome)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtAdmissao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = item.Protocolo
                            evento.XmlRetorno = item.mensagemProcessamento
                            evento.IDOperacao = item.IDOperacao
                            evento.SituacaoEnvio = "Aguardando Processamento"
                            evento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            evento.NumeroRecibo = item.numeroRecibo
                            evento.Observacao = item.IDTrabalhador & " - " & item.Cpf & " - " & item.matricula & " - " & item.nmTrab
                            evento.Id = item.IdESocial

                            listEventos.Add(evento)
                        End If
                    End If
                Next
            End If
            Return listEventos
        Catch ex As Exception
            ' Any failure, including one from the database lookups, discards the rows built so far
            ' and returns an empty list.
            MsgBox(ex.ToString)

            Return New List(Of Evento)
        End Try
    End Function

    ''' <summary>
    ''' Looks up the stored operation for one S2200 row keyed by worker and exact timestamp, so
    ''' DataHora must equal the stored value. It returns 0 when no row matches, and also when
    ''' several match, because SingleOrDefault then throws into the catch.
    ''' </summary>
    Public Function RetornaIDOperacao(IDTrabalhador As Integer, DataHora As DateTime) As Integer
        Try
            Using cn As SqlConnection = New Connection().bancoESocial
                Dim sql As String = "SELECT IDOperacao FROM S2200 WHERE IDTrabalhador = @IDTrabalhador AND dataHora = @dataHora"

                ' Dapper binds the anonymous object's properties to @IDTrabalhador and @dataHora
                ' by name.
                Dim IDOperacao = cn.Query(Of Integer)(sql, New With {.IDTrabalhador = IDTrabalhador, .dataHora = DataHora}).SingleOrDefault
                Return IDOperacao
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Deletes every S2200 row whose tpAmb is 2. It returns True only when at least one row was
    ''' removed, and False both when nothing matched and on error.
    ''' </summary>
    Public Function LimpaBase() As Boolean
        Try
            Using cn As SqlConnection = New Connection().bancoESocial
                Dim sql As String = "delete from S2200 where tpAmb = 2"

                Return cn.Execute(sql) <> 0
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the full S2200 row for an idEsocial, with columns mapped onto S2200Mapping by name.
    ''' It returns Nothing when there is no match, when several rows match, or when the query fails.
    ''' </summary>
    Public Function GetIdesocial(idEsocial As String) As S2200Mapping
        Try
            Using cn As SqlConnection = New Connection().bancoESocial
                Dim sql As String = "select * from s2200 where idEsocial = @idEsocial;"

                ' The anonymous type infers a property named idEsocial from the variable, which
                ' fills the @idEsocial parameter.
                Dim classe = cn.Query(Of S2200Mapping)(sql, New With {idEsocial}).SingleOrDefault
                Return classe
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
