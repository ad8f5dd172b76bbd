' Reads payroll event records and their child rows back from the database for the period set in
' [Shared], and chooses which payroll calculation loaders feed the event list. ListESocial runs
' one query for the newest header of each key. It then runs four child queries per header and
' nests the rows into a tree of pay statements, establishments, remuneration blocks and items.
' ListFolha reads the [Shared] flags, the company code and the month, and joins the results of the
' chosen Busca* loaders in a fixed order. The two methods share no state beyond the [Shared]
' values. On error ListESocial returns Nothing, while ListFolha returns an empty list.
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S1200Business

    ''' <summary>
    ''' Returns the newest non-deleted record for each cpf, indApuracao and perApur of the current
    ''' environment and period, with all its child rows loaded. Any failure shows a message box and
    ''' returns Nothing, so a caller cannot mistake it for a period with no records.
    ''' </summary>
    Public Function ListESocial() As List(Of S1200Mapping)

        Try

            ' The connection stays open for the whole method, because the header query and every
            ' child query run on it; Using closes it on the normal return and on the exception
            ' path alike.
            Using cn = New Connection().bancoESocial

                Dim ListaGeral As New List(Of S1200Mapping)

                Dim comandoString As String = ""

                Dim S1200s As New List(Of S1200Mapping)

                ' CDbl throws if Mes is not numeric. The Catch below then shows it and returns
                ' Nothing.
                If CDbl([Shared].Mes) = 12 Then

                    ' Mes is left-padded to two digits, so Mes "3" gives Ano followed by "-03" and
                    ' Mes "12" gives Ano followed by "-12"; this must match how perApur is stored
                    ' for the equality test to find rows.
                    comandoString = [Shared].Ano + "-" + [Shared].Mes.PadLeft(2, "0")

                    ' The inner select finds the latest datahora per cpf, indApuracao and perApur,
                    ' and the join keeps the row holding it. The excluido filter is applied after
                    ' that choice, so a key whose newest row is deleted yields no row instead of
                    ' an older one. Two rows tied on datahora both come back.
                    Dim Comando = "SELECT S1200.* FROM S1200 INNER JOIN( SELECT S1200.cpf, indApuracao, perApur, MAX ( datahora) AS datahora FROM S1200 WHERE tpAmb = @tpAmb and perApur = @perApur GROUP BY cpf, indApuracao, perApur ) AS tb1 ON S1200.cpf = tb1.cpf AND tb1.indApuracao = S1200.indApuracao AND tb1.perApur = S1200.perApur AND S1200.dataHora = tb1.datahora where S1200.perApur = @perApur and S1200.excluido = 0"

                    S1200s = cn.Query(Of S1200Mapping)(Comando, New With {.tpAmb = [Shared].TipoAmbiente, .perApur = comandoString}, buffered:=True).ToList()

                    Dim Comando13 = "SELECT S1200.* FROM S1200 INNER JOIN( SELECT S1200.cpf, indApuracao, perApur, MAX ( datahora) AS datahora FROM S1200 WHERE tpAmb = @tpAmb and perApur = @perApur GROUP BY cpf, indApuracao, perApur ) AS tb1 ON S1200.cpf = tb1.cpf AND tb1.indApuracao = S1200.indApuracao AND tb1.perApur = S1200.perApur AND S1200.dataHora = tb1.datahora where S1200.perApur = @perApur and S1200.excluido = 0"

                    ' The same query runs a second time with perApur set to the bare Ano, so
                    ' December also picks up records whose period is the year alone; they are
                    ' appended after the monthly ones.
                    Dim resulte13 = cn.Query(Of S1200Mapping)(Comando13, New With {.tpAmb = [Shared].TipoAmbiente, .perApur = [Shared].Ano}, buffered:=True).ToList()

                    S1200s.AddRange(resulte13)

                Else

                    ' Months other than December run only the "Ano-MM" query.
                    comandoString = [Shared].Ano + "-" + [Shared].Mes.PadLeft(2, "0")

                    Dim strCmd As String = "SELECT S1200.* FROM S1200 INNER JOIN( SELECT S1200.cpf, indApuracao, perApur, MAX ( datahora) AS datahora FROM S1200 WHERE tpAmb = @tpAmb and perApur = @perApur GROUP BY cpf, indApuracao, perApur ) AS tb1 ON S1200.cpf = tb1.cpf AND tb1.indApuracao = S1200.indApuracao AND tb1.perApur = S1200.perApur AND S1200.dataHora = tb1.datahora where S1200.perApur = @perApur and S1200.excluido = 0"

                    S1200s = cn.Query(Of S1200Mapping)(strCmd, New With {.tpAmb = [Shared].TipoAmbiente, .perApur = comandoString}, buffered:=True).ToList()

                End If

                For Each item As S1200Mapping In S1200s

                    ' Only the fields assigned below carry over to the returned object, so a new
                    ' column in S1200Mapping must also be copied here or it reaches callers empty.
                    Dim S1200 As New S1200Mapping

                    S1200.IdESocial = item.IdESocial
                    S1200.Protocolo = item.Protocolo
                    S1200.retornoProcessamento = item.retornoProcessamento
                    S1200.mensagemProcessamento = item.mensagemProcessamento
                    S1200.dataHora = item.dataHora
                    S1200.Usuario = item.Usuario
                    S1200.Maquina = item.Maquina
                    S1200.excluido = item.excluido
                    S1200.idTipoRetorno = item.idTipoRetorno
                    S1200.IDOperacao = item.IDOperacao
                    S1200.numeroRecibo = item.numeroRecibo
                    S1200.indRetif = item.indRetif
                    S1200.nrRecibo = item.nrRecibo
                    S1200.indApuracao = item.indApuracao
                    S1200.perApur = item.perApur
                    S1200.indGuia = item.indGuia
                    S1200.cpf = item.cpf
                    S1200.indMV = item.indMV
                    S1200.nmTrab = item.nmTrab
                    S1200.dtNascto = item.dtNascto
                    S1200.tpInsc_sucessaoVinc = item.tpInsc_sucessaoVinc
                    S1200.nrInsc_sucessaoVinc = item.nrInsc_sucessaoVinc
                    S1200.matricAnt = item.matricAnt
                    S1200.dtAdm = item.dtAdm
                    S1200.observacao = item.observacao
                    S1200.tpAmb = item.tpAmb
                    S1200.procEmi = item.procEmi
                    S1200.verProc = item.verProc

                    ' Each header costs four more queries keyed by IdESocial, so 50 headers mean
                    ' 200 child queries after the first one.
                    Dim comandoRemun As String = "SELECT * FROM S1200RemunOutrEmpr  where idesocial = @idESocial"

                    Dim result As List(Of S1200RemunOutrEmpr) = cn.Query(Of S1200RemunOutrEmpr)(comandoRemun, New With {.idESocial = item.IdESocial}, buffered:=True).ToList()

                    Dim remunOutrEmprList As New List(Of S1200RemunOutrEmpr)

                    ' Rows from other employers hang straight off the record, with no further
                    ' matching.
                    For Each itemRemunJor As S1200RemunOutrEmpr In result

                        Dim remunOutrEmpr As New S1200RemunOutrEmpr

                        remunOutrEmpr.IDEsocial = itemRemunJor.IDEsocial
                        remunOutrEmpr.tpInsc = itemRemunJor.tpInsc
                        remunOutrEmpr.nrInsc = itemRemunJor.nrInsc
                        remunOutrEmpr.codCateg = itemRemunJor.codCateg
                        remunOutrEmpr.vlrRemunOE = itemRemunJor.vlrRemunOE

                        remunOutrEmprList.Add(remunOutrEmpr)

                    Next

                    S1200.listaRemunOutrEmpr = remunOutrEmprList

                    Dim ideDmDev As String = "SELECT * FROM S1200Dmdev WHERE idEsocial = @idESocial"

                    Dim resultIdeDmDev As List(Of S1200Dmdev) = cn.Query(Of S1200Dmdev)(ideDmDev, New With {.idESocial = item.IdESocial}, buffered:=True).ToList()

                    Dim comandoInfoPerApurIdeEstabLot As String = "SELECT * FROM S1200InfoPerApurIdeEstabLot WHERE idEsocial = @idESocial"

                    Dim resultInfoPerApurIdeEstabLot As List(Of S1200InfoPerApurIdeEstabLot) = cn.Query(Of S1200InfoPerApurIdeEstabLot)(comandoInfoPerApurIdeEstabLot, New With {.idESocial = item.IdESocial}, buffered:=True).ToList()

                    Dim comandoRemunPerApur = "SELECT * FROM S1200RemunPerApur WHERE idEsocial = @idESocial"

                    Dim resultRemunPerApur As List(Of S1200RemunPerApur) = cn.Query(Of S1200RemunPerApur)(comandoRemunPerApur, New With {.idESocial = item.IdESocial}, buffered:=True).ToList()

                    Dim comandoItensRemun As String = "SELECT * FROM S1200InfoPerApurItensRemun WHERE idEsocial = @idESocial"

                    Dim resultItensRemun As List(Of S1200InfoPerApurItensRemun) = cn.Query(Of S1200InfoPerApurItensRemun)(comandoItensRemun, New With {.idESocial = item.IdESocial}, buffered:=True).ToList()

                    Dim ideDmDevList As New List(Of S1200Dmdev)

                    ' The tree is built as pay statement, then establishment, then RemunPerApur,
                    ' then item. Inner rows are copied afresh at each level, so one database row
                    ' can appear in several branches.
                    For Each itemIdeDmDev As S1200Dmdev In resultIdeDmDev

                        Dim ideDmDevItem As New S1200Dmdev

                        ideDmDevItem.ideDmDev = itemIdeDmDev.ideDmDev
                        ideDmDevItem.codCateg = itemIdeDmDev.codCateg

                        Dim infoPerApurIdeEstabLotList As New List(Of S1200InfoPerApurIdeEstabLot)

                        ' S1200InfoPerApurIdeEstabLot stores no ideDmDev, so every establishment
                        ' row of the record goes under each pay statement. RemunPerApur rows go
                        ' only under the statement with the same ideDmDev, and item rows only
                        ' under the RemunPerApur with the same ideDmDev and IDTrabalhador.
                        For Each itemInfoPerApurIdeEstabLot As S1200InfoPerApurIdeEstabLot In resultInfoPerApurIdeEstabLot

                            Dim infoPerApurIdeEstabLot As New S1200InfoPerApurIdeEstabLot

                            infoPerApurIdeEstabLot.ideDmDev = itemInfoPerApurIdeEstabLot.ideDmDev
                            infoPerApurIdeEstabLot.tpInsc = itemInfoPerApurIdeEstabLot.tpInsc
                            infoPerApurIdeEstabLot.nrInsc = itemInfoPerApurIdeEstabLot.nrInsc
                            infoPerApurIdeEstabLot.codLotacao = itemInfoPerApurIdeEstabLot.codLotacao
                            infoPerApurIdeEstabLot.qtdDiasAv = itemInfoPerApurIdeEstabLot.qtdDiasAv

                            Dim remunPerApurList As New List(Of S1200RemunPerApur)

                            For Each resultRemunPerApurItem As S1200RemunPerApur In resultRemunPerApur

                                ' A RemunPerApur row whose ideDmDev is Nothing passes this test
                                ' and goes under every statement. With statements "A" and "B" and
                                ' rows "A", "B" and Nothing, statement "A" gets the "A" row and
                                ' the Nothing row.
                                If resultRemunPerApurItem.ideDmDev IsNot Nothing AndAlso resultRemunPerApurItem.ideDmDev <> itemIdeDmDev.ideDmDev Then Continue For

                                Dim remunPerApur As New S1200RemunPerApur

                                remunPerApur.IDTrabalhador = resultRemunPerApurItem.IDTrabalhador
                                remunPerApur.ideDmDev = resultRemunPerApurItem.ideDmDev
                                remunPerApur.matricula = resultRemunPerApurItem.matricula
                                remunPerApur.indSimples = resultRemunPerApurItem.indSimples

                                Dim infoPerApurItensRemunList As New List(Of S1200InfoPerApurItensRemun)

                                ' Because this loop runs inside every establishment row, each
                                ' establishment of a statement receives its own copy of the same
                                ' remuneration and item rows.
                                For Each resultItensRemunItem As S1200InfoPerApurItensRemun In resultItensRemun

                                    ' Items need both keys to match, so an item with the right
                                    ' ideDmDev but another IDTrabalhador is left out of this
                                    ' block.
                                    If resultItensRemunItem.ideDmDev <> resultRemunPerApurItem.ideDmDev OrElse resultItensRemunItem.IDTrabalhador <> resultRemunPerApurItem.IDTrabalhador Then Continue For

                                    Dim itensRemun As New S1200InfoPerApurItensRemun

                                    itensRemun.IDTrabalhador = resultItensRemunItem.IDTrabalhador
                                    itensRemun.ideDmDev = resultItensRemunItem.ideDmDev
                                    itensRemun.codRubr = resultItensRemunItem.codRubr
                                    itensRemun.ideTabRubr = resultItensRemunItem.ideTabRubr
                                    itensRemun.qtdRubr = resultItensRemunItem.qtdRubr
                                    itensRemun.fatorRubr = resultItensRemunItem.fatorRubr
                                    itensRemun.vrRubr = resultItensRemunItem.vrRubr
                                    itensRemun.indApurIR = resultItensRemunItem.indApurIR

                                    infoPerApurItensRemunList.Add(itensRemun)

                                Next

                                remunPerApur.listaInfoPerApurItensRemun = infoPerApurItensRemunList

                                remunPerApurList.Add(remunPerApur)

                            Next

                            infoPerApurIdeEstabLot.listaRemunPerApur = remunPerApurList

                            infoPerApurIdeEstabLotList.Add(infoPerApurIdeEstabLot)

                        Next

                        ideDmDevItem.listaInfoPerApurIdeEstabLot = infoPerApurIdeEstabLotList

                        ideDmDevList.Add(ideDmDevItem)

                    Next

                    S1200.listaDmDev = ideDmDevList

                    ListaGeral.Add(S1200)

                Next

                ' Returning inside Using disposes the connection only after the whole tree is
                ' built.
                Return ListaGeral

            End Using

        Catch ex As Exception
            ' The full exception text, stack trace included, is shown in a blocking dialog before
            ' Nothing is returned; a non-numeric Mes also ends up here.
            MsgBox(ex.ToString)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Builds the list by calling the Busca* loaders chosen from [Shared] flags and appending their
    ''' results in call order. The result is empty when no branch applies, for example outside
    ''' December when only the 13th salary is requested.
    ''' </summary>
    Public Function ListFolha() As List(Of S1200Mapping)

        Try

            Dim ListaRetorno As New List(Of S1200Mapping)

            ' For Empresa 101 the two closing-calculation flags are not checked here, and control
            ' jumps straight to the standard branches below.
            If [Shared].Empresa = 101 Then GoTo pula

            ' Flag 21 is tested before flag 20, so with both set only the type 21 result is
            ' returned. Either flag returns at once, with no monthly, autonomous or annual loads.
            If [Shared].geraTipoCalculoFechamento21 Then

                Dim calculoTipoCalculo21 As List(Of S1200Mapping) = BuscaCalculoAnualTipoCalculo21()
                ListaRetorno.AddRange(calculoTipoCalculo21)

                Return ListaRetorno

            End If

            If [Shared].geraTipoCalculoFechamento20 Then

                Dim calculoTipoCalculo20 As List(Of S1200Mapping) = BuscaCalculoAnualTipoCalculo20()
                ListaRetorno.AddRange(calculoTipoCalculo20)

                Return ListaRetorno

            End If

