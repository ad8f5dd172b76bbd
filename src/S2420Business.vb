' Generates and tracks the eSocial S2420 event (its description in the code is the end of a
' public-entity benefit), using stored event rows from the bancoESocial connection and payroll
' rows from the banco connection. ListFolha, ListESocial and S2410Business.ListESocial supply the
' lists that mostraGridS2420 turns into grid rows and RETORNA_DADOS turns into S2420Mapping
' objects to generate. DeserializeXML rebuilds a mapping from the sent event and its receipt,
' stores it through Insert and logs it, and UpdateEventoProcessado records later processing
' results. The month, environment, versions and user come from the shared Shared settings. Every
' method but Get and GetElement catches its own exceptions, shows a message box and returns False,
' Nothing, an empty list or -1.
Imports System.Xml.Linq
Imports System.Xml
Imports System.Text.RegularExpressions
Imports Dapper


''' <summary>
''' Holds no fields. Each method opens its own connection through Connection and disposes of it at
''' End Using, so instances are cheap, and RETORNA_DADOS creates new ones just to call the list
''' methods.
''' </summary>
Public Class S2420Business
    ''' <summary>
    ''' Builds one S2420Mapping from constant values and runs no query. indRetif 1 with an empty
    ''' nrRecibo is the shape of an original event. An exception lands in the empty Catch, and the
    ''' function then returns Nothing by default.
    ''' </summary>
    Public Function [Get]() As List(Of S2420Mapping)
        Try
            Using conn = New Connection().banco
                Dim sql = ""
                Dim list = New List(Of S2420Mapping)
                Dim evt As New S2420Mapping
                evt.indRetif = 1
                ' = 1 Original,  = 2 Retificação
                evt.nrRecibo = ""
                evt.tpAmb = 2
                evt.procEmi = 1 '1 = Aplicativo desenvolvido/adaptado pela empresa para este leiaute 
                evt.verProc = [Shared].VersaoAplicativoEsocial
                evt.tpInsc = 1
                evt.nrInsc = "11222333"
                evt.Cpf = "11111111111"
                evt.nrBeneficio = "123654789"
                evt.dtTermBeneficio = "2020-01-01"
                evt.mtvTermino = "01"
                evt.cnpjOrgaoSuc = "11222333000144"
                evt.novoCPF = "22222222222"

                list.Add(evt)

                Return list
            End Using
        Catch ex As Exception

        End Try
    End Function


    Public Function Insert(s2420 As S2420Mapping, idTipoRetorno As Integer) As Boolean
        Try
            Using conn = New Connection().bancoESocial
                Dim sql = "INSERT INTO S2420" &
                          "( " &
                          "idESocial, " &
                          "protocolo, " &
                          "retornoProcessamento, " &
                          "mensagemProcessamento, " &
                          "dataHora, " &
                          "usuario, " &
                          "maquina, " &
                          "IDTipoRetorno, " &
                          "IDOperacao, " &
                          "numeroRecibo, " &
                          "Cpf, " &
                          "nrBeneficio, " &
                          "dtTermBeneficio, " &
                          "mtvTermino, " &
                          "cnpjOrgaoSuc, " &
                          "novoCPF, " &
                          "IDTrabalhador, " &
                          "tpAmb, " &
                          "verProc, " &
                          "versaoEsocial, " &
                          "excluido, " &
                          "nmBeneficiario, " &
                          "nrRecibo, " &
                          "tpInsc, " &
                          "nrInsc, " &
                          "indRetif, " &
                          "procEmi" &
                          ") " &
                          "VALUES " &
                          "( " &
                          "@idESocial, " &
                          "@protocolo, " &
                          "@retornoProcessamento, " &
                          "@mensagemProcessamento, " &
                          "@dataHora, " &
                          "@usuario, " &
                          "@maquina, " &
                          idTipoRetorno & ", " &
                          "@IDOperacao, " &
                          "@numeroRecibo, " &
                          "@Cpf, " &
                          "@nrBeneficio, " &
                          "@dtTermBeneficio, " &
                          "@mtvTermino, " &
                          "@cnpjOrgaoSuc, " &
                          "@novoCPF, " &
                          "@IDTrabalhador, " &
                          "@tpAmb, " &
                          "@verProc, " &
                          "@versaoEsocial, " &
                          "0, " &
                          "@nmBeneficiario, " &
                          "@nrRecibo, " &
                          "@tpInsc, " &
                          "@nrInsc, " &
                          "@indRetif, " &
                          "@procEmi" &
                          ")"
                ' Execute returns the number of affected rows, so a one-row insert gives 1 and the
                ' function returns True.
                Return conn.Execute(sql, s2420) <> 0
            End Using
        Catch ex As Exception
            ' The full exception text is shown. DeserializeXML skips its log entry when this
            ' method returns False.
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using conn = New Connection().bancoESocial
                If retornoProcessamento = True Then
                    conn.Execute("UPDATE S2420 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial", New With {Key retornoProcessamento, Key mensagemProcessamento, Key idTipoRetorno, Key numeroRecibo, Key IdESocial})
                    Return True

                Else
                    conn.Execute("UPDATE S2420 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial", New With {Key retornoProcessamento, Key mensagemProcessamento, Key idTipoRetorno, Key IdESocial})
                    Return True

                End If

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the latest stored row for each (IDTrabalhador, nrBeneficio) pair in the current
    ''' environment. The inner query takes MAX(datahora) per pair, and the join keeps the rows whose
    ''' dataHora equals that maximum. Example: for worker 7 and benefit A with rows at 10:00 and
    ''' 11:00, only the 11:00 row comes back. If two rows of one pair share the latest dataHora,
    ''' both come back, and the SingleOrDefault lookups in mostraGridS2420 and RETORNA_DADOS then
    ''' throw into their Catch.
    ''' </summary>
    Public Function ListESocial() As List(Of S2420Mapping)
        Try
            Using conn = New Connection().bancoESocial
                Dim sql = "SELECT S2420.* FROM S2420 " &
                          "INNER JOIN( " &
                          "SELECT S2420.IDTrabalhador, S2420.nrBeneficio, MAX ( datahora) AS datahora FROM S2420 " &
                          "WHERE tpAmb = "
                ' TipoAmbiente is appended to the SQL as text rather than bound as a parameter, so
                ' it must render as the bare value held in the tpAmb column.
                sql &= [Shared].TipoAmbiente
                sql += " GROUP BY IDTrabalhador, S2420.nrBeneficio) AS tb1 ON S2420.IDTrabalhador = tb1.IDTrabalhador AND S2420.dataHora = tb1.datahora AND tb1.nrBeneficio = S2420.nrBeneficio"

                ' Dapper maps the S2420.* columns onto S2420Mapping properties by name. Columns
                ' with no matching property are ignored.
                Dim list = conn.Query(Of S2420Mapping)(sql).ToList
                Return list
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' Nothing, not an empty list, signals the error. A caller that then calls Count or
            ' Where on the result throws.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads this month's candidates for the event from the payroll database, using Shared.Ano and
    ''' Shared.Mes. Each row holds the worker ID, CPF, name, benefit number, AFPAI07.DTDEMISSAO as
    ''' dtTermBeneficio and CessacaoBeneficio as mtvTermino. The aliases give the S2420Mapping
    ''' property names that Dapper fills. A worker with several benefits, or with several matching
    ''' AFPAI07 rows in the month, yields several rows.
    ''' </summary>
    Public Function ListFolha() As List(Of S2420Mapping)
        Try
            Using conn = New Connection().banco
                ' The CASE pads a one-character CessacaoBeneficio with a leading zero, so 1
                ' becomes '01' and 12 stays '12'. The WHERE tests on AFPAI07 columns drop any row
                ' that the LEFT JOIN left without an AFPAI07 match. In effect, only people with an
                ' AFPAI07 row in that month come back, and that row must have a non-null
                ' DTDEMISSAO, NaoGerarEsocial = 0, a TIPMOVTO in the listed set, and a benefit row
                ' whose DELETADO is NULL.
                Dim sql = "SELECT AFPAI09.ID AS IDTrabalhador, " &
                          "AFPAI09.CPF AS cpf, " &
                          "AFPAI09.NOME AS nmBeneficiario, " &
                          "TrabalhadorBeneficioPrevidenciario.NumeroBeneficio AS nrBeneficio, " &
                          "AFPAI07.DTDEMISSAO as dtTermBeneficio, " &
                          " CASE WHEN LEN(TrabalhadorBeneficioPrevidenciario.CessacaoBeneficio) = 1 THEN '0' + cast(TrabalhadorBeneficioPrevidenciario.CessacaoBeneficio as nvarchar) " &
                          "ELSE cast( TrabalhadorBeneficioPrevidenciario.CessacaoBeneficio AS nvarchar ) END AS mtvTermino  " &
                          "FROM AFPAI09 " &
                          "LEFT JOIN AFPAI07 ON AFPAI09.CODEMP = AFPAI07.CODEMP AND AFPAI09.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI09.CHAPA = AFPAI07.chapa " &
                          "INNER JOIN TrabalhadorBeneficioPrevidenciario ON AFPAI09.CODEMP = TrabalhadorBeneficioPrevidenciario.CODEMP AND AFPAI09.CODFIRMA = TrabalhadorBeneficioPrevidenciario.CODFIRMA AND TrabalhadorBeneficioPrevidenciario.CHAPA = AFPAI09.CHAPA " &
                          "WHERE AFPAI07.ano = @ano AND AFPAI07.mes = @mes AND TrabalhadorBeneficioPrevidenciario.DELETADO IS NULL AND AFPAI07.TIPMOVTO IN( 6, 7, 9, 17, 18, 19, 21, 23, 24) AND AFPAI07.DTDEMISSAO is not null  and AFPAI07.NaoGerarEsocial = 0"
                ' Ano and Mes are bound as @ano and @mes through the explicit member names of the
                ' anonymous type.
                Dim list = conn.Query(Of S2420Mapping)(sql, New With {Key .ano = [Shared].Ano, Key .mes = [Shared].Mes}).ToList
                Return list
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the grid rows for this event. Pass one proposes new sends for payroll rows whose
    ''' S2410 was accepted (idTipoRetorno 1), is not excluido and carries the same CPF and benefit
    ''' number. Pass two lists stored events rejected (2) or still awaiting processing (3). Pass one
    ''' acts only when there is no stored event or its state is 1, and pass two only on 2 or 3, so a
    ''' payroll row gets rows from at most one pass.
    ''' </summary>
    Public Function mostraGridS2420(listESocial As List(Of S2420Mapping), listFolha As List(Of S2420Mapping), listEsocialPrimario As List(Of S2410Mapping)) As List(Of Evento)
        Try
            Dim listEvento As New List(Of Evento)

            Dim mes = [Shared].Ano & "-" & [Shared].Mes & "-01"


            ' Without at least one accepted S2410 row, the method returns an empty list at once.
            ' This also skips pass two, which does not itself look at S2410.
            If listEsocialPrimario.Count = 0 OrElse listEsocialPrimario.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO).Count = 0 Then
                Return listEvento

            End If

            ' Pass one. Each payroll row is matched to the stored events and to the S2410 rows by
            ' the pair IDTrabalhador and nrBeneficio.
            For Each s2420Folha In listFolha

                'QUANDO NÃO TEM NA BASE DE DADOS PRINCIPAL
                If listESocial.Count = 0 Then
                    ' SingleOrDefault gives Nothing when no S2410 row has the pair, and throws
                    ' when more than one does. A throw ends in the Catch, which returns an empty
                    ' grid.
                    Dim s2410 = listEsocialPrimario.Where(Function(x) x.IDTrabalhador = s2420Folha.IDTrabalhador AndAlso x.nrBeneficio = s2420Folha.nrBeneficio).SingleOrDefault
                    'VERIFICA SE ACHOU REGISTRO DA S2420 DA FOLHA, E VERIFICA SE TEM REGISTRO DE S2410
                    If Not IsNothing(s2410) Then
                        'OU NÃO É UM EVENTO EXCLUIDO
                        If (If(s2410.idTipoRetorno = TipoRetorno.SUCESSO, True, False)) AndAlso (s2410.excluido = False) Then

                            ' validaCampos is a 0/1 flag. The lookup already matched nrBeneficio,
                            ' so only the CPF comparison can leave it at 0. VB's string = treats
                            ' Nothing and an empty string as equal.
                            Dim validaCampos As Integer = New Integer
                            validaCampos = 0

                            If s2420Folha.Cpf = s2410.Cpf And s2420Folha.nrBeneficio = s2410.nrBeneficio Then
                                validaCampos = 1
                            End If

                            If validaCampos = 1 Then

                                ' A proposed inclusion has no Id, protocol or receipt yet. The
                                ' grid tells it apart by idTipoRetorno NAO_GERADO and the
                                ' SituacaoEnvio text.
                                Dim evt As New Evento
                                evt.Nome = "S2420"
                                evt.Descricao = "Cadastro de Benefício - Entes Públicos - Término"
                                evt.IniValid = ""
                                evt.Grupo = New Utils().GetGrupo(evt.Nome)
                                ' Schema is the evtCdBenTerm namespace followed by the version
                                ' that Utils.RetornaVersaoXSD returns for Utils.eventoXml's value
                                ' and Shared.VersaoEsocial. XSD holds that same eventoXml value.
                                evt.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenTerm/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evt.Nome), [Shared].VersaoEsocial)
                                evt.XSD = Utils.eventoXml(evt.Nome)
                                evt.Protocolo = ""
                                evt.XmlRetorno = ""
                                evt.IDOperacao = OperacaoEvento.INCLUSAO ' 1-inclusão,2-alteração 3-exclusão
                                evt.SituacaoEnvio = "Aguardando Envio"
                                evt.idTipoRetorno = TipoRetorno.NAO_GERADO ' 1-Processado com sucesso,2-Rejeitado,3-Aguardando Processamento,4-Aguardando Envio
                                evt.NumeroRecibo = ""
                                ' Observacao joins the worker ID, CPF, name and benefit number
                                ' with " - ". For example, worker 42 with benefit 9 gives "42 -
                                ' <cpf> - <name> - 9".
                                evt.Observacao = "" & s2420Folha.IDTrabalhador & " - " & s2420Folha.Cpf & " - " & s2420Folha.nmBeneficiario & " - " & s2420Folha.nrBeneficio
                                evt.Id = ""
                                listEvento.Add(evt)

                            End If
                        End If
                    End If

                    'QUANDO TEM NA BASE DE DADOS PRINCIPAL
                Else
                    'SE NÃO ACHOU REGISTRO DA S2420 DA FOLHA, MONTA PARA SER INCLUIDO
                    If listESocial.Where(Function(x) x.IDTrabalhador = s2420Folha.IDTrabalhador AndAlso x.nrBeneficio = s2420Folha.nrBeneficio).Count = 0 Then

                        Dim count = listESocial.Where(Function(x) x.IDTrabalhador = s2420Folha.IDTrabalhador AndAlso x.nrBeneficio = s2420Folha.nrBeneficio).Count
                        ' This branch covers a payroll pair that has no stored event while other
                        ' pairs do. It applies the same S2410 test as the empty-store branch
                        ' above.
                        Dim s2410 = listEsocialPrimario.Where(Function(x) x.IDTrabalhador = s2420Folha.IDTrabalhador AndAlso x.nrBeneficio = s2420Folha.nrBeneficio).SingleOrDefault

                        'VERIFICA SE ACHOU REGISTRO DA S2420 DA FOLHA, E VERIFICA SE TEM REGISTRO DE S2410
                        If Not IsNothing(s2410) Then
                            'OU NÃO É UM EVENTO EXCLUIDO
                            If (If(s2410.idTipoRetorno = TipoRetorno.SUCESSO, True, False)) AndAlso (s2410.excluido = False) Then

                                Dim validaCampos As Integer = New Integer
                                validaCampos = 0

                                If s2420Folha.Cpf = s2410.Cpf And s2420Folha.nrBeneficio = s2410.nrBeneficio Then
                                    validaCampos = 1
                                End If

                                If validaCampos = 1 Then

                                    Dim evt As New Evento
                                    evt.Nome = "S2420"
                                    evt.Descricao = "Cadastro de Benefício - Entes Públicos - Término"
                                    evt.IniValid = ""
                                    evt.Grupo = New Utils().GetGrupo(evt.Nome)
                                    evt.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenTerm/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evt.Nome), [Shared].VersaoEsocial)
                                    evt.XSD = Utils.eventoXml(evt.Nome)
                                    evt.Protocolo = ""
                                    evt.XmlRetorno = ""
                                    evt.IDOperacao = OperacaoEvento.INCLUSAO ' 1-inclusão,2-alteração 3-exclusão
                                    evt.SituacaoEnvio = "Aguardando Envio"
                                    evt.idTipoRetorno = TipoRetorno.NAO_GERADO ' 1-Processado com sucesso,2-Rejeitado,3-Aguardando Processamento,4-Aguardando Envio
                                    evt.NumeroRecibo = ""
                                    evt.Observacao = "" & s2420Folha.IDTrabalhador & " - " & s2420Folha.Cpf & " - " & s2420Folha.nmBeneficiario & " - " & s2420Folha.nrBeneficio
                                    evt.Id = ""
                                    listEvento.Add(evt)

                                End If
                            End If
                        End If

                    Else
                        ' The pair has at least one stored event here, so SingleOrDefault finds
                        ' it. It throws only if ListESocial returned two rows for the pair.
                        Dim s2420 = listESocial.Where(Function(x) x.IDTrabalhador = s2420Folha.IDTrabalhador AndAlso x.nrBeneficio = s2420Folha.nrBeneficio).SingleOrDefault

                        If Not IsNothing(s2420) Then

                            'SE FOR UM EVENTO INCLUSÃO
                            If (If(s2420.idTipoRetorno = TipoRetorno.SUCESSO, True, False)) AndAlso (s2420.excluido = False) Then

                                Dim validaCampos As Integer = New Integer
                                validaCampos = 0

                                If s2420Folha.Cpf = s2420.Cpf And s2420Folha.nrBeneficio = s2420.nrBeneficio And s2420.excluido = True Then
                                    validaCampos = 1
                                End If

                                If validaCampos = 1 Then

                                    Dim evt As New Evento
                                    evt.Nome = "S2420"
                                    evt.Descricao = "Cadastro de Benefício - Entes Públicos - Término"
                                    evt.IniValid = ""
                                    evt.Grupo = New Utils().GetGrupo(evt.Nome)
                                    evt.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenTerm/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evt.Nome), [Shared].VersaoEsocial)
                                    evt.XSD = Utils.eventoXml(evt.Nome)
                                    evt.Protocolo = ""
                                    evt.XmlRetorno = ""
                                    evt.IDOperacao = OperacaoEvento.ALTERACAO ' 1-inclusão,2-alteração 3-exclusão
                                    evt.SituacaoEnvio = "Alterarção"
                                    evt.idTipoRetorno = TipoRetorno.NAO_GERADO ' 1-Processado com sucesso,2-Rejeitado,3-Aguardando Processamento,4-Aguardando Envio
                                    evt.NumeroRecibo = ""
                                    evt.Observacao = "" & s2420Folha.IDTrabalhador & " - " & s2420Folha.Cpf & " - " & s2420Folha.nmBeneficiario & " - " & s2420Folha.nrBeneficio
                                    evt.Id = ""
                                    listEvento.Add(evt)

                                End If
                                'SE FOR EVENTO EXCLUIDO
                            ElseIf (If(s2420.idTipoRetorno = TipoRetorno.SUCESSO, True, False)) AndAlso (s2420.excluido = True) Then

                                Dim s2410 = listEsocialPrimario.Where(Function(x) x.IDTrabalhador = s2420Folha.IDTrabalhador AndAlso x.nrBeneficio = s2420Folha.nrBeneficio).SingleOrDefault

                                'VERIFICA SE ACHOU REGISTRO DA S2420 DA FOLHA, E VERIFICA SE TEM REGISTRO DE S2410
                                If Not IsNothing(s2410) Then
                                    'OU NÃO É UM EVENTO EXCLUIDO
                                    If (If(s2410.idTipoRetorno = TipoRetorno.SUCESSO, True, False)) AndAlso (s2410.excluido = False) Then

                                        Dim validaCampos As Integer = New Integer
                                        validaCampos = 0

                                        If s2420Folha.Cpf = s2410.Cpf And s2420Folha.nrBeneficio = s2410.nrBeneficio Then
                                            validaCampos = 1
                                        End If

                                        If validaCampos = 1 Then

                                            Dim evt As New Evento
                                            evt.Nome = "S2420"
                                            evt.Descricao = "Cadastro de Benefício - Entes Públicos - Término"
                                            evt.IniValid = ""
                                            evt.Grupo = New Utils().GetGrupo(evt.Nome)
                                            evt.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenTerm/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evt.Nome), [Shared].VersaoEsocial)
                                            evt.XSD = Utils.eventoXml(evt.Nome)
                                            evt.Protocolo = ""
                                            evt.XmlRetorno = ""
                                            evt.IDOperacao = OperacaoEvento.ALTERACAO ' 1-inclusão,2-alteração 3-exclusão
                                            evt.SituacaoEnvio = "Alterarção"
                                            evt.idTipoRetorno = TipoRetorno.NAO_GERADO ' 1-Processado com sucesso,2-Rejeitado,3-Aguardando Processamento,4-Aguardando Envio
                                            evt.NumeroRecibo = ""
                                            evt.Observacao = "" & s2420Folha.IDTrabalhador & " - " & s2420Folha.Cpf & " - " & s2420Folha.nmBeneficiario & " - " & s2420Folha.nrBeneficio
                                            evt.Id = ""
                                            listEvento.Add(evt)

                                        End If
                                    End If
                                End If

                            End If

                        End If


                    End If
                End If
            Next

            ' Pass two runs over the same payroll rows and lists stored events that still need
            ' attention, without consulting S2410.
            For Each s2420Folha In listFolha

                'VERIFICAÇÃO DA S2410 DE ANALISE, VERIFICA SE TEM S2410 MODIFICADO PARA AGUADRDAR ALTERAÇÃO
                Dim s2420 = listESocial.Where(Function(x) x.IDTrabalhador = s2420Folha.IDTrabalhador AndAlso x.nrBeneficio = s2420Folha.nrBeneficio).SingleOrDefault

                If Not IsNothing(s2420) Then

                    'SE FOR UM EVENTO INCLUSÃO
                    If (If(s2420.idTipoRetorno = TipoRetorno.REJEITADOS, True, False)) Then
                        Dim evt As New Evento
                        evt.Nome = "S2420"
                        evt.Descricao = "Cadastro de Benefício - Entes Públicos - Término"
                        evt.IniValid = ""
                        evt.Grupo = New Utils().GetGrupo(evt.Nome)
                        evt.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenTerm/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evt.Nome), [Shared].VersaoEsocial)
                        evt.XSD = Utils.eventoXml(evt.Nome)
                        evt.Protocolo = s2420.Protocolo
                        evt.XmlRetorno = s2420.mensagemProcessamento
                        evt.IDOperacao = s2420.IDOperacao
                        evt.SituacaoEnvio = "Rejeitado"
                        evt.idTipoRetorno = TipoRetorno.REJEITADOS ' 1-Processado com sucesso,2-Rejeitado,3-Aguardando Processamento,4-Aguardando Envio
                        evt.NumeroRecibo = s2420.numeroRecibo
                        evt.Observacao = "" & s2420Folha.IDTrabalhador & " - " & s2420Folha.Cpf & " - " & s2420Folha.nmBeneficiario & " - " & s2420Folha.nrBeneficio
                        evt.Id = s2420.IdESocial
                        listEvento.Add(evt)
                    ElseIf (If(s2420.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO, True, False)) Then
                        Dim evt As New Evento
                        evt.Nome = "S2420"
                        evt.Descricao = "Cadastro de Benefício - Entes Públicos - Término"
                        evt.IniValid = ""
                        evt.Grupo = New Utils().GetGrupo(evt.Nome)
                        evt.Schema = "http://www.esocial.gov.br/schema/evt/evtCdBenTerm/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evt.Nome), [Shared].VersaoEsocial)
                        evt.XSD = Utils.eventoXml(evt.Nome)
                        evt.Protocolo = s2420.Protocolo
                        evt.XmlRetorno = s2420.mensagemProcessamento
                        evt.IDOperacao = s2420.IDOperacao
                        evt.SituacaoEnvio = "Aguardando Processamento"
                        evt.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO ' 1-Processado com sucesso,2-Rejeitado,3-Aguardando Processamento,4-Aguardando Envio
                        evt.NumeroRecibo = s2420.numeroRecibo
                        evt.Observacao = "" & s2420Folha.IDTrabalhador & " - " & s2420Folha.Cpf & " - " & s2420Folha.nmBeneficiario & " - " & s2420Folha.nrBeneficio
                        evt.Id = s2420.IdESocial
                        listEvento.Add(evt)

                    End If

                End If
            Next

            Return listEvento

        Catch ex As Exception
            ' On any exception, the message is shown and an empty grid is returned, which is the
            ' same result as having nothing to show.
            MsgBox(ex.ToString)
            Dim list = New List(Of Evento)
            Return list
        End Try

    End Function

    ''' <summary>
    ''' Builds the S2420Mapping objects for the events to generate. Without listaNumeroRecibo, it
    ''' follows the grid's selection: first-time inclusions for payroll pairs whose S2410 is
    ''' accepted, new inclusions for accepted events flagged excluido, and fresh inclusions for
    ''' rejected ones. With listaNumeroRecibo, it builds one retification (indRetif 2) per listed
    ''' stored event, with nrRecibo set to that event's receipt. In every case, field values come
    ''' from the current payroll row, not from the stored event.
    ''' </summary>
    Public Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2420Mapping)
        Try
            Dim listEnviaEvento As New List(Of S2420Mapping)

            ' The three lists are fetched first: stored S2420 events, this month's payroll rows
            ' and stored S2410 events. A fetch that fails returns Nothing after its own message.
            ' Once that list is used it throws, and this method then shows a second message and
            ' returns Nothing.
            Dim listESocial = (New S2420Business().ListESocial())
            Dim listFolha = (New S2420Business().ListFolha())
            Dim listEsocialPrimario = (New S2410Business().ListESocial)
            Dim mes = [Shared].Ano & "-" & [Shared].Mes & "-01"

            If IsNothing(listaNumeroRecibo) Then

                ' This is the same gate as in mostraGridS2420. With no accepted S2410 row, the
                ' result is an empty list, and rejected events are not rebuilt either.
                If Not listEsocialPrimario.Count = 0 AndAlso listEsocialPrimario.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO).Count >= 1 Then

                    For Each s2420Folha In listFolha

                        'QUANDO NÃO TEM NA BASE DE DADOS PRINCIPAL
                        If listESocial.Count = 0 Then
                            ' The selection matches the grid's empty-store branch, so the rows
                            ' chosen here are those the grid showed as Aguardando Envio.
                            Dim s2410 = listEsocialPrimario.Where(Function(x) x.IDTrabalhador = s2420Folha.IDTrabalhador AndAlso x.nrBeneficio = s2420Folha.nrBeneficio).SingleOrDefault
                            'VERIFICA SE ACHOU REGISTRO DA S2420 DA FOLHA, E VERIFICA SE TEM REGISTRO DE S2410
                            If Not IsNothing(s2410) Then
                                'OU NÃO É UM EVENTO EXCLUIDO
                                If (If(s2410.idTipoRetorno = TipoRetorno.SUCESSO, True, False)) AndAlso (s2410.excluido = False) Then

                                    Dim validaCampos As Integer = New Integer
                                    validaCampos = 0

                                    If s2420Folha.Cpf = s2410.Cpf And s2420Folha.nrBeneficio = s2410.nrBeneficio Then
                                        validaCampos = 1
                                    End If

                                    If validaCampos = 1 Then

                                        ' A first-time original event: IDOperacao INCLUSAO,
                                        ' indRetif 1 and no nrRecibo. dataHora is the local time
                                        ' as yyyy-MM-dd HH:mm:ss. In that form, text order matches
                                        ' time order, so ListESocial's MAX(datahora) picks the
                                        ' newest row.
                                        Dim evt As New S2420Mapping
                                        evt.IDOperacao = OperacaoEvento.INCLUSAO
                                        evt.indRetif = 1
                                        evt.nrRecibo = Nothing
                                        evt.tpAmb = [Shared].TipoAmbiente
                                        evt.procEmi = 1
                                        evt.verProc = [Shared].VersaoAplicativoEsocial
                                        evt.versaoEsocial = [Shared].VersaoEsocial
                                        evt.Usuario = [Shared].UsuarioBanco
                                        evt.Maquina = Environment.MachineName
                                        evt.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")

                                        evt.tpInsc = 1
                                        ' nrInsc takes characters 1 to 8 of the employer CNPJ (Mid
                                        ' is 1-based). A 14-digit CNPJ gives its 8-digit root, and
                                        ' a shorter string is returned whole.
                                        evt.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                                        evt.Cpf = s2420Folha.Cpf
                                        evt.IDTrabalhador = s2420Folha.IDTrabalhador
                                        evt.nmBeneficiario = s2420Folha.nmBeneficiario
                                        evt.nrBeneficio = s2420Folha.nrBeneficio

                                        evt.Cpf = s2420Folha.Cpf
                                        evt.nrBeneficio = s2420Folha.nrBeneficio
                                        evt.dtTermBeneficio = s2420Folha.dtTermBeneficio
                                        evt.mtvTermino = s2420Folha.mtvTermino

                                        ' novoCPF is copied only when the payroll row has one and
                                        ' mtvTermino is exactly the text "10". Otherwise it stays
                                        ' Nothing.
                                        If String.IsNullOrEmpty(s2420Folha.novoCPF) = False And evt.mtvTermino = "10" Then
                                            evt.novoCPF = s2420Folha.novoCPF
                                        End If

                                        listEnviaEvento.Add(evt)

                                    End If
                                End If
                            End If

                            'QUANDO TEM NA BASE DE DADOS PRINCIPAL
                        Else
                            'SE NÃO ACHOU REGISTRO DA S2420 DA FOLHA, MONTA PARA SER INCLUIDO
                            If listESocial.Where(Function(x) x.IDTrabalhador = s2420Folha.IDTrabalhador AndAlso x.nrBeneficio = s2420Folha.nrBeneficio).Count = 0 Then

                                Dim count = listESocial.Where(Function(x) x.IDTrabalhador = s2420Folha.IDTrabalhador AndAlso x.nrBeneficio = s2420Folha.nrBeneficio).Count
                                ' Same S2410 test as the empty-store branch, for a pair that has
                                ' no stored event while other pairs do.
                                Dim s2410 = listEsocialPrimario.Where(Function(x) x.IDTrabalhador = s2420Folha.IDTrabalhador AndAlso x.nrBeneficio = s2420Folha.nrBeneficio).SingleOrDefault

                                'VERIFICA SE ACHOU REGISTRO DA S2420 DA FOLHA, E VERIFICA SE TEM REGISTRO DE S2410
                                If Not IsNothing(s2410) Then
                                    'OU NÃO É UM EVENTO EXCLUIDO
                                    If (If(s2410.idTipoRetorno = TipoRetorno.SUCESSO, True, False)) AndAlso (s2410.excluido = False) Then

                                        Dim validaCampos As Integer = New Integer
                                        validaCampos = 0

                                        If s2420Folha.Cpf = s2410.Cpf And s2420Folha.nrBeneficio = s2410.nrBeneficio Then
                                            validaCampos = 1
                                        End If

                                        If validaCampos = 1 Then

                                            Dim evt As New S2420Mapping
                                            evt.IDOperacao = OperacaoEvento.INCLUSAO
                                            evt.indRetif = 1
                                            evt.nrRecibo = Nothing
                                            evt.tpAmb = [Shared].TipoAmbiente
                                            evt.procEmi = 1
                                            evt.verProc = [Shared].VersaoAplicativoEsocial
                                            evt.versaoEsocial = [Shared].VersaoEsocial
                                            evt.Usuario = [Shared].UsuarioBanco
                                            evt.Maquina = Environment.MachineName
                                            evt.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")

                                            evt.tpInsc = 1
                                            evt.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                                            evt.Cpf = s2420Folha.Cpf
                                            evt.IDTrabalhador = s2420Folha.IDTrabalhador
                                            evt.nmBeneficiario = s2420Folha.nmBeneficiario
                                            evt.nrBeneficio = s2420Folha.nrBeneficio

                                            evt.Cpf = s2420Folha.Cpf
                                            evt.nrBeneficio = s2420Folha.nrBeneficio
                                            evt.dtTermBeneficio = s2420Folha.dtTermBeneficio
                                            evt.mtvTermino = s2420Folha.mtvTermino

                                            If String.IsNullOrEmpty(s2420Folha.novoCPF) = False And evt.mtvTermino = "10" Then
                                                evt.novoCPF = s2420Folha.novoCPF
                                            End If

                                            listEnviaEvento.Add(evt)

                                        End If
                                    End If
                                End If

                            Else
                                Dim s2420 = listESocial.Where(Function(x) x.IDTrabalhador = s2420Folha.IDTrabalhador AndAlso x.nrBeneficio = s2420Folha.nrBeneficio).SingleOrDefault

                                If Not IsNothing(s2420) Then

                                    ' An accepted event that is not excluded needs nothing. An accepted, excluded one is
                                    ' rebuilt only while its S2410 is accepted and not excluded, the grid's rule.
                                    'SE FOR EVENTO EXCLUIDO
                                    If (If(s2420.idTipoRetorno = TipoRetorno.SUCESSO, True, False)) AndAlso (s2420.excluido = True) Then

                                        Dim s2410 = listEsocialPrimario.Where(Function(x) x.IDTrabalhador = s2420Folha.IDTrabalhador AndAlso x.nrBeneficio = s2420Folha.nrBeneficio).SingleOrDefault

                                        'VERIFICA SE ACHOU REGISTRO DA S2420 DA FOLHA, E VERIFICA SE TEM REGISTRO DE S2410
                                        If Not IsNothing(s2410) Then
                                            'OU NÃO É UM EVENTO EXCLUIDO
                                            If (If(s2410.idTipoRetorno = TipoRetorno.SUCESSO, True, False)) AndAlso (s2410.excluido = False) Then

                                                Dim validaCampos As Integer = New Integer
                                                validaCampos = 0

                                                If s2420Folha.Cpf = s2410.Cpf And s2420Folha.nrBeneficio = s2410.nrBeneficio Then
                                                    validaCampos = 1
                                                End If

                                                If validaCampos = 1 Then

                                                    ' The rebuilt event is a new original (indRetif 1,
                                                    ' no nrRecibo), not a retification pointing at the
                                                    ' excluded event's receipt.
                                                    Dim evt As New S2420Mapping
                                                    evt.IDOperacao = OperacaoEvento.INCLUSAO
                                                    evt.indRetif = 1
                                                    evt.nrRecibo = Nothing
                                                    evt.tpAmb = [Shared].TipoAmbiente
                                                    evt.procEmi = 1
                                                    evt.verProc = [Shared].VersaoAplicativoEsocial
                                                    evt.versaoEsocial = [Shared].VersaoEsocial
                                                    evt.Usuario = [Shared].UsuarioBanco
                                                    evt.Maquina = Environment.MachineName
                                                    evt.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")

                                                    evt.tpInsc = 1
                                                    evt.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                                                    evt.Cpf = s2420Folha.Cpf
                                                    evt.IDTrabalhador = s2420Folha.IDTrabalhador
                                                    evt.nmBeneficiario = s2420Folha.nmBeneficiario
                                                    evt.nrBeneficio = s2420Folha.nrBeneficio

                                                    evt.Cpf = s2420Folha.Cpf
                                                    evt.nrBeneficio = s2420Folha.nrBeneficio
                                                    evt.dtTermBeneficio = s2420Folha.dtTermBeneficio
                                                    evt.mtvTermino = s2420Folha.mtvTermino

                                                    If String.IsNullOrEmpty(s2420Folha.novoCPF) = False And evt.mtvTermino = "10" Then
                                                        evt.novoCPF = s2420Folha.novoCPF
                                                    End If

                                                    listEnviaEvento.Add(evt)

                                                End If
                                            End If
                                        End If

                                    End If

                                End If

                            End If
                        End If
                    Next

                    ' Rejected stored events (state 2) are rebuilt as new original events from
                    ' current payroll data. Rows awaiting processing (state 3) are not rebuilt
                    ' here, although the grid lists them.
                    For Each s2420Folha In listFolha

                        'VERIFICAÇÃO DA S2410 DE ANALISE, VERIFICA SE TEM S2410 MODIFICADO PARA AGUADRDAR ALTERAÇÃO
                        Dim s2420 = listESocial.Where(Function(x) x.IDTrabalhador = s2420Folha.IDTrabalhador AndAlso x.nrBeneficio = s2420Folha.nrBeneficio).SingleOrDefault

                        If Not IsNothing(s2420) Then

                            'SE FOR UM EVENTO INCLUSÃO
                            If (If(s2420.idTipoRetorno = TipoRetorno.REJEITADOS, True, False)) Then
                                ' Built exactly like a first-time inclusion. The rejected event's
                                ' IdESocial, protocol and receipt are not carried over.
                                Dim evt As New S2420Mapping
                                evt.IDOperacao = OperacaoEvento.INCLUSAO
                                evt.indRetif = 1
                                evt.nrRecibo = Nothing
                                evt.tpAmb = [Shared].TipoAmbiente
                                evt.procEmi = 1
                                evt.verProc = [Shared].VersaoAplicativoEsocial
                                evt.versaoEsocial = [Shared].VersaoEsocial
                                evt.Usuario = [Shared].UsuarioBanco
                                evt.Maquina = Environment.MachineName

                                evt.tpInsc = 1
                                evt.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                                evt.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")


                                evt.Cpf = s2420Folha.Cpf
                                evt.IDTrabalhador = s2420Folha.IDTrabalhador
                                evt.nmBeneficiario = s2420Folha.nmBeneficiario
                                evt.nrBeneficio = s2420Folha.nrBeneficio

                                evt.Cpf = s2420Folha.Cpf
                                evt.nrBeneficio = s2420Folha.nrBeneficio
                                evt.dtTermBeneficio = s2420Folha.dtTermBeneficio
                                evt.mtvTermino = s2420Folha.mtvTermino

                                If String.IsNullOrEmpty(s2420Folha.novoCPF) = False And evt.mtvTermino = "10" Then
                                    evt.novoCPF = s2420Folha.novoCPF
                                End If

                                listEnviaEvento.Add(evt)
                            End If
                        End If
                    Next
                End If

            Else

                ' Each entry names one stored event by IdESocial. Its receipt becomes the nrRecibo
                ' of a retification, while the data are re-read from the payroll row of the same
                ' pair.
                For Each numeroRecibo In listaNumeroRecibo

                    ' SingleOrDefault returns Nothing when no latest stored row has this
                    ' IdESocial. The lookup below then reads s2420.IDTrabalhador on Nothing and
                    ' throws as soon as listFolha has a row, so the method returns Nothing.
                    Dim s2420 = listESocial.Where(Function(x) x.IdESocial = numeroRecibo.IdESocial).SingleOrDefault
                    ' The payroll match uses IDTrabalhador and nrBeneficio, the same keys as the
                    ' other lookups.
                    Dim s2420Folha = listFolha.Where(Function(x) x.IDTrabalhador = s2420.IDTrabalhador AndAlso x.nrBeneficio = s2420.nrBeneficio).SingleOrDefault

                    ' A listed event whose pair is absent from this month's payroll is skipped
                    ' without a message, so the result can be shorter than listaNumeroRecibo.
                    If Not IsNothing(s2420Folha) Then
                        Dim evt As New S2420Mapping
                        ' IDOperacao stays INCLUSAO for a retification too. Only indRetif 2 and
                        ' nrRecibo mark it as one.
                        evt.IDOperacao = OperacaoEvento.INCLUSAO
                        evt.indRetif = 2
                        evt.nrRecibo = s2420.numeroRecibo
                        evt.tpAmb = [Shared].TipoAmbiente
                        evt.procEmi = 1
                        evt.verProc = [Shared].VersaoAplicativoEsocial
                        evt.versaoEsocial = [Shared].VersaoEsocial
                        evt.Usuario = [Shared].UsuarioBanco
                        evt.Maquina = Environment.MachineName

                        evt.tpInsc = 1
                        evt.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)
                        evt.dataHora = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")

                        evt.Cpf = s2420Folha.Cpf
                        evt.IDTrabalhador = s2420Folha.IDTrabalhador
                        evt.nmBeneficiario = s2420Folha.nmBeneficiario
                        evt.nrBeneficio = s2420Folha.nrBeneficio

                        evt.Cpf = s2420Folha.Cpf
                        evt.nrBeneficio = s2420Folha.nrBeneficio
                        evt.dtTermBeneficio = s2420Folha.dtTermBeneficio
                        evt.mtvTermino = s2420Folha.mtvTermino

                        If String.IsNullOrEmpty(s2420Folha.novoCPF) = False And evt.mtvTermino = "10" Then
                            evt.novoCPF = s2420Folha.novoCPF
                        End If

                        listEnviaEvento.Add(evt)
                    End If

                Next
            End If

            Return listEnviaEvento
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes s2420.Protocolo into the logXml row whose id equals s2420.IdESocial, leaving the
    ''' S2420 table untouched. Returns True once the statement runs, whether or not a log row
    ''' matched, and False after showing the message on an exception.
    ''' </summary>
    Public Function UpdateEventoAceito(s2420 As S2420Mapping) As Boolean
        Try
            Using conn = New Connection().bancoESocial
                conn.Execute("UPDATE logXml SET protocolo = @protocolo WHERE  id = @idESocial", s2420)
            End Using
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Picks the latest row per IDTrabalhador only, across all of that worker's benefits, and keeps
    ''' it only when idTipoRetorno is 1 and excluido &lt;&gt; 1. Filtering after the pick matters:
    ''' if a worker's newest row is rejected, none of that worker's rows is returned, not even an
    ''' older accepted one. A NULL excluido fails the &lt;&gt; 1 test in SQL and is dropped as well.
    ''' Rows are ordered by dataHora.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S2420Mapping)
        Try
            Using conn = New Connection().bancoESocial
                Dim sql = "SELECT S2420.* FROM S2420 " &
                          "INNER JOIN( " &
                          "SELECT S2420.IDTrabalhador, MAX ( datahora) AS datahora FROM S2420 " &
                          "WHERE tpAmb = "
                sql &= [Shared].TipoAmbiente
                sql += " GROUP BY IDTrabalhador ) AS tb1 ON S2420.IDTrabalhador = tb1.IDTrabalhador AND S2420.dataHora = tb1.datahora WHERE S2420.idTipoRetorno = 1 AND S2420.excluido <> 1 ORDER BY S2420.dataHora"

                Dim list = conn.Query(Of S2420Mapping)(sql).ToList
                Return list
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes every S2420 row stored with tpAmb 2, whatever Shared.TipoAmbiente holds. Returns
    ''' True when at least one row was deleted, and False when none matched or on an exception.
    ''' </summary>
    Public Function LimpaBase() As Boolean
        Try
            Using conn = New Connection().bancoESocial
                Dim sql = "delete from S2420 where tpAmb = 2"
                Return conn.Execute(sql) <> 0
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns a document holding an evento element (the sent event) and a recibo element (the
    ''' processing return) into an S2420Mapping. It stores the mapping with Insert when its
    ''' IdESocial is new and logs both XML texts. Each part's eSocial element is read into its own
    ''' DataSet, where element names become tables and attributes and simple child elements become
    ''' columns. Returns the item whether or not it was inserted, and Nothing after a message on any
    ''' exception.
    ''' </summary>
    Public Function DeserializeXML(ByVal xml As String) As S2420Mapping
        Try
            Dim XmlDocument = XDocument.Parse(xml)
            ' GetElement matches on local name only, so namespaces on evento or eSocial do not
            ' matter. A missing element gives Nothing, and the ToString call then throws into the
            ' Catch.
            Dim evento As XElement = GetElement(XmlDocument, "evento")
            Dim xmlEvento As String = evento.ToString
            Dim XmlDocument2 = XDocument.Parse(xmlEvento)
            Dim eSocial As XElement = GetElement(XmlDocument2, "eSocial")
            Dim myXML As String = eSocial.ToString
            ' Re-parsing makes eSocial the root, so ds holds only the event's tables, kept apart
            ' from the receipt's tables, which are read into ds1 below.
            Dim doc = XDocument.Parse(myXML)

            Dim ds As New DataSet
            ds.ReadXml(doc.CreateReader)


            ' recibo is searched for in the whole outer document, not inside evento.
            Dim retorno As XElement = GetElement(XmlDocument, "recibo")
            Dim Receipt As String = retorno.ToString
            Dim XmlDocument3 = XDocument.Parse(Receipt)
            Dim eSocial1 As XElement = GetElement(XmlDocument3, "eSocial")
            Dim ReceiptXML As String = eSocial1.ToString
            Dim doc1 = XDocument.Parse(ReceiptXML)

            Dim ds1 As New DataSet()
            ds1.ReadXml(doc1.CreateReader)

            Dim item = New S2420Mapping

            item.Usuario = [Shared].UsuarioBanco
            item.Maquina = Environment.MachineName

            ' Each loop keeps the value from the last row, so a single recepcao row gives dataHora
            ' from dhRecepcao as text and Protocolo from protocoloEnvioLote. A return without a
            ' recepcao table leaves R as Nothing, and R.Rows throws.
            Dim R = ds1.Tables("recepcao")
            For Each dr As DataRow In R.Rows
                Dim dhRecepcao = dr("dhRecepcao").ToString
                item.dataHora = dhRecepcao
            Next

            Dim R0 = ds1.Tables("recepcao")
            For Each dr As DataRow In R0.Rows
                Dim protocolo = dr("protocoloEnvioLote").ToString
                item.Protocolo = protocolo
            Next


            ' The recibo table is optional. When it is absent, numeroRecibo stays unset and the
            ' event is classed as rejected below.
            Dim R1 = ds1.Tables("recibo")
            If Not IsNothing(R1) Then
                For Each dr As DataRow In R1.Rows
                    Dim numeroRecibo = dr("nrRecibo").ToString
                    item.numeroRecibo = numeroRecibo
                Next
            End If

            ' A receipt number marks the event as accepted (1). Without it the event is stored as
            ' rejected (2) and no message is kept.
            If Not String.IsNullOrEmpty(item.numeroRecibo) Then
                item.idTipoRetorno = TipoRetorno.SUCESSO
                item.mensagemProcessamento = ReceiptXML
            Else
                item.idTipoRetorno = TipoRetorno.REJEITADOS
            End If

            ' Every deserialized event is stored as a not-excluded inclusion with
            ' retornoProcessamento True, whatever indRetif the XML carries.
            item.excluido = False
            item.IDOperacao = OperacaoEvento.INCLUSAO
            item.retornoProcessamento = True

            ' id is an attribute of evtCdBenTerm, which ReadXml turns into a column. It becomes
            ' IdESocial, the key that Insert stores and VerificaRegitroS2420 counts.
            Dim table = ds.Tables("evtCdBenTerm")
            For Each dr As DataRow In table.Rows
                Dim id = dr("id").ToString
                item.IdESocial = id
            Next

            Dim R2 = ds.Tables("ideEvento")
            For Each dr As DataRow In R2.Rows
                Dim indRetif = dr("indRetif").ToString
                item.indRetif = indRetif

                ' nrRecibo is present in ideEvento only for some events, so the column is checked
                ' first, since reading a missing column would throw.
                If dr.Table.Columns.Contains("nrRecibo") = True Then
                    Dim nrRecibo = dr("nrRecibo").ToString
                    item.nrRecibo = nrRecibo
                End If

                Dim tpAmb = dr("tpAmb").ToString
                item.tpAmb = tpAmb

                Dim procEmi = dr("procEmi").ToString
                item.procEmi = procEmi

                Dim verProc = dr("verProc").ToString
                item.verProc = verProc

            Next

            Dim R3 = ds.Tables("ideEmpregador")
            For Each dr As DataRow In R3.Rows
                Dim tpInsc = dr("tpInsc").ToString
                item.tpInsc = tpInsc

                Dim nrInsc = dr("nrInsc").ToString
                item.nrInsc = nrInsc
            Next

            ' cpfBenef from the XML maps to Cpf, the property that payroll rows and the lookups
            ' use.
            Dim R4 = ds.Tables("ideBeneficio")
            For Each dr As DataRow In R4.Rows
                Dim Cpf = dr("cpfBenef").ToString
                item.Cpf = Cpf
                Dim nrBeneficio = dr("nrBeneficio").ToString
                item.nrBeneficio = nrBeneficio
            Next

            Dim R5 = ds.Tables("infoBenTermino")
            For Each dr As DataRow In R5.Rows

                ' CDate parses the text with the current culture, and the value is kept as
                ' yyyy-MM-dd text. A value that cannot be parsed throws into the Catch.
                Dim dtTermBeneficio = CDate(dr("dtTermBeneficio").ToString).ToString("yyyy-MM-dd")
                item.dtTermBeneficio = dtTermBeneficio
                Dim mtvTermino = dr("mtvTermino").ToString
                item.mtvTermino = mtvTermino

                ' cnpjOrgaoSuc and novoCPF may be missing from infoBenTermino, so each is read
                ' only when ReadXml created its column.
                If dr.Table.Columns.Contains("cnpjOrgaoSuc") = True Then
                    Dim cnpjOrgaoSuc = dr("cnpjOrgaoSuc").ToString
                    item.cnpjOrgaoSuc = cnpjOrgaoSuc
                End If

                If dr.Table.Columns.Contains("novoCPF") = True Then
                    Dim novoCPF = dr("novoCPF").ToString
                    item.novoCPF = novoCPF
                End If

            Next

            If Not IsNothing(item) Then

                ' The count guard makes a second import of the same receipt add nothing: neither
                ' the S2420 row nor the log is written again. VerificaRegitroS2420 returns -1 on
                ' error, and that does not read here as not stored.
                Dim s2420Check = VerificaRegitroS2420(item.IdESocial)

                If s2420Check = 0 Then
                    ' The log is written only when Insert reports a row. It takes the event XML
                    ' and the receipt XML as separate texts, plus the reception time and protocol
                    ' from the receipt.
                    If Insert(item, item.idTipoRetorno) Then
                        Utils.InsertLog(item.IdESocial.ToString, "S2420", xmlEvento, ReceiptXML, item.dataHora, item.Protocolo)
                    End If
                End If
            End If

            Return item

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns how many S2420 rows share idEsocial. On error it shows the message and returns -1,
    ''' which callers do not read as not stored.
    ''' </summary>
    Public Function VerificaRegitroS2420(idEsocial As String) As Integer
        Try
            Using conn = New Connection().bancoESocial
                Dim sql = "select count(*) from s2420 where idEsocial = @idEsocial"
                ' The member name idEsocial of the anonymous type supplies @idEsocial. count(*)
                ' always yields one row, so SingleOrDefault simply unwraps it.
                Dim list = conn.Query(Of Integer)(sql, New With {Key idEsocial}).SingleOrDefault
                Return list
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Walks DescendantNodes in document order, root element included, and returns the first
    ''' element whose local name equals elementName. The comparison is case-sensitive and ignores
    ''' the namespace. Text, comments and other non-element nodes are skipped. Returns Nothing when
    ''' no element matches.
    ''' </summary>
    Public Function GetElement(doc As XDocument, elementName As String) As XElement
        For Each node In doc.DescendantNodes
            If TypeOf node Is XElement Then
                Dim el = DirectCast(node, XElement)
                If el.Name.LocalName.Equals(elementName) Then
                    Return el
                End If
            End If
        Next
        Return Nothing
    End Function
End Class
