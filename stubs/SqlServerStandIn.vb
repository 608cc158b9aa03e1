' Stand-in for SQL Server (not the real server; no engine runs the database's own statements).
' A TDS listener on the loopback at SQL Server's port: it answers PRELOGIN without encryption, lets an
' integrated-security LOGIN7 in at once, and takes SQL batches and sp_executesql RPC calls.
' It keeps the server's catalog for real in STATE_DIR/catalog.txt, one "NAME<TAB>DATA_FILE<TAB>LOG_FILE"
' line a database: CREATE DATABASE writes the files at the FILENAME paths given, FOR ATTACH takes
' existing files, sp_detach_db forgets a database and keeps its files, DROP DATABASE forgets it and
' deletes them. It answers the server-level questions from that catalog (sysdatabases, sys.databases,
' SERVERPROPERTY('ProductVersion'), IS_SRVROLEMEMBER, sys.dm_tran_locks) and takes USE, ALTER DATABASE
' and KILL. Every other statement is appended, with its parameter values, to the journal of the
' current database (its log file; master's is STATE_DIR/master.journal) and answered done, no rows.

Module SqlServerStandIn
    Const ProductVersion As String = "15.0.2000.5"
    Private stateDir As String
    Private ReadOnly catalogLock As New Object

    Private Class Session
        Public Stream As NetworkStream
        Public Database As String = "master"
        Public PacketId As Byte
    End Class

    ''' <summary>A result set: column names, whether each is an int (else nvarchar), and the rows.</summary>
    Private Class Result
        Public Columns As String()
        Public IsInt As Boolean()
        Public Rows As New List(Of Object())
    End Class

    ''' <summary>A refusal with SQL Server's error number.</summary>
    Private Class SqlError
        Inherits Exception
        Public ReadOnly Number As Integer
        Public Sub New(number As Integer, message As String)
            MyBase.New(message)
            Me.Number = number
        End Sub
    End Class

    Sub Serve(dir As String, port As Integer)
        stateDir = Path.GetFullPath(dir)
        Directory.CreateDirectory(stateDir)
        For Each address In {IPAddress.Loopback, IPAddress.IPv6Loopback}
            Dim listener As New TcpListener(address, port)
            Try
                listener.Start()
            Catch ex As SocketException
                Continue For ' no IPv6 loopback here
            End Try
            Dim acceptor As New Thread(Sub()
                                           Do
                                               Dim client As TcpClient = listener.AcceptTcpClient()
                                               Dim worker As New Thread(Sub() Talk(client)) With {.IsBackground = True}
                                               worker.Start()
                                           Loop
                                       End Sub)
            acceptor.Start()
        Next
        Console.WriteLine($"SQL Server stand-in on the loopback, port {port}, catalog in {stateDir}")
    End Sub

    Private Sub Talk(client As TcpClient)
        Dim s As New Session With {.Stream = client.GetStream()}
        Using client
            Try
                Do
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(s.Stream, type)
                    If message Is Nothing Then Exit Do
                    Dim tokens As New BinaryWriter(New MemoryStream())
                    Select Case type
                        Case &H12 ' PRELOGIN: version 15.0.2000, encryption not supported, no MARS
                            tokens.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                                     15, 0, 7, &HD0, 0, 0, 2, 0, 0})
                        Case &H10
                            If Not Login(s, message, tokens) Then
                                Send(s, tokens)
                                Exit Do
                            End If
                        Case &H1 ' SQL batch: UCS-2 text after ALL_HEADERS
                            Dim skip As Integer = BitConverter.ToInt32(message, 0)
                            Execute(s, Encoding.Unicode.GetString(message, skip, message.Length - skip), New Dictionary(Of String, Object), tokens, False)
                        Case &H3
                            Try
                                Rpc(s, message, tokens)
                            Catch ex As SqlError
                                WriteError(tokens, ex.Number, ex.Message)
                                WriteDone(tokens, &HFE, 2, 0)
                            End Try
                        Case &H6 ' attention
                            WriteDone(tokens, &HFD, &H20, 0)
                        Case Else
                            WriteError(tokens, 40000, $"The SQL Server stand-in does not take TDS messages of type {type}.")
                            WriteDone(tokens, &HFD, 2, 0)
                    End Select
                    Send(s, tokens)
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Private Function Login(s As Session, message As Byte(), tokens As BinaryWriter) As Boolean
        Dim offset As Integer = BitConverter.ToUInt16(message, 68)
        Dim length As Integer = BitConverter.ToUInt16(message, 70)
        Dim database As String = If(length = 0, "master", Encoding.Unicode.GetString(message, offset, length * 2))
        Dim packetSize As String = BitConverter.ToInt32(message, 8).ToString()
        If Not database.Equals("master", StringComparison.OrdinalIgnoreCase) Then
            Dim known As String() = FindDatabase(database)
            If known Is Nothing Then
                WriteError(tokens, 4060, $"Cannot open database ""{database}"" requested by the login. The login failed.", 11)
                WriteDone(tokens, &HFD, 2, 0)
                Return False
            End If
            database = known(0)
        End If
        s.Database = database
        WriteEnvChange(tokens, 1, database, "master")
        tokens.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0}) ' collation SQL_Latin1_General_CP1_CI_AS
        WriteEnvChange(tokens, 4, packetSize, packetSize)
        Dim name As Byte() = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        tokens.Write(CByte(&HAD))
        tokens.Write(CShort(10 + name.Length))
        tokens.Write(New Byte() {1, &H74, 0, 0, 4, CByte(name.Length \ 2)})
        tokens.Write(name)
        tokens.Write(New Byte() {15, 0, 7, &HD0})
        WriteDone(tokens, &HFD, 0, 0)
        Return True
    End Function

    ''' <summary>An RPC call: sp_executesql runs its statement with the decoded parameter values.</summary>
    Private Sub Rpc(s As Session, message As Byte(), tokens As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(r.ReadInt32() - 4)
        Dim nameLength As Integer = r.ReadUInt16()
        Dim procedure As String = If(nameLength = &HFFFF, If(r.ReadUInt16() = 10, "sp_executesql", "?"), Encoding.Unicode.GetString(r.ReadBytes(nameLength * 2)))
        r.ReadUInt16() ' option flags
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte() ' status flags
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        End While
        ' Only sp_executesql is run, whether called by name or by procedure ID 10. SQL Server
        ' would run any other procedure called by RPC.
        If Not procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse values.Count = 0 Then
            WriteError(tokens, 2812, $"Could not find stored procedure '{procedure}'.")
            WriteDone(tokens, &HFE, 2, 0)
            Return
        End If
        Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' The first two values are taken as the statement and its parameter declarations. The
        ' declarations are never checked, so undeclared or mistyped parameters pass where SQL
        ' Server refuses them.
        For Each p In values.Skip(2)
            parameters(p.Key) = p.Value
        Next
        Execute(s, CStr(values(0).Value), parameters, tokens, True)
    End Sub

    ''' <summary>Reads one parameter's TYPE_INFO and value; DBNull for NULL.</summary>
    Private Function ReadValue(r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D ' INTN, BITN, FLTN
                r.ReadByte()
                Dim size As Integer = r.ReadByte()
                Dim bytes As Byte() = r.ReadBytes(size)
                Select Case If(type = &H6D, -size, size)
                    Case 0 : Return DBNull.Value
                    Case 1 : Return If(type = &H68, CObj(bytes(0) <> 0), CObj(bytes(0)))
                    Case 2 : Return BitConverter.ToInt16(bytes, 0)
                    Case 4 : Return BitConverter.ToInt32(bytes, 0)
                    Case 8 : Return BitConverter.ToInt64(bytes, 0)
                    Case -4 : Return BitConverter.ToSingle(bytes, 0)
                    Case Else : Return BitConverter.ToDouble(bytes, 0)
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.ReadByte()
                r.ReadByte()
                Dim scale As Byte = r.ReadByte()
                Dim size As Integer = r.ReadByte()
                If size = 0 Then Return DBNull.Value
                Dim positive As Boolean = r.ReadByte() = 1
                Dim digits As Byte() = r.ReadBytes(size - 1)
                Dim value As Decimal = 0
                For i As Integer = digits.Length - 1 To 0 Step -1
                    value = value * 256 + digits(i)
                Next
                value /= CDec(Math.Pow(10, scale))
                Return If(positive, value, -value)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR, NCHAR, VARCHAR, CHAR, VARBINARY, BINARY
                Dim maxLength As Integer = r.ReadUInt16()
                If type <> &HA5 AndAlso type <> &HAD Then r.ReadBytes(5) ' collation
                Dim bytes As Byte()
                If maxLength = &HFFFF Then ' PLP: total length, then chunks until a zero-length one
                    If r.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                    Dim all As New MemoryStream()
                    Dim chunk As Integer = r.ReadInt32()
                    While chunk > 0
                        all.Write(r.ReadBytes(chunk), 0, chunk)
                        chunk = r.ReadInt32()
                    End While
                    bytes = all.ToArray()
                Else
                    Dim size As Integer = r.ReadUInt16()
                    If size = &HFFFF Then Return DBNull.Value
                    bytes = r.ReadBytes(size)
                End If
                Select Case type
                    Case &HE7, &HEF : Return Encoding.Unicode.GetString(bytes)
                    Case &HA7, &HAF : Return Encoding.Default.GetString(bytes)
                    Case Else : Return bytes
                End Select
            Case Else
                ' Types such as datetime, money or uniqueidentifier are refused here, while SQL
                ' Server takes them.
                Throw New SqlError(8016, $"The SQL Server stand-in does not decode parameters of TDS type 0x{type:X2}.")
        End Select
    End Function

    ''' <summary>Runs a batch statement by statement; the first refusal ends the batch.</summary>
    Private Sub Execute(s As Session, sql As String, parameters As Dictionary(Of String, Object), tokens As BinaryWriter, inProcedure As Boolean)
        Dim doneToken As Byte = If(inProcedure, CByte(&HFF), CByte(&HFD))
        Dim failed As Boolean = False
        For Each statement As String In SplitStatements(sql)
            Try
                Dim result As Result = Run(s, statement, parameters, tokens)
                If result Is Nothing Then
                    WriteDone(tokens, doneToken, 1, 0)
                Else
                    WriteResult(tokens, result)
                    WriteDone(tokens, doneToken, &H11, result.Rows.Count)
                End If
            Catch ex As SqlError
                WriteError(tokens, ex.Number, ex.Message)
                WriteDone(tokens, doneToken, 3, 0)
                failed = True
                Exit For
            End Try
        Next
        If inProcedure Then
            tokens.Write(CByte(&H79))
            tokens.Write(If(failed, 1, 0))
        End If
        WriteDone(tokens, If(inProcedure, CByte(&HFE), CByte(&HFD)), If(failed, 2, 0), 0)
    End Sub

    Private Function Run(s As Session, statement As String, parameters As Dictionary(Of String, Object), tokens As BinaryWriter) As Result
        Const Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        Dim m As Match = Regex.Match(statement, "^USE\s+\[?(\w+)\]?$", Opt)
        If m.Success Then
            Dim database As String = m.Groups(1).Value
            If Not database.Equals("master", StringComparison.OrdinalIgnoreCase) Then
                Dim known As String() = FindDatabase(database)
                If known Is Nothing Then Throw New SqlError(911, $"Database '{database}' does not exist. Make sure that the name is entered correctly.")
                database = known(0)
            End If
            WriteEnvChange(tokens, 1, database, s.Database)
            ' The change lasts for the session even inside sp_executesql. SQL Server restores the
            ' caller's database when such a call ends.
            s.Database = database
            Return Nothing
        End If
        m = Regex.Match(statement, "^CREATE\s+DATABASE\s+\[?(\w+)\]?(.*?)(\s+FOR\s+ATTACH)?$", Opt)
        If m.Success Then
            CreateDatabase(m.Groups(1).Value, Regex.Matches(m.Groups(2).Value, "FILENAME\s*=\s*'([^']*)'", Opt).Cast(Of Match).Select(Function(f) f.Groups(1).Value).ToArray(), m.Groups(3).Success)
            Return Nothing
        End If
        m = Regex.Match(statement, "^(?:EXEC(?:UTE)?\s+)?(?:master\.dbo\.)?sp_detach_db\s+(?:@dbname\s*=\s*)?(?:'([^']*)'|\[?(@?\w+)\]?)", Opt)
        If m.Success Then
            Dim name As String = If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value)
            If name.StartsWith("@") Then name = CStr(parameters(name))
            ' Neither detach nor DROP DATABASE checks whether a session is using the database. SQL
            ' Server refuses both for a database in use.
            If Not ForgetDatabase(name, False) Then Throw New SqlError(15010, $"The database '{name}' does not exist. Supply a valid database name. To see available databases, use sys.databases.")
            Return Nothing
        End If
        m = Regex.Match(statement, "^DROP\s+DATABASE\s+(IF\s+EXISTS\s+)?\[?(\w+)\]?$", Opt)
        If m.Success Then
            If Not ForgetDatabase(m.Groups(2).Value, True) AndAlso Not m.Groups(1).Success Then
                Throw New SqlError(3701, $"Cannot drop the database '{m.Groups(2).Value}', because it does not exist or you do not have permission.")
            End If
            Return Nothing
        End If
        m = Regex.Match(statement, "^ALTER\s+DATABASE\s+\[?(\w+)\]?\s", Opt)
        If m.Success Then
            ' Only the database's existence is checked; everything after its name is ignored, so
            ' options such as SINGLE_USER have no effect.
            If FindDatabase(m.Groups(1).Value) Is Nothing Then Throw New SqlError(5011, $"User does not have permission to alter database '{m.Groups(1).Value}', the database does not exist, or the database is not in a state that allows access checks.")
            Return Nothing
        End If
        ' KILL ends no session here. SQL Server ends it, and refuses a number that is not an
        ' active session.
        If Regex.IsMatch(statement, "^KILL\s+\d+$", Opt) Then Return Nothing
        If Regex.IsMatch(statement, "^SELECT\s+SERVERPROPERTY\s*\(\s*'ProductVersion'\s*\)$", Opt) Then
            Return Table({""}, {False}, {ProductVersion})
        End If
        If Regex.IsMatch(statement, "^SELECT\s+IS_SRVROLEMEMBER\s*\(\s*'\w+'\s*\)$", Opt) Then
            ' Any role name answers 1. SQL Server answers whether the login is a member, and NULL
            ' for an unknown role.
            Return Table({""}, {True}, {1})
        End If
        m = Regex.Match(statement, "^SELECT\s+(.+?)\s+FROM\s+(?:master\.dbo\.sysdatabases|sys\.databases)\s+WHERE\s+name\s*=\s*(?:'([^']*)'|(@\w+))$", Opt)
        If m.Success Then
            Dim database As String() = FindDatabase(If(m.Groups(2).Success, m.Groups(2).Value, CStr(parameters(m.Groups(3).Value))))
            If Regex.IsMatch(m.Groups(1).Value, "^COUNT\s*\(", Opt) Then Return Table({""}, {True}, {If(database Is Nothing, 0, 1)})
            ' Any select list other than COUNT(...) gets the name and filename columns, whatever
            ' it asked for. In SQL Server, sys.databases has no filename column, so such a query
            ' would fail there.
            Dim found As Result = Table({"name", "filename"}, {False, False})
            If database IsNot Nothing Then found.Rows.Add({database(0), database(1)})
            Return found
        End If
        If Regex.IsMatch(statement, "\bFROM\s+sys\.dm_tran_locks\b", Opt) Then
            ' Any query reading sys.dm_tran_locks gets these two columns and no rows, whatever its
            ' select list, joins or filter.
            Return Table({"name", "request_session_id"}, {False, True}) ' no locks
        End If
        Journal(s.Database, statement, parameters)
        Return Nothing
    End Function

    Private Function Table(columns As String(), isInt As Boolean(), ParamArray row As Object()) As Result
        Dim result As New Result With {.Columns = columns, .IsInt = isInt}
        If row.Length > 0 Then result.Rows.Add(row)
        Return result
    End Function

#Region "Catalog"
    Private Function ReadCatalog() As List(Of String())
        Dim file As String = Path.Combine(stateDir, "catalog.txt")
        Return If(IO.File.Exists(file), IO.File.ReadAllLines(file), {}).Select(Function(l) l.Split(ControlChars.Tab)).ToList()
    End Function

    Private Sub WriteCatalog(catalog As List(Of String()))
        File.WriteAllLines(Path.Combine(stateDir, "catalog.txt"), catalog.Select(Function(d) String.Join(ControlChars.Tab, d)))
    End Sub

    Private Function FindDatabase(name As String) As String()
        SyncLock catalogLock
            Return ReadCatalog().FirstOrDefault(Function(d) d(0).Equals(name, StringComparison.OrdinalIgnoreCase))
        End SyncLock
    End Function

    Private Sub CreateDatabase(name As String, files As String(), attach As Boolean)
        ' SQL Server creates default files when no FILENAME is given. Here both are required.
        If files.Length < 2 Then Throw New SqlError(1802, "The SQL Server stand-in needs a FILENAME for the data file and one for the log file.")
        SyncLock catalogLock
            Dim catalog As List(Of String()) = ReadCatalog()
            ' Only master counts as built in here, so tempdb, model or msdb can be created, unlike
            ' in SQL Server, where they always exist.
            If name.Equals("master", StringComparison.OrdinalIgnoreCase) OrElse catalog.Any(Function(d) d(0).Equals(name, StringComparison.OrdinalIgnoreCase)) Then
                Throw New SqlError(1801, $"Database '{name}' already exists. Choose a different database name.")
            End If
            For Each file As String In files.Take(2)
                ' Attaching checks only that both files exist and never reads them, so any file is
                ' accepted. SQL Server checks that they are database files.
                If attach AndAlso Not IO.File.Exists(file) Then
                    Throw New SqlError(5120, $"Unable to open the physical file ""{file}"". Operating system error 2: ""2(The system cannot find the file specified.)"".")
                ElseIf Not attach AndAlso IO.File.Exists(file) Then
                    Throw New SqlError(5170, $"Cannot create file '{file}' because it already exists. Change the file path or the file name, and retry the operation.")
                End If
            Next
            If Not attach Then
                File.WriteAllText(files(0), $"-- SQL Server stand-in data file of database {name}, created {DateTime.Now:s}{vbLf}")
                File.WriteAllText(files(1), $"-- SQL Server stand-in journal of database {name}{vbLf}")
            End If
            catalog.Add({name, files(0), files(1)})
            WriteCatalog(catalog)
        End SyncLock
    End Sub

    ''' <summary>Takes a database out of the catalog, deleting its files when asked; False if there is none.</summary>
    Private Function ForgetDatabase(name As String, deleteFiles As Boolean) As Boolean
        SyncLock catalogLock
            Dim catalog As List(Of String()) = ReadCatalog()
            Dim database As String() = catalog.FirstOrDefault(Function(d) d(0).Equals(name, StringComparison.OrdinalIgnoreCase))
            If database Is Nothing Then Return False
            catalog.Remove(database)
            WriteCatalog(catalog)
            If deleteFiles Then
                File.Delete(database(1))
                File.Delete(database(2))
            End If
            Return True
        End SyncLock
    End Function

    Private Sub Journal(database As String, statement As String, parameters As Dictionary(Of String, Object))
        SyncLock catalogLock
            Dim known As String() = FindDatabase(database)
            Dim entry As New StringBuilder(statement & vbLf)
            For Each p In parameters
                entry.Append($"-- {p.Key} = {If(IsDBNull(p.Value), "NULL", p.Value)}{vbLf}")
            Next
            entry.Append("GO" & vbLf)
            File.AppendAllText(If(known Is Nothing, Path.Combine(stateDir, "master.journal"), known(2)), entry.ToString())
        End SyncLock
    End Sub
#End Region

#Region "TDS"
    ''' <summary>Splits a batch at the semicolons outside quotes, brackets and comments.</summary>
    Private Function SplitStatements(sql As String) As List(Of String)
        ' Statements not separated by semicolons reach Run as one text. SQL Server parses the
        ' whole batch and needs no separator.
        Dim statements As New List(Of String)
        Dim current As New StringBuilder()
        Dim closer As Char = Nothing
        Dim i As Integer = 0
        While i < sql.Length
            Dim c As Char = sql(i)
            If closer <> Nothing Then
                If c = closer Then closer = Nothing
            ElseIf c = "'"c OrElse c = """"c Then
                closer = c
            ElseIf c = "["c Then
                closer = "]"c
            ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                closer = vbLf(0)
            ElseIf c = ";"c Then
                statements.Add(current.ToString())
                current.Clear()
                i += 1
                Continue While
            End If
            current.Append(c)
            i += 1
        End While
        statements.Add(current.ToString())
        Return statements.Select(Function(t) t.Trim()).Where(Function(t) t <> "").ToList()
    End Function

    ''' <summary>Reads one client message, joining its packets; Nothing when the client has gone.</summary>
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Do
            Dim header As Byte() = ReadExactly(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim body As Byte() = ReadExactly(stream, (header(2) * 256 + header(3)) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim read As Integer = 0
        While read < count
            Dim n As Integer = stream.Read(buffer, read, count - read)
            If n = 0 Then Return Nothing
            read += n
        End While
        Return buffer
    End Function

    ''' <summary>Sends the tokens as a tabular result, in packets of at most 4096 bytes.</summary>
    Private Sub Send(s As Session, tokens As BinaryWriter)
        Dim data As Byte() = CType(tokens.BaseStream, MemoryStream).ToArray()
        Dim offset As Integer = 0
        Do
            ' The client's requested packet size is echoed at login, but replies are still cut at
            ' 4096 bytes a packet. SQL Server uses the agreed size.
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            s.PacketId = CByte((s.PacketId + 1) Mod 256)
            Dim header As Byte() = {4, If(last, CByte(1), CByte(0)), CByte((size + 8) \ 256), CByte((size + 8) Mod 256), 0, 0, s.PacketId, 0}
            s.Stream.Write(header, 0, 8)
            s.Stream.Write(data, offset, size)
            offset += size
            If last Then Exit Do
        Loop
        s.Stream.Flush()
    End Sub

    Private Sub WriteBVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub WriteEnvChange(w As BinaryWriter, type As Byte, newValue As String, oldValue As String)
        w.Write(CByte(&HE3))
        w.Write(CShort(3 + 2 * (newValue.Length + oldValue.Length)))
        w.Write(type)
        WriteBVarChar(w, newValue)
        WriteBVarChar(w, oldValue)
    End Sub

    Private Sub WriteDone(w As BinaryWriter, token As Byte, status As Short, count As Long)
        w.Write(token)
        w.Write(status)
        w.Write(CShort(0))
        w.Write(count)
    End Sub

    Private Sub WriteError(w As BinaryWriter, number As Integer, message As String, Optional severity As Byte = 16)
        Const Server As String = "localhost"
        w.Write(CByte(&HAA))
        w.Write(CShort(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * Server.Length + 1 + 4))
        w.Write(number)
        w.Write(CByte(1))
        w.Write(severity)
        w.Write(CShort(message.Length))
        w.Write(Encoding.Unicode.GetBytes(message))
        WriteBVarChar(w, Server)
        WriteBVarChar(w, "")
        w.Write(0)
    End Sub

    ''' <summary>COLMETADATA and one ROW a row: INTN or NVARCHAR(4000) columns, all nullable.</summary>
    Private Sub WriteResult(w As BinaryWriter, result As Result)
        w.Write(CByte(&H81))
        w.Write(CShort(result.Columns.Length))
        For i As Integer = 0 To result.Columns.Length - 1
            w.Write(0) ' user type
            w.Write(CShort(1)) ' nullable
            If result.IsInt(i) Then
                w.Write(New Byte() {&H26, 4})
            Else
                w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            End If
            WriteBVarChar(w, result.Columns(i))
        Next
        For Each row As Object() In result.Rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To row.Length - 1
                If result.IsInt(i) Then
                    w.Write(CByte(4))
                    w.Write(CInt(row(i)))
                Else
                    Dim text As Byte() = Encoding.Unicode.GetBytes(CStr(row(i)))
                    w.Write(CShort(text.Length))
                    w.Write(text)
                End If
            Next
        Next
    End Sub
#End Region
End Module