pula:

            ' If ParcelaUnica13 and geraApenas13Salario are both False, the result is the monthly
            ' rows plus the autonomous rows, with BuscaCalculoAnual appended in December. If only
            ' geraApenas13Salario is True, the result is BuscaCalculoAnual in December and empty
            ' in other months.
            If [Shared].ParcelaUnica13 = False Then
                If [Shared].geraApenas13Salario = False Then

                    Dim calculoMensal As List(Of S1200Mapping) = BuscaCalculoMensal()

                    ListaRetorno.AddRange(calculoMensal)

                    Dim calculoAutonomo As List(Of S1200Mapping) = BuscaCalculoAutonomo()

                    ListaRetorno.AddRange(calculoAutonomo)

                    If CDbl([Shared].Mes) = 12 Then

                        Dim calculoAnual As List(Of S1200Mapping) = BuscaCalculoAnual()

                        ListaRetorno.AddRange(calculoAnual)

                    End If

                Else

                    'Não gera os calculos mensal

                    If CDbl([Shared].Mes) = 12 Then

                        Dim calculoAnual As List(Of S1200Mapping) = BuscaCalculoAnual()

                        ListaRetorno.AddRange(calculoAnual)

                    End If

                End If
            Else

                ' The single-installment branch uses BuscaCalculoAnualParcelaUnica instead of
                ' BuscaCalculoAnual.
                If [Shared].geraApenas13Salario = False Then

                    ' geraTipoCalculoFechamento21 can be True here only when Empresa is 101, since
                    ' otherwise the check near the top already returned. In December that case
                    ' returns just the single-installment annual rows.
                    If [Shared].geraTipoCalculoFechamento21 Then

                        If CDbl([Shared].Mes) = 12 Then

                            Dim calculoAnual As List(Of S1200Mapping) = BuscaCalculoAnualParcelaUnica()

                            ListaRetorno.AddRange(calculoAnual)

                            Return ListaRetorno

                        End If

                    End If

                    ' In this branch December adds no annual rows to the monthly and autonomous
                    ' ones, except on the flag 21 path above.
                    Dim calculoMensal As List(Of S1200Mapping) = BuscaCalculoMensal()

                    ListaRetorno.AddRange(calculoMensal)

                    Dim calculoAutonomo As List(Of S1200Mapping) = BuscaCalculoAutonomo()

                    ListaRetorno.AddRange(calculoAutonomo)

                Else

                    ' When only the 13th salary is requested, the result is the single-installment
                    ' annual rows in December and empty in other months.
                    If CDbl([Shared].Mes) = 12 Then

                        Dim calculoAnual As List(Of S1200Mapping) = BuscaCalculoAnualParcelaUnica()

                        ListaRetorno.AddRange(calculoAnual)

                    End If

                End If
            End If

            Return ListaRetorno
        Catch ex As Exception
            MsgBox(ex.ToString)

            ' A failure here gives an empty list, which a caller cannot tell apart from a period
            ' with no data. Rows already gathered before the exception are dropped.
            Return New List(Of S1200Mapping)

        End Try

    End Function

End Class
