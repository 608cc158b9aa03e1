' Finds or creates a SQL Server LocalDB instance by running the SqlLocalDb command-line tool and
' parsing its text output, then builds connection strings and runs queries through SqlClient.
' RunProcess is the only route to the tool. GetDbDSN lists the instances, asks each one for its
' name and version, and falls back to CreateDBInstance when none qualifies or the automatic
' instance is missing. The query helpers come in pairs: one overload takes a connection and opens
' it if it is closed, and the other creates and disposes its own connection from
' GetDBConnectionString. TestConnection and KillDBLocks instead use the master-catalog string from
' GetBaseConnectionString.
Imports System.Data.SqlClient

Module vb_SqlFunctions

    Public namedPipe As String

    ''' <summary>
    ''' Returns each line the process writes to standard output. The call blocks until that stream
    ''' ends, so a tool that keeps its output open would hang here. With admin the start info
    ''' carries the runas verb; otherwise it asks for no window.
    ''' </summary>
    Private Function RunProcess(filename As String, arguments As String, Optional admin As Boolean = False) As List(Of String)
        Dim results As New List(Of String)
        Using process As New Process()
            Dim processStartInfo As New ProcessStartInfo(filename, arguments)
            processStartInfo.UseShellExecute = False
            processStartInfo.WindowStyle = ProcessWindowStyle.Hidden
            processStartInfo.RedirectStandardOutput = True
            If admin Then
                processStartInfo.Verb = "runas"
            Else
                processStartInfo.CreateNoWindow = True
            End If
            process.StartInfo = processStartInfo
            process.Start()
            Using reader As System.IO.StreamReader = process.StandardOutput
                While Not reader.EndOfStream
                    results.Add(reader.ReadLine())
                End While
            End Using
        End Using
        Return results
    End Function

    ''' <summary>
    ''' Running "i" with no name lists one instance name per line. Each name is then queried again
    ''' with "i name", whose output has "Name:" and "Version:" lines. The result is "(LocalDB)\"
    ''' followed by the name of the instance whose version last won the comparison.
    ''' </summary>
    Public Function GetDbDSN(ByVal installDir As String) As String
        Dim results As List(Of String) = RunProcess(installDir & "\SqlLocalDb", "i")
        Dim highestInstance As String = Nothing
        ' Starting value for the version comparison; highestInstance stays Nothing unless some
        ' instance's version passes UpdateRequired against this value.
        Dim highestVersion As String = "13.99999.99999.99999"
        For Each line As String In results
            Dim instance As String = ""
            For Each query As String In RunProcess(installDir & "\SqlLocalDb", "i " & line)
                If query.StartsWith("Name:") Then
                    ' Remove(0, 5) drops the "Name:" prefix and LTrim drops the padding after it.
                    ' The name is kept for the Version line that follows it in the same output.
                    instance = LTrim(query.Remove(0, 5))
                ElseIf query.StartsWith("Version:") Then
                    vb_Utilities.Log(String.Format("Checking Sql instance {0}: Version = {1}", line, LTrim(query.Remove(0, 9))))
                    ' Remove(0, 9) drops "Version:" and the character after it. The untrimmed
                    ' remainder is what gets compared and stored, and LTrim is applied only when
                    ' logging.
                    If vb_Utilities.UpdateRequired(highestVersion, query.Remove(0, 9)) Then
                        highestInstance = "(LocalDB)\" & instance
                        highestVersion = query.Remove(0, 9)
                    End If
                ElseIf query Like "The automatic instance * is not created." Then
                    Return CreateDBInstance(installDir)
                End If
            Next
        Next
        If highestInstance = Nothing Then
            vb_Utilities.Log("No Local SQL Instance Found - Creating one")
            Return CreateDBInstance(installDir)
        End If
        vb_Utilities.Log(String.Format("Using Sql Instance {0} version #{1}", highestInstance, LTrim(highestVersion)))
        Return highestInstance
    End Function

    ''' <summary>
    ''' Returns the trimmed version text of the named instance. Returns Nothing when the output
    ''' reports the automatic instance as not created or has no Version line.
    ''' </summary>
    Public Function GetInstVer(ByVal installDir As String, ByVal dsn As String) As String
        For Each query As String In RunProcess(installDir & "\SqlLocalDb", "i " & dsn)
            If query.StartsWith("Version:") Then
                vb_Utilities.Log(String.Format("Checking Sql instance {0}: Version = {1}", dsn, LTrim(query.Remove(0, 9))))
                Return LTrim(query.Remove(0, 9))
            ElseIf query Like "The automatic instance * is not created." Then
                Return Nothing
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Checks the registry rather than the tool: first the SQLEXPRESS CurrentVersion, whose first
    ''' two characters are compared with 13, then the installed LocalDB version subkeys.
    ''' </summary>
    Public Function GetDbDSN_Old() As String
        '    checking for SQL Express   Version 13 and above
        Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine
        Dim MyReg As Microsoft.Win32.RegistryKey

        MyReg = regKey.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server\SQLEXPRESS\MSSQLServer\CurrentVersions")
        If Not MyReg Is Nothing Then
            Dim version As Object = MyReg.GetValue("CurrentVersion")
            If Not version Is Nothing AndAlso Left(version, 2) >= 13 Then Return "localhost\SQLExpress"
        End If

        '    checking for SQL Server Database Version (localDB)  Version 13 and above
        '    (Find the highest one - assuming that it is "supposed" to work.)
        MyReg = regKey.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server Local DB\Installed Versions")
        If Not MyReg Is Nothing Then
            Dim highestVersion As String = "0"
            For Each version As String In regKey.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server Local DB\Installed Versions").GetSubKeyNames()
                ' Subkey names are compared as strings, and the winner is then compared
                ' numerically with 13.
                If version > highestVersion Then
                    highestVersion = version
                End If
            Next
            If highestVersion >= 13 Then Return "(LocalDB)\MSSQLLocalDB"
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' The loop tries major versions 16, 15 and 14 in that order. It decrements before each attempt
    ''' and stops once an attempt prints any output or 14 has been tried. Each attempt runs "c
    ''' MSSQLLocalDB16 16.0 -s" and so on, which creates and starts the instance.
    ''' </summary>
    Public Function CreateDBInstance(ByVal installDir As String) As String
        vb_Utilities.Log("Creating DB Instance")
        Dim results As New List(Of String)
        Dim i As Integer = 17
        Do
            i -= 1
            results = RunProcess(installDir & "\SqlLocalDb", String.Format("c MSSQLLocalDB{0} {1}.0 -s", i, i), True)
        Loop While i > 14 AndAlso results.Count <= 0
        ' Every attempt produced no output, so no instance exists to share or name.
        If results.Count = 0 Then Return Nothing
        ' Runs the tool's h (share) command with the created instance's name in both positions.
        RunProcess(installDir & "\SqlLocalDb", String.Format("h MSSQLLocalDB{0} MSSQLLocalDB{1}", i, i), True)
        vb_Utilities.Log(results(0))
        ' The instance name is taken from between the first pair of double quotes in the first
        ' output line. For example, a line reading LocalDB instance "MSSQLLocalDB16" created
        ' yields (LocalDB)\MSSQLLocalDB16.
        Return "(LocalDB)\" & results(0).Split(New Char() {""""})(1)
    End Function

    ''' <summary>
    ''' Opens the connection only if it is not already open, and leaves it open; the caller owns it.
    ''' The parameters are cleared after the fill so the same SqlParameter objects can be added to a
    ''' later command, since a parameter can belong to only one collection.
    ''' </summary>
    Public Function GetTable(conn As SqlConnection, ByVal sql As String, Optional ByVal params As List(Of SqlParameter) = Nothing) As DataTable
        Dim dt As New DataTable
        Using myCommand = New SqlCommand(sql, conn)
            If Not IsNothing(params) Then
                For Each p As SqlParameter In params
                    myCommand.Parameters.Add(p)
                Next
            End If
            If myCommand.Connection.State <> ConnectionState.Open Then
                myCommand.Connection.Open()
            End If
            Dim dataAdapter As New SqlDataAdapter(myCommand)
            dataAdapter.Fill(dt)
            myCommand.Parameters.Clear()
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Opens and disposes its own connection, so each call pays for a fresh connection.
    ''' </summary>
    Public Function GetTable(ByVal sql As String, Optional ByVal params As List(Of SqlParameter) = Nothing) As DataTable
        Dim dt As New DataTable
        Using conn As SqlConnection = New SqlConnection(GetDBConnectionString)
            dt = GetTable(conn, sql, params)
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Builds a "name=value; " string for log messages. Returns an empty string when params is
    ''' Nothing.
    ''' </summary>
    Private Function ParamString(ByVal params As List(Of SqlParameter)) As String
        Dim result As String = ""
        If Not params Is Nothing Then
            For Each p As SqlParameter In params
                result &= p.ParameterName & "=" & p.Value.ToString & "; "
            Next
        End If
        Return result
    End Function

    Public Function DoSql(ByVal sql As String, Optional ByVal params As List(Of SqlParameter) = Nothing) As Boolean
        Using conn = New SqlConnection(GetDBConnectionString())
            Return DoSql(conn, sql, params)
        End Using
    End Function

    ''' <summary>
    ''' Returns True only when ExecuteNonQuery reports at least one affected row. Statements that
    ''' report zero or -1, such as KILL or DDL, come back False even when they succeed. Only
    ''' SqlException is caught and logged; failures while opening the connection happen before the
    ''' Try and propagate to the caller.
    ''' </summary>
    Public Function DoSql(ByVal conn As SqlConnection, ByVal sql As String, Optional ByVal params As List(Of SqlParameter) = Nothing) As Boolean
        Dim myCommand As SqlCommand = New SqlCommand(sql, conn)
        If Not IsNothing(params) Then
            For Each p As SqlParameter In params
                myCommand.Parameters.Add(p)
            Next
        End If
        If myCommand.Connection.State <> ConnectionState.Open Then
            myCommand.Connection.Open()
        End If
        Dim s As String = ParamString(params)
        Try
            Dim val As Integer = myCommand.ExecuteNonQuery()
            myCommand.Parameters.Clear()
            vb_Utilities.Log(String.Format("SQL command Success returning {0}: {1} using {2}", val, sql, s))
            Return (val > 0)
        Catch ex As SqlClient.SqlException
            vb_Utilities.LogError(String.Format("DoSql Error #{0}: {1}; parameters: {2}; sql: {3}", ex.Number, ex.Message, s, sql), "mu", 1)
            myCommand.Parameters.Clear()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row, and the Return statement converts
    ''' it to T. A SqlException is logged and the default of T is returned, so callers cannot tell
    ''' an error from an empty result.
    ''' </summary>
    Public Function GetSqlVal(Of T)(ByVal conn As SqlConnection, ByVal sql As String, Optional ByVal params As List(Of SqlParameter) = Nothing) As T
        Dim myCommand As SqlCommand = New SqlCommand(sql, conn)
        If Not IsNothing(params) Then
            For Each p As SqlParameter In params
                myCommand.Parameters.Add(p)
            Next
        End If
        If myCommand.Connection.State <> ConnectionState.Open Then
            myCommand.Connection.Open()
        End If
        Dim s As String = ParamString(params)
        Try
            Dim val = myCommand.ExecuteScalar()
            myCommand.Parameters.Clear()
            Return val
        Catch ex As SqlClient.SqlException
            vb_Utilities.LogError(String.Format("GetSqlVal Error #{0}: {1}; parameters: {2}; sql: {3}", ex.Number, ex.Message, s, sql), "mu", 1)
            myCommand.Parameters.Clear()
            Return Nothing
        End Try
    End Function

    Public Function GetSqlVal(Of T)(ByVal sql As String, Optional ByVal params As List(Of SqlParameter) = Nothing) As T
        Using conn As SqlConnection = New SqlConnection(GetDBConnectionString)
            Return GetSqlVal(Of T)(conn, sql, params)
        End Using
    End Function

    ''' <summary>
    ''' Targets the application database on the server named by the "dbservername" registry value.
    ''' The timeout is in seconds.
    ''' </summary>
    Public Function GetDBConnectionString(Optional ByVal timeout As Integer = 30) As String
        Return String.Format("Data Source={0};Initial Catalog=""bricktracdb2"";Integrated Security=True;Connect Timeout={1}", vb_Utilities.GetRegVal("dbservername"), timeout)
    End Function

    ''' <summary>
    ''' Same server lookup as GetDBConnectionString but connects to master. Returns Nothing after
    ''' logging an error when no server name can be found.
    ''' </summary>
    Public Function GetBaseConnectionString(Optional ByVal srvrName As String = Nothing) As String
        'Default returns the connection string to the local application user
        If srvrName Is Nothing Then srvrName = vb_Utilities.GetRegVal("dbservername")
        If srvrName Is Nothing Then
            vb_Utilities.LogError("BaseConnectionString not found - Installation will likely not be able to continue", "u", 2)
            Return Nothing
        End If
        Return "Data Source=" & srvrName & ";" &
               "Initial Catalog=master;Integrated Security=True;" &
               "Connect Timeout=30"
    End Function

    ''' <summary>
    ''' Any exception, including failure to open, is logged and gives False. ProductVersion
    ''' "15.0.2000.5" gives 15 and so True; "13.0.x" gives False.
    ''' </summary>
    Function TestConnection(ByVal dsn As String, Optional ByVal warn As Boolean = True) As Boolean
        Try
            vb_Utilities.Log(String.Format("Testing connection for {0}", GetBaseConnectionString(dsn)))
            If warn Then MsgBox("Testing SQL connection - this may take a minute. Click OK to continue.")
            Using db As New SqlConnection(GetBaseConnectionString(dsn))
                ' This is a good way to test for the existance of the server
                db.Open()
                ' Passing the open connection makes GetSqlVer query the tested server rather than
                ' opening its own connection from GetDBConnectionString.
                Dim ver As Integer = GetSqlVer(db)
                db.Close()

                vb_Utilities.Log(String.Format("Testing {0}: Good! Ver #{1}", dsn, ver))

                Return (ver >= 14)
            End Using
        Catch ex As Exception
            vb_Utilities.LogError(String.Format("ERROR testing Data Source: {0}", ex.Message), "", 1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds sessions with locks in the named database whose process is running and issues KILL for
    ''' each, over the same master connection. GetTable opens that connection and DoSql reuses it.
    ''' </summary>
    Sub KillDBLocks()
        Dim sql = "SELECT DISTINCT d.name, l.request_session_id from sys.dm_tran_locks l
                        JOIN sys.databases d on l.resource_database_id=d.database_id
                        JOIN sys.sysprocesses p on l.request_session_id=p.spid
                        WHERE d.name='bricktracDB' AND p.status='running';"
        Using conn As New SqlConnection(GetBaseConnectionString())
            Dim locks = GetTable(conn, sql)
            For Each row In locks.Rows
                ' KILL cannot take a parameter, so the session id from the row is formatted into
                ' the statement text.
                DoSql(conn, String.Format("KILL {0};", row("request_session_id")))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Disposes the connection only when it created it, so a caller's connection stays usable. The
    ''' major part of ProductVersion is returned, so "15.0.2000.5" becomes "15" and then 15 on
    ''' return.
    ''' </summary>
    Public Function GetSqlVer(Optional conn As SqlConnection = Nothing) As Integer
        Dim ownConnection As Boolean = conn Is Nothing
        If ownConnection Then conn = New SqlConnection(GetDBConnectionString)
        Dim sqlVer = GetSqlVal(Of String)(conn, "SELECT SERVERPROPERTY('ProductVersion')")
        If ownConnection Then conn.Dispose()
        vb_Utilities.Log(String.Format("SQL Version is {0}", sqlVer))
        Return sqlVer.Split(".")(0)
    End Function

End Module
