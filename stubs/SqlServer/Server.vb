'Stand-in for Microsoft SQL Server, which can't run here: answers the part of TDS that
'System.Data.SqlClient uses (PRELOGIN, LOGIN7, SQL batches) on 127.0.0.1 and runs every batch
'on one SQLite database that all connections share, after rewriting isnull() and select top n.
'Usage: mono SqlServer.exe [port, 1433 if none] [SQL script files to run at start, in order]
Public Module Server
    Private db As SqliteConnection
    Private ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Private ReadOnly SelectTop As New Regex("\bselect\s+top\s+(\d+)\s+", RegexOptions.IgnoreCase)

    Sub Main(args As String())
        Start(args)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    'Opens the database, runs the scripts and listens; returns once the port is open
    Public Sub Start(args As String())
        Dim port = 1433
        ' The database lives only in memory, so whatever the start scripts load and the batches
        ' change is lost when the process ends, unlike SQL Server, which keeps its data on disk.
        db = New SqliteConnection("Data Source=:memory:")
        db.Open()
        For Each arg In args
            If IsNumeric(arg) Then
                port = CInt(arg)
            Else
                Using cmd As New SqliteCommand(File.ReadAllText(arg), db)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & port)
        Dim accept As New Thread(Sub()
                                     Do
                                         Dim client = listener.AcceptTcpClient()
                                         Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                                         worker.Start()
                                     Loop
                                 End Sub) With {.IsBackground = True}
        accept.Start()
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim s = client.GetStream()
            Try
                Do
                    Dim msg As New MemoryStream, header As Byte()
                    Do
                        header = ReadFull(s, 8)
                        If header Is Nothing Then Exit Sub
                        Dim body = ReadFull(s, header(2) * 256 + header(3) - 8)
                        msg.Write(body, 0, body.Length)
                    Loop Until (header(1) And 1) = 1
                    Dim m = msg.ToArray()
                    Select Case header(0)
                        Case &H12 'PRELOGIN: VERSION, ENCRYPTION not supported, INSTOPT, MARS
                            Send(s, New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 14, 0, 0, 0, 0, 0, 2, 0, 0})
                        Case &H10 'LOGIN7
                            ' The LOGIN7 message is never read, so any user name and password get
                            ' the login acknowledgement, whereas SQL Server rejects wrong
                            ' credentials.
                            Send(s, LoginReply())
                        Case &H1 'SQL batch: ALL_HEADERS, then the SQL in UTF-16LE
                            Dim skip = BitConverter.ToInt32(m, 0)
                            Send(s, RunBatch(Encoding.Unicode.GetString(m, skip, m.Length - skip)))
                        Case Else
                            Send(s, ErrorReply("Request type " & header(0) & " is not served"))
                    End Select
                Loop
            Catch ex As Exception 'the client went away
            End Try
        End Using
    End Sub

    Private Function ReadFull(s As Stream, count As Integer) As Byte()
        Dim buf(count - 1) As Byte, got = 0
        While got < count
            Dim n = s.Read(buf, got, count - got)
            If n <= 0 Then Return Nothing
            got += n
        End While
        Return buf
    End Function

    'Replies go out as packets of type 4 of at most 4096 bytes, the last with status 1
    Private Sub Send(s As Stream, data As Byte())
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(4088, data.Length - pos), size = n + 8
            Dim header As Byte() = {4, If(pos + n = data.Length, 1, 0), size >> 8, size And 255, 0, 0, id And 255, 0}
            s.Write(header, 0, 8)
            s.Write(data, pos, n)
            pos += n
            id += 1
        Loop While pos < data.Length
    End Sub

    Private Function LoginReply() As Byte()
        Dim ms As New MemoryStream, w As New BinaryWriter(ms), name = "SQL Server stand-in"
        w.Write(CByte(&HE3)) : w.Write(CShort(8)) : w.Write(CByte(7)) 'ENVCHANGE: collation
        w.Write(CByte(5)) : w.Write(Collation) : w.Write(CByte(0))
        w.Write(CByte(&HAD)) : w.Write(CShort(10 + name.Length * 2)) : w.Write(CByte(1)) 'LOGINACK
        w.Write(New Byte() {&H74, 0, 0, 4}) : BVarchar(w, name) : w.Write(New Byte() {14, 0, 0, 0})
        Done(w, 0, 0, 0)
        Return ms.ToArray()
    End Function

    Private Function ErrorReply(message As String) As Byte()
        Dim ms As New MemoryStream, w As New BinaryWriter(ms)
        w.Write(CByte(&HAA)) : w.Write(CShort(14 + message.Length * 2))
        ' Every failure goes out as error number 50000, state 1, severity 16, unlike SQL Server,
        ' which sends the number and severity of the actual error.
        w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CShort(message.Length)) : w.Write(Encoding.Unicode.GetBytes(message))
        BVarchar(w, "") : BVarchar(w, "") : w.Write(1)
        Done(w, 2, 0, 0)
        Return ms.ToArray()
    End Function

    Private Sub BVarchar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length)) : w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub Done(w As BinaryWriter, status As Integer, command As Integer, count As Long)
        w.Write(CByte(&HFD)) : w.Write(CShort(status)) : w.Write(CShort(command)) : w.Write(count)
    End Sub

    Private Function RunBatch(sql As String) As Byte()
        Dim ms As New MemoryStream, w As New BinaryWriter(ms)
        SyncLock db
            Try
                ' The batch runs as SQLite SQL, so T-SQL other than isnull and select top that
                ' SQLite does not accept comes back as an error here, where SQL Server would run
                ' it.
                Using cmd As New SqliteCommand(Rewrite(sql), db), rd = cmd.ExecuteReader()
                    Do
                        If rd.FieldCount > 0 Then WriteRows(w, rd)
                    Loop While rd.NextResult()
                    Done(w, If(rd.RecordsAffected > 0, &H10, 0), 0, Math.Max(rd.RecordsAffected, 0))
                End Using
            Catch ex As Exception
                Return ErrorReply(ex.Message)
            End Try
        End SyncLock
        Return ms.ToArray()
    End Function

    'COLMETADATA, a ROW each, DONE; a column's type comes from all its values:
    'only integers INTN, integers and reals FLTN, else NVARCHAR
    Private Sub WriteRows(w As BinaryWriter, rd As SqliteDataReader)
        Dim n = rd.FieldCount, rows As New List(Of Object())
        While rd.Read()
            Dim values(n - 1) As Object
            rd.GetValues(values)
            rows.Add(values)
        End While
        Dim kind(n - 1) As Byte
        w.Write(CByte(&H81)) : w.Write(CShort(n))
        For c = 0 To n - 1
            Dim col = c
            ' Declared column types play no part, so a column whose values are all whole numbers
            ' reaches the client as bigint, and an empty or all-null column as nvarchar, where SQL
            ' Server reports the declared type.
            Dim codes = rows.Where(Function(r) Not IsDBNull(r(col))).Select(Function(r) Type.GetTypeCode(r(col).GetType())).ToList()
            kind(c) = &HE7
            If codes.Count > 0 AndAlso codes.All(Function(t) t >= TypeCode.SByte AndAlso t <= TypeCode.Decimal) Then
                kind(c) = If(codes.All(Function(t) t <= TypeCode.UInt64), &H26, &H6D)
            End If
            w.Write(0) : w.Write(CShort(1)) : w.Write(kind(c))
            If kind(c) = &HE7 Then
                w.Write(CShort(8000)) : w.Write(Collation)
            Else
                w.Write(CByte(8))
            End If
            BVarchar(w, rd.GetName(c))
        Next
        For Each r In rows
            w.Write(CByte(&HD1))
            For c = 0 To n - 1
                If IsDBNull(r(c)) Then
                    If kind(c) = &HE7 Then w.Write(&HFFFFUS) Else w.Write(CByte(0))
                ElseIf kind(c) = &HE7 Then
                    Dim text = Encoding.Unicode.GetBytes(Convert.ToString(r(c), CultureInfo.InvariantCulture))
                    w.Write(CUShort(text.Length)) : w.Write(text)
                ElseIf kind(c) = &H26 Then
                    w.Write(CByte(8)) : w.Write(Convert.ToInt64(r(c)))
                Else
                    w.Write(CByte(8)) : w.Write(Convert.ToDouble(r(c)))
                End If
            Next
        Next
        Done(w, &H11, &HC1, rows.Count)
    End Sub

    'isnull(a,b) becomes ifnull(a,b); select top n ... becomes select ... limit n, the limit placed
    'where that select ends: at the parenthesis that closes it, at ";" or at the end of the batch
    Public Function Rewrite(sql As String) As String
        sql = Regex.Replace(sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
        Dim m = SelectTop.Match(sql)
        While m.Success
            Dim i = m.Index + m.Length, depth = 0, quoted = False
            Do While i < sql.Length
                If sql(i) = "'"c Then quoted = Not quoted
                If Not quoted AndAlso sql(i) = "("c Then depth += 1
                If Not quoted AndAlso sql(i) = ")"c Then depth -= 1
                If depth < 0 OrElse (depth = 0 AndAlso Not quoted AndAlso sql(i) = ";"c) Then Exit Do
                i += 1
            Loop
            sql = sql.Substring(0, m.Index) & "select " & sql.Substring(m.Index + m.Length, i - m.Index - m.Length) &
                " limit " & m.Groups(1).Value & sql.Substring(i)
            m = SelectTop.Match(sql)
        End While
        Return sql
    End Function
End Module
