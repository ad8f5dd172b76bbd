' Stands in for one SQL Server connection: reads the TDS messages System.Data.SqlClient sends (PRELOGIN,
' LOGIN7, SQL batch, RPC sp_executesql, transaction begin/commit/rollback), runs each statement on its PostgreSQL session, and answers with
' the tokens SQL Server sends (COLMETADATA, ROW, DONE with row counts, ERROR).
Friend Class Session
    Private ReadOnly io As Stream
    Private ReadOnly out As New MemoryStream
    Private ReadOnly w As BinaryWriter
    Private packetSize As Integer = 4096
    Private pg As Npgsql.NpgsqlConnection
    Private database As String
    Private rowCount As Long
    Private resetting As Boolean
    Public ReadOnly Errors As New List(Of String)

    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly BitColumns As New HashSet(Of Long)
    Private Shared bitsStale As Boolean = True

    Public Sub New(io As Stream)
        Me.io = io
        w = New BinaryWriter(out)
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte, msg = Receive(type)
                If msg Is Nothing Then Exit Do
                ' A pooled connection taken again is reset: what its last user left open is rolled back.
                If resetting Then Run("ROLLBACK") : resetting = False
                Select Case type
                    Case &H12 : Prelogin()
                    Case &H10
                        If Not Login(msg) Then Flush() : Exit Do
                    Case &H1
                        Dim skip = BitConverter.ToInt32(msg, 0)
                        Execute(Encoding.Unicode.GetString(msg, skip, msg.Length - skip), Nothing, False)
                    Case &H3 : Rpc(msg)
                    ' An attention is only acknowledged, because this loop reads it after the
                    ' batch it targets has already run, whereas SQL Server stops the running
                    ' batch.
                    Case &H6 : Done(&HFD, &H20, 0, 0)
                    Case &HE : Transaction(msg)
                    Case Else
                        ErrorToken(50000, "Unsupported TDS message type " & type & ".")
                        Done(&HFD, 2, 0, 0)
                End Select
                Flush()
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is Net.Sockets.SocketException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            pg?.Dispose()
            io.Dispose()
        End Try
    End Sub

    ' --- TDS framing

    Private Function Receive(ByRef type As Byte) As Byte()
        Dim body As New MemoryStream, hdr(7) As Byte
        Do
            If Not ReadFull(hdr) Then Return Nothing
            type = hdr(0)
            resetting = resetting OrElse (hdr(1) And &H8) <> 0
            Dim buf((CInt(hdr(2)) << 8 Or hdr(3)) - 9) As Byte
            If Not ReadFull(buf) Then Return Nothing
            body.Write(buf, 0, buf.Length)
            If (hdr(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadFull(buf As Byte()) As Boolean
        Dim got = 0
        Do While got < buf.Length
            Dim n = io.Read(buf, got, buf.Length - got)
            If n <= 0 Then Return False
            got += n
        Loop
        Return True
    End Function

    Private Sub Flush()
        Dim data = out.ToArray()
        out.SetLength(0)
        If io Is Nothing Then Return
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - pos)
            ' Bytes 4 and 5 hold the session id and are always 0 here, while SQL Server puts the
            ' connection's SPID there.
            Dim hdr As Byte() = {4, If(pos + n >= data.Length, 1, 0), (n + 8) >> 8, (n + 8) And &HFF, 0, 0, id And &HFF, 0}
            io.Write(hdr, 0, 8)
            io.Write(data, pos, n)
            pos += n : id += 1
        Loop While pos < data.Length
        io.Flush()
    End Sub

    Private Sub Prelogin()
        ' VERSION 15.0.2000, ENCRYPTION = not supported, INSTOPT, MARS off.
        Dim b As Byte() = {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2, 0, 0}
        w.Write(b)
    End Sub

    Private Function Login(p As Byte()) As Boolean
        packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(p, 8)))
        Dim text = Function(at As Integer) Encoding.Unicode.GetString(p, BitConverter.ToUInt16(p, at), BitConverter.ToUInt16(p, at + 2) * 2)
        Dim user = text(40), db = text(68)
        Dim pw(BitConverter.ToUInt16(p, 46) * 2 - 1) As Byte, po = BitConverter.ToUInt16(p, 44)
        For j = 0 To pw.Length - 1
            Dim x = p(po + j) Xor &HA5
            pw(j) = ((x << 4) And &HF0) Or (x >> 4)
        Next
        Try
            Open(user, Encoding.Unicode.GetString(pw), db)
        Catch ex As Exception
            ErrorToken(18456, "Login failed for user '" & user & "'. " & ex.Message, 14)
            Done(&HFD, 2, 0, 0)
            Return False
        End Try
        EnvChange(1, Unicode(database), Unicode("master"))
        EnvChange(7, Collation, {})
        EnvChange(2, Unicode("us_english"), Unicode(""))
        Dim ack As New MemoryStream, a As New BinaryWriter(ack)
        a.Write(New Byte() {1, &H74, 0, 0, 4})
        a.Write(Unicode("Microsoft SQL Server"))
        a.Write(New Byte() {15, 0, 7, &HD0})
        w.Write(CByte(&HAD)) : w.Write(CUShort(ack.Length)) : w.Write(ack.ToArray())
        EnvChange(4, Unicode(packetSize.ToString()), Unicode("4096"))
        Done(&HFD, 0, 0, 0)
        Return True
    End Function

    ''' <summary>Logs in to PostgreSQL as the SQL login; the database becomes the schema searched first.</summary>
    Public Sub Open(user As String, password As String, db As String)
        Dim cs As New Npgsql.NpgsqlConnectionStringBuilder With {
            .Host = "127.0.0.1", .Port = CInt(PgPort), .Database = "sqlserver", .Username = user.ToLowerInvariant(),
            .Password = password, .CommandTimeout = 0, .IncludeErrorDetail = True}
        pg = New Npgsql.NpgsqlConnection(cs.ToString())
        pg.Open()
        database = If(db = "", "master", db)
        Dim schema = """" & database.ToLowerInvariant().Replace("""", """""") & """"
        Try
            Run("CREATE SCHEMA IF NOT EXISTS " & schema)
        Catch ex As Npgsql.PostgresException When ex.SqlState = "23505"
        End Try
        Run("SET search_path TO " & schema & ", mssql; SET datestyle TO ISO, MDY")
    End Sub

    Private Sub Run(sql As String)
        Using cmd As New Npgsql.NpgsqlCommand(sql, pg)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub Rpc(p As Byte())
        Dim r As New Reader(p) With {.Pos = BitConverter.ToInt32(p, 0)}
        Dim nameLen = r.U16(), proc = If(nameLen = &HFFFF, If(r.U16() = 10, "sp_executesql", "?"), r.Text(nameLen))
        r.U16()
        Dim values As New List(Of Object), args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Try
            Do While r.Pos < p.Length
                Dim name = r.Text(r.B())
                ' The parameter status byte is read and ignored, so an OUTPUT parameter never gets
                ' a RETURNVALUE token back, unlike SQL Server, which returns its value.
                r.B()
                Dim v = r.Value()
                values.Add(v)
                If values.Count > 2 Then args(name) = v
            Loop
        Catch ex As TSqlException
            ErrorToken(ex.Number, ex.Message)
            Done(&HFE, 2, 0, 0)
            Return
        End Try

        ' Only sp_executesql is run, whether it is named or given as procedure id 10, and any
        ' other procedure gets error 2812, while SQL Server runs every stored procedure that
        ' exists.
        If Not proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse values.Count = 0 Then
            ErrorToken(2812, "Could not find stored procedure '" & proc & "'.")
            Done(&HFE, 2, 0, 0)
            Return
        End If
        Execute(If(values(0), "").ToString(), args, True)
    End Sub

    ''' <summary>A transaction manager request: BEGIN, COMMIT or ROLLBACK on the PostgreSQL session, answered with
    ''' the ENVCHANGE that carries the transaction's descriptor.</summary>
    Private Sub Transaction(p As Byte())
        ' Every transaction gets the same descriptor 1, and any isolation level or name in a BEGIN
        ' request is ignored, while SQL Server gives each transaction its own descriptor and
        ' applies the requested isolation level.
        Dim descriptor = New Byte() {8}.Concat(BitConverter.GetBytes(1L)).ToArray()
        Select Case BitConverter.ToUInt16(p, BitConverter.ToInt32(p, 0))
            Case 5 : Run("BEGIN") : EnvChange(8, descriptor, {0})
            Case 7 : Run("COMMIT") : EnvChange(9, {0}, descriptor)
            Case 8 : Run("ROLLBACK") : EnvChange(10, {0}, descriptor)
            ' Save points and the other request types get this error, where SQL Server carries
            ' them out.
            Case Else : ErrorToken(50000, "Unsupported transaction request.")
        End Select
        Done(&HFD, 0, 0, 0)
    End Sub

    ' --- statements

    ''' <summary>Runs a batch: each statement gets its DONE (DONEINPROC in an RPC), as SQL Server sends them.</summary>
    Public Sub Execute(sql As String, args As IDictionary(Of String, Object), rpc As Boolean)
        Errors.Clear()
        Dim stmts = TSql.Split(sql)
        Dim tok As Byte = If(rpc, &HFF, &HFD)
        For k = 0 To stmts.Count - 1
            Dim more = If(rpc OrElse k < stmts.Count - 1, 1, 0)
            Try
                Statement(TSql.ToPostgres(stmts(k), args, rowCount), TSql.StatementKind(stmts(k)), tok, more)
            Catch ex As Npgsql.PostgresException
                Fail(Number(ex.SqlState), ex.MessageText & If(ex.Detail Is Nothing, "", " " & ex.Detail), tok, more)
            Catch ex As TSqlException
                Fail(ex.Number, ex.Message, tok, more)
            Catch ex As Exception When Not TypeOf ex Is IOException
                Fail(50000, ex.Message, tok, more)
            End Try
        Next
        If rpc Then
            w.Write(CByte(&H79)) : w.Write(0)
            Done(&HFE, If(Errors.Count > 0, 2, 0), 0, 0)
        ElseIf stmts.Count = 0 Then
            Done(&HFD, 0, 0, 0)
        End If
    End Sub

    Private Sub Statement(text As String, kind As String, tok As Byte, more As Integer)
        If text = "" Then Done(tok, more, 0, 0) : Return
        Dim cols As IList(Of Npgsql.Schema.NpgsqlDbColumn) = Nothing, rows As New List(Of Object()), affected As Integer
        Using cmd As New Npgsql.NpgsqlCommand(text, pg)
            Using rd = cmd.ExecuteReader()
                If rd.FieldCount > 0 Then
                    cols = rd.GetColumnSchema()
                    Do While rd.Read()
                        Dim v(rd.FieldCount - 1) As Object
                        For j = 0 To v.Length - 1
                            v(j) = If(rd.IsDBNull(j), Nothing, rd.GetValue(j))
                        Next
                        rows.Add(v)
                    Loop
                End If
                affected = rd.RecordsAffected
            End Using
        End Using
        If kind = "CREATE" OrElse kind = "ALTER" OrElse kind = "DROP" Then bitsStale = True
        If cols IsNot Nothing Then
            Result(cols, rows)
            rowCount = rows.Count
            Done(tok, more Or &H10, &HC1, rows.Count)
        ElseIf kind = "INSERT" OrElse kind = "UPDATE" OrElse kind = "DELETE" Then
            rowCount = affected
            Done(tok, more Or &H10, If(kind = "INSERT", &HC3, If(kind = "DELETE", &HC4, &HC5)), affected)
        Else
            rowCount = 0
            Done(tok, more, 0, 0)
        End If
    End Sub

    Private Sub Fail(number As Integer, message As String, tok As Byte, more As Integer)
        Errors.Add(message)
        ErrorToken(number, message)
        Done(tok, more Or 2, 0, 0)
        rowCount = 0
    End Sub

    Private Shared Function Number(state As String) As Integer
        Select Case state
            Case "42P01" : Return 208
            Case "42703" : Return 207
            Case "42601" : Return 102
            Case "23505" : Return 2627
            Case "23502" : Return 515
            Case "23503" : Return 547
            Case "22001" : Return 8152
            Case "22P02", "22007", "22008", "22003" : Return 245
            Case "42P07" : Return 2714
            Case "42P06" : Return 1801
            Case "3F000" : Return 3701
            Case "42701" : Return 2705
            Case "42883" : Return 195
            Case "22012" : Return 8134
            Case Else : Return 50000
        End Select
    End Function

    ' --- result sets, typed as SQL Server types them

    Private Sub Result(cols As IList(Of Npgsql.Schema.NpgsqlDbColumn), rows As List(Of Object()))
        Dim n = cols.Count, kinds(n - 1) As Char, scales(n - 1) As Integer
        For j = 0 To n - 1
            Dim c = cols(j), t = c.DataType, jj = j
            If t Is GetType(Short) Then
                kinds(j) = If(IsBit(c.TableOID, c.ColumnAttributeNumber), "B"c, "2"c)
            ElseIf t Is GetType(Integer) Then
                kinds(j) = "4"c
            ElseIf t Is GetType(Long) Then
                ' COUNT and SUM give bigint in PostgreSQL, int in SQL Server.
                kinds(j) = If(rows.All(Function(v) v(jj) Is Nothing OrElse Math.Abs(CLng(v(jj))) <= Integer.MaxValue), "4"c, "8"c)
            ElseIf t Is GetType(Boolean) Then
                kinds(j) = "B"c
            ElseIf t Is GetType(Decimal) Then
                kinds(j) = "D"c
                scales(j) = rows.Select(Function(v) If(v(jj) Is Nothing, 0, (Decimal.GetBits(CDec(v(jj)))(3) >> 16) And &HFF)).DefaultIfEmpty(0).Max()
            ElseIf t Is GetType(Date) Then
                kinds(j) = "T"c
            ElseIf t Is GetType(DateOnly) Then
                kinds(j) = "d"c
            ElseIf t Is GetType(Byte()) Then
                kinds(j) = "X"c
            Else
                kinds(j) = "S"c
            End If
        Next
        w.Write(CByte(&H81)) : w.Write(CUShort(n))
        For j = 0 To n - 1
            ' UserType is always 0 and the flags mark every column nullable, whereas SQL Server
            ' reports each column's real nullability.
            w.Write(0) : w.Write(CUShort(1))
            Select Case kinds(j)
                Case "2"c, "4"c, "8"c : w.Write(New Byte() {&H26, AscW(kinds(j)) - 48})
                Case "B"c : w.Write(New Byte() {&H68, 1})
                ' Precision is always 38 and the scale is the largest found among the rows, where
                ' SQL Server reports the column's declared precision and scale.
                Case "D"c : w.Write(New Byte() {&H6A, 17, 38, scales(j)})
                Case "T"c : w.Write(New Byte() {&H6F, 8})
                Case "d"c : w.Write(CByte(&H28))
                Case "X"c : w.Write(New Byte() {&HA5, &HFF, &HFF})
                ' Every other PostgreSQL type, including char and varchar, is sent as
                ' nvarchar(max), while SQL Server reports the declared type and length.
                Case Else : w.Write(New Byte() {&HE7, &HFF, &HFF}) : w.Write(Collation)
            End Select
            Dim name = If(cols(j).ColumnName = "?column?", "", cols(j).ColumnName)
            w.Write(Unicode(If(name.Length > 128, name.Substring(0, 128), name)))
        Next
        For Each v In rows
            w.Write(CByte(&HD1))
            For j = 0 To n - 1
                WriteValue(kinds(j), scales(j), v(j))
            Next
        Next
    End Sub

    Private Sub WriteValue(kind As Char, scale As Integer, v As Object)
        If v Is Nothing Then
            If kind = "S"c OrElse kind = "X"c Then w.Write(-1L) Else w.Write(CByte(0))
            Return
        End If
        Select Case kind
            Case "2"c : w.Write(CByte(2)) : w.Write(CShort(v))
            Case "4"c : w.Write(CByte(4)) : w.Write(CInt(v))
            Case "8"c : w.Write(CByte(8)) : w.Write(CLng(v))
            Case "B"c : w.Write(CByte(1)) : w.Write(CByte(If(CBool(v), 1, 0)))
            Case "D"c
                Dim d = CDec(v), bits = Decimal.GetBits(d)
                Dim m As New Numerics.BigInteger(New Byte() {}.Concat(BitConverter.GetBytes(bits(0))).Concat(BitConverter.GetBytes(bits(1))).Concat(BitConverter.GetBytes(bits(2))).Concat({CByte(0)}).ToArray())
                m *= Numerics.BigInteger.Pow(10, scale - ((bits(3) >> 16) And &HFF))
                Dim mb(15) As Byte, raw = m.ToByteArray()
                Array.Copy(raw, mb, Math.Min(16, raw.Length))
                w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1))) : w.Write(mb)
            Case "T"c
                Dim d = CDate(v), days = (d.Date - New Date(1900, 1, 1)).Days
                Dim t300 = CLng(Math.Round(d.TimeOfDay.Ticks * 3 / 100000.0))
                If t300 >= 25920000 Then days += 1 : t300 = 0
                w.Write(CByte(8)) : w.Write(days) : w.Write(CInt(t300))
            Case "d"c
                Dim days = CType(v, DateOnly).DayNumber
                w.Write(CByte(3)) : w.Write(CByte(days And &HFF)) : w.Write(CByte((days >> 8) And &HFF)) : w.Write(CByte(days >> 16))
            Case Else
                Dim b = If(kind = "X"c, CType(v, Byte()), Encoding.Unicode.GetBytes(If(TypeOf v Is IFormattable, CType(v, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture), v.ToString())))
                w.Write(CLng(b.Length))
                If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                w.Write(0)
        End Select
    End Sub

    ''' <summary>Whether a result column is a table's bit column (PostgreSQL reports the domain's base type).</summary>
    Private Function IsBit(table As UInteger, attnum As Short?) As Boolean
        If table = 0 OrElse Not attnum.HasValue Then Return False
        SyncLock BitColumns
            If bitsStale Then
                BitColumns.Clear()
                Using cmd As New Npgsql.NpgsqlCommand("SELECT attrelid::bigint, attnum FROM pg_attribute WHERE atttypid = 'mssql.bit'::regtype", pg)
                    Using rd = cmd.ExecuteReader()
                        Do While rd.Read()
                            BitColumns.Add(rd.GetInt64(0) << 16 Or rd.GetInt16(1))
                        Loop
                    End Using
                End Using
                bitsStale = False
            End If
            Return BitColumns.Contains(CLng(table) << 16 Or attnum.Value)
        End SyncLock
    End Function

    ' --- tokens

    Private Shared Function Unicode(s As String) As Byte()
        Return New Byte() {s.Length}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function

    Private Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        w.Write(CByte(&HE3))
        If type = 7 Then newValue = New Byte() {newValue.Length}.Concat(newValue).ToArray() : oldValue = {0}
        w.Write(CUShort(1 + newValue.Length + oldValue.Length))
        w.Write(type) : w.Write(newValue) : w.Write(oldValue)
    End Sub

    Private Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(curCmd)) : w.Write(count)
    End Sub

    Private Sub ErrorToken(number As Integer, message As String, Optional severity As Byte = 16)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        Dim body As New MemoryStream, b As New BinaryWriter(body)
        b.Write(number) : b.Write(CByte(1)) : b.Write(severity)
        b.Write(CUShort(message.Length)) : b.Write(Encoding.Unicode.GetBytes(message))
        ' The server name is fixed, the procedure name is empty and the line number is always 1,
        ' unlike SQL Server, which reports its instance name and the statement's procedure and
        ' line.
        b.Write(Unicode("SQLSERVER-STANDIN")) : b.Write(Unicode("")) : b.Write(1)
        w.Write(CByte(&HAA)) : w.Write(CUShort(body.Length)) : w.Write(body.ToArray())
    End Sub

End Class

''' <summary>Reads RPC parameters: TYPE_INFO and value, for the types SqlClient sends.</summary>
Friend Class Reader
    Private ReadOnly p As Byte()
    Public Pos As Integer

    Public Sub New(p As Byte())
        Me.p = p
    End Sub

    Public Function B() As Byte
        Pos += 1
        Return p(Pos - 1)
    End Function

    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(p, Pos - 2)
    End Function

    Public Function Bytes(n As Integer) As Byte()
        Dim r = p.Skip(Pos).Take(n).ToArray()
        Pos += n
        Return r
    End Function

    Public Function Text(chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(chars * 2))
    End Function

    Private Function Plp() As Byte()
        If BitConverter.ToUInt64(Bytes(8), 0) = ULong.MaxValue Then Return Nothing
        Dim r As New MemoryStream
        Do
            Dim n = BitConverter.ToInt32(Bytes(4), 0)
            If n = 0 Then Return r.ToArray()
            r.Write(Bytes(n), 0, n)
        Loop
    End Function

    Public Function Value() As Object
        Dim t = B()
        Select Case t
            Case &H26, &H68, &H6F
                B()
                Dim n = B()
                If n = 0 Then Return Nothing
                Dim v = Bytes(n)
                Select Case t
                    Case &H26 : Return If(n = 1, CLng(v(0)), If(n = 2, BitConverter.ToInt16(v, 0), If(n = 4, BitConverter.ToInt32(v, 0), BitConverter.ToInt64(v, 0))))
                    Case &H68 : Return v(0) <> 0
                    Case Else : Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(v, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(v, 4) * 10 / 3.0))
                End Select
            Case &H6A, &H6C
                B() : B()
                Dim scale = B(), n = B()
                If n = 0 Then Return Nothing
                Dim sign = B(), m(11) As Byte
                Array.Copy(Bytes(n - 1), m, Math.Min(12, n - 1))
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), sign = 0, scale)
            Case &HA7, &HE7
                Dim max = U16()
                Bytes(5)
                Dim v As Byte()
                If max = &HFFFF Then
                    v = Plp()
                Else
                    Dim n = U16()
                    v = If(n = &HFFFF, Nothing, Bytes(n))
                End If
                If v Is Nothing Then Return Nothing
                Return If(t = &HE7, Encoding.Unicode, Encoding.GetEncoding(1252)).GetString(v)
            Case &HF1
                If B() = 1 Then Text(B()) : Text(B()) : Text(U16())
                Dim v = Plp()
                Return If(v Is Nothing, Nothing, Encoding.Unicode.GetString(v).TrimStart(ChrW(&HFEFF)))
            Case Else
                ' Parameter types not listed here, such as varbinary, uniqueidentifier or
                ' datetime2, fail with this error, while SQL Server accepts them.
                Throw New TSqlException(8016, "Parameter of TDS type 0x" & Hex(t) & " is not supported here.")
        End Select
    End Function
End Class
