' Reads and writes S2205 worker registration change events with Dapper over SqlClient. Get builds
' one sample event in memory, Insert stores an event and its dependants, and UpdateEventoAceito
' and UpdateEventoProcessado later record the protocol and processing outcome. ListESocial reads
' back the latest event per worker along with its dependants. The S2205 rows are keyed by the
' event's idESocial, and dependant rows carry that same key. Each method opens its own connection
' and catches every exception, returning Nothing or False instead of throwing; most also show the
' exception text in a message box.
Imports Dapper
Imports System.Data.SqlClient

Partial Public Class S2205Business

#Region "LISTAR COM PARAMETROS"

    ''' <summary>
    ''' Returns a one-element list holding an S2205Mapping filled with fixed values; the banco
    ''' connection is opened but never queried. Any exception yields Nothing, with no message shown.
    ''' </summary>
    Public Function [Get]() As List(Of S2205Mapping)
        Try
            Using db = New Connection().banco
                Dim SQL As String = ""

                '4.	Alteração Cadastral do Trabalhador– S_2205
                Dim s2205 As S2205Mapping = New S2205Mapping
                s2205.indRetif = 1
                s2205.tpAmb = 2
                s2205.procEmi = 1
                s2205.verProc = [Shared].VersaoAplicativoEsocial
                s2205.tpInsc = 1
                s2205.nrInsc = "12345678"
                s2205.Cpf = "12345678909"
                s2205.dtAlteracao = CDate("2017-08-28 00:00:00.000")
                s2205.nmTrab = "CARLOS ALBERTO PEREIRA 2"
                s2205.sexo = "M"
                s2205.racaCor = 1 ' Branca
                s2205.estCiv = 1 ' casado
                s2205.grauInstr = "09" ' Ensino medio completo
                s2205.tpLograd_brasil = "AV"
                s2205.dscLograd_brasil = "Paulista"
                s2205.nrLograd_brasil = "1"
                s2205.complemento_brasil = "Casa 4"
                s2205.bairro_brasil = "Bela Vista"
                s2205.cep_brasil = "01311000"
                s2205.codMunic_brasil = 3550308 'Municipio de São Paulo
                s2205.uf_brasil = "SP"
                s2205.tmpResid = 1 'Rural
                s2205.condIng = 2 'Não é fronteiriço/residente no exterior
                'GRUPO DE DEPENDENTE
                For i = 0 To 1
                    Dim lista As New List(Of S2205Dependente)
                    Dim dependente As New S2205Dependente
                    Dim id = dependente.IDTrabalhador
                    Dim S2306Dependente As Boolean? = Nothing
                    If S2306Dependente Then
                        dependente.tpDep = "01" 'Cônjuge  
                        dependente.nmDep = "Nome do Dependente Um"
                        dependente.dtNascto = CDate("1985-07-01 00:00:00.000") '1985-07-01
                        dependente.cpfDep = "21212121212"
                        dependente.depIRRF = "S"
                        dependente.depSf = "N"
                        dependente.incTrab = "S"
                        lista.Add(dependente)
                        s2205.listaDependente = lista
                    End If
                Next
                s2205.fonePrinc = "1123452345"
                s2205.emailPrinc = "usuario@dominio.com.br"
                s2205.paisNac = "105"

                ' Wrapping the single event in a list gives it the same return shape as
                ' ListESocial.
                Dim listaEventos = New List(Of S2205Mapping)
                listaEventos.Add(s2205)

                Return listaEventos
            End Using
        Catch ex As Exception
            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' Writes the S2205 row from the properties of s2205, then one S2205Dependentes row per
    ''' dependant, all on the same transaction. IDTipoRetorno comes from idTipoRetono, placed
    ''' straight into the SQL text, and excluido is always written as 0. It returns True after
    ''' commit; on an exception it shows the message and returns Nothing.
    ''' </summary>
    Function Insert(s2205 As S2205Mapping, idTipoRetono As Integer)
        Try
            Using db = New Connection().bancoESocial
                ' BeginTransaction needs an open connection, so it is opened here rather than left
                ' for Dapper to open per command.
                If db.State = ConnectionState.Closed Then db.Open()
                Using tran = db.BeginTransaction()
                Dim SQL As String
                ' Dapper binds each @name to the property of s2205 with the same name, so renaming
                ' a property without changing its placeholder breaks the insert.
                SQL = "INSERT INTO S2205( idesocial, protocolo, retornoProcessamento, mensagemProcessamento, dataHora, usuario, maquina, IDTipoRetorno, IDOperacao, numeroRecibo, indRetif, procEmi, tpInsc, nrInsc, Cpf, dtAlteracao, nmTrab, sexo, racaCor, estCiv, grauInstr, nmSoc, paisNac, tpLograd_brasil, dscLograd_brasil, nrLograd_brasil, complemento_brasil, bairro_brasil, cep_brasil, codMunic_brasil, uf_brasil, tmpResid, condIng, defFisica, defVisual, defAuditiva, defMental, defIntelectual, reabReadap, infoCota, observacao, fonePrinc, emailPrinc, tpAmb, verProc, versaoEsocial, IDTrabalhador, excluido, nrRecibo) VALUES ( @idesocial, @protocolo, @retornoProcessamento, @mensagemProcessamento, @dataHora, @usuario, @maquina, " & idTipoRetono & ", @IDOperacao, @numeroRecibo, @indRetif, @procEmi, @tpInsc, @nrInsc, @Cpf, @dtAlteracao, @nmTrab, @sexo, @racaCor, @estCiv, @grauInstr, @nmSoc, @paisNac, @tpLograd_brasil, @dscLograd_brasil, @nrLograd_brasil, @complemento_brasil, @bairro_brasil, @cep_brasil, @codMunic_brasil, @uf_brasil, @tmpResid, @condIng, @defFisica, @defVisual, @defAuditiva, @defMental, @defIntelectual, @reabReadap, @infoCota, @observacao, @fonePrinc, @emailPrinc, @tpAmb, @verProc, @versaoEsocial, @IDTrabalhador, 0, @nrRecibo );"
                Dim retornoEvento As Boolean = db.Execute(SQL, s2205, tran) ' Gravo o evento S2205

                ' The event and each dependant are written in one transaction. A failure part
                ' way rolls back the rows already written.
                If IsNothing(s2205.listaDependente) = False Then
                    SQL = "INSERT INTO S2205Dependentes ( idESocial, tpDep, nmDep, dtNascto, cpfDep, sexoDep, depIRRF, depSf, incTrab, IDTrabalhador, IDDependente) VALUES ( @idESocialEvento, @tpDep, @nmDep, @dtNascto, @cpfDep, @sexoDep, @depIRRF, @depSf, @incTrab, @IDTrabalhador, @IDDependente)"
                    Dim retornoProcessamento As Boolean = False
                    For Each dependente In s2205.listaDependente
                        ' The parameters start from the dependant's own properties, and
                        ' idESocialEvento is added so each row points to the parent event. A
                        ' Nothing idESocial is stored as an empty string.
                        Dim parametros As New DynamicParameters(dependente)
                        parametros.Add("idESocialEvento", If(s2205.idESocial, ""))
                        retornoProcessamento = db.Execute(SQL, parametros, tran)
                    Next
                End If

                ' This point is reached only if the event insert and every dependant insert
                ' succeeded.
                tran.Commit()
                Return True
                End Using
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sets protocolo on the logXML row whose id equals s2205.idESocial. It returns True even when
    ''' no row matched, because the affected-row count is ignored; False means an exception
    ''' occurred.
    ''' </summary>
    Function UpdateEventoAceito(s2205 As S2205Mapping) As Boolean
        Try
            Using db = New Connection().bancoESocial
                Dim SQL As String = "UPDATE logXML SET protocolo = @protocolo WHERE  id = @idESocial"
                Dim retornoEvento As Integer = db.Execute(SQL, s2205) ' Gravo o evento  
                Return True
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Updates the S2205 rows with the given IdESocial. Only a successful result
    ''' (retornoProcessamento True) stores numeroRecibo; otherwise the existing receipt number is
    ''' left unchanged. The anonymous object's member names supply the @ parameter names, so they
    ''' must match the SQL.
    ''' </summary>
    Function UpdateEventoProcessado(idTipoRetorno As Integer, retornoProcessamento As Boolean, IdESocial As String, mensagemProcessamento As String, numeroRecibo As String) As Boolean
        Try
            Using db = New Connection().bancoESocial
                Dim SQL As String
                If retornoProcessamento = True Then
                    SQL = "UPDATE S2205 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno, numeroRecibo = @numeroRecibo WHERE IdESocial = @IdESocial"
                    Dim updateSuccess As Integer = db.Execute(SQL, New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, numeroRecibo, IdESocial})
                    Return True
                Else
                    SQL = "UPDATE S2205 SET retornoProcessamento = @retornoProcessamento, mensagemProcessamento = @mensagemProcessamento, idTipoRetorno = @idTipoRetorno WHERE IdESocial = @IdESocial"
                    Dim updateSuccess As Integer = db.Execute(SQL, New With {retornoProcessamento, mensagemProcessamento, idTipoRetorno, IdESocial})
                    Return True
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    Function ListESocial() As List(Of S2205Mapping)
        Try
            Using db = New Connection().bancoESocial

                ' The subquery finds each worker's latest dataHora among rows of the current
                ' TipoAmbiente, and the join keeps the rows stamped with that time. For example, a
                ' worker with rows at 10:00 and 11:00 yields only the 11:00 row. Two rows sharing
                ' the maximum time are both returned.
                Dim SQL As String = "SELECT S2205.* " &
                                    "FROM S2205 " &
                                    "INNER JOIN(" &
                                    " SELECT IDTrabalhador, MAX(dataHora) AS datahora FROM s2205 " &
                                    "WHERE tpAmb = " & [Shared].TipoAmbiente & " GROUP BY IDTrabalhador" &
                                    ") AS tb1 ON tb1.IDTrabalhador = S2205.IDTrabalhador AND tb1.dataHora = S2205.datahora"

                ' Buffering loads every row before the loop, so no reader is left open while the
                ' same connection runs the dependant queries.
                Dim results = db.Query(Of S2205Mapping)(SQL, buffered:=True).ToList()


                For Each evento In results

                    Dim SQLDependente As String = "SELECT * FROM S2205Dependentes " &
                                        "WHERE idESocial = @idESocial"
                    ' Runs one query per event. A Nothing idESocial is sent as an empty string,
                    ' which matches the key Insert writes for the dependants of such an event.
                    Dim resultDependente = db.Query(Of S2205Dependente)(SQLDependente, New With {.idESocial = If(evento.idESocial, "")}, buffered:=True).ToList()
                    evento.listaDependente = resultDependente
                Next
                Return results
            End Using
        Catch ex As Exception

            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

#End Region


End Class
