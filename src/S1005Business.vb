' Builds and tracks S1005 establishment events for eSocial by comparing two databases through
' Dapper. One is the eSocial database, reached through Connection().bancoESocial, whose S1005
' table holds sent events. The other is the payroll database, reached through Connection().banco,
' whose AFPAI02 table holds establishments. The List* methods load the newest S1005 row per CNPJ
' and iniValid for the period in [Shared].Ano and [Shared].Mes, and the Folha methods load the
' payroll establishments for [Shared].Empresa and [Shared].Firma. RETORNA_DADOS* and
' mostraGridS1005 match the two lists to decide what to include, alter, exclude (IDOperacao 4) or
' report as pending, while DeserializeXML turns a returned event and receipt XML into an
' S1005Mapping and stores it through VerificaRegitroS1005, Insert and Utils.InsertLog. Every Catch
' shows a MsgBox and returns a default such as Nothing, False, 0, an empty string or list, or -1
' instead of rethrowing.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports Dapper

''' <summary>
''' Inherits Connection, but most methods create a new Connection per call and take from it either
''' bancoESocial, which holds the S1005 and logXml tables, or banco, which holds AFPAI02 and
''' InformacaoEmpregador.
''' </summary>
Public Class S1005Business
    Inherits Connection
#Region "CRUD"
    ''' <summary>
    ''' Writes one S1005 row. Dapper binds idEsocial, CNPJ, iniValid, cnaePrep, aliqRat, fap,
    ''' dataHora, IdOperacao, nomeFirma and protocolo from the same-named properties of S1005, while
    ''' user, machine name, application version, TipoAmbiente and eSocial version are placed into
    ''' the SQL text. After an error, Return Nothing in this Boolean function yields False, so
    ''' DeserializeXML then skips its log write.
    ''' </summary>
    Public Function Insert(S1005 As S1005Mapping, idTipoRetorno As Integer) As Boolean
        Try
            Using bancoESocial = New Connection().bancoESocial
                ' The stored status comes from the idTipoRetorno argument, not from a property of
                ' S1005, which is why DeserializeXML passes obj.idTipoRetorno separately.
                Dim insertString As String = "INSERT INTO S1005 (idesocial, CNPJ, iniValid, cnaePrep, aliqRat, fap, dataHora, usuario, maquina, idTipoRetorno, IdOperacao, nomeFirma, verProc, tpAmb, versaoEsocial, protocolo) VALUES (@idEsocial, @CNPJ, @iniValid, @cnaePrep, @aliqRat, @fap, @dataHora, '" + [Shared].UsuarioBanco + "', '" + System.Environment.MachineName + "', " & idTipoRetorno & ", @IdOperacao, @nomeFirma, '" & [Shared].VersaoAplicativoEsocial & "'," & [Shared].TipoAmbiente & ", '" & [Shared].VersaoEsocial & "', @protocolo);"
                bancoESocial.Execute(insertString, S1005)
                Return True
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sets protocolo on the logXml row whose id equals the mapping's IdESocial; it changes logXml,
    ''' not S1005. The result is True whenever Execute completes, even if no row matched, and False
    ''' after an error.
    ''' </summary>
    Public Function UpdateEventoAceito(s1005 As S1005Mapping) As Boolean
        Try
            Using bancoESocial = New Connection().bancoESocial
                Dim updateString As String = "UPDATE logXml set protocolo = @protocolo where id = @Idesocial"
                bancoESocial.Execute(updateString, s1005)
                Return True
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Records the processing result of the S1005 rows with this IdESocial. Only a successful
    ''' result (retornoProcessamento True) also writes numeroRecibo, so a failed one leaves any
    ''' stored receipt number as it was. The result is True whenever Execute completes, even with
    ''' zero rows, and False after an error, which is shown with a fixed message.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, idEsocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using bancoESocial = New Connection().bancoESocial
                If retornoProcessamento = True Then
                    Dim updateString As String = "UPDATE S1005 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial"
                    bancoESocial.Execute(updateString, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .numeroRecibo = numeroRecibo, .IdESocial = idEsocial})
                    Return True
                Else
                    Dim updateString As String = "UPDATE S1005 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial"
                    bancoESocial.Execute(updateString, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .IdESocial = idEsocial})
                    Return True
                End If
            End Using
        Catch ex As Exception
            MsgBox("Erro ao atualizar evento s1005 na base de dados do eSocial!", MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns, untyped, S1005Mapping entries (CNPJ, nomeFirma, IniValid) for the given grid ids.
    ''' For each id it reads the newest successful row per CNPJ and iniValid in the current period
    ''' and environment, then looks up the id's own CNPJ and iniValid and adds one entry per newest
    ''' row that matches. An empty listaIDesocial gives an empty list, but any Exit Function returns
    ''' Nothing and drops the entries already gathered.
    ''' </summary>
    Public Function GetExcluirESocial(listaIDesocial As List(Of EnviadosGrid))
        Try
            Using bancoESocial = New Connection().bancoESocial
                Dim selectString As String
                Dim sqlReturn As List(Of S1005Mapping)
                Dim sqlReturnS1005 As S1005Mapping
                ' Period key in the form Ano-MM: Mes "3" is padded to "03", so the key ends in
                ' -03, matching the stored iniValid text.
                Dim AnoMes As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                Dim tabelaCargos As New List(Of S1005Mapping)
                For Each id In listaIDesocial
                    ' The inner query keeps the newest dataHora per CNPJ and iniValid for the
                    ' period in the current TipoAmbiente. The join then brings back that row's
                    ' IDOperacao and idTipoRetorno, and only rows with idTipoRetorno 1 remain. The
                    ' query text does not use id, so every pass gets the same rows.
                    selectString = "SELECT result.cnpj, result.iniValid, result.dataHora, s.IDOperacao, s.idTipoRetorno FROM S1005 s INNER JOIN ( SELECT CNPJ, iniValid, MAX (dataHora) AS dataHora FROM S1005 WHERE iniValid = @anoMes and tpAmb = " & [Shared].TipoAmbiente & " GROUP BY CNPJ, iniValid ) AS result ON s.CNPJ = result.CNPJ AND s.iniValid = result.iniValid AND s.dataHora = result.dataHora WHERE s.idTipoRetorno = 1"
                    sqlReturn = bancoESocial.Query(Of S1005Mapping)(selectString, New With {.anoMes = AnoMes}).ToList()
                    Dim selectStringS1005 As String = "Select Cnpj, iniValid, nomeFirma from S1005 where IDESocial = @idESocial"
                    sqlReturnS1005 = bancoESocial.Query(Of S1005Mapping)(selectStringS1005, New With {.idESocial = id.IdESocial}).SingleOrDefault
                    ' An id with no S1005 row ends the whole call with Nothing rather than moving
                    ' on to the next id.
                    If IsNothing(sqlReturnS1005) Then
                        Exit Function
                    Else
                        ' Keeps only the newest rows for the id's CNPJ and iniValid, so the loop
                        ' below sees only that one pair.
                        sqlReturn = sqlReturn.Where(Function(x) x.CNPJ = sqlReturnS1005.CNPJ And x.IniValid = sqlReturnS1005.IniValid).ToList()
                        For i As Integer = 0 To sqlReturn.Count - 1
                            ' If a matching newest row is already an exclusion (IDOperacao 4), the
                            ' call ends with Nothing. Otherwise each matching row adds one entry
                            ' built from the id's own row, not from the newest row.
                            If sqlReturn(i).CNPJ = sqlReturnS1005.CNPJ And sqlReturn(i).IniValid = sqlReturnS1005.IniValid And sqlReturn(i).IDOperacao = 4 Then
                                Exit Function
                            Else
                                Dim s1005Mapping As New S1005Mapping()

                                s1005Mapping.CNPJ = sqlReturnS1005.CNPJ
                                s1005Mapping.nomeFirma = sqlReturnS1005.nomeFirma
                                s1005Mapping.IniValid = sqlReturnS1005.IniValid
                                tabelaCargos.Add(s1005Mapping)
                            End If
                        Next
                    End If
                Next
                Return tabelaCargos
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gives the next sequence number for an S1005 id. Characters 32 to 36 of every IdeSocial are
    ''' converted to an integer, the maximum is taken, ISNULL turns an empty table into 0, and one
    ''' is added. With no rows it returns 1, and with a highest suffix of 00041 it returns 42. A
    ''' suffix that CONVERT cannot read raises an error, and the Catch then returns 0 through Return
    ''' Nothing.
    ''' </summary>
    Public Function MaxID() As Integer
        Try
            Using New Connection().bancoESocial
                Dim selectStringfIDeSocial As String = "Select ISNULL(MAX(CONVERT(Integer, SUBSTRING(IdeSocial,32 ,5))), 0) As IdESocial FROM S1005"
                Dim sqlReturnfIdEsocial As Integer
                sqlReturnfIdEsocial = bancoESocial.Query(Of Integer)(selectStringfIDeSocial).SingleOrDefault()
                Dim result As Integer = sqlReturnfIdEsocial + 1
                Return result
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
#End Region
#Region "Select"
#Region "v1_0"
    ''' <summary>
    ''' Loads the eSocial side for RETORNA_DADOSVs1_0. For each CNPJ and iniValid in the current
    ''' TipoAmbiente it takes the row with the newest dataHora, keeps it only when its iniValid
    ''' equals the chosen period, and sorts newest first. Returns Nothing after an error.
    ''' </summary>
    Public Function ListESocialVs1_0() As List(Of S1005Mapping)
        Try
            Using bancoESocial = New Connection().bancoESocial
                Dim selectString As String
                Dim sqlReturn As List(Of S1005Mapping)
                Dim AnoMes As String = ""
                ' During the initial load (EnviarCargaInicialEsocial) the period is the fixed key
                ' in the code; otherwise it is Ano-MM, with Mes padded to two digits.
                If [Shared].EnviarCargaInicialEsocial = True Then
                    AnoMes = "2018-01"
                Else
                    AnoMes = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                End If
                ' The tpAmb filter sits only in the grouping subquery; the outer WHERE then limits
                ' those newest rows to @anoMes.
                selectString = "SELECT S.CNPJ, S.iniValid, s.cnaePrep, s.aliqRat, s.fap, S.protocolo, S.retornoProcessamento, S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo, s.idOperacao, s.nomeFirma FROM S1005 S INNER JOIN( SELECT cnpj, iniValid, MAX ( dataHora) AS dataHora FROM S1005 where tpAmb = " & [Shared].TipoAmbiente & " GROUP BY cnpj, iniValid ) AS TB ON TB.cnpj = S.CNPJ AND TB.iniValid = S.iniValid AND TB.dataHora = S.dataHora WHERE s.inivalid = @anoMes ORDER BY S.dataHora DESC"
                sqlReturn = bancoESocial.Query(Of S1005Mapping)(selectString, New With {.anoMes = AnoMes}).ToList
                Return sqlReturn
            End Using
        Catch ex As Exception
            MsgBox("Erro ao carregar eventos pendentes!", MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the payroll side: each AFPAI02 row for the current Empresa, Firma, Ano and Mes, with
    ''' CGC as CNPJ, NOMFIRMA as nomeFirma, ATECONPR as CnaePrep and FAP as fap. The LEFT JOIN to
    ''' the newest S1005 row per CNPJ and iniValid supplies only iniValid, so an establishment not
    ''' sent for the period comes back with iniValid Nothing. No other S1005 column reaches the
    ''' result, so the remaining mapping properties keep their defaults.
    ''' </summary>
    Public Function ListFolhaVs1_0() As List(Of S1005Mapping)
        Try
            Using banco = New Connection().banco
                Dim selectFolha As String
                Dim sqlReturnFolha As List(Of S1005Mapping)
                Dim AnoMes As String = ""
                If [Shared].EnviarCargaInicialEsocial = True Then
                    AnoMes = "2018-01"
                Else
                    AnoMes = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                End If
                ' The eSocial table is named as database.dbo.S1005 through
                ' [Shared].BancoDeDadoESocial because this query runs on the payroll connection.
                ' Unlike ListESocialVs1_0, this grouping subquery has no tpAmb filter.
                selectFolha = "SELECT AF.CGC AS CNPJ, AF.NOMFIRMA AS nomeFirma, Result.iniValid, AF.ATECONPR AS CnaePrep, AF.FAP as fap FROM AFPAI02 AF LEFT JOIN( SELECT S.CNPJ, S.iniValid, s.cnaePrep, s.aliqRat, s.fap, S.protocolo, S.retornoProcessamento, S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo, s.idOperacao FROM " & [Shared].BancoDeDadoESocial & ".dbo.S1005 S INNER JOIN ( SELECT cnpj, iniValid, MAX ( dataHora) AS dataHora FROM " & [Shared].BancoDeDadoESocial & ".dbo.S1005 GROUP BY cnpj, iniValid ) AS TB ON TB.cnpj = S.CNPJ AND TB.iniValid = S.iniValid AND TB.dataHora = S.dataHora AND s.iniValid = @anoMes ) AS Result ON AF.cgc = Result.CNPJ WHERE AF.CODEMP = @emp AND AF.CODFIRMA = @fir AND AF.ANO = @ano AND AF.MES = @mes"
                ' Ano and Mes are passed separately for AFPAI02 and combined as anoMes for the
                ' S1005 join, so both sides use the same period.
                sqlReturnFolha = banco.Query(Of S1005Mapping)(selectFolha, New With {.emp = [Shared].Empresa, .fir = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, .anoMes = AnoMes}).ToList
                Return sqlReturnFolha
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns, as a string, the IDOperacao of the one S1005 row with this CNPJ, iniValid and exact
    ''' dataHora. No row gives Nothing. More than one row makes SingleOrDefault throw, and the Catch
    ''' then returns an empty string.
    ''' </summary>
    Public Function RetornaIDOperacao(ByVal cnpj As String, ByVal iniValid As String, ByVal DataHora As DateTime) As String
        Try
            Using bancoESocial = New Connection().bancoESocial
                Dim sqlselectIDOperacao As String
                Dim sqlreturnIDOperacao As String
                sqlselectIDOperacao = "SELECT IDOperacao FROM S1005 WHERE cnpj = @cnpj AND iniValid = @iniValid AND dataHora = @dataHora"
                sqlreturnIDOperacao = bancoESocial.Query(Of String)(sqlselectIDOperacao, New With {.cnpj = cnpj, .iniValid = iniValid, .dataHora = DataHora}).SingleOrDefault()
                Return sqlreturnIDOperacao
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns every successful row (idTipoRetorno 1) of the current TipoAmbiente across all
    ''' periods, oldest dataHora first. It also selects nrInsc, which the period queries do not.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S1005Mapping)
        Try
            Using bancoESocial = New Connection().bancoESocial
                Dim selectString As String
                Dim sqlReturn As List(Of S1005Mapping)
                selectString = "SELECT S.CNPJ, S.cnaePrep, s.nomeFirma, s.aliqRat, s.fap, s.nrInsc, S.iniValid, S.protocolo, S.retornoProcessamento, S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo, s.idOperacao FROM S1005 S WHERE S.idTipoRetorno = 1 and s.tpAmb = " & [Shared].TipoAmbiente & " ORDER BY S.dataHora"
                sqlReturn = bancoESocial.Query(Of S1005Mapping)(selectString).ToList
                Return sqlReturn
            End Using
        Catch ex As Exception
            MsgBox("Erro ao carregar eventos pendentes!", MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns the two lists into the S1005 work list for the period, always matching on CNPJ plus
    ''' IniValid. Each payroll establishment becomes an inclusion, an alteration, or a carried-over
    ''' rejected or pending entry. Each successful or pending eSocial row with no payroll match
    ''' becomes an exclusion (IDOperacao 4) or stays pending. A successful matched row with
    ''' unchanged data adds nothing.
    ''' </summary>
    Public Function RETORNA_DADOSVs1_0() As List(Of S1005Mapping)
        Dim tabelaCargos As New List(Of S1005Mapping)
        ' This method has no Try and does not check either list, so a loader that returned Nothing
        ' after an error surfaces here as a NullReferenceException at the Count or For Each below.
        Dim TabelaS1005 As List(Of S1005Mapping) = New S1005Business().ListESocialVs1_0()
        Dim TabelaFolha As List(Of S1005Mapping) = New S1005Business().ListFolhaVs1_0()
        ' New entries get this Ano-MM period even when ListESocialVs1_0 loaded the fixed
        ' initial-load period, because this AnoMes ignores EnviarCargaInicialEsocial.
        Dim AnoMes As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
        'compara as tables do eSocial e da folha, se for vazia significa que é a primeira inclusão de um evento e irá incluir tudo que tem na folha
        If TabelaS1005.Count = 0 Then
            ' With no eSocial rows, every payroll row becomes an inclusion marked Aguardando Envio
            ' and NAO_GERADO. Fields the payroll query does not select, such as IdESocial,
            ' Protocolo and numeroRecibo, keep the mapping's defaults.
            For Each Linha In TabelaFolha
                Dim mapping As New S1005Mapping()
                mapping.CNPJ = Linha.CNPJ
                mapping.IniValid = AnoMes
                mapping.CnaePrep = Linha.CnaePrep
                mapping.AliqRat = Linha.AliqRat
                mapping.Fap = Linha.Fap
                mapping.nomeFirma = Linha.nomeFirma
                mapping.IdESocial = Linha.IdESocial
                mapping.Protocolo = Linha.Protocolo
                mapping.retornoProcessamento = Linha.retornoProcessamento
                mapping.mensagemProcessamento = Linha.mensagemProcessamento
                mapping.SituacaoEnvio = "Aguardando Envio"
                mapping.idTipoRetorno = TipoRetorno.NAO_GERADO
                mapping.numeroRecibo = Linha.numeroRecibo
                mapping.IDOperacao = OperacaoEvento.INCLUSAO
                tabelaCargos.Add(mapping)
            Next
        Else
            'Compara se a entrada com o mesmo ID de evento é unica ou duplicada
            For Each linhaFolha In TabelaFolha
                ' Worked case: a payroll row for CNPJ X whose iniValid is Nothing (not sent this
                ' period) compares unequal to every eSocial IniValid. Its count is therefore 0,
                ' and X is added as an inclusion with IniValid set to the period.
                Dim count As Integer = TabelaS1005.Where(Function(x) x.CNPJ = linhaFolha.CNPJ And x.IniValid = linhaFolha.IniValid).Count
                'se a quantidade de ID do evento estiver zerado então é uma informação nova e será inserida
                If count = 0 Then
                    Dim mapping As New S1005Mapping()
                    mapping.CNPJ = linhaFolha.CNPJ
                    mapping.IniValid = AnoMes
                    mapping.CnaePrep = linhaFolha.CnaePrep
                    mapping.AliqRat = linhaFolha.AliqRat
                    mapping.Fap = linhaFolha.Fap
                    mapping.nomeFirma = linhaFolha.nomeFirma
                    mapping.IdESocial = linhaFolha.IdESocial
                    mapping.Protocolo = linhaFolha.Protocolo
                    mapping.retornoProcessamento = linhaFolha.retornoProcessamento
                    mapping.mensagemProcessamento = linhaFolha.mensagemProcessamento
                    mapping.SituacaoEnvio = "Aguardando Envio"
                    mapping.idTipoRetorno = TipoRetorno.NAO_GERADO
                    mapping.numeroRecibo = linhaFolha.numeroRecibo
                    mapping.IDOperacao = OperacaoEvento.INCLUSAO
                    tabelaCargos.Add(mapping)
                Else
                    ' SingleOrDefault throws if two eSocial rows share the CNPJ and IniValid, as
                    ' when two rows tie on the newest dataHora. IDOperacao is then read again from
                    ' the database for that exact dataHora before the tests below.
                    Dim linhaS1005 As S1005Mapping = TabelaS1005.Where(Function(x) x.CNPJ = linhaFolha.CNPJ And x.IniValid = linhaFolha.IniValid).SingleOrDefault
                    'adiciona a propriedade IDOPERACAO no linhaS1005
                    linhaS1005.IDOperacao = New S1005Business().RetornaIDOperacao(linhaS1005.CNPJ, linhaS1005.IniValid, linhaS1005.dataHora)
                    ' A successful exclusion (IDOperacao 4) that still has a payroll row is
                    ' offered again as a new inclusion for the period, filled from the payroll
                    ' row.
                    If linhaS1005.idTipoRetorno = TipoRetorno.SUCESSO And linhaS1005.IDOperacao = 4 Then
                        Dim mapping As New S1005Mapping()
                        mapping.CNPJ = linhaFolha.CNPJ
                        mapping.IniValid = AnoMes
                        mapping.CnaePrep = linhaFolha.CnaePrep
                        mapping.AliqRat = linhaFolha.AliqRat
                        mapping.Fap = linhaFolha.Fap
                        mapping.nomeFirma = linhaFolha.nomeFirma
                        mapping.IdESocial = linhaFolha.IdESocial
                        mapping.Protocolo = linhaFolha.Protocolo
                        mapping.retornoProcessamento = linhaFolha.retornoProcessamento
                        mapping.mensagemProcessamento = linhaFolha.mensagemProcessamento
                        mapping.SituacaoEnvio = "Aguardando Envio"
                        mapping.idTipoRetorno = TipoRetorno.NAO_GERADO
                        mapping.numeroRecibo = linhaFolha.numeroRecibo
                        mapping.IDOperacao = OperacaoEvento.INCLUSAO
                        tabelaCargos.Add(mapping)
                    ElseIf (linhaFolha.AliqRat <> linhaS1005.AliqRat Or linhaFolha.CNPJ <> linhaS1005.CNPJ Or linhaFolha.CnaePrep <> linhaS1005.CnaePrep Or linhaFolha.Fap <> linhaS1005.Fap) And (linhaS1005.IDOperacao = "1" Or linhaS1005.IDOperacao = "2") And linhaS1005.idTipoRetorno = TipoRetorno.SUCESSO Then
                        Dim mapping As New S1005Mapping()
                        mapping.CNPJ = linhaFolha.CNPJ
                        mapping.IniValid = linhaS1005.IniValid
                        mapping.CnaePrep = linhaFolha.CnaePrep
                        mapping.AliqRat = linhaFolha.AliqRat
                        mapping.Fap = linhaFolha.Fap
                        mapping.nomeFirma = linhaFolha.nomeFirma
                        mapping.IdESocial = linhaS1005.IdESocial
                        mapping.Protocolo = linhaS1005.Protocolo
                        mapping.retornoProcessamento = linhaS1005.retornoProcessamento
                        mapping.mensagemProcessamento = linhaS1005.mensagemProcessamento
                        mapping.SituacaoEnvio = "Aguardando Envio"
                        mapping.idTipoRetorno = TipoRetorno.NAO_GERADO
                        mapping.numeroRecibo = linhaS1005.numeroRecibo
                        mapping.IDOperacao = OperacaoEvento.ALTERACAO
                        tabelaCargos.Add(mapping)
                    ElseIf linhaS1005.idTipoRetorno = TipoRetorno.REJEITADOS Then
                        Dim mapping As New S1005Mapping()
                        mapping.CNPJ = linhaFolha.CNPJ
                        mapping.IniValid = linhaS1005.IniValid
                        mapping.CnaePrep = linhaFolha.CnaePrep
                        mapping.AliqRat = linhaFolha.AliqRat
                        mapping.Fap = linhaFolha.Fap
                        mapping.nomeFirma = linhaFolha.nomeFirma
                        mapping.IdESocial = linhaS1005.IdESocial
                        mapping.Protocolo = linhaS1005.Protocolo
                        mapping.retornoProcessamento = linhaS1005.retornoProcessamento
                        mapping.mensagemProcessamento = linhaS1005.mensagemProcessamento
                        mapping.SituacaoEnvio = "Rejeitado"
                        mapping.idTipoRetorno = TipoRetorno.REJEITADOS
                        mapping.numeroRecibo = linhaS1005.numeroRecibo
                        mapping.IDOperacao = linhaS1005.IDOperacao
                        tabelaCargos.Add(mapping)
                    ElseIf linhaS1005.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                        Dim mapping As New S1005Mapping()
                        mapping.CNPJ = linhaFolha.CNPJ
                        mapping.IniValid = linhaS1005.IniValid
                        mapping.CnaePrep = linhaFolha.CnaePrep
                        mapping.AliqRat = linhaFolha.AliqRat
                        mapping.Fap = linhaFolha.Fap
                        mapping.nomeFirma = linhaFolha.nomeFirma
                        mapping.IdESocial = linhaS1005.IdESocial
                        mapping.Protocolo = linhaS1005.Protocolo
                        mapping.retornoProcessamento = linhaS1005.retornoProcessamento
                        mapping.mensagemProcessamento = linhaS1005.mensagemProcessamento
                        mapping.SituacaoEnvio = "Aguardando Processamento"
                        mapping.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                        mapping.numeroRecibo = linhaS1005.numeroRecibo
                        mapping.IDOperacao = linhaS1005.IDOperacao
                        tabelaCargos.Add(mapping)
                    End If
                End If
            Next
            ' Only successful or pending eSocial rows can produce entries in this second pass;
            ' rejected or not-generated rows without payroll data are left out.
            TabelaS1005 = TabelaS1005.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList
            For Each linhaS1005 In TabelaS1005
                ' Rows that matched a payroll row were handled in the first loop, so only rows
                ' whose CNPJ and IniValid appear nowhere in payroll go on. This keeps an
                ' establishment from being listed twice.
                Dim count As Integer = TabelaFolha.Where(Function(x) x.CNPJ = linhaS1005.CNPJ And x.IniValid = linhaS1005.IniValid).Count
                If count = 0 Then
                    ' A successful row that is not already an exclusion becomes a pending
                    ' exclusion (IDOperacao 4) built entirely from the stored data. A successful
                    ' exclusion adds nothing, so a removed establishment is not removed again.
                    If linhaS1005.idTipoRetorno = TipoRetorno.SUCESSO And Not linhaS1005.IDOperacao = 4 Then
                        Dim mapping As New S1005Mapping()
                        mapping.CNPJ = linhaS1005.CNPJ
                        mapping.IniValid = linhaS1005.IniValid
                        mapping.CnaePrep = linhaS1005.CnaePrep
                        mapping.AliqRat = linhaS1005.AliqRat
                        mapping.Fap = linhaS1005.Fap
                        mapping.nomeFirma = linhaS1005.nomeFirma
                        mapping.IdESocial = linhaS1005.IdESocial
                        mapping.Protocolo = linhaS1005.Protocolo
                        mapping.retornoProcessamento = linhaS1005.retornoProcessamento
                        mapping.mensagemProcessamento = linhaS1005.mensagemProcessamento
                        mapping.SituacaoEnvio = "Aguardando Envio"
                        mapping.idTipoRetorno = TipoRetorno.NAO_GERADO
                        mapping.numeroRecibo = linhaS1005.numeroRecibo
                        mapping.IDOperacao = 4
                        tabelaCargos.Add(mapping)
                    ElseIf linhaS1005.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                        Dim mapping As New S1005Mapping()
                        mapping.CNPJ = linhaS1005.CNPJ
                        mapping.IniValid = linhaS1005.IniValid
                        mapping.CnaePrep = linhaS1005.CnaePrep
                        mapping.AliqRat = linhaS1005.AliqRat
                        mapping.Fap = linhaS1005.Fap
                        mapping.nomeFirma = linhaS1005.nomeFirma
                        mapping.IdESocial = linhaS1005.IdESocial
                        mapping.Protocolo = linhaS1005.Protocolo
                        mapping.retornoProcessamento = linhaS1005.retornoProcessamento
                        mapping.mensagemProcessamento = linhaS1005.mensagemProcessamento
                        mapping.SituacaoEnvio = "Aguardando Processamento"
                        mapping.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                        mapping.numeroRecibo = linhaS1005.numeroRecibo
                        mapping.IDOperacao = linhaS1005.IDOperacao
                        tabelaCargos.Add(mapping)
                    End If
                End If
            Next
        End If
        ' The list may be empty when both sources are empty or every matched row is unchanged and
        ' successful.
        Return tabelaCargos
    End Function

    ''' <summary>
    ''' Deletes every S1005 row whose tpAmb is 2, whatever [Shared].TipoAmbiente holds. Returns True
    ''' when at least one row was deleted, and False when none were or after an error.
    ''' </summary>
    Public Function LimpaBase() As Boolean
        Try
            Using bancoESocial = New Connection().bancoESocial
                Dim DeleteString As String = "delete from S1005 where tpAmb = 2"
                Return bancoESocial.Execute(DeleteString) <> 0
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the grid rows for S1005 from the two lists passed in, using the RETORNA_DADOSVs1_0
    ''' rules plus one more: a successful unchanged row is shown as Concluído instead of being left
    ''' out. Each Evento carries the event name and description, the group from Utils.GetGrupo and
    ''' CNPJ - nomeFirma as Observacao. Any exception, including a Nothing list, is shown and yields
    ''' an empty list.
    ''' </summary>
    Public Function mostraGridS1005(ListESocial As List(Of S1005Mapping), ListFolha As List(Of S1005Mapping)) As List(Of Evento)
        Try
            Dim tabela As New List(Of Evento)
            'Caso seja vazia significa que é a primeira inclusão de um evento e irá incluir tudo que tem na folha
            If ListESocial.Count = 0 Then
                For Each Linha In ListFolha
                    Dim evento As New Evento()
                    evento.Nome = "S1005"
                    evento.Descricao = "Tabela de Estabelecimentos, Obras ou Unidades de Orgãos Públicos"
                    ' New inclusions get empty IniValid, Protocolo, XmlRetorno, NumeroRecibo and
                    ' Id; only entries found in ListESocial fill these.
                    evento.IniValid = ""
                    evento.Grupo = New Utils().GetGrupo(evento.Nome)
                    ' Schema is the evtTabEstab namespace followed by what Utils.RetornaVersaoXSD
                    ' returns for this event's XSD name and [Shared].VersaoEsocial.
                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabEstab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                    evento.XSD = Utils.eventoXml(evento.Nome)
                    evento.Protocolo = ""
                    evento.XmlRetorno = ""
                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                    evento.SituacaoEnvio = "Aguardando Envio"
                    evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                    evento.NumeroRecibo = ""
                    evento.Observacao = Linha.CNPJ & " - " & Linha.nomeFirma
                    evento.Id = ""
                    tabela.Add(evento)
                Next
            Else
                'Compara se a entrada com o mesmo ID de evento é unica ou duplicada
                For Each linhaFolha In ListFolha
                    ' A payroll row with iniValid Nothing matches no eSocial row and falls into
                    ' the inclusion branch.
                    Dim count As Integer = ListESocial.Where(Function(x) x.CNPJ = linhaFolha.CNPJ And x.IniValid = linhaFolha.IniValid).Count
                    'se a quantidade de ID do evento estiver zerado então é uma informação nova e será inserida
                    If count = 0 Then
                        Dim evento As New Evento()
                        evento.Nome = "S1005"
                        evento.Descricao = "Tabela de Estabelecimentos, Obras ou Unidades de Orgãos Públicos"
                        evento.IniValid = ""
                        evento.Grupo = New Utils().GetGrupo(evento.Nome)
                        evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabEstab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                        evento.XSD = Utils.eventoXml(evento.Nome)
                        evento.Protocolo = ""
                        evento.XmlRetorno = ""
                        evento.IDOperacao = OperacaoEvento.INCLUSAO
                        evento.SituacaoEnvio = "Aguardando Envio"
                        evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                        evento.NumeroRecibo = ""
                        evento.Observacao = linhaFolha.CNPJ & " - " & linhaFolha.nomeFirma
                        evento.Id = ""
                        tabela.Add(evento)
                    Else
                        Dim linha As S1005Mapping = ListESocial.Where(Function(x) x.CNPJ = linhaFolha.CNPJ And x.IniValid = linhaFolha.IniValid).SingleOrDefault
                        ' As in RETORNA_DADOSVs1_0, IDOperacao is read again for the exact
                        ' dataHora before the tests. If two rows share one CNPJ and IniValid,
                        ' SingleOrDefault throws and the whole grid comes back empty.
                        linha.IDOperacao = New S1005Business().RetornaIDOperacao(linha.CNPJ, linha.IniValid, linha.dataHora)
                        If linha.idTipoRetorno = TipoRetorno.SUCESSO And linha.IDOperacao = 4 Then
                            Dim evento As New Evento()
                            evento.Nome = "S1005"
                            evento.Descricao = "Tabela de Estabelecimentos, Obras ou Unidades de Orgãos Públicos"
                            evento.IniValid = ""
                            evento.Grupo = New Utils().GetGrupo(evento.Nome)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabEstab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = ""
                            evento.XmlRetorno = ""
                            evento.IDOperacao = OperacaoEvento.INCLUSAO
                            evento.SituacaoEnvio = "Aguardando Envio"
                            evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                            evento.NumeroRecibo = ""
                            evento.Observacao = linhaFolha.CNPJ & " - " & linhaFolha.nomeFirma
                            evento.Id = ""
                            tabela.Add(evento)
                        ElseIf (linhaFolha.AliqRat <> linha.AliqRat Or linhaFolha.CNPJ <> linha.CNPJ Or linhaFolha.CnaePrep <> linha.CnaePrep Or linhaFolha.Fap <> linha.Fap) And (linha.IDOperacao = "1" Or linha.IDOperacao = "2") And linha.idTipoRetorno = TipoRetorno.SUCESSO Then
                            Dim evento As New Evento()
                            evento.Nome = "S1005"
                            evento.Descricao = "Tabela de Estabelecimentos, Obras ou Unidades de Orgãos Públicos"
                            evento.IniValid = linha.IniValid
                            evento.Grupo = New Utils().GetGrupo(evento.Nome)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabEstab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = linha.Protocolo
                            evento.XmlRetorno = linha.mensagemProcessamento
                            evento.IDOperacao = OperacaoEvento.ALTERACAO
                            evento.SituacaoEnvio = "Aguardando Envio"
                            evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                            evento.NumeroRecibo = linha.numeroRecibo
                            evento.Observacao = linhaFolha.CNPJ & " - " & linhaFolha.nomeFirma
                            evento.Id = linha.IdESocial
                            tabela.Add(evento)
                        ElseIf linha.idTipoRetorno = TipoRetorno.SUCESSO Then
                            Dim evento As New Evento()
                            evento.Nome = "S1005"
                            evento.Descricao = "Tabela de Estabelecimentos, Obras ou Unidades de Orgãos Públicos"
                            evento.IniValid = linha.IniValid
                            evento.Grupo = New Utils().GetGrupo(evento.Nome)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabEstab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = linha.Protocolo
                            evento.XmlRetorno = linha.mensagemProcessamento
                            evento.IDOperacao = linha.IDOperacao
                            evento.SituacaoEnvio = "Concluído"
                            evento.idTipoRetorno = TipoRetorno.SUCESSO
                            evento.NumeroRecibo = linha.numeroRecibo
                            evento.Observacao = linhaFolha.CNPJ & " - " & linhaFolha.nomeFirma
                            evento.Id = linha.IdESocial
                            tabela.Add(evento)
                        ElseIf linha.idTipoRetorno = TipoRetorno.REJEITADOS Then
                            Dim evento As New Evento()
                            evento.Nome = "S1005"
                            evento.Descricao = "Tabela de Estabelecimentos, Obras ou Unidades de Orgãos Públicos"
                            evento.IniValid = linha.IniValid
                            evento.Grupo = New Utils().GetGrupo(evento.Nome)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabEstab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = linha.Protocolo
                            evento.XmlRetorno = linha.mensagemProcessamento
                            evento.IDOperacao = linha.IDOperacao
                            evento.SituacaoEnvio = "Rejeitado"
                            evento.idTipoRetorno = TipoRetorno.REJEITADOS
                            evento.NumeroRecibo = linha.numeroRecibo
                            evento.Observacao = linhaFolha.CNPJ & " - " & linhaFolha.nomeFirma
                            evento.Id = linha.IdESocial
                            tabela.Add(evento)
                        ElseIf linha.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            Dim evento As New Evento()
                            evento.Nome = "S1005"
                            evento.Descricao = "Tabela de Estabelecimentos, Obras ou Unidades de Orgãos Públicos"
                            evento.IniValid = linha.IniValid
                            evento.Grupo = New Utils().GetGrupo(evento.Nome)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabEstab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = linha.Protocolo
                            evento.XmlRetorno = linha.mensagemProcessamento
                            evento.IDOperacao = linha.IDOperacao
                            evento.SituacaoEnvio = "Aguardando Processamento"
                            evento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            evento.NumeroRecibo = linha.numeroRecibo
                            evento.Observacao = linhaFolha.CNPJ & " - " & linhaFolha.nomeFirma
                            evento.Id = linha.IdESocial
                            tabela.Add(evento)
                        End If
                    End If
                Next
                ' The second pass follows the RETORNA_DADOSVs1_0 rules. Only successful or pending
                ' rows with no payroll match are shown, either as a pending exclusion (IDOperacao
                ' 4) or as Aguardando Processamento.
                ListESocial = ListESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList
                For Each linha In ListESocial
                    Dim count As Integer = ListFolha.Where(Function(x) x.CNPJ = linha.CNPJ And x.IniValid = linha.IniValid).Count
                    If count = 0 Then
                        If linha.idTipoRetorno = TipoRetorno.SUCESSO And Not linha.IDOperacao = 4 Then
                            Dim evento As New Evento()
                            evento.Nome = "S1005"
                            evento.Descricao = "Tabela de Estabelecimentos, Obras ou Unidades de Orgãos Públicos"
                            evento.IniValid = linha.IniValid
                            evento.Grupo = New Utils().GetGrupo(evento.Nome)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabEstab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = linha.Protocolo
                            evento.XmlRetorno = linha.mensagemProcessamento
                            evento.IDOperacao = 4
                            evento.SituacaoEnvio = "Aguardando Envio"
                            evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                            evento.NumeroRecibo = linha.numeroRecibo
                            evento.Observacao = linha.CNPJ & " - " & linha.nomeFirma
                            evento.Id = linha.IdESocial
                            tabela.Add(evento)
                        ElseIf linha.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            Dim evento As New Evento()
                            evento.Nome = "S1005"
                            evento.Descricao = "Tabela de Estabelecimentos, Obras ou Unidades de Orgãos Públicos"
                            evento.IniValid = linha.IniValid
                            evento.Grupo = New Utils().GetGrupo(evento.Nome)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabEstab/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), [Shared].VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = linha.Protocolo
                            evento.XmlRetorno = linha.mensagemProcessamento
                            evento.IDOperacao = linha.IDOperacao
                            evento.SituacaoEnvio = "Aguardando Processamento"
                            evento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            evento.NumeroRecibo = linha.numeroRecibo
                            evento.Observacao = linha.CNPJ & " - " & linha.nomeFirma
                            evento.Id = linha.IdESocial
                            tabela.Add(evento)
                        End If
                    End If
                Next
            End If
            Return tabela
        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim tabela As New List(Of Evento)
            Return tabela
        End Try
    End Function
