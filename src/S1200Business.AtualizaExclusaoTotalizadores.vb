' Reads and updates the S1200, S3000, S5001 and S5003 tables through Dapper queries on the
' connection that `Connection().bancoESocial` returns. The period filters come from the shared
' members Ano, Mes and TipoAmbiente. Every method opens its own connection in a Using block and
' catches every exception. It shows the exception text in a message box and returns a fallback
' (False, Nothing, 0 or an empty list), so callers cannot tell a failure from an empty result.
' AtualizaExclusaoTotalizadores marks S3000 rows as excluded, then copies exclusion flags between
' the S5001 and S5003 rows and their linked S1200 and S3000 rows.
Imports System.Data.SqlClient
Imports Dapper

Partial Public Class S1200Business
    ''' <summary>
    ''' Deletes every S1200 row with tpAmb = 2. It returns True only when at least one row was
    ''' removed, so an already empty set gives False, the same value a failure gives.
    ''' </summary>
    Public Function LimpaBase() As Boolean
        Try
            Using db = New Connection().bancoESocial
                Dim query = "delete from S1200 where tpAmb = 2"

                Dim r = db.Execute(query) <> 0

                Return r
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the single S1200 row for idEsocial, or Nothing when no row matches. SingleOrDefault
    ''' throws when two or more rows match; the handler catches that and also returns Nothing.
    ''' </summary>
    Public Function GetIdesocial(idEsocial As String) As S1200Mapping
        Try
            Using db = New Connection().bancoESocial
                Dim query = "select * from s1200 where idEsocial = @idEsocial;"
                Dim param As New With {.idEsocial = idEsocial}
                Dim retorno = db.Query(Of S1200Mapping)(query, param).SingleOrDefault()

                Return retorno
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the S1200 row for idEsocial, then counts the S1200 rows that carry the same receipt
    ''' number and have IDTipoRetorno = 3. The result is that count, or 0 on error.
    ''' </summary>
    Public Function verificaEnvioEventoRetificado(idEsocial As String) As Integer
        Try
            Using db = New Connection().bancoESocial
                Dim query = "select * from s1200 where idEsocial = @idEsocial;"
                Dim param As New With {.idEsocial = idEsocial}
                ' If no row matches, 0 is returned.
                Dim retorno = db.Query(Of S1202Mapping)(query, param).SingleOrDefault()
                If retorno Is Nothing Then Return 0

                Dim queryS1202 = "select count(nrRecibo) from s1200 where nrRecibo = @numeroRecibo and IDTipoRetorno = 3"
                Dim paramS1202 As New With {.numeroRecibo = retorno.numeroRecibo}
                Dim retornoS1202 = db.Query(Of Integer)(queryS1202, paramS1202).SingleOrDefault()

                Return retornoS1202
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)

            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns False for a Nothing listLog. Otherwise it returns True after handling every entry,
    ''' whatever the row counts were. The updates run one by one with no transaction, so an
    ''' exception partway leaves the earlier updates applied and the method returns False.
    ''' </summary>
    Public Function AtualizaExclusaoTotalizadores(idEsocial As String,
                                                  cpf As String,
                                                  listLog As List(Of LogXml)) As Boolean
        Try
            Using db = New Connection().bancoESocial
                If IsNothing(listLog) Then
                    Return False
                Else
                    For Each l As LogXml In listLog
                        ' Each S5001 entry repeats the same work, so several S5001 entries in
                        ' listLog redo identical updates.
                        If l.evento = "S5001" Then
                            Dim itens As New List(Of S3000Mapping)
                            ' tenho que verificar se o evento e dezembro
                            If Mes = 12 Then
                                Dim perAPur1 As String
                                ' Mes is padded to two digits, so a Mes of "3" gives the period
                                ' Ano & "-03".
                                perAPur1 = Ano & "-" & Mes.PadLeft(2, "0")

                                Dim query = "SELECT * FROM S3000 WHERE S3000.tpEvento = 'S-1210' AND S3000.perApur = @perApur AND s3000.tpAmb = @tpAmb AND excluido = 0 and IDTipoRetorno = 1 and cpf = @cpf"

                                itens.AddRange(db.Query(Of S3000Mapping)(query, New With {.perApur = perAPur1, .tpAmb = TipoAmbiente, .cpf = cpf}).ToList)

                                Dim query2 = "SELECT * FROM S3000 WHERE S3000.tpEvento = 'S-1210' AND S3000.perApur = @perApur AND s3000.tpAmb = @tpAmb AND excluido = 0 and IDTipoRetorno = 1 and cpf = @cpf"

                                ' This second query passes only the year as perApur, so it adds
                                ' the S-1210 rows stored under the yearly period to the monthly
                                ' ones.
                                itens.AddRange(db.Query(Of S3000Mapping)(query2, New With {.perApur = Ano, .tpAmb = TipoAmbiente, .cpf = cpf}).ToList)
                            Else
                                Dim perAPur As String
                                perAPur = Ano & "-" & Mes.PadLeft(2, "0")

                                Dim query = "SELECT * FROM S3000 WHERE S3000.tpEvento = 'S-1210' AND S3000.perApur = @perApur AND s3000.tpAmb = @tpAmb AND excluido = 0 and IDTipoRetorno = 1 and cpf = @cpf"

                                itens = db.Query(Of S3000Mapping)(query, New With {.perApur = perAPur, .tpAmb = TipoAmbiente, .cpf = cpf}).ToList
                            End If

                            If Not IsNothing(itens) Then
                                For Each t As S3000Mapping In itens
                                    ' Each matched row is flagged through idEsocialEvento, so
                                    ' every S3000 row that shares that value is excluded, not only
                                    ' the row just read.
                                    Dim queryTotalizadores = "update S3000 set excluido = 1 where S3000.idEsocialEvento = @idEsocialEvento"
                                    Dim resultadoTotalizadores = db.Execute(queryTotalizadores, New With {.idEsocialEvento = t.IDesocialEvento}) <> 0
                                Next
                            End If

                            Dim exclusoes As List(Of S5001ControleExclusao)
                            ' Through the LEFT JOINs, a missing S1200 or S3000 row yields NULL,
                            ' and a NULL comparison is never true. A row therefore qualifies only
                            ' through a side that exists and whose flag differs. No WHERE clause
                            ' narrows the result to idEsocial.
                            Dim queryExclusaoTotalizadores = "SELECT s5001.idesocial, s5001.IDEvento, s5001.IDEsocialEvento, S5001.excluido as s5001Excluido, s1200.excluido AS s1200excluido, S3000.excluido AS S3000excluido FROM s5001 LEFT JOIN s1200 ON s1200.idESocial = s5001.IDEsocialEvento LEFT JOIN s3000 ON s5001.IDEsocialEvento = S3000.idesocial WHERE (S5001.excluido <> s1200.excluido) or (S5001.excluido <> S3000.excluido)"
                            Dim param As New With {.idEsocial = idEsocial}
                            exclusoes = db.Query(Of S5001ControleExclusao)(queryExclusaoTotalizadores, param).ToList

                            For Each ex As S5001ControleExclusao In exclusoes
                                ' The S5001 flag is overwritten with the flag of the table named
                                ' by idEvento. Rows with any other idEvento stay as they are.
                                If ex.idEvento = "S1200" Then
                                    Dim sqlUpdateExclusao = "update S5001 set excluido = @excluido where idEsocial = @id"
                                    Dim resultadoExclusao = db.Execute(sqlUpdateExclusao,
                                                                         New With {.excluido = ex.S1200Excluido,
                                                                                 .id = ex.idEsocial}) <> 0
                                End If
                                If ex.idEvento = "S3000" Then
                                    Dim sqlUpdateExclusao = "update S5001 set excluido = @excluido where idEsocial = @id"
                                    Dim resultadoExclusao = db.Execute(sqlUpdateExclusao,
                                                                         New With {.excluido = ex.S3000Excluido,
                                                                                 .id = ex.idEsocial}) <> 0
                                End If
                            Next


                        End If

                        ' The S5003 handling follows the S5001 pattern. It targets an S-1200 row
                        ' in S3000 and uses only the monthly period, even in December.
                        If l.evento = "S5003" Then
                            Dim perAPur1 As String
                            perAPur1 = Ano & "-" & Mes.PadLeft(2, "0")
                            Dim query = "SELECT * FROM S3000 WHERE S3000.tpEvento = 'S-1200' AND S3000.perApur = @perApur AND s3000.tpAmb = @tpAmb AND excluido = 0 and IDTipoRetorno = 1 and cpf = @cpf"

                            Dim item As S3000Mapping
                            ' SingleOrDefault throws when more than one S-1200 row matches. The
                            ' exception ends the whole method through the handler.
                            item = db.Query(Of S3000Mapping)(query, New With {.perApur = perAPur1, .tpAmb = TipoAmbiente, .cpf = cpf}).SingleOrDefault()

                            If Not IsNothing(item) Then
                                Dim queryTotalizadores = "update S3000 set excluido = 1 where S3000.idEsocialEvento = @idEsocialEvento"
                                Dim resultadoTotalizadores = db.Execute(queryTotalizadores, New With {.idEsocialEvento = item.IDesocialEvento}) <> 0
                            End If

                            ' The result reuses S5001ControleExclusao as the row type. The joins
                            ' mirror the S5001 query, so the same NULL rules apply.
                            Dim queryExclusaoTotalizadores = "SELECT s5003.idesocial, s5003.IDEvento, s5003.IDEsocialEvento, s5003.excluido AS s5003Excluido, s1200.excluido AS s1200excluido, S3000.excluido AS S3000excluido FROM s5003 LEFT JOIN s1200 ON s1200.idESocial = s5003.IDEsocialEvento LEFT JOIN s3000 ON s5003.IDEsocialEvento = S3000.idesocial WHERE( s5003.excluido <> s1200.excluido) OR ( s5003.excluido <> S3000.excluido )"
                            Dim param As New With {.idEsocial = idEsocial}
                            Dim exclusoes As List(Of S5001ControleExclusao)

                            exclusoes = db.Query(Of S5001ControleExclusao)(queryExclusaoTotalizadores, param).ToList

                            For Each ex As S5001ControleExclusao In exclusoes
                                If ex.idEvento = "S1200" Then
                                    ' The S5003 flag is overwritten with the flag of the table
                                    ' named by idEvento. Rows with any other idEvento are left
                                    ' untouched.
                                    Dim sqlUpdateExclusao = "update S5003 set excluido = @excluido where idEsocial = @id"
                                    Dim resultadoExclusao = db.Execute(sqlUpdateExclusao,
                                                                         New With {.excluido = ex.S1200Excluido,
                                                                                 .id = ex.idEsocial}) <> 0
                                End If
                                If ex.idEvento = "S3000" Then
                                    Dim sqlUpdateExclusao = "update S5003 set excluido = @excluido where idEsocial = @id"
                                    Dim resultadoExclusao = db.Execute(sqlUpdateExclusao,
                                                                         New With {.excluido = ex.S3000Excluido,
                                                                                 .id = ex.idEsocial}) <> 0
                                End If
                            Next
                        End If


                    Next

                    Return True
                End If

            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Lists the successful (idTipoRetorno = 1), non-excluded S1200 rows of the current environment
    ''' whose perApur contains Ano. The rows are ordered by dataHora. On error it returns an empty
    ''' list.
    ''' </summary>
    Public Function ListESocialSucessoPerRef()
        Try
            Using db = New Connection().bancoESocial
                Dim perAPur1 As String
                perAPur1 = Ano & "-" & Mes.PadLeft(2, "0")

                Dim query = "SELECT s.idESocial, S.cpf, s.perApur FROM S1200 S WHERE S.idTipoRetorno = 1 AND s.excluido <> 1 AND s.tpAmb = @tpAmb AND s.perApur LIKE @ano  ORDER BY S.dataHora"

                ' The "%" wrapping makes this a substring match. Any perApur that contains the
                ' year text qualifies, so both monthly and yearly periods are included.
                Dim response = db.Query(Of S1200Mapping)(query, New With {.tpAmb = TipoAmbiente, .ano = "%" & Ano & "%"}).ToList

                ' In December, rows whose perApur is exactly the year and that the LIKE results
                ' do not already hold are appended after them.
                If Mes = 12 Then
                    Dim query2 = "SELECT  s.idESocial, S.cpf, s.perApur FROM S1200 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @ano and s.tpAmb = @tpAmb ORDER BY S.dataHora"
                    ' The Any check compares IdESocial against the rows collected so far, so a
                    ' December row is never listed twice.
                    response.AddRange(db.Query(Of S1200Mapping)(query2, New With {.ano = Ano, .tpAmb = TipoAmbiente}).Where(Function(a) Not response.Any(Function(r) r.IdESocial = a.IdESocial)).ToList)
                End If

                Return response

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim retorno As New List(Of S1200Mapping)
            Return retorno
        End Try
    End Function
End Class
