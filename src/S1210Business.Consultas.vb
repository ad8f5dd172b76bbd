' Looks up values for S1210Business in two SQL Server databases through Dapper: operation ids,
' payment dates, ideDmDev keys, net totals, verba counts and lists of S1210 rows. It also deletes
' the S1210 rows that have tpAmb = 2. Each method opens its own connection in a Using block, so
' calls share no connection. BuscaDtPgto depends on BuscaIdeDmDev: it passes the same Evento and
' contar so both pick the same ideDmDev row, then splits that key on "-" to get a movimento id.
' Every method catches all exceptions, shows the text with MsgBox and returns a fallback value, so
' callers must check for Nothing, 0 or an empty list.
Imports System.Data.SqlClient
Imports System.Linq
Imports BraleLio.Mapping
Imports BraleLio.Enumerador
Imports Dapper
Imports SolnoZo


Partial Public Class S1210Business


    ''' <summary>
    ''' Returns the IDOperacao of the single S1210 row that matches cpf, perApur and dataHora
    ''' exactly. With no match, SingleOrDefault gives 0. With two or more matches SingleOrDefault
    ''' throws, and the catch shows a message and returns Nothing, which is also 0 for an Integer.
    ''' </summary>
    Public Function RetornaIDOperacao(cpf As String, perApur As String, DataHora As Date) As Integer
        Try
            Using conn As SqlConnection = (New Connection).bancoESocial

                Dim query As String = "SELECT IDOperacao FROM S1210 WHERE cpf = @cpf and perApur = @perApur and  dataHora = @dataHora"

                Dim SQL = Dapper.SqlMapper.Query(Of Integer)(conn, query, New With {.cpf = cpf, .perApur = perApur, .dataHora = DataHora}).SingleOrDefault

                Return SQL

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Delegates to ListFiltro. On error it returns an empty list, never Nothing.
    ''' </summary>
    Public Function ListFolha() As List(Of S1210Mapping)
        Try
            Dim ListaFolha As New List(Of S1210Mapping)

            ListaFolha = ListFiltro()

            Return ListaFolha
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return New List(Of S1210Mapping)
        End Try

    End Function

    ''' <summary>
    ''' Finds a payment date for one eSocial event record. The first part of the ideDmDev key is
    ''' used as a movimento id. For S1207 the date comes from the movimento table, and for other
    ''' events it comes from the in-memory listaMovimento. When that gives nothing, dtPgto is read
    ''' from the event's DmDev table. The method returns Nothing when no source has a date, or on
    ''' error.
    ''' </summary>
    Public Function BuscaDtPgto(IDEsocial As String, Evento As String, listaMovimento As List(Of BuscaMovimento), Optional contar As Integer? = Nothing) As Nullable(Of Date)
        Try
            ' conn reaches the banco database and is used only for the movimento table. conne
            ' reaches bancoESocial for the event tables.
            Using conn As SqlConnection = (New Connection).banco, conne As SqlConnection = (New Connection).bancoESocial

                Dim query As String
                Dim Pagto As Nullable(Of Date)

                Pagto = Nothing

                If Evento = "S1207" Then
                    Dim cont As Integer = 0
                    Dim ideDmDev As String = ""

                    ' contar is passed on so that this method uses the same ideDmDev row a caller
                    ' gets from BuscaIdeDmDev with that contar.
                    ideDmDev = BuscaIdeDmDev(IDEsocial, Evento, contar)

                    ' Example: ideDmDev "123-4" gives idMovimento "123". A key with no "-" yields
                    ' the whole key as the id.
                    Dim ListaIdeDmDev = ideDmDev.Split("-").ToList
                    Dim idMovimento As String = ListaIdeDmDev(0).ToString

                    Dim queryNovo = "select movimento.pagamento from movimento where id = @id"

                    Pagto = Dapper.SqlMapper.Query(Of Nullable(Of Date))(conn, queryNovo, New With {.id = idMovimento}).SingleOrDefault

                    ' Falls back to the S1207DmDev row when the movimento has no pagamento or no
                    ' row. FirstOrDefault tolerates several DmDev rows.
                    If IsNothing(Pagto) Then
                        Dim cmd = "select dtPgto from S1207DmDev WHERE idEsocial = @idEsocial and ideDmDev = @ideDmDev"
                        Pagto = Dapper.SqlMapper.Query(Of Nullable(Of Date))(conne, cmd, New With {.idEsocial = IDEsocial, .ideDmDev = ideDmDev}).FirstOrDefault
                    End If

                Else
                    Dim ideDmDev As String = ""

                    ideDmDev = BuscaIdeDmDev(IDEsocial, Evento, contar)

                    Dim ListaIdeDmDev = ideDmDev.Split("-").ToList

                    ' Only keys with exactly one "-" are used. Any other shape leaves Pagto as
                    ' Nothing and runs no query.
                    If ListaIdeDmDev.Count = 2 Then

                        Dim idMovimento As String = ListaIdeDmDev(0).ToString

                        ' Example: "123|FGTS-4" splits on "-" into "123|FGTS" and "4". The part
                        ' before "|" then gives idMovimento "123".
                        If idMovimento.Contains("FGTS") Then
                            Dim listaIdSplit = idMovimento.Split("|").ToList
                            idMovimento = listaIdSplit(0).ToString
                        End If

                        ' Matches against the in-memory list, not the database. When ids repeat,
                        ' the first match wins.
                        Dim contagem = listaMovimento.Where(Function(x) x.Id = idMovimento).Count
                        If contagem > 0 Then
                            Pagto = listaMovimento.Where(Function(x) x.Id = idMovimento).FirstOrDefault.dataPagamento
                        End If

                        ' Each event reads its own DmDev table. Only S1200 has a second fallback,
                        ' to the header dataHora. Events other than S1200, S1202 and S2299, such
                        ' as S2399, get no fallback and stay Nothing.
                        If IsNothing(Pagto) Then
                            If Evento = "S1200" Then
                                Dim cmd = "select dtPgto from S1200Dmdev WHERE idEsocial = @idEsocial and ideDmDev = @ideDmDev"
                                Pagto = Dapper.SqlMapper.Query(Of Nullable(Of Date))(conne, cmd, New With {.idEsocial = IDEsocial, .ideDmDev = ideDmDev}).FirstOrDefault
                                If IsNothing(Pagto) Then
                                    Dim qry = "select dataHora from S1200 WHERE idEsocial = @idEsocial"
                                    Pagto = Dapper.SqlMapper.Query(Of Nullable(Of Date))(conne, qry, New With {.idEsocial = IDEsocial}).FirstOrDefault
                                End If
                            End If
                            If Evento = "S1202" Then
                                Dim cmd = "select dtPgto from S1202Dmdev WHERE idEsocial = @idEsocial and ideDmDev = @ideDmDev"
                                Pagto = Dapper.SqlMapper.Query(Of Nullable(Of Date))(conne, cmd, New With {.idEsocial = IDEsocial, .ideDmDev = ideDmDev}).FirstOrDefault
                            End If
                            If Evento = "S2299" Then
                                Dim cmd = "select dtPgto from S2299Dmdev WHERE idEsocial = @idEsocial and ideDmDev = @ideDmDev"
                                Pagto = Dapper.SqlMapper.Query(Of Nullable(Of Date))(conne, cmd, New With {.idEsocial = IDEsocial, .ideDmDev = ideDmDev}).FirstOrDefault
                            End If
                        End If

                    End If

                End If

                Return Pagto
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns one ideDmDev for an idEsocial from the DmDev table chosen by Evento. When contar is
    ''' above zero it is used as a zero-based row index; when it is Nothing, zero or negative, the
    ''' first row is taken. The query has no ORDER BY, so rows come back in whatever order the
    ''' database returns them. An empty result or an index past the end ends in the catch, which
    ''' returns Nothing. Any other Evento leaves query empty.
    ''' </summary>
    Public Function BuscaIdeDmDev(IDEsocial As String, Evento As String, Optional contar As Integer? = Nothing) As String

        Try
            Using conne As SqlConnection = (New Connection).bancoESocial

                Dim query As String = ""
                Dim ideDmDev As String
                Dim consulta As List(Of String)

                Select Case Evento
                    Case "S1200"
                        query = "SELECT ideDmDev FROM S1200DmDev WHERE idESocial = @idEsocial"
                    Case "S2299"
                        query = "SELECT ideDmDev FROM S2299DmDev WHERE idESocial = @idEsocial"
                    Case "S2399"
                        query = "SELECT ideDmDev FROM S2399DmDev WHERE idESocial = @idEsocial"
                    Case "S1202"
                        query = "SELECT ideDmDev FROM S1202DmDev WHERE idESocial = @idEsocial"
                    Case "S1207"
                        query = "SELECT ideDmDev FROM S1207DmDev WHERE idESocial = @idEsocial"
                End Select

                ideDmDev = ""

                consulta = Dapper.SqlMapper.Query(Of String)(conne, query, New With {.idEsocial = IDEsocial}).ToList

                ' Example: rows "10-1", "10-2", "10-3" with contar 2 give "10-3". With contar 0 or
                ' Nothing they give "10-1".
                If Not IsNothing(contar) AndAlso contar > 0 Then
                    ideDmDev = consulta.Item(contar.Value).ToString
                Else
                    ideDmDev = consulta.Item(0).ToString
                End If

                Return ideDmDev
            End Using

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Computes a net value for one ideDmDev as the sum of Proventos minus the sum of Descontos,
    ''' both read from the event's item table by ideTabRubr code. SUM over no rows yields NULL, so a
    ''' missing total is treated as 0. An Evento outside the five cases falls out of the Select and
    ''' returns Nothing, as does any error.
    ''' </summary>
    Public Function BuscaVrLiq(idEsocial As String, ideDmDev As String, Evento As String) As Nullable(Of Decimal)
        Try
            Using conne As SqlConnection = (New Connection).bancoESocial

                Dim query As String = ""

                Select Case Evento
                    Case "S1200"
                        ' Proventos takes codes below 500 plus 2000 and 1015 through 1018.
                        ' Descontos takes codes of 500 and above, except 2000 and 1015 through
                        ' 1020, so rows coded 1019 or 1020 count in neither total. Example: code
                        ' 100 at 1000, code 600 at 200 and code 1019 at 50 give 1000 − 200 = 800.
                        Dim q As String = "SELECT SUM(vrRubr) AS vrRubr FROM S1200InfoPerApurItensRemun WHERE idesocial = @idesocial AND ideDmDev = @ideDmDev AND ( CAST (ideTabRubr AS INT) < 500 OR CAST (ideTabRubr AS INT) = 2000 OR CAST (ideTabRubr AS INT) = 1015 OR CAST (ideTabRubr AS INT) = 1016 OR CAST (ideTabRubr AS INT) = 1017 OR CAST (ideTabRubr AS INT) = 1018)"
                        Dim Proventos As Nullable(Of Decimal) = Dapper.SqlMapper.Query(Of Nullable(Of Decimal))(conne, q, New With {.idesocial = idEsocial, .ideDmDev = ideDmDev}).SingleOrDefault
                        Dim b As String = "SELECT SUM(vrRubr) FROM S1200InfoPerApurItensRemun WHERE idesocial = @idesocial AND ideDmDev = @ideDmDev AND( CAST(ideTabRubr AS INT) >= 500 AND CAST (ideTabRubr AS INT) <> 2000 AND CAST (ideTabRubr AS INT) <> 1015 AND CAST (ideTabRubr AS INT) <> 1016 AND CAST (ideTabRubr AS INT) <> 1017 AND CAST (ideTabRubr AS INT) <> 1018 AND CAST (ideTabRubr AS INT) <> 1019 AND CAST (ideTabRubr AS INT) <> 1020)"
                        Dim Descontos As Nullable(Of Decimal) = Dapper.SqlMapper.Query(Of Nullable(Of Decimal))(conne, b, New With {.idesocial = idEsocial, .ideDmDev = ideDmDev}).SingleOrDefault

                        If IsNothing(Proventos) Then Proventos = 0
                        If IsNothing(Descontos) Then Descontos = 0

                        Dim VrLiq As Decimal = Proventos - Descontos

                        Return VrLiq

                    Case "S2299"
                        ' Same code split as S1200, applied to S2299InfoPerApurDetVerbas.
                        Dim q As String = "SELECT SUM(vrRubr) AS vrRubr FROM S2299InfoPerApurDetVerbas WHERE idesocial = @idesocial AND ideDmDev = @ideDmDev AND ( CAST (ideTabRubr AS INT) < 500 OR CAST (ideTabRubr AS INT) = 2000 OR CAST (ideTabRubr AS INT) = 1015 OR CAST (ideTabRubr AS INT) = 1016 OR CAST (ideTabRubr AS INT) = 1017 OR CAST (ideTabRubr AS INT) = 1018)"
                        Dim Proventos As Nullable(Of Decimal) = Dapper.SqlMapper.Query(Of Nullable(Of Decimal))(conne, q, New With {.idesocial = idEsocial, .ideDmDev = ideDmDev}).SingleOrDefault
                        Dim b As String = "SELECT SUM(vrRubr) AS vrRubr FROM S2299InfoPerApurDetVerbas WHERE idesocial = @idesocial AND ideDmDev = @ideDmDev AND ( CAST (ideTabRubr AS INT) >= 500 AND CAST (ideTabRubr AS INT) <> 2000 AND CAST (ideTabRubr AS INT) <> 1015 AND CAST (ideTabRubr AS INT) <> 1016 AND CAST (ideTabRubr AS INT) <> 1017 AND CAST (ideTabRubr AS INT) <> 1018 AND CAST (ideTabRubr AS INT) <> 1019 AND CAST (ideTabRubr AS INT) <> 1020)"
                        Dim Descontos As Nullable(Of Decimal) = Dapper.SqlMapper.Query(Of Nullable(Of Decimal))(conne, b, New With {.idesocial = idEsocial, .ideDmDev = ideDmDev}).SingleOrDefault

                        If IsNothing(Proventos) Then Proventos = 0
                        If IsNothing(Descontos) Then Descontos = 0

                        Dim VrLiq As Decimal = Proventos - Descontos

                        Return VrLiq

                    Case "S2399"
                        ' S2399 uses a simpler split: only 2000 joins the codes below 500, so
                        ' codes 1015 through 1020 fall into descontos here.
                        Dim query2 = "SELECT sum(vrRubr) as vrRubr FROM S2399DetVerbas WHERE idesocial = @idesocial and ideDmDev = @ideDmDev and (cast(ideTabRubr as int) < 500 or cast(ideTabRubr as int) = 2000)"
                        Dim proventos As Nullable(Of Decimal) = Dapper.SqlMapper.Query(Of Nullable(Of Decimal))(conne, query2, New With {.idesocial = idEsocial, .ideDmDev = ideDmDev}).SingleOrDefault

                        Dim query3 = "SELECT sum(vrRubr) as vrRubr FROM S2399DetVerbas WHERE idesocial = @idesocial and ideDmDev = @ideDmDev and (cast(ideTabRubr as int) >= 500 and cast(ideTabRubr as int) <> 2000)"
                        Dim descontos As Nullable(Of Decimal) = Dapper.SqlMapper.Query(Of Nullable(Of Decimal))(conne, query3, New With {.idesocial = idEsocial, .ideDmDev = ideDmDev}).SingleOrDefault

                        If IsNothing(proventos) Then proventos = 0
                        If IsNothing(descontos) Then descontos = 0

                        Dim vrLiq As Decimal = proventos - descontos

                        Return vrLiq

                    Case "S1202"
                        Dim proventos As Nullable(Of Decimal)

                        ' COALESCE makes the database return 0 when no rows match. The value is
                        ' therefore read as Decimal, and the IsNothing checks below never change
                        ' it.
                        Dim pro = "SELECT( SELECT COALESCE (SUM(vrRubr), 0) FROM S1202InfoPerApurItensRemun WHERE idesocial = @idesocial AND ideDmDev = @ideDmDev AND ( CAST (ideTabRubr AS INT) < 500 OR CAST (ideTabRubr AS INT) = 2000 OR CAST (ideTabRubr AS INT) = 1015 OR CAST (ideTabRubr AS INT) = 1016 OR CAST (ideTabRubr AS INT) = 1017 OR CAST (ideTabRubr AS INT) = 1018))"
                        proventos = Dapper.SqlMapper.Query(Of Decimal)(conne, pro, New With {.idesocial = idEsocial, .ideDmDev = ideDmDev}).SingleOrDefault

                        Dim desc = "SELECT( SELECT COALESCE (SUM(vrRubr), 0) FROM S1202InfoPerApurItensRemun WHERE idesocial = @idesocial AND ideDmDev = @ideDmDev AND CAST (ideTabRubr AS INT) >= 500 AND CAST (ideTabRubr AS INT) <> 2000 AND CAST (ideTabRubr AS INT) <> 1015 AND CAST (ideTabRubr AS INT) <> 1016 AND CAST (ideTabRubr AS INT) <> 1017 AND CAST (ideTabRubr AS INT) <> 1018 AND CAST (ideTabRubr AS INT) <> 1019 AND CAST (ideTabRubr AS INT) <> 1020)"
                        Dim descontos As Nullable(Of Decimal) = Dapper.SqlMapper.Query(Of Decimal)(conne, desc, New With {.idesocial = idEsocial, .ideDmDev = ideDmDev}).SingleOrDefault

                        If IsNothing(proventos) Then proventos = 0
                        If IsNothing(descontos) Then descontos = 0
                        Dim vrLiq As Decimal = proventos - descontos

                        Return vrLiq
                    Case "S1207"
                        Dim proventos As Nullable(Of Decimal)
                        Dim descontos As Nullable(Of Decimal)
                        ' Same code split as S1200, applied to S1207InfoPerApurItensRemun.
                        Dim pro As String = "SELECT SUM(vrRubr) AS vrRubr FROM S1207InfoPerApurItensRemun WHERE idesocial = @idesocial AND ideDmDev = @ideDmDev AND ( CAST (ideTabRubr AS INT) < 500 OR CAST (ideTabRubr AS INT) = 2000 OR CAST (ideTabRubr AS INT) = 1015 OR CAST (ideTabRubr AS INT) = 1016 OR CAST (ideTabRubr AS INT) = 1017 OR CAST (ideTabRubr AS INT) = 1018)"
                        proventos = Dapper.SqlMapper.Query(Of Nullable(Of Decimal))(conne, pro, New With {.idesocial = idEsocial, .ideDmDev = ideDmDev}).SingleOrDefault

                        Dim desc As String = "SELECT SUM(vrRubr) AS vrRubr FROM S1207InfoPerApurItensRemun WHERE idesocial = @idesocial AND ideDmDev = @ideDmDev AND ( CAST (ideTabRubr AS INT) >= 500 AND ( CAST (ideTabRubr AS INT) <> 2000 AND CAST (ideTabRubr AS INT) <> 1015 AND CAST (ideTabRubr AS INT) <> 1016 AND CAST (ideTabRubr AS INT) <> 1017 AND CAST (ideTabRubr AS INT) <> 1018 AND CAST (ideTabRubr AS INT) <> 1019 AND CAST (ideTabRubr AS INT) <> 1020))"
                        descontos = Dapper.SqlMapper.Query(Of Nullable(Of Decimal))(conne, desc, New With {.idesocial = idEsocial, .ideDmDev = ideDmDev}).SingleOrDefault


                        If IsNothing(proventos) Then proventos = 0
                        If IsNothing(descontos) Then descontos = 0

                        Dim vrLiq As Decimal = proventos - descontos

                        Return vrLiq

                End Select

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Counts the detail verba rows for an idEsocial in the S2299 or S2399 table. Any other Evento
    ''' falls out of the Select and returns the Integer default 0. An error also returns 0, so a 0
    ''' alone does not tell these cases apart.
    ''' </summary>
    Public Function ContarVerbasRecisorias(idEsocial As String, Evento As String) As Integer

        Try
            Using conne As SqlConnection = (New Connection).bancoESocial

                Dim query0 As String = ""

                Select Case Evento
                    Case "S2299"
                        query0 = "SELECT Count(*) FROM S2299InfoPerApurDetVerbas WHERE idesocial = @idEsocial"
                        Dim qtdVerbas As Integer = Dapper.SqlMapper.Query(Of Integer)(conne, query0, New With {.idEsocial = idEsocial}).SingleOrDefault
                        Return qtdVerbas

                    Case "S2399"
                        query0 = "SELECT Count(*) FROM S2399DetVerbas WHERE idesocial = @idEsocial"
                        Dim qtdVerbas As Integer = Dapper.SqlMapper.Query(Of Integer)(conne, query0, New With {.idEsocial = idEsocial}).SingleOrDefault
                        Return qtdVerbas
                End Select

            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Dim qtdVerbas As Integer = 0
            Return qtdVerbas
        End Try
    End Function
    ''' <summary>
    ''' Returns the S1210 rows for the period built from the class-level Ano and Mes and for
    ''' environment TipoAmbiente, where idTipoRetorno is 1 and excluido is not 1, ordered by
    ''' dataHora. Rows whose excluido is NULL are left out too, because NULL &lt;&gt; 1 is not true
    ''' in SQL. Unlike ListFolha, it returns Nothing on error.
    ''' </summary>
    Public Function ListESocialSucesso() As List(Of S1210Mapping)

        Try
            Using conne As SqlConnection = (New Connection).bancoESocial

                ' Mes is left-padded to two digits, so Mes "3" becomes "03" and perApur becomes
                ' Ano followed by "-03".
                Dim filtro As String = Ano & "-" & Mes.PadLeft(2, "0")

                Dim query As String = "SELECT s.* FROM S1210 S WHERE S.idTipoRetorno = 1 and s.excluido <> 1 and s.perApur = @perApur and s.tpAmb = @tpAmb ORDER BY S.dataHora"

                Dim ListaFolha As List(Of S1210Mapping) = Dapper.SqlMapper.Query(Of S1210Mapping)(conne, query, New With {.perApur = filtro, .tpAmb = TipoAmbiente}).ToList

                Return ListaFolha
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Deletes every S1210 row with tpAmb = 2. Returns True when at least one row was removed, and
    ''' False when none matched or on error. Rows with any other tpAmb are untouched.
    ''' </summary>
    Public Function LimpaBase() As Boolean
        Try
            Using conne As SqlConnection = (New Connection).bancoESocial

                Dim query As String = "delete from S1210 where tpAmb = 2"
                Dim sql = Dapper.SqlMapper.Execute(conne, query) <> 0

                Return sql
            End Using
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        End Try
    End Function

End Class
