Imports Dapper
Imports System.Data.SqlClient


''' <summary>
''' Holds no fields, and each method builds its own Connection, so instances are interchangeable and
''' methods freely create new S2231Business objects to call each other.
''' </summary>
Public Class S2231Business

    ''' <summary>
    ''' Returns a one-element list with fixed field values and the current time as dtIniCessao.
    ''' Nothing is read from the opened connection, so the result never depends on database
    ''' contents. An exception while building the list yields Nothing.
    ''' </summary>
    Function [Get]() As List(Of S2231Mapping)
        Try
            Using bd As SqlConnection = New Connection().banco
                Dim retorno As List(Of S2231Mapping) = New List(Of S2231Mapping)
                Dim objRetorno As S2231Mapping = New S2231Mapping()
                objRetorno.indRetif = 1
                objRetorno.tpAmb = 2
                objRetorno.procEmi = 1
                objRetorno.verProc = [Shared].VersaoAplicativoEsocial
                objRetorno.tpInsc = 1
                objRetorno.nrInsc = "12345678"
                objRetorno.cpf = "01234567890"
                objRetorno.matricula = "aaaaa"
                objRetorno.dtIniCessao = Date.Now
                objRetorno.cnpjCess = "01234567890123"
                objRetorno.respRemun = "S"
                retorno.Add(objRetorno)
                Return retorno
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function Insert(s2231 As S2231Mapping, IDTipoRetorno As Integer) As Boolean
        Try
            Using bd As SqlConnection = New Connection().bancoESocial
                Dim retorno As String
                ' Column and value lists are positional: the Nth column gets the Nth value, so
                ' adding a column means adding its value at the same place in both lists.
                retorno = "INSERT INTO S2231( idESocial, protocolo, retornoProcessamento, mensagemProcessamento, dataHora, usuario, maquina, IDTipoRetorno, IDOperacao, numeroRecibo, cpf, matricula, dtIniCessao, cnpjCess, respRemun, dtTermCessao, IDTrabalhador, nmtrab, tpAmb, verProc, versaoEsocial, excluido, nrRecibo, IDLotacao, IDSituacao, tpInsc, nrInsc, indRetif, procEmi) VALUES ( @idESocial, @protocolo, @retornoProcessamento, @mensagemProcessamento, @dataHora, @usuario, @maquina, " & IDTipoRetorno & ", @IDOperacao, @numeroRecibo, @cpf, @matricula, @dtIniCessao, @cnpjCess, @respRemun, @dtTermCessao, @IDTrabalhador, @nmtrab, @tpAmb, @verProc, @versaoEsocial, 0, @nrRecibo, @IDLotacao, @IDSituacao, @tpInsc, @nrInsc, @indRetif, @procEmi)"
                ' Execute returns the affected row count; one inserted row gives 1 and therefore
                ' True.
                Return bd.Execute(retorno, s2231) <> 0
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function


    Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using bd As SqlConnection = New Connection().bancoESocial
                ' numeroRecibo is written only when processing succeeded; otherwise the stored
                ' receipt number is left as it was.
                If (retornoProcessamento = True) Then
                    bd.Execute("UPDATE S2231 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial", New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, IdESocial})
                    Return True
                Else
                    bd.Execute("UPDATE S2231 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial", New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, IdESocial})
                    Return True
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns, for each (IDTrabalhador, IDLotacao) pair in the current [Shared].TipoAmbiente, the
    ''' row with the latest dataHora; mostraGridS2231 and RETORNA_DADOS treat it as the pair's
    ''' current state. Two rows of one pair with the same latest dataHora are both returned, and the
    ''' later SingleOrDefault lookups then throw into their callers' catch blocks.
    ''' </summary>
    Function ListESocial() As List(Of S2231Mapping)
        Try
            Using bd As SqlConnection = New Connection().bancoESocial
                Dim comando As String
                ' The derived table tb1 holds one (worker, lotação, max dataHora) per group, and
                ' joining back on all three columns picks the full row. TipoAmbiente is
                ' concatenated into the text, so it must render as a plain number.
                comando = "SELECT S2231.* FROM S2231 INNER JOIN( SELECT S2231.IDTrabalhador, S2231.IDLotacao, MAX ( datahora) AS datahora FROM S2231 WHERE tpAmb = " & [Shared].TipoAmbiente & " GROUP BY IDTrabalhador, IDLotacao ) AS tb1 ON S2231.IDTrabalhador = tb1.IDTrabalhador AND S2231.IDLotacao = tb1.IDLotacao and S2231.dataHora = tb1.datahora "
                Dim retorno As List(Of S2231Mapping)
                ' buffered:=True reads all rows before the Using block disposes the connection, so
                ' the returned list stays usable afterwards.
                retorno = bd.Query(Of S2231Mapping)(comando, buffered:=True).ToList
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns one record per payroll row in cession situation 4 or 9, filled with fixed sending
    ''' values and, depending on the situation, the start or end data of the cession. Three queries
    ''' run on one connection with the same parameters. FOLHAS gives the people, and INICIO and FIM
    ''' give the situation-specific fields, merged in memory by (IDTrabalhador, IDLotacao).
    ''' </summary>
    Function ListFolha() As List(Of S2231Mapping)
        Try
            ' Uses banco, not bancoESocial, because the AFPAI and LOTACAOAGP tables are read from
            ' this connection while S2231 rows live on bancoESocial.
            Using bd As SqlConnection = New Connection().banco
                Dim retorno As List(Of S2231Mapping) = New List(Of S2231Mapping)
                ' CInt converts the shared year and month; a value that cannot be converted throws
                ' and ends in the catch, which returns Nothing.
                Dim parametros = New With {.Ano = CInt([Shared].Ano), .Mes = CInt([Shared].Mes)}
                ' Matricula is the CHAPA text plus '-' and [Shared].CodigoEstabelecimento, which
                ' is inserted into the SQL as a literal; with CHAPA 123 the column becomes '123-'
                ' followed by that code. Because the WHERE tests LOTACAOAGP.SITUACAO, rows where
                ' the LEFT JOIN found no lotação (SITUACAO NULL) are dropped. Only TPREGISTRO = 2
                ' lotações in situation 4 or 9 remain. The vbTab only supplies whitespace before
                ' ORDER BY.
                Dim sql As String = "SELECT AFPAI09.ID AS IDTrabalhador, LOTACAOAGP.id AS IDLotacao, AFPAI09.nome AS nmTrab, AFPAI09.CPF, cast(AFPAI07.CHAPA as nvarchar(255)) + '-" & [Shared].CodigoEstabelecimento & "' AS Matricula, LOTACAOAGP.SITUACAO as IDSituacao FROM AFPAI07 " &
                        "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                        "LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO " &
                        "LEFT JOIN LOTACAOAGP ON AFPAI07.CODEMP = LOTACAOAGP.CODEMP AND AFPAI07.CODFIRMA = LOTACAOAGP.CODFIRMA AND AFPAI07.CHAPA = LOTACAOAGP.CHAPA AND LOTACAOAGP.TPREGISTRO = 2 WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.ATIVID <> 1  and LOTACAOAGP.SITUACAO in (4,9)" & vbTab & "ORDER BY AFPAI09.ID"
                ' FOLHAS carries identity, name, CPF, matrícula and situation only; the cession
                ' dates, cnpjCess and respRemun come from INICIO and FIM.
                Dim FOLHAS As List(Of S2231Mapping) = bd.Query(Of S2231Mapping)(sql, parametros, buffered:=True).ToList

                '4 - Cessão / Exercício em Outro Órgão - INICIO
                '9 - Fim de Cessão / Exercício em Outro Órgão - FIM

                Dim INICIO As List(Of S2231Mapping) = bd.Query(Of S2231Mapping)("SELECT AFPAI09.ID AS IDTrabalhador, LOTACAOAGP.id AS IDLotacao, LOTACAOAGP.DTHISTORICO AS dtIniCessao, LOTACAOAGP.cnpjCess, LOTACAOAGP.respRemun FROM AFPAI07 " &
                        "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                        "LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO " &
                        "LEFT JOIN LOTACAOAGP ON AFPAI07.CODEMP = LOTACAOAGP.CODEMP AND AFPAI07.CODFIRMA = LOTACAOAGP.CODFIRMA AND AFPAI07.CHAPA = LOTACAOAGP.CHAPA AND LOTACAOAGP.TPREGISTRO = 2 WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.ATIVID <> 1 AND LOTACAOAGP.SITUACAO = 4 ORDER BY AFPAI07.CHAPA", parametros).ToList()

                ' INICIO repeats the FOLHAS joins restricted to situation 4 and reads DTHISTORICO
                ' as dtIniCessao together with cnpjCess and respRemun. This query does the same
                ' for situation 9 and reads DTHISTORICO as dtTermCessao.
                Dim FIM As List(Of S2231Mapping) = bd.Query(Of S2231Mapping)("SELECT AFPAI09.ID AS IDTrabalhador, LOTACAOAGP.id AS IDLotacao, LOTACAOAGP.DTHISTORICO AS dtTermCessao FROM AFPAI07 " &
                        "LEFT JOIN AFPAI09 ON AFPAI07.CODEMP = AFPAI09.CODEMP AND AFPAI07.CODFIRMA = AFPAI09.CODFIRMA AND AFPAI07.CHAPA = AFPAI09.CHAPA " &
                        "LEFT JOIN AFPAI06 ON AFPAI06.CODEMP = AFPAI07.CODEMP AND AFPAI06.CODFIRMA = AFPAI07.CODFIRMA AND AFPAI06.ANO = AFPAI07.ANO AND AFPAI06.MES = AFPAI07.MES AND AFPAI06.CODFUN = AFPAI07.CGFUNCAO " &
                        "LEFT JOIN LOTACAOAGP ON AFPAI07.CODEMP = LOTACAOAGP.CODEMP AND AFPAI07.CODFIRMA = LOTACAOAGP.CODFIRMA AND AFPAI07.CHAPA = LOTACAOAGP.CHAPA AND LOTACAOAGP.TPREGISTRO = 2 WHERE AFPAI07.ANO = @Ano AND AFPAI07.MES = @Mes AND AFPAI07.ATIVID <> 1 AND LOTACAOAGP.SITUACAO = 9 ORDER BY AFPAI07.CHAPA", parametros).ToList

                ' Each FOLHAS row yields exactly one output record, in FOLHAS order (AFPAI09.ID).
                For Each res In FOLHAS
                    Dim s2231 As S2231Mapping = New S2231Mapping()
                    'VALORES FIXOS
                    s2231.IDOperacao = OperacaoEvento.INCLUSAO
                    ' Fixed values are indRetif 1 and an empty nrRecibo; RETORNA_DADOS instead
                    ' uses indRetif 2 with a stored receipt number for records built from a
                    ' receipt list.
                    s2231.indRetif = 1
                    s2231.nrRecibo = Nothing
                    s2231.tpAmb = [Shared].TipoAmbiente
                    s2231.procEmi = 1
                    s2231.verProc = [Shared].VersaoAplicativoEsocial
                    s2231.Usuario = [Shared].UsuarioBanco
                    ' Environment.MachineName puts the local computer name in the Maquina column
                    ' on insert.
                    s2231.Maquina = Environment.MachineName()
                    'STATUS_AFPA
                    s2231.tpInsc = 1
                    ' Mid takes the first eight characters of the employer CNPJ, so
                    ' "12345678000199" gives nrInsc "12345678".
                    s2231.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                    'VALORES VARIÁVEIS
                    s2231.IDTrabalhador = res.IDTrabalhador
                    s2231.IDLotacao = res.IDLotacao
                    s2231.nmTrab = res.nmTrab
                    s2231.cpf = res.cpf
                    s2231.matricula = res.matricula
                    s2231.IDSituacao = res.IDSituacao

                    ' Situation 4 rows get start data from INICIO. DefaultIfEmpty(New
                    ' S2231Mapping) turns a missing match into an empty mapping, so the fields
                    ' receive that mapping's defaults instead of raising. Two matching INICIO rows
                    ' make SingleOrDefault throw, and the whole method then returns Nothing from
                    ' the catch. The lookup is repeated once per copied field.
                    If res.IDSituacao = 4 Then
                        s2231.dtIniCessao = INICIO.Where(Function(x)
                                                             ' And evaluates both comparisons; for these integer
                                                             ' keys the result is the same as with AndAlso.
                                                             Return x.IDTrabalhador = res.IDTrabalhador And x.IDLotacao = res.IDLotacao
                                                         End Function).DefaultIfEmpty(New S2231Mapping).SingleOrDefault().dtIniCessao

                        s2231.cnpjCess = INICIO.Where(Function(x)
                                                          Return x.IDTrabalhador = res.IDTrabalhador And x.IDLotacao = res.IDLotacao
                                                      End Function).DefaultIfEmpty(New S2231Mapping).SingleOrDefault().cnpjCess

                        s2231.respRemun = INICIO.Where(Function(x)
                                                           Return x.IDTrabalhador = res.IDTrabalhador And x.IDLotacao = res.IDLotacao
                                                       End Function).DefaultIfEmpty(New S2231Mapping).SingleOrDefault().respRemun

                    End If

                    ' Situation 9 rows take only dtTermCessao from FIM, with the same
                    ' empty-default and duplicate rules as the INICIO lookup. A row cannot be both
                    ' 4 and 9, so at most one branch runs.
                    If res.IDSituacao = 9 Then
                        s2231.dtTermCessao = FIM.Where(Function(x)
                                                           Return x.IDTrabalhador = res.IDTrabalhador And x.IDLotacao = res.IDLotacao
                                                       End Function).DefaultIfEmpty(New S2231Mapping).SingleOrDefault().dtTermCessao

                    End If

                    retorno.Add(s2231)
                Next

                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the grid rows for S2231 by matching payroll records (listFolha) with the latest
    ''' stored rows (listESocial) on (IDTrabalhador, IDLotacao). Payroll rows with no stored row, or
    ''' whose stored row was accepted and then marked excluido, are shown as awaiting sending. Other
    ''' matched rows show their stored status. Stored rows no longer in payroll appear only while
    ''' awaiting processing. Any exception, including a Nothing list argument, shows a message box
    ''' and returns an empty list.
    ''' </summary>
    Public Function mostraGridS2231(listESocial As List(Of S2231Mapping), listFolha As List(Of S2231Mapping)) As List(Of Evento)
        Try
            Dim listaEventos As List(Of Evento) = New List(Of Evento)
            ' With no stored rows at all, every payroll row is new, so all matching is skipped.
            If listESocial.Count = 0 Then
                For Each item In listFolha
                    Dim evento = New Evento()
                    evento.Nome = "S2231"
                    evento.Descricao = "Cessão/Exercício em Outro Órgão"
                    evento.IniValid = ""
                    evento.Grupo = New Utils().GetGrupo(evento.Nome)
                    ' Schema is the evtCessao namespace followed by the version text that
                    ' Utils.RetornaVersaoXSD returns for this event's XSD and
                    ' [Shared].VersaoEsocial.
                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtCessao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                    evento.XSD = Utils.eventoXml(evento.Nome)
                    evento.Protocolo = ""
                    evento.XmlRetorno = ""
                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                    evento.SituacaoEnvio = "Aguardando Envio"
                    evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                    evento.NumeroRecibo = ""
                    ' Observacao identifies the worker to the user as ID, name and CPF joined by "
                    ' - ".
                    evento.Observacao = item.IDTrabalhador & " - " & item.nmTrab & " - " & item.cpf
                    evento.Id = ""
                    listaEventos.Add(evento)
                Next
            Else
                For Each item In listFolha
                    ' Counts stored rows with the same worker and lotação; zero means this payroll
                    ' row was never recorded.
                    Dim qtdeRegistro As Integer = listESocial.Where(Function(x)
                                                                        Return x.IDTrabalhador = item.IDTrabalhador And x.IDLotacao = item.IDLotacao
                                                                    End Function).Count
                    If qtdeRegistro = 0 Then
                        Dim evento = New Evento()
                        evento.Nome = "S2231"
                        evento.Descricao = "Cessão/Exercício em outro Órgão"
                        evento.IniValid = ""
                        evento.Grupo = New Utils().GetGrupo(evento.Nome)
                        evento.Schema = "http://www.esocial.gov.br/schema/evt/evtCessao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                        evento.XSD = Utils.eventoXml(evento.Nome)
                        evento.Protocolo = ""
                        evento.XmlRetorno = ""
                        evento.IDOperacao = OperacaoEvento.INCLUSAO
                        evento.SituacaoEnvio = "Aguardando Envio"
                        evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                        evento.NumeroRecibo = ""
                        evento.Observacao = item.IDTrabalhador & " - " & item.cpf & " - " & item.nmTrab
                        evento.Id = ""
                        listaEventos.Add(evento)
                    Else
                        ' SingleOrDefault throws if ListESocial returned two rows for this pair
                        ' with an equal latest dataHora, which ends the method in the catch with
                        ' an empty list.
                        Dim itemESocial As S2231Mapping = listESocial.Where(Function(x)
                                                                                Return x.IDTrabalhador = item.IDTrabalhador And x.IDLotacao = item.IDLotacao
                                                                            End Function).SingleOrDefault

                        ' IDOperacao is reloaded from the S2231 row with this pair and dataHora
                        ' and written into the object inside listESocial, so the caller's list
                        ' also sees the new value. If that query fails, RetornaIDOperacao gives 0.
                        itemESocial.IDOperacao = New S2231Business().RetornaIDOperacao(itemESocial.IDTrabalhador, itemESocial.IDLotacao, itemESocial.dataHora)

                        ' An accepted row flagged excluido means the pair needs a fresh inclusion,
                        ' so it is shown like a new record rather than as concluded.
                        If itemESocial.idTipoRetorno = TipoRetorno.SUCESSO And itemESocial.excluido = True Then

                            Dim evento = New Evento()
                            evento.Nome = "S2231"
                            evento.Descricao = "Cessão/Exercício em outro Órgão"
                            evento.IniValid = ""
                            evento.Grupo = New Utils().GetGrupo(evento.Nome)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtCessao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = ""
                            evento.XmlRetorno = ""
                            evento.IDOperacao = OperacaoEvento.INCLUSAO
                            evento.SituacaoEnvio = "Aguardando Envio"
                            evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                            evento.NumeroRecibo = ""
                            evento.Observacao = item.IDTrabalhador & " - " & item.nmTrab & " - " & item.cpf
                            evento.Id = ""
                            listaEventos.Add(evento)

                        Else
                            ' The three status checks are separate Ifs on one value, so at most
                            ' one adds a row. An idTipoRetorno other than SUCESSO, REJEITADOS or
                            ' AGUARDANDO_PROCESSAMENTO adds no row for this payroll record.
                            If itemESocial.idTipoRetorno = TipoRetorno.SUCESSO Then
                                Dim evento = New Evento()
                                evento.Nome = "S2231"
                                evento.Descricao = "Cessão/Exercício em outro Órgão"
                                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtCessao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                                evento.XSD = Utils.eventoXml(evento.Nome)
                                ' The stored protocol, processing message, receipt number and
                                ' IdESocial are carried into the grid row, so later actions can
                                ' refer to the sent event.
                                evento.Protocolo = itemESocial.Protocolo
                                evento.XmlRetorno = itemESocial.mensagemProcessamento
                                evento.IDOperacao = itemESocial.IDOperacao
                                evento.SituacaoEnvio = "Concluído"
                                evento.idTipoRetorno = TipoRetorno.SUCESSO
                                evento.NumeroRecibo = itemESocial.numeroRecibo
                                evento.Observacao = item.IDTrabalhador & " - " & item.nmTrab & " - " & item.cpf
                                evento.Id = itemESocial.IdESocial
                                listaEventos.Add(evento)
                            End If

                            If itemESocial.idTipoRetorno = TipoRetorno.REJEITADOS Then
                                Dim evento = New Evento()
                                evento.Nome = "S2231"
                                evento.Descricao = "Cessão/Exercício em outro Órgão"
                                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtCessao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                                evento.XSD = Utils.eventoXml(evento.Nome)
                                evento.Protocolo = itemESocial.Protocolo
                                evento.XmlRetorno = itemESocial.mensagemProcessamento
                                evento.IDOperacao = itemESocial.IDOperacao
                                evento.SituacaoEnvio = "Rejeitado"
                                evento.idTipoRetorno = TipoRetorno.REJEITADOS
                                evento.NumeroRecibo = itemESocial.numeroRecibo
                                evento.Observacao = item.IDTrabalhador & " - " & item.nmTrab & " - " & item.cpf
                                evento.Id = itemESocial.IdESocial
                                listaEventos.Add(evento)
                            End If

                            If itemESocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                                Dim evento = New Evento()
                                evento.Nome = "S2231"
                                evento.Descricao = "Cessão/Exercício em outro Órgão"
                                evento.Grupo = New Utils().GetGrupo(evento.Nome)
                                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtCessao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                                evento.XSD = Utils.eventoXml(evento.Nome)
                                evento.Protocolo = itemESocial.Protocolo
                                evento.XmlRetorno = itemESocial.mensagemProcessamento
                                evento.IDOperacao = itemESocial.IDOperacao
                                evento.SituacaoEnvio = "Aguardando Processamento"
                                evento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                                evento.NumeroRecibo = itemESocial.numeroRecibo
                                evento.Observacao = item.IDTrabalhador & " - " & item.nmTrab & " - " & item.cpf
                                evento.Id = itemESocial.IdESocial
                                listaEventos.Add(evento)
                            End If
                        End If
                    End If
                Next

                ' Reassigns only the local parameter; the caller's list is not changed by this
                ' filter. Only accepted or awaiting rows go on to the reverse check.
                listESocial = listESocial.Where(Function(x)
                                                    Return x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                                                End Function).ToList()

                ' Reverse pass over stored rows whose pair no longer appears in payroll. Only
                ' those still awaiting processing get a grid row; accepted ones are left out.
                For Each item In listESocial
                    Dim qtdeRegistro As Integer = listFolha.Where(Function(x)
                                                                      Return x.IDTrabalhador = item.IDTrabalhador And x.IDLotacao = item.IDLotacao
                                                                  End Function).Count
                    If qtdeRegistro = 0 Then
                        If item.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            Dim evento = New Evento()
                            evento.Nome = "S2231"
                            evento.Descricao = "Cessão/Exercício em outro Órgão"
                            evento.Grupo = New Utils().GetGrupo(evento.Nome)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtCessao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            ' Every value here comes from the stored row, because no payroll row
                            ' exists for it.
                            evento.Protocolo = item.Protocolo
                            evento.XmlRetorno = item.mensagemProcessamento
                            evento.IDOperacao = item.IDOperacao
                            evento.SituacaoEnvio = "Aguardando Processamento"
                            evento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            evento.NumeroRecibo = item.numeroRecibo
                            evento.Observacao = item.IDTrabalhador & " - " & item.nmTrab & " - " & item.cpf
                            evento.Id = item.IdESocial
                            listaEventos.Add(evento)
                        End If
                    End If
                Next
            End If
            Return listaEventos

        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim listaEventos = New List(Of Evento)
            Return listaEventos

        End Try

    End Function

    ''' <summary>
    ''' Builds the S2231 records to send. Without listaNumeroRecibo it returns new inclusions: every
    ''' payroll row when nothing is stored, otherwise the payroll rows with no stored row or whose
    ''' stored row is REJEITADOS or excluido. With listaNumeroRecibo it rebuilds each listed
    ''' IdESocial from current payroll data, using indRetif 2 and the stored receipt. Unlike
    ''' ListFolha, it also sets versaoEsocial. Exceptions show a message box and return Nothing.
    ''' </summary>
    Function RETORNA_DADOS(Optional listaNumeroRecibo As List(Of EnviadosGrid) = Nothing) As List(Of S2231Mapping)
        Try
            Dim retorno As List(Of S2231Mapping) = New List(Of S2231Mapping)
            ' Both sources are reloaded on each call. If either loader fails it returns Nothing,
            ' and the first use of that list throws into this method's catch.
            Dim FOLHAS = New S2231Business().ListFolha()
            Dim ESOCIAL = New S2231Business().ListESocial()
            If IsNothing(listaNumeroRecibo) Then
                If ESOCIAL.Count = 0 Then
                    For Each item In FOLHAS
                        Dim s2231 As S2231Mapping = New S2231Mapping()
                        'VALORES FIXOS
                        s2231.IDOperacao = OperacaoEvento.INCLUSAO
                        s2231.indRetif = 1
                        s2231.nrRecibo = Nothing
                        s2231.tpAmb = [Shared].TipoAmbiente
                        s2231.procEmi = 1
                        s2231.verProc = [Shared].VersaoAplicativoEsocial
                        s2231.versaoEsocial = [Shared].VersaoEsocial
                        s2231.Usuario = [Shared].UsuarioBanco
                        s2231.Maquina = Environment.MachineName()
                        'STATUS_AFPA
                        s2231.tpInsc = 1
                        s2231.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                        'VALORES VARIÁVEIS
                        s2231.IDTrabalhador = item.IDTrabalhador
                        s2231.IDLotacao = item.IDLotacao
                        s2231.IDSituacao = item.IDSituacao
                        s2231.matricula = item.matricula
                        s2231.cpf = item.cpf
                        s2231.nmTrab = item.nmTrab
                        ' Cession fields are copied only for the situation they belong to,
                        ' mirroring ListFolha, so the fields of the other situation stay at their
                        ' defaults.
                        If item.IDSituacao = 4 Then
                            s2231.dtIniCessao = item.dtIniCessao
                            s2231.cnpjCess = item.cnpjCess
                            s2231.respRemun = item.respRemun
                        End If
                        If item.IDSituacao = 9 Then
                            s2231.dtTermCessao = item.dtTermCessao
                        End If

                        retorno.Add(s2231)
                    Next
                Else
                    For Each item In FOLHAS

                        ' QTDE counts stored rows for the same pair; zero makes the payroll row a
                        ' new inclusion.
                        Dim QTDE As Integer = ESOCIAL.Where(Function(x)
                                                                Return x.IDTrabalhador = item.IDTrabalhador And x.IDLotacao = item.IDLotacao
                                                            End Function).Count

                        If QTDE = 0 Then
                            Dim s2231 As S2231Mapping = New S2231Mapping()
                            'VALORES FIXOS
                            s2231.IDOperacao = OperacaoEvento.INCLUSAO
                            s2231.indRetif = 1
                            s2231.nrRecibo = Nothing
                            s2231.tpAmb = [Shared].TipoAmbiente
                            s2231.procEmi = 1
                            s2231.verProc = [Shared].VersaoAplicativoEsocial
                            s2231.versaoEsocial = [Shared].VersaoEsocial
                            s2231.Usuario = [Shared].UsuarioBanco
                            s2231.Maquina = Environment.MachineName()
                            'STATUS_AFPA
                            s2231.tpInsc = 1
                            s2231.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                            'VALORES VARIÁVEIS
                            s2231.IDTrabalhador = item.IDTrabalhador
                            s2231.IDLotacao = item.IDLotacao
                            s2231.matricula = item.matricula
                            s2231.IDSituacao = item.IDSituacao
                            s2231.cpf = item.cpf
                            s2231.nmTrab = item.nmTrab

                            If item.IDSituacao = 4 Then
                                s2231.dtIniCessao = item.dtIniCessao
                                s2231.cnpjCess = item.cnpjCess
                                s2231.respRemun = item.respRemun
                            End If
                            If item.IDSituacao = 9 Then
                                s2231.dtTermCessao = item.dtTermCessao
                            End If

                            retorno.Add(s2231)
                        Else
                            ' One stored row per pair is expected; two make SingleOrDefault throw
                            ' and the method return Nothing.
                            Dim x = ESOCIAL.Where(Function(s)
                                                      Return s.IDTrabalhador = item.IDTrabalhador And s.IDLotacao = item.IDLotacao
                                                  End Function).SingleOrDefault

                            ' Or evaluates both tests. A rejected send or an excluded row is
                            ' rebuilt as a new inclusion, while rows accepted or awaiting
                            ' processing produce no record.
                            If x.idTipoRetorno = TipoRetorno.REJEITADOS Or x.excluido = True Then
                                Dim s2231 As S2231Mapping = New S2231Mapping()
                                'VALORES FIXOS
                                s2231.IDOperacao = OperacaoEvento.INCLUSAO
                                s2231.indRetif = 1
                                s2231.nrRecibo = Nothing
                                s2231.tpAmb = [Shared].TipoAmbiente
                                s2231.procEmi = 1
                                s2231.verProc = [Shared].VersaoAplicativoEsocial
                                s2231.versaoEsocial = [Shared].VersaoEsocial
                                s2231.Usuario = [Shared].UsuarioBanco
                                s2231.Maquina = Environment.MachineName()
                                'STATUS_AFPA
                                s2231.tpInsc = 1
                                s2231.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                                'VALORES VARIÁVEIS
                                s2231.IDTrabalhador = item.IDTrabalhador
                                s2231.IDLotacao = item.IDLotacao
                                s2231.IDSituacao = item.IDSituacao
                                s2231.matricula = item.matricula
                                s2231.cpf = item.cpf
                                s2231.nmTrab = item.nmTrab

                                If item.IDSituacao = 4 Then
                                    s2231.dtIniCessao = item.dtIniCessao
                                    s2231.cnpjCess = item.cnpjCess
                                    s2231.respRemun = item.respRemun
                                End If
                                If item.IDSituacao = 9 Then
                                    s2231.dtTermCessao = item.dtTermCessao
                                End If


                                retorno.Add(s2231)
                            End If
                        End If

                    Next
                End If
            Else
                ' Each listed item is looked up by IdESocial in S2231 and then in current payroll
                ' by that row's worker and lotação; items whose pair is no longer in payroll are
                ' skipped. If GetIdesocial returns Nothing, reading s.IDTrabalhador inside the
                ' filter throws as soon as FOLHAS has a row.
                For Each item In listaNumeroRecibo
                    Dim s = New S2231Business().GetIdesocial(item.IdESocial)
                    Dim s2231find = FOLHAS.Where(Function(x)
                                                     Return x.IDTrabalhador = s.IDTrabalhador And x.IDLotacao = s.IDLotacao
                                                 End Function).SingleOrDefault
                    If Not IsNothing(s2231find) Then
                        Dim s2231 As S2231Mapping = New S2231Mapping()
                        'VALORES FIXOS
                        s2231.IDOperacao = OperacaoEvento.INCLUSAO
                        ' Uses indRetif 2 with nrRecibo taken from the stored numeroRecibo, while
                        ' IDOperacao stays INCLUSAO. The cession data come from the current
                        ' payroll row, not from the stored one.
                        s2231.indRetif = 2
                        s2231.nrRecibo = s.numeroRecibo
                        s2231.tpAmb = [Shared].TipoAmbiente
                        s2231.procEmi = 1
                        s2231.verProc = [Shared].VersaoAplicativoEsocial
                        s2231.versaoEsocial = [Shared].VersaoEsocial
                        s2231.Usuario = [Shared].UsuarioBanco
                        s2231.Maquina = Environment.MachineName()
                        'STATUS_AFPA
                        s2231.tpInsc = 1
                        s2231.nrInsc = Mid([Shared].CNPJEmpregador, 1, 8)

                        'VALORES VARIÁVEIS
                        s2231.IDTrabalhador = s2231find.IDTrabalhador
                        s2231.IDLotacao = s2231find.IDLotacao
                        s2231.IDSituacao = s2231find.IDSituacao
                        s2231.matricula = s2231find.matricula
                        s2231.cpf = s2231find.cpf
                        s2231.nmTrab = s2231find.nmTrab

                        If s2231find.IDSituacao = 4 Then
                            s2231.dtIniCessao = s2231find.dtIniCessao
                            s2231.cnpjCess = s2231find.cnpjCess
                            s2231.respRemun = s2231find.respRemun
                        End If
                        If s2231find.IDSituacao = 9 Then
                            s2231.dtTermCessao = s2231find.dtTermCessao
                        End If

                        retorno.Add(s2231)
                    End If
                Next

            End If
            Return retorno
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the IDOperacao of the S2231 row identified by worker, lotação and exact dataHora. No
    ''' row gives 0 from SingleOrDefault. More than one row, or any other failure, shows a message
    ''' box and reaches Return Nothing, which for Integer is also 0.
    ''' </summary>
    Function RetornaIDOperacao(IDTrabalhador As Integer, IDLotacao As Integer, DataHora As Date) As Integer
        Try
            Using banco As SqlConnection = New Connection().bancoESocial
                Dim sql As String = "SELECT IDOperacao FROM S2231 WHERE IDTrabalhador = @IDTrabalhador AND IDLotacao = @IDLotacao AND dataHora = @dataHora"
                ' The anonymous object names its member dataHora explicitly to match @dataHora;
                ' the other two members take their names from the arguments.
                Dim retorno As Integer = banco.Query(Of Integer)(sql, New With {IDTrabalhador, IDLotacao, .dataHora = DataHora}, buffered:=True).SingleOrDefault()
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes s2231.protocolo into the logXml row whose id equals s2231.idESocial; S2231 itself is
    ''' not touched. Returns True when a row changed. On failure, Return Nothing converts to False
    ''' because the function returns Boolean.
    ''' </summary>
    Function UpdateEventoAceito(s2231 As S2231Mapping) As Boolean
        Try
            Using bd As SqlConnection = New Connection().bancoESocial
                Dim comando As String
                comando = "UPDATE logXml SET protocolo = @protocolo WHERE  id = @idESocial"
                Return bd.Execute(comando, s2231) <> 0
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works like ListESocial but keeps only rows with idTipoRetorno = 1 and excluido &lt;&gt; 1,
    ''' both when picking each pair's latest dataHora and in the outer WHERE, and sorts by dataHora.
    ''' A pair whose newest row fails the filter still appears through its latest row that passes
    ''' it.
    ''' </summary>
    Function ListESocialSucesso() As List(Of S2231Mapping)
        Try
            Using bd As SqlConnection = New Connection().bancoESocial
                Dim comando As String
                comando = "SELECT S2231.* FROM S2231 INNER JOIN( SELECT S2231.IDTrabalhador, S2231.IDLotacao, MAX (datahora) AS datahora FROM S2231 WHERE tpAmb = " & [Shared].TipoAmbiente & "  and idTipoRetorno = 1 and excluido <> 1  GROUP BY IDTrabalhador, IDLotacao ) AS tb1 ON S2231.IDTrabalhador = tb1.IDTrabalhador AND S2231.IDLotacao = tb1.IDLotacao and S2231.dataHora = tb1.datahora WHERE S2231.idTipoRetorno = 1 and S2231.excluido <> 1 ORDER BY S2231.dataHora"
                Dim retorno As List(Of S2231Mapping)
                retorno = bd.Query(Of S2231Mapping)(comando, buffered:=True).ToList
                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the single S2231 row whose idEsocial equals the argument, or Nothing when there is
    ''' none. More than one match makes SingleOrDefault throw, and the catch shows a message box and
    ''' also returns Nothing.
    ''' </summary>
    Function GetIdesocial(idEsocial As String) As S2231Mapping
        Try
            Using bd As SqlConnection = New Connection().bancoESocial
                Dim comando As String
                comando = "select * from s2231 where idEsocial = @idEsocial;"
                Dim retorno As S2231Mapping
                retorno = bd.Query(Of S2231Mapping)(comando, New With {idEsocial}, buffered:=True).SingleOrDefault
                Return retorno

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Deletes every S2231 row with tpAmb = 2 and returns True when at least one row was removed.
    ''' An empty match returns False just like a failure, which also shows a message box.
    ''' </summary>
    Function LimpaBase() As Boolean
        Try
            Using bd As SqlConnection = New Connection().bancoESocial
                Dim retorno As String
                retorno = "delete from S2231 where tpAmb = 2"
                Return bd.Execute(retorno) <> 0
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

End Class
