' Builds, stores and updates S1200 records in SQL Server through Dapper. Get assembles one
' S1200Mapping in memory from literal values, with two entries at every nested list level. Insert
' writes an S1200Mapping to the S1200 table and its child tables inside one transaction, and tags
' each child row with the parent's IdESocial. UpdateEventoProcessado later records the processing
' outcome for a stored row found by IdESocial. On success, it also marks as excluded the row whose
' numeroRecibo equals the new row's nrRecibo. Each method catches its own exceptions: Get returns
' Nothing, and the other two show a message box and return False.
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S1200Business
    ''' <summary>
    ''' Returns a one-element list holding a fully populated S1200Mapping. Every value is a literal,
    ''' so each call gives identical content. Any exception returns Nothing instead of a list, so
    ''' callers must check for Nothing before using the result.
    ''' </summary>
    Public Function [Get]() As List(Of S1200Mapping)
        Try
            ' The Using block disposes the connection when the list is returned. If anything
            ' inside throws, the connection is still disposed before the Catch runs.
            Using banco As SqlConnection = (New Connection).banco
                Dim lista As New List(Of S1200Mapping)
                Dim item As New S1200Mapping
                ' Header fields are set first. Decimal-looking values elsewhere in this method,
                ' such as "152,36", are strings with a comma separator, so they are never parsed
                ' here.
                item.indRetif = 1
                item.nrRecibo = "1.2.0000000000027270789"
                item.indApuracao = 1
                item.perApur = "2018-01"
                item.tpAmb = 1
                item.procEmi = 1
                item.verProc = "987654321"
                item.tpInsc = 1
                item.nrInsc = "03414560000180"
                item.cpf = "44682845012"
                item.indMV = 1


                Dim listaRemunOutrEmpr As New List(Of S1200RemunOutrEmpr)
                ' Both iterations add a distinct object with the same values, so the list ends
                ' with two equal entries.
                For i = 0 To 1
                    Dim remunOutrEmpr As New S1200RemunOutrEmpr
                    remunOutrEmpr.tpInsc = 1
                    remunOutrEmpr.nrInsc = "89254516000176"
                    remunOutrEmpr.codCateg = 101
                    remunOutrEmpr.vlrRemunOE = "152,36"
                    listaRemunOutrEmpr.Add(remunOutrEmpr)
                Next
                item.listaRemunOutrEmpr = listaRemunOutrEmpr

                item.nmTrab = "nome do trabalhador"
                item.dtNascto = "2020-01-01"
                item.tpInsc_sucessaoVinc = 1
                item.nrInsc_sucessaoVinc = "75676098000109"
                item.matricAnt = "matricula"
                item.dtAdm = "2020-03-01"
                item.observacao = "observação de teste"

                Dim listaProcJudTrab As New List(Of S1200ProcJudTrab)

                ' Two identical judicial-process entries are built the same way.
                For i = 0 To 1
                    Dim procJudTrab As New S1200ProcJudTrab
                    procJudTrab.tpTrib = 1
                    procJudTrab.nrProcJud = "12313464876465465421"
                    procJudTrab.codSusp = 11111111
                    listaProcJudTrab.Add(procJudTrab)
                Next

                item.listaProcJudTrab = listaProcJudTrab

                Dim listaInfoInterm As New List(Of S1200InfoInterm)

                ' Only dia is set on each of the two entries.
                For i = 0 To 1
                    Dim infoInterm As New S1200InfoInterm
                    infoInterm.dia = 2
                    listaInfoInterm.Add(infoInterm)
                Next

                item.ListaInfoInterm = listaInfoInterm

                Dim listaDmdev As New List(Of S1200Dmdev)
                ' Each nesting level below adds two children per parent. For example, 2 dmdev × 2
                ' establishment rows × 2 RemunPerApur × 2 items gives 16 InfoPerApurItensRemun
                ' objects in total.
                For j = 0 To 1
                    Dim dmdev As New S1200Dmdev
                    dmdev.ideDmDev = "1"
                    dmdev.codCateg = 101

                    Dim listaInfoPerApurIdeEstabLot As New List(Of S1200InfoPerApurIdeEstabLot)

                    ' The loop variable a is declared again in the InfoPerAnt loop below. That
                    ' works because each For loop scopes its own variable.
                    For a = 0 To 1
                        Dim infoPerApurIdeEstabLot As New S1200InfoPerApurIdeEstabLot
                        infoPerApurIdeEstabLot.tpInsc = 1
                        infoPerApurIdeEstabLot.nrInsc = "49693905000183"
                        infoPerApurIdeEstabLot.codLotacao = "aaaa"
                        infoPerApurIdeEstabLot.qtdDiasAv = 10

                        Dim listaRemunPerApur As New List(Of S1200RemunPerApur)

                        For l = 0 To 1
                            Dim remunPerApur As New S1200RemunPerApur
                            remunPerApur.matricula = "kakakaak"
                            remunPerApur.indSimples = 1

                            Dim listaInfoPerApurItensRemun As New List(Of S1200InfoPerApurItensRemun)

                            For c = 0 To 1
                                Dim infoPerApurItensRemun As New S1200InfoPerApurItensRemun
                                infoPerApurItensRemun.codRubr = "pqpqpqpq"
                                infoPerApurItensRemun.ideTabRubr = "12345678"
                                infoPerApurItensRemun.qtdRubr = "1,15"
                                infoPerApurItensRemun.fatorRubr = "98,36"
                                infoPerApurItensRemun.vrRubr = "56,32"
                                infoPerApurItensRemun.indApurIR = 1
                                listaInfoPerApurItensRemun.Add(infoPerApurItensRemun)
                            Next


                            ' The item list is attached only after it is filled, and grauExp is
                            ' set after the inner loop, so the order of assignment here does not
                            ' matter.
                            remunPerApur.listaInfoPerApurItensRemun = listaInfoPerApurItensRemun
                            remunPerApur.grauExp = 1
                            listaRemunPerApur.Add(remunPerApur)
                        Next

                        infoPerApurIdeEstabLot.listaRemunPerApur = listaRemunPerApur
                        listaInfoPerApurIdeEstabLot.Add(infoPerApurIdeEstabLot)
                    Next

                    dmdev.listaInfoPerApurIdeEstabLot = listaInfoPerApurIdeEstabLot

                    Dim listaInfoPerAntIdeAdc As New List(Of S1200InfoPerAntIdeAdc)
                    ' The earlier-period branch is six levels deep. That gives 2 × 2 × 2 × 2 × 2 ×
                    ' 2 = 64 InfoperAntItensRemun objects across the two dmdev entries.
                    For i = 0 To 1
                        Dim infoPerAntIdeAdc As New S1200InfoPerAntIdeAdc
                        infoPerAntIdeAdc.dtAcConv = "2020-01-01"
                        infoPerAntIdeAdc.tpAcConv = "A"
                        infoPerAntIdeAdc.dsc = "Ola"
                        infoPerAntIdeAdc.remunSuc = "S"

                        Dim ListaIdePeriodo As New List(Of S1200IdePeriodo)
                        For f = 0 To 1
                            Dim idePeriodo As New S1200IdePeriodo
                            idePeriodo.perRef = "2020-01"

                            Dim listaInfoPerAntIdeEstabLot As New List(Of S1200InfoPerAntIdeEstabLot)
                            For a = 0 To 1
                                Dim infoPerAntIdeEstabLot As New S1200InfoPerAntIdeEstabLot
                                infoPerAntIdeEstabLot.tpInsc = 1
                                infoPerAntIdeEstabLot.nrInsc = "80723440000106"
                                infoPerAntIdeEstabLot.codLotacao = "asd2f1as2df1a2d"

                                Dim listaRemunPerAnt As New List(Of S1200RemunPerAnt)
                                For e = 0 To 1
                                    Dim remunPerAnt As New S1200RemunPerAnt
                                    remunPerAnt.matricula = "8"
                                    remunPerAnt.indSimples = 1
                                    remunPerAnt.grauExp = 1

                                    Dim listaInfoperAntItensRemun As New List(Of S1200InfoperAntItensRemun)
                                    For g = 0 To 1
                                        Dim infoperAntItensRemun As New S1200InfoperAntItensRemun
                                        infoperAntItensRemun.codRubr = "1214"
                                        infoperAntItensRemun.ideTabRubr = "55555"
                                        infoperAntItensRemun.qtdRubr = "50,36"
                                        infoperAntItensRemun.fatorRubr = "33,64"
                                        infoperAntItensRemun.vrRubr = "15,25"
                                        infoperAntItensRemun.indApurIR = 1

                                        listaInfoperAntItensRemun.Add(infoperAntItensRemun)
                                    Next
                                    ' The items go into the property listaitensRemun, not a
                                    ' property named after the item type.
                                    remunPerAnt.listaitensRemun = listaInfoperAntItensRemun
                                    listaRemunPerAnt.Add(remunPerAnt)
                                Next
                                infoPerAntIdeEstabLot.listaRemunPerAnt = listaRemunPerAnt
                                listaInfoPerAntIdeEstabLot.Add(infoPerAntIdeEstabLot)
                            Next
                            idePeriodo.listaInfoPerAntIdeEstabLot = listaInfoPerAntIdeEstabLot
                            ListaIdePeriodo.Add(idePeriodo)
                        Next
                        infoPerAntIdeAdc.listaIdePeriodo = ListaIdePeriodo
                        listaInfoPerAntIdeAdc.Add(infoPerAntIdeAdc)
                    Next
                    ' These dmdev fields are set after both child trees are built. They are
                    ' independent of those trees, so setting them here is equivalent to setting
                    ' them earlier.
                    dmdev.codCBO = "123456"
                    dmdev.natAtividade = 1
                    dmdev.qtdDiasTrab = 10

                    dmdev.listaInfoPerAntIdeAdc = listaInfoPerAntIdeAdc

                    listaDmDev.Add(dmdev)
                Next
                item.listaDmDev = listaDmDev

                ' The list always holds exactly one item when returned.
                lista.Add(item)

                Dim teste As String = ""

                Return lista
            End Using
        Catch ex As Exception
            ' Callers cannot tell a failure from an empty result except through this Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the report row and then its child rows, all keyed by the report's IdESocial. The
    ''' statements run in one transaction, so an exception partway rolls back the rows already
    ''' inserted.
    ''' </summary>
    Public Function Insert(s1200 As S1200Mapping, IDTipoRetorno As Integer) As Boolean
        ' Every table goes through the same connection and transaction. Any exception jumps to the
        ' Catch, and the Using blocks then dispose the uncommitted transaction, which rolls back
        ' everything written so far.
        Try
            Using banco As SqlConnection = (New Connection).bancoESocial
                ' BeginTransaction needs an open connection, so the connection is opened
                ' explicitly here. A connection that is already open is used as is.
                If banco.State = ConnectionState.Closed Then banco.Open()
                Using tran = banco.BeginTransaction()


                ' Dapper binds each @name to the same-named property of s1200, so these names must
                ' match S1200Mapping properties. IDTipoRetorno is an Integer, so it goes into the
                ' text as a numeric literal. excluido is written as 0, so a new row always starts
                ' as not excluded.
                Dim sql As String = "INSERT INTO S1200(
                        idESocial,
                        protocolo,
                        retornoProcessamento,
                        mensagemProcessamento,
                        dataHora,
                        usuario,
                        maquina, IDTipoRetorno," &
                   " IDOperacao,
                        numeroRecibo,
                        indRetif,
                        nrRecibo,
                        indApuracao,
                        perApur,
                        indGuia,
                        cpf,
                        indMV,
                        nmTrab,
                        dtNascto,
                        tpInsc_sucessaoVinc,
                        nrInsc_sucessaoVinc,
                        matricAnt,
                        dtAdm,
                        observacao,
                        tpAmb,
                        procEmi,
                        verProc,excluido, nome, tpInsc, nrInsc) VALUES(
                        @idESocial, 
                        @protocolo, 
                        @retornoProcessamento, 
                        @mensagemProcessamento, 
                        @dataHora, 
                        @usuario, 
                        @maquina, " & IDTipoRetorno & ", 
                        @IDOperacao, 
                        @numeroRecibo, 
                        @indRetif, 
                        @nrRecibo, 
                        @indApuracao, 
                        @perApur, 
                        @indGuia, 
                        @cpf, 
                        @indMV, 
                        @nmTrab, 
                        @dtNascto, 
                        @tpInsc_sucessaoVinc, 
                        @nrInsc_sucessaoVinc, 
                        @matricAnt, 
                        @dtAdm, 
                        @observacao, 
                        @tpAmb, 
                        @procEmi, 
                        @verProc,0, @nome, @tpInsc, @nrInsc)"


                ' Execute returns the affected row count, and resp records whether it was nonzero.
                ' Later statements overwrite resp, and the method's result does not depend on it.
                Dim resp As Boolean = banco.Execute(sql, s1200, tran) <> 0

                ' This list is optional: when it is Nothing, no S1200RemunOutrEmpr rows are
                ' written.
                If Not IsNothing(s1200.listaRemunOutrEmpr) Then
                    For Each item In s1200.listaRemunOutrEmpr
                        ' The parent IdESocial is inlined as a quoted literal with single quotes
                        ' doubled, so an id containing ' still yields valid SQL text. The other
                        ' values are bound parameters.
                        sql = "INSERT INTO S1200RemunOutrEmpr(
                            idEsocial, tpInsc, nrInsc, codCateg, vlrRemunOE) VALUES (
                            '" & Replace(s1200.IdESocial, "'", "''") & "', @tpInsc, @nrInsc, @codCateg, @vlrRemunOE)"
                        ' An anonymous object exposes only the four properties the statement
                        ' names, so Dapper binds exactly those.
                        resp = banco.Execute(sql, New With {.tpInsc = item.tpInsc,
                                                            .nrInsc = item.nrInsc,
                                                            .codCateg = item.codCateg,
                                                            .vlrRemunOE = item.vlrRemunOE}, tran) <> 0

                    Next
                End If

                ' Unlike the list above, listaDmDev is iterated without a Nothing check. The same
                ' holds for the nested lists below, so all of them must be non-empty or
                ' non-Nothing. A Nothing list throws, which rolls everything back and returns
                ' False.
                For Each item In s1200.listaDmDev

                    ' dtPgto and cpf are bound from the dmdev item itself, so S1200Dmdev needs
                    ' those properties; Dapper raises an error for a missing parameter member.
                    sql = "INSERT INTO S1200Dmdev(
                        idEsocial, ideDmDev, codCateg, codCBO, natAtividade, qtdDiasTrab, cpf, dtPgto) VALUES (
                        '" & Replace(s1200.IdESocial, "'", "''") & "', @ideDmDev, @codCateg, @codCBO, @natAtividade, @qtdDiasTrab, @cpf, @dtPgto)"
                    resp = banco.Execute(sql, item, tran) <> 0

                    ' Child rows carry only IdESocial, with no generated key linking them to their
                    ' dmdev row. Rows from different dmdev entries of the same report therefore
                    ' share the same parent key.
                    For Each subItem In item.listaInfoPerApurIdeEstabLot
                        sql = "INSERT INTO S1200InfoPerApurIdeEstabLot(
                            idesocial, tpInsc, nrInsc, codLotacao, qtdDiasAv, cpf) VALUES (
                            '" & Replace(s1200.IdESocial, "'", "''") & "', @tpInsc, @nrInsc, @codLotacao, @qtdDiasAv, @cpf)"
                        resp = banco.Execute(sql, subItem, tran) <> 0

                        ' IDTrabalhador and ideDmDev are read from each RemunPerApur object, not
                        ' copied from the enclosing dmdev. They must be set on that object
                        ' beforehand.
                        For Each subSubItem In subItem.listaRemunPerApur
                            sql = "INSERT INTO S1200RemunPerApur(
                            idesocial, matricula, indSimples, grauExp, IDTrabalhador, ideDmDev) VALUES (
                            '" & Replace(s1200.IdESocial, "'", "''") & "', @matricula, @indSimples, @grauExp, @IDTrabalhador, @ideDmDev)"
                            resp = banco.Execute(sql, subSubItem, tran) <> 0

                            ' Each remuneration item is inserted with the IdESocial literal plus
                            ' its own IDTrabalhador and ideDmDev values.
                            For Each subSubSubItem In subSubItem.listaInfoPerApurItensRemun
                                sql = "INSERT INTO S1200InfoPerApurItensRemun(
                                idesocial, codRubr, ideTabRubr, qtdRubr, fatorRubr, vrRubr, indApurIR, IDTrabalhador, ideDmDev) VALUES ('" & Replace(s1200.IdESocial, "'", "''") & "', @codRubr, @ideTabRubr, @qtdRubr, @fatorRubr, @vrRubr, @indApurIR, @IDTrabalhador, @ideDmDev)"
                                resp = banco.Execute(sql, subSubSubItem, tran) <> 0
                            Next

                        Next

                    Next

                Next

                ' Commit runs only after every statement succeeds. The listaInfoPerAntIdeAdc tree
                ' is not written by this method.
                tran.Commit()
                Return True
                End Using
            End Using
        Catch ex As Exception
            ' A modal dialog shows the full exception text before the method returns False.
            ' Callers therefore block on the dialog when an insert fails.
            MsgBox(ex.ToString())
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Each statement runs on its own, outside any transaction. If a later step throws, earlier
    ''' changes, such as the exclusion mark, stay committed. Dapper opens and closes the connection
    ''' as needed, since it is never opened here.
    ''' </summary>
    Public Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String, Optional listLog As List(Of LogXml) = Nothing) As Boolean
        Try
            Using banco As SqlConnection = (New Connection).bancoESocial

                ' Only a successful outcome triggers the exclusion of the earlier row and stores
                ' the returned receipt number.
                If retornoProcessamento = True Then
                    Dim sqlAux As String = "Select * from S1200 where idesocial = @idEsocial"
                    ' SingleOrDefault returns Nothing when no row has this IdESocial and throws
                    ' when more than one does. A throw is reported through the Catch as False.
                    Dim s1200 = banco.Query(Of S1200Mapping)(sqlAux, New With {.idEsocial = IdESocial}).SingleOrDefault
                    If Not IsNothing(s1200) Then
                        ' nrRecibo holds the receipt this row refers to. When it is set, the row
                        ' whose numeroRecibo equals it is looked up so that it can be flagged as
                        ' excluded.
                        If Not String.IsNullOrEmpty(s1200.nrRecibo) Then
                            Dim sqlAux2 As String = "Select * from S1200 where numeroRecibo = @numRec"
                            Dim s12002 = banco.Query(Of S1200Mapping)(sqlAux2, New With {.numRec = s1200.nrRecibo}).SingleOrDefault
                            Dim sqlAux3 As String = "update S1200 set excluido = 1 where idEsocial = @idAux"
                            If Not IsNothing(s12002) Then
                                ' Only that earlier row gets excluido = 1. The current row keeps
                                ' the 0 written by Insert.
                                banco.Execute(sqlAux3, New With {.idAux = s12002.IdESocial})
                            End If
                        End If
                    End If

                    ' This update also stores numeroRecibo, so later rows that reference it in
                    ' nrRecibo can find this row with the lookup above.
                    Dim sql As String = "UPDATE S1200 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial"
                    Dim resp As Boolean = banco.Execute(sql, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .numeroRecibo = numeroRecibo, .IdESocial = IdESocial}) <> 0

                    ' s1200.cpf is read only when listLog is supplied. It depends on the lookup
                    ' above having found a row.
                    If Not IsNothing(listLog) Then
                        AtualizaExclusaoTotalizadores(IdESocial, s1200.cpf, listLog)
                    End If

                    ' True is returned whatever the update's affected count was, including when no
                    ' row matched IdESocial.
                    Return True
                Else
                    ' The failure branch leaves numeroRecibo and excluido unchanged and records
                    ' only the outcome flag, message and return type.
                    Dim sql As String = "UPDATE S1200 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial"
                    Dim resp As Integer = banco.Execute(sql, New With {.retornoProcessamento = retornoProcessamento, .mensagemProcessamento = mensagemProcessamento, .idTipoRetorno = idTipoRetorno, .IdESocial = IdESocial})
                    Return True
                End If

            End Using
        Catch ex As Exception
            ' Errors are shown in a critical-style dialog, and the method then returns False.
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


End Class
