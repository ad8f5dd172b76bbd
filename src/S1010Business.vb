' Keeps a local record of S1010 rubric events in the eSocial database, reads the payroll's rubric
' items from the payroll database, and compares the two to decide what must be sent. ListFolha
' returns payroll items and ListESocial returns the latest stored row per code, table and start,
' each with its CP, IRRF and FGTS process lists attached. RETORNA_DADOS and mostraGridS1010 pair
' these by key and choose an inclusion, alteration or exclusion, or a status row. DeserializeXML
' turns a returned event package and its receipt into one S1010Mapping and stores it through
' Insert, once per event id. Period, environment, user, company and versions come from shared
' settings read at call time, not from arguments. Each method that opens a connection catches
' every exception and returns a fallback value instead of throwing, most of them after showing the
' error in a message box.
Imports System.Security.Cryptography
Imports System.Xml
Imports Dapper

Public Class S1010Business

    ''' <summary>
    ''' Next event sequence: reads the five characters starting at position 32 of every stored
    ''' IdeSocial as an integer, takes the largest and adds one. With no rows, ISNULL turns the
    ''' empty MAX into 0 and the result is 1; if the highest value found there is 41, the result is
    ''' 42. Any failure, including a row whose characters at that spot are not numeric so CONVERT
    ''' fails, also returns 1, so a caller cannot tell an error from an empty table.
    ''' </summary>
    Public Function MaxId() As Integer
        Try
            Using banco As SqlClient.SqlConnection = New Connection().bancoESocial

                ' SQL Server SUBSTRING counts from 1, so the slice is characters 32 to 36. Every
                ' row is read, with no filter on environment or return type, so all stored sends
                ' share one sequence.
                Const sscript = "SELECT ISNULL(MAX(CONVERT(INTEGER, SUBSTRING(IdeSocial,32 ,5))), 0) AS IdESocial FROM S1010"


                ' An aggregate without GROUP BY always yields exactly one row, so SingleOrDefault
                ' returns the value and never throws on count here.
                Dim IdESocial = banco.Query(Of Integer)(sscript).SingleOrDefault()

                Return IdESocial + 1

            End Using
        Catch ex As Exception
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Stores one send result and its CP, IRRF and FGTS process lists. User, machine, return type,
    ''' application version, environment and schema version come from shared settings, not from the
    ''' object. The inserts share one connection in one transaction, so a failure part-way rolls
    ''' back the rows already written. The error is shown and False is returned.
    ''' </summary>
    Public Function Insert(S1010 As S1010Mapping, idTipoRetorno As Integer) As Boolean
        Try

            Using banco As SqlClient.SqlConnection = New Connection().bancoESocial
                ' BeginTransaction needs an open connection, so it is opened here; the Using
                ' blocks dispose the transaction and close the connection afterwards.
                If banco.State = ConnectionState.Closed Then banco.Open()
                Using tran = banco.BeginTransaction()

                ' Names prefixed with @ are bound by Dapper from the S1010 object's properties of
                ' the same name. The return type comes from the argument, and the user, machine,
                ' versions and environment are joined into the command text as literals, with
                ' idTipoRetorno and TipoAmbiente unquoted, so both must be numeric for the
                ' statement to parse.
                Dim script As String =
                    "INSERT INTO S1010 (codRubr, iniValid, ideTabRubr, dscRubr, natRubr, tpRubr, codIncCP, codIncIRRF, codIncFGTS, codIncPisPasep, observacao, dataHora, usuario, maquina, idTipoRetorno, idOperacao, tetoRemun, idEsocial, verProc, tpAmb, versaoEsocial, protocolo, codIncCPRP, numeroRecibo, mensagemProcessamento, retornoProcessamento) VALUES (@codRubr, @iniValid, @ideTabRubr, @dscRubr, @natRubr, @tpRubr, @codIncCP, @codIncIRRF, @codIncFGTS, @codIncPisPasep, @observacao, @dataHora, '" +
                    UsuarioBanco & "', '" & Environment.MachineName & "', " & idTipoRetorno &
                    ", @idOperacao, @tetoRemun, @idEsocial, '" &
                    VersaoAplicativoEsocial & "', " & TipoAmbiente & ",'" & VersaoEsocial &
                    "',@protocolo, @codIncCPRP, @numeroRecibo,@mensagemProcessamento,@retornoProcessamento)"

                ' The parent row goes in first, inside the transaction, so the child rows below
                ' are written under the same event id and share its fate.
                banco.Execute(script, S1010, tran)

                ' A Nothing list is skipped and an empty list writes nothing, so a rubric without
                ' processes of a kind stores only its parent row.
                If Not IsNothing(S1010.listaideProcessoCP) Then
                    For Each processo In S1010.listaideProcessoCP
                        ' Each child is stamped with the parent's event id before its insert;
                        ' ListESocial and ListESocialSucesso find children again only through this
                        ' id.
                        processo.IDEsocial = S1010.IdESocial
                        banco.Execute(
                            "INSERT INTO S1010ideProcessoCp (IDesocial,tpProc,nrProc, extDecisao,CodSusp) values (@IDesocial,@tpProc,@nrProc,@extDecisao,@CodSusp)",
                            processo, tran)
                    Next
                End If
                ' IRRF children store the process number and suspension code only.
                If Not IsNothing(S1010.listaideProcessoIRRF) Then

                    For Each processo In S1010.listaideProcessoIRRF
                        processo.IDEsocial = S1010.IdESocial
                        banco.Execute("INSERT INTO S1010ideProcessoIRRF (IDesocial,nrProc,CodSusp) values (@IDesocial,@nrProc,@CodSusp)",
                                      processo, tran)
                    Next

                End If
                ' FGTS children store the process number only.
                If Not IsNothing(S1010.listaideProcessoFGTS) Then

                    For Each processo In S1010.listaideProcessoFGTS
                        processo.IDEsocial = S1010.IdESocial
                        banco.Execute("INSERT INTO S1010ideProcessoFGTS (IDesocial,nrProc) values (@IDesocial,@nrProc)",
                                      processo, tran)
                    Next

                End If

                ' Commit is reached only after the parent and every child insert have succeeded.
                tran.Commit()
                End Using
            End Using

            Return True

        Catch ex As Exception
            MsgBox(ex.ToString(), MsgBoxStyle.Critical)
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Writes the object's protocol onto the logXml row whose id equals its IDeSocial; the S1010
    ''' row itself is not touched. Rows affected are not checked, so an id with no log row still
    ''' returns True. Dapper reads protocolo and IDeSocial from the object's properties.
    ''' </summary>
    Public Function UpdateEventoAceito(S1010 As S1010Mapping) As Boolean
        Try
            Using banco As SqlClient.SqlConnection = New Connection().bancoESocial
                Dim script As String = "UPDATE logXml SET protocolo = @protocolo WHERE id = @IDeSocial"

                banco.Execute(script, S1010)

            End Using
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records a processing result on the S1010 row with this event id. When retornoProcessamento
    ''' is True the receipt number is written along with the result, message and return type; when
    ''' False the stored receipt number is kept and only those three columns change. It returns True
    ''' whether or not a row matched, and False after showing any error.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean,
                                           idEsocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using banco As SqlClient.SqlConnection = New Connection().bancoESocial

                If retornoProcessamento Then

                    banco.Execute(
                        "UPDATE S1010 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial",
                        New With {Key .retornoProcessamento = retornoProcessamento, Key .mensagemProcessamento = mensagemProcessamento, Key .idTipoRetorno = idTipoRetorno, Key .numeroRecibo = numeroRecibo, Key .IdESocial = idEsocial})

                Else
                    banco.Execute(
                        "UPDATE S1010 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial",
                        New With {Key .retornoProcessamento = retornoProcessamento, Key .mensagemProcessamento = mensagemProcessamento, Key .idTipoRetorno = idTipoRetorno, Key .IdESocial = idEsocial})
                End If
            End Using
            Return True
        Catch ex As Exception
            MsgBox(ex.ToString(), MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For each selected grid row, finds that stored row's code, table and start, then checks
    ''' whether the latest accepted row for the same key in the current period is anything other
    ''' than an exclusion; such keys are returned once each as new S1010Mapping objects holding only
    ''' code, table, description and start. No return type is declared, so callers receive an Object
    ''' holding the list, or Nothing after an error.
    ''' </summary>
    Public Function GetExcluirESocial(listaIDesocial As List(Of EnviadosGrid))
        Try
            Using banco As SqlClient.SqlConnection = New Connection().bancoESocial

                ' dtC is the current period in the form stored in iniValid: Ano, a hyphen, and Mes
                ' padded to two digits, so Mes "3" becomes "03".
                Dim dtC As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")
                Dim grid As New List(Of S1010Mapping)

                For Each row In listaIDesocial

                    ' The subquery takes the newest dataHora for each code, table and start in the
                    ' current environment, and the join brings back the full row with that time,
                    ' so only the latest send of a key can match. The outer filter then keeps
                    ' those whose latest result is return type 1 and whose start is the current
                    ' period.
                    Dim script = "Select s.* from s1010 s inner join(SELECT codRubr, ideTabRubr, iniValid, MAX( dataHora) AS dataHora FROM S1010 WHERE tpAmb = " & TipoAmbiente & " GROUP BY codRubr, ideTabRubr, iniValid) AS result ON result.codRubr = s.codRubr AND result.ideTabRubr = s.ideTabRubr AND result.iniValid = s.iniValid AND result.dataHora = s.dataHora WHERE s.idTipoRetorno = 1 and s.iniValid = @iniValid"

                    ' The same query runs once per selected row with the same period parameter, so
                    ' its result does not depend on the row.
                    Dim lista = banco.Query(Of S1010Mapping)(script, New With {Key .iniValid = dtC}).ToList()

                    Dim sscript = "Select codRubr, ideTabRubr, iniValid, dscRubr from S1010 where IDESocial = @IdESocial"
                    ' When the id is not stored, reg is Nothing and the filter below throws as
                    ' soon as it meets any candidate row, so the whole call returns Nothing after
                    ' the message; with no candidates the row simply adds nothing. An id stored
                    ' twice makes SingleOrDefault throw with the same outcome.
                    Dim reg = banco.Query(Of S1010Mapping)(sscript, New With {Key .IdESocial = row.IdESocial}).SingleOrDefault()
                    lista = lista.Where(Function(x) x.CodRubr = reg.CodRubr And x.IdeTabRubr = reg.IdeTabRubr And x.IniValid = reg.IniValid).ToList()
                    For i As Integer = 0 To lista.Count - 1
                        ' The three key tests always hold after the filter above, so only
                        ' IDOperacao decides here: a latest row that is already an exclusion,
                        ' operation 4, is skipped.
                        If lista(i).CodRubr = reg.CodRubr And lista(i).IdeTabRubr = reg.IdeTabRubr And lista(i).IniValid = reg.IniValid And lista(i).IDOperacao = 4 Then
                            Continue For
                        End If
                        ' Checked against what is already collected, so two selected rows sharing
                        ' code, table and start, or a key with several candidate rows, add a
                        ' single entry.
                        Dim result = grid.Where(Function(x) x.CodRubr = reg.CodRubr And x.IdeTabRubr = reg.IdeTabRubr And x.IniValid = reg.IniValid).Count()
                        If result = 0 Then
                            Dim S1010 As New S1010Mapping()
                            S1010.CodRubr = reg.CodRubr
                            S1010.IdeTabRubr = reg.IdeTabRubr
                            S1010.dscRubr = reg.dscRubr
                            S1010.IniValid = reg.IniValid
                            grid.Add(S1010)
                        End If
                    Next
                Next

                Return grid
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the operation of the one stored row with this code, table, start and exact timestamp,
    ''' as text converted to Integer. No matching row ends in 0; more than one row makes
    ''' SingleOrDefault throw and a non-numeric value makes CInt throw, and both also return 0,
    ''' without a message. RETORNA_DADOS and mostraGridS1010 call it with a row's own key and
    ''' dataHora to refresh IDOperacao before choosing what to build.
    ''' </summary>
    Public Function RetornaIDOperacao(codRubr As String, ideTabRubr As String, iniValid As String, DataHora As DateTime) As Integer
        Try
            Using banco As SqlClient.SqlConnection = New Connection().bancoESocial
                Const sscript = "SELECT IDOperacao FROM S1010 WHERE codRubr = @codRubr AND  ideTabRubr = @ideTabRubr AND iniValid = @iniValid AND dataHora = @dataHora"


                Dim IDOperacao = banco.Query(Of String)(sscript, New With {Key .codRubr = codRubr, Key .ideTabRubr = ideTabRubr,
                                            Key .iniValid = iniValid, Key .dataHora = DataHora}).SingleOrDefault()

                Return CInt(IDOperacao)

            End Using
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Latest stored row per code, table and start in the current environment, limited to the
    ''' current period and ordered newest first, each with its stored CP, IRRF and FGTS processes.
    ''' The children are fetched with three queries per row on the same connection, so the number of
    ''' round trips grows with the row count. A row with no children gets an empty list, not
    ''' Nothing.
    ''' </summary>
    Public Function ListESocial() As List(Of S1010Mapping)
        Try
            Using banco As SqlClient.SqlConnection = New Connection().bancoESocial
                Dim dtC As String = [Shared].Ano + "-" + [Shared].Mes.PadLeft(2, "0")
                ' Because iniValid is part of the grouping key, each start has its own latest row,
                ' so rows for other starts never hide the current period's rows. Two rows of one
                ' key with the same newest dataHora both come back.
                Dim script As String = "SELECT s.codRubr, s.ideTabRubr, s.iniValid, s.dscRubr, s.natRubr, s.tpRubr, s.codIncCP, s.codIncIRRF, s.codIncFGTS, s.codIncCPRP, s.codIncPisPasep, s.tetoRemun, s.observacao, S.protocolo, S.retornoProcessamento, S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo, s.idOperacao, s.mensagemProcessamento FROM S1010 S INNER JOIN( SELECT codRubr, ideTabRubr, iniValid, MAX ( dataHora) AS dataHora FROM S1010 where tpAmb = " & TipoAmbiente & " GROUP BY codRubr, ideTabRubr, iniValid ) AS TB ON TB.codRubr = S.codRubr and tb.ideTabRubr = s.ideTabRubr AND TB.iniValid = S.iniValid AND TB.dataHora = S.dataHora WHERE s.inivalid = @iniValid ORDER BY S.dataHora DESC"
                Dim registro = banco.Query(Of S1010Mapping)(script, New With {Key .iniValid = dtC}).ToList()

                For Each reg In registro
                    ' Child rows are matched only by IDesocial, the id Insert stamped on them.
                    Dim sscriptcp As String = "SELECT S1010ideProcessoCP.IDesocial, S1010ideProcessoCP.tpProc, S1010ideProcessoCP.nrProc, S1010ideProcessoCP.extDecisao, S1010ideProcessoCP.codSusp FROM S1010ideProcessoCP WHERE S1010ideProcessoCP.IDesocial = @IDesocial"
                    Dim registrocp = banco.Query(Of S1010ideProcessoCP)(sscriptcp, New With {Key .IDesocial = reg.IdESocial}).ToList()
                    reg.listaideProcessoCP = registrocp
                Next

                For Each reg In registro
                    Dim sscriptirrf As String = "SELECT S1010ideProcessoIRRF.IDesocial, S1010ideProcessoIRRF.nrProc, S1010ideProcessoIRRF.codSusp FROM S1010ideProcessoIRRF WHERE S1010ideProcessoIRRF.IDesocial = @IDesocial"
                    Dim registroirrf = banco.Query(Of S1010ideProcessoIRRF)(sscriptirrf, New With {Key .IDesocial = reg.IdESocial}).ToList()
                    reg.listaideProcessoIRRF = registroirrf
                Next

                For Each reg In registro
                    Dim sscriptfgts As String = "SELECT S1010ideProcessoFGTS.IDesocial, S1010ideProcessoFGTS.nrProc FROM S1010ideProcessoFGTS WHERE S1010ideProcessoFGTS.IDesocial = @IDesocial"
                    Dim registrofgts = banco.Query(Of S1010ideProcessoFGTS)(sscriptfgts, New With {Key .IDesocial = reg.IdESocial}).ToList()
                    reg.listaideProcessoFGTS = registrofgts
                Next

                Return registro
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Payroll side of the comparison: one row per ItemESocial of the current company, firm, year
    ''' and month that is not marked deleted and has a matching AFPAI03 row, carrying the fields to
    ''' send and, through a left join, the id and start of that item's latest stored send for the
    ''' current period. The three process queries then fetch every CP, IRRF and FGTS process in the
    ''' same scope, and the loop hands them to items by code.
    ''' </summary>
    Public Function ListFolha() As List(Of S1010Mapping)
        Try
            ' Unlike the other readers, this one uses the payroll connection; S1010 is reached by
            ' prefixing it with the eSocial database name held in shared settings.
            Using banco As SqlClient.SqlConnection = New Connection().banco

                Dim dtC As String = [Shared].Ano & "-" & [Shared].Mes.PadLeft(2, "0")

                ' tpRubr is derived from AFPAI03.Natureza: 0 gives 1, 1 gives 2, 2 gives 3, 3
                ' gives 4, and any other value gives NULL; tetoRemun is 'S' only when
                ' TetoConstitucional is 1 and 'N' otherwise, NULL included. ideTabRubr is the
                ' item's codvendes, and the stored side joins on code and that value. The WHERE
                ' tests AFPAI03 columns, so items without an AFPAI03 row drop out despite the LEFT
                ' JOIN, while items never sent stay with IDEsocial and iniValid NULL.
                Dim script As String = "SELECT result.IDEsocial, ItemESocial.CodRubr AS codRubr, " &
                    "Result.iniValid, ItemESocial.codvendes AS ideTabRubr, AFPAI03.DESRES AS dscRubr, ItemESocial.NatRubr AS natRubr, " &
                    " CASE WHEN AFPAI03.Natureza = 0 THEN 1 WHEN AFPAI03.Natureza = 1 THEN 2 WHEN AFPAI03.Natureza = 2 THEN 3 WHEN AFPAI03.Natureza = 3 THEN 4 END AS tpRubr, " &
                    "ItemESocial.CodIncCP AS codincCP, ItemESocial.CodIncIRRF AS codIncIRRF, ItemESocial.CodIncFGTS AS codIncFGTS, CASE WHEN AFPAI03.TetoConstitucional = 1 THEN 'S' ELSE 'N' END AS tetoRemun, " &
                    "AFPAI03.observacao AS observacao, ItemESocial.codIncCPRP as codIncCPRP,  ItemESocial.codIncPisPasep AS codIncPisPasep  " &
                    "FROM ItemESocial LEFT JOIN AFPAI03 ON ItemESocial.CodVendes = AFPAI03.CODVENDES " &
                    "LEFT JOIN ( SELECT s.codRubr, s.ideTabRubr, s.iniValid, s.dscRubr, s.natRubr, s.tpRubr, s.codIncCP, s.codIncIRRF, s.codIncFGTS, s.codIncSIND, s.tetoRemun, s.observacao, S.protocolo, S.retornoProcessamento, S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo, s.idOperacao " &
                    "FROM " + [Shared].BancoDeDadoESocial + ".dbo.S1010 S inner " &
                    "JOIN (SELECT codRubr, iniValid, ideTabRubr, MAX (dataHora) AS dataHora FROM " + [Shared].BancoDeDadoESocial + ".dbo.S1010 GROUP BY codRubr, ideTabRubr, iniValid ) " &
                    "AS TB ON TB.codRubr = S.codRubr and tb.ideTabRubr = s.ideTabRubr AND TB.iniValid = S.iniValid AND TB.dataHora = S.dataHora " &
                    "WHERE s.inivalid = @iniValid ) AS Result ON Result.codRubr = ItemESocial.CodRubr and result.ideTabRubr = ItemESocial.codvendes WHERE AFPAI03.CODEMP = @emp AND AFPAI03.CODFIRMA = @fir AND AFPAI03.ANO = @ano AND AFPAI03.MES = @mes AND ( ItemESocial.Deletado IS NULL OR ItemESocial.Deletado = 0 )  and ItemESocial.ano = @ano and ItemESocial.mes = @mes ORDER BY ItemESocial.ID"

                ' Empresa, Firma, Ano and Mes come from shared settings; iniValid limits the
                ' stored side to the current period, which is what later lets an unmatched item
                ' count as new.
                Dim registro = banco.Query(Of S1010Mapping)(script, New With {.emp = Empresa, .fir = Firma, .ano = Ano, .mes = Mes, .iniValid = dtC}).ToList()

                ' CP processes are ItemProcesso rows with INCIDENCIA 2, while IRRF below uses 1
                ' and FGTS uses 3. Each is linked to items by company, firm and AFPAI03 code, and
                ' here every joined table except AFPAI03 is filtered for deletion marks.
                Const sscriptcp = "SELECT DISTINCT ItemESocial.CodRubr AS CodRubr, PROCESSO.TipoProcesso AS tpProc, PROCESSO.NumeroProcesso AS nrProc, ItemProcesso.EXTDECISAO AS extDecisao, ProcessoSuspensao.CodigoSuspensao AS codSusp FROM ItemProcesso INNER JOIN AFPAI03 ON ItemProcesso.CODEMP = AFPAI03.CODEMP AND ItemProcesso.CODFIRMA = AFPAI03.CODFIRMA AND ItemProcesso.IDAFPAI03 = AFPAI03.CODVENDES INNER JOIN PROCESSO ON PROCESSO.ID = ItemProcesso.IDPROCESSO Inner JOIN ProcessoSuspensao ON ProcessoSuspensao.IDProcesso = PROCESSO.ID inner JOIN ItemESocial ON ItemProcesso.CODEMP = ItemESocial.CodEmp AND ItemProcesso.CODFIRMA = ItemESocial.CodFirma AND ItemProcesso.IDAFPAI03 = ItemESocial.CodVendes WHERE AFPAI03.CODEMP = @emp AND AFPAI03.CODFIRMA = @fir AND AFPAI03.ANO = @ano AND AFPAI03.MES = @mes AND ItemProcesso.INCIDENCIA = 2 AND( ItemESocial.Deletado IS NULL OR ItemESocial.Deletado = 0) AND ( ItemProcesso.DELETADO IS NULL OR ItemProcesso.DELETADO = 0 ) AND ( PROCESSO.DELETADO IS NULL OR PROCESSO.DELETADO = 0 ) AND ( ProcessoSuspensao.DELETADO IS NULL OR ProcessoSuspensao.DELETADO = 0 ) "
                Dim registrocp = banco.Query(Of S1010ideProcessoCP)(sscriptcp, New With {.emp = Empresa, .fir = Firma, .ano = Ano, .mes = Mes}).ToList()

                ' Without DISTINCT, an IRRF process reached through several suspension rows or
                ' items comes back once per joined combination.
                Const sscriptirrf = "SELECT ItemESocial.CodRubr, PROCESSO.NumeroProcesso AS nrProc, ProcessoSuspensao.CodigoSuspensao AS codSusp FROM ItemProcesso INNER JOIN AFPAI03 ON ItemProcesso.CODEMP = AFPAI03.CODEMP AND ItemProcesso.CODFIRMA = AFPAI03.CODFIRMA AND ItemProcesso.IDAFPAI03 = AFPAI03.CODVENDES INNER JOIN PROCESSO ON PROCESSO.ID = ItemProcesso.IDPROCESSO INNER JOIN ProcessoSuspensao ON ProcessoSuspensao.IDProcesso = PROCESSO.ID INNER JOIN ItemESocial ON ItemProcesso.CODEMP = ItemESocial.CodEmp AND ItemProcesso.CODFIRMA = ItemESocial.CodFirma AND ItemProcesso.IDAFPAI03 = ItemESocial.CodVendes WHERE AFPAI03.CODEMP = @emp AND AFPAI03.CODFIRMA = @fir AND AFPAI03.ANO = @ano AND AFPAI03.MES = @mes AND ItemProcesso.INCIDENCIA = 1 AND ( ItemESocial.Deletado IS NULL OR ItemESocial.Deletado = 0 ) AND ( PROCESSO.DELETADO IS NULL OR PROCESSO.DELETADO = 0 ) AND ( ProcessoSuspensao.DELETADO IS NULL OR ProcessoSuspensao.DELETADO = 0 ) AND ( ItemProcesso.DELETADO IS NULL OR ItemProcesso.DELETADO = 0 ) "
                Dim registroirrf = banco.Query(Of S1010ideProcessoIRRF)(sscriptirrf, New With {.emp = Empresa, .fir = Firma, .ano = Ano, .mes = Mes}).ToList()

                ' FGTS rows carry only code and process number, made unique by DISTINCT; the inner
                ' join on ProcessoSuspensao still requires the process to have at least one
                ' suspension row.
                Const sscriptfgts = "SELECT DISTINCT ItemESocial.CodRubr, PROCESSO.NumeroProcesso AS nrProc FROM ItemProcesso INNER JOIN AFPAI03 ON ItemProcesso.CODEMP = AFPAI03.CODEMP AND ItemProcesso.CODFIRMA = AFPAI03.CODFIRMA AND ItemProcesso.IDAFPAI03 = AFPAI03.CODVENDES INNER JOIN PROCESSO ON PROCESSO.ID = ItemProcesso.IDPROCESSO INNER JOIN ProcessoSuspensao ON ProcessoSuspensao.IDProcesso = PROCESSO.ID INNER JOIN ItemESocial ON ItemProcesso.CODEMP = ItemESocial.CodEmp AND ItemProcesso.CODFIRMA = ItemESocial.CodFirma AND ItemProcesso.IDAFPAI03 = ItemESocial.CodVendes WHERE AFPAI03.CODEMP = @emp AND AFPAI03.CODFIRMA = @fir AND AFPAI03.ANO = @ano AND AFPAI03.MES = @mes AND ItemProcesso.INCIDENCIA = 3 AND ( ItemESocial.Deletado IS NULL OR ItemESocial.Deletado = 0 ) AND ( PROCESSO.DELETADO IS NULL OR PROCESSO.DELETADO = 0 ) and (ItemProcesso.DELETADO = 0 or ItemProcesso.DELETADO is null)"
                Dim registrofgts = banco.Query(Of S1010ideProcessoFGTS)(sscriptfgts, New With {.emp = Empresa, .fir = Firma, .ano = Ano, .mes = Mes}).ToList()
                ' Processes are matched to items by CodRubr alone, so every item with the same
                ' code gets copies of the same processes. Each copy takes the item's IdESocial,
                ' the id of its latest stored send for the period when there is one, which is the
                ' key the comparison in RETORNA_DADOS pairs on. Example: two CP rows for code C
                ' and one item with code C give that item a two-entry CP list.
                For i As Integer = 0 To registro.Count - 1
                    Dim lCp = New List(Of S1010ideProcessoCP)
                    For index As Integer = 0 To registrocp.Count - 1
                        If registro(i).CodRubr = registrocp(index).codRubr Then
                            Dim pro = New S1010ideProcessoCP()
                            pro.IDEsocial = registro(i).IdESocial
                            pro.codRubr = registrocp(index).codRubr
                            pro.tpProc = registrocp(index).tpProc
                            pro.nrProc = registrocp(index).nrProc
                            pro.extDecisao = registrocp(index).extDecisao
                            pro.codSusp = registrocp(index).codSusp
                            lCp.Add(pro)
                        End If
                    Next
                    registro(i).listaideProcessoCP = lCp

                    Dim lIRRF = New List(Of S1010ideProcessoIRRF)
                    For index As Integer = 0 To registroirrf.Count - 1
                        If registro(i).CodRubr = registroirrf(index).codRubr Then
                            Dim pro = New S1010ideProcessoIRRF()
                            pro.IDEsocial = registro(i).IdESocial
                            pro.codRubr = registroirrf(index).codRubr
                            pro.nrPRoc = registroirrf(index).nrPRoc
                            pro.codSusp = registroirrf(index).codSusp
                            lIRRF.Add(pro)
                        End If
                    Next
                    registro(i).listaideProcessoIRRF = lIRRF

                    Dim lFGTS = New List(Of S1010ideProcessoFGTS)
                    For index As Integer = 0 To registrofgts.Count - 1
                        If registro(i).CodRubr = registrofgts(index).CodRubr Then
                            Dim pro = New S1010ideProcessoFGTS()
                            pro.IDEsocial = registro(i).IdESocial
                            pro.CodRubr = registrofgts(index).CodRubr
                            pro.nrProc = registrofgts(index).nrProc
                            lFGTS.Add(pro)
                        End If
                    Next
                    registro(i).listaideProcessoFGTS = lFGTS
                Next


                Return registro
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' All accepted sends in the current environment, across every period. CP, IRRF and FGTS
    ''' processes are attached by IdESocial.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S1010Mapping)
        Try
            Using banco As SqlClient.SqlConnection = New Connection().bancoESocial
                Dim script As String = "SELECT S.codRubr, s.ideTabRubr, s.dscRubr, s.natRubr, s.tpRubr, s.codIncCP, s.codIncIRRF, s.codIncFGTS, s.codIncSIND, s.codIncPisPasep, S.iniValid, S.protocolo, S.retornoProcessamento, S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo, s.idOperacao FROM S1010 S WHERE S.idTipoRetorno = 1 and s.tpAmb = " & TipoAmbiente & " ORDER BY S.dataHora"
                ' Rows are every accepted send, return type 1, in the environment, oldest first
                ' and not grouped, so a key sent several times appears several times.
                Dim registro = banco.Query(Of S1010Mapping)(script).ToList()

                ' The three child tables are read whole, without a filter, and matched to rows in
                ' memory below.
                Const sscriptcp = "SELECT IDesocial, tpProc, nrProc, extDecisao, codSusp from S1010ideProcessoCP"
                Dim registrocp = banco.Query(Of S1010ideProcessoCP)(sscriptcp, New With {.emp = Empresa, .fir = Firma, .ano = Ano, .mes = Mes}).ToList()

                Const sscriptirrf = "SELECT IDesocial, nrProc, codSusp from S1010ideProcessoIRRF"
                Dim registroirrf = banco.Query(Of S1010ideProcessoIRRF)(sscriptirrf).ToList()

                Const sscriptfgts = "SELECT IDesocial, nrProc from S1010ideProcessoFGTS"
                Dim registrofgts = banco.Query(Of S1010ideProcessoFGTS)(sscriptfgts).ToList()

                ' Each row scans the full child lists comparing IdESocial with IDEsocial. CP
                ' copies keep the child's IDEsocial, while IRRF and FGTS copies carry codRubr and
                ' the process fields but not IDEsocial.
                For i As Integer = 0 To registro.Count - 1
                    Dim lCp = New List(Of S1010ideProcessoCP)
                    For index As Integer = 0 To registrocp.Count - 1
                        If registro(i).IdESocial = registrocp(index).IDEsocial Then
                            Dim pro = New S1010ideProcessoCP()
                            pro.IDEsocial = registrocp(index).IDEsocial
                            pro.tpProc = registrocp(index).tpProc
                            pro.nrProc = registrocp(index).nrProc
                            pro.extDecisao = registrocp(index).extDecisao
                            pro.codSusp = registrocp(index).codSusp
                            lCp.Add(pro)
                        End If
                    Next
                    registro(i).listaideProcessoCP = lCp

                    Dim lIRRF = New List(Of S1010ideProcessoIRRF)
                    For index As Integer = 0 To registroirrf.Count - 1
                        If registro(i).IdESocial = registroirrf(index).IDEsocial Then
                            Dim pro = New S1010ideProcessoIRRF()
                            pro.codRubr = registroirrf(index).codRubr
                            pro.nrPRoc = registroirrf(index).nrPRoc
                            pro.codSusp = registroirrf(index).codSusp
                            lIRRF.Add(pro)
                        End If
                    Next
                    registro(i).listaideProcessoIRRF = lIRRF

                    Dim lFGTS = New List(Of S1010ideProcessoFGTS)
                    For index As Integer = 0 To registrofgts.Count - 1
                        If registro(i).IdESocial = registrofgts(index).IDEsocial Then
                            Dim pro = New S1010ideProcessoFGTS()
                            pro.CodRubr = registrofgts(index).CodRubr
                            pro.nrProc = registrofgts(index).nrProc
                            lFGTS.Add(pro)
                        End If
                    Next
                    registro(i).listaideProcessoFGTS = lFGTS
                Next

                Return registro
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString(), MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the list of rubric entries for the current period, each marked to be sent as an
    ''' inclusion, alteration or exclusion, or carrying a rejected or pending status. It loads
    ''' ListESocial, ListFolha and ListarEsocialEnviado, pairs payroll items with stored rows by
    ''' code, table and start, then walks accepted or pending stored rows that no longer have an
    ''' item. There is no handler here, so a Nothing returned by any source after its own error
    ''' makes the first Count, Where or For Each on it throw to the caller.
    ''' </summary>
    Public Function RETORNA_DADOS() As List(Of S1010Mapping)
        Dim grid As New List(Of S1010Mapping)
        Dim ListESocial As List(Of S1010Mapping) = New S1010Business().ListESocial()
        Dim ListFolha As List(Of S1010Mapping) = New S1010Business().ListFolha()
        Dim ListESocialSucesso As List(Of S1010Mapping) = ListarEsocialEnviado()
        ' Same period string as ListESocial's parameter, so new entries carry the start the stored
        ' rows are filtered by.
        Dim dtC As String = Ano + "-" + Mes.PadLeft(2, "0")

        ' With nothing stored for this period, every payroll item becomes an inclusion unless it
        ' has exactly one receipted group in ListarEsocialEnviado for its code and table. That
        ' list has one row per start and return type, so an item receipted under one start is
        ' skipped, while one receipted under two starts counts 2 and is offered again.
        If ListESocial.Count = 0 Then
            For Each registro In ListFolha
                Dim total As Integer = ListESocialSucesso.Where(Function(x) x.CodRubr = registro.CodRubr And x.IdeTabRubr = registro.IdeTabRubr).Count()
                If total = 1 Then
                    Continue For
                End If

                Dim S1010 As New S1010Mapping()
                S1010.CodRubr = registro.CodRubr
                ' IniValid is set to the current period rather than copied from the item.
                S1010.IniValid = dtC
                S1010.IdeTabRubr = registro.IdeTabRubr
                S1010.dscRubr = registro.dscRubr
                S1010.natRubr = registro.natRubr
                S1010.tpRubr = registro.tpRubr
                S1010.codIncCP = registro.codIncCP
                S1010.codIncIRRF = registro.codIncIRRF
                S1010.codIncFGTS = registro.codIncFGTS
                S1010.codIncCPRP = registro.codIncCPRP
                S1010.codIncPisPasep = registro.codIncPisPasep
                S1010.tetoRemun = registro.tetoRemun
                S1010.observacao = registro.observacao
                ' The process lists are shared with the payroll objects, not copied, so changing
                ' one changes both.
                S1010.listaideProcessoCP = registro.listaideProcessoCP
                S1010.listaideProcessoIRRF = registro.listaideProcessoIRRF
                S1010.listaideProcessoFGTS = registro.listaideProcessoFGTS
                S1010.IdESocial = registro.IdESocial
                S1010.Protocolo = registro.Protocolo
                S1010.retornoProcessamento = registro.retornoProcessamento
                S1010.mensagemProcessamento = registro.mensagemProcessamento
                S1010.SituacaoEnvio = "Aguardando Envio"
                S1010.idTipoRetorno = TipoRetorno.NAO_GERADO
                S1010.numeroRecibo = registro.numeroRecibo
                S1010.IDOperacao = OperacaoEvento.INCLUSAO
                grid.Add(S1010)
            Next
        Else
            For Each registro In ListFolha
                ' ListFolha's iniValid comes from the left-joined stored row, so an item never
                ' sent for this period has none, counts 0 here and becomes a new inclusion.
                Dim total As Integer = ListESocial.Where(Function(x) x.CodRubr = registro.CodRubr And x.IdeTabRubr = registro.IdeTabRubr And x.IniValid = registro.IniValid).Count()
                If total = 0 Then
                    Dim S1010 As New S1010Mapping()
                    S1010.CodRubr = registro.CodRubr
                    S1010.IniValid = dtC
                    S1010.IdeTabRubr = registro.IdeTabRubr
                    S1010.dscRubr = registro.dscRubr
                    S1010.natRubr = registro.natRubr
                    S1010.tpRubr = registro.tpRubr
                    S1010.codIncCP = registro.codIncCP
                    S1010.codIncIRRF = registro.codIncIRRF
                    S1010.codIncFGTS = registro.codIncFGTS
                    S1010.codIncPisPasep = registro.codIncPisPasep
                    S1010.tetoRemun = registro.tetoRemun
                    S1010.observacao = registro.observacao
                    S1010.listaideProcessoCP = registro.listaideProcessoCP
                    S1010.listaideProcessoIRRF = registro.listaideProcessoIRRF
                    S1010.listaideProcessoFGTS = registro.listaideProcessoFGTS
                    S1010.IdESocial = registro.IdESocial
                    S1010.Protocolo = registro.Protocolo
                    S1010.retornoProcessamento = registro.retornoProcessamento
                    S1010.mensagemProcessamento = registro.mensagemProcessamento
                    S1010.SituacaoEnvio = "Aguardando Envio"
                    S1010.idTipoRetorno = TipoRetorno.NAO_GERADO
                    S1010.numeroRecibo = registro.numeroRecibo
                    S1010.IDOperacao = OperacaoEvento.INCLUSAO
                    grid.Add(S1010)
                Else
                    ' ListESocial returns one latest row per code, table and start, so a counted
                    ' item normally has one stored match here.
                    Dim registroESOCIAL As S1010Mapping = ListESocial.Where(Function(x) x.CodRubr = registro.CodRubr And x.IdeTabRubr = registro.IdeTabRubr And x.IniValid = registro.IniValid).SingleOrDefault()
                    ' IDOperacao is re-read for that exact row and timestamp; a failed lookup
                    ' leaves 0, which fails every IDOperacao test below and leaves only the
                    ' return-type branches.
                    registroESOCIAL.IDOperacao = New S1010Business().RetornaIDOperacao(registroESOCIAL.CodRubr, registroESOCIAL.IdeTabRubr, registroESOCIAL.IniValid, registroESOCIAL.dataHora)

                    ' When the latest accepted send for this key is an exclusion, the item is
                    ' offered again as a fresh inclusion with its own data, whether or not
                    ' anything differs.
                    If registroESOCIAL.idTipoRetorno = TipoRetorno.SUCESSO And registroESOCIAL.IDOperacao = 4 Then

                        Dim S1010 As New S1010Mapping()
                        S1010.CodRubr = registro.CodRubr
                        S1010.IniValid = dtC
                        S1010.IdeTabRubr = registro.IdeTabRubr
                        S1010.dscRubr = registro.dscRubr
                        S1010.natRubr = registro.natRubr
                        S1010.tpRubr = registro.tpRubr
                        S1010.codIncCP = registro.codIncCP
                        S1010.codIncIRRF = registro.codIncIRRF
                        S1010.codIncFGTS = registro.codIncFGTS
                        S1010.codIncCPRP = registro.codIncCPRP
                        S1010.codIncPisPasep = registro.codIncPisPasep
                        S1010.tetoRemun = registro.tetoRemun
                        S1010.observacao = registro.observacao

                        S1010.listaideProcessoCP = registro.listaideProcessoCP
                        S1010.listaideProcessoIRRF = registro.listaideProcessoIRRF
                        S1010.listaideProcessoFGTS = registro.listaideProcessoFGTS

                        S1010.IdESocial = registro.IdESocial
                        S1010.Protocolo = registro.Protocolo
                        S1010.retornoProcessamento = registro.retornoProcessamento
                        S1010.mensagemProcessamento = registro.mensagemProcessamento
                        S1010.SituacaoEnvio = "Aguardando Envio"
                        S1010.idTipoRetorno = TipoRetorno.NAO_GERADO
                        S1010.numeroRecibo = registro.numeroRecibo
                        S1010.IDOperacao = OperacaoEvento.INCLUSAO
                        grid.Add(S1010)
                    Else
                        ' div is set to 1 when any linked suspension process differs. Entries are
                        ' paired by IDEsocial. Payroll entries carry the item's latest sent id
                        ' from ListFolha, and stored entries carry the id they were saved under,
                        ' so the pairs line up. Only paired entries are compared; stored entries
                        ' left once the payroll's entries run out stay unpaired.
                        Dim div As Integer = 0
                        For index As Integer = 0 To registro.listaideProcessoCP.Count - 1
                            For index2 As Integer = 0 To registroESOCIAL.listaideProcessoCP.Count - 1
                                If index < registro.listaideProcessoCP.Count AndAlso registro.listaideProcessoCP(index).IDEsocial = registroESOCIAL.listaideProcessoCP(index2).IDEsocial Then
                                    If registro.listaideProcessoCP(index).tpProc <> registroESOCIAL.listaideProcessoCP(index2).tpProc Or
                                        registro.listaideProcessoCP(index).nrProc <> registroESOCIAL.listaideProcessoCP(index2).nrProc Or
                                        registro.listaideProcessoCP(index).extDecisao <> registroESOCIAL.listaideProcessoCP(index2).extDecisao Or
                                        registro.listaideProcessoCP(index).codSusp <> registroESOCIAL.listaideProcessoCP(index2).codSusp Then
                                        div = 1

                                        index = index + 1
                                    Else
                                        index = index + 1
                                    End If
                                End If
                            Next
                        Next
                        ' IRRF entries are compared on suspension code and process number, and
                        ' FGTS entries below on process number only; any difference in a pair sets
                        ' div as for CP.
                        For index As Integer = 0 To registro.listaideProcessoIRRF.Count - 1
                            For index2 As Integer = 0 To registroESOCIAL.listaideProcessoIRRF.Count - 1
                                If index < registro.listaideProcessoIRRF.Count AndAlso registro.listaideProcessoIRRF(index).IDEsocial = registroESOCIAL.listaideProcessoIRRF(index2).IDEsocial Then
                                    If registro.listaideProcessoIRRF(index).codSusp <> registroESOCIAL.listaideProcessoIRRF(index2).codSusp Or registro.listaideProcessoIRRF(index).nrPRoc <> registroESOCIAL.listaideProcessoIRRF(index2).nrPRoc Then
                                        div = 1
                                        index = index + 1
                                    Else
                                        index = index + 1
                                    End If
                                End If
                            Next
                        Next
                        For index As Integer = 0 To registro.listaideProcessoFGTS.Count - 1
                            For index2 As Integer = 0 To registroESOCIAL.listaideProcessoFGTS.Count - 1
                                If index < registro.listaideProcessoFGTS.Count AndAlso registro.listaideProcessoFGTS(index).IDEsocial = registroESOCIAL.listaideProcessoFGTS(index2).IDEsocial Then
                                    If registro.listaideProcessoFGTS(index).nrProc <> registroESOCIAL.listaideProcessoFGTS(index2).nrProc Then
                                        div = 1
                                        index = index + 1
                                    Else
                                        index = index + 1
                                    End If
                                End If
                            Next
                        Next
                        ' An alteration is built only when something differs, field by field or in
                        ' the processes, and the stored row is an accepted inclusion or
                        ' alteration, operations 1 or 2 compared as text. Example: the stored
                        ' accepted inclusion has dscRubr A and the payroll now says B, so an
                        ' alteration is built with the payroll's data and the stored id, protocol
                        ' and receipt. An accepted row with nothing changed matches no branch and
                        ' adds no entry.
                        If (registro.natRubr <> registroESOCIAL.natRubr Or (registro.CodRubr <> registroESOCIAL.CodRubr Or registro.IdeTabRubr <> registroESOCIAL.IdeTabRubr Or registro.dscRubr <> registroESOCIAL.dscRubr) Or registro.tpRubr <> registroESOCIAL.tpRubr Or (
                            registro.codIncCP <> registroESOCIAL.codIncCP Or registro.codIncIRRF <> registroESOCIAL.codIncIRRF Or registro.codIncFGTS <> registroESOCIAL.codIncFGTS Or registro.codIncCPRP <> registroESOCIAL.codIncCPRP Or registro.tetoRemun <> registroESOCIAL.tetoRemun Or
                          registro.observacao <> registroESOCIAL.observacao Or registro.codIncPisPasep <> registroESOCIAL.codIncPisPasep) Or div = 1) And
                          (registroESOCIAL.IDOperacao = "1" Or registroESOCIAL.IDOperacao = "2") And registroESOCIAL.idTipoRetorno = TipoRetorno.SUCESSO Then
                            Dim S1010 As New S1010Mapping()
                            S1010.CodRubr = registro.CodRubr
                            S1010.IniValid = dtC
                            S1010.IdeTabRubr = registro.IdeTabRubr
                            S1010.dscRubr = registro.dscRubr
                            S1010.natRubr = registro.natRubr
                            S1010.tpRubr = registro.tpRubr
                            S1010.codIncCP = registro.codIncCP
                            S1010.codIncIRRF = registro.codIncIRRF
                            S1010.codIncFGTS = registro.codIncFGTS
                            S1010.codIncCPRP = registro.codIncCPRP
                            S1010.codIncPisPasep = registro.codIncPisPasep
                            S1010.tetoRemun = registro.tetoRemun
                            S1010.observacao = registro.observacao

                            S1010.listaideProcessoCP = registro.listaideProcessoCP
                            S1010.listaideProcessoIRRF = registro.listaideProcessoIRRF
                            S1010.listaideProcessoFGTS = registro.listaideProcessoFGTS


                            ' The stored id, protocol and receipt tie the alteration to the
                            ' accepted send it was compared against, unlike inclusions, which take
                            ' these from the payroll row.
                            S1010.IdESocial = registroESOCIAL.IdESocial
                            S1010.Protocolo = registroESOCIAL.Protocolo
                            S1010.retornoProcessamento = registroESOCIAL.retornoProcessamento
                            S1010.mensagemProcessamento = registroESOCIAL.mensagemProcessamento
                            S1010.SituacaoEnvio = "Aguardando Envio"
                            S1010.idTipoRetorno = TipoRetorno.NAO_GERADO
                            S1010.numeroRecibo = registroESOCIAL.numeroRecibo
                            S1010.IDOperacao = OperacaoEvento.ALTERACAO
                            grid.Add(S1010)
                        ElseIf registroESOCIAL.idTipoRetorno = TipoRetorno.REJEITADOS Then
                            If registroESOCIAL.mensagemProcessamento.Contains("<codigo>1505</codigo>") Then
                                Continue For
                            End If

                            Dim S1010 As New S1010Mapping()
                            S1010.CodRubr = registro.CodRubr
                            S1010.IniValid = dtC
                            S1010.IdeTabRubr = registro.IdeTabRubr
                            S1010.dscRubr = registro.dscRubr
                            S1010.natRubr = registro.natRubr
                            S1010.tpRubr = registro.tpRubr
                            S1010.codIncCP = registro.codIncCP
                            S1010.codIncIRRF = registro.codIncIRRF
                            S1010.codIncFGTS = registro.codIncFGTS
                            S1010.codIncCPRP = registro.codIncCPRP
                            S1010.codIncPisPasep = registro.codIncPisPasep
                            S1010.tetoRemun = registro.tetoRemun
                            S1010.observacao = registro.observacao

                            S1010.listaideProcessoCP = registro.listaideProcessoCP
                            S1010.listaideProcessoIRRF = registro.listaideProcessoIRRF
                            S1010.listaideProcessoFGTS = registro.listaideProcessoFGTS

                            S1010.IdESocial = registroESOCIAL.IdESocial
                            S1010.Protocolo = registroESOCIAL.Protocolo
                            S1010.retornoProcessamento = registroESOCIAL.retornoProcessamento
                            S1010.mensagemProcessamento = registroESOCIAL.mensagemProcessamento
                            S1010.SituacaoEnvio = "Rejeitado"
                            S1010.idTipoRetorno = TipoRetorno.REJEITADOS
                            S1010.numeroRecibo = registroESOCIAL.numeroRecibo
                            S1010.IDOperacao = registroESOCIAL.IDOperacao
                            grid.Add(S1010)
                        ElseIf registroESOCIAL.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            Dim S1010 As New S1010Mapping()
                            S1010.CodRubr = registro.CodRubr
                            S1010.IniValid = dtC
                            S1010.IdeTabRubr = registro.IdeTabRubr
                            S1010.dscRubr = registro.dscRubr
                            S1010.natRubr = registro.natRubr
                            S1010.tpRubr = registro.tpRubr
                            S1010.codIncCP = registro.codIncCP
                            S1010.codIncIRRF = registro.codIncIRRF
                            S1010.codIncFGTS = registro.codIncFGTS
                            S1010.codIncCPRP = registro.codIncCPRP
                            S1010.codIncPisPasep = registro.codIncPisPasep
                            S1010.tetoRemun = registro.tetoRemun
                            S1010.observacao = registro.observacao

                            S1010.listaideProcessoCP = registro.listaideProcessoCP
                            S1010.listaideProcessoIRRF = registro.listaideProcessoIRRF
                            S1010.listaideProcessoFGTS = registro.listaideProcessoFGTS

                            S1010.IdESocial = registroESOCIAL.IdESocial
                            S1010.Protocolo = registroESOCIAL.Protocolo
                            S1010.retornoProcessamento = registroESOCIAL.retornoProcessamento
                            S1010.mensagemProcessamento = registroESOCIAL.mensagemProcessamento
                            S1010.SituacaoEnvio = "Aguardando Processamento"
                            S1010.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            S1010.numeroRecibo = registroESOCIAL.numeroRecibo
                            S1010.IDOperacao = registroESOCIAL.IDOperacao
                            grid.Add(S1010)
                        End If
                    End If
                End If
            Next

            ' Second pass over accepted or pending stored rows of this period, looking for ones
            ' with no payroll item of the same code and start.
            ListESocial = ListESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList()
            For Each registro In ListESocial
                ' This match ignores ideTabRubr, so an item with the same code under another table
                ' still counts as present.
                Dim total As Integer = ListFolha.Where(Function(x) x.CodRubr = registro.CodRubr And x.IniValid = registro.IniValid).Count()
                If total = 0 Then
                    ' An accepted row that is not already an exclusion yields an exclusion entry,
                    ' operation 4, to be generated; an accepted exclusion yields nothing, and a
                    ' pending row is shown with its pending status.
                    If registro.idTipoRetorno = TipoRetorno.SUCESSO And registro.IDOperacao <> 4 Then
                        Dim S1010 As New S1010Mapping()
                        S1010.CodRubr = registro.CodRubr
                        S1010.IniValid = dtC
                        S1010.IdeTabRubr = registro.IdeTabRubr
                        S1010.dscRubr = registro.dscRubr
                        S1010.natRubr = registro.natRubr
                        S1010.tpRubr = registro.tpRubr
                        S1010.codIncCP = registro.codIncCP
                        S1010.codIncIRRF = registro.codIncIRRF
                        S1010.codIncFGTS = registro.codIncFGTS
                        S1010.codIncCPRP = registro.codIncCPRP
                        S1010.codIncPisPasep = registro.codIncPisPasep
                        S1010.tetoRemun = registro.tetoRemun
                        S1010.observacao = registro.observacao
                        S1010.listaideProcessoCP = registro.listaideProcessoCP
                        S1010.listaideProcessoIRRF = registro.listaideProcessoIRRF
                        S1010.listaideProcessoFGTS = registro.listaideProcessoFGTS
                        S1010.IdESocial = registro.IdESocial
                        S1010.Protocolo = registro.Protocolo
                        S1010.retornoProcessamento = registro.retornoProcessamento
                        S1010.mensagemProcessamento = registro.mensagemProcessamento
                        S1010.SituacaoEnvio = "Aguardando Envio"
                        S1010.idTipoRetorno = TipoRetorno.NAO_GERADO
                        S1010.numeroRecibo = registro.numeroRecibo
                        S1010.IDOperacao = 4
                        grid.Add(S1010)
                    ElseIf registro.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                        Dim S1010 As New S1010Mapping()
                        S1010.CodRubr = registro.CodRubr
                        S1010.IniValid = dtC
                        S1010.IdeTabRubr = registro.IdeTabRubr
                        S1010.dscRubr = registro.dscRubr
                        S1010.natRubr = registro.natRubr
                        S1010.tpRubr = registro.tpRubr
                        S1010.codIncCP = registro.codIncCP
                        S1010.codIncIRRF = registro.codIncIRRF
                        S1010.codIncFGTS = registro.codIncFGTS
                        S1010.codIncCPRP = registro.codIncCPRP
                        S1010.codIncPisPasep = registro.codIncPisPasep
                        S1010.tetoRemun = registro.tetoRemun
                        S1010.observacao = registro.observacao
                        S1010.listaideProcessoCP = registro.listaideProcessoCP
                        S1010.listaideProcessoIRRF = registro.listaideProcessoIRRF
                        S1010.listaideProcessoFGTS = registro.listaideProcessoFGTS
                        S1010.IdESocial = registro.IdESocial
                        S1010.Protocolo = registro.Protocolo
                        S1010.retornoProcessamento = registro.retornoProcessamento
                        S1010.mensagemProcessamento = registro.mensagemProcessamento
                        S1010.SituacaoEnvio = "Aguardando Processamento"
                        S1010.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                        S1010.numeroRecibo = registro.numeroRecibo
                        S1010.IDOperacao = registro.IDOperacao
                        grid.Add(S1010)
                    End If
                End If
            Next
        End If

        Return grid



    End Function


    ''' <summary>
    ''' Latest row per code, table and start in the current environment, for the single start equal
    ''' to the highest iniValid among rows with return type 1, newest first. The inner MAX reads all
    ''' rows with no environment filter. No process lists are attached, and when no row has return
    ''' type 1 the MAX is NULL, the comparison matches nothing and the list is empty.
    ''' </summary>
    Public Function ListESocialAnterior() As List(Of S1010Mapping)
        Try
            Using banco As SqlClient.SqlConnection = New Connection().bancoESocial

                Dim script As String = "SELECT s.codRubr, s.ideTabRubr, s.iniValid, s.dscRubr, s.natRubr, s.tpRubr, s.codIncCP, s.codIncIRRF, s.codIncFGTS, s.codIncCPRP, s.tetoRemun, s.observacao, S.protocolo, S.retornoProcessamento, S.idTipoRetorno, S.IdESocial, S.dataHora, S.numeroRecibo, s.idOperacao FROM S1010 S INNER JOIN( SELECT codRubr, ideTabRubr, iniValid, MAX ( dataHora) AS dataHora FROM S1010 where tpAmb = " & TipoAmbiente & " GROUP BY codRubr, ideTabRubr, iniValid ) AS TB ON TB.codRubr = S.codRubr AND tb.ideTabRubr = s.ideTabRubr AND TB.iniValid = S.iniValid AND TB.dataHora = S.dataHora WHERE s.inivalid = (SELECT max(iniValid) FROM S1010 f WHERE f.idTipoRetorno = 1) ORDER BY S.dataHora DESC"
                Dim registro = banco.Query(Of S1010Mapping)(script).ToList()


                Return registro
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes every stored send with tpAmb 2, then the CP, FGTS and IRRF children of each deleted
    ''' id; rows with other tpAmb values and their children stay. The statements run without a
    ''' transaction, so an error part-way keeps whatever was already deleted and returns False after
    ''' the message.
    ''' </summary>
    Public Function LimpaBase() As Boolean
        Try
            Using banco As SqlClient.SqlConnection = New Connection().bancoESocial
                ' The ids are read before the parent delete because children are found only by id,
                ' and the delete removes the rows they would be read from.
                Dim sqlConsulta As String = "Select idEsocial from S1010 where tpAmb = 2"
                Dim idEsocial = banco.Query(Of String)(sqlConsulta).ToList()

                Dim sqlString As String = "delete from S1010 where tpAmb = 2"
                banco.Execute(sqlString)
                For Each id In idEsocial
                    Dim sql As String = "delete from S1010ideProcessoCP where idEsocial = @idEsocial"
                    banco.Execute(sql, New With {Key .idEsocial = id})
                    sql = "delete from S1010ideProcessoFGTS where idEsocial = @idEsocial"
                    banco.Execute(sql, New With {Key .idEsocial = id})
                    sql = "delete from S1010ideProcessoIRRF where idEsocial = @idEsocial"
                    banco.Execute(sql, New With {Key .idEsocial = id})
                Next
            End Using

            Return True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Produces display rows for the S1010 event from the two lists given, with the same pairing as
    ''' RETORNA_DADOS but emitting Evento objects with schema and XSD names instead of rubric data.
    ''' It differs in three places: an accepted exclusion is offered again only when some field
    ''' differs, an accepted row that does not qualify for an alteration is shown as concluded, and
    ''' stored rows missing from the payroll are matched on code, table and start. Any error shows a
    ''' message and returns an empty list rather than Nothing.
    ''' </summary>
    Public Function mostraGridS1010(listESocial As List(Of S1010Mapping), listFolha As List(Of S1010Mapping)) As List(Of Evento)
        Try
            ' Receipted groups are loaded here, while the other two lists come from the caller.
            Dim ListESocialSucesso As List(Of S1010Mapping) = ListarEsocialEnviado()
            Dim grid As New List(Of Evento)

            If listESocial.Count = 0 Then
                For Each registro In listFolha
                    Dim total As Integer = ListESocialSucesso.Where(Function(x) x.CodRubr = registro.CodRubr And x.IdeTabRubr = registro.IdeTabRubr).Count()
                    ' Same exactly-one test as RETORNA_DADOS: only an item with a single receipted
                    ' group for its code and table is left out.
                    If total = 1 Then
                        Continue For
                    End If

                    Dim evento As New Evento
                    evento.Nome = "S1010"
                    evento.Descricao = "Tabela de Rubricas"
                    evento.IniValid = ""
                    ' DirectCast needs GetGrupo's result to already be an Integer at run time; any
                    ' other type throws and the catch returns an empty list.
                    evento.Grupo = DirectCast(New Utils().GetGrupo(evento.Nome), Integer)
                    ' The schema is the event namespace followed by what Utils.RetornaVersaoXSD
                    ' returns for this event's XSD name and the configured VersaoEsocial.
                    evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabRubrica/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                    evento.XSD = Utils.eventoXml(evento.Nome)
                    evento.Protocolo = ""
                    evento.XmlRetorno = ""
                    evento.IDOperacao = OperacaoEvento.INCLUSAO
                    evento.SituacaoEnvio = "Aguardando Envio"
                    evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                    evento.NumeroRecibo = ""
                    ' Observacao doubles as the row label: code and description joined by a spaced
                    ' hyphen.
                    evento.Observacao = registro.CodRubr & " - " & registro.dscRubr
                    ' Inclusions have no stored id yet; rows built from a stored send carry its
                    ' IdESocial instead.
                    evento.Id = ""
                    grid.Add(evento)
                Next
            Else
                For Each registro In listFolha
                    Dim total As Integer = listESocial.Where(Function(x) x.CodRubr = registro.CodRubr And x.IdeTabRubr = registro.IdeTabRubr And x.IniValid = registro.IniValid).Count()
                    If total = 0 Then
                        Dim evento As New Evento
                        evento.Nome = "S1010"
                        evento.Descricao = "Tabela de Rubricas"
                        evento.IniValid = ""
                        evento.Grupo = DirectCast(New Utils().GetGrupo(evento.Nome), Integer)
                        evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabRubrica/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                        evento.XSD = Utils.eventoXml(evento.Nome)
                        evento.Protocolo = ""
                        evento.XmlRetorno = ""
                        evento.IDOperacao = OperacaoEvento.INCLUSAO
                        evento.SituacaoEnvio = "Aguardando Envio"
                        evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                        evento.NumeroRecibo = ""
                        evento.Observacao = registro.CodRubr & " - " & registro.dscRubr
                        evento.Id = ""
                        grid.Add(evento)
                    Else
                        Dim registroESOCIAL As S1010Mapping = listESocial.Where(Function(x) x.CodRubr = registro.CodRubr And x.IdeTabRubr = registro.IdeTabRubr And x.IniValid = registro.IniValid).SingleOrDefault()
                        registroESOCIAL.IDOperacao = New S1010Business().RetornaIDOperacao(registroESOCIAL.CodRubr, registroESOCIAL.IdeTabRubr, registroESOCIAL.IniValid, registroESOCIAL.dataHora)

                        If registroESOCIAL.idTipoRetorno = TipoRetorno.SUCESSO And registroESOCIAL.IDOperacao = 4 Then
                            ' Unlike RETORNA_DADOS, the item is offered again after an accepted
                            ' exclusion only when some sent field differs from the excluded row;
                            ' the process lists are not compared in this case.
                            If ((registro.natRubr <> registroESOCIAL.natRubr) Or (registro.CodRubr <> registroESOCIAL.CodRubr Or registro.IdeTabRubr <> registroESOCIAL.IdeTabRubr Or registro.dscRubr <> registroESOCIAL.dscRubr) Or (registro.tpRubr <> registroESOCIAL.tpRubr) Or
                  (registro.codIncCP <> registroESOCIAL.codIncCP Or registro.codIncIRRF <> registroESOCIAL.codIncIRRF Or registro.codIncFGTS <> registroESOCIAL.codIncFGTS Or registro.codIncCPRP <> registroESOCIAL.codIncCPRP Or registro.tetoRemun <> registroESOCIAL.tetoRemun Or
                  registro.observacao <> registroESOCIAL.observacao Or registro.codIncPisPasep <> registroESOCIAL.codIncPisPasep)) Then
                                Dim evento As New Evento
                                evento.Nome = "S1010"
                                evento.Descricao = "Tabela de Rubricas"
                                evento.IniValid = ""
                                evento.Grupo = DirectCast(New Utils().GetGrupo(evento.Nome), Integer)
                                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabRubrica/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                                evento.XSD = Utils.eventoXml(evento.Nome)
                                evento.Protocolo = ""
                                evento.XmlRetorno = ""
                                evento.IDOperacao = OperacaoEvento.INCLUSAO
                                evento.SituacaoEnvio = "Aguardando Envio"
                                evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                                evento.NumeroRecibo = ""
                                evento.Observacao = registro.CodRubr & " - " & registro.dscRubr
                                evento.Id = ""
                                grid.Add(evento)
                            End If
                        Else
                            ' Same pairing and comparison as RETORNA_DADOS: div becomes 1 when a
                            ' paired CP, IRRF or FGTS entry differs.
                            Dim div As Integer = 0
                            For index As Integer = 0 To registro.listaideProcessoCP.Count - 1
                                For index2 As Integer = 0 To registroESOCIAL.listaideProcessoCP.Count - 1
                                    If index < registro.listaideProcessoCP.Count AndAlso registro.listaideProcessoCP(index).IDEsocial = registroESOCIAL.listaideProcessoCP(index2).IDEsocial Then
                                        If registro.listaideProcessoCP(index).tpProc <> registroESOCIAL.listaideProcessoCP(index2).tpProc Or
                                            registro.listaideProcessoCP(index).nrProc <> registroESOCIAL.listaideProcessoCP(index2).nrProc Or
                                            registro.listaideProcessoCP(index).extDecisao <> registroESOCIAL.listaideProcessoCP(index2).extDecisao Or
                                            registro.listaideProcessoCP(index).codSusp <> registroESOCIAL.listaideProcessoCP(index2).codSusp Then
                                            div = 1

                                            index = index + 1
                                        Else
                                            index = index + 1
                                        End If
                                    End If
                                Next
                            Next
                            For index As Integer = 0 To registro.listaideProcessoIRRF.Count - 1
                                For index2 As Integer = 0 To registroESOCIAL.listaideProcessoIRRF.Count - 1
                                    If index < registro.listaideProcessoIRRF.Count AndAlso registro.listaideProcessoIRRF(index).IDEsocial = registroESOCIAL.listaideProcessoIRRF(index2).IDEsocial Then
                                        If registro.listaideProcessoIRRF(index).codSusp <> registroESOCIAL.listaideProcessoIRRF(index2).codSusp Or registro.listaideProcessoIRRF(index).nrPRoc <> registroESOCIAL.listaideProcessoIRRF(index2).nrPRoc Then
                                            div = 1
                                            index = index + 1
                                        Else
                                            index = index + 1
                                        End If
                                    End If
                                Next
                            Next
                            For index As Integer = 0 To registro.listaideProcessoFGTS.Count - 1
                                For index2 As Integer = 0 To registroESOCIAL.listaideProcessoFGTS.Count - 1
                                    If index < registro.listaideProcessoFGTS.Count AndAlso registro.listaideProcessoFGTS(index).IDEsocial = registroESOCIAL.listaideProcessoFGTS(index2).IDEsocial Then
                                        If registro.listaideProcessoFGTS(index).nrProc <> registroESOCIAL.listaideProcessoFGTS(index2).nrProc Then
                                            div = 1
                                            index = index + 1
                                        Else
                                            index = index + 1
                                        End If
                                    End If
                                Next
                            Next
                            ' Differences plus an accepted inclusion or alteration give an
                            ' alteration carrying the stored start, protocol, message and receipt.
                            If (registro.natRubr <> registroESOCIAL.natRubr Or (registro.CodRubr <> registroESOCIAL.CodRubr Or registro.IdeTabRubr <> registroESOCIAL.IdeTabRubr Or registro.dscRubr <> registroESOCIAL.dscRubr) Or registro.tpRubr <> registroESOCIAL.tpRubr Or
                                (registro.codIncCP <> registroESOCIAL.codIncCP Or registro.codIncIRRF <> registroESOCIAL.codIncIRRF Or registro.codIncFGTS <> registroESOCIAL.codIncFGTS Or registro.codIncCPRP <> registroESOCIAL.codIncCPRP Or registro.codIncPisPasep <> registroESOCIAL.codIncPisPasep Or registro.tetoRemun <> registroESOCIAL.tetoRemun Or registro.observacao <> registroESOCIAL.observacao) Or div = 1) And
                                (registroESOCIAL.IDOperacao = "1" Or registroESOCIAL.IDOperacao = "2") And registroESOCIAL.idTipoRetorno = TipoRetorno.SUCESSO Then
                                Dim evento As New Evento
                                evento.Nome = "S1010"
                                evento.Descricao = "Tabela de Rubricas"
                                evento.IniValid = registroESOCIAL.IniValid
                                evento.Grupo = DirectCast(New Utils().GetGrupo(evento.Nome), Integer)
                                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabRubrica/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                                evento.XSD = Utils.eventoXml(evento.Nome)
                                evento.Protocolo = registroESOCIAL.Protocolo
                                evento.XmlRetorno = registroESOCIAL.mensagemProcessamento
                                evento.IDOperacao = OperacaoEvento.ALTERACAO
                                evento.SituacaoEnvio = "Aguardando Envio"
                                evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                                evento.NumeroRecibo = registroESOCIAL.numeroRecibo
                                evento.Observacao = registro.CodRubr & " - " & registro.dscRubr
                                evento.Id = registroESOCIAL.IdESocial
                                grid.Add(evento)
                            ElseIf registroESOCIAL.idTipoRetorno = TipoRetorno.SUCESSO Then
                                Dim evento As New Evento
                                evento.Nome = "S1010"
                                evento.Descricao = "Tabela de Rubricas"
                                evento.IniValid = registroESOCIAL.IniValid
                                evento.Grupo = DirectCast(New Utils().GetGrupo(evento.Nome), Integer)
                                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabRubrica/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                                evento.XSD = Utils.eventoXml(evento.Nome)
                                evento.Protocolo = registroESOCIAL.Protocolo
                                evento.XmlRetorno = registroESOCIAL.mensagemProcessamento
                                evento.IDOperacao = registroESOCIAL.IDOperacao
                                evento.SituacaoEnvio = "Concluído"
                                evento.idTipoRetorno = TipoRetorno.SUCESSO
                                evento.NumeroRecibo = registroESOCIAL.numeroRecibo
                                evento.Observacao = registro.CodRubr & " - " & registro.dscRubr
                                evento.Id = registroESOCIAL.IdESocial
                                grid.Add(evento)
                            ElseIf registroESOCIAL.idTipoRetorno = TipoRetorno.REJEITADOS Then
                                ' Same rule as RETORNA_DADOS: a rejection whose message holds
                                ' <codigo>1505</codigo> is not listed.
                                If registroESOCIAL.mensagemProcessamento.Contains("<codigo>1505</codigo>") Then
                                    Continue For
                                End If

                                Dim evento As New Evento
                                evento.Nome = "S1010"
                                evento.Descricao = "Tabela de Rubricas"
                                evento.IniValid = registroESOCIAL.IniValid
                                evento.Grupo = DirectCast(New Utils().GetGrupo(evento.Nome), Integer)
                                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabRubrica/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                                evento.XSD = Utils.eventoXml(evento.Nome)
                                evento.Protocolo = registroESOCIAL.Protocolo
                                evento.XmlRetorno = registroESOCIAL.mensagemProcessamento
                                evento.IDOperacao = registroESOCIAL.IDOperacao
                                evento.SituacaoEnvio = "Rejeitado"
                                evento.idTipoRetorno = TipoRetorno.REJEITADOS
                                evento.NumeroRecibo = registroESOCIAL.numeroRecibo
                                evento.Observacao = registro.CodRubr & " - " & registro.dscRubr
                                evento.Id = registroESOCIAL.IdESocial
                                grid.Add(evento)
                            ElseIf registroESOCIAL.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                                Dim evento As New Evento
                                evento.Nome = "S1010"
                                evento.Descricao = "Tabela de Rubricas"
                                evento.IniValid = registroESOCIAL.IniValid
                                evento.Grupo = DirectCast(New Utils().GetGrupo(evento.Nome), Integer)
                                evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabRubrica/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                                evento.XSD = Utils.eventoXml(evento.Nome)
                                evento.Protocolo = registroESOCIAL.Protocolo
                                evento.XmlRetorno = registroESOCIAL.mensagemProcessamento
                                evento.IDOperacao = registroESOCIAL.IDOperacao
                                evento.SituacaoEnvio = "Aguardando Processamento"
                                evento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                                evento.NumeroRecibo = registroESOCIAL.numeroRecibo
                                evento.Observacao = registro.CodRubr & " - " & registro.dscRubr
                                evento.Id = registroESOCIAL.IdESocial
                                grid.Add(evento)
                            End If
                        End If
                    End If
                Next
                listESocial = listESocial.Where(Function(x) x.idTipoRetorno = TipoRetorno.SUCESSO Or x.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO).ToList()
                For Each registro In listESocial
                    ' Unlike RETORNA_DADOS, this match includes ideTabRubr, so an item under
                    ' another table does not keep a stored row from being excluded.
                    Dim total As Integer = listFolha.Where(Function(x) x.CodRubr = registro.CodRubr And x.IdeTabRubr = registro.IdeTabRubr And x.IniValid = registro.IniValid).Count()
                    If total = 0 Then
                        ' The exclusion keeps the stored start, protocol, message and receipt of
                        ' the send being excluded.
                        If registro.idTipoRetorno = TipoRetorno.SUCESSO And registro.IDOperacao <> 4 Then
                            Dim evento As New Evento
                            evento.Nome = "S1010"
                            evento.Descricao = "Tabela de Rubricas"
                            evento.IniValid = registro.IniValid
                            evento.Grupo = DirectCast(New Utils().GetGrupo(evento.Nome), Integer)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabRubrica/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = registro.Protocolo
                            evento.XmlRetorno = registro.mensagemProcessamento
                            evento.IDOperacao = 4
                            evento.SituacaoEnvio = "Aguardando Envio"
                            evento.idTipoRetorno = TipoRetorno.NAO_GERADO
                            evento.NumeroRecibo = registro.numeroRecibo
                            evento.Observacao = registro.CodRubr & " - " & registro.dscRubr
                            evento.Id = registro.IdESocial
                            grid.Add(evento)
                        ElseIf registro.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO Then
                            Dim evento As New Evento
                            evento.Nome = "S1010"
                            evento.Descricao = "Tabela de Rubricas"
                            evento.IniValid = registro.IniValid
                            evento.Grupo = DirectCast(New Utils().GetGrupo(evento.Nome), Integer)
                            evento.Schema = "http://www.esocial.gov.br/schema/evt/evtTabRubrica/" & Utils.RetornaVersaoXSD(Utils.eventoXml(evento.Nome), VersaoEsocial)
                            evento.XSD = Utils.eventoXml(evento.Nome)
                            evento.Protocolo = registro.Protocolo
                            evento.XmlRetorno = registro.mensagemProcessamento
                            evento.IDOperacao = registro.IDOperacao
                            evento.SituacaoEnvio = "Aguardando Processamento"
                            evento.idTipoRetorno = TipoRetorno.AGUARDANDO_PROCESSAMENTO
                            evento.NumeroRecibo = registro.numeroRecibo
                            evento.Observacao = registro.CodRubr & " - " & registro.dscRubr
                            evento.Id = registro.IdESocial
                            grid.Add(evento)
                        End If
                    End If

                Next
            End If

            Return grid
        Catch ex As Exception
            MsgBox(ex.ToString())
            Dim grid As New List(Of Evento)
            Return grid
        End Try
    End Function

    ''' <summary>
    ''' Reads a returned result holding the sent event package and its receipt, fills one
    ''' S1010Mapping from them, stores it with Insert and its log when the event id is new, and
    ''' returns it. Each part is found by element name with GetElement, re-parsed as its own
    ''' document and loaded into a DataSet whose inferred tables are named after the nested
    ''' elements, such as recepcao, recibo, ideEvento and ideRubrica. A missing element, a missing
    ''' required table or column, or a non-numeric field makes the call show the error and return
    ''' Nothing.
    ''' </summary>
    Public Function DeserializeXML(xml As String) As S1010Mapping
        Try

            Dim doc As XDocument = XDocument.Parse(xml)
            Dim element As XElement = GetElement(doc, "evento")
            ' Taking the element's text and parsing it again gives a standalone document, so the
            ' next search for eSocial starts inside the event package only.
            Dim wsPacote As String = element.ToString()
            Dim docWs As XDocument = XDocument.Parse(wsPacote)
            Dim elementWs As XElement = GetElement(docWs, "eSocial")
            Dim stringWs As String = elementWs.ToString()
            Dim docWsString As XDocument = XDocument.Parse(stringWs)
            Dim dataSetWs As New DataSet
            ' ReadXml infers the schema: elements with children or attributes become tables,
            ' simple child elements become columns, and attributes such as the event's id become
            ' columns too.
            dataSetWs.ReadXml(docWsString.CreateReader())

            ' The receipt is searched from the outer document, so the first recibo element
            ' anywhere in it is used, and the first eSocial inside that is loaded.
            Dim element1 As XElement = GetElement(doc, "recibo")
            Dim wsPacote1 As String = element1.ToString()
            Dim docWs1 As XDocument = XDocument.Parse(wsPacote1)
            Dim elementWs1 As XElement = GetElement(docWs1, "eSocial")
            Dim stringWs1 As String = elementWs1.ToString()
            Dim docWsString1 As XDocument = XDocument.Parse(stringWs1)
            Dim dataSetWs1 As New DataSet
            dataSetWs1.ReadXml(docWsString1.CreateReader())

            Dim eventoS1010 = New S1010Mapping()
            eventoS1010.Usuario = UsuarioBanco
            eventoS1010.Maquina = Environment.MachineName

            Dim recepcao = dataSetWs1.Tables("recepcao")
            For Each row As DataRow In recepcao.Rows
                ' Each loop keeps the value from the last row, so with several recepcao rows only
                ' the last reception time and protocol stay.
                Dim data As String = row("dhRecepcao").ToString()
                eventoS1010.dataHora = data
            Next
            recepcao = dataSetWs1.Tables("recepcao")
            For Each row As DataRow In recepcao.Rows
                Dim protocolo As String = row("protocoloEnvioLote").ToString()
                eventoS1010.Protocolo = protocolo
            Next

            ' The recibo table is optional here and is checked for Nothing; when absent, the
            ' receipt number stays empty and the result counts as rejected below.
            Dim recibo As DataTable = dataSetWs1.Tables("recibo")
            If Not IsNothing(recibo) Then
                For Each row As DataRow In recibo.Rows
                    Dim numeroRecibo As String = row("nrRecibo").ToString()
                    eventoS1010.numeroRecibo = numeroRecibo
                Next
            End If
            ' The receipt number decides the outcome: present means success and the receipt XML
            ' becomes the processing message; absent or empty means rejected and no message is
            ' set.
            If Not String.IsNullOrEmpty(eventoS1010.numeroRecibo) Then
                eventoS1010.idTipoRetorno = TipoRetorno.SUCESSO
                eventoS1010.mensagemProcessamento = stringWs1
            Else
                eventoS1010.idTipoRetorno = TipoRetorno.REJEITADOS
            End If
            ' Inclusion is the default; the inclusao, alteracao and exclusao tables below are
            ' checked in that order, so when more than one is present the last one found sets the
            ' operation.
            eventoS1010.IDOperacao = OperacaoEvento.INCLUSAO
            eventoS1010.retornoProcessamento = True
            Dim evtTabRubrica As DataTable = dataSetWs.Tables("evtTabRubrica")

            If Not IsNothing(evtTabRubrica) Then
                For Each row As DataRow In evtTabRubrica.Rows
                    ' The event's id attribute becomes the id column of evtTabRubrica. Without
                    ' that table, or with an empty id, nothing further is read or stored and
                    ' control reaches the end of the function, which then returns Nothing.
                    eventoS1010.IdESocial = row("id").ToString()
                Next
            End If
            If Not String.IsNullOrEmpty(eventoS1010.IdESocial) Then
                ' ideEvento and ideEmpregador are read without a Nothing check, and CInt throws on
                ' empty or non-numeric text, so either problem ends the call with Nothing after
                ' the message.
                Dim ideEvento As DataTable = dataSetWs.Tables("ideEvento")
                For Each row As DataRow In ideEvento.Rows
                    eventoS1010.tpAmb = CInt(row("tpAmb").ToString())
                    eventoS1010.procEmi = CInt(row("procEmi").ToString())
                    eventoS1010.verProc = row("verProc").ToString()
                Next
                Dim ideEmpregador As DataTable = dataSetWs.Tables("ideEmpregador")
                For Each row As DataRow In ideEmpregador.Rows
                    eventoS1010.tpInsc = CInt(row("tpInsc").ToString())
                    eventoS1010.nrInsc = row("nrInsc").ToString()
                Next
                ' inclusao has no fields read here; its presence and row count only drive the loop
                ' that sets the operation and reads the rubric tables.
                Dim incluir As DataTable = dataSetWs.Tables("inclusao")
                If Not IsNothing(incluir) Then
                    For Each rows As DataRow In incluir.Rows
                        eventoS1010.IDOperacao = OperacaoEvento.INCLUSAO
                        Dim ideRubrica As DataTable = dataSetWs.Tables("ideRubrica")
                        ' ideRubrica and dadosRubrica are read as whole tables, not through the
                        ' current inclusao row, so each outer row sees the same rows and the last
                        ' row's values win.
                        For Each row As DataRow In ideRubrica.Rows
                            eventoS1010.CodRubr = row("CodRubr").ToString()
                            eventoS1010.IdeTabRubr = row("IdeTabRubr").ToString()
                            eventoS1010.IniValid = row("IniValid").ToString()
                            ' Optional elements only become columns when present in the XML, so
                            ' their columns are tested before reading and the properties stay
                            ' unset otherwise.
                            If row.Table.Columns.Contains("FimValid") Then
                                eventoS1010.FimValid = row("FimValid").ToString()
                            End If
                        Next
                        Dim dadosRubrica As DataTable = dataSetWs.Tables("dadosRubrica")
                        For Each row As DataRow In dadosRubrica.Rows
                            eventoS1010.dscRubr = row("dscRubr").ToString()
                            eventoS1010.natRubr = CInt(row("natRubr").ToString())
                            eventoS1010.tpRubr = CInt(row("tpRubr").ToString())
                            eventoS1010.codIncCP = row("codIncCP").ToString()
                            eventoS1010.codIncIRRF = row("codIncIRRF").ToString()
                            eventoS1010.codIncFGTS = row("codIncFGTS").ToString()
                            If row.Table.Columns.Contains("codIncCPRP") Then
                                eventoS1010.codIncCPRP = row("codIncCPRP").ToString()
                            End If
                            If row.Table.Columns.Contains("tetoRemun") Then
                                eventoS1010.tetoRemun = row("tetoRemun").ToString()
                            End If
                            If row.Table.Columns.Contains("observacao") Then
                                eventoS1010.observacao = row("observacao").ToString()
                            End If
                        Next
                    Next
                End If
                ' An alteracao fills the same fields as an inclusion, from the same ideRubrica and
                ' dadosRubrica tables, and sets the operation to alteration.
                Dim alterar As DataTable = dataSetWs.Tables("alteracao")
                If Not IsNothing(alterar) Then
                    For Each rows As DataRow In alterar.Rows
                        eventoS1010.IDOperacao = OperacaoEvento.ALTERACAO
                        Dim ideRubrica As DataTable = dataSetWs.Tables("ideRubrica")
                        For Each row As DataRow In ideRubrica.Rows
                            eventoS1010.CodRubr = row("CodRubr").ToString()
                            eventoS1010.IdeTabRubr = row("IdeTabRubr").ToString()
                            eventoS1010.IniValid = row("IniValid").ToString()
                            If row.Table.Columns.Contains("FimValid") Then
                                eventoS1010.FimValid = row("FimValid").ToString()
                            End If
                        Next
                        Dim dadosRubrica As DataTable = dataSetWs.Tables("dadosRubrica")
                        For Each row As DataRow In dadosRubrica.Rows
                            eventoS1010.dscRubr = row("dscRubr").ToString()
                            eventoS1010.natRubr = CInt(row("natRubr").ToString())
                            eventoS1010.tpRubr = CInt(row("tpRubr").ToString())
                            eventoS1010.codIncCP = row("codIncCP").ToString()
                            eventoS1010.codIncIRRF = row("codIncIRRF").ToString()
                            eventoS1010.codIncFGTS = row("codIncFGTS").ToString()
                            If row.Table.Columns.Contains("codIncCPRP") Then
                                eventoS1010.codIncCPRP = row("codIncCPRP").ToString()
                            End If
                            If row.Table.Columns.Contains("tetoRemun") Then
                                eventoS1010.tetoRemun = row("tetoRemun").ToString()
                            End If
                            If row.Table.Columns.Contains("observacao") Then
                                eventoS1010.observacao = row("observacao").ToString()
                            End If
                        Next
                    Next
                End If
                Dim desativar As DataTable = dataSetWs.Tables("exclusao")
                If Not IsNothing(desativar) Then
                    For Each rows In desativar.Rows
                        ' An exclusion sets operation 4 and only the rubric's identity and dates;
                        ' description and incidence fields keep whatever the earlier branches set,
                        ' or stay unset.
                        eventoS1010.IDOperacao = 4
                        Dim ideRubrica As DataTable = dataSetWs.Tables("ideRubrica")
                        For Each row As DataRow In ideRubrica.Rows
                            eventoS1010.CodRubr = row("CodRubr").ToString()
                            eventoS1010.IdeTabRubr = row("IdeTabRubr").ToString()
                            eventoS1010.IniValid = row("IniValid").ToString()
                            If row.Table.Columns.Contains("FimValid") Then
                                eventoS1010.FimValid = row("FimValid").ToString()
                            End If
                        Next
                    Next
                End If

                If Not IsNothing(eventoS1010) Then
                    ' The row and its log entry are written only when no row with this event id
                    ' exists yet, so reading the same result twice stores it once. A failed count
                    ' returns -1 and leads to no insert.
                    Dim vereficaRegistro = VerificaRegitroS1010(eventoS1010.IdESocial)
                    If vereficaRegistro = 0 Then
                        ' The log keeps the raw event package and receipt XML under the event id,
                        ' with the reception time and protocol, once the row is stored.
                        If Insert(eventoS1010, eventoS1010.idTipoRetorno) Then Utils.InsertLog(eventoS1010.IdESocial.ToString(), "S1010", wsPacote, stringWs1, eventoS1010.dataHora, eventoS1010.Protocolo)
                    End If
                End If

                ' The object is returned even when nothing was stored because the id already
                ' existed or the insert failed.
                Return eventoS1010
            End If

        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks every node of the document in document order, root included, and returns the first
    ''' element whose local name matches, ignoring namespace and prefix, or Nothing when none does.
    ''' When names repeat, the first in document order wins, so an ancestor beats its descendants of
    ''' the same name.
    ''' </summary>
    Public Function GetElement(ByVal doc As XDocument, ByVal elementName As String) As XElement
        For Each desc As XNode In doc.DescendantNodes()
            If TypeOf desc Is XElement Then
                Dim element As XElement = desc
                If element.Name.LocalName.Equals(elementName) Then
                    Return element
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Number of stored rows with this event id. Errors return -1.
    ''' </summary>
    Public Function VerificaRegitroS1010(idEsocial As String) As Integer
        Try
            Using banco As SqlClient.SqlConnection = New Connection().bancoESocial

                ' COUNT always returns one row, 0 when the id is absent, so SingleOrDefault yields
                ' the count itself.
                Dim script As String = "select count(*) from S1010 where idEsocial = @idEsocial"
                Dim registro = banco.Query(Of Integer)(script, New With {Key .idEsocial = idEsocial}).SingleOrDefault()
                Return registro

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Lists receipted sends in the current environment, one row per start date, code, table and
    ''' return type, with the latest send time.
    ''' </summary>
    Public Function ListarEsocialEnviado() As List(Of S1010Mapping)
        Try
            Using banco As SqlClient.SqlConnection = New Connection().bancoESocial

                ' Both NULL and empty receipt numbers are left out. idTipoRetorno is part of the
                ' grouping, so the same start, code and table with two return types gives two
                ' rows, which matters to the exactly-one tests in RETORNA_DADOS and
                ' mostraGridS1010.
                Dim script As String = "SELECT iniValid, codRubr, ideTabRubr, idTipoRetorno, MAX(dataHora) as dataHora FROM S1010 WHERE tpAmb = " & TipoAmbiente & " and ISNULL(numeroRecibo, '') <> '' GROUP BY iniValid, codRubr, ideTabRubr, idTipoRetorno"

                Dim registro = banco.Query(Of S1010Mapping)(script).ToList()

                Return registro
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString())
            Return Nothing
        End Try
    End Function
End Class
