#Region "Namespaces"
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Linq
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.Win32

#End Region

''' <summary>
''' Shared helpers for an installer: file logging with optional upload and message boxes,
''' downloading and running setup programs, fetching update info and version notes, per-user
''' registry settings and zip extraction.
''' </summary>
Module vb_Utilities
    ''' <summary>
    ''' Stays Nothing until the first Log call, which fixes it to one timestamped file; every later
    ''' entry and UploadLog use that same path.
    ''' </summary>
    Public LogFile As String

#Region "AppHelper Functions"
    Public Sub Log(logMessage As String,
                   Optional depth As Integer = 1,
                   <CallerMemberName> Optional ByVal methodName As String = Nothing,
                   <CallerFilePath> Optional ByVal sourceFile As String = Nothing,
                   <CallerLineNumber> Optional ByVal lineNumber As Integer = Nothing)
        ' Marks the call that created the file name, so the machine-spec header is attempted once
        ' per run, only on that call.
        Dim firstRun As Boolean = False
        If LogFile Is Nothing Then
            LogFile = GetDataPath() & "\BrickTracInstallerLog_" & DateTime.Now.ToString("yyyyMMdd-HHmmss") & ".txt"
            firstRun = True
        End If
        ' With depth above 1 the caller-info arguments are replaced by a stack walk. LogError
        ' passes depth 2, so frame 0 is Log, 1 is LogError and 2 is whoever called LogError, which
        ' is the method reported. sourceFile then holds a type name rather than a file name.
        If depth > 1 Then
            Dim caller As New StackFrame(depth, True)
            methodName = caller.GetMethod.Name
            sourceFile = caller.GetMethod.ReflectedType.Name
            lineNumber = caller.GetFileLineNumber
        Else
            ' CallerFilePath gives a full path; splitting on backslashes keeps only the file name,
            ' e.g. C:\src\vb_Utilities.vb becomes vb_Utilities.vb.
            sourceFile = sourceFile.Split("\").Last
        End If

        ' Taken once before the retry loop, so a retried entry keeps the time of the original
        ' call.
        Dim nowStr As String = DateTime.Now.ToString("HH:mm:ss.fff")
        ' Retries the append immediately, with no delay, while another process holds the file; the
        ' loop ends after one successful write or any other IOException.
        Do
            Try
                Using w As StreamWriter = File.AppendText(LogFile)
                    If firstRun Then
                        ' {5} is the line break, so each spec lands on its own line; the .NET
                        ' value comes from GetDotNetVer's registry lookup.
                        w.WriteLine(String.Format("Computer Specs:{5}OS Platform: {0}{5}OS Version: {1}{5}Network? {2}{5}Available Memory: {3}{5}CLR Version: {4}{5}.NET Framework: {6}{5}UTC Offset: {7}{5}Lang-Country: {8}", My.Computer.Info.OSPlatform, My.Computer.Info.OSFullName, My.Computer.Network.IsAvailable, My.Computer.Info.AvailablePhysicalMemory, Environment.Version, vbCrLf, GetDotNetVer(), TimeZone.CurrentTimeZone.GetUtcOffset(Now), Globalization.CultureInfo.CurrentCulture.Name))
                    End If
                    w.Write(vbCrLf & $"({nowStr}) {sourceFile}.{methodName} - ")
                    w.WriteLine(logMessage)
                    w.WriteLine("------------------------------------------------------------")
                End Using
            Catch ex As IOException
                ' Only a sharing violation, recognised by its message text, is retried; any other
                ' IOException drops this entry silently, and non-IO exceptions propagate to the
                ' caller.
                If Not ex.Message.Contains("used by another process") Then
                    Exit Do
                End If
                Continue Do
            End Try
            Exit Do
        Loop
    End Sub
    ''' <summary>
    ''' action is a set of letter flags: "u" uploads the log and takes precedence, so no box is
    ''' shown; otherwise "m" shows a critical message box unless "a" is also present. E.g. "mu"
    ''' uploads only, "am" only logs, "" only logs.
    ''' </summary>
    Public Sub LogError(logMessage As String, action As String,
                        Optional depth As Integer = 1,
                        <CallerMemberName> Optional ByVal methodName As String = Nothing,
                        <CallerFilePath> Optional ByVal sourceFile As String = Nothing,
                        <CallerLineNumber> Optional ByVal lineNumber As Integer = Nothing)
        ' depth + 1 makes Log skip this method's own frame and report the code that called
        ' LogError.
        Log("ERROR: " & logMessage, depth + 1, methodName, sourceFile, lineNumber)
        If action.Contains("u") Then
            UploadLog()
        ElseIf Not action.Contains("a") AndAlso action.Contains("m") Then
            MsgBox(logMessage & " Press OK to Continue.", MsgBoxStyle.Critical, "ERROR DETECTED")
        End If
    End Sub
    Public Sub UploadLog()
        Dim URL As String = "http://www.mediafire.com/api/1.5/upload/simple.php?filedrop_key=YOUR_FILEDROP_KEY&action_on_duplicate=replace"
        ' Logging first guarantees LogFile is set before ReadAllBytes below; this line is included
        ' in the upload, while the later "Ending" and result lines are not.
        Log("Starting Log Upload")
        Dim wClient As New WebClient()
        ' Tick count in hex gives a boundary that is unlikely to appear inside the log text.
        Dim boundary As String = "------------------------" + DateTime.Now.Ticks.ToString("x")
        wClient.Headers.Add("Content-Type", "multipart/form-data; boundary=" + boundary)
        Dim fileData As Byte() = File.ReadAllBytes(LogFile)
        ' The log is decoded and re-encoded with the client's encoding because the multipart body
        ' is assembled as a single string.
        Dim fileContent As String = wClient.Encoding.GetString(fileData)
        ' Builds one form part named "file" carrying the log's file name and text, followed by the
        ' closing boundary; each header line and the blank line before the content end in CRLF.
        Dim postData As String = String.Format("--{0}{3}Content-Disposition: form-data; name=""{4}""; filename=""{1}""{3}Content-Type: {2}{3}{3}{5}{3}--{0}--{3}",
                         boundary, LogFile.Split("\").Last, "text/html", vbCrLf, "file", fileContent)
        Dim postBytes As Byte() = wClient.Encoding.GetBytes(postData)

        ' Starts empty so a failed request still reaches the success check and is logged as a
        ' failure instead of throwing.
        Dim response As Byte() = {}
        Try
            response = wClient.UploadData(URL, "POST", postBytes)
        Catch ex As WebException
            ' No connection: the empty response is logged as a failure below
        End Try
        Log("Ending Log Upload")
        ' Success is judged only by the word appearing anywhere in the response text.
        If System.Text.Encoding.UTF8.GetString(response, 0, response.Length).Contains("Success") Then
            Log("Log Upload was a Success")
        Else
            Log("Log Upload was a Failure")
        End If
    End Sub
    Public Sub InstallSQLLocal()
        Dim link As String = "https://download.microsoft.com/download/3/8/d/38de7036-2433-4207-8eae-06e247e17b25/SqlLocalDB.msi"
        Using request As New WebClient()
            ' Temp path from GetTempPath already ends with a separator, so the file name is
            ' appended directly.
            Log($"Downloading SQL Local  to {Path.GetTempPath()}bricktracsqlinstall.msi", 1)
            request.DownloadFile(link, Path.GetTempPath() & "bricktracsqlinstall.msi")
        End Using

        Using CMDprocess As New Process()
            CMDprocess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            CMDprocess.StartInfo.CreateNoWindow = True
            CMDprocess.StartInfo.FileName = Path.GetTempPath() & "bricktracsqlinstall.msi"
            ' The .msi file is started directly, not msiexec; this message is written once the
            ' process starts, while completion is logged after the wait.
            CMDprocess.Start()
            Log("Installed LocalDB")

            ' Polls once a second, refreshing process info, until the installer exits; the temp
            ' file is deleted only after that, and an exception anywhere above leaves it behind.
            Do
                CMDprocess.Refresh()
            Loop Until CMDprocess.WaitForExit(1000)
        End Using
        Log("Install complete.")
        File.Delete(Path.GetTempPath() & "bricktracsqlinstall.msi")
    End Sub
    Public Sub InstallVCRedist()
        Using request As New WebClient()
            Log($"Downloading VC++ Redistributable to {Path.GetTempPath()}vc_redist.exe", 1)
            request.DownloadFile("https://aka.ms/vs/16/release/vc_redist.x86.exe", Path.GetTempPath() & "vc_redist86.exe")
            request.DownloadFile("https://aka.ms/vs/16/release/vc_redist.x64.exe", Path.GetTempPath() & "vc_redist64.exe")
        End Using
        ' The two installers run one after the other with no arguments, each deleted as soon as
        ' its run finishes.
        RunProcessWait(Path.GetTempPath() & "vc_redist86.exe", "")
        File.Delete(Path.GetTempPath() & "vc_redist86.exe")
        RunProcessWait(Path.GetTempPath() & "vc_redist64.exe", "")
        File.Delete(Path.GetTempPath() & "vc_redist64.exe")
    End Sub
    ''' <summary>
    ''' Starts a hidden process, collects its standard output line by line and blocks until it
    ''' exits; the returned list is empty when the process writes nothing.
    ''' </summary>
    Public Function RunProcessWait(filename As String, arguments As String, Optional ByVal admin As Boolean = False) As List(Of String)
        Dim results As New List(Of String)
        Using Process As New Process
            ' UseShellExecute must be False for RedirectStandardOutput to be allowed.
            Dim processStartInfo = New ProcessStartInfo(filename, arguments) With {
                .UseShellExecute = False,
                .WindowStyle = ProcessWindowStyle.Hidden,
                .RedirectStandardOutput = True}
            ' Only the non-admin path sets CreateNoWindow; admin runs get the "runas" verb
            ' instead.
            If admin Then
                processStartInfo.Verb = "runas"
            Else
                processStartInfo.CreateNoWindow = True
            End If
            Process.StartInfo = processStartInfo

            Process.Start()
            Log($"Executing {filename}")

            ' Output is drained to end of stream before waiting, so the child cannot stall on a
            ' full output pipe while this method waits for it to exit; standard error is not
            ' captured.
            Using reader As StreamReader = Process.StandardOutput
                While Not reader.EndOfStream
                    results.Add(reader.ReadLine())
                End While
            End Using
            Do
                Process.Refresh()
            Loop Until Process.WaitForExit(1000)
            Log("Execution complete.")
        End Using
        Return results
    End Function
#End Region

#Region "Internet Utilities"

    ''' <summary>
    ''' Tries each source in order and returns from the first one that downloads and parses; on
    ''' total failure it shows a box, requests exit and returns Nothing.
    ''' </summary>
    Public Function GetLatestVersionInfo() As Collections.Specialized.NameValueCollection
        Dim URLs As String() = {"https://www.mediafire.com/file/INFO_FILE_ID",
                                "https://updates.example/BrickTrac.json",
                                "https://script.google.com/macros/s/SCRIPT_ID/exec?action=btinfo"}
        Dim wc As New WebClient
        Dim content As String = ""
        Dim xml As XElement

        ' Debug builds can swap the whole source list for one link typed by the developer.
        If IsDebug() Then
            Dim Override As String = InputBox("DEBUG - Use online BrickTrac.json or enter link for alternate", ,URLs(0))
            Override = If(Override, URLs(0)).Replace("\", "/")
            If Override <> "" AndAlso Override <> URLs(0) Then
                URLs = {Override}
            End If
        End If

        For Each currentURL As String In URLs
            Try
                content = New StreamReader(wc.OpenRead(currentURL)).ReadToEnd
                ' Escaped quotes (\") are turned into plain quotes before parsing, so content
                ' served as an escaped string still parses as XML.
                xml = XElement.Parse(content.Replace("\""", """"))
            Catch ex As WebException
                LogError($"There was a fatal error attempting to look up installation info from {Regex.Match(currentURL, "(?<=:\/\/)[^\/]+(?=\/|$)").Value}. BrickTrac will attempt a backup site but please contact the developer. WEBERROR #{ex.Status}: {ex.Message}", "u")
                Continue For
            Catch ex As XmlException
                ' On this reply the whole lookup restarts from the first source after a
                ' five-second wait, repeating the debug prompts, with no limit on how many times.
                If content.Contains("Generating new download key") Then
                    LogError("Mediafire generating new download key - waiting 5 seconds", "")
                    Sleep(5000)
                    Return GetLatestVersionInfo()
                Else
                    LogError($"XML Exception: {ex.Message} from source={ex.SourceUri}; readerString={content}", "")
                    LogError($"There was an error reading the installation info from {Regex.Match(currentURL, "(?<=:\/\/)[^\/]+(?=\/|$)").Value}. BrickTrac will attempt a backup site but please contact the developer. Message = {ex.Message}", "u")
                    Continue For
                End If
            End Try
            ' Each of the four elements must be present; their first occurrence supplies the
            ' value.
            Dim result As New Collections.Specialized.NameValueCollection From {
                        {"version", xml.Elements("version")(0).Value},
                        {"filelink", xml.Elements("filelink")(0).Value},
                        {"installer", xml.Elements("installer")(0).Value},
                        {"librarylinks", xml.Elements("librarylinks")(0).Value}
                        }
            ' librarylinks must be an integer count N; keys 1filelink, 1filename, 1ver up to
            ' Nfilelink and so on are then read from attributes of elements dll1 to dllN. E.g. "2"
            ' adds six keys, "0" adds none, and a non-number throws.
            Dim libcount = CType(result("librarylinks"), Integer)
            Dim i As Integer = 1
            While i <= libcount
                result.Add(i & "filelink", xml.Elements("dll" & i)(0).Attributes("filelink")(0).Value)
                result.Add(i & "filename", xml.Elements("dll" & i)(0).Attributes("filename")(0).Value)
                result.Add(i & "ver", xml.Elements("dll" & i)(0).Attributes("ver")(0).Value)
                i += 1
            End While
            ' Debug overrides run after parsing, so the logged XML below still shows the server's
            ' original values.
            If IsDebug() Then
                result("version") = InputBox($"DEBUG - Enter Override for latest version or remain at {result("version")}", , result("version"))
                result("installer") = InputBox("DEBUG - Enter Override for latest version of installer required", , result("installer"))
                result("filelink") = InputBox("DEBUG - Enter Override for the link (http:// or file://) to the BrickTrac file to install", , result("filelink")).Replace("\", "/")
            End If
            Log($"LatestInfo: {xml.ToString}")
            Return result
        Next
        MsgBox("BrickTrac has been unable to reach its servers to get installation info. Check your internet connection and let the developer know! The installer will shut down now", MsgBoxStyle.OkOnly, "Cannot connect to installation servers")
        ' Callers can still receive Nothing here, so they must handle a missing result.
        Application.Exit()
        Return Nothing
    End Function

    Public Function GetCurrentVersion() As String
        ' Returns Nothing when the settings key or value is missing, which UpdateRequired treats
        ' as needing an update.
        Return GetRegVal("version")
    End Function
    ''' <summary>
    ''' Compares dot-separated parts as integers from the left; the first differing part decides.
    ''' E.g. 1.2 vs 1.10 is True since 2 &lt; 10; 1.2.3 vs 1.2 is False; 1.2 vs 1.2.1 is True
    ''' because latest has an extra part. Every compared part must parse as an integer or CType
    ''' throws.
    ''' </summary>
    Public Function UpdateRequired(current As String, latest As String) As Boolean
        If current Is Nothing Then Return True
        Dim currVer As String() = current.Split(".")
        Dim latestVer As String() = latest.Split(".")

        For i = 0 To currVer.Length - 1
            If latestVer.Length <= i Then Return False
            If CType(currVer(i), Integer) < CType(latestVer(i), Integer) Then
                Return True
            End If
            If CType(currVer(i), Integer) > CType(latestVer(i), Integer) Then
                Return False
            End If
        Next
        Return latestVer.Length > currVer.Length
    End Function
    ''' <summary>
    ''' shortcutPath is the shortcut's target; the .lnk itself is always placed in a fixed folder
    ''' under the all-users Start Menu Programs.
    ''' </summary>
    Public Sub CreateStartMenuShortcut(shortcutPath As String)
        ' Specify the path for the shortcut
        Dim shortcutDirectory As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonStartMenu), "Programs", "BrickTrac")

        ' Create the directory if it doesn't exist
        Directory.CreateDirectory(shortcutDirectory)

        ' Create a new WshShell object
        Try
            ' Late-bound COM object, so CreateShortcut and the shortcut's properties are resolved
            ' at run time.
            Dim shell = CreateObject("WScript.Shell")

            ' Create a new shortcut
            Dim shortcut = shell.CreateShortcut(shortcutDirectory & "\BrickTrac.lnk")

            ' Set the target path
            shortcut.TargetPath = shortcutPath

            shortcut.WindowStyle = 1 ' Normal window style

            ' Save the shortcut
            shortcut.Save()

            Log("Success creating Start Menu Shortcut")
        Catch ex As Exception
            ' Directory creation sits outside the Try, so its failures propagate instead of being
            ' logged here.
            LogError($"Error creating Start Menu Shortcut: {Err.Description}", "u")
        End Try
    End Sub
#End Region

#Region "Registry Keys"
    ''' <summary>
    ''' Writes under the current user's hive; the key is created on first use and then reopened
    ''' writable, because CreateSubKey's result is not kept.
    ''' </summary>
    Public Sub SetRegVal(name As String, value As Object)
        Log($"Setting Registry Key {name} = {value}")
        Const keyPath = "SOFTWARE\ValviRa\BrickTrac"
        Dim parentRegistryKey As RegistryKey = Registry.CurrentUser
        Dim currentRegistryKey As RegistryKey = parentRegistryKey.OpenSubKey(keyPath, True)
        If currentRegistryKey Is Nothing Then
            parentRegistryKey.CreateSubKey(keyPath)
            currentRegistryKey = parentRegistryKey.OpenSubKey(keyPath, True)
        End If
        currentRegistryKey.SetValue(name, value)
    End Sub
    ''' <summary>
    ''' Returns Nothing both when the key is missing (logged) and when the value name is missing
    ''' (not logged).
    ''' </summary>
    Public Function GetRegVal(name As String) As Object
        Const keyPath = "SOFTWARE\ValviRa\BrickTrac"
        Dim key = Registry.CurrentUser.OpenSubKey(keyPath)
        If key Is Nothing Then
            Log($"{keyPath} is nothing")
            Return Nothing
        End If
        Return key.GetValue(name)
    End Function
#End Region

#Region "Misc"
    ''' <summary>
    ''' Fixed when this assembly is compiled: True only in builds defining DEBUG.
    ''' </summary>
    Private Function IsDebug()
#If DEBUG Then
        Return True
#Else
        Return False
#End If
    End Function
    ''' <summary>
    ''' Extracts every entry, overwriting existing files; a missing archive shows a box and requests
    ''' exit, and only IOException during extraction is caught and logged with upload.
    ''' </summary>
    Public Sub Unzip(filename As String, Optional destination As String = Nothing)
        If Not File.Exists(filename) Then
            LogError($"ERROR finding file {filename}", "")
            MsgBox("BrickTrac Installer was unable to unpack a critical resource which may not have downloaded correctly. Try again or contact the developer.")
            Application.Exit()
            Exit Sub
        End If
        ' Defaults to the folder that holds the archive.
        If destination Is Nothing Then destination = New FileInfo(filename).DirectoryName
        Try
            Dim destinationRoot As String = Path.GetFullPath(destination)
            If Not destinationRoot.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                ' The trailing separator stops a sibling folder with the same prefix from passing
                ' the check, e.g. C:\outside would otherwise match C:\out.
                destinationRoot &= Path.DirectorySeparatorChar
            End If
            Using archive As ZipArchive = ZipFile.OpenRead(filename)
                Dim entry As ZipArchiveEntry
                For Each entry In archive.Entries
                    Dim filePath As String = Path.GetFullPath(Path.Combine(destination, entry.FullName))
                    ' An entry such as ../x.txt under C:\out resolves to C:\x.txt, fails this
                    ' prefix test and is skipped.
                    If Not filePath.StartsWith(destinationRoot, StringComparison.OrdinalIgnoreCase) Then
                        LogError($"Skipping archive entry outside the destination folder: {entry.FullName}", "")
                        Continue For
                    End If
                    ' Entries with an empty Name are folder entries, so only the directory is
                    ' created.
                    If String.IsNullOrEmpty(entry.Name) Then
                        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
                    Else
                        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
                        entry.ExtractToFile(filePath, True)
                    End If
                Next
            End Using
        Catch ex As IOException
            LogError($"ERROR Extracting {filename}. {ex.HResult}:{ex.Message}", "u")
        End Try
    End Sub
    ''' <summary>
    ''' Spins on the clock until the wake time, keeping the calling thread busy and not yielding to
    ''' other work for the whole duration.
    ''' </summary>
    Public Sub Sleep(milliseconds As Long)
        Log($"Sleeping for {milliseconds}ms")
        Dim wakeTime As DateTime = Now.AddMilliseconds(milliseconds)
        Do
            'wait
        Loop Until Now >= wakeTime
    End Sub
    ''' <summary>
    ''' Primary and backup sources for the version notes, tried in this order.
    ''' </summary>
    Private Const VerNotesMF As String = "https://www.mediafire.com/file_premium/NOTES_FILE_ID"
    Private Const VerNotesAD As String = "https://updates.example/BrickTrac%20Version%20Notes.txt"
    ''' <summary>
    ''' Downloads plain-text notes and turns them into an RTF string; a source counts as valid only
    ''' if its text contains the bullet character, otherwise the next source is tried.
    ''' </summary>
    Public Function GetVersionHistory() As String
        Dim URLs As String() = {VerNotesMF, VerNotesAD}
        Dim wc As New WebClient
        For Each currentURL As String In URLs
            Dim content As Char()
            Try
                content = New StreamReader(wc.OpenRead(currentURL)).ReadToEnd.ToCharArray()
            Catch ex As WebException
                LogError($"There was a fatal error attempting to look up version history from {Regex.Match(currentURL, "(?<=:\/\/)[^\/]+(?=\/|$)").Value}. BrickTrac will attempt a backup site but please contact the developer. WEBERROR #{ex.Status}: {ex.Message}", "u")
                Continue For
            Catch ex As Exception
                LogError($"There was an unknown error attempting to look up version history from {Regex.Match(currentURL, "(?<=:\/\/)[^\/]+(?=\/|$)").Value}. BrickTrac will attempt a backup site but please contact the developer. ERROR {ex.Message}", "u")
                Continue For
            End Try
            Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()
            Dim hasBullet As Boolean = False
            For Each c As String In content
                If AscW(c) = &H25CF Then
                    sb.Append("\b\ul\u9679?") 'bullet char editing for RTF control characters
                    hasBullet = True
                ElseIf AscW(c) > &H7A Then
                    sb.Append("\u" & AscW(c) & "?") 'placeholder character
                ElseIf AscW(c) = &HA Then
                    If hasBullet Then
                        sb.Append("\b0\ul0")
                        hasBullet = False
                    End If
                    sb.Append("\par ")
                Else
                    sb.Append(c)
                End If
            Next
            ' Section labels are styled after escaping, so the inserted RTF control words are not
            ' themselves escaped.
            sb = sb.Replace("- New Feature!", "\b - New Feature! \b0") _
                .Replace("- New:", "\b - New: \b0") _
                .Replace("- Backstage:", "\i - Backstage: \i0")
            If content.Contains("●"c) Then
                Return "{\rtf1\ansi " & sb.ToString & "}"
            Else
                LogError($"Invalid return data for Version History from {currentURL}", "")
            End If
        Next
        MsgBox("BrickTrac has been unable to reach its servers to get version history. Check your internet connection and let the developer know!", MsgBoxStyle.OkOnly, "Cannot connect to BrickTrac servers")
        ' This fallback is plain text, not RTF.
        Return "Error getting version history. Try again in a few minutes."
    End Function
    ''' <summary>
    ''' Built from the company and product names in the assembly attributes; also the folder the log
    ''' file is written to. The folder itself is not created here.
    ''' </summary>
    Public Function GetDataPath() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & Application.CompanyName & "\" & Application.ProductName
    End Function
    Public Function GetDotNetVer() As String

        ' Reads the 32-bit view of the .NET Framework 4 setup key; the Release value maps to a
        ' version name.
        Using ndpKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32).OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full")
            If Not ndpKey Is Nothing AndAlso Not ndpKey.GetValue("Release") Is Nothing Then
                Dim releaseKey As Integer = CInt(ndpKey.GetValue("Release"))
                ' Thresholds run from highest to lowest, so the first match names the newest
                ' version installed, e.g. 528040 gives 4.8 and 461900 gives 4.7.2.
                If releaseKey >= 533320 Then
                    Return "4.8.1 or later"
                End If
                If releaseKey >= 528040 Then
                    Return "4.8"
                End If
                If releaseKey >= 461808 Then
                    Return "4.7.2"
                End If
                If releaseKey >= 461308 Then
                    Return "4.7.1"
                End If
                If releaseKey >= 460798 Then
                    Return "4.7"
                End If
                If releaseKey >= 394802 Then
                    Return "4.6.2"
                End If
                If releaseKey >= 394254 Then
                    Return "4.6.1"
                End If
                If releaseKey >= 393295 Then
                    Return "4.6"
                End If
                If releaseKey >= 379893 Then
                    Return "4.5.2"
                End If
                If releaseKey >= 378675 Then
                    Return "4.5.1"
                End If
                If releaseKey >= 378389 Then
                    Return "4.5"
                End If
                'This code should never execute. A non-null release key should mean a .NET version number is detected
                Return "No 4.5 or later version detected"
            Else
                Return ".NET Framework Version 4.5 or later is not detected."
            End If
        End Using
    End Function
#End Region

End Module
