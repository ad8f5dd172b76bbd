' Builds, stores and updates S-1207 records through Dapper, on connections taken from Connection.
' Get returns a fixed in-memory S1207Mapping tree. Insert writes a mapping and its nested dmDev,
' establishment and item rows in one transaction, tying each child row to the parent by the
' parent's IdESocial. UpdateEventoProcessado records the processing result for an IdESocial, and
' on success it can flag as excluido the row whose receipt the record points to. ListFolha picks
' which calculation lists to merge from the ParcelaUnica13 and geraApenas13Salario flags and the
' month in Mes.
Imports Dapper
Imports Dapper.SqlMapper
Imports System.Data.SqlClient

Partial Public Class S1207Business

    ''' <summary>
    ''' Builds one S1207Mapping from constants and reads nothing through the connection it opens.
    ''' The nested loops give 2 dmDev entries. Each has 6 current establishments with 3 items apiece
    ''' (18 items) and 3 prior periods with 3 establishments of 3 items each (27 items). That makes
    ''' 36 current and 54 prior items in all. Any exception returns Nothing instead of a list.
    ''' </summary>
    Public Function [Get]() As List(Of S1207Mapping)
        Try
            Using banco = New Connection().banco

                Dim resultadoFinal = New List(Of S1207Mapping)

                ' TESTE APENAS
                Dim novo = New S1207Mapping
                novo.indRetif = 1
                novo.nrRecibo = "1.2.0000000000027270789"
                novo.indApuracao = 1
                novo.perApur = "2018-01"
                novo.tpAmb = 1
                novo.procEmi = 1
                novo.verProc = "1.0"
                '--------------------------
                novo.tpInsc = 1
                novo.nrInsc = "58542990000170"
                novo.Cpf = "79934779056"

                Dim listDmDev = New List(Of S1207DmDev)
                For iDMDev As Integer = 0 To 1
                    Dim dmDev = New S1207DmDev
                    dmDev.ideDmDev = "a"
                    dmDev.nrBeneficio = "123"

                    Dim listaInfoPerApurIdeEstab = New List(Of S1207InfoPerApur_IdeEstab)
                    For iinfoPerApur As Integer = 0 To 5
                        Dim infoPerApur = New S1207InfoPerApur_IdeEstab
                        infoPerApur.tpInsc = 1
                        infoPerApur.nrInsc = "24428074000191"

                        Dim listInfoPerApurItensremun = New List(Of S1207InfoPerApur_ItensRemun)
                        For iitens As Integer = 0 To 2
                            Dim iteRemun = New S1207InfoPerApur_ItensRemun
                            iteRemun.codRubr = "a2a2"
                            iteRemun.ideTabRubr = "e2e2e"
                            iteRemun.qtdRubr = "12,25"
                            iteRemun.fatorRubr = "45,36"
                            iteRemun.vrRubr = "452,32"
                            iteRemun.indApurIR = 1
                            listInfoPerApurItensremun.Add(iteRemun)
                        Next
                        infoPerApur.listaInfoPerApur_ItensRemun = listInfoPerApurItensremun

                        listaInfoPerApurIdeEstab.Add(infoPerApur)
                    Next
                    dmDev.listaInfoPerApur_IdeEstab = listaInfoPerApurIdeEstab

                    Dim listInfoAnt = New List(Of S1207InfoPerAnt_IdePeriodo)
                    For ianp As Integer = 0 To 2
                        Dim infoperAnt = New S1207InfoPerAnt_IdePeriodo

                        infoperAnt.perRef = "2017-01"

                        Dim listIdeEstabInfoAnt = New List(Of S1207InfoPerAnt_IdeEstab)
                        For ID As Integer = 0 To 2
                            Dim ideEstabInfoAnt = New S1207InfoPerAnt_IdeEstab
                            ideEstabInfoAnt.tpInsc = 1
                            ideEstabInfoAnt.nrInsc = "73990490000194"

                            Dim listItensRemun = New List(Of S1207InfoPerAnt_ItensRemun)

                            For iItensReumn As Integer = 0 To 2
                                Dim ItensRemun = New S1207InfoPerAnt_ItensRemun
                                ItensRemun.codRubr = "we2"
                                ItensRemun.ideTabRubr = "234234"
                                ItensRemun.qtdRubr = "556,21"
                                ItensRemun.fatorRubr = "154,32"
                                ItensRemun.vrRubr = "15,25"
                                ItensRemun.indApurIR = 1
                                listItensRemun.Add(ItensRemun)
                            Next
                            ideEstabInfoAnt.listaInfoPerAnt_ItensRemun = listItensRemun
                            listIdeEstabInfoAnt.Add(ideEstabInfoAnt)
                        Next
                        infoperAnt.listaInfoPerAnt_IdeEstab = listIdeEstabInfoAnt
                        listInfoAnt.Add(infoperAnt)
                    Next
                    dmDev.listaInfoPerAnt_IdePeriodo = listInfoAnt
                    listDmDev.Add(dmDev)
                Next
                novo.listaDmDev = listDmDev
                '--------------

                resultadoFinal.Add(novo)

                Dim aux = ""

                Return resultadoFinal
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#Region "Insert"
    ''' <summary>
    ''' Importa o mapping de S-1207 na lista de S1207 para o banco de dados
    ''' </summary>
    Public Function Insert(s1207 As S1207Mapping, IDTipoRetorno As Integer) As Boolean
        ' All Executes run in one transaction. An exception partway through rolls back the rows
        ' already written and returns False.
        Try
            Using banco = New Connection().bancoESocial
                ' Opens the connection only if it is closed, because BeginTransaction needs an
                ' open connection.
                If banco.State = ConnectionState.Closed Then banco.Open()
                Using tran = banco.BeginTransaction()

                ' IDTipoRetorno is joined into the text as a number rather than bound, and
                ' excluido is always written as 0. The other values are read by Dapper from
                ' properties of s1207 that match the @ names.
                Dim sql As String =
                "INSERT INTO S1207( idESocial, protocolo, retornoProcessamento, mensagemProcessamento, dataHora, usuario, maquina, IDTipoRetorno, IDOperacao, numeroRecibo, indRetif, nrRecibo, indApuracao, perApur, cpf, tpAmb, procEmi, verProc, IDTrabalhador, excluido, nome, tpInsc, nrInsc)" &
                " VALUES ( @idESocial, @protocolo, @retornoProcessamento, @mensagemProcessamento, @dataHora, @usuario, @maquina, " & IDTipoRetorno & ", @IDOperacao, @numeroRecibo, @indRetif, @nrRecibo, @indApuracao, @perApur, @cpf, @tpAmb, @procEmi, @verProc, @IDTrabalhador, 0, @nome, @tpInsc, @nrInsc);"

                Execute(banco, sql, s1207, tran)
                ''--------------------------------------------------------------------------------
                For Each dmDev In s1207.listaDmDev

                    ' The parent IdESocial goes in as a quoted literal, with each single quote
                    ' doubled so that the string stays one SQL literal. @IDTrabalhador,
                    ' @nrBeneficio and the other parameters come from the dmDev object, not from
                    ' s1207.
                    Dim sqlDmDev As String =
                        "INSERT INTO S1207DmDev( idesocial, ideDmDev, IDTrabalhador, nrBeneficio, dtPgto)" &
                        " VALUES ( '" & Replace(s1207.IdESocial, "'", "''") & "', @ideDmDev, @IDTrabalhador, @nrBeneficio, @dtPgto);"

                    ' Each child Execute gets the same tran. The command must be enlisted in the
                    ' open transaction, and its row then commits or rolls back with the parent
                    ' row.
                    Execute(banco, sqlDmDev, dmDev, tran)

                    '-----------------------------------------------------------------

                    If Not IsNothing(dmDev.listaInfoPerApur_IdeEstab) Then
                        ' Current-period establishments are skipped when the list is Nothing.
                        ' Insert writes no rows from listaInfoPerAnt_IdePeriodo.
                        For Each iPerApurIdeEstab In dmDev.listaInfoPerApur_IdeEstab

                            Dim sqlInfoPerApurIdeEstab As String =
                        "INSERT INTO S1207InfoPerApurIdeEstab( idEsocial, IDTrabalhador, tpInsc, nrInsc, ideDmDev)" &
                        " VALUES ('" & Replace(s1207.IdESocial, "'", "''") & "', @IDTrabalhador, @tpInsc, @nrInsc, @ideDmDev)"

                            ' tpInsc, nrInsc, @IDTrabalhador and @ideDmDev bind from the
                            ' establishment object. ideDmDev must therefore be set on it to match
                            ' its dmDev row.
                            Execute(banco, sqlInfoPerApurIdeEstab, iPerApurIdeEstab, tran)

                            ' Item rows take their @ideDmDev and @IDTrabalhador from each item
                            ' object, keyed to the same parent IdESocial literal.
                            For Each iPerApurItensRemun In iPerApurIdeEstab.listaInfoPerApur_ItensRemun
                                Dim sqlInfoPerApurItensRemun As String =
                                    "INSERT INTO S1207InfoPerApurItensRemun( idEsocial, ideDmDev, IDTrabalhador, codRubr, ideTabRubr, qtdRubr, fatorRubr, vrRubr, indApurIR)" &
                                    " VALUES ( '" & Replace(s1207.IdESocial, "'", "''") & "', @ideDmDev, @IDTrabalhador, @codRubr, @ideTabRubr, @qtdRubr, @fatorRubr, @vrRubr, @indApurIR );"

                                Execute(banco, sqlInfoPerApurItensRemun, iPerApurItensRemun, tran)
                            Next
                        Next
                    End If
                Next

                ' Commit runs only after every row is written. The Return inside the Using blocks
                ' still disposes the transaction and the connection on the way out.
                tran.Commit()
                Return True
                End Using
            End Using
        Catch ex As Exception
            ' Shows the full exception text to the user before reporting failure.
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Returns True when the updates finish and False after showing the exception. Unlike Insert,
    ''' these statements run without a transaction, so a failure after the excluido update leaves
    ''' that update in place.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using banco = New Connection().bancoESocial
                If retornoProcessamento Then
                    Dim sqlAux = "Select * from S1207 where idesocial = @idEsocial"
                    ' SingleOrDefault gives Nothing when no row has this IdESocial. It throws when
                    ' more than one row matches, which lands in the Catch and returns False.
                    Dim trabalhadorRecbAux = (Query(Of S1207Mapping)(banco, sqlAux, New With {.idEsocial = IdESocial})).SingleOrDefault

                    If Not IsNothing(trabalhadorRecbAux) Then
                        ' A stored nrRecibo is the receipt of an earlier row. That row is searched
                        ' for through its numeroRecibo column, the receipt saved by an earlier
                        ' successful update.
                        If Not String.IsNullOrEmpty(trabalhadorRecbAux.nrRecibo) Then
                            sqlAux = "Select * from S1207 where numeroRecibo = @numRec"
                            Dim recibex = (Query(Of S1207Mapping)(banco, sqlAux, New With {.numRec = trabalhadorRecbAux.nrRecibo})).SingleOrDefault
                            If Not IsNothing(recibex) Then
                                Dim SQLUpdateAux = "update S1207 set excluido = 1 where idEsocial = @idAux"
                                ' Marks the earlier row as excluido = 1, keyed by that row's own
                                ' IdESocial, before the current row gets its result.
                                Execute(banco, SQLUpdateAux, New With {.idAux = recibex.IdESocial})
                            End If
                        End If
                    End If

                    ' The success path also stores numeroRecibo. A later record whose nrRecibo
                    ' equals this value can then find and flag this row.
                    Dim sql = "UPDATE S1207 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial"
                    Execute(banco, sql, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .numeroRecibo = numeroRecibo, .IdESocial = IdESocial})
                Else
                    ' The failure path leaves numeroRecibo unchanged and only records the status,
                    ' the message and the return type.
                    Dim sql = "UPDATE S1207 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial"
                    Execute(banco, sql, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .IdESocial = IdESocial})
                End If
            End Using


            Return True
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Collects the rows for one run from the calculation searches. For example, with both flags
    ''' False, the monthly list is returned, and in Mes = 12 the annual list is added after it. With
    ''' ParcelaUnica13 True and geraApenas13Salario True, only BuscaCalculoAnualTipoCalculo20 is
    ''' used, and only in month 12.
    ''' </summary>
    Public Function ListFolha() As List(Of S1207Mapping)
        Try
            Dim ret = New List(Of S1207Mapping)
            ' The flag is compared with True rather than tested directly. For a Boolean this picks
            ' the False case.
            If ParcelaUnica13 <> True Then
                If geraApenas13Salario = False Then
                    Dim lst = BuscaCalculoMensal()
                    ret.AddRange(lst)
                    If Mes = 12 Then
                        Dim lstAnual = BuscaCalculoAnual()
                        ret.AddRange(lstAnual)
                    End If
                Else
                    ' When only the 13th salary is asked for and Mes is not 12, nothing is added
                    ' and an empty list is returned.
                    If Mes = 12 Then
                        Dim lstAnual = BuscaCalculoAnual()
                        ret.AddRange(lstAnual)
                    End If
                End If
            Else
                If geraApenas13Salario = False Then
                    Dim lst = BuscaCalculoMensal()
                    ret.AddRange(lst)
                    If Mes = 12 Then
                        ' Under ParcelaUnica13 the December annual list comes from
                        ' BuscaCalculoAnualParcelaUnica instead of BuscaCalculoAnual.
                        Dim lstAnual = BuscaCalculoAnualParcelaUnica()
                        ret.AddRange(lstAnual)
                    End If
                Else
                    If Mes = 12 Then
                        Dim lstAnual = BuscaCalculoAnualTipoCalculo20()
                        ret.AddRange(lstAnual)
                    End If
                End If
            End If

            Return ret
        Catch ex As Exception
            ' Any exception from the searches is shown. The method then returns Nothing rather
            ' than a partial list.
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function


End Class
