Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports BraleLio.S1020_Mapping
Imports Dapper
Imports System.Data.SqlClient

''' <summary>
''' Has no fields. RETORNA_DADOS and mostraGridS1020 create fresh instances for their helper calls,
''' which works because each method depends only on its arguments, [Shared] and the databases.
''' </summary>
Public Class S1020Business
    ''' <summary>
    ''' Builds the list of lotações to send by comparing AFPAI02 rows with the newest accepted
    ''' (idTipoRetorno = 1) S1020 row of each codLotacao for the current period. If there are no
    ''' accepted rows at all, every AFPAI02 row becomes an INCLUSAO. Otherwise, only lotações
    ''' present on both sides whose Fpas, TpLotacao or CodTercs differ are returned.
    ''' </summary>
    Public Function [Get]() As List(Of S1020Mapping)
        Try
            ' The folha connection (Connection().banco) serves the AFPAI02 query and the nested
            ' Using opens the eSocial connection. Both are disposed on every exit path, including
            ' the early Return statements.
            Using conexao = New Connection().banco
                Dim S1020 As New List(Of S1020Mapping)

                ' Columns are aliased to S1020Mapping property names so Dapper can fill them by
                ' name. Properties the query does not select, such as the inscription and
                ' contractor fields copied below, keep their default values.
                Dim sb As String = "SELECT AF.CodFirma AS CodLotacao, AF.LotacaoTributaria AS tpLotacao, AF.CodFpas AS Fpas, AF.CodTerc AS CodTercs FROM AFPAI02 AF WHERE AF.codemp = @emp AND AF.codfirma = @fir AND AF.ano = @ano AND AF.mes = @mes"

                Dim ListaFolha = conexao.Query(Of S1020Mapping)(sb, New With {.emp = [Shared].Empresa, .fir = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes}).ToList

                Using conexaoEsocial = New Connection().bancoESocial
                    ' Period key compared with iniValid: Ano, a hyphen and Mes padded to two
                    ' digits, so Mes "3" gives Ano & "-03" and Mes "11" stays "11". Get,
                    ' GetExcluirESocial, ListESocial, ListFolha and RETORNA_DADOS all build the
                    ' same key.
                    Dim inicio As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                    ' The derived table picks, for each codLotacao, the latest dataHora among rows
                    ' with idTipoRetorno = 1 and iniValid equal to the period, and the join
                    ' fetches the full S1020 row with that timestamp. Because the filter runs
                    ' before MAX, an older accepted row is still chosen when newer rows for the
                    ' same lotação have another idTipoRetorno. Two rows sharing the latest
                    ' dataHora would both be returned.
                    Dim st As String = "SELECT s.* FROM s1020 s " &
                        "RIGHT JOIN ( SELECT codLotacao AS IDLotacao, iniValid AS inicioValidade, MAX (dataHora) AS dataHora2 FROM S1020 WHERE idTipoRetorno = 1 AND iniValid = @inicio GROUP BY codLotacao, iniValid ) AS tb ON s.codLotacao = tb.IDLotacao AND s.iniValid = tb.inicioValidade AND s.dataHora = tb.dataHora2"
                    Dim listaESocial = conexaoEsocial.Query(Of S1020Mapping)(st, New With {.inicio = inicio}).ToList

                    ' No accepted record exists yet for the period, so everything in AFPAI02 is
                    ' treated as new.
                    If listaESocial.Count = 0 Then
                        For i = 0 To ListaFolha.Count - 1
                            Dim S1020Incluir As New S1020Mapping

                            S1020Incluir.CodLotacao = ListaFolha(i).CodLotacao
                            S1020Incluir.TpLotacao = ListaFolha(i).TpLotacao
                            S1020Incluir.tpInsc_dadosLotacao = ListaFolha(i).tpInsc_dadosLotacao
                            S1020Incluir.nrInsc_dadosLotacao = ListaFolha(i).nrInsc_dadosLotacao
                            S1020Incluir.Fpas = ListaFolha(i).Fpas
                            S1020Incluir.CodTercs = ListaFolha(i).CodTercs
                            S1020Incluir.CodTercsSusp = ListaFolha(i).CodTercsSusp
                            S1020Incluir.TpInscContrat = ListaFolha(i).TpInscContrat
                            S1020Incluir.NrInscContrat = ListaFolha(i).NrInscContrat
                            S1020Incluir.TpInscProp = ListaFolha(i).TpInscProp
                            S1020Incluir.NrInscProp = ListaFolha(i).NrInscProp
                            ' Every entry built in this branch is an INCLUSAO, whatever its
                            ' content.
                            S1020Incluir.IDOperacao = OperacaoEvento.INCLUSAO

                            S1020.Add(S1020Incluir)
                        Next

                        Return S1020
                    Else
                        'Para cada linha do último S1020 do banco de dados do eSocial, verifica se têm na folha de pagamento
                        For i = 0 To listaESocial.Count - 1
                            ' Only pairs with equal CodLotacao are compared. AFPAI02 rows with no
                            ' accepted counterpart, and accepted rows missing from AFPAI02, add
                            ' nothing in this branch, so once any accepted row exists Get reports
                            ' only changed lotações.
                            For c = 0 To ListaFolha.Count - 1
                                If listaESocial(i).CodLotacao = ListaFolha(c).CodLotacao Then
                                    'Se tiver na folha, confere os dados.
                                    Dim condicao As Boolean? = listaESocial(i).Fpas = ListaFolha(c).Fpas And CInt(listaESocial(i).TpLotacao).ToString = ListaFolha(c).TpLotacao And listaESocial(i).CodTercs = ListaFolha(c).CodTercs
                                    If condicao Then
                                        ' Continue For applies to the innermost loop, so it moves
                                        ' on to the next AFPAI02 row, not the next eSocial row.
                                        Continue For
                                    Else
                                        ' Only the four compared fields plus IDOperacao are set,
                                        ' so inscription and contractor fields stay empty on these
                                        ' entries.
                                        Dim S1020Incluir As New S1020Mapping
                                        S1020Incluir.CodLotacao = ListaFolha(c).CodLotacao
                                        S1020Incluir.TpLotacao = ListaFolha(c).TpLotacao
                                        S1020Incluir.Fpas = ListaFolha(c).Fpas
                                        S1020Incluir.CodTercs = ListaFolha(c).CodTercs
                                        ' IDOperacao follows from the accepted row's operation.
                                        ' INCLUSAO or ALTERACAO leads to ALTERACAO, while 4, the
                                        ' value DeserializeXML stores for an exclusao event, leads
                                        ' to a fresh INCLUSAO. Any other stored value leaves
                                        ' IDOperacao at its default.
                                        If listaESocial(i).IDOperacao = OperacaoEvento.INCLUSAO Then
                                            S1020Incluir.IDOperacao = OperacaoEvento.ALTERACAO
                                        End If
                                        If listaESocial(i).IDOperacao = 4 Then
                                            S1020Incluir.IDOperacao = OperacaoEvento.INCLUSAO
                                        End If
                                        If listaESocial(i).IDOperacao = OperacaoEvento.ALTERACAO Then
                                            S1020Incluir.IDOperacao = OperacaoEvento.ALTERACAO
                                        End If
                                        S1020.Add(S1020Incluir)
                                    End If
                                End If
                            Next
                        Next

                        Return S1020
                    End If
                End Using

            End Using
        Catch ex As Exception
            ' Any failure, including a connection error, yields Nothing and shows no message.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The query scans every S1020 row regardless of tpAmb or period, so one sequence is shared
    ''' across environments and periods. A row whose five characters are not digits makes CONVERT
    ''' fail, which lands in the fallback of 1.
    ''' </summary>
    Public Function MaxId() As Integer
        Try
            Using conexao = New Connection().bancoESocial
                ' Treats the five characters starting at position 32 of IdeSocial as a sequence
                ' number and takes the highest, so a stored 00041 yields 42. An empty table gives 0
                ' through ISNULL, so the first id is 1. Any failure also returns 1.
                Dim idESocial As Integer = conexao.Query(Of Integer)("SELECT ISNULL(MAX(CONVERT(INTEGER, SUBSTRING(IdeSocial,32 ,5))), 0) AS IdESocial FROM S1020").SingleOrDefault()

                Return idESocial + 1
            End Using
        Catch ex As Exception
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Stores one S1020 row. The @-parameters come from the same-named properties of S1020 through
    ''' Dapper. usuario, maquina, idTipoRetorno, verProc, tpAmb and versaoEsocial are written into
    ''' the SQL text itself from [Shared], the machine name and the argument, so the mapping's own
    ''' Usuario and maquina properties are not read here.
    ''' </summary>
    Public Function Insert(S1020 As S1020Mapping, idTipoRetorno As Integer) As Boolean
        Try
            Using conexao = New Connection().bancoESocial
                ' tpAmb is inserted without quotes and idTipoRetorno as a bare number, so
                ' [Shared].TipoAmbiente must hold numeric text for the statement to parse. Execute
                ' returns the affected-row count, and True is returned whenever no exception
                ' occurs.
                Dim IdESocialInserido As Integer = conexao.Execute("INSERT INTO S1020 (idEsocial, codLotacao, iniValid, tpLotacao, fpas, codTercs, dataHora, usuario, maquina, idTipoRetorno,IDOperacao, verProc, tpAmb, versaoEsocial, protocolo) " &
                                                  "VALUES (@idEsocial, @codLotacao, @iniValid, @tpLotacao, @fpas, @codTercs, @dataHora, '" & [Shared].UsuarioBanco & "', '" & Environment.MachineName & "'," & idTipoRetorno & ",@IDOperacao, '" & [Shared].VersaoAplicativoEsocial & "', " & [Shared].TipoAmbiente & ",'" & [Shared].VersaoEsocial & "', @protocolo)", S1020)

                Return True
            End Using
        Catch ex As Exception
            ' On failure the user sees a message and gets False, and DeserializeXML then skips
            ' Utils.InsertLog.
            MsgBox("Erro ao inserir evento S1020 na base de dados do eSocial!", MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the protocol into logXml, not S1020, on the row whose id equals the mapping's
    ''' IdESocial. True means only that no exception occurred, even if no row matched.
    ''' </summary>
    Public Function UpdateEventoAceito(S1020 As S1020Mapping) As Boolean
        Try
            Using conexao = New Connection().bancoESocial
                Dim IdESocialAtualizado As Integer = conexao.Execute("UPDATE logXml SET protocolo = @protocolo " & " WHERE id = @idESocial", S1020)
                Return True
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Records a processing result for the S1020 rows with this IdESocial. retornoProcessamento and
    ''' mensagemProcessamento come from the mapping and idTipoRetorno from the argument;
    ''' numeroRecibo is left untouched.
    ''' </summary>
    Public Function UpdateEventoNaoProcessado(S1020 As S1020Mapping, idTipoRetorno As Integer) As Boolean
        Try
            Using conexao = New Connection().bancoESocial
                Dim IdESocialAtualizado As Integer = conexao.Execute("UPDATE S1020 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = " & idTipoRetorno & " WHERE idEsocial = @IDesocial", S1020)

                Return True
            End Using
        Catch ex As Exception
            MsgBox("Erro ao atualizar evento S1020 na base de dados do eSocial!", MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same kind of update as UpdateEventoNaoProcessado, but every value comes from explicit
    ''' arguments and is passed as a parameter.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, idEsocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using conexao = New Connection().bancoESocial
                Dim IdESocialAtualizado As Integer
                ' numeroRecibo is written only when retornoProcessamento is True. A False result
                ' keeps whatever receipt number the row already had.
                If retornoProcessamento = True Then
                    IdESocialAtualizado = conexao.Execute("UPDATE S1020 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial", New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .numeroRecibo = numeroRecibo, .IdESocial = idEsocial})
                Else
                    IdESocialAtualizado = conexao.Execute("UPDATE S1020 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial", New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .IdESocial = idEsocial})
                End If

                Return True
            End Using
        Catch ex As Exception
            MsgBox("Erro ao atualizar evento S1020 na base de dados do eSocial!", MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Has no declared return type, so it returns Object: a List(Of S1020Mapping) or Nothing. For
    ''' each grid entry it finds that entry's codLotacao and iniValid by IdESocial and adds one item
    ''' per newest accepted record of that lotação in the period. The whole call returns Nothing as
    ''' soon as one entry is unknown, or has a newest accepted record with IDOperacao 4, and
    ''' discards items gathered for earlier entries.
    ''' </summary>
    Public Function GetExcluirESocial(listaIDesocial As List(Of EnviadosGrid))
        Try

            Using conexao = New Connection().bancoESocial
                Dim listaS1020Banco As New List(Of S1020Mapping)

                For Each item In listaIDesocial
                    ' The period key depends only on [Shared], so it and the query below are the
                    ' same for every entry.
                    Dim inicio As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                    ' Unlike Get, MAX is taken over every record of the period and current tpAmb
                    ' before idTipoRetorno is tested. A lotação whose newest record is rejected or
                    ' pending therefore drops out, even if an older record was accepted.
                    Dim str As String = "SELECT result.codLotacao, result.iniValid, result.dataHora, s.IDOperacao, s.idTipoRetorno, s.idesocial" _
                                            & " FROM S1020 s" _
                                            & " INNER JOIN (" _
                                            & " SELECT codLotacao, iniValid, MAX (dataHora) AS dataHora" _
                                            & " FROM S1020" _
                                            & " WHERE iniValid = @inicio and tpAmb = " & [Shared].TipoAmbiente &
                                            " GROUP BY codLotacao, iniValid" _
                                            & " ) AS result ON s.codLotacao = result.codLotacao AND s.iniValid = result.iniValid AND s.dataHora = result.dataHora" _
                                            & " WHERE s.idTipoRetorno = 1"
                    Dim listaESocial = conexao.Query(Of S1020Mapping)(str, New With {.inicio = inicio}).ToList

                    Dim S1020Banco As S1020Mapping

                    Dim buscaDadosEventoExcluido As String = "Select codLotacao, iniValid from S1020 where IDESocial = @IDESocial"
                    ' SingleOrDefault gives Nothing when no row has this IdESocial and throws when
                    ' more than one does. The exception ends in the message box, and the method
                    ' returns Nothing.
                    Dim infoFicha = conexao.Query(Of S1020Mapping)(buscaDadosEventoExcluido, New With {.IDESocial = item.IdESocial}).SingleOrDefault

                    If IsNothing(infoFicha) = True Then
                        Return Nothing
                    End If
                    ' Narrows the period's newest accepted records to the entry's codLotacao and
                    ' iniValid. An empty result adds nothing for this entry and raises no error.
                    listaESocial = listaESocial.Where(Function(x) x.CodLotacao = infoFicha.CodLotacao And x.IniValid = infoFicha.IniValid).ToList

                    For i = 0 To listaESocial.Count - 1
                        ' After the filter, only IDOperacao decides: 4 aborts the whole call, and
                        ' anything else adds an item holding just CodLotacao and IniValid.
                        If listaESocial(i).CodLotacao = infoFicha.CodLotacao And listaESocial(i).IniValid = infoFicha.IniValid And listaESocial(i).IDOperacao = 4 Then
                            Return Nothing
                        Else
                            S1020Banco = New S1020Mapping
                            S1020Banco.CodLotacao = infoFicha.CodLotacao
                            S1020Banco.IniValid = infoFicha.IniValid
                            listaS1020Banco.Add(S1020Banco)
                        End If
                    Next
                Next
                ' Reached only when every entry was found and none was blocked; an empty input
                ' list gives an empty list.
                Return listaS1020Banco
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns the newest S1020 record of each (codLotacao, iniValid) for the current period and
    ''' tpAmb, whatever its idTipoRetorno, newest first. RETORNA_DADOS uses it as the eSocial side
    ''' of the comparison.
    ''' </summary>
    Public Function ListESocial() As List(Of S1020Mapping)
        Try
            Using conexao = New Connection().bancoESocial
                Dim inicio As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                ' The inner GROUP BY spans every period and the outer WHERE keeps the requested
                ' one. Because iniValid is part of the grouping key, this yields the same rows as
                ' filtering first. Two records with the same newest dataHora would both appear.
                Dim sb As String = "SELECT S.codLotacao, S.iniValid, s.tpLotacao, s.Fpas, s.CodTercs, S.protocolo, S.retornoProcessamento, S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo, s.idOperacao FROM S1020 S " &
                            "INNER JOIN ( SELECT codLotacao, iniValid, MAX (dataHora) AS dataHora FROM S1020 where tpAmb = " & [Shared].TipoAmbiente & " GROUP BY codLotacao, iniValid ) AS TB ON TB.codLotacao = S.codLotacao AND TB.iniValid = S.iniValid AND TB.dataHora = S.dataHora WHERE s.inivalid = @inicio ORDER BY S.dataHora DESC"
                Dim listaESocial = conexao.Query(Of S1020Mapping)(sb, New With {.inicio = inicio}).ToList()

                Return listaESocial
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per AFPAI02 lotação for the current company, firm, year and month, joined to
    ''' the newest S1020 record of that codLotacao in the period. That record is read through the
    ''' three-part name built from [Shared].BancoDeDadoESocial, so that database must be reachable
    ''' from the folha connection.
    ''' </summary>
    Public Function ListFolha() As List(Of S1020Mapping)
        Try
            Using conexao = New Connection().banco
                Dim inicio As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                ' Result.iniValid is the only joined column selected. It holds the period when an
                ' eSocial record exists and NULL otherwise, which is what lets RETORNA_DADOS match
                ' rows by CodLotacao and IniValid. CodTercs is always the literal '0000', and the
                ' inner MAX ignores tpAmb, unlike ListESocial.
                Dim str As String = "SELECT AF.CodFirma AS CodLotacao, Result.iniValid, AF.LotacaoTributaria AS tpLotacao, AF.CodFpas AS Fpas, '0000' AS CodTercs FROM AFPAI02 AF" _
                                    & " LEFT JOIN" _
                                            & " (" _
                                            & " SELECT S.codLotacao, S.iniValid, s.tpLotacao, s.Fpas, s.CodTercs, S.protocolo, S.retornoProcessamento, S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo, s.idOperacao" _
                                            & " FROM " & [Shared].BancoDeDadoESocial & ".dbo.S1020 S" _
                                            & " INNER JOIN (" _
                                            & " SELECT codLotacao, iniValid, MAX (dataHora) AS dataHora" _
                                            & " FROM " & [Shared].BancoDeDadoESocial & ".dbo.S1020" _
                                            & " GROUP BY codLotacao, iniValid" _
                                            & " ) AS TB ON TB.codLotacao = S.codLotacao AND TB.iniValid = S.iniValid AND TB.dataHora = S.dataHora AND s.iniValid = @inicio" _
                                            & " ) AS Result ON AF.CodFirma = Result.CodLotacao WHERE AF.CODEMP = @emp AND AF.CODFIRMA = @fir AND AF.ANO = @ano AND AF.MES = @mes"
                Dim listaFolha = conexao.Query(Of S1020Mapping)(str, New With {.emp = [Shared].Empresa, .fir = [Shared].Firma, .ano = [Shared].Ano, .mes = [Shared].Mes, .inicio = inicio}).ToList
                ' Pads TpLotacao to two digits: "1" becomes "01" and "12" is unchanged.
                ' RETORNA_DADOS compares it as text with the stored value, so a stored "01" and an
                ' unpadded "1" would otherwise differ. Non-numeric text throws, and the method
                ' returns Nothing.
                For Each item In listaFolha
                    Dim novoTp As Integer = Convert.ToInt32(item.TpLotacao)
                    If novoTp < 10 Then
                        item.TpLotacao = "0" & novoTp
                    End If
                Next
                Return listaFolha
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns, as text, the IDOperacao of the single S1020 row with this exact codLotacao,
    ''' iniValid and dataHora. No match gives Nothing, which the callers' CInt turns into 0. An
    ''' error or a duplicate match gives "", which CInt cannot convert, so the caller throws.
    ''' </summary>
    Public Function RetornaIDOperacao(codLotacao As String, iniValid As String, DataHora As Date) As String
        Try
            Using conexao = New Connection().bancoESocial
                Dim sb As String = "SELECT IDOperacao FROM S1020 WHERE codLotacao = @codLotacao AND iniValid = @iniValid AND dataHora = @dataHora"
                Dim IDOperacao = (conexao.Query(Of String)(sb, New With {.codLotacao = codLotacao, .iniValid = iniValid, .dataHora = DataHora}). _
                    SingleOrDefault)
                Return IDOperacao
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Lists every accepted S1020 record (idTipoRetorno = 1) of the current environment across all
    ''' periods and lotações, oldest first. It does not limit the result to the newest record per
    ''' lotação.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S1020Mapping)
        Try
            Using conexao = New Connection().bancoESocial
                Dim str As String = "SELECT s.codLotacao, s.iniValid, S.tpLotacao, s.fpas, s.codTercs, S.protocolo, S.retornoProcessamento, S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo, s.idOperacao" _
                                        & " FROM S1020 S" _
                                        & " WHERE S.idTipoRetorno = 1 and s.tpAmb = " & [Shared].TipoAmbiente &
                                    " ORDER BY S.dataHora"
                Dim listaESocial = conexao.Query(Of S1020Mapping)(str).ToList()

                Return listaESocial
            End Using
        Catch ex As Exception
            MsgBox("Erro ao carregar eventos pendentes!", MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works out what should be sent for the period by comparing ListFolha with ListESocial. It
    ''' returns S1020Mapping rows that carry SituacaoEnvio text, idTipoRetorno and IDOperacao. There
    ''' is no Try block: a Nothing from either list fails at .Count or in the loops, and errors from
    ''' RetornaIDOperacao or SingleOrDefault reach the caller.
    ''' </summary>
    Public Function RETORNA_DADOS() As List(Of S1020Mapping)
        Dim listaRETORNO As New List(Of S1020Mapping)

        Dim listaESocial As List(Of S1020Mapping) = New S1020Business().ListESocial
        Dim listaFolha As List(Of S1020Mapping) = New S1020Business().ListFolha
        ' inicio is written into every new INCLUSAO, while alterations and status rows keep the
        ' IniValid already stored.
        Dim inicio As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")

        ' With no eSocial record for the period, every AFPAI02 row becomes an INCLUSAO waiting to
        ' be sent.
        If listaESocial.Count = 0 Then 'Primeiro evento
            For Each linha In listaFolha
                Dim S1020Incluir As New S1020Mapping
                S1020Incluir.CodLotacao = linha.CodLotacao
                S1020Incluir.IniValid = inicio
                S1020Incluir.TpLotacao = linha.TpLotacao
                S1020Incluir.Fpas = linha.Fpas
                S1020Incluir.CodTercs = linha.CodTercs
                ' IdESocial, Protocolo, processing fields and numeroRecibo are copied from the
                ' ListFolha row, whose query does not select them.
                S1020Incluir.IdESocial = linha.IdESocial
                S1020Incluir.Protocolo = linha.Protocolo
                S1020Incluir.retornoProcessamento = linha.retornoProcessamento
                S1020Incluir.mensagemProcessamento = linha.mensagemProcessamento
                S1020Incluir.SituacaoEnvio = "Aguardando Envio"
                S1020Incluir.idTipoRetorno = TipoRetorno.NAO_GERADO
                S1020Incluir.numeroRecibo = linha.numeroRecibo
                S1020Incluir.IDOperacao = OperacaoEvento.INCLUSAO
                listaRETORNO.Add(S1020Incluir)
            Next
        Else
            For Each linha In listaFolha
                ' The match key is CodLotacao plus IniValid. A ListFolha row whose IniValid is
                ' NULL (no record this period) never matches the period-filtered eSocial list, so
                ' it becomes a new INCLUSAO.
                Dim contador As Integer = listaESocial.Where(Function(x) x.CodLotacao = linha.CodLotacao And x.IniValid = linha.IniValid).Count
                If contador = 0 Then
                    Dim S1020Incluir As New S1020Mapping
                    S1020Incluir.CodLotacao = linha.CodLotacao
                    S1020Incluir.IniValid = inicio
                    S1020Incluir.TpLotacao = linha.TpLotacao
                    S1020Incluir.Fpas = linha.Fpas
                    S1020Incluir.CodTercs = linha.CodTercs
                    S1020Incluir.IdESocial = linha.IdESocial
                    S1020Incluir.Protocolo = linha.Protocolo
                    S1020Incluir.retornoProcessamento = linha.retornoProcessamento
                    S1020Incluir.mensagemProcessamento = linha.mensagemProcessamento
                    S1020Incluir.SituacaoEnvio = "Aguardando Envio"
                    S1020Incluir.idTipoRetorno = TipoRetorno.NAO_GERADO
                    S1020Incluir.numeroRecibo = linha.numeroRecibo
                    S1020Incluir.IDOperacao = OperacaoEvento.INCLUSAO
                    listaRETORNO.Add(S1020Incluir)
                Else
                    ' SingleOrDefault throws if two newest records of the lotação share the same
                    ' dataHora, and RETORNA_DADOS does not catch it.
                    Dim ultimoRegistro As S1020Mapping = listaESocial.Where(Function(x) x.CodLotacao = linha.CodLotacao And x.IniValid = linha.IniValid).SingleOrDefault
                    ' Re-reads IDOperacao from the database by the record's key and timestamp,
                    ' overwriting the value ListESocial loaded. A lookup error returns "", on
                    ' which CInt throws.
                    ultimoRegistro.IDOperacao = CInt(New S1020Business().RetornaIDOperacao(ultimoRegistro.CodLotacao, ultimoRegistro.IniValid, ultimoRegistro.dataHora))
                    'verifica se o ultimo registro esta com operacao = 4. se sim, insere novamente;
                    If ultimoRegistro.idTipoRetorno = TipoRetorno.SUCESSO And ultimoRegistro.IDOperacao = 4 Then
                        ' Builds a fresh INCLUSAO for the current period, taking nothing from the
                        ' excluded record.
                        Dim S1020Incluir As New S1020Mapping
                        S1020Incluir.CodLotacao = linha.CodLotacao
                        S1020Incluir.IniValid = inicio
                        S1020Incluir.TpLotacao = linha.TpLotacao
                        S1020Incluir.Fpas = linha.Fpas
                        S1020Incluir.CodTercs = linha.CodTercs
                        S1020Incluir.IdESocial = linha.IdESocial
                        S1020Incluir.Protocolo = linha.Protocolo
                        S1020Incluir.retornoProcessamento = linha.retornoProcessamento
                        S1020Incluir.mensagemProcessamento = linha.mensagemProcessamento
                        S1020Incluir.SituacaoEnvio = "Aguardando Envio"
                        S1020Incluir.idTipoRetorno = TipoRetorno.NAO_GERADO
                        S1020Incluir.numeroRecibo = linha.numeroRecibo
                        S1020Incluir.IDOperacao = OperacaoEvento.INCLUSAO
                        listaRETORNO.Add(S1020Incluir)
                    ElseIf (linha.Fpas <> ultimoRegistro.Fpas Or linha.CodLotacao <> ultimoRegistro.CodLotacao Or linha.TpLotacao <> ultimoRegistro.TpLotacao Or linha.CodTercs <> ultimoRegistro.CodTercs) And (ultimoRegistro.IDOperacao = "1" Or ultimoRegistro.IDOperacao = "2") And ultimoRegistro.idTipoRetorno = TipoRetorno.SUCESSO Then
                        Dim S1020Incluir As New S1020Mapping
                        S1020Incluir.CodLotacao = linha.CodLotacao
                        S1020Incluir.IniValid = ultimoRegistro.IniValid
                        S1020Incluir.TpLotacao = linha.TpLotacao
                        S1020Incluir.Fpas = linha.Fpas
                        S1020Incluir.CodTercs = linha.CodTercs
                        S1020Incluir.IdESocial = ultimoRegistro.IdESocial
                        S1020Incluir.Protocolo = ultimoRegistro.Protocolo
                        S1020Incluir.retornoProcessamento = ultimoRegistro.retornoProcessamento
                        S1020Incluir.mensagemProcessamento = ultimoRegistro.mensagemProcessamento
                        S1020Incluir.SituacaoEnvio = "Aguardando Envio"
                        S1020Incluir.idTipoRetorno = TipoRetorno.NAO_GERADO
                        S1020Incluir.numeroRecibo = ultimoRegistro.numeroRecibo
                        S1020Incluir.IDOperacao = OperacaoEvento.ALTERACAO
                        listaRETORNO.Add(S1020Incluir)
                    Else
                        ' Rejected and pending records are passed on with AFPAI02 values and their
                        ' stored status and operation. An accepted record with no difference, or
                        ' any other idTipoRetorno, adds nothing, so RETORNA_DADOS omits lotações
                        ' already up to date, while mostraGridS1020 lists them as Concluído.
                        If ultimoRegistro.idTipoRetorno = TipoRetorno.REJEITADOS Then
                            Dim S1020Incluir As New S1020Mapping
                            S1020Incluir.CodLotacao = linha.CodLotacao
                            S1020Incluir.IniValid = ultimoRegistro.IniValid
                            S1020Incluir.TpLotacao = linha.TpLotacao
                            S1020Incluir.Fpas = linha.Fpas
                            S1020Incluir.CodTercs = linha.CodTercs
                            S1020Incluir.IdESocial = ultimoRegistro.IdESocial
                            S1020Incluir.Protocolo = ultimoRegistro.Protocolo
                            S1020Incluir.retornoProcessamento = ultimoRegistro.retornoProcessamento
                            S1020Incluir.mensagemProcessamento = ultimoRegistro.mensagemProcessamento
                            S1020Incluir.SituacaoEnvio = "Rejeitado"
                            S1020Incluir.idTipoRetorno = TipoRetorno.REJEITADOS
                            S1020Incluir.numeroRecibo = ultimoRegistro.numeroRecibo
                            S1020Incluir.IDOperacao = ultimoRegistro.IDOperacao
                            listaRETORNO.Add(S1020Incluir)
                        ElseIf ultimoRegistro.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            Dim S1020Incluir As New S1020Mapping
                            S1020Incluir.CodLotacao = linha.CodLotacao
                            S1020Incluir.IniValid = ultimoRegistro.IniValid
                            S1020Incluir.TpLotacao = linha.TpLotacao
                            S1020Incluir.Fpas = linha.Fpas
                            S1020Incluir.CodTercs = linha.CodTercs
                            S1020Incluir.IdESocial = ultimoRegistro.IdESocial
                            S1020Incluir.Protocolo = ultimoRegistro.Protocolo
                            S1020Incluir.retornoProcessamento = ultimoRegistro.retornoProcessamento
                            S1020Incluir.mensagemProcessamento = ultimoRegistro.mensagemProcessamento
                            S1020Incluir.SituacaoEnvio = "Aguardando Processamento"
                            S1020Incluir.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            S1020Incluir.numeroRecibo = ultimoRegistro.numeroRecibo
                            S1020Incluir.IDOperacao = ultimoRegistro.IDOperacao
                            listaRETORNO.Add(S1020Incluir)
                        End If
                    End If
                End If
            Next
            ' The second pass looks for records that AFPAI02 no longer has. Only accepted or
            ' pending records take part, so rejected ones without an AFPAI02 row are dropped.
            listaESocial = listaESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList
            For Each linha In listaESocial
                ' Uses the same CodLotacao plus IniValid key. Because ListFolha's IniValid is the
                ' joined period value, a lotação present on both sides matches here and is
                ' skipped.
                Dim contador As Integer = listaFolha.Where(Function(x) x.CodLotacao = linha.CodLotacao And x.IniValid = linha.IniValid).Count
                If contador = 0 Then
                    ' An accepted record whose lotação is gone from AFPAI02 becomes an exclusion
                    ' request with IDOperacao 4, unless it already is one. Its IDOperacao is the
                    ' value ListESocial loaded, since RetornaIDOperacao ran only for matched
                    ' records.
                    If linha.idTipoRetorno = TipoRetorno.SUCESSO And linha.IDOperacao <> 4 Then
                        Dim S1020Incluir As New S1020Mapping
                        S1020Incluir.CodLotacao = linha.CodLotacao
                        S1020Incluir.IniValid = linha.IniValid
                        S1020Incluir.TpLotacao = linha.TpLotacao
                        S1020Incluir.Fpas = linha.Fpas
                        S1020Incluir.CodTercs = linha.CodTercs
                        S1020Incluir.IdESocial = linha.IdESocial
                        S1020Incluir.Protocolo = linha.Protocolo
                        S1020Incluir.retornoProcessamento = linha.retornoProcessamento
                        S1020Incluir.mensagemProcessamento = linha.mensagemProcessamento
                        S1020Incluir.SituacaoEnvio = "Aguardando Envio"
                        S1020Incluir.idTipoRetorno = TipoRetorno.NAO_GERADO
                        S1020Incluir.numeroRecibo = linha.numeroRecibo
                        S1020Incluir.IDOperacao = 4
                        listaRETORNO.Add(S1020Incluir)
                    ElseIf linha.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                        Dim S1020Incluir As New S1020Mapping
                        S1020Incluir.CodLotacao = linha.CodLotacao
                        S1020Incluir.IniValid = linha.IniValid
                        S1020Incluir.TpLotacao = linha.TpLotacao
                        S1020Incluir.Fpas = linha.Fpas
                        S1020Incluir.CodTercs = linha.CodTercs
                        S1020Incluir.IdESocial = linha.IdESocial
                        S1020Incluir.Protocolo = linha.Protocolo
                        S1020Incluir.retornoProcessamento = linha.retornoProcessamento
                        S1020Incluir.mensagemProcessamento = linha.mensagemProcessamento
                        S1020Incluir.SituacaoEnvio = "Aguardando Processamento"
                        S1020Incluir.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                        S1020Incluir.numeroRecibo = linha.numeroRecibo
                        S1020Incluir.IDOperacao = linha.IDOperacao
                        listaRETORNO.Add(S1020Incluir)
                    End If
                Else
                    Continue For
                End If
            Next
        End If

        Return listaRETORNO
    End Function
    ''' <summary>
    ''' Deletes every S1020 row whose tpAmb is 2, in all periods and lotações. Returns True only
    ''' when at least one row was removed; no matching rows and an error both return False.
    ''' </summary>
    Public Function LimpaBase() As Boolean
        Try
            Using conexao = New Connection().bancoESocial
                Dim str As String = "delete from S1020 where tpAmb = 2"
                Dim lista = conexao.Execute(str) <> 0
                Return lista
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the Evento grid rows from the two lists passed in, using the same decision tree as
    ''' RETORNA_DADOS. Accepted records with no change appear as Concluído, and new inclusions have
    ''' empty IniValid, Id, Protocolo and NumeroRecibo. Any exception, including a Nothing list or a
    ''' failed IDOperacao lookup, shows a message and returns an empty list rather than Nothing.
    ''' </summary>
    Public Function mostraGridS1020(listESocial As List(Of S1020Mapping), listFolha As List(Of S1020Mapping)) As List(Of Evento)
        Try
            Dim lista As New List(Of Evento)
            If listESocial.Count = 0 Then 'Primeiro evento
                For Each linha In listFolha
                    Dim ev As New Evento
                    ev.Nome = "S1020"
                    ev.Descricao = "Tabela de Lotações Tributárias"
                    ev.IniValid = ""
                    ev.Grupo = New Utils().GetGrupo(ev.Nome)
                    ' Schema is a fixed namespace base plus the version that
                    ' Utils.RetornaVersaoXSD returns for the event's XSD name and
                    ' [Shared].VersaoEsocial. Every branch below builds it the same way.
                    ev.Schema = "http://www.esocial.gov.br/schema/evt/evtTabLotacao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                    ev.XSD = Utils.eventoXml(ev.Nome)
                    ev.Protocolo = ""
                    ev.XmlRetorno = ""
                    ev.IDOperacao = OperacaoEvento.INCLUSAO
                    ev.SituacaoEnvio = "Aguardando Envio"
                    ev.idTipoRetorno = TipoRetorno.NAO_GERADO
                    ev.NumeroRecibo = ""
                    ev.Observacao = "Tabela de Lotações Tributárias"
                    ev.Id = ""
                    lista.Add(ev)
                Next
            Else
                'Para cada linha do último S1020 do banco de dados do eSocial, verifica se têm na folha de pagamento
                For Each linhaFolha In listFolha
                    ' With lists shaped like the output of ListESocial and ListFolha, an AFPAI02
                    ' lotação with no record this period has a NULL IniValid and lands here as an
                    ' INCLUSAO.
                    Dim contador As Integer = listESocial.Where(Function(x) x.CodLotacao = linhaFolha.CodLotacao And x.IniValid = linhaFolha.IniValid).Count
                    If contador = 0 Then
                        Dim ev As New Evento
                        ev.Nome = "S1020"
                        ev.Descricao = "Tabela de Lotações Tributárias"
                        ev.IniValid = ""
                        ev.Grupo = New Utils().GetGrupo(ev.Nome)
                        ev.Schema = "http://www.esocial.gov.br/schema/evt/evtTabLotacao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                        ev.XSD = Utils.eventoXml(ev.Nome)
                        ev.Protocolo = ""
                        ev.XmlRetorno = ""
                        ev.IDOperacao = OperacaoEvento.INCLUSAO
                        ev.SituacaoEnvio = "Aguardando Envio"
                        ev.idTipoRetorno = TipoRetorno.NAO_GERADO
                        ev.NumeroRecibo = ""
                        ev.Observacao = "Tabela de Lotações Tributárias"
                        ev.Id = ""
                        lista.Add(ev)
                    Else
                        Dim ultimoRegistro As S1020Mapping = listESocial.Where(Function(x) x.CodLotacao = linhaFolha.CodLotacao And x.IniValid = linhaFolha.IniValid).SingleOrDefault
                        ' Overwrites IDOperacao on the passed-in object, so the caller's list
                        ' changes too. A "" from RetornaIDOperacao makes CInt throw, and the whole
                        ' grid comes back empty.
                        ultimoRegistro.IDOperacao = CInt(New S1020Business().RetornaIDOperacao(ultimoRegistro.CodLotacao, ultimoRegistro.IniValid, ultimoRegistro.dataHora))
                        'verifica se o ultimo registro esta com operacao = 4. se sim, insere novamente;
                        If ultimoRegistro.idTipoRetorno = TipoRetorno.SUCESSO And ultimoRegistro.IDOperacao = 4 Then
                            Dim ev As New Evento
                            ev.Nome = "S1020"
                            ev.Descricao = "Tabela de Lotações Tributárias"
                            ev.IniValid = ""
                            ev.Grupo = New Utils().GetGrupo(ev.Nome)
                            ev.Schema = "http://www.esocial.gov.br/schema/evt/evtTabLotacao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                            ev.XSD = Utils.eventoXml(ev.Nome)
                            ev.Protocolo = ""
                            ev.XmlRetorno = ""
                            ev.IDOperacao = OperacaoEvento.INCLUSAO
                            ev.SituacaoEnvio = "Aguardando Envio"
                            ev.idTipoRetorno = TipoRetorno.NAO_GERADO
                            ev.NumeroRecibo = ""
                            ev.Observacao = "Tabela de Lotações Tributárias"
                            ev.Id = ""
                            lista.Add(ev)
                        ElseIf (linhaFolha.Fpas <> ultimoRegistro.Fpas Or linhaFolha.CodLotacao <> ultimoRegistro.CodLotacao Or linhaFolha.TpLotacao <> ultimoRegistro.TpLotacao Or linhaFolha.CodTercs <> ultimoRegistro.CodTercs) And (ultimoRegistro.IDOperacao = "1" Or ultimoRegistro.IDOperacao = "2") And ultimoRegistro.idTipoRetorno = TipoRetorno.SUCESSO Then
                            Dim ev As New Evento
                            ev.Nome = "S1020"
                            ev.Descricao = "Tabela de Lotações Tributárias"
                            ev.IniValid = ultimoRegistro.IniValid
                            ev.Grupo = New Utils().GetGrupo(ev.Nome)
                            ev.Schema = "http://www.esocial.gov.br/schema/evt/evtTabLotacao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                            ev.XSD = Utils.eventoXml(ev.Nome)
                            ev.Protocolo = ultimoRegistro.Protocolo
                            ev.XmlRetorno = ultimoRegistro.mensagemProcessamento
                            ev.IDOperacao = OperacaoEvento.ALTERACAO
                            ev.SituacaoEnvio = "Aguardando Envio"
                            ev.idTipoRetorno = TipoRetorno.NAO_GERADO
                            ev.NumeroRecibo = ultimoRegistro.numeroRecibo
                            ev.Observacao = "Tabela de Lotações Tributárias"
                            ev.Id = ultimoRegistro.IdESocial
                            lista.Add(ev)
                        Else
                            ' Accepted records that need no new event are listed as Concluído with
                            ' their stored operation. RETORNA_DADOS has no counterpart to this
                            ' branch.
                            If ultimoRegistro.idTipoRetorno = TipoRetorno.SUCESSO Then
                                Dim ev As New Evento
                                ev.Nome = "S1020"
                                ev.Descricao = "Tabela de Lotações Tributárias"
                                ev.IniValid = ultimoRegistro.IniValid
                                ev.Grupo = New Utils().GetGrupo(ev.Nome)
                                ev.Schema = "http://www.esocial.gov.br/schema/evt/evtTabLotacao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                                ev.XSD = Utils.eventoXml(ev.Nome)
                                ev.Protocolo = ultimoRegistro.Protocolo
                                ev.XmlRetorno = ultimoRegistro.mensagemProcessamento
                                ev.IDOperacao = ultimoRegistro.IDOperacao
                                ev.SituacaoEnvio = "Concluído"
                                ev.idTipoRetorno = TipoRetorno.SUCESSO
                                ev.NumeroRecibo = ultimoRegistro.numeroRecibo
                                ev.Observacao = "Tabela de Lotações Tributárias"
                                ev.Id = ultimoRegistro.IdESocial
                                lista.Add(ev)
                            ElseIf ultimoRegistro.idTipoRetorno = TipoRetorno.REJEITADOS Then
                                Dim ev As New Evento
                                ev.Nome = "S1020"
                                ev.Descricao = "Tabela de Lotações Tributárias"
                                ev.IniValid = ultimoRegistro.IniValid
                                ev.Grupo = New Utils().GetGrupo(ev.Nome)
                                ev.Schema = "http://www.esocial.gov.br/schema/evt/evtTabLotacao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                                ev.XSD = Utils.eventoXml(ev.Nome)
                                ev.Protocolo = ultimoRegistro.Protocolo
                                ev.XmlRetorno = ultimoRegistro.mensagemProcessamento
                                ev.IDOperacao = ultimoRegistro.IDOperacao
                                ev.SituacaoEnvio = "Rejeitado"
                                ev.idTipoRetorno = TipoRetorno.REJEITADOS
                                ev.NumeroRecibo = ultimoRegistro.numeroRecibo
                                ev.Observacao = "Tabela de Lotações Tributárias"
                                ev.Id = ultimoRegistro.IdESocial
                                lista.Add(ev)
                            ElseIf ultimoRegistro.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                                Dim ev As New Evento
                                ev.Nome = "S1020"
                                ev.Descricao = "Tabela de Lotações Tributárias"
                                ev.IniValid = ultimoRegistro.IniValid
                                ev.Grupo = New Utils().GetGrupo(ev.Nome)
                                ev.Schema = "http://www.esocial.gov.br/schema/evt/evtTabLotacao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                                ev.XSD = Utils.eventoXml(ev.Nome)
                                ev.Protocolo = ultimoRegistro.Protocolo
                                ev.XmlRetorno = ultimoRegistro.mensagemProcessamento
                                ev.IDOperacao = ultimoRegistro.IDOperacao
                                ev.SituacaoEnvio = "Aguardando Processamento"
                                ev.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                                ev.NumeroRecibo = ultimoRegistro.numeroRecibo
                                ev.Observacao = "Tabela de Lotações Tributárias"
                                ev.Id = ultimoRegistro.IdESocial
                                lista.Add(ev)
                            End If
                        End If
                    End If
                Next
                ' Reassigns listESocial to a filtered copy, so the caller's list keeps its
                ' rejected records. As in RETORNA_DADOS, only accepted or pending records missing
                ' from AFPAI02 produce rows.
                listESocial = listESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList
                For Each linhaESocial In listESocial
                    Dim contador As Integer = listFolha.Where(Function(x) x.CodLotacao = linhaESocial.CodLotacao And x.IniValid = linhaESocial.IniValid).Count
                    If contador = 0 Then
                        If linhaESocial.idTipoRetorno = TipoRetorno.SUCESSO And linhaESocial.IDOperacao <> 4 Then
                            Dim ev As New Evento
                            ev.Nome = "S1020"
                            ev.Descricao = "Tabela de Lotações Tributárias"
                            ev.IniValid = linhaESocial.IniValid
                            ev.Grupo = New Utils().GetGrupo(ev.Nome)
                            ev.Schema = "http://www.esocial.gov.br/schema/evt/evtTabLotacao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                            ev.XSD = Utils.eventoXml(ev.Nome)
                            ev.Protocolo = linhaESocial.Protocolo
                            ev.XmlRetorno = linhaESocial.mensagemProcessamento
                            ' IDOperacao 4 marks the exclusion request, and Id keeps the stored
                            ' IdESocial.
                            ev.IDOperacao = 4
                            ev.SituacaoEnvio = "Aguardando Envio"
                            ev.idTipoRetorno = TipoRetorno.NAO_GERADO
                            ev.NumeroRecibo = linhaESocial.numeroRecibo
                            ev.Observacao = "Tabela de Lotações Tributárias"
                            ev.Id = linhaESocial.IdESocial
                            lista.Add(ev)
                        ElseIf linhaESocial.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            Dim ev As New Evento
                            ev.Nome = "S1020"
                            ev.Descricao = "Tabela de Lotações Tributárias"
                            ev.IniValid = linhaESocial.IniValid
                            ev.Grupo = New Utils().GetGrupo(ev.Nome)
                            ev.Schema = "http://www.esocial.gov.br/schema/evt/evtTabLotacao/" & Utils.RetornaVersaoXSD(Utils.eventoXml(ev.Nome), [Shared].VersaoEsocial)
                            ev.XSD = Utils.eventoXml(ev.Nome)
                            ev.Protocolo = linhaESocial.Protocolo
                            ev.XmlRetorno = linhaESocial.mensagemProcessamento
                            ev.IDOperacao = linhaESocial.IDOperacao
                            ev.SituacaoEnvio = "Aguardando Processamento"
                            ev.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            ev.NumeroRecibo = linhaESocial.numeroRecibo
                            ev.Observacao = "Tabela de Lotações Tributárias"
                            ev.Id = linhaESocial.IdESocial
                            lista.Add(ev)
                        End If
                    Else
                        Continue For
                    End If
                Next
            End If

            Return lista
        Catch ex As Exception
            MsgBox(ex.ToString)
            ' An empty list, not Nothing, on failure, so callers can iterate the result without a
            ' Nothing check.
            Dim eventoNovo As New List(Of Evento)
            Return eventoNovo
        End Try
    End Function

    ''' <summary>
    ''' Turns one returned XML document into an S1020Mapping and stores it. It takes the first
    ''' evento element and the eSocial element inside it, then the first recibo element and its
    ''' eSocial element, and loads each eSocial subtree into a DataSet. Fields are copied from those
    ''' tables, and the mapping is inserted if its IdESocial is new. Returns Nothing when no id is
    ''' found or anything throws.
    ''' </summary>
    Public Function DeserializeXML(xml As String) As S1020Mapping
        Try
            'Traz XML de retorno 
            Dim docRetorno As XDocument = XDocument.Parse(xml)
            ' GetElement matches by local name only, so namespaces in the returned document do not
            ' matter. A missing element gives Nothing, and the ToString call then throws into the
            ' catch.
            Dim elementoRetorno As XElement = GetElement(docRetorno, "evento")
            Dim retorno As String = elementoRetorno.ToString
            'Deserializa XML de retorno
            Dim doc2Retorno As XDocument = XDocument.Parse(retorno)
            ' Re-parsing the found element's text makes it the root of a new document. The eSocial
            ' search therefore looks only inside this evento, and ReadXml sees nothing but the
            ' eSocial subtree.
            Dim novoXMLretorno As XElement = GetElement(doc2Retorno, "eSocial")
            Dim objetoXMLretorno As String = novoXMLretorno.ToString
            Dim doc2ObjetoXMLretorno As XDocument = XDocument.Parse(objetoXMLretorno)
            Dim doc2Ret As New DataSet
            ' ReadXml infers the schema: an element with child elements or attributes becomes a
            ' DataTable named by its local name, and its text-only children become columns. That
            ' is why tables such as ideEvento, ideLotacao and fpasLotacao are read by name, and a
            ' name with no such element returns Nothing.
            doc2Ret.ReadXml(doc2ObjetoXMLretorno.CreateReader())
            'Traz XML de recibo
            Dim elementoRec As XElement = GetElement(docRetorno, "recibo")
            Dim rec As String = elementoRec.ToString
            'Deserializa XML de recibo
            Dim doc2Rec As XDocument = XDocument.Parse(rec)
            Dim novoXML As XElement = GetElement(doc2Rec, "eSocial")
            Dim objetoXMLrecibo As String = novoXML.ToString
            Dim doc2ObjetoXMLrecibo As XDocument = XDocument.Parse(objetoXMLrecibo)
            Dim docRecibo As New DataSet
            docRecibo.ReadXml(doc2ObjetoXMLrecibo.CreateReader())

            Dim S1020BancoNovo As New S1020Mapping

            S1020BancoNovo.Usuario = [Shared].UsuarioBanco
            S1020BancoNovo.maquina = Environment.MachineName
            'Preenche idTipoRetorno, retornoProcessamento, numeroRecibo e datahora de acordo com o XML de recibo e de retorno
            For Each row As DataRow In docRecibo.Tables("recepcao").Rows
                Dim dhRecepcao As String
                dhRecepcao = row("dhRecepcao").ToString()
                ' CDate parses dhRecepcao under the current culture; text it cannot read throws,
                ' and the method returns Nothing.
                S1020BancoNovo.dataHora = CDate(dhRecepcao)
            Next
            For Each row As DataRow In docRecibo.Tables("recepcao").Rows
                Dim protocoloEnvioLote As String
                protocoloEnvioLote = row("protocoloEnvioLote").ToString()
                S1020BancoNovo.Protocolo = protocoloEnvioLote
            Next
            Dim tabReciboPrincipal As DataTable = docRecibo.Tables("recibo")
            ''Preenche o numeroRecibo de acordo com o XML de recibo
            If Not IsNothing(tabReciboPrincipal) Then
                For Each row As DataRow In tabReciboPrincipal.Rows
                    Dim nrRecibo As String
                    nrRecibo = row("nrRecibo").ToString()
                    S1020BancoNovo.numeroRecibo = nrRecibo
                Next
            End If
            'Preenche o retornoProcessamento, idTipoRetorno e mensagemProcessamento de acordo com o XML de recibo
            If Not String.IsNullOrEmpty(S1020BancoNovo.numeroRecibo) Then
                S1020BancoNovo.idTipoRetorno = TipoRetorno.SUCESSO
                S1020BancoNovo.mensagemProcessamento = objetoXMLrecibo
            Else
                S1020BancoNovo.idTipoRetorno = TipoRetorno.REJEITADOS
            End If
            ' Default operation, replaced below when an inclusao, alteracao or exclusao table
            ' exists. The checks run in that order, so if several are present the last one wins:
            ' exclusao over alteracao over inclusao.
            S1020BancoNovo.IDOperacao = OperacaoEvento.INCLUSAO

            ' retornoProcessamento is True for both success and rejection; the difference lives in
            ' idTipoRetorno.
            S1020BancoNovo.retornoProcessamento = True

            Dim tabELogXml As DataTable = doc2Ret.Tables("evtTabLotacao")

            ' The last evtTabLotacao row's id becomes IdESocial. Without it the method returns
            ' Nothing before reading anything else, and nothing is stored.
            If Not IsNothing(tabELogXml) Then
                For Each row As DataRow In tabELogXml.Rows
                    S1020BancoNovo.IdESocial = row("id").ToString
                Next
            End If

            If String.IsNullOrEmpty(S1020BancoNovo.IdESocial) Then Return Nothing

            Dim tabDadosIdentificador As DataTable = doc2Ret.Tables("ideEvento")
            ' ideEvento and ideEmpregador are required: if either is absent, Tables gives Nothing
            ' and the Rows access throws.
            For Each row As DataRow In tabDadosIdentificador.Rows
                S1020BancoNovo.tpAmb = row("tpAmb").ToString()
                S1020BancoNovo.procEmi = row("procEmi").ToString()
                S1020BancoNovo.verProc = row("verProc").ToString()
            Next

            Dim tabDadosEmpregador As DataTable = doc2Ret.Tables("ideEmpregador")
            For Each row As DataRow In tabDadosEmpregador.Rows
                S1020BancoNovo.tpInsc = row("tpInsc").ToString()
                S1020BancoNovo.nrInsc = row("nrInsc").ToString()
            Next

            Dim tabDadosInclusao As DataTable = doc2Ret.Tables("inclusao")

            ' The loops below read ideLotacao, dadosLotacao and fpasLotacao as whole tables, not
            ' through DataSet relations to the current parent row. When a table has several rows,
            ' the last row's values remain.
            If Not IsNothing(tabDadosInclusao) Then
                S1020BancoNovo.IDOperacao = OperacaoEvento.INCLUSAO
                For Each rowInclusao As DataRow In tabDadosInclusao.Rows
                    Dim tabLotacao As DataTable = doc2Ret.Tables("ideLotacao")
                    For Each row As DataRow In tabLotacao.Rows
                        S1020BancoNovo.CodLotacao = row("CodLotacao").ToString()
                        S1020BancoNovo.IniValid = row("IniValid").ToString()
                        ' FimValid, tpInsc, nrInsc and CodTercsSusp are optional columns, checked
                        ' with Columns.Contains before reading. The other column reads throw if
                        ' their element is absent.
                        If row.Table.Columns.Contains("FimValid") Then S1020BancoNovo.FimValid = row("FimValid").ToString()
                        Dim tabDadosLotacao As DataTable = doc2Ret.Tables("dadosLotacao")
                        If Not IsNothing(tabDadosLotacao) Then
                            For Each row2 As DataRow In tabDadosLotacao.Rows
                                S1020BancoNovo.TpLotacao = row2("TpLotacao").ToString()
                                If row2.Table.Columns.Contains("tpInsc") Then S1020BancoNovo.tpInsc_dadosLotacao = row2("tpInsc").ToString()
                                If row2.Table.Columns.Contains("nrInsc") Then S1020BancoNovo.nrInsc_dadosLotacao = row2("nrInsc").ToString()
                                ' fpasLotacao must exist whenever dadosLotacao does; otherwise
                                ' Rows on Nothing throws.
                                Dim tabFpas As DataTable = doc2Ret.Tables("fpasLotacao")
                                For Each row3 As DataRow In tabFpas.Rows
                                    ' CInt drops leading zeros, so a Fpas of "0515" is stored as
                                    ' "515". Text that is not a whole number throws.
                                    S1020BancoNovo.Fpas = CInt(row3("Fpas")).ToString()
                                    S1020BancoNovo.CodTercs = row3("CodTercs").ToString()
                                Next
                                If row2.Table.Columns.Contains("CodTercsSusp") Then S1020BancoNovo.CodTercsSusp = row2("CodTercsSusp").ToString()
                            Next
                        End If
                    Next
                Next
            End If
            ' Same extraction as the inclusao block, except that the operation becomes ALTERACAO.
            Dim tabDadosAlteracao As DataTable = doc2Ret.Tables("alteracao")
            If Not IsNothing(tabDadosAlteracao) Then
                S1020BancoNovo.IDOperacao = OperacaoEvento.ALTERACAO
                For Each rowInclusao As DataRow In tabDadosAlteracao.Rows
                    Dim tabLotacao As DataTable = doc2Ret.Tables("ideLotacao")
                    For Each row As DataRow In tabLotacao.Rows
                        S1020BancoNovo.CodLotacao = row("CodLotacao").ToString()
                        S1020BancoNovo.IniValid = row("IniValid").ToString()
                        If row.Table.Columns.Contains("FimValid") Then S1020BancoNovo.FimValid = row("FimValid").ToString()
                        Dim tabDadosLotacao As DataTable = doc2Ret.Tables("dadosLotacao")
                        If Not IsNothing(tabDadosLotacao) Then
                            For Each row2 As DataRow In tabDadosLotacao.Rows
                                S1020BancoNovo.TpLotacao = row2("TpLotacao").ToString()
                                If row2.Table.Columns.Contains("tpInsc") Then S1020BancoNovo.tpInsc_dadosLotacao = row2("tpInsc").ToString()
                                If row2.Table.Columns.Contains("nrInsc") Then S1020BancoNovo.nrInsc_dadosLotacao = row2("nrInsc").ToString()
                                Dim tabFpas As DataTable = doc2Ret.Tables("fpasLotacao")
                                For Each row3 As DataRow In tabFpas.Rows
                                    S1020BancoNovo.Fpas = CInt(row3("Fpas")).ToString()
                                    S1020BancoNovo.CodTercs = row3("CodTercs").ToString()
                                Next
                                If row2.Table.Columns.Contains("CodTercsSusp") Then S1020BancoNovo.CodTercsSusp = row2("CodTercsSusp").ToString()
                            Next
                        End If
                    Next
                Next
            End If
            ' An exclusao carries only identification: codLotacao, iniValid and the optional
            ' FimValid. TpLotacao, Fpas and CodTercs keep whatever the earlier blocks set, which
            ' is nothing when only exclusao is present.
            Dim tabDadosExclusao As DataTable = doc2Ret.Tables("exclusao")
            If Not IsNothing(tabDadosExclusao) Then
                ' 4 is the value that Get, RETORNA_DADOS and mostraGridS1020 treat as an exclusion
                ' already made.
                S1020BancoNovo.IDOperacao = 4
                For Each rowInclusao As DataRow In tabDadosExclusao.Rows
                    Dim tabLotacao As DataTable = doc2Ret.Tables("ideLotacao")
                    For Each row As DataRow In tabLotacao.Rows
                        S1020BancoNovo.CodLotacao = row("CodLotacao").ToString()
                        S1020BancoNovo.IniValid = row("IniValid").ToString()
                        If row.Table.Columns.Contains("FimValid") Then S1020BancoNovo.FimValid = row("FimValid").ToString()
                    Next
                Next
            End If
            If Not IsNothing(S1020BancoNovo) Then
                ' Only a count of exactly 0 leads to an insert. Reading the same return XML again
                ' returns the mapping without writing a second row.
                Dim ExisteS1020 As Integer = VerificaRegitroS1020(S1020BancoNovo.IdESocial)
                If ExisteS1020 = 0 Then
                    ' Insert receives the idTipoRetorno set above. The log entry, with the evento
                    ' XML text and the recibo XML text, is written only after the insert succeeds.
                    If Insert(S1020BancoNovo, S1020BancoNovo.idTipoRetorno) Then
                        Utils.InsertLog(S1020BancoNovo.IdESocial.ToString, "S1020", retorno, objetoXMLrecibo, S1020BancoNovo.dataHora, S1020BancoNovo.Protocolo)
                    End If
                End If
            End If

            ' Returned whether or not a row was inserted.
            Return S1020BancoNovo

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks the whole document depth-first in document order and returns the first element whose
    ''' local name matches, ignoring namespace prefixes and URIs. Returns Nothing when none matches.
    ''' Because the first match wins, an element with the same name appearing earlier in the
    ''' document is chosen over a later one.
    ''' </summary>
    Public Function GetElement(doc As XDocument, elementName As String) As XElement
        For Each node As XNode In doc.DescendantNodes
            If TypeOf node Is XElement Then
                Dim element As XElement = CType(node, XElement)
                If element.Name.LocalName.Equals(elementName) Then
                    Return element
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns how many S1020 rows carry this id, and -1 on error, so a failed check keeps
    ''' DeserializeXML from attempting an insert.
    ''' </summary>
    Function VerificaRegitroS1020(idEsocial As String) As Integer
        Try
            Using conexao = New Connection().bancoESocial
                Dim sb As String = "select count(*) from S1020 where idEsocial = @idEsocial"
                Dim infoFicha = (conexao.Query(Of Integer)(sb, New With {.idEsocial = idEsocial}). _
                    SingleOrDefault)
                Return infoFicha
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return -1
        End Try
    End Function

End Class