#End Region
#Region "v2_5"
    ''' <summary>
    ''' Same query as ListESocialVs1_0, but the period is always Ano-MM; there is no initial-load
    ''' switch.
    ''' </summary>
    Public Function ListESocialv2_5() As List(Of S1005Mapping)
        Try
            Using bancoESocial = New Connection().bancoESocial
                Dim selectString As String
                Dim sqlReturn As List(Of S1005Mapping)
                Dim AnoMes As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                selectString = "SELECT S.CNPJ, S.iniValid, s.cnaePrep, s.aliqRat, s.fap, S.protocolo, S.retornoProcessamento, S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo, s.idOperacao, s.nomeFirma FROM S1005 S INNER JOIN( SELECT cnpj, iniValid, MAX ( dataHora) AS dataHora FROM S1005 where tpAmb = " & [Shared].TipoAmbiente & " GROUP BY cnpj, iniValid ) AS TB ON TB.cnpj = S.CNPJ AND TB.iniValid = S.iniValid AND TB.dataHora = S.dataHora WHERE s.inivalid = @anoMes ORDER BY S.dataHora DESC"
                sqlReturn = bancoESocial.Query(Of S1005Mapping)(selectString, New With {.anoMes = AnoMes}).ToList
                Return sqlReturn
            End Using
        Catch ex As Exception
            MsgBox("Erro ao carregar eventos pendentes!", MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same payroll query as ListFolhaVs1_0, with the period always Ano-MM.
    ''' </summary>
    Public Function ListFolhaV2_5() As List(Of S1005Mapping)
        Try
            Using banco = New Connection().banco
                Dim selectFolha As String
                Dim sqlReturnFolha As List(Of S1005Mapping)
                Dim AnoMes As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                selectFolha = "SELECT AF.CGC AS CNPJ, AF.NOMFIRMA AS nomeFirma, Result.iniValid, AF.ATECONPR AS CnaePrep, af.FAP as fap FROM AFPAI02 AF LEFT JOIN( SELECT S.CNPJ, S.iniValid, s.cnaePrep, s.aliqRat, s.fap, S.protocolo, S.retornoProcessamento, S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo, s.idOperacao FROM " & [Shared].BancoDeDadoESocial & ".dbo.S1005 S INNER JOIN ( SELECT cnpj, iniValid, MAX ( dataHora) AS dataHora FROM " & [Shared].BancoDeDadoESocial & ".dbo.S1005 GROUP BY cnpj, iniValid ) AS TB ON TB.cnpj = S.CNPJ AND TB.iniValid = S.iniValid AND TB.dataHora = S.dataHora AND s.iniValid = @anoMes ) AS Result ON AF.cgc = Result.CNPJ WHERE AF.CODEMP = @emp AND AF.CODFIRMA = @fir AND AF.ANO = @ano AND AF.MES = @mes"
                sqlReturnFolha = banco.Query(Of S1005Mapping)(selectFolha, New With {.emp = [Shared].Empresa, .fir = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, .anoMes = AnoMes}).ToList
                Return sqlReturnFolha
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same decision rules as RETORNA_DADOSVs1_0, fed by the v2_5 loaders. Here the loaders and the
    ''' IniValid given to new entries share the same Ano-MM period.
    ''' </summary>
    Public Function RETORNA_DADOSv2_5() As List(Of S1005Mapping)
        Dim tabelaCargos As New List(Of S1005Mapping)
        Dim TabelaS1005 As List(Of S1005Mapping) = New S1005Business().ListESocialv2_5()
        Dim TabelaFolha As List(Of S1005Mapping) = New S1005Business().ListFolhaV2_5()
        Dim AnoMes As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
        'compara as tables do eSocial e da folha, se for vazia significa que é a primeira inclusão de um evento e irá incluir tudo que tem na folha
        If TabelaS1005.Count = 0 Then
            ' With no eSocial rows for the period, every payroll row becomes an inclusion marked
            ' Aguardando Envio.
            For Each Linha In TabelaFolha
                Dim mapping As New S1005Mapping()
                mapping.CNPJ = Linha.CNPJ
                mapping.IniValid = AnoMes
                mapping.CnaePrep = Linha.CnaePrep
                mapping.AliqRat = Linha.AliqRat
                mapping.Fap = Linha.Fap
                mapping.nomeFirma = Linha.nomeFirma
                mapping.IdESocial = Linha.IdESocial
                mapping.Protocolo = Linha.Protocolo
                mapping.retornoProcessamento = Linha.retornoProcessamento
                mapping.mensagemProcessamento = Linha.mensagemProcessamento
                mapping.SituacaoEnvio = "Aguardando Envio"
                mapping.idTipoRetorno = TipoRetorno.NAO_GERADO
                mapping.numeroRecibo = Linha.numeroRecibo
                mapping.IDOperacao = OperacaoEvento.INCLUSAO
                tabelaCargos.Add(mapping)
            Next
        Else
            'Compara se a entrada com o mesmo ID de evento é unica ou duplicada
            For Each linhaFolha In TabelaFolha
                Dim count As Integer = TabelaS1005.Where(Function(x) x.CNPJ = linhaFolha.CNPJ And x.IniValid = linhaFolha.IniValid).Count
                'se a quantidade de ID do evento estiver zerado então é uma informação nova e será inserida
                If count = 0 Then
                    Dim mapping As New S1005Mapping()
                    mapping.CNPJ = linhaFolha.CNPJ
                    mapping.IniValid = AnoMes
                    mapping.CnaePrep = linhaFolha.CnaePrep
                    mapping.AliqRat = linhaFolha.AliqRat
                    mapping.Fap = linhaFolha.Fap
                    mapping.nomeFirma = linhaFolha.nomeFirma
                    mapping.IdESocial = linhaFolha.IdESocial
                    mapping.Protocolo = linhaFolha.Protocolo
                    mapping.retornoProcessamento = linhaFolha.retornoProcessamento
                    mapping.mensagemProcessamento = linhaFolha.mensagemProcessamento
                    mapping.SituacaoEnvio = "Aguardando Envio"
                    mapping.idTipoRetorno = TipoRetorno.NAO_GERADO
                    mapping.numeroRecibo = linhaFolha.numeroRecibo
                    mapping.IDOperacao = OperacaoEvento.INCLUSAO
                    tabelaCargos.Add(mapping)
                Else
                    ' The same tie rule and fresh read of IDOperacao apply as in
                    ' RETORNA_DADOSVs1_0.
                    Dim linhaS1005 As S1005Mapping = TabelaS1005.Where(Function(x) x.CNPJ = linhaFolha.CNPJ And x.IniValid = linhaFolha.IniValid).SingleOrDefault
                    'adiciona a propriedade IDOPERACAO no linhaS1005
                    linhaS1005.IDOperacao = New S1005Business().RetornaIDOperacao(linhaS1005.CNPJ, linhaS1005.IniValid, linhaS1005.dataHora)
                    If linhaS1005.idTipoRetorno = TipoRetorno.SUCESSO And linhaS1005.IDOperacao = 4 Then
                        Dim mapping As New S1005Mapping()
                        mapping.CNPJ = linhaFolha.CNPJ
                        mapping.IniValid = AnoMes
                        mapping.CnaePrep = linhaFolha.CnaePrep
                        mapping.AliqRat = linhaFolha.AliqRat
                        mapping.Fap = linhaFolha.Fap
                        mapping.nomeFirma = linhaFolha.nomeFirma
                        mapping.IdESocial = linhaFolha.IdESocial
                        mapping.Protocolo = linhaFolha.Protocolo
                        mapping.retornoProcessamento = linhaFolha.retornoProcessamento
                        mapping.mensagemProcessamento = linhaFolha.mensagemProcessamento
                        mapping.SituacaoEnvio = "Aguardando Envio"
                        mapping.idTipoRetorno = TipoRetorno.NAO_GERADO
                        mapping.numeroRecibo = linhaFolha.numeroRecibo
                        mapping.IDOperacao = OperacaoEvento.INCLUSAO
                        tabelaCargos.Add(mapping)
                    ElseIf (linhaFolha.AliqRat <> linhaS1005.AliqRat Or linhaFolha.CNPJ <> linhaS1005.CNPJ Or linhaFolha.CnaePrep <> linhaS1005.CnaePrep Or linhaFolha.Fap <> linhaS1005.Fap) And (linhaS1005.IDOperacao = "1" Or linhaS1005.IDOperacao = "2") And linhaS1005.idTipoRetorno = TipoRetorno.SUCESSO Then
                        Dim mapping As New S1005Mapping()
                        mapping.CNPJ = linhaFolha.CNPJ
                        mapping.IniValid = linhaS1005.IniValid
                        mapping.CnaePrep = linhaFolha.CnaePrep
                        mapping.AliqRat = linhaFolha.AliqRat
                        mapping.Fap = linhaFolha.Fap
                        mapping.nomeFirma = linhaFolha.nomeFirma
                        mapping.IdESocial = linhaS1005.IdESocial
                        mapping.Protocolo = linhaS1005.Protocolo
                        mapping.retornoProcessamento = linhaS1005.retornoProcessamento
                        mapping.mensagemProcessamento = linhaS1005.mensagemProcessamento
                        mapping.SituacaoEnvio = "Aguardando Envio"
                        mapping.idTipoRetorno = TipoRetorno.NAO_GERADO
                        mapping.numeroRecibo = linhaS1005.numeroRecibo
                        mapping.IDOperacao = OperacaoEvento.ALTERACAO
                        tabelaCargos.Add(mapping)
                    ElseIf linhaS1005.idTipoRetorno = TipoRetorno.REJEITADOS Then
                        Dim mapping As New S1005Mapping()
                        mapping.CNPJ = linhaFolha.CNPJ
                        mapping.IniValid = linhaS1005.IniValid
                        mapping.CnaePrep = linhaFolha.CnaePrep
                        mapping.AliqRat = linhaFolha.AliqRat
                        mapping.Fap = linhaFolha.Fap
                        mapping.nomeFirma = linhaFolha.nomeFirma
                        mapping.IdESocial = linhaS1005.IdESocial
                        mapping.Protocolo = linhaS1005.Protocolo
                        mapping.retornoProcessamento = linhaS1005.retornoProcessamento
                        mapping.mensagemProcessamento = linhaS1005.mensagemProcessamento
                        mapping.SituacaoEnvio = "Rejeitado"
                        mapping.idTipoRetorno = TipoRetorno.REJEITADOS
                        mapping.numeroRecibo = linhaS1005.numeroRecibo
                        mapping.IDOperacao = linhaS1005.IDOperacao
                        tabelaCargos.Add(mapping)
                    ElseIf linhaS1005.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                        Dim mapping As New S1005Mapping()
                        mapping.CNPJ = linhaFolha.CNPJ
                        mapping.IniValid = linhaS1005.IniValid
                        mapping.CnaePrep = linhaFolha.CnaePrep
                        mapping.AliqRat = linhaFolha.AliqRat
                        mapping.Fap = linhaFolha.Fap
                        mapping.nomeFirma = linhaFolha.nomeFirma
                        mapping.IdESocial = linhaS1005.IdESocial
                        mapping.Protocolo = linhaS1005.Protocolo
                        mapping.retornoProcessamento = linhaS1005.retornoProcessamento
                        mapping.mensagemProcessamento = linhaS1005.mensagemProcessamento
                        mapping.SituacaoEnvio = "Aguardando Processamento"
                        mapping.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                        mapping.numeroRecibo = linhaS1005.numeroRecibo
                        mapping.IDOperacao = linhaS1005.IDOperacao
                        tabelaCargos.Add(mapping)
                    End If
                End If
            Next
            ' The second pass covers successful or pending rows with no payroll match, turning
            ' successful non-exclusions into pending exclusions (IDOperacao 4).
            TabelaS1005 = TabelaS1005.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList
            For Each linhaS1005 In TabelaS1005
                Dim count As Integer = TabelaFolha.Where(Function(x) x.CNPJ = linhaS1005.CNPJ And x.IniValid = linhaS1005.IniValid).Count
                If count = 0 Then
                    If linhaS1005.idTipoRetorno = TipoRetorno.SUCESSO And Not linhaS1005.IDOperacao = 4 Then
                        Dim mapping As New S1005Mapping()
                        mapping.CNPJ = linhaS1005.CNPJ
                        mapping.IniValid = linhaS1005.IniValid
                        mapping.CnaePrep = linhaS1005.CnaePrep
                        mapping.AliqRat = linhaS1005.AliqRat
                        mapping.Fap = linhaS1005.Fap
                        mapping.nomeFirma = linhaS1005.nomeFirma
                        mapping.IdESocial = linhaS1005.IdESocial
                        mapping.Protocolo = linhaS1005.Protocolo
                        mapping.retornoProcessamento = linhaS1005.retornoProcessamento
                        mapping.mensagemProcessamento = linhaS1005.mensagemProcessamento
                        mapping.SituacaoEnvio = "Aguardando Envio"
                        mapping.idTipoRetorno = TipoRetorno.NAO_GERADO
                        mapping.numeroRecibo = linhaS1005.numeroRecibo
                        mapping.IDOperacao = 4
                        tabelaCargos.Add(mapping)
                    ElseIf linhaS1005.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                        Dim mapping As New S1005Mapping()
                        mapping.CNPJ = linhaS1005.CNPJ
                        mapping.IniValid = linhaS1005.IniValid
                        mapping.CnaePrep = linhaS1005.CnaePrep
                        mapping.AliqRat = linhaS1005.AliqRat
                        mapping.Fap = linhaS1005.Fap
                        mapping.nomeFirma = linhaS1005.nomeFirma
                        mapping.IdESocial = linhaS1005.IdESocial
                        mapping.Protocolo = linhaS1005.Protocolo
                        mapping.retornoProcessamento = linhaS1005.retornoProcessamento
                        mapping.mensagemProcessamento = linhaS1005.mensagemProcessamento
                        mapping.SituacaoEnvio = "Aguardando Processamento"
                        mapping.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                        mapping.numeroRecibo = linhaS1005.numeroRecibo
                        mapping.IDOperacao = linhaS1005.IDOperacao
                        tabelaCargos.Add(mapping)
                    End If
                End If
            Next
        End If
        Return tabelaCargos
    End Function
#End Region

    ''' <summary>
    ''' Reads CNPJEFR from InformacaoEmpregador on the payroll connection. An empty table gives
    ''' Nothing, and more than one row makes SingleOrDefault throw, which the Catch also turns into
    ''' Nothing.
    ''' </summary>
    Public Function RetornaCnpj() As String
        Try
            Using banco = New Connection().banco
                Dim selectFolha As String
                Dim sqlReturnFolha As String
                selectFolha = "select InformacaoEmpregador.CNPJEFR FROM InformacaoEmpregador"
                sqlReturnFolha = banco.Query(Of String)(selectFolha).SingleOrDefault
                Return sqlReturnFolha
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one returned S1005 document holding an evento and a recibo, fills an S1005Mapping from
    ''' them and stores it once. Each part is found by element name, reparsed and loaded into a
    ''' DataSet, whose ReadXml infers a DataTable for each element that has children or repeats.
    ''' Later steps therefore read data by table and column names, such as recepcao and dhRecepcao.
    ''' A document with no evtTabEstab id returns Nothing without storing anything. A missing
    ''' evento, recibo, eSocial, recepcao, ideEvento or ideEmpregador element raises an exception
    ''' that the Catch turns into Nothing.
    ''' </summary>
    Public Function DeserializeXML(xml As String) As S1005Mapping
        Try
            ' Linq to xml
            Dim xdoc As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(xml)
            ' Recebe retorno de envio do Evento.
            Dim XmlElementEvento As System.Xml.Linq.XElement = GetElement(xdoc, "evento")
            ' Reparsing the evento element as its own document makes GetElement find the eSocial
            ' element inside it rather than one under recibo, since GetElement returns the first
            ' match in document order.
            Dim xmlString As String = XmlElementEvento.ToString()
            Dim xdocEvento As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(xmlString)
            Dim XmlElementEventoESocial As System.Xml.Linq.XElement = GetElement(xdocEvento, "eSocial")
            Dim xmlEventoESocialString As String = XmlElementEventoESocial.ToString()
            Dim xdocEventoESocial As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(xmlEventoESocialString)

            ' Monta dataset do retorno de envio do Evento.
            Dim dsEvento As New System.Data.DataSet
            ' ReadXml reads through the reader of the reparsed eSocial document, so only the
            ' event's own content becomes tables.
            dsEvento.ReadXml(xdocEventoESocial.CreateReader())

            ' Recebe retorno de envio do Recibo.
            Dim XmlElementRecibo As System.Xml.Linq.XElement = GetElement(xdoc, "recibo")
            Dim xmlReciboCompleto As String = XmlElementRecibo.ToString()
            Dim xdocRecibo As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(xmlReciboCompleto)
            Dim XmlElementReciboESocial As System.Xml.Linq.XElement = GetElement(xdocRecibo, "eSocial")
            Dim xmlReciboString As String = XmlElementReciboESocial.ToString()
            Dim xdocReciboESocial As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Parse(xmlReciboString)

            ' Monta dataset do retorno de envio do Recibo.
            Dim dsRecibo As New System.Data.DataSet
            dsRecibo.ReadXml(xdocReciboESocial.CreateReader())

            ' Cria objeto do evento a ser inserido na base de dados.
            Dim obj As New S1005Mapping
            obj.Usuario = [Shared].UsuarioBanco
            obj.Maquina = System.Environment.MachineName

            ' dhRecepcao and protocoloEnvioLote are read from every recepcao row, so with several
            ' rows the last one wins; CDate converts the text of the receipt time.
            Dim dtDados As DataTable = dsRecibo.Tables("recepcao")
            Dim dhRecebimento As String
            For Each row As DataRow In dtDados.Rows
                dhRecebimento = row.Item("dhRecepcao").ToString
                obj.dataHora = CDate(dhRecebimento)
            Next

            Dim dt As DataTable = dsRecibo.Tables("recepcao")
            Dim protocoloEnvioLote As String
            For Each row As DataRow In dt.Rows
                protocoloEnvioLote = row.Item("protocoloEnvioLote").ToString
                obj.Protocolo = protocoloEnvioLote
            Next

            ' The recibo table exists only when the return contains a receipt. A non-empty
            ' nrRecibo marks the event SUCESSO and keeps the recibo's eSocial XML as the
            ' processing message, while no receipt marks it REJEITADOS.
            Dim dtRecibo As DataTable = dsRecibo.Tables("recibo")
            Dim nrRecibo As String
            If Not IsNothing(dtRecibo) Then
                For Each row As DataRow In dtRecibo.Rows
                    nrRecibo = row.Item("nrRecibo").ToString
                    obj.numeroRecibo = nrRecibo
                Next
            End If
            If Not String.IsNullOrEmpty(obj.numeroRecibo) Then
                obj.idTipoRetorno = TipoRetorno.SUCESSO
                obj.mensagemProcessamento = xmlReciboString
            Else
                obj.idTipoRetorno = TipoRetorno.REJEITADOS
            End If
            ' Inclusion is the default operation. The inclusao, alteracao and exclusao tables
            ' below overwrite it in that order, so if more than one is present the last one
            ' checked wins. retornoProcessamento is True whether the event was accepted or
            ' rejected.
            obj.IDOperacao = OperacaoEvento.INCLUSAO
            obj.retornoProcessamento = True

            ' The event id comes from the id column of the evtTabEstab table. With no such table
            ' or an empty id, the method returns Nothing and stores nothing.
            Dim dtEvento As DataTable = dsEvento.Tables("evtTabEstab")

            If Not IsNothing(dtEvento) Then
                For Each row As DataRow In dtEvento.Rows
                    obj.IdESocial = row.Item("id").ToString()
                Next
            End If

            ' Only when an id is present are the remaining tables read, and from here the
            ' ideEvento and ideEmpregador tables are expected to exist.
            If Not String.IsNullOrEmpty(obj.IdESocial) Then
                Dim dtIdeEvento As DataTable = dsEvento.Tables("ideEvento")
                For Each row As DataRow In dtIdeEvento.Rows
                    obj.tpAmb = row.Item("tpAmb").ToString
                    obj.procEmi = row.Item("procEmi").ToString
                    obj.verProc = row.Item("verProc").ToString
                Next

                Dim dtIdeEmpregador As DataTable = dsEvento.Tables("ideEmpregador")
                For Each row As DataRow In dtIdeEmpregador.Rows
                    obj.tpInsc = row.Item("tpInsc").ToString
                    obj.nrInsc = row.Item("nrInsc").ToString
                Next
                ' CNPJ comes from AFPAI02 for the current company, firm and period through
                ' GetCNPJ, not from the XML; nrInsc keeps the value read from the XML.
                obj.CNPJ = GetCNPJ()

                Dim dtS1005Inclusao As DataTable = dsEvento.Tables("inclusao")
                If Not IsNothing(dtS1005Inclusao) Then
                    obj.IDOperacao = OperacaoEvento.INCLUSAO
                    For Each r As DataRow In dtS1005Inclusao.Rows
                        ' Each loop reads every row of the shared ideEstab and dadosEstab tables
                        ' rather than only the rows under the current parent row, so with several
                        ' rows the last row's values win.
                        Dim ideEstab As DataTable = dsEvento.Tables("ideEstab")
                        For Each a As DataRow In ideEstab.Rows
                            obj.tpInsc = a("tpInsc").ToString()
                            obj.nrInsc = a("nrInsc").ToString()
                            obj.IniValid = a("IniValid").ToString()
                            If a.Table.Columns.Contains("FimValid") Then obj.FimValid = a("FimValid").ToString()
                        Next
                        Dim dadosEstab As DataTable = dsEvento.Tables("dadosEstab")
                        For Each a As DataRow In dadosEstab.Rows
                            obj.CnaePrep = a("CnaePrep").ToString()
                            If a.Table.Columns.Contains("cnpjResp") Then obj.cnpjResp = a("cnpjResp").ToString()
                            Dim gilrat As DataTable = dsEvento.Tables("aliqGilrat")
                            If Not IsNothing(gilrat) Then
                                For Each aliq As DataRow In gilrat.Rows
                                    ' AliqRat and tpCaepf are converted with CInt, so a value CInt
                                    ' cannot read raises an exception and the whole call returns
                                    ' Nothing.
                                    If aliq.Table.Columns.Contains("AliqRat") Then obj.AliqRat = CInt(aliq("AliqRat"))
                                    If aliq.Table.Columns.Contains("") Then obj.Fap = CDec(aliq("fap"))
                                Next
                            End If
                            Dim infocaepf As DataTable = dsEvento.Tables("infoCaepf")
                            If Not IsNothing(infocaepf) Then
                                For Each caepf As DataRow In infocaepf.Rows
                                    obj.tpCaepf = CInt(caepf("tpCaepf"))
                                Next
                            End If
                        Next

                    Next
                End If

                ' Read the same way as inclusao, but the event is marked as an alteration.
                Dim dtS1005Alteracao As DataTable = dsEvento.Tables("alteracao")
                If Not IsNothing(dtS1005Alteracao) Then
                    obj.IDOperacao = OperacaoEvento.ALTERACAO
                    For Each r As DataRow In dtS1005Alteracao.Rows
                        Dim ideEstab As DataTable = dsEvento.Tables("ideEstab")
                        For Each a As DataRow In ideEstab.Rows
                            obj.tpInsc = a("tpInsc").ToString()
                            obj.nrInsc = a("nrInsc").ToString()
                            obj.IniValid = a("IniValid").ToString()
                            If a.Table.Columns.Contains("FimValid") Then obj.FimValid = a("FimValid").ToString()
                        Next
                        Dim dadosEstab As DataTable = dsEvento.Tables("dadosEstab")
                        For Each a As DataRow In dadosEstab.Rows
                            obj.CnaePrep = a("CnaePrep").ToString()
                            If a.Table.Columns.Contains("cnpjResp") Then obj.cnpjResp = a("cnpjResp").ToString()
                            Dim gilrat As DataTable = dsEvento.Tables("aliqGilrat")
                            If Not IsNothing(gilrat) Then
                                For Each aliq As DataRow In gilrat.Rows
                                    If aliq.Table.Columns.Contains("AliqRat") Then obj.AliqRat = CInt(aliq("AliqRat"))
                                    If aliq.Table.Columns.Contains("") Then obj.Fap = CDec(aliq("fap"))
                                Next
                            End If
                            Dim infocaepf As DataTable = dsEvento.Tables("infoCaepf")
                            If Not IsNothing(infocaepf) Then
                                For Each caepf As DataRow In infocaepf.Rows
                                    obj.tpCaepf = CInt(caepf("tpCaepf"))
                                Next
                            End If
                        Next

                    Next
                End If


                ' An exclusao element sets IDOperacao to 4, the value the comparison methods treat
                ' as an exclusion; only the ideEstab key fields are read for it.
                Dim dtS1005Exclusao As DataTable = dsEvento.Tables("exclusao")
                If Not IsNothing(dtS1005Exclusao) Then
                    obj.IDOperacao = 4
                    For Each r As DataRow In dtS1005Exclusao.Rows
                        Dim ideEstab As DataTable = dsEvento.Tables("ideEstab")
                        For Each a As DataRow In ideEstab.Rows
                            obj.tpInsc = CInt(a("tpInsc"))
                            obj.nrInsc = a("nrInsc").ToString()
                            obj.IniValid = a("IniValid").ToString()
                            If a.Table.Columns.Contains("FimValid") Then obj.FimValid = a("FimValid").ToString()
                        Next
                    Next
                End If
            Else
                Return Nothing
            End If

            If Not IsNothing(obj) Then
                ' Storing only an IdESocial that is not yet known means reprocessing the same
                ' return writes nothing new, and the object is still returned. A failed count
                ' comes back as -1 and nothing is stored.
                Dim countLogTable As Integer = VerificaRegitroS1005(obj.IdESocial)
                If countLogTable = 0 Then
                    If Insert(obj, obj.idTipoRetorno) Then
                        ' The log is written only when Insert returns True, that is, when the row
                        ' insert ran without error. It receives the evento XML and the recibo's
                        ' eSocial XML.
                        Utils.InsertLog(obj.IdESocial.ToString, "S1005", xmlString, xmlReciboString, obj.dataHora, obj.Protocolo)
                    End If
                End If
            End If

            ' obj is returned whether it was stored now, was already stored or failed to store.
            Return obj
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the first element in document order whose local name equals elementName, or Nothing.
    ''' Namespaces are ignored, but the comparison is case-sensitive, so "Evento" does not match
    ''' "evento".
    ''' </summary>
    Public Function GetElement(ByVal doc As System.Xml.Linq.XDocument, ByVal elementName As String) As System.Xml.Linq.XElement
        ' Procura em todos os nós do documento o primeiro elemento com o nome informado.
        For Each node As System.Xml.Linq.XNode In doc.DescendantNodes()
            If TypeOf node Is System.Xml.Linq.XElement Then
                Dim element As System.Xml.Linq.XElement = CType(node, System.Xml.Linq.XElement)
                If element.Name.LocalName.Equals(elementName) Then
                    Return element
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Count of S1005 rows with this id. The result is -1 after an error.
    ''' </summary>
    Public Function VerificaRegitroS1005(idEsocial As String) As Integer
        Try
            Using bancoESocial = New Connection().bancoESocial
                ' The concatenated literals read "select count(*) from S1005 where idEsocial =
                ' @idEsocial"; DeserializeXML stores an event only when this returns 0.
                Dim selectString As String = "select" + " " +
                    "count(*)" +
                    " " +
                    "from S1005" +
                    " " +
                    "where idEsocial = @idEsocial"
                ' count(*) always yields one row, so SingleOrDefault returns the count itself,
                ' which is 0 for an unknown id.
                Dim sqlReturn = bancoESocial.Query(Of Integer)(selectString, New With {.idEsocial = idEsocial}).SingleOrDefault
                Return sqlReturn
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Reads the cgc of the first AFPAI02 row for the current Empresa, Firma, Ano and Mes. Several
    ''' rows give the first one, and no row or an error gives Nothing. DeserializeXML stores this
    ''' value as the event's CNPJ.
    ''' </summary>
    Public Function GetCNPJ() As String
        Try
            Using banco = New Connection().banco
                Dim selectFolha As String
                Dim sqlReturnFolha As String

                selectFolha = "select" + " " +
                    "AFPAI02.cgc" +
                     " " +
                    "from AFPAI02" +
                     " " +
                    "where codemp = @emp and codfirma = @fir and ano = @ano and mes = @mes"
                sqlReturnFolha = banco.Query(Of String)(selectFolha, New With {.emp = [Shared].Empresa, .fir = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes}).FirstOrDefault
                Return sqlReturnFolha
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
#End Region
End Class
