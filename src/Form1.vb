Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports BrickTrac_Installer.vb_Utilities
Imports Microsoft.Win32


''' <summary>
''' A Windows Forms installer that installs, upgrades and uninstalls the desktop app and its SQL
''' Server database, and opens or closes a local network port for it. Install compares this
''' installer with the server's latest version info, downloads the executable and any resource files
''' that need updating, and finds or sets up a reachable SQL Server data source. It then creates the
''' database if it is missing, imports old data on upgrades and creates a shared machine registry
''' key. The installed version is stored only after all of these steps. Uninstall drops or detaches
''' the database, then deletes local settings folders, the program folder and the per-user registry
''' key, while the configure button adds or removes a URL reservation and firewall rule through
''' netsh.
''' </summary>
Public Class Form1
    Const dbName As String = "BrickTracDB2"
    Public Shared installDir As String = "C:\Program Files (x86)\ValviRa\BrickTrac"
    ''' <summary>
    ''' Compared with the server's "installer" value at the start of Install; if the server reports
    ''' 43 while this is 42, the installer refuses to continue and exits.
    ''' </summary>
    Const installerVersion As Integer = 42 ' Version needed to work as intended

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Loads the version history as RTF into the rich text box and shows this installer's own
        ' version number in the label.
        Txt_VersionHistory.Rtf = GetVersionHistory()

        lbl_Ver.Text = String.Format("Installer v.{0}", installerVersion)

    End Sub

    ''' <summary>
    ''' Runs the whole install or upgrade in order: installer version check, app and resource
    ''' downloads, data source detection, database creation and DB1 import, the shared registry key,
    ''' then storing the version. Each early Exit Sub returns before the version is saved, so a
    ''' later run starts over from the previous stored version.
    ''' </summary>
    Private Sub Btn_Install_Click(sender As Object, e As EventArgs) Handles Btn_Install.Click

        ' INITIAL PREP: eg. Create BrickTrac Folders, checking installer version, etc.
        PB_Installer.Value = 0
        PB_Installer.Visible = True

        ' Create folder if it doesn't exist (new install):
        Directory.CreateDirectory(installDir)
        ' Both folders must exist before anything is downloaded into them; CreateDirectory does
        ' nothing when a folder is already there.
        Directory.CreateDirectory(GetDataPath())

        ' Check if this installer is too old
        PB_Installer.CustomText = "Checking Installer Version"
        PB_Installer.Refresh()

        ' Get latest version info from webserver
        Dim ver As Specialized.NameValueCollection = GetLatestVersionInfo()
        If ver Is Nothing Then Exit Sub ' No server answered: GetLatestVersionInfo said so and is closing the installer
        ' Server values arrive as strings, so CInt is needed for a numeric comparison; only a
        ' newer server installer blocks the run, and an equal or lower one passes.
        If CInt(ver("installer")) > installerVersion Then
            Log(String.Format("Current Installer Version #{0}; Latest version ${1}", installerVersion, ver("installer")))
            MsgBox("You are using an outdated BrickTrac installer. Please get a fresh copy and try again.",
                   MsgBoxStyle.Critical)
            Application.Exit()
            Exit Sub
        Else
            Log(String.Format("Installer version {0} OK", installerVersion))
        End If

        ' DOWNLOAD AND INSTALL APP AND RESOURCE FILES (EXCEL ADD INS)
        PB_Installer.Value = 5
        PB_Installer.CustomText = "Checking Application and Resource Files"
        PB_Installer.Refresh()

        ' CHECK VERSIONS AND PERFORM FILE INSTALLATIONS:
        Dim currentVersion$ = GetCurrentVersion()
        Log(String.Format("App version detected: {0}", If(currentVersion, "nothing")))
        If currentVersion Is Nothing Then currentVersion = "0.0.0.0"

        ' The executable and the resource files are downloaded only when the server version is
        ' newer than the installed one; otherwise the run goes straight to the database checks.
        If UpdateRequired(currentVersion, ver("version")) Then
            Using client As New WebClient ' Open HTTP download client connection
                Log(String.Format("Downloading app file to {0}\BrickTrac.exe", installDir))
                Dim i = 0
                ' Success leaves through Exit Do. Each in-use failure raises i and waits 500 ms,
                ' so the loop ends after five locked attempts (about 2.5 seconds); any other error
                ' aborts the install at once.
                Do
                    Try
                        client.DownloadFile(ver("filelink"), installDir & "\BrickTrac.exe") ' Getting latest app version 
                        Exit Do
                    Catch ex As Exception
                        ' A locked target file is recognised only by this text in the inner
                        ' exception's message.
                        If ex.InnerException IsNot Nothing AndAlso ex.InnerException.Message.Contains("because it is being used by another process") Then
                            i += 1
                            Log(String.Format("Attempt #{0}: BrickTrac.exe is in use. Retrying after delay", i))
                            Sleep(500)
                        Else
                            Log(String.Format("Exception downloading BrickTrac.exe: {0}{1}",
                                               ex.Message, If(ex.InnerException Is Nothing, "", ": " & ex.InnerException.Message)))
                            MsgBox("BrickTrac Installer cannot continue - BrickTrac.exe could not be downloaded. Check your internet connection and try again.", MsgBoxStyle.Critical, "BRICKTRAC.EXE DOWNLOAD FAILED")
                            PB_Installer.Visible = False
                            Exit Sub
                        End If
                    End Try
                Loop Until i = 0 Or i = 5

                ' Reaching five means every attempt found the executable locked, so the upgrade
                ' stops with the old file left in place.
                If i = 5 Then
                    MsgBox("BrickTrac Installer cannot continue - BrickTrac.exe appears to be open or otherwise in use. Please close it and try again.", MsgBoxStyle.Critical, "BRICKTRAC.EXE OPEN - CANNOT UPGRADE")
                    PB_Installer.Visible = False
                    Exit Sub
                End If

                PB_Installer.Value = 12
                PB_Installer.Refresh()
                ' The server describes resource files with numbered keys ("1filename", "1ver",
                ' "1filelink", ...) up to the "librarylinks" count; a count of 0 skips the loop,
                ' so the division below never runs with zero.
                For libIndex As Integer = 1 To ver("librarylinks") ' Downloading resource files (Excel add-ins, etc)
                    Dim filename As String = ver(libIndex & "filename")
                    ' Server-supplied names must resolve to a path inside the install folder, so a
                    ' name such as "..\x.dll" is skipped and never written elsewhere.
                    If Not IsInsideFolder(installDir, filename) Then
                        LogError($"Skipping resource file with invalid name: {filename}", "u")
                    ElseIf UpdateRequired(currentVersion, ver(libIndex & "ver")) OrElse Not File.Exists($"{installDir}\{filename}") Then
                        Log($"Installing Library {installDir}\{filename}")
                        Try
                            client.DownloadFile(ver(libIndex & "filelink"), installDir & "\" & filename)
                        Catch ex As Exception
                            LogError($"Error downloading {filename}: {ex.Message}", "u")
                            ' The link is put on the clipboard for a manual download; OK continues
                            ' whether or not the file now exists, and the unzip below runs only if
                            ' it does.
                            Clipboard.SetText(ver(libIndex & "filelink"))
                            If MsgBox($"There was an error downloading a critical resource file - you can try to download it manually - the link is {ver(libIndex & "filelink")} (Press Ctrl-V to paste into your browser). Download it to {installDir} and press OK when done or Cancel to cancel the installation",
                                      MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical, "FILE NOT FOUND") = MsgBoxResult.Cancel Then
                                Log("Exiting Installer")
                                PB_Installer.Visible = False
                                Exit Sub
                            End If
                        End Try

                        ' A .zip resource is extracted through Unzip and the archive is then
                        ' deleted, so only its contents remain in the install folder.
                        If LCase(filename).EndsWith("zip") AndAlso File.Exists(installDir & "\" & filename) Then
                            Unzip(installDir & "\" & filename, Nothing)
                            File.Delete(installDir & "\" & filename)
                        End If
                    End If
                    ' Spreads about ten progress points across the resource files (four files add
                    ' 2.5 each), moving the bar from 12 toward the 22 set by the next stage.
                    PB_Installer.Value += 10 / CInt(ver("librarylinks")) ' Files installed - moving on
                Next

            End Using
            ' The Start menu shortcut is created only on a fresh install, not on upgrades.
            If currentVersion = "0.0.0.0" Then
                CreateStartMenuShortcut(installDir & "\BrickTrac.exe")
            End If
        End If

        ' END OF FILE INSTALLATION

        ' CHECK DB INSTALL AND INSTANCES
        PB_Installer.Value = 22
        PB_Installer.CustomText = "Checking Database Instances"
        PB_Installer.Refresh()
        ' Check for the Microsoft C++ library:
        If Not File.Exists("C:\Windows\SysNative\vcruntime140.dll") Then
            ' SysNative is the alias through which a 32-bit process on 64-bit Windows reaches the
            ' native System32 folder; when the file is absent, the redistributable installer runs
            ' before the database steps.
            Log("C:\Windows\System32\vcruntime140.dll not found")
            MsgBox("BrickTrac requires Microsoft Visual C++ redistributable package installed on on your computer. Press [OK] to install it now",
                   MsgBoxStyle.Critical, "VC++Redistributable Installation Required")
            InstallVCRedist()
        End If

        ' Check for registry key containing Data Source:
        Dim dataSource$ = GetRegVal("dbservername")
        ' Data source resolution order: the stored registry value, then GetDbDSN, then an optional
        ' local SQL Server install followed by GetDbDSN again, and finally names typed by the
        ' user.
        Log($"DB Source from registry: {If(dataSource, "nothing")}", 1)
        ' Check if we can connect to the instance
        If dataSource Is Nothing OrElse Not TestConnection(dataSource, False) Then
            ' Runs when there is no stored value or the stored one no longer connects.
            dataSource = GetDbDSN(installDir)
        End If
        Log($"DB Source detected: {If(dataSource, "nothing")}", 1)


        ' Last option - install new DB instance
        If dataSource Is Nothing OrElse Not TestConnection(dataSource, False) Then
            ' OK installs a local SQL Server and searches again; Cancel skips the install but
            ' still leads to the manual-entry prompt below if no source works.
            If MsgBox($"BrickTrac could not detect a local SQL Server 2017 or newer installation on your computer. Press [OK] to install it now or [Cancel] to type your own SQL Server instance name or quit.",
                   MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical, "SQL Installation Required") = MsgBoxResult.Ok Then
                InstallSQLLocal()
                dataSource = GetDbDSN(installDir)
            End If
            If dataSource Is Nothing OrElse Not TestConnection(dataSource, False) Then
                Dim input As String = InputBox("BrickTrac is having trouble finding or installing SQL Server. If you have SQL Server 2017 or later installed and know your Data Source name, type it now or hit [Cancel] to exit.")
                Do
                    Log($"User typed {input} as Data Source")
                    ' InputBox returns an empty string on Cancel, so both Cancel and a blank entry
                    ' end the installer.
                    If input = "" Then Application.Exit() : Exit Sub
                    ' Only a name that actually connects is accepted; every failure prompts again,
                    ' with no limit on attempts.
                    If TestConnection(input, True) Then
                        dataSource = input
                        Exit Do
                    Else
                        input = InputBox("Sorry - we were unable to connect using that name. Try again or click [Cancel] to exit.")
                    End If
                Loop
            End If
        End If
        ' Stores the working data source under the same value read at the start, so the next run
        ' tries it first.
        SetRegVal("dbservername", dataSource)

        ' Create a new database instance, if it doesn't exist
        PB_Installer.Value = 37
        PB_Installer.CustomText = "Create Database Files"
        PB_Installer.Refresh()

        Using cn As New SqlConnection(GetBaseConnectionString(Nothing)) ' Open database connection
            ' Counts databases with this name in the server catalog; 0 means it must be created
            ' and its schema built, and any other count keeps the existing database untouched.
            If GetSqlVal(Of Integer)(cn, $"select count(1) from master.dbo.sysdatabases where name='{dbName}'", Nothing) = 0 Then ' If dbfile doesn't exist..
                Try
                    ' A creation failure hides the progress bar and ends the install without
                    ' storing the version.
                    CreateNewDatabase(dbName)
                Catch ex As Exception
                    PB_Installer.Visible = False
                    Exit Sub
                End Try
                BuildDatabase()
            Else
                Log("Database exists - not creating a new one")
            End If
        End Using
        ' Check for old db DB import needed:
        If currentVersion <> "0.0.0.0" AndAlso UpdateRequired(currentVersion, "0.99.0.0") Then
            Log("Upgrading from DB1")
            PB_Installer.Value = 40
            PB_Installer.CustomText = "Importing Data from DB1"
            PB_Installer.Refresh()
            ImportFromDB1(PB_Installer)
        End If


        ' Add BrickLink tracking registry key
        Dim BrickLinkKey As String = "SOFTWARE\BrickLinkStats"
        Try
            ' Resolves the well-known world SID to its account name on this machine, so the rule
            ' below names the right account whatever the Windows display language.
            Dim everyone As NTAccount = TryCast(New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing) _
                                                   .Translate(GetType(NTAccount)), NTAccount)
            ' The key is created under HKLM, or opened if it already exists, with read/write
            ' access to its subtree so its access control can be changed.
            Using rk As RegistryKey = Registry.LocalMachine.CreateSubKey(
                                          BrickLinkKey, RegistryKeyPermissionCheck.ReadWriteSubTree)
                Dim rs As RegistrySecurity = rk.GetAccessControl()
                ' Grants that account read, write and subkey rights, inherited by subkeys, so
                ' accounts without elevation can update values under a key in HKLM.
                Dim rule As RegistryAccessRule = New RegistryAccessRule(everyone.ToString,
                                                 RegistryRights.QueryValues Or RegistryRights.SetValue Or RegistryRights.CreateSubKey Or RegistryRights.EnumerateSubKeys _
                                                 Or RegistryRights.Notify Or RegistryRights.ReadPermissions,
                                                 InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow)

                ' The rule is added to the key's existing access list rather than replacing it,
                ' and the result is written back with SetAccessControl.
                rs.AddAccessRule(rule)
                rk.SetAccessControl(rs)
            End Using
            Log("BrickLinkStats registry key created")

        Catch ex As Exception
            ' A failure here is reported and logged but does not stop the install.
            MsgBox("Error creating registry key for BrickLink API usage tracking")
            LogError($"Error creating BrickLinkStats reg key: {ex.Message}", "u")
        End Try
        ' The installed version is stored only here, after every earlier step has passed, so the
        ' next run compares against it.
        PB_Installer.Visible = False

        ' If function reached this point all is well:
        SetRegVal("version", ver("version")) ' New version confirmed
        Log($"BrickTrac installation of version {ver("version")} complete!")
        If MsgBox($"BrickTrac installation of version {ver("version")} complete! Do you want to start it now?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Process.Start($"{installDir}\BrickTrac.exe")
        End If
        ' Ends the application once the user has answered, whether or not the app was started.
        Application.Exit()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Removes the database, the local settings folders, the program folder and the per-user
    ''' registry key, in that order; each warning defaults to No.
    ''' </summary>
    Private Sub Btn_Uninstall_Click(sender As Object, e As EventArgs) Handles Btn_Uninstall.Click

        ' With no installed version detected, the user may still choose to search for and remove
        ' leftovers.
        If GetCurrentVersion() Is Nothing AndAlso MsgBox("BrickTrac does Not appear To currently be installed. Look for traces of the app anyway?", vbYesNo + vbQuestion + vbDefaultButton2) = MsgBoxResult.No Then
            Application.Exit()
            Me.Close()
            Exit Sub
        End If

        If MsgBox("WARNING! Deleting BricTrack will delete your local database file With all your part, location, And accounting information. Any information you sent to Rebrickable or BrickLink will remain unchanged. Continue?", vbYesNo + vbCritical + vbQuestion + vbDefaultButton2) = MsgBoxResult.No Then
            Application.Exit()
            Me.Close()
            Exit Sub
        End If

        ' Delete the database
        Dim connectionString$ = GetBaseConnectionString(Nothing)
        ' A null connection string skips all database work, and removal continues with files and
        ' the registry.
        Log($"Deleting database {dbName} from {connectionString}")
        If connectionString IsNot Nothing Then ' If no connection path configured, DB is stored on some instance inaccessible to us
            ' Clears existing locks first, because DROP DATABASE fails while other connections use
            ' the database.
            KillDBLocks()

            Using cn As New SqlConnection(connectionString)
                ' Removing " Installer" from the data path gives the folder where the .mdf should
                ' be; if the file is present, the database is dropped, and otherwise it is only
                ' detached.
                If IO.File.Exists($"{GetDataPath.Replace(" Installer", "")}/{dbName}.mdf") Then

                    ' drop database 
                    Using remove As New SqlClient.SqlCommand($"USE MASTER; DROP DATABASE If EXISTS {dbName};", cn)
                        ' Any SQL error while dropping stops the uninstall before any files or
                        ' registry data are touched.
                        remove.Connection.Open()
                        Try
                            remove.ExecuteNonQuery() ' Delete database from server
                        Catch ex As SqlClient.SqlException
                            LogError($"Removing DB ERROR #{ex.Number}: {ex.Message}", "u")
                            If ex.Number = 3702 Then ' Locked database - abort
                                MsgBox("ERROR Deleting Database - Your computer believes it is still in use.  If this problem continues, it may help to reboot your computer to resolve it.")
                            Else
                                MsgBox("BrickTrac Installer encountered a fatal error while removing the database and cannot continue. Contact the developer to discuss further steps.")
                            End If
                            Exit Sub
                        End Try
                    End Using
                Else
                    Log("Disconnecting DB because file is gone")
                    ' With the file gone, only the server's registration of the database is
                    ' removed; sp_detach_db does not touch files.
                    using disconnect As New SqlClient.SqlCommand($"USE MASTER; EXEC sp_detach_db {dbName};", cn)
                        disconnect.Connection.Open()
                        Try
                            disconnect.ExecuteNonQuery()
                        Catch ex As SqlClient.SqlException
                            If ex.Number = 15010 Then ' Database does not exist - no need to disconnect
                                Log("The database does not exist. Moving on")
                            Else
                                LogError($"Disconnecting ERROR #{ex.Number}: {ex.Message}", "u")
                                MsgBox("BrickTrac Installer encountered a fatal error while disconnecting the database and cannot continue. Contact the developer to discuss further steps.")
                                Exit Sub
                            End If
                        End Try
                    End Using
                End If
            End Using
        End If
        ' Delete settings and file folders so you can start fresh
        Dim folderPath as String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        ' Deletes every folder under the local app data vendor folder whose name starts with the
        ' app's prefix.
        Log($"Deleting settings from {folderPath}")
        If Directory.Exists(folderPath & "\ValviRa") Then
            For Each f In Directory.GetDirectories(folderPath & "\ValviRa", "BrickTrac*")
                ' The read-only attribute is cleared first so the recursive delete is not blocked
                ' by it.
                File.SetAttributes(f, IO.File.GetAttributes(f) And Not FileAttributes.ReadOnly)
                Directory.Delete(f, True)
            Next
        End If
        ' Delete the installation folder
        folderPath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\ValviRa\BrickTrac"
        ' The program folder path is built from the Program Files (x86) special folder here rather
        ' than taken from installDir.
        Log($"Deleting application from {folderPath}")
        If Directory.Exists(folderPath) Then
            File.SetAttributes(folderPath, IO.File.GetAttributes(folderPath) And Not FileAttributes.ReadOnly)
            Directory.Delete(folderPath, True)
        End If
        ' Delete registry data
        Log($"Deleting registry key SOFTWARE\ValviRa\BrickTrac")
        Dim reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser
        ' Only the per-user key is deleted, and only after OpenSubKey shows that it exists.
        If reg.OpenSubKey("SOFTWARE\ValviRa\BrickTrac") IsNot Nothing Then reg.DeleteSubKey("SOFTWARE\ValviRa\BrickTrac")


        MsgBox("BrickTrac has successfully been Uninstalled from your computer. Y'all come back now, you hear?")
    End Sub

    ''' <summary>
    ''' Returns True only when fileName resolves to a path strictly inside baseDir. "a.dll" passes,
    ''' "..\a.dll" and "." fail, and empty names or paths GetFullPath rejects also return False.
    ''' </summary>
    Private Shared Function IsInsideFolder(baseDir As String, fileName As String) As Boolean
        Try
            If String.IsNullOrEmpty(fileName) Then Return False
            ' The trailing separator makes the prefix test compare whole folder names, so
            ' "C:\App2\x" is not treated as inside "C:\App"; an empty baseDir means the current
            ' directory.
            Dim basePath As String = Path.GetFullPath(If(String.IsNullOrEmpty(baseDir), ".", baseDir)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim fullPath As String = Path.GetFullPath(Path.Combine(basePath, fileName))
            ' The length check rejects a path that resolves to the base folder itself.
            Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) AndAlso fullPath.Length > basePath.Length
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub Btn_Configure_Click(sender As Object, e As EventArgs) Handles Btn_Configure.Click
        ' Toggles network access for the app: an existing URL reservation for the port is offered
        ' for removal, otherwise the user is offered to create one together with an inbound
        ' firewall rule.
        Dim netshResult As List(Of String) = RunProcessWait("netsh", "http show urlacl url=http://+:1932/", False)
        ' Any output line containing "Reserved URL" means a reservation for this URL already
        ' exists.
        If netshResult.Any(Function(s As String) s.Contains("Reserved URL")) Then ' Door is open 
            If MsgBox("The firewall door for BrickTrac is OPEN to allow local web picking. Would you like to close it?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Close Firewall Door?") = MsgBoxResult.Yes Then

                ' Removes the reservation and the firewall rule named for the app; only the
                ' reservation's netsh output decides whether success is reported.
                netshResult = RunProcessWait("netsh", "http delete urlacl url=""http://+:1932/""", False)
                RunProcessWait("netsh", "advfirewall firewall delete rule name=BrickTrac", False)
                ' List.Contains needs an output line exactly equal to this text; anything else is
                ' logged with the full netsh output.
                If netshResult.Contains("URL reservation successfully deleted") Then ' Success
                    MsgBox("Firewall door successfully closed")
                    Log("Firewall door closed")
                Else
                    LogError("There was an error trying to close the firewall door. Please contact the developer with the following information: " & vbCrLf & String.Join(vbCrLf, netshResult), "mu")
                End If
            End If
        ElseIf MsgBox("BrickTrac needs a door in your computer firewall to enable your other devices on your local network to connect for web order picking. Would you like to open the door now?",
                   MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Open Firewall Door?") = MsgBoxResult.Yes Then
            ' Asks wmic for the local name of the world SID, S-1-1-0, and takes the first line
            ' that is not blank and not the "Name" header; with no such line, Trim of Nothing
            ' gives "".
            Dim who As String = Trim(RunProcessWait("wmic", "sysaccount where sid=""S-1-1-0"" get name", False).Find(Function(s) Trim(s) <> "" And Trim(s) <> "Name"))
            If who <> "" Then
                ' The reservation lets that account listen on the URL, and the firewall rule that
                ' follows allows inbound TCP on the same port.
                netshResult = RunProcessWait("netsh", $"http add urlacl url=""http://+:1932/"" user={who} listen=yes", True) ' add new door
                RunProcessWait("netsh", "advfirewall firewall add rule name=""BrickTrac"" dir=in action=allow enable=yes protocol=TCP localport=1932", False) ' open the Windows Firewall door
                If netshResult.Contains("URL reservation successfully added") Then ' Success
                    MsgBox("Firewall door successfully opened!")
                    Log("Firewall door opened")
                Else
                    LogError("There was an error trying to open the firewall door. Please contact the developer with the following information: " & vbCrLf & String.Join(vbCrLf, netshResult), "mu")
                End If
            Else
                LogError("BrickTrac could not find the 'Everyone' system user to open a listening port. You can try to set this manually by opening a Command window and typing:" & vbCrLf & "netsh http add urlacl url=""http://+:1932/"" user=<Your Windows Username>", "mu")
            End If
        End If

    End Sub

End Class
