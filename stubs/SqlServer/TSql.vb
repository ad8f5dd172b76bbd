' Stands in for SQL Server's T-SQL dialect: turns the statements the program sends (shared/hosts.md 1)
' into PostgreSQL statements. Each SQL Server database is a schema; names fold to lower case.
Friend Enum TokKind
    Word
    Quoted
    Str
    Num
    Param
    Sym
End Enum

Friend Class Tok
    Public Kind As TokKind
    Public Text As String
    Public Pre As String = " "

    Public Sub New(kind As TokKind, text As String)
        Me.Kind = kind
        Me.Text = text
    End Sub

    Public Function IsWord(ParamArray words As String()) As Boolean
        Return Kind = TokKind.Word AndAlso words.Any(Function(w) String.Equals(w, Text, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function IsSym(s As String) As Boolean
        Return Kind = TokKind.Sym AndAlso Text = s
    End Function
End Class

''' <summary>A T-SQL error that SQL Server itself would raise (number and text as SQL Server gives them).</summary>
Friend Class TSqlException
    Inherits Exception
    Public ReadOnly Number As Integer

    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

Friend Module TSql

    Public Function Lex(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok), i = 0, n = sql.Length
        Do
            Dim pre As New StringBuilder
            Do While i < n
                If Char.IsWhiteSpace(sql(i)) Then
                    pre.Append(sql(i)) : i += 1
                ElseIf sql(i) = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                    Do While i < n AndAlso sql(i) <> ChrW(10) : i += 1 : Loop
                    pre.Append(" ")
                ElseIf sql(i) = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                    Dim e = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                    i = If(e < 0, n, e + 2) : pre.Append(" ")
                Else
                    Exit Do
                End If
            Loop
            If i >= n Then Exit Do
            Dim c = sql(i), j = i + 1, t As Tok
            If c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso j < n AndAlso sql(j) = "'"c) Then
                If c <> "'"c Then i += 1 : j += 1
                Do
                    Dim q = sql.IndexOf("'"c, j)
                    If q < 0 Then j = n : Exit Do
                    j = q + 1
                    If j < n AndAlso sql(j) = "'"c Then j += 1 Else Exit Do
                Loop
                t = New Tok(TokKind.Str, sql.Substring(i, j - i))
            ElseIf c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, """"c), sb As New StringBuilder
                Do While j < n
                    If sql(j) = close Then
                        j += 1
                        If j < n AndAlso sql(j) = close Then sb.Append(close) : j += 1 Else Exit Do
                    Else
                        sb.Append(sql(j)) : j += 1
                    End If
                Loop
                t = New Tok(TokKind.Quoted, sb.ToString())
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "@"c Then
                Do While j < n AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse "_$#@".IndexOf(sql(j)) >= 0) : j += 1 : Loop
                t = New Tok(If(c = "@"c, TokKind.Param, TokKind.Word), sql.Substring(i, j - i))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso j < n AndAlso Char.IsDigit(sql(j))) Then
                Do While j < n AndAlso (Char.IsDigit(sql(j)) OrElse sql(j) = "."c) : j += 1 : Loop
                If j + 1 < n AndAlso (sql(j) = "e"c OrElse sql(j) = "E"c) AndAlso (Char.IsDigit(sql(j + 1)) OrElse "+-".IndexOf(sql(j + 1)) >= 0) Then
                    j += 2
                    Do While j < n AndAlso Char.IsDigit(sql(j)) : j += 1 : Loop
                End If
                t = New Tok(TokKind.Num, sql.Substring(i, j - i))
            Else
                Dim two = If(j < n, sql.Substring(i, 2), "")
                If two = "<>" OrElse two = "!=" OrElse two = ">=" OrElse two = "<=" OrElse two = "||" Then j += 1
                t = New Tok(TokKind.Sym, sql.Substring(i, j - i))
            End If
            t.Pre = pre.ToString()
            r.Add(t)
            i = j
        Loop
        Return r
    End Function

    ''' <summary>Splits a batch into statements: at semicolons, and where a new statement begins without one.</summary>
    Public Function Split(sql As String) As List(Of List(Of Tok))
        Dim toks = Lex(sql), all As New List(Of List(Of Tok)), cur As New List(Of Tok), depth = 0
        For k = 0 To toks.Count - 1
            Dim t = toks(k)
            If depth = 0 AndAlso t.IsSym(";") Then
                If cur.Count > 0 Then all.Add(cur) : cur = New List(Of Tok)
                Continue For
            End If
            If depth = 0 AndAlso cur.Count > 0 AndAlso Starts(cur, t, If(k + 1 < toks.Count, toks(k + 1), Nothing)) Then
                all.Add(cur) : cur = New List(Of Tok)
            End If
            If t.IsSym("(") Then depth += 1
            If t.IsSym(")") Then depth -= 1
            cur.Add(t)
        Next
        If cur.Count > 0 Then all.Add(cur)
        Return all
    End Function

    Private Function Starts(cur As List(Of Tok), t As Tok, nxt As Tok) As Boolean
        Dim first = cur(0), prev = cur(cur.Count - 1)
        If t.IsWord("INSERT", "CREATE") Then Return True
        If t.IsWord("ALTER") Then Return nxt IsNot Nothing AndAlso nxt.IsWord("TABLE", "DATABASE")
        If t.IsWord("DROP") Then Return Not first.IsWord("ALTER")
        If t.IsWord("UPDATE", "DELETE") Then Return Not prev.IsWord("ON")
        If t.IsWord("SELECT") Then Return Not first.IsWord("INSERT", "CREATE") OrElse cur.Any(Function(x) x.IsWord("VALUES"))
        Return False
    End Function

    Public Function StatementKind(st As List(Of Tok)) As String
        Return If(st.Count > 0 AndAlso st(0).Kind = TokKind.Word, st(0).Text.ToUpperInvariant(), "")
    End Function

    ''' <summary>The PostgreSQL text of one statement; empty for a statement with nothing to do here.</summary>
    Public Function ToPostgres(st As List(Of Tok), args As IDictionary(Of String, Object), rowCount As Long) As String
        Dim ts = Names(st)
        For k = 0 To ts.Count - 1
            If ts(k).Kind = TokKind.Param Then ts(k) = Bind(ts(k), args, rowCount)
        Next
        If ts.Count >= 2 AndAlso ts(1).IsWord("DATABASE") Then
            If ts(0).IsWord("CREATE") Then Return "CREATE SCHEMA " & ts(2).Text
            If ts(0).IsWord("DROP") Then Return "DROP SCHEMA " & ts(2).Text & " CASCADE"
            ' ALTER DATABASE has no effect here, whereas SQL Server applies the change to the
            ' database.
            If ts(0).IsWord("ALTER") Then Return ""
        End If
        If ts.Count >= 3 AndAlso ts(0).IsWord("CREATE") AndAlso ts(1).IsWord("TABLE") Then
            Dim open = ts.FindIndex(Function(x) x.IsSym("("))
            If open > 0 Then
                Dim close = Match(ts, open)
                Dim defs = Items(ts, open + 1, close).Select(Function(item) ColumnDef(item)).ToList()
                ts = ts.Take(open + 1).Concat(Join(defs, ",")).Concat(ts.Skip(close)).ToList()
            End If
        ElseIf ts.Count >= 5 AndAlso ts(0).IsWord("ALTER") AndAlso ts(1).IsWord("TABLE") Then
            If ts(3).IsWord("ADD") Then
                Dim adds = Items(ts, 4, ts.Count).Select(Function(item) Lex(" ADD").Concat(ColumnDef(item)).ToList()).ToList()
                ts = ts.Take(3).Concat(Join(adds, ",")).ToList()
            ElseIf ts(3).IsWord("ALTER") AndAlso ts(4).IsWord("COLUMN") AndAlso ts.Count >= 7 Then
                ts = AlterColumn(ts)
            End If
        End If
        Return Emit(Expressions(ts))
    End Function

    ''' <summary>The text of the tokens; a space goes between two that would otherwise run together.</summary>
    Private Function Emit(ts As List(Of Tok)) As String
        Dim sb As New StringBuilder
        For Each t In ts
            If t.Pre = "" AndAlso sb.Length > 0 AndAlso Wordish(sb(sb.Length - 1)) AndAlso Wordish(t.Text(0)) Then sb.Append(" ")
            sb.Append(t.Pre).Append(t.Text)
        Next
        Return sb.ToString()
    End Function

    Private Function Wordish(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse "_$#@'""".IndexOf(c) >= 0
    End Function

    Private Function Raw(s As String) As Tok
        Return New Tok(TokKind.Sym, s) With {.Pre = " "}
    End Function

    ' --- names: [x] and x fold to lower case; dbo is dropped; db.dbo.t and db..t become schema.t


    Private Function Names(st As List(Of Tok)) As List(Of Tok)
        Dim r As New List(Of Tok), k = 0
        Do While k < st.Count
            Dim t = st(k)
            If t.Kind <> TokKind.Word AndAlso t.Kind <> TokKind.Quoted Then r.Add(t) : k += 1 : Continue Do
            Dim parts As New List(Of Tok) From {t}
            Dim j = k + 1
            Do While j < st.Count AndAlso st(j).IsSym(".")
                If j + 1 < st.Count AndAlso st(j + 1).IsSym(".") Then
                    parts.Add(Nothing) : j += 1
                ElseIf j + 1 < st.Count AndAlso (st(j + 1).Kind = TokKind.Word OrElse st(j + 1).Kind = TokKind.Quoted) Then
                    parts.Add(st(j + 1)) : j += 2
                Else
                    Exit Do
                End If
            Loop
            Dim kept = parts.Where(Function(p, idx) idx = parts.Count - 1 OrElse (p IsNot Nothing AndAlso Not p.Text.Equals("dbo", StringComparison.OrdinalIgnoreCase))).ToList()
            Dim texts = kept.Select(Function(p) NameText(p)).ToList()
            If texts.Count = 2 AndAlso (texts(0).Equals("information_schema", StringComparison.OrdinalIgnoreCase) OrElse
                (texts(0).Equals("sys", StringComparison.OrdinalIgnoreCase) AndAlso texts(1).Equals("databases", StringComparison.OrdinalIgnoreCase))) Then texts(0) = "mssql"
            Dim nt As New Tok(If(parts.Count = 1 AndAlso t.Kind = TokKind.Word, TokKind.Word, TokKind.Quoted), String.Join(".", texts))
            nt.Pre = t.Pre
            r.Add(nt)
            k = j
        Loop
        Return r
    End Function

    Private Function NameText(p As Tok) As String
        If p.Kind = TokKind.Word Then Return p.Text
        Dim s = p.Text.Trim().ToLowerInvariant()
        If s = "information_schema" OrElse s = "sys" Then Return s
        Return """" & s.Replace("""", """""") & """"
    End Function

    ' --- parameters become literals, so PostgreSQL types them from where they stand, as SQL Server converts

    Private Function Bind(t As Tok, args As IDictionary(Of String, Object), rowCount As Long) As Tok
        Dim r As Tok
        If t.Text.Equals("@@ROWCOUNT", StringComparison.OrdinalIgnoreCase) Then
            r = New Tok(TokKind.Num, rowCount.ToString())
        ElseIf args IsNot Nothing AndAlso args.ContainsKey(t.Text) Then
            Dim v = args(t.Text)
            r = If(v Is Nothing, New Tok(TokKind.Word, "NULL"), New Tok(TokKind.Str, Literal(v)))
        Else
            Throw New TSqlException(137, "Must declare the scalar variable """ & t.Text & """.")
        End If
        r.Pre = t.Pre
        Return r
    End Function

    Public Function Literal(v As Object) As String
        Dim s As String
        Select Case True
            Case TypeOf v Is Date : s = CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
            Case TypeOf v Is Boolean : s = If(CBool(v), "1", "0")
            Case TypeOf v Is IFormattable : s = CType(v, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture)
            Case Else : s = v.ToString()
        End Select
        ' A NUL character is removed from the value, which SQL Server would store as given.
        Return "'" & s.Replace(ChrW(0), "").Replace("'", "''") & "'"
    End Function

    ' --- DDL: column types, IDENTITY, collation

    Private Function ColumnDef(item As List(Of Tok)) As List(Of Tok)
        If item.Count < 2 Then Return item
        Dim r As New List(Of Tok) From {item(0)}, k = 2
        r.AddRange(TypeAt(item, 1, True, k))
        Do While k < item.Count
            Dim t = item(k)
            If t.IsWord("IDENTITY") Then
                r.Add(Raw("GENERATED BY DEFAULT AS IDENTITY"))
                ' The seed and increment in IDENTITY(seed, increment) are skipped, so the column
                ' counts from 1 by 1 whatever they say. BY DEFAULT also accepts explicit values
                ' without SET IDENTITY_INSERT, which SQL Server requires.
                If k + 1 < item.Count AndAlso item(k + 1).IsSym("(") Then k = Match(item, k + 1)
            ElseIf t.IsWord("COLLATE") Then
                ' A column's own COLLATE clause is dropped along with its collation name. Text
                ' columns get the case-insensitive collation from TypeAt instead of the one SQL
                ' Server would use.
                k += 1
            Else
                r.Add(t)
            End If
            k += 1
        Loop
        Return r
    End Function

    Private Function AlterColumn(ts As List(Of Tok)) As List(Of Tok)
        Dim col = ts(5), k = 7
        Dim type = TypeAt(ts, 6, True, k)
        Dim plain = TypeAt(ts, 6, False, k)
        Dim r = ts.Take(6).ToList()
        r.Add(Raw("TYPE"))
        r.AddRange(type)
        r.Add(Raw("USING " & col.Text & "::" & Emit(plain).Trim()))
        If k < ts.Count AndAlso ts(k).IsWord("NULL") Then r.Add(Raw(", ALTER COLUMN " & col.Text & " DROP NOT NULL"))
        Return r
    End Function

    ''' <summary>The PostgreSQL type for the T-SQL type at ts(k) with its (size); next is set past it.</summary>
    Private Function TypeAt(ts As List(Of Tok), k As Integer, ddl As Boolean, ByRef nxt As Integer) As List(Of Tok)
        Dim name = ts(k).Text.ToUpperInvariant(), size As String = Nothing
        nxt = k + 1
        If nxt < ts.Count AndAlso ts(nxt).IsSym("(") Then
            Dim close = Match(ts, nxt)
            size = String.Concat(ts.Skip(nxt + 1).Take(close - nxt - 1).Select(Function(x) x.Text))
            nxt = close + 1
        End If
        Dim s As String, text = False
        Select Case name
            Case "NVARCHAR", "VARCHAR"
                text = True
                s = If(size IsNot Nothing AndAlso size.Equals("max", StringComparison.OrdinalIgnoreCase), "text", "varchar(" & If(size, If(ddl, "1", "30")) & ")")
            Case "XML" : s = "text" : text = True
            ' timestamp(3) keeps whole milliseconds, while SQL Server's datetime rounds to steps
            ' of .000, .003 and .007 seconds, so stored times can differ in the last digit.
            Case "DATETIME" : s = "timestamp(3)"
            Case "BIT" : s = "mssql.bit"
            ' The size is dropped: bytea takes any length, while SQL Server's varbinary(n) refuses
            ' values longer than n bytes.
            Case "VARBINARY" : s = "bytea"
            Case Else : s = ts(k).Text & If(size Is Nothing, "", "(" & size & ")")
        End Select
        If ddl AndAlso text Then s &= " COLLATE mssql.ci"
        Dim r = Lex(s)
        r(0).Pre = ts(k).Pre
        Return r
    End Function

    ' --- expressions: functions, TOP, ORDER BY, LIKE

    Private Function Expressions(ts As List(Of Tok)) As List(Of Tok)
        Dim k = 0
        Do While k < ts.Count
            Dim t = ts(k), call_ = k + 1 < ts.Count AndAlso ts(k + 1).IsSym("(")
            ' COALESCE types its result from all its arguments, while SQL Server's ISNULL takes
            ' the type of its first argument. So ISNULL(shortColumn, longText) is not cut to the
            ' column's length here.
            If call_ AndAlso t.IsWord("ISNULL") Then
                t.Text = "COALESCE"
            ElseIf call_ AndAlso t.IsWord("SCOPE_IDENTITY") Then
                t.Text = "lastval"
            ElseIf call_ AndAlso t.IsWord("IIF", "LEN", "CONVERT") Then
                Dim close = Match(ts, k + 1), a = Items(ts, k + 2, close), r As List(Of Tok)
                If t.IsWord("IIF") AndAlso a.Count = 3 Then
                    r = Lex("CASE WHEN").Concat(a(0)).Concat(Lex(" THEN")).Concat(a(1)).Concat(Lex(" ELSE")).Concat(a(2)).Concat(Lex(" END")).ToList()
                ElseIf t.IsWord("LEN") AndAlso a.Count = 1 Then
                    r = Lex("LENGTH(RTRIM(CAST(").Concat(a(0)).Concat(Lex(" AS text)))")).ToList()
                ElseIf t.IsWord("CONVERT") AndAlso a.Count = 2 Then
                    r = Lex("CAST(").Concat(a(1)).Concat(Lex(" AS")).Concat(a(0)).Concat(Lex(")")).ToList()
                Else
                    ' A three-argument CONVERT with a style code is refused here with error 174,
                    ' though SQL Server accepts the style argument.
                    Throw New TSqlException(174, "The " & t.Text.ToLowerInvariant() & " function requires " & If(t.IsWord("IIF"), 3, If(t.IsWord("LEN"), 1, 2)) & " argument(s).")
                End If
                r(0).Pre = t.Pre
                ts = ts.Take(k).Concat(r).Concat(ts.Skip(close + 1)).ToList()
                Continue Do
            ElseIf call_ AndAlso t.IsWord("CAST") Then
                Dim close = Match(ts, k + 1), depth = 0, asAt = -1
                For j = k + 2 To close - 1
                    If ts(j).IsSym("(") Then depth += 1
                    If ts(j).IsSym(")") Then depth -= 1
                    If depth = 0 AndAlso ts(j).IsWord("AS") Then asAt = j
                Next
                If asAt > 0 AndAlso asAt + 1 < close Then
                    Dim after = 0, type = TypeAt(ts, asAt + 1, False, after)
                    ts = ts.Take(asAt + 1).Concat(type).Concat(ts.Skip(after)).ToList()
                End If
            ElseIf t.IsWord("SELECT") Then
                Dim p = k + 1
                If p < ts.Count AndAlso ts(p).IsWord("DISTINCT") Then p += 1
                If p + 1 < ts.Count AndAlso ts(p).IsWord("TOP") Then
                    Dim last = If(ts(p + 1).IsSym("("), Match(ts, p + 1), p + 1)
                    Dim n = String.Concat(ts.Skip(p + 1).Take(last - p).Select(Function(x) x.Pre & x.Text))
                    ts.RemoveRange(p, last - p + 1)
                    ts.InsertRange(ScopeEnd(ts, p), Lex(" LIMIT " & n))
                End If
            ElseIf t.IsWord("ORDER") AndAlso k + 1 < ts.Count AndAlso ts(k + 1).IsWord("BY") Then
                ts = OrderBy(ts, k + 2)
            ElseIf t.IsWord("LIKE") AndAlso k + 1 < ts.Count Then
                ' SQL Server's LIKE ignores case; PostgreSQL's LIKE refuses the case-insensitive collation.
                t.Text = "ILIKE"
                Dim e = k + 1
                If ts(e).IsSym("(") Then e = Match(ts, e) Else If e + 1 < ts.Count AndAlso ts(e + 1).IsSym("(") Then e = Match(ts, e + 1)
                ts.Insert(e + 1, Raw("COLLATE ""default"""))
            End If
            k += 1
        Loop
        Return ts
    End Function

    ''' <summary>SQL Server sorts NULL first going up, last going down.</summary>
    Private Function OrderBy(ts As List(Of Tok), start As Integer) As List(Of Tok)
        Dim depth = 0, k = start
        Do
            Dim endItem = k >= ts.Count OrElse (depth = 0 AndAlso (ts(k).IsSym(",") OrElse ts(k).IsSym(")") OrElse ts(k).IsWord("LIMIT")))
            If endItem Then
                If k > start Then
                    ts.InsertRange(k, Lex(If(ts(k - 1).IsWord("DESC"), " NULLS LAST", " NULLS FIRST")))
                    k += 2
                End If
                If k >= ts.Count OrElse Not ts(k).IsSym(",") Then Return ts
                start = k + 1
            ElseIf ts(k).IsSym("(") Then
                depth += 1
            ElseIf ts(k).IsSym(")") Then
                depth -= 1
            End If
            k += 1
        Loop
    End Function

    ''' <summary>Where the SELECT starting near k ends: at the parenthesis closing it, or the statement's end.</summary>
    Private Function ScopeEnd(ts As List(Of Tok), k As Integer) As Integer
        Dim depth = 0
        For j = k To ts.Count - 1
            If ts(j).IsSym("(") Then depth += 1
            If ts(j).IsSym(")") Then
                If depth = 0 Then Return j
                depth -= 1
            End If
        Next
        Return ts.Count
    End Function

    Private Function Match(ts As List(Of Tok), open As Integer) As Integer
        Dim depth = 0
        For j = open To ts.Count - 1
            If ts(j).IsSym("(") Then depth += 1
            If ts(j).IsSym(")") Then
                depth -= 1
                If depth = 0 Then Return j
            End If
        Next
        Throw New TSqlException(102, "Incorrect syntax near '('.")
    End Function

    ''' <summary>The comma-separated items between from and upto (exclusive), at the top level.</summary>
    Private Function Items(ts As List(Of Tok), from As Integer, upto As Integer) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok)), cur As New List(Of Tok), depth = 0
        For j = from To upto - 1
            If ts(j).IsSym("(") Then depth += 1
            If ts(j).IsSym(")") Then depth -= 1
            If depth = 0 AndAlso ts(j).IsSym(",") Then
                r.Add(cur) : cur = New List(Of Tok)
            Else
                cur.Add(ts(j))
            End If
        Next
        If cur.Count > 0 OrElse r.Count > 0 Then r.Add(cur)
        Return r
    End Function

    Private Function Join(parts As List(Of List(Of Tok)), sep As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        For j = 0 To parts.Count - 1
            If j > 0 Then r.Add(New Tok(TokKind.Sym, sep) With {.Pre = ""})
            r.AddRange(parts(j))
        Next
        Return r
    End Function

End Module
